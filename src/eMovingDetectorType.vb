''' <summary>
''' Detector kinds numbered 0 to 3, with None as the zero default.
''' </summary>
Public Enum eMovingDetectorType As Byte
 None
 Point
 Cone
 Direction
End Enum
