Namespace Texture.Tga
 ''' <summary>
 ''' Codes 4 to 8 are not members. Each run-length type is its uncompressed type plus 8, for example
 ''' 10 = 2 + 8.
 ''' </summary>
 Friend Enum ImageType As Byte
  ''' <summary>Type 0: No image data included</summary>
  NO_IMAGE_DATA = &H0
  ''' <summary>Type 1: Uncompressed, color-mapped image</summary>
  UNCOMPRESSED_COLOR_MAPPED = &H1
  ''' <summary>Type 2: Uncompressed, true-color image</summary>
  UNCOMPRESSED_TRUE_COLOR = &H2
  ''' <summary>Type 3: Uncompressed, black and white image</summary>
  UNCOMPRESSED_BLACK_AND_WHITE = &H3
  ''' <summary>Type 9: Run-length encoded color-mapped image</summary>
  RUN_LENGTH_ENCODED_COLOR_MAPPED = &H9
  ''' <summary>Type 10: Run-length encoded true-color image</summary>
  RUN_LENGTH_ENCODED_TRUE_COLOR = &HA
  ''' <summary>Type 11: Run-length encoded black-and-white image</summary>
  RUN_LENGTH_ENCODED_BLACK_AND_WHITE = &HB
 End Enum
End Namespace
