' Stand-in for SlimDX's BoundingBox: Minimum then Maximum corner (axis-aligned).
Namespace SlimDX

    Public Structure BoundingBox
        Public Minimum As Vector3
        Public Maximum As Vector3

        Public Sub New(ByVal minimum As Vector3, ByVal maximum As Vector3)
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub

        Friend Function ToDX() As SharpDX.BoundingBox
            Return New SharpDX.BoundingBox(Minimum.ToDX(), Maximum.ToDX())
        End Function
    End Structure

End Namespace
