' Stand-in for AssimpNet's math types: plain float structures in Assimp's layout (matrices are
' row-major with column vectors, so a translation sits in A4, B4, C4).

Namespace Assimp

    Public Structure Vector3D
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Structure Color4D
        Public R As Single
        Public G As Single
        Public B As Single
        Public A As Single

        Public Sub New(r As Single, g As Single, b As Single, a As Single)
            Me.R = r
            Me.G = g
            Me.B = b
            Me.A = a
        End Sub
    End Structure

    ''' <summary>One pixel of an uncompressed embedded texture, in Assimp's B, G, R, A order.</summary>
    Public Structure Texel
        Public B As Byte
        Public G As Byte
        Public R As Byte
        Public A As Byte
    End Structure

    Public Structure Matrix4x4
        Public A1, A2, A3, A4 As Single
        Public B1, B2, B3, B4 As Single
        Public C1, C2, C3, C4 As Single
        Public D1, D2, D3, D4 As Single

        Public Shared ReadOnly Property Identity As Matrix4x4
            Get
                Return New Matrix4x4 With {.A1 = 1, .B2 = 1, .C3 = 1, .D4 = 1}
            End Get
        End Property
    End Structure

    Public Structure Matrix3x3
        Public A1, A2, A3 As Single
        Public B1, B2, B3 As Single
        Public C1, C2, C3 As Single

        ''' <summary>Swaps rows and columns in place.</summary>
        Public Sub Transpose()
            Dim t As Single
            t = A2 : A2 = B1 : B1 = t
            t = A3 : A3 = C1 : C1 = t
            t = B3 : B3 = C2 : C2 = t
        End Sub
    End Structure

    Public Structure Quaternion
        Public W As Single
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(w As Single, x As Single, y As Single, z As Single)
            Me.W = w
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        ''' <summary>The rotation matrix of this unit quaternion (column-vector convention).</summary>
        Public Function GetMatrix() As Matrix3x3
            Return New Matrix3x3 With {
                .A1 = 1 - 2 * (Y * Y + Z * Z), .A2 = 2 * (X * Y - Z * W), .A3 = 2 * (X * Z + Y * W),
                .B1 = 2 * (X * Y + Z * W), .B2 = 1 - 2 * (X * X + Z * Z), .B3 = 2 * (Y * Z - X * W),
                .C1 = 2 * (X * Z - Y * W), .C2 = 2 * (Y * Z + X * W), .C3 = 1 - 2 * (X * X + Y * Y)}
        End Function
    End Structure

    ''' <summary>A key of a position or scaling track; Time is in ticks.</summary>
    Public Structure VectorKey
        Public Time As Double
        Public Value As Vector3D

        Public Sub New(time As Double, value As Vector3D)
            Me.Time = time
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>A key of a rotation track; Time is in ticks.</summary>
    Public Structure QuaternionKey
        Public Time As Double
        Public Value As Quaternion

        Public Sub New(time As Double, value As Quaternion)
            Me.Time = time
            Me.Value = value
        End Sub
    End Structure

End Namespace
