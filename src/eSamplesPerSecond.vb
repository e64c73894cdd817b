''' <summary>
''' Each value equals the rate in its name, so CInt(eSamplesPerSecond.s44100) yields 44100.
''' </summary>
Public Enum eSamplesPerSecond As Integer
 s8000 = 8000
 s11025 = 11025
 s16000 = 16000
 s22050 = 22050
 s32000 = 32000
 s44100 = 44100
 s48000 = 48000
 s88200 = 88200
 s96000 = 96000
 s176400 = 176400
 s192000 = 192000
 s352800 = 352800
 s384000 = 384000
End Enum
