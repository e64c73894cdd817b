''' <summary>
''' Eight border positions listed row by row, from TopLeft 0 through BottomRight 7.
''' </summary>
Public Enum eBorder As Integer
 TopLeft
 Top
 TopRight
 Left
 Right
 BottomLeft
 Bottom
 BottomRight
End Enum
