' Keeps a world size and a flat list of quadtree nodes, seeding it with a root whose first child
' index is 1.
Namespace Terrain
Friend Class TZTerrain

    Dim Root As Struct_QuadNode
    Dim mQuadTree As List(Of Struct_QuadNode)

    Dim mWorld_Size As Vector4

    Sub New(ByVal World_Size As Vector4)
        mWorld_Size = World_Size
        mQuadTree = New List(Of Struct_QuadNode)
    End Sub

    Private Sub Build_QuadTree()
        Root.First_Child = 1
        ' Struct_QuadNode is a structure, so the list keeps a copy and later edits to Root do not
        ' reach it.
        mQuadTree.Add(Root)
    End Sub

    Private Structure Struct_QuadNode
        Friend First_Child As Integer
        Friend Count As Integer
    End Structure

End Class
End Namespace
