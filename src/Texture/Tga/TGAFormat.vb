' Tags a TGA file's format: UNKNOWN is 0, the others are &H64 and &HC8.
Namespace Texture.Tga
 Friend Enum TGAFormat
  UNKNOWN
  ORIGINAL_TGA = &H64
  NEW_TGA = &HC8
 End Enum
End Namespace
