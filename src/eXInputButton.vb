''' <summary>
''' Single-bit UInt16 values that can be combined with Or; bits &amp;H400 and &amp;H800 have no
''' member.
''' </summary>
Public Enum eXInputButton As UInt16
 UP = &H1
 DOWN = &H2
 LEFT = &H4
 RIGHT = &H8
 START = &H10
 BACK = &H20
 LEFTSTICK = &H40
 RIGHTSTICK = &H80
 LB = &H100
 RB = &H200
 BUTTON_A = &H1000
 BUTTON_B = &H2000
 BUTTON_X = &H4000
 BUTTON_Y = &H8000
End Enum
