''' <summary>
''' Component kinds numbered 0 to 17 in order; Geometry is an alias sharing SubMesh's value 1.
''' </summary>
Public Enum eComponentType As Byte
 Camera
 SubMesh
 TriRender
 Skybox
 Mesh
 SkinnedMesh
 Terrain
 Water
 SpriteSheet
 TileMap
 Emettor
 Light
 Physic
 Text
 Behavior
 CloudPoints
 CloudMeshs
 Sound
 Geometry = SubMesh
End Enum
