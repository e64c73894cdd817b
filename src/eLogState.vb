''' <summary>
''' Log entry states numbered 0 to 7; Error is bracketed because it is a Visual Basic keyword.
''' </summary>
Public Enum eLogState As Byte
 Information
 Warning
 [Error]
 Success
 Creation
 Destruction
 Separator
 Critical
End Enum
