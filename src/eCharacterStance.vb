''' <summary>
''' Byte stance values: Standing 0 is the default, then Crouching 1, Prone 2.
''' </summary>
Public Enum eCharacterStance As Byte
 Standing
 Crouching
 Prone
End Enum
