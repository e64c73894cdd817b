''' <summary>
''' Texture load kinds numbered 0 to 12; None is 0 and FromTexel is 12.
''' </summary>
Friend Enum eTextureLoadType As Byte
 None
 TextureTarget
 CubeTexture
 CubeTextureTarget
 DepthStencilTexture
 UnorderedAccess
 Bitmap
 Internal
 Backbuffer
 Empty
 FromFile
 FromByte
 FromTexel
End Enum
