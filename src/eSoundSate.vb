''' <summary>
''' Two sound states: Playing is 0, so it is the default.
''' </summary>
Public Enum eSoundSate As Byte
 Playing
 Stopped
End Enum
