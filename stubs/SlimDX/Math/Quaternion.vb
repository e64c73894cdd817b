' Stand-in for SlimDX's Quaternion: four floats X, Y, Z, W (16 bytes); the math is done by
' SharpDX.Mathematics, in the Direct3D order (a * b rotates by a, then by b).
Namespace SlimDX

    Public Structure Quaternion
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Friend Function ToDX() As SharpDX.Quaternion
            Return New SharpDX.Quaternion(X, Y, Z, W)
        End Function

        Friend Shared Function FromDX(ByVal q As SharpDX.Quaternion) As Quaternion
            Return New Quaternion(q.X, q.Y, q.Z, q.W)
        End Function

        Public Shared ReadOnly Property Identity As Quaternion
            Get
                Return New Quaternion(0, 0, 0, 1)
            End Get
        End Property

        Public Shared Sub Add(ByRef left As Quaternion, ByRef right As Quaternion, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Add(left.ToDX(), right.ToDX()))
        End Sub

        Public Shared Sub Subtract(ByRef left As Quaternion, ByRef right As Quaternion, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Subtract(left.ToDX(), right.ToDX()))
        End Sub

        ''' <summary>
        ''' Component by component.
        ''' </summary>
        Public Shared Sub Divide(ByRef left As Quaternion, ByRef right As Quaternion, ByRef result As Quaternion)
            result = New Quaternion(left.X / right.X, left.Y / right.Y, left.Z / right.Z, left.W / right.W)
        End Sub

        ''' <summary>
        ''' The rotation left followed by the rotation right, so that the rotation matrix of the
        ''' result equals RotationQuaternion(left) * RotationQuaternion(right).
        ''' </summary>
        Public Shared Sub Multiply(ByRef left As Quaternion, ByRef right As Quaternion, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Multiply(right.ToDX(), left.ToDX()))
        End Sub

        Public Shared Sub Barycentric(ByRef value1 As Quaternion, ByRef value2 As Quaternion, ByRef value3 As Quaternion, ByVal amount1 As Single, ByVal amount2 As Single, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Barycentric(value1.ToDX(), value2.ToDX(), value3.ToDX(), amount1, amount2))
        End Sub

        Public Shared Sub Conjugate(ByRef value As Quaternion, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Conjugate(value.ToDX()))
        End Sub

        Public Shared Sub Slerp(ByRef start As Quaternion, ByRef [end] As Quaternion, ByVal amount As Single, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.Slerp(start.ToDX(), [end].ToDX(), amount))
        End Sub

        ''' <summary>
        ''' Reads only the upper 3x3 block, so M44 (and the fourth row and column) may hold anything.
        ''' </summary>
        Public Shared Sub RotationMatrix(ByRef matrix As Matrix, ByRef result As Quaternion)
            Dim m As New SharpDX.Matrix3x3(matrix.M11, matrix.M12, matrix.M13, matrix.M21, matrix.M22, matrix.M23, matrix.M31, matrix.M32, matrix.M33)
            Dim q As SharpDX.Quaternion
            SharpDX.Quaternion.RotationMatrix(m, q)
            result = FromDX(q)
        End Sub

        Public Shared Sub RotationAxis(ByRef axis As Vector3, ByVal angle As Single, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.RotationAxis(axis.ToDX(), angle))
        End Sub

        Public Shared Sub RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single, ByRef result As Quaternion)
            result = FromDX(SharpDX.Quaternion.RotationYawPitchRoll(yaw, pitch, roll))
        End Sub

        Public Shared Function Normalize(ByVal quaternion As Quaternion) As Quaternion
            Return FromDX(SharpDX.Quaternion.Normalize(quaternion.ToDX()))
        End Function

        ''' <summary>
        ''' Exact compare of the four components.
        ''' </summary>
        Public Overloads Shared Function Equals(ByRef value1 As Quaternion, ByRef value2 As Quaternion) As Boolean
            Return value1.X = value2.X AndAlso value1.Y = value2.Y AndAlso value1.Z = value2.Z AndAlso value1.W = value2.W
        End Function
    End Structure

End Namespace
