' Stand-in for BEPUutilities.Quaternion: real math (X, Y, Z vector part, W scalar part).
Namespace BEPUutilities

    Public Structure Quaternion
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(x As Single, y As Single, z As Single, w As Single)
            Me.X = x : Me.Y = y : Me.Z = z : Me.W = w
        End Sub

        Public Shared ReadOnly Property Identity As Quaternion
            Get
                Return New Quaternion(0, 0, 0, 1)
            End Get
        End Property

        ''' <summary>Hamilton product a * b: rotating by the result rotates by b first, then by a.</summary>
        Public Shared Function Multiply(a As Quaternion, b As Quaternion) As Quaternion
            Return New Quaternion(a.W * b.X + a.X * b.W + a.Y * b.Z - a.Z * b.Y,
                                  a.W * b.Y - a.X * b.Z + a.Y * b.W + a.Z * b.X,
                                  a.W * b.Z + a.X * b.Y - a.Y * b.X + a.Z * b.W,
                                  a.W * b.W - a.X * b.X - a.Y * b.Y - a.Z * b.Z)
        End Function

        ''' <summary>Unit quaternion; a zero quaternion gives the identity.</summary>
        Public Shared Function Normalize(q As Quaternion) As Quaternion
            Dim l As Double = Math.Sqrt(q.X * q.X + q.Y * q.Y + q.Z * q.Z + q.W * q.W)
            ' A zero quaternion gives the identity in this stub; BEPU's Normalize multiplies by
            ' the inverse length with no zero check, so there it gives NaN components.
            If l = 0 Then Return Identity
            Return New Quaternion(CSng(q.X / l), CSng(q.Y / l), CSng(q.Z / l), CSng(q.W / l))
        End Function

        ''' <summary>Quaternion of the rotation part of r (orthonormal rows expected).</summary>
        Public Shared Function CreateFromRotationMatrix(r As Matrix3x3) As Quaternion
            Dim t As Single = r.M11 + r.M22 + r.M33, s As Double
            If t > 0 Then
                s = Math.Sqrt(t + 1.0) * 2
                Return Normalize(New Quaternion(CSng((r.M23 - r.M32) / s), CSng((r.M31 - r.M13) / s), CSng((r.M12 - r.M21) / s), CSng(0.25 * s)))
            ElseIf r.M11 >= r.M22 AndAlso r.M11 >= r.M33 Then
                s = Math.Sqrt(1.0 + r.M11 - r.M22 - r.M33) * 2
                Return Normalize(New Quaternion(CSng(0.25 * s), CSng((r.M12 + r.M21) / s), CSng((r.M31 + r.M13) / s), CSng((r.M23 - r.M32) / s)))
            ElseIf r.M22 > r.M33 Then
                s = Math.Sqrt(1.0 + r.M22 - r.M11 - r.M33) * 2
                Return Normalize(New Quaternion(CSng((r.M12 + r.M21) / s), CSng(0.25 * s), CSng((r.M23 + r.M32) / s), CSng((r.M31 - r.M13) / s)))
            Else
                s = Math.Sqrt(1.0 + r.M33 - r.M11 - r.M22) * 2
                Return Normalize(New Quaternion(CSng((r.M31 + r.M13) / s), CSng((r.M23 + r.M32) / s), CSng(0.25 * s), CSng((r.M12 - r.M21) / s)))
            End If
        End Function
    End Structure

End Namespace
