''' <summary>
''' Triangle sidedness options numbered 0 to 2, with DoubleSided as the default 0.
''' </summary>
Public Enum ePhysicTriangleSidedness As Byte
 DoubleSided
 Clockwise
 Counterclockwise
End Enum
