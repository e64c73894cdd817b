Namespace Texture.Tga
 ''' <summary>
 ''' Horizontal Transfer Order
 ''' An indication of the order in which pixel data is transferred from the file to the screen in the horizontal direction.
 ''' </summary>
 Friend Enum HorizontalTransferOrder
  ''' <summary>
  ''' UNKNOWN is -1, so an unset field holds RIGHT (0), not UNKNOWN.
  ''' </summary>
  UNKNOWN = -1
  RIGHT = 0
  LEFT = 1
 End Enum
End Namespace
