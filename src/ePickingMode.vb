''' <summary>
''' Picking modes numbered 0 to 3, with SubMesh as 0 and the default.
''' </summary>
Public Enum ePickingMode As Byte
 SubMesh
 Mesh
 BoundingBox_Mesh
 BoundingBox_SubMesh
End Enum
