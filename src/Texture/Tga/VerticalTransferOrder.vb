Namespace Texture.Tga
 ''' <summary>
 ''' Vertical Transfer Order
 ''' An indication of the order in which pixel data is transferred from the file to the screen in the vertical direction.
 ''' </summary>
 Friend Enum VerticalTransferOrder
  ''' <summary>
  ''' UNKNOWN is -1, so an unset field holds BOTTOM (0), not UNKNOWN.
  ''' </summary>
  UNKNOWN = -1
  BOTTOM = 0
  TOP = 1
 End Enum
End Namespace
