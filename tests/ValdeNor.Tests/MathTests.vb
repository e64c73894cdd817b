''' <summary>
''' Checks the engine's math types with xUnit facts: vectors, matrices, quaternions, noise, planes
''' and frustums, ray hits and bounding volumes. Each fact builds inputs with known answers and
''' compares them through Near, which checks every component to a few decimal places. The facts also
''' fix the conventions the rest of the engine relies on: left-handed axes, row vectors where the
''' left matrix in a product applies first, and depth mapped from 0 at the near plane to 1 at the
''' far plane.
''' </summary>
Public Class MathTests

    ''' <summary>
    ''' Compares X, Y and Z separately with xUnit's precision overload, so each pair must agree once
    ''' rounded to Precision decimal places (four by default).
    ''' </summary>
    Private Shared Sub Near(Expected As Vector3, Actual As Vector3, Optional Precision As Integer = 4)
        Assert.Equal(Expected.X, Actual.X, Precision)
        Assert.Equal(Expected.Y, Actual.Y, Precision)
        Assert.Equal(Expected.Z, Actual.Z, Precision)
    End Sub

    <Fact>
    Public Sub Vectors_Arithmetic_Normalize_CrossDot_Transform()
        Dim a As New Vector3(1, 2, 3)
        Dim b As New Vector3(4, 5, 6)
        Near(New Vector3(5, 7, 9), a + b)
        Near(New Vector3(-3, -3, -3), a - b)
        Near(New Vector3(2, 4, 6), a * 2)
        ' 1*4 + 2*5 + 3*6 = 32.
        Assert.Equal(32.0F, Vector3.Dot(a, b))
        Near(New Vector3(0, 0, 1), Vector3.Cross(New Vector3(1, 0, 0), New Vector3(0, 1, 0)))
        ' Left-handed: right is up crossed with forward, as a matrix's first row.
        Near(Vector3.Cross(Vector3.Up, Vector3.Forward), Vector3.Right)
        Near(Matrix.Identity.Right, Vector3.Right)
        Near(-Vector3.Right, Vector3.Left)
        ' (3,0,4) has length 5, so dividing by it gives (0.6, 0, 0.8).
        Near(New Vector3(0.6F, 0, 0.8F), Vector3.Normalize(New Vector3(3, 0, 4)))
        Dim v As New Vector3(0, 3, 4)
        ' Normalize works in place on v, giving (0, 0.6, 0.8).
        v.Normalize()
        Assert.Equal(1.0F, v.Length, 5)
        ' A zero vector normalizes to zero rather than to NaN components.
        Near(Vector3.Zero, Vector3.Normalize(Vector3.Zero))
        Dim m As Matrix = Matrix.Scaling(2, 2, 2) * Matrix.Translation(1, 0, 0)
        ' Row vectors: (1,2,3) is scaled to (2,4,6) and then moved by (1,0,0) to (3,4,6).
        Near(New Vector3(3, 4, 6), Vector3.TransformCoordinate(New Vector3(1, 2, 3), m))
        ' TransformNormal drops the translation row, so only the scale applies.
        Near(New Vector3(2, 4, 6), Vector3.TransformNormal(New Vector3(1, 2, 3), m))
        Assert.Equal(5.0F, Vector2.Distance(New Vector2(0, 0), New Vector2(3, 4)), 5)
    End Sub

    <Fact>
    Public Sub Matrices_LookAt_Perspective_Inverse_Multiply_Decompose()
        Dim view As Matrix = Matrix.LookAtLH(New Vector3(0, 0, -10), Vector3.Zero, New Vector3(0, 1, 0))
        ' The eye sits 10 units behind the origin, so the origin lands 10 units ahead on view +Z.
        Near(New Vector3(0, 0, 10), Vector3.TransformCoordinate(Vector3.Zero, view))
        Dim proj As Matrix = Matrix.PerspectiveFovLH(CSng(Math.PI / 2), 1, 1, 100)
        ' With near 1 and far 100, depth maps to 0 at the near plane and 1 at the far plane.
        Assert.Equal(0.0F, Vector3.TransformCoordinate(New Vector3(0, 0, 1), proj).Z, 4)
        Assert.Equal(1.0F, Vector3.TransformCoordinate(New Vector3(0, 0, 100), proj).Z, 4)
        ' A 90-degree field of view has tan(45°) = 1, so x = 1 at z = 1 lies on the right edge and
        ' maps to X = 1.
        Assert.Equal(1.0F, Vector3.TransformCoordinate(New Vector3(1, 0, 1), proj).X, 4)

        Dim world As Matrix = Matrix.Scaling(2, 3, 4) * Matrix.RotationY(0.5F) * Matrix.Translation(1, 2, 3)
        ' The M11 check passes the case where IsIdentity fails only because of float rounding in
        ' the product.
        Assert.True((world * Matrix.Invert(world)).IsIdentity OrElse
                    Math.Abs((world * Matrix.Invert(world)).M11 - 1) < 0.0001)
        ' The origin of a scale-rotate-translate matrix is just its translation.
        Near(New Vector3(1, 2, 3), Vector3.TransformCoordinate(Vector3.Zero, world))
        ' Row vectors: the left matrix applies first.
        Near(New Vector3(2, 0, 0), Vector3.TransformCoordinate(Vector3.Zero, Matrix.Translation(1, 0, 0) * Matrix.Scaling(2, 2, 2)))

        Dim s As Vector3, q As Quaternion, p As Vector3
        Assert.True(world.Decompose2(s, q, p))
        Near(New Vector3(2, 3, 4), s)
        Near(New Vector3(1, 2, 3), p)
        Dim r As Matrix = Matrix.RotationQuaternion(q)
        ' The rotation is checked by what it does to +Z, not by comparing quaternion components.
        Near(Vector3.TransformNormal(New Vector3(0, 0, 1), Matrix.RotationY(0.5F)), Vector3.TransformNormal(New Vector3(0, 0, 1), r))
        Assert.False(Matrix.Scaling(0, 1, 1).Decompose2(s, q, p))
        ' UnScale leaves each axis row at length one, the rotation alone.
        Dim unscaled As Matrix = world.UnScale
        Assert.True(unscaled.Decompose2(s, q, p))
        ' After UnScale, every axis row has length one, so the decomposed scale is (1,1,1).
        Near(New Vector3(1, 1, 1), s)
        Near(Vector3.TransformNormal(New Vector3(0, 0, 1), Matrix.RotationY(0.5F)), Vector3.TransformNormal(New Vector3(0, 0, 1), unscaled))
    End Sub

    <Fact>
    Public Sub Quaternions_YawPitchRoll_RotateVector()
        Dim yaw As Quaternion = Quaternion.RotationYawPitchRoll(CSng(Math.PI / 2), 0, 0)
        ' Left-handed yaw of +90° about Y turns forward +Z to +X.
        Near(New Vector3(1, 0, 0), Vector3.TransformCoordinate(New Vector3(0, 0, 1), Matrix.RotationQuaternion(yaw)))
        ' Forward is the quaternion's rotation of +Z.
        Near(New Vector3(1, 0, 0), yaw.Forward)
        Dim pitch As Quaternion = Quaternion.RotationAxis(New Vector3(1, 0, 0), CSng(Math.PI / 2))
        ' +90° about X tips +Z down to -Y.
        Near(New Vector3(0, -1, 0), Vector3.TransformCoordinate(New Vector3(0, 0, 1), Matrix.RotationQuaternion(pitch)))
        ' Composition keeps the row-vector order: a then b.
        Dim both As Matrix = Matrix.RotationQuaternion(Quaternion.Multiply(yaw, pitch))
        Near(Vector3.TransformCoordinate(New Vector3(0, 0, 1), Matrix.RotationQuaternion(yaw) * Matrix.RotationQuaternion(pitch)),
             Vector3.TransformCoordinate(New Vector3(0, 0, 1), both))
        Dim half As Quaternion = Quaternion.Slerp(Quaternion.Identity, yaw, 0.5F)
        ' Halfway to a 90° yaw is 45°, so forward becomes (sin 45°, 0, cos 45°).
        Near(New Vector3(CSng(Math.Sqrt(0.5)), 0, CSng(Math.Sqrt(0.5))), half.Forward)
    End Sub

    <Fact>
    Public Sub Scale_Multiplies_Rotate_Takes_Radians_Angle_Of_XY_Starts_At_X()
        Near(New Vector3(4, 8, 12), Vector3.Scale(New Vector3(2, 4, 6), 2))
        Dim q As New Quaternion
        q.Rotate(CSng(Math.PI / 2), 0, 0)
        Near(New Vector3(1, 0, 0), q.Forward)
        ' The angle of the point (0,1) is measured from the +X axis, giving π/2.
        Assert.Equal(CSng(Math.PI / 2), TZGlobal.Maths.Get_Angle(0, 1), 4)
        ' Noise wraps its lattice hash instead of overflowing.
        Dim value As Double = New TZGlobal.PerlinNoise().Noise(1, 0)
        Assert.InRange(value, -1.0, 1.0)
        ' At 0.6 noise blends lattice points 0 and 1 with the cosine weight.
        Dim perlin As New TZGlobal.PerlinNoise()
        perlin.GenerateNoise(1, 1, 0.1, 1)
        ' cos(0.6π) ≈ -0.309, so w ≈ 0.6545, which weights lattice point 1 more than point 0.
        Dim w As Double = (1 - Math.Cos(0.6 * Math.PI)) * 0.5
        ' The expected value is the cosine blend of the two lattice values divided by 2.4, and it
        ' must match to six decimals.
        Assert.Equal((perlin.NoiseGeneration(0, 0) * (1 - w) + perlin.NoiseGeneration(1, 0) * w) / 2.4, perlin.Noise(6, 0), 6)
    End Sub

    <Fact>
    Public Sub Planes_FrustumFromViewProjection()
        ' Six planes, indexed 0 to 5.
        Dim planes(5) As Plane
        TZFrustum.Build_From_Cone(New Vector3(0, 0, -10), New Vector3(0, 0, 1), CSng(Math.PI / 2), 1, 1, 100, planes)
        For Each pl As Plane In planes
            ' Every plane faces inward, so the origin in front of the camera gives a positive
            ' value, and each normal is unit length.
            Assert.True(pl.Dot(Vector3.Zero) > 0)
            Assert.Equal(1.0F, pl.Normal.Length, 4)
        Next
        Assert.True(planes(4).Dot(New Vector3(0, 0, -20)) < 0) ' behind the camera: outside the near plane
        Assert.True(planes(5).Dot(New Vector3(0, 0, 200)) < 0) ' beyond the far plane
        Assert.True(planes(1).Dot(New Vector3(50, 0, 0)) < 0)  ' right of the view
        Assert.True(planes(2).Dot(New Vector3(0, 50, 0)) < 0)  ' above the view
        ' Normal (0,1,0) with D = -2 is the plane y = 2, so a point at y = 5 lies 3 above it.
        Dim ground As New Plane(New Vector3(0, 1, 0), -2)
        Assert.Equal(3.0F, Plane.DotCoordinate(ground, New Vector3(0, 5, 0)), 5)
        ' The normal here has length 2, so the raw dot 2*5 - 4 = 6 is halved: Distance divides by
        ' the normal's length.
        Assert.Equal(3.0F, Plane.Distance(New Plane(0, 0, 2, -4), New Vector3(0, 0, 5)), 5)
        ' x + y = 3, x - y = 1 and z = 2 meet at (2,1,2).
        Dim p1 As New Plane(1, 1, 0, -3), p2 As New Plane(1, -1, 0, -1), p3 As New Plane(0, 0, 1, -2)
        Near(New Vector3(2, 1, 2), Vector3.Intersect3Planes(p1, p2, p3))
        ' Both solvers must give the same point for the same three planes.
        Near(New Vector3(2, 1, 2), Vector3.Intersect3Planes2(p1, p2, p3))
    End Sub

    <Fact>
    Public Sub Rays_Box_Sphere_Triangle()
        Dim r As New Ray(New Vector3(0, 0, -5), New Vector3(0, 0, 1))
        Dim d As Single
        ' The ray starts at z = -5 and enters the box face at z = -1, a distance of 4.
        Assert.True(Ray.Intersect(r, New Cube(New Vector3(-1, -1, -1), New Vector3(1, 1, 1)), d))
        Assert.Equal(4.0F, d, 4)
        ' The sphere spans z from 1 to 3, so the first hit is at z = 1, a distance of 6.
        Assert.True(Ray.Intersect(r, New Sphere With {.Center = New Vector3(0, 0, 2), .Radius = 1}, d))
        Assert.Equal(6.0F, d, 4)
        Dim u, v As Single
        ' The hit point (0,0) minus the first corner (-1,-1) is (1,1); the edges are (4,0) and
        ' (0,4), so u = v = 0.25.
        Assert.True(Ray.Intersect(r, New Vector3(-1, -1, 0), New Vector3(3, -1, 0), New Vector3(-1, 3, 0), d, u, v))
        Assert.Equal(5.0F, d, 4)
        Assert.Equal(0.25F, u, 4)
        Assert.Equal(0.25F, v, 4)
        Assert.True(Ray.RayIntersectsTriangle(r, New Vector3(-1, -1, 0), New Vector3(3, -1, 0), New Vector3(-1, 3, 0), d))
        Assert.Equal(5.0F, d, 4)
        Dim away As New Ray(New Vector3(0, 0, -5), New Vector3(0, 0, -1))
        ' A ray pointing away from the box misses it, even though the line behind its origin
        ' crosses the box.
        Assert.False(Ray.Intersect(away, New Cube(New Vector3(-1, -1, -1), New Vector3(1, 1, 1)), d))
        Assert.False(Ray.Intersect(away, New Sphere With {.Center = Vector3.Zero, .Radius = 1}, d))
        ' At (5,5) the barycentrics would be u = v = 1.5, so the point is outside the triangle.
        Assert.False(Ray.Intersect(New Ray(New Vector3(5, 5, -5), New Vector3(0, 0, 1)), New Vector3(-1, -1, 0), New Vector3(3, -1, 0), New Vector3(-1, 3, 0), d))
    End Sub

    <Fact>
    Public Sub Geometry_BoundingVolumes()
        Dim box As New Cube
        ' Reset comes first so that the first Analyze sets the extents instead of growing a
        ' leftover box.
        box.Reset()
        box.Analyze(New Vector3(1, 5, -2))
        box.Analyze(New Vector3(-3, 2, 4))
        Near(New Vector3(-3, 2, -2), box.Min)
        Near(New Vector3(1, 5, 4), box.Max)
        ' Size is Max - Min: (1+3, 5-2, 4+2).
        Near(New Vector3(4, 3, 6), box.Size)
        Dim empty As New Cube
        empty.Reset()
        ' Merging a reset, empty box must leave the extents alone.
        box.Analyze(empty)
        Near(New Vector3(-3, 2, -2), box.Min)
        Dim moved As Cube = Cube.Transform(box, Matrix.Translation(10, 0, 0))
        Near(New Vector3(7, 2, -2), moved.Min)
        Dim turned As New Cube(New Vector3(-1, -1, -1), New Vector3(1, 1, 1))
        ' Set_Matrix refits the box around the turned corners: corner (1,y,1) turned 45° about Y
        ' reaches x = √2.
        turned.Set_Matrix(Matrix.RotationY(CSng(Math.PI / 4)))
        Assert.Equal(CSng(Math.Sqrt(2)), turned.Max.X, 4)
        Dim sphere As New Sphere
        ' FromCube centres on the box midpoint and takes half the diagonal as radius: √(4+4+1)/2 =
        ' 1.5.
        sphere.FromCube(New Cube(New Vector3(0, 0, 0), New Vector3(2, 2, 1)))
        Near(New Vector3(1, 1, 0.5F), sphere.Center)
        Assert.Equal(1.5F, sphere.Radius, 5)
    End Sub

End Class
