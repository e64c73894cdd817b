''' <summary>
''' Integer alignment values: Left 0, Center 1, Right 2.
''' </summary>
Public Enum eTextAlign As Integer
 Left
 Center
 Right
End Enum
