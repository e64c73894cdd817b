''' <summary>
''' Five mouse buttons numbered 0 to 4, with Button_1 as 0.
''' </summary>
Public Enum eMouseButton As Byte
 Button_1
 Button_2
 Button_3
 Button_4
 Button_5
End Enum
