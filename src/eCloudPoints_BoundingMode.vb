''' <summary>
''' None has the value 0, so an unset field holds None rather than Once.
''' </summary>
Public Enum eCloudPoints_BoundingMode As Byte
 None
 ''' <summary>
 ''' Calculate the Bounding once (by DEFAULT)
 ''' </summary>
 Once
 ''' <summary>
 ''' Calculate the Bounding with a fixed Vector size
 ''' </summary>
 Fast
 ''' <summary>
 ''' Calculate the Bounding with a X10 Vector size
 ''' </summary>
 Fast10
 ''' <summary>
 ''' Calculate the Bounding with a X100 Vector size
 ''' </summary>
 Fast100
 ''' <summary>
 ''' Calculate the Bounding with a custom Vector size
 ''' </summary>
 Custom
End Enum
