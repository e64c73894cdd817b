' One bone of a mesh: its name, its slot in the mesh's MeshBones and Shader_Matrices arrays, and
' its offset matrix, which UpdateNodes multiplies by the owning node's combined matrix each frame.
Imports SlimDX

Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class ModelBone : Implements IDisposable
            Friend Name As String
            Friend MeshIndex As Integer = -1 'NOT GOOD
            Friend BoneIndex As Integer = -1 'FLAT-INDEX

            ''' <summary>
            ''' Recomputed with Matrix.Invert on every read; the result is not kept.
            ''' </summary>
            Friend Overloads ReadOnly Property InvOffset_Mtx() As Matrix
                Get
                    Return Matrix.Invert(Offset_Mtx)
                End Get
            End Property
            Friend numWeightedVerts As Integer = 0
            Friend Offset_Mtx As Matrix

            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
            End Sub

            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub

        End Class


    End Class
End Namespace
