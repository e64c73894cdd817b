Namespace Texture.Tga
 ''' <summary>The run-length encoding algorithm breaks the stream of pixel data into packets called chunks. It is up to the encoder to decide what chunk size to use.</summary>
 Friend Enum RLEPacketType
  ''' <summary>
  ''' RAW is 0, so it is the default value.
  ''' </summary>
  RAW ' (Pixels stored directly with no encoding)
  RUN_LENGTH ' (Pixels encoded using run-length compression)
 End Enum
End Namespace
