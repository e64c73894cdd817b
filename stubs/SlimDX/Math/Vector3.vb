' Stand-in for SlimDX's Vector3: three floats (12 bytes); the math is done by SharpDX.Mathematics.
Namespace SlimDX

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Friend Function ToDX() As SharpDX.Vector3
            Return New SharpDX.Vector3(X, Y, Z)
        End Function

        Friend Shared Function FromDX(ByVal v As SharpDX.Vector3) As Vector3
            Return New Vector3(v.X, v.Y, v.Z)
        End Function

        ''' <summary>
        ''' Leaves a zero-length vector unchanged.
        ''' </summary>
        Public Sub Normalize()
            Dim v As SharpDX.Vector3 = ToDX()
            v.Normalize()
            X = v.X
            Y = v.Y
            Z = v.Z
        End Sub

        Public Shared Function Reflect(ByVal vector As Vector3, ByVal normal As Vector3) As Vector3
            Return FromDX(SharpDX.Vector3.Reflect(vector.ToDX(), normal.ToDX()))
        End Function

        Public Shared Function Cross(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return FromDX(SharpDX.Vector3.Cross(left.ToDX(), right.ToDX()))
        End Function

        Public Shared Function TransformNormal(ByVal normal As Vector3, ByVal transformation As Matrix) As Vector3
            Return FromDX(SharpDX.Vector3.TransformNormal(normal.ToDX(), transformation.ToDX()))
        End Function

        ''' <summary>
        ''' Screen point (pixels, depth in minZ..maxZ) back to the space the matrix projects from.
        ''' </summary>
        Public Shared Function Unproject(ByVal vector As Vector3, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single, ByVal worldViewProjection As Matrix) As Vector3
            Return FromDX(SharpDX.Vector3.Unproject(vector.ToDX(), x, y, width, height, minZ, maxZ, worldViewProjection.ToDX()))
        End Function

        Public Shared Sub Unproject(ByRef vector As Vector3, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single, ByRef worldViewProjection As Matrix, ByRef result As Vector3)
            result = Unproject(vector, x, y, width, height, minZ, maxZ, worldViewProjection)
        End Sub

        ''' <summary>
        ''' Point to screen: x + (1 + p.X) * width / 2, y + (1 - p.Y) * height / 2, minZ + p.Z * (maxZ - minZ).
        ''' </summary>
        Public Shared Sub Project(ByRef vector As Vector3, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single, ByRef worldViewProjection As Matrix, ByRef result As Vector3)
            result = FromDX(SharpDX.Vector3.Project(vector.ToDX(), x, y, width, height, minZ, maxZ, worldViewProjection.ToDX()))
        End Sub

        ''' <summary>
        ''' value1 + f * (value2 - value1) + g * (value3 - value1).
        ''' </summary>
        Public Shared Sub Barycentric(ByRef value1 As Vector3, ByRef value2 As Vector3, ByRef value3 As Vector3, ByVal amount1 As Single, ByVal amount2 As Single, ByRef result As Vector3)
            result = FromDX(SharpDX.Vector3.Barycentric(value1.ToDX(), value2.ToDX(), value3.ToDX(), amount1, amount2))
        End Sub

        Public Shared Operator +(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator

        Public Shared Operator -(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
        End Operator

        Public Shared Operator -(ByVal value As Vector3) As Vector3
            Return New Vector3(-value.X, -value.Y, -value.Z)
        End Operator
    End Structure

End Namespace
