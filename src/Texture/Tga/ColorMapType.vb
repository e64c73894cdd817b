Namespace Texture.Tga
 ''' <summary>
 ''' Color Map Type - Has a color map ...... Size(1/255)
 ''' ----------------------
 ''' If this field is enabled, then the value of this field is irrelevant.
 ''' --> 0 No color map exists.
 ''' --> 1 Color-mapped image, which means that the Image Data field following contains array indexes into the stored Color Map Data array.
 ''' --> 2-127 Reserved.  (Not to be used.)
 ''' --> 128-255 Reserved for Developer usage.
 ''' </summary>
 Friend Enum ColorMapType As Byte
  ''' <summary>
  ''' Only 0 and 1 are named. A header byte of 2 to 255 still casts to this type but matches neither
  ''' member.
  ''' </summary>
  NO_COLOR_MAP = &H0
  COLOR_MAP_INCLUDED = &H1
 End Enum
End Namespace
