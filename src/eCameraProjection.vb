''' <summary>
''' Projection choice; Perspective is 0, so an unset field defaults to it.
''' </summary>
Public Enum eCameraProjection As Byte
 Perspective
 Orthographic
End Enum
