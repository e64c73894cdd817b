''' <summary>
''' Byte enum with three members numbered in order: Up 0, Middle 1, Down 2.
''' </summary>
Public Enum eAmbient As Byte
 Up
 Middle
 Down
End Enum
