''' <summary>
''' Short enum whose values equal the channel counts: Mono 1, Stereo 2.
''' </summary>
Public Enum eAudioChannel As Short
 Mono = 1
 Stereo = 2
End Enum
