' Holds one animation channel: the keyframe times and values for scale, rotation and position of a
' single node, plus a link to the tree node whose local matrix the channel drives.
' RigAnimation.Interpolate reads each time list and its value list with the same index, so each
' pair must stay the same length. Its backward key search also needs the times in ascending order.
Imports SlimDX

Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class AnimNodes : Implements IDisposable
            Public NodeRef As ModelNode 'REFFERENCE TO GLOBAL NODE OF TREE
            Public PositionTime As New List(Of Double)
            Public ScaleTime As New List(Of Double)
            Public qRotTime As New List(Of Double)

            Public Position As New List(Of Vector3)
            Public Scale As New List(Of Vector3)
            Public qrot As New List(Of Quaternion)

            Public nodeName As String

            'CLONED THE ANIMATION-CURRENT-STATUS BUT THE ANIMATION DATA CONNECTED IS SAME AS SINGLE
            Public Function Clone() As AnimNodes
                ' The new lists are filled from the source, so disposing or editing a clone leaves
                ' the original's keys intact, while NodeRef still points to the same tree node.
                Dim c As New AnimNodes With {.NodeRef = NodeRef}
                With c
                    .PositionTime.AddRange(PositionTime)
                    .ScaleTime.AddRange(ScaleTime)
                    .qRotTime.AddRange(qRotTime)
                    .Position.AddRange(Position)
                    .Scale.AddRange(Scale)
                    .qrot.AddRange(qrot)
                    .nodeName = nodeName
                End With
                Return c
            End Function


            Protected Overridable Overloads Sub Dispose(disposing As Boolean)
                If disposing = True Then
                    PositionTime.Clear()
                    ScaleTime.Clear()
                    qRotTime.Clear()
                    Position.Clear()
                    Scale.Clear()
                    qrot.Clear()
                End If
            End Sub

            Public Overloads Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub
        End Class

    End Class
End Namespace
