' Stand-in for SlimDX's Ray: Position then Direction (24 bytes); the hit tests are done by
' SharpDX.Mathematics. Distances are in units of the direction's length; a miss gives False and 0.
Namespace SlimDX

    Public Structure Ray
        Public Position As Vector3
        Public Direction As Vector3

        Public Sub New(ByVal position As Vector3, ByVal direction As Vector3)
            Me.Position = position
            Me.Direction = direction
        End Sub

        Friend Function ToDX() As SharpDX.Ray
            Return New SharpDX.Ray(Position.ToDX(), Direction.ToDX())
        End Function

        Public Shared Function Intersects(ByVal ray As Ray, ByVal box As BoundingBox, ByRef distance As Single) As Boolean
            Return SharpDX.Collision.RayIntersectsBox(ray.ToDX(), box.ToDX(), distance)
        End Function

        Public Shared Function Intersects(ByVal ray As Ray, ByVal sphere As BoundingSphere, ByRef distance As Single) As Boolean
            Return SharpDX.Collision.RayIntersectsSphere(ray.ToDX(), sphere.ToDX(), distance)
        End Function

        Public Shared Function Intersects(ByVal ray As Ray, ByVal plane As Plane, ByRef distance As Single) As Boolean
            Return SharpDX.Collision.RayIntersectsPlane(ray.ToDX(), plane.ToDX(), distance)
        End Function

        ''' <summary>
        ''' Both faces of the triangle count.
        ''' </summary>
        Public Shared Function Intersects(ByVal ray As Ray, ByVal vertex1 As Vector3, ByVal vertex2 As Vector3, ByVal vertex3 As Vector3, ByRef distance As Single) As Boolean
            Return SharpDX.Collision.RayIntersectsTriangle(ray.ToDX(), vertex1.ToDX(), vertex2.ToDX(), vertex3.ToDX(), distance)
        End Function

        ''' <summary>
        ''' Also gives the hit point's barycentric weights: hit = vertex1 + u * (vertex2 - vertex1) + v * (vertex3 - vertex1).
        ''' </summary>
        Public Shared Function Intersects(ByVal ray As Ray, ByVal vertex1 As Vector3, ByVal vertex2 As Vector3, ByVal vertex3 As Vector3, ByRef distance As Single, ByRef u As Single, ByRef v As Single) As Boolean
            u = 0
            v = 0
            Dim r As SharpDX.Ray = ray.ToDX()
            Dim p1 As SharpDX.Vector3 = vertex1.ToDX()
            If Not SharpDX.Collision.RayIntersectsTriangle(r, p1, vertex2.ToDX(), vertex3.ToDX(), distance) Then Return False
            Dim e1 As SharpDX.Vector3 = vertex2.ToDX() - p1
            Dim e2 As SharpDX.Vector3 = vertex3.ToDX() - p1
            Dim p As SharpDX.Vector3 = r.Position + r.Direction * distance - p1
            Dim d11 As Single = SharpDX.Vector3.Dot(e1, e1)
            Dim d12 As Single = SharpDX.Vector3.Dot(e1, e2)
            Dim d22 As Single = SharpDX.Vector3.Dot(e2, e2)
            Dim dp1 As Single = SharpDX.Vector3.Dot(p, e1)
            Dim dp2 As Single = SharpDX.Vector3.Dot(p, e2)
            Dim denominator As Single = d11 * d22 - d12 * d12
            u = (d22 * dp1 - d12 * dp2) / denominator
            v = (d11 * dp2 - d12 * dp1) / denominator
            Return True
        End Function
    End Structure

End Namespace
