''' <summary>
''' Physics shapes numbered 0 to 8; None is 0 and Character is 8.
''' </summary>
Public Enum ePhysicShape As Byte
 None
 StaticMesh
 ConvexHull
 Box
 Sphere
 Capsule
 Cylinder
 Cone
 Character
End Enum
