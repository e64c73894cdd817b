' One drawable sub-mesh: its material, CPU copies of the skinned vertices and 32-bit indices, the
' Direct3D 11 buffers built from them, and its bones. It also holds Shader_Matrices, the per-bone
' matrices that UpdateNodes refreshes each frame. Node_With_Anim_Trans links the mesh to the tree
' node that references it, and CombinedFinalTransform is read from that node.
Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class SkinMesh : Implements IDisposable
            ''' <summary>
            ''' Set in CreateTreeTransforms when a tree node lists this mesh. CombinedFinalTransform
            ''' and UpdateMeshAnims read it, so it must be set before either of them runs.
            ''' </summary>
            Friend Node_With_Anim_Trans As ModelNode
            Friend Name As String
            Friend Overloads ReadOnly Property CombinedFinalTransform As Matrix
                Get
                    Return Node_With_Anim_Trans.Combined_mtx
                End Get
            End Property
            Friend MeshNumber As Integer 'ID
            Friend HasBones As Boolean
            Friend HasMeshAnimAttachements As Boolean = False
            Friend Material As ValdeNor.Texture.TZMaterial
            Friend vertices As TZGlobal.Vertices.VertexSkin()
            Friend Indices As Integer()
            Friend IndicesCount As Integer
            Friend VertexBuffer As SlimDX.Direct3D11.Buffer
            Friend IndexBuffer As SlimDX.Direct3D11.Buffer
            Friend VertexBufferBinding As SlimDX.Direct3D11.VertexBufferBinding
            ''' <summary>
            ''' Slot 0 is a pseudo-bone named after the mesh, with an identity offset; slot k holds
            ''' the mesh's Assimp bone k-1, which matches the blend indices stored in the vertices.
            ''' </summary>
            Friend MeshBones As ModelBone()
            Friend Shader_Matrices As Matrix()
            Friend Material_Index As Integer
            Friend Material_Name As String
            Friend mBoundingBox As ValdeNor.Geometry.Cube
            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub
            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
                If disposing = True Then
                    If VertexBuffer IsNot Nothing Then VertexBuffer.Dispose()
                    If IndexBuffer IsNot Nothing Then IndexBuffer.Dispose()
                    VertexBufferBinding = Nothing
                    vertices = Nothing
                    Indices = Nothing
                    If MeshBones IsNot Nothing Then
                        For i = 0 To MeshBones.Count - 1
                            MeshBones(i).Dispose()
                        Next
                        MeshBones = Nothing
                    End If
                    ' ModelNode.Dispose recurses, so this also disposes every node below the
                    ' linked one.
                    If Node_With_Anim_Trans IsNot Nothing Then Node_With_Anim_Trans.Dispose()
                End If
            End Sub

        End Class

    End Class
End Namespace
