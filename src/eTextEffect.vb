''' <summary>
''' Text effects numbered 0 to 2, with None as 0 and the default.
''' </summary>
Public Enum eTextEffect As Byte
 None
 Shadow
 Borderline
End Enum
