' Stand-in for BEPUutilities.Matrix and AffineTransform: real math. Row vectors, translation in
' the fourth row (M41, M42, M43), as BEPU v1.
Namespace BEPUutilities

    Public Structure Matrix
        Public M11 As Single, M12 As Single, M13 As Single, M14 As Single
        Public M21 As Single, M22 As Single, M23 As Single, M24 As Single
        Public M31 As Single, M32 As Single, M33 As Single, M34 As Single
        Public M41 As Single, M42 As Single, M43 As Single, M44 As Single

        Public Sub New(m11 As Single, m12 As Single, m13 As Single, m14 As Single,
                       m21 As Single, m22 As Single, m23 As Single, m24 As Single,
                       m31 As Single, m32 As Single, m33 As Single, m34 As Single,
                       m41 As Single, m42 As Single, m43 As Single, m44 As Single)
            Me.M11 = m11 : Me.M12 = m12 : Me.M13 = m13 : Me.M14 = m14
            Me.M21 = m21 : Me.M22 = m22 : Me.M23 = m23 : Me.M24 = m24
            Me.M31 = m31 : Me.M32 = m32 : Me.M33 = m33 : Me.M34 = m34
            Me.M41 = m41 : Me.M42 = m42 : Me.M43 = m43 : Me.M44 = m44
        End Sub

        Public Property Translation As Vector3
            Get
                Return New Vector3(M41, M42, M43)
            End Get
            Set(value As Vector3)
                M41 = value.X : M42 = value.Y : M43 = value.Z
            End Set
        End Property

        ''' <summary>Rigid transform: rotation by q, then translation by position.</summary>
        Public Shared Function CreateRigid(q As Quaternion, position As Vector3) As Matrix
            Dim r As Matrix3x3 = Matrix3x3.CreateFromQuaternion(q)
            Return New Matrix(r.M11, r.M12, r.M13, 0, r.M21, r.M22, r.M23, 0, r.M31, r.M32, r.M33, 0, position.X, position.Y, position.Z, 1)
        End Function

        ''' <summary>The upper-left 3x3 block.</summary>
        Public Function Linear() As Matrix3x3
            Return New Matrix3x3(M11, M12, M13, M21, M22, M23, M31, M32, M33)
        End Function
    End Structure

    ''' <summary>Linear transform then translation: p' = p * LinearTransform + Translation.</summary>
    Public Structure AffineTransform
        Public LinearTransform As Matrix3x3
        Public Translation As Vector3

        Public Property Matrix As Matrix
            Get
                Dim l As Matrix3x3 = LinearTransform
                Return New Matrix(l.M11, l.M12, l.M13, 0, l.M21, l.M22, l.M23, 0, l.M31, l.M32, l.M33, 0, Translation.X, Translation.Y, Translation.Z, 1)
            End Get
            Set(value As Matrix)
                LinearTransform = value.Linear()
                Translation = value.Translation
            End Set
        End Property

        Public Function Transform(p As Vector3) As Vector3
            Return Matrix3x3.Transform(p, LinearTransform) + Translation
        End Function
    End Structure

End Namespace
