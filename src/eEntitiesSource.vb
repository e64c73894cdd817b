''' <summary>
''' Entity source kinds numbered 0 to 3: three light types, then Camera.
''' </summary>
Friend Enum eEntitiesSource As Byte
 PointLight
 DirectionalLight
 SpotLight
 Camera
End Enum
