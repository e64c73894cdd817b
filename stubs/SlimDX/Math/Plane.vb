' Stand-in for SlimDX's Plane: the field Normal (three floats) then D (16 bytes); a point p lies on
' the plane when Normal . p + D = 0. The math is done by SharpDX.Mathematics.
Namespace SlimDX

    Public Structure Plane
        Public Normal As Vector3
        Public D As Single

        Public Sub New(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single)
            Normal = New Vector3(a, b, c)
            Me.D = d
        End Sub

        Public Sub New(ByVal value As Vector4)
            Me.New(value.X, value.Y, value.Z, value.W)
        End Sub

        Public Sub New(ByVal normal As Vector3, ByVal d As Single)
            Me.Normal = normal
            Me.D = d
        End Sub

        Public Sub New(ByVal point As Vector3, ByVal normal As Vector3)
            Dim p As New SharpDX.Plane(point.ToDX(), normal.ToDX())
            Me.Normal = Vector3.FromDX(p.Normal)
            D = p.D
        End Sub

        ''' <summary>
        ''' Unit normal along (point2 - point1) x (point3 - point1).
        ''' </summary>
        Public Sub New(ByVal point1 As Vector3, ByVal point2 As Vector3, ByVal point3 As Vector3)
            Dim p As New SharpDX.Plane(point1.ToDX(), point2.ToDX(), point3.ToDX())
            Normal = Vector3.FromDX(p.Normal)
            D = p.D
        End Sub

        Friend Function ToDX() As SharpDX.Plane
            Return New SharpDX.Plane(Normal.ToDX(), D)
        End Function

        Friend Shared Function FromDX(ByVal p As SharpDX.Plane) As Plane
            Return New Plane(p.Normal.X, p.Normal.Y, p.Normal.Z, p.D)
        End Function

        ''' <summary>
        ''' Scales the normal to unit length and D with it.
        ''' </summary>
        Public Sub Normalize()
            Dim p As Plane = Normalize(Me)
            Normal = p.Normal
            D = p.D
        End Sub

        Public Shared Function Normalize(ByVal plane As Plane) As Plane
            Return FromDX(SharpDX.Plane.Normalize(plane.ToDX()))
        End Function

        ''' <summary>
        ''' Normal . point + D.
        ''' </summary>
        Public Shared Function DotCoordinate(ByVal plane As Plane, ByVal point As Vector3) As Single
            Return SharpDX.Plane.DotCoordinate(plane.ToDX(), point.ToDX())
        End Function

        ''' <summary>
        ''' Normal . normal (D is left out).
        ''' </summary>
        Public Shared Function DotNormal(ByVal plane As Plane, ByVal normal As Vector3) As Single
            Return SharpDX.Plane.DotNormal(plane.ToDX(), normal.ToDX())
        End Function

        ''' <summary>
        ''' (A, B, C, D) . (X, Y, Z, W).
        ''' </summary>
        Public Shared Function Dot(ByVal plane As Plane, ByVal point As Vector4) As Single
            Return SharpDX.Plane.Dot(plane.ToDX(), point.ToDX())
        End Function

        ''' <summary>
        ''' The plane as a row vector (A, B, C, D) times the matrix; to move a plane by a transform,
        ''' pass the inverse transpose of that transform.
        ''' </summary>
        Public Shared Function Transform(ByVal plane As Plane, ByVal transformation As Matrix) As Plane
            Dim v As SharpDX.Vector4 = SharpDX.Vector4.Transform(New SharpDX.Vector4(plane.Normal.ToDX(), plane.D), transformation.ToDX())
            Return New Plane(v.X, v.Y, v.Z, v.W)
        End Function

        ''' <summary>
        ''' Where the line through start and end meets the plane; False (and intersectPoint left
        ''' unchanged) when the line runs parallel to it.
        ''' </summary>
        Public Shared Function Intersects(ByRef plane As Plane, ByRef start As Vector3, ByRef [end] As Vector3, ByRef intersectPoint As Vector3) As Boolean
            Dim dx As SharpDX.Plane = plane.ToDX()
            Dim origin As SharpDX.Vector3 = start.ToDX()
            Dim direction As SharpDX.Vector3 = [end].ToDX() - origin
            Dim denominator As Single = SharpDX.Plane.DotNormal(dx, direction)
            If denominator = 0 Then Return False
            intersectPoint = Vector3.FromDX(origin - direction * (SharpDX.Plane.DotCoordinate(dx, origin) / denominator))
            Return True
        End Function

        Public Shared Function Multiply(ByVal plane As Plane, ByVal scale As Single) As Plane
            Return FromDX(SharpDX.Plane.Multiply(plane.ToDX(), scale))
        End Function
    End Structure

End Namespace
