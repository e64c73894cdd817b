''' <summary>
''' UInteger light types starting at 1, so zero matches no member.
''' </summary>
Public Enum eLight_Type As UInteger
 Point = 1
 Spot = 2
 Directional = 3
End Enum
