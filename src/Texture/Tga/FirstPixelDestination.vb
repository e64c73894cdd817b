Namespace Texture.Tga
 ''' <summary>
 ''' The exact direction that the first pixel of a TGA file will be stored on screen.
 ''' </summary>
 Friend Enum FirstPixelDestination
  ''' <summary>
  ''' UNKNOWN is 0, so an unset field reads as UNKNOWN.
  ''' </summary>
  UNKNOWN
  TOP_LEFT
  TOP_RIGHT
  BOTTOM_LEFT
  BOTTOM_RIGHT
 End Enum
End Namespace
