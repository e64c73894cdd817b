''' <summary>
''' Two modes with explicit values: XYZ is 0 and XZ is 1.
''' </summary>
Public Enum eFade_Mode As Byte
 XYZ = 0
 XZ = 1
End Enum
