''' <summary>
''' Fill modes with explicit values: Wireframe is 2 and Solid is 3.
''' </summary>
Public Enum eFillMode As Byte
 Wireframe = 2
 Solid = 3
End Enum
