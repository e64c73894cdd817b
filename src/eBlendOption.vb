''' <summary>
''' Values follow the Direct3D 11 blend numbering, from Zero = 1 to InverseSecondarySourceAlpha =
''' 19. There is no member for 0, 12 or 13. Renumbering a member changes what a numeric cast to the
''' matching SlimDX blend type selects.
''' </summary>
Public Enum eBlendOption As Byte
 ''' <summary>
 ''' The blend factor.
 ''' </summary>
 BlendFactor = 14
 ''' <summary>
 ''' The destination alpha.
 ''' </summary>
 DestinationAlpha = 7
 ''' <summary>
 ''' The destination color.
 ''' </summary>
 DestinationColor = 9
 ''' <summary>
 ''' The inverse of the blend factor.
 ''' </summary>
 InverseBlendFactor = 15
 ''' <summary>
 ''' The inverse of the destination alpha.
 ''' </summary>
 InverseDestinationAlpha = 8
 ''' <summary>
 ''' The inverse of the destination color.
 ''' </summary>
 InverseDestinationColor = 10
 ''' <summary>
 ''' The Inverse of the second source blend factor.
 ''' </summary>
 InverseSecondarySourceAlpha = 19
 ''' <summary>
 ''' The inverse of the second source color.
 ''' </summary>
 InverseSecondarySourceColor = 17
 ''' <summary>
 ''' The a 4-component vector (1-A, 1-R, 1-G, 1-B), where A, R, G, B denotes the source alpha, red, green, blue component of the source.
 ''' </summary>
 InverseSourceAlpha = 6
 ''' <summary>
 ''' The 4-component vector (1-R, 1-G, 1-B, 1-A), where A, R, G, B denotes the source alpha, red, green, blue component of the source.
 ''' </summary>
 InverseSourceColor = 4
 ''' <summary>
 ''' The constant 1.
 ''' </summary>
 One = 2
 ''' <summary>
 ''' The second source alpha.
 ''' </summary>
 SecondarySourceAlpha = 18
 ''' <summary>
 ''' The second source color.
 ''' </summary>
 SecondarySourceColor = 16
 ''' <summary>
 ''' The source alpha.
 ''' </summary>
 SourceAlpha = 5
 ''' <summary>
 ''' The source alpha saturation.
 ''' </summary>
 SourceAlphaSaturate = 11
 ''' <summary>
 ''' The source color.
 ''' </summary>
 SourceColor = 3
 ''' <summary>
 ''' The constant 0.
 ''' </summary>
 Zero = 1
End Enum
