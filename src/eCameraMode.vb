''' <summary>
''' First_Person can be used for FPS and Flight can be used for 3D modelizer for exemple
''' </summary>
Public Enum eCameraMode As Byte
 ''' <summary>
 ''' Starts at 1, so a zero default matches neither mode.
 ''' </summary>
 First_Person = 1
 Flight = 2
End Enum
