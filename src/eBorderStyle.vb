''' <summary>
''' Border styles numbered 0 to 3, with None as the zero default.
''' </summary>
Public Enum eBorderStyle As Integer
 None
 Flat
 Up
 Down
End Enum
