' Stand-in for SlimDX's Matrix: 16 floats (64 bytes), row-major M11..M44, row vectors, left-handed
' (the Direct3D conventions); the math is done by SharpDX.Mathematics.
Namespace SlimDX

    Public Structure Matrix
        Public M11 As Single
        Public M12 As Single
        Public M13 As Single
        Public M14 As Single
        Public M21 As Single
        Public M22 As Single
        Public M23 As Single
        Public M24 As Single
        Public M31 As Single
        Public M32 As Single
        Public M33 As Single
        Public M34 As Single
        Public M41 As Single
        Public M42 As Single
        Public M43 As Single
        Public M44 As Single

        Friend Function ToDX() As SharpDX.Matrix
            Return New SharpDX.Matrix(M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44)
        End Function

        Friend Shared Function FromDX(ByVal m As SharpDX.Matrix) As Matrix
            Return New Matrix With {
                .M11 = m.M11, .M12 = m.M12, .M13 = m.M13, .M14 = m.M14,
                .M21 = m.M21, .M22 = m.M22, .M23 = m.M23, .M24 = m.M24,
                .M31 = m.M31, .M32 = m.M32, .M33 = m.M33, .M34 = m.M34,
                .M41 = m.M41, .M42 = m.M42, .M43 = m.M43, .M44 = m.M44}
        End Function

        ''' <summary>
        ''' Zero-based: (0, 0) is M11, (3, 2) is M43.
        ''' </summary>
        Default Public Property Item(ByVal row As Integer, ByVal column As Integer) As Single
            Get
                ' Row and column are not checked on their own, only through row * 4 + column: (0,
                ' 5) reads M22 and (1, -1) reads M14, and only a sum outside 0..15 throws, always
                ' naming row. SlimDX checks each against 0..3 and throws for either one.
                Select Case row * 4 + column
                    Case 0 : Return M11
                    Case 1 : Return M12
                    Case 2 : Return M13
                    Case 3 : Return M14
                    Case 4 : Return M21
                    Case 5 : Return M22
                    Case 6 : Return M23
                    Case 7 : Return M24
                    Case 8 : Return M31
                    Case 9 : Return M32
                    Case 10 : Return M33
                    Case 11 : Return M34
                    Case 12 : Return M41
                    Case 13 : Return M42
                    Case 14 : Return M43
                    Case 15 : Return M44
                End Select
                Throw New ArgumentOutOfRangeException(NameOf(row))
            End Get
            Set(ByVal value As Single)
                ' The setter folds the index the same way, so (0, 5) writes M22.
                Select Case row * 4 + column
                    Case 0 : M11 = value
                    Case 1 : M12 = value
                    Case 2 : M13 = value
                    Case 3 : M14 = value
                    Case 4 : M21 = value
                    Case 5 : M22 = value
                    Case 6 : M23 = value
                    Case 7 : M24 = value
                    Case 8 : M31 = value
                    Case 9 : M32 = value
                    Case 10 : M33 = value
                    Case 11 : M34 = value
                    Case 12 : M41 = value
                    Case 13 : M42 = value
                    Case 14 : M43 = value
                    Case 15 : M44 = value
                    Case Else : Throw New ArgumentOutOfRangeException(NameOf(row))
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Zero-based column: Columns(1) is (M12, M22, M32, M42).
        ''' </summary>
        Public Property Columns(ByVal column As Integer) As Vector4
            Get
                Return New Vector4(Item(0, column), Item(1, column), Item(2, column), Item(3, column))
            End Get
            Set(ByVal value As Vector4)
                Item(0, column) = value.X
                Item(1, column) = value.Y
                Item(2, column) = value.Z
                Item(3, column) = value.W
            End Set
        End Property

        Public Shared ReadOnly Property Zero As Matrix
            Get
                Return New Matrix
            End Get
        End Property

        Public ReadOnly Property IsIdentity As Boolean
            Get
                Return ToDX().IsIdentity
            End Get
        End Property

        ''' <summary>
        ''' Inverts in place; a singular matrix becomes Zero.
        ''' </summary>
        Public Sub Invert()
            Dim m As SharpDX.Matrix = SharpDX.Matrix.Invert(ToDX())
            For i As Integer = 0 To 15
                Item(i \ 4, i Mod 4) = m(i)
            Next
        End Sub

        Public Shared Sub Invert(ByRef matrix As Matrix, ByRef result As Matrix)
            result = FromDX(SharpDX.Matrix.Invert(matrix.ToDX()))
        End Sub

        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return FromDX(SharpDX.Matrix.Scaling(x, y, z))
        End Function

        Public Shared Sub OrthoLH(ByVal width As Single, ByVal height As Single, ByVal znear As Single, ByVal zfar As Single, ByRef result As Matrix)
            result = FromDX(SharpDX.Matrix.OrthoLH(width, height, znear, zfar))
        End Sub

        Public Shared Sub OrthoOffCenterLH(ByVal left As Single, ByVal right As Single, ByVal bottom As Single, ByVal top As Single, ByVal znear As Single, ByVal zfar As Single, ByRef result As Matrix)
            result = FromDX(SharpDX.Matrix.OrthoOffCenterLH(left, right, bottom, top, znear, zfar))
        End Sub

        Public Shared Sub LookAtLH(ByRef eye As Vector3, ByRef target As Vector3, ByRef up As Vector3, ByRef result As Matrix)
            result = FromDX(SharpDX.Matrix.LookAtLH(eye.ToDX(), target.ToDX(), up.ToDX()))
        End Sub

        Public Shared Sub PerspectiveFovLH(ByVal fov As Single, ByVal aspect As Single, ByVal znear As Single, ByVal zfar As Single, ByRef result As Matrix)
            result = FromDX(SharpDX.Matrix.PerspectiveFovLH(fov, aspect, znear, zfar))
        End Sub

        ''' <summary>
        ''' 2D transform in the XY plane, applied in this order: scaling about scalingCenter along axes
        ''' turned by scalingRotation, rotation about rotationCenter, then translation.
        ''' </summary>
        Public Shared Sub Transformation2D(ByRef scalingCenter As Vector2, ByVal scalingRotation As Single, ByRef scaling As Vector2, ByRef rotationCenter As Vector2, ByVal rotation As Single, ByRef translation As Vector2, ByRef result As Matrix)
            Dim m As SharpDX.Matrix = SharpDX.Matrix.Translation(-scalingCenter.X, -scalingCenter.Y, 0)
            m *= SharpDX.Matrix.RotationZ(-scalingRotation)
            m *= SharpDX.Matrix.Scaling(scaling.X, scaling.Y, 1)
            m *= SharpDX.Matrix.RotationZ(scalingRotation)
            m *= SharpDX.Matrix.Translation(scalingCenter.X - rotationCenter.X, scalingCenter.Y - rotationCenter.Y, 0)
            m *= SharpDX.Matrix.RotationZ(rotation)
            m *= SharpDX.Matrix.Translation(rotationCenter.X + translation.X, rotationCenter.Y + translation.Y, 0)
            result = FromDX(m)
        End Sub

        Public Shared Operator *(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return FromDX(SharpDX.Matrix.Multiply(left.ToDX(), right.ToDX()))
        End Operator
    End Structure

End Namespace
