' Stand-in for SlimDX's BoundingSphere: Center then Radius.
Namespace SlimDX

    Public Structure BoundingSphere
        Public Center As Vector3
        Public Radius As Single

        Public Sub New(ByVal center As Vector3, ByVal radius As Single)
            Me.Center = center
            Me.Radius = radius
        End Sub

        Friend Function ToDX() As SharpDX.BoundingSphere
            Return New SharpDX.BoundingSphere(Center.ToDX(), Radius)
        End Function
    End Structure

End Namespace
