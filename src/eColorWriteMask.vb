''' <summary>
''' These are bit flags: Red 1, Green 2, Blue 4, Alpha 8. All is 15, their Or. Combinations such as
''' Red Or Green = 3 are valid.
''' </summary>
Public Enum eColorWriteMask As Byte
 ''' <summary>
 ''' All blue, green, red, and alpha components of a pixel can be written to the back buffer.
 ''' </summary>
 All = 15
 ''' <summary>
 ''' Allow data to be stored in the alpha component of the destination resource.
 ''' </summary>
 Alpha = 8
 ''' <summary>
 ''' Allow data to be stored in the blue component of the destination resource.
 ''' </summary>
 Blue = 4
 ''' <summary>
 ''' Allow data to be stored in the green component of the destination resource.
 ''' </summary>
 Green = 2
 ''' <summary>
 ''' No part of a pixel can be written to the back buffer.
 ''' </summary>
 None = 0
 ''' <summary>
 ''' Allow data to be stored in the red component of the destination resource.
 ''' </summary>
 Red = 1
End Enum
