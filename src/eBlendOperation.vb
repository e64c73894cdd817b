''' <summary>
''' Options for combining source and target BlendOption parameters.
''' </summary>
Public Enum eBlendOperation As Byte
 ''' <summary>
 ''' Adds the source to the destination, component-wise.
 ''' </summary>
 Add = 1
 ''' <summary>
 ''' Takes the maximum of the source and destination, component-wise.
 ''' </summary>
 Maximum = 5
 ''' <summary>
 ''' Takes the minimum of the source and destination, component-wise.
 ''' </summary>
 Minimum = 4
 ''' <summary>
 ''' Subtract the destination from the source.
 ''' </summary>
 ReverseSubtract = 3
 ''' <summary>
 ''' Subtract the source from the destination.
 ''' </summary>
 Subtract = 2
End Enum
