' Per-vertex accumulator used in CopyVertexIndexData; its three lists grow together, with one
' entry per bone influence.
Namespace Component.Type
    Partial Friend Class SkinnedData

        Friend Class TempVertWeightIndices
            Friend numBonesForThisVert As Integer = 0
            ''' <summary>
            ''' Holds the bone's Shader_Matrices slot, which is its list position plus one, or 0 for
            ''' meshes without bones.
            ''' </summary>
            Friend vertFlatBoneId As List(Of Integer)    'BONE - (FLAT-INDEX - 1) 
            Friend vertIndices As List(Of Integer)       'VERTEX - INDEX
            Friend vertBoneWeights As List(Of Single)    'BONE-WEIGHT FOR EACH VERTEX
            Public Sub New()
                vertFlatBoneId = New List(Of Integer)
                vertIndices = New List(Of Integer)
                vertBoneWeights = New List(Of Single)
            End Sub
        End Class

    End Class
End Namespace
