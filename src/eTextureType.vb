''' <summary>
''' Explicit starts with auto-increment after them: Specular is 2, Normals 6, Detail 12,
''' Detail_Normal 13.
''' </summary>
Public Enum eTextureType As Byte
 Diffuse = 1
 Specular
 Height = 5
 Normals
 Reflection = 11
 Detail
 Detail_Normal
End Enum
