' A node of the model's transform tree. Local_mtx holds the node's own, possibly animated,
' transform, and Combined_mtx holds that transform multiplied down from the root by UpdateNodes.
' UniqueMeshBones lists the mesh bones whose shader matrix this node drives.
Imports SlimDX

Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class ModelNode : Implements IDisposable
            Friend Name As String
            Friend Parent As ModelNode
            Friend Children As New List(Of ModelNode)
            Friend HasRealBone As Boolean
            ''' <summary>
            ''' Set when this node or any ancestor matched a mesh bone by name in
            ''' CreateTreeTransforms.
            ''' </summary>
            Friend isBoneOnRoute As Boolean 'BONE LIES BETWEEN PARENT --> CHILD
            Friend IsMeshNode As Boolean    'HAS BONE / IS MESH
            Friend UniqueMeshBones As New List(Of ModelBone)
            Friend Local_mtx As Matrix 'TRANSFORMATION
            Friend Combined_mtx As Matrix 'COMBINED-FINAL
            Friend IsRootNode As Boolean

            ''' <summary>
            ''' Disposing a node disposes its whole subtree depth-first, then empties its own lists.
            ''' </summary>
            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
                If disposing = True Then
                    'RECURSIVELY DISPOSE EACH CHILDREN:
                    If Children.Count > 0 Then
                        For i = 0 To Children.Count - 1
                            Children(i).Dispose()
                        Next
                        Children.Clear()

                    End If
                    UniqueMeshBones.Clear()
                End If
            End Sub

            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub
        End Class

    End Class
End Namespace
