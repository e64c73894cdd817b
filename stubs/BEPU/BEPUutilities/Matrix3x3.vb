' Stand-in for BEPUutilities.Matrix3x3: real math. Row vectors (v' = v * M), right-handed:
' Right is row 1, Up row 2, Backward row 3; Left, Down and Forward are their negations.
Namespace BEPUutilities

    Public Structure Matrix3x3
        Public M11 As Single, M12 As Single, M13 As Single
        Public M21 As Single, M22 As Single, M23 As Single
        Public M31 As Single, M32 As Single, M33 As Single

        Public Sub New(m11 As Single, m12 As Single, m13 As Single, m21 As Single, m22 As Single, m23 As Single, m31 As Single, m32 As Single, m33 As Single)
            Me.M11 = m11 : Me.M12 = m12 : Me.M13 = m13
            Me.M21 = m21 : Me.M22 = m22 : Me.M23 = m23
            Me.M31 = m31 : Me.M32 = m32 : Me.M33 = m33
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3x3
            Get
                Return New Matrix3x3(1, 0, 0, 0, 1, 0, 0, 0, 1)
            End Get
        End Property

        Public Property Right As Vector3
            Get
                Return New Vector3(M11, M12, M13)
            End Get
            Set(value As Vector3)
                M11 = value.X : M12 = value.Y : M13 = value.Z
            End Set
        End Property
        Public Property Left As Vector3
            Get
                Return -Right
            End Get
            Set(value As Vector3)
                Right = -value
            End Set
        End Property
        Public Property Up As Vector3
            Get
                Return New Vector3(M21, M22, M23)
            End Get
            Set(value As Vector3)
                M21 = value.X : M22 = value.Y : M23 = value.Z
            End Set
        End Property
        Public Property Down As Vector3
            Get
                Return -Up
            End Get
            Set(value As Vector3)
                Up = -value
            End Set
        End Property
        Public Property Backward As Vector3
            Get
                Return New Vector3(M31, M32, M33)
            End Get
            Set(value As Vector3)
                M31 = value.X : M32 = value.Y : M33 = value.Z
            End Set
        End Property
        Public Property Forward As Vector3
            Get
                Return -Backward
            End Get
            Set(value As Vector3)
                Backward = -value
            End Set
        End Property

        Public Function Determinant() As Single
            Return M11 * (M22 * M33 - M23 * M32) - M12 * (M21 * M33 - M23 * M31) + M13 * (M21 * M32 - M22 * M31)
        End Function

        Public Shared Sub CreateScale(scale As Single, ByRef result As Matrix3x3)
            result = New Matrix3x3(scale, 0, 0, 0, scale, 0, 0, 0, scale)
        End Sub

        Public Shared Sub Negate(ByRef matrix As Matrix3x3, ByRef result As Matrix3x3)
            Dim m As Matrix3x3 = matrix
            result = New Matrix3x3(-m.M11, -m.M12, -m.M13, -m.M21, -m.M22, -m.M23, -m.M31, -m.M32, -m.M33)
        End Sub

        Public Shared Sub Subtract(ByRef a As Matrix3x3, ByRef b As Matrix3x3, ByRef result As Matrix3x3)
            Dim x As Matrix3x3 = a, y As Matrix3x3 = b
            result = New Matrix3x3(x.M11 - y.M11, x.M12 - y.M12, x.M13 - y.M13,
                                   x.M21 - y.M21, x.M22 - y.M22, x.M23 - y.M23,
                                   x.M31 - y.M31, x.M32 - y.M32, x.M33 - y.M33)
        End Sub

        ''' <summary>Product a * b (apply a, then b, to row vectors).</summary>
        Public Shared Function Multiply(a As Matrix3x3, b As Matrix3x3) As Matrix3x3
            Return New Matrix3x3(a.M11 * b.M11 + a.M12 * b.M21 + a.M13 * b.M31, a.M11 * b.M12 + a.M12 * b.M22 + a.M13 * b.M32, a.M11 * b.M13 + a.M12 * b.M23 + a.M13 * b.M33,
                                 a.M21 * b.M11 + a.M22 * b.M21 + a.M23 * b.M31, a.M21 * b.M12 + a.M22 * b.M22 + a.M23 * b.M32, a.M21 * b.M13 + a.M22 * b.M23 + a.M23 * b.M33,
                                 a.M31 * b.M11 + a.M32 * b.M21 + a.M33 * b.M31, a.M31 * b.M12 + a.M32 * b.M22 + a.M33 * b.M32, a.M31 * b.M13 + a.M32 * b.M23 + a.M33 * b.M33)
        End Function

        Public Shared Function Multiply(m As Matrix3x3, s As Single) As Matrix3x3
            Return New Matrix3x3(m.M11 * s, m.M12 * s, m.M13 * s, m.M21 * s, m.M22 * s, m.M23 * s, m.M31 * s, m.M32 * s, m.M33 * s)
        End Function

        Public Shared Function Transpose(m As Matrix3x3) As Matrix3x3
            Return New Matrix3x3(m.M11, m.M21, m.M31, m.M12, m.M22, m.M32, m.M13, m.M23, m.M33)
        End Function

        ''' <summary>Row vector v times m.</summary>
        Public Shared Function Transform(v As Vector3, m As Matrix3x3) As Vector3
            Return New Vector3(v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31,
                               v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32,
                               v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33)
        End Function

        ''' <summary>Rotation by angle (radians, counter-clockwise seen from the axis tip) about a unit axis.</summary>
        Public Shared Function CreateFromAxisAngle(axis As Vector3, angle As Single) As Matrix3x3
            Dim x As Single = axis.X, y As Single = axis.Y, z As Single = axis.Z
            Dim s As Single = CSng(Math.Sin(angle)), c As Single = CSng(Math.Cos(angle)), t As Single = 1 - c
            Return New Matrix3x3(t * x * x + c, t * x * y + s * z, t * x * z - s * y,
                                 t * x * y - s * z, t * y * y + c, t * y * z + s * x,
                                 t * x * z + s * y, t * y * z - s * x, t * z * z + c)
        End Function

        ''' <summary>Rotation matrix of a unit quaternion.</summary>
        Public Shared Function CreateFromQuaternion(q As Quaternion) As Matrix3x3
            Dim xx As Single = q.X * q.X, yy As Single = q.Y * q.Y, zz As Single = q.Z * q.Z
            Dim xy As Single = q.X * q.Y, xz As Single = q.X * q.Z, yz As Single = q.Y * q.Z
            Dim wx As Single = q.W * q.X, wy As Single = q.W * q.Y, wz As Single = q.W * q.Z
            Return New Matrix3x3(1 - 2 * (yy + zz), 2 * (xy + wz), 2 * (xz - wy),
                                 2 * (xy - wz), 1 - 2 * (xx + zz), 2 * (yz + wx),
                                 2 * (xz + wy), 2 * (yz - wx), 1 - 2 * (xx + yy))
        End Function

        ''' <summary>
        ''' Inverse of matrix. A singular matrix is inverted on the rows and columns that are not
        ''' entirely zero; the rest of the result is zero (the zero matrix gives zero).
        ''' </summary>
        Public Shared Sub AdaptiveInvert(ByRef matrix As Matrix3x3, ByRef result As Matrix3x3)
            Dim m As Matrix3x3 = matrix
            Dim a(,) As Single = {{m.M11, m.M12, m.M13}, {m.M21, m.M22, m.M23}, {m.M31, m.M32, m.M33}}
            Dim keep As New List(Of Integer)
            For i As Integer = 0 To 2
                If a(i, 0) <> 0 OrElse a(i, 1) <> 0 OrElse a(i, 2) <> 0 OrElse a(0, i) <> 0 OrElse a(1, i) <> 0 OrElse a(2, i) <> 0 Then keep.Add(i)
            Next
            Dim r(2, 2) As Single
            Dim n As Integer = keep.Count
            If n = 3 Then
                Dim det As Single = m.Determinant()
                ' A matrix with a zero determinant and no all-zero row or column gives the zero
                ' matrix here. BEPU's AdaptiveInvert instead falls back to inverting a nonsingular
                ' submatrix.
                If det <> 0 Then
                    For i As Integer = 0 To 2
                        For j As Integer = 0 To 2
                            ' r(i, j) = cofactor(j, i) / det
                            Dim r0 As Integer = (j + 1) Mod 3, r1 As Integer = (j + 2) Mod 3, c0 As Integer = (i + 1) Mod 3, c1 As Integer = (i + 2) Mod 3
                            r(i, j) = (a(r0, c0) * a(r1, c1) - a(r0, c1) * a(r1, c0)) / det
                        Next
                    Next
                End If
            ElseIf n = 2 Then
                Dim p As Integer = keep(0), q As Integer = keep(1)
                Dim det As Single = a(p, p) * a(q, q) - a(p, q) * a(q, p)
                If det <> 0 Then
                    r(p, p) = a(q, q) / det : r(q, q) = a(p, p) / det
                    r(p, q) = -a(p, q) / det : r(q, p) = -a(q, p) / det
                End If
            ElseIf n = 1 Then
                Dim p As Integer = keep(0)
                If a(p, p) <> 0 Then r(p, p) = 1 / a(p, p)
            End If
            result = New Matrix3x3(r(0, 0), r(0, 1), r(0, 2), r(1, 0), r(1, 1), r(1, 2), r(2, 0), r(2, 1), r(2, 2))
        End Sub
    End Structure

End Namespace
