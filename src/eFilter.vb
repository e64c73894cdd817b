''' <summary>
''' Texture filter choices numbered 0 to 7; the anisotropic members run X1, X2, X4, X8, X16.
''' </summary>
Public Enum eFilter As Byte
 Point
 Bilinear
 Trilinear
 AnisotropicX1
 AnisotropicX2
 AnisotropicX4
 AnisotropicX8
 AnisotropicX16
End Enum
