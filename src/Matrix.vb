Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>
''' Represents a 4x4 mathematical matrix.
''' </summary>
Public Structure Matrix
    ''' <summary>
    ''' All element access goes through this field. Translation lives in M41 to M43, so points
    ''' are treated as row vectors multiplied on the left.
    ''' </summary>
    Friend mMatrix As SlimDX.Matrix

    ''' <summary>
    ''' The structure holds only mMatrix, so this equals the marshaled size of the wrapped
    ''' 16-Single matrix. Adding a field changes it for any code that relies on mySize.
    ''' </summary>
    Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Matrix))

    ''' <summary>
    ''' Constructs a new Matrix given initial values.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Sub New(ByVal M11 As Single, ByVal M12 As Single, ByVal M13 As Single, ByVal M14 As Single, _
        ByVal M21 As Single, ByVal M22 As Single, ByVal M23 As Single, ByVal M24 As Single, _
        ByVal M31 As Single, ByVal M32 As Single, ByVal M33 As Single, ByVal M34 As Single, _
        ByVal M41 As Single, ByVal M42 As Single, ByVal M43 As Single, ByVal M44 As Single)
        mMatrix.M11 = M11
        mMatrix.M12 = M12
        mMatrix.M13 = M13
        mMatrix.M14 = M14
        mMatrix.M21 = M21
        mMatrix.M22 = M22
        mMatrix.M23 = M23
        mMatrix.M24 = M24
        mMatrix.M31 = M31
        mMatrix.M32 = M32
        mMatrix.M33 = M33
        mMatrix.M34 = M34
        mMatrix.M41 = M41
        mMatrix.M42 = M42
        mMatrix.M43 = M43
        mMatrix.M44 = M44
    End Sub

    ''' <summary>
    ''' Gets or sets the value at row 1 column 1 of this instance.
    ''' </summary>
    Public Property M11() As Single
        Get
            Return mMatrix.M11
        End Get
        Set(ByVal value As Single)
            mMatrix.M11 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 1 column 2 of this instance.
    ''' </summary>
    Public Property M12() As Single
        Get
            Return mMatrix.M12
        End Get
        Set(ByVal value As Single)
            mMatrix.M12 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 1 column 3 of this instance.
    ''' </summary>
    Public Property M13() As Single
        Get
            Return mMatrix.M13
        End Get
        Set(ByVal value As Single)
            mMatrix.M13 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 1 column 4 of this instance.
    ''' </summary>
    Public Property M14() As Single
        Get
            Return mMatrix.M14
        End Get
        Set(ByVal value As Single)
            mMatrix.M14 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 2 column 1 of this instance.
    ''' </summary>
    Public Property M21() As Single
        Get
            Return mMatrix.M21
        End Get
        Set(ByVal value As Single)
            mMatrix.M21 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 2 column 2 of this instance.
    ''' </summary>
    Public Property M22() As Single
        Get
            Return mMatrix.M22
        End Get
        Set(ByVal value As Single)
            mMatrix.M22 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 2 column 3 of this instance.
    ''' </summary>
    Public Property M23() As Single
        Get
            Return mMatrix.M23
        End Get
        Set(ByVal value As Single)
            mMatrix.M23 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 2 column 4 of this instance.
    ''' </summary>
    Public Property M24() As Single
        Get
            Return mMatrix.M24
        End Get
        Set(ByVal value As Single)
            mMatrix.M24 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 3 column 1 of this instance.
    ''' </summary>
    Public Property M31() As Single
        Get
            Return mMatrix.M31
        End Get
        Set(ByVal value As Single)
            mMatrix.M31 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 3 column 2 of this instance.
    ''' </summary>
    Public Property M32() As Single
        Get
            Return mMatrix.M32
        End Get
        Set(ByVal value As Single)
            mMatrix.M32 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 3 column 3 of this instance.
    ''' </summary>
    Public Property M33() As Single
        Get
            Return mMatrix.M33
        End Get
        Set(ByVal value As Single)
            mMatrix.M33 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 3 column 4 of this instance.
    ''' </summary>
    Public Property M34() As Single
        Get
            Return mMatrix.M34
        End Get
        Set(ByVal value As Single)
            mMatrix.M34 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 4 column 1 of this instance.
    ''' </summary>
    Public Property M41() As Single
        Get
            Return mMatrix.M41
        End Get
        Set(ByVal value As Single)
            mMatrix.M41 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 4 column 2 of this instance.
    ''' </summary>
    Public Property M42() As Single
        Get
            Return mMatrix.M42
        End Get
        Set(ByVal value As Single)
            mMatrix.M42 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 4 column 3 of this instance.
    ''' </summary>
    Public Property M43() As Single
        Get
            Return mMatrix.M43
        End Get
        Set(ByVal value As Single)
            mMatrix.M43 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value at row 4 column 4 of this instance.
    ''' </summary>
    Public Property M44() As Single
        Get
            Return mMatrix.M44
        End Get
        Set(ByVal value As Single)
            mMatrix.M44 = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the component at the specified index.
    ''' </summary>
    ''' <param name="row">The row of the matrix to access.</param>
    ''' <param name="column">The column of the matrix to access.</param>
    ''' <value>The value of the matrix component.</value>
    Default Public Property M(ByVal row As Integer, ByVal column As Integer) As Single
        Get
            ' row and column are zero-based: (0, 0) is M11 and (3, 2) is M43.
            Return mMatrix.Item(row, column)
        End Get
        Set(ByVal value As Single)
            mMatrix.Item(row, column) = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets component in the specified index.
    ''' </summary>
    ''' <param name="Column">The column to access.</param>
    Default Public Property M(ByVal Column As Integer) As Vector4
        Get
            Dim mOut As New Vector4
            mOut.mVector4 = mMatrix.Columns(Column)
            Return mOut
        End Get
        Set(value As Vector4)
            mMatrix.Columns(Column) = value.mVector4
        End Set
    End Property


    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Friend Function ToBEPU() As BEPUutilities.Matrix
        ' Elements are copied by name, so the BEPU matrix has the same layout, not its
        ' transpose.
        Return New BEPUutilities.Matrix(M11, M12, M13, M14, _
                                        M21, M22, M23, M24, _
                                        M31, M32, M33, M34, _
                                        M41, M42, M43, M44)
    End Function

    ''' <summary>
    ''' Splits the matrix into scale, rotation and position, with translation read from the
    ''' fourth row. Scale is the length of each of the first three rows. Shear is not separated,
    ''' so rows that are not orthogonal give a normalized block that is not a pure rotation.
    ''' Example: a first row of (0, 2, 0) gives Scale.X = 2 and a normalized row of (0, 1, 0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Function Decompose2(ByRef Scale As Vector3, ByRef RotationQ As Quaternion, ByRef Position As Vector3) As Boolean

        Scale.X = (New Vector3(mMatrix.M11, mMatrix.M12, mMatrix.M13)).Length
        Scale.Y = (New Vector3(mMatrix.M21, mMatrix.M22, mMatrix.M23)).Length
        Scale.Z = (New Vector3(mMatrix.M31, mMatrix.M32, mMatrix.M33)).Length

        Position = New Vector3(mMatrix.M41, mMatrix.M42, mMatrix.M43)

        ' pMat starts all zero and only its upper 3x3 block is filled, so M44 is still zero
        ' when it reaches Quaternion.RotationMatrix.
        Dim pMat As New Matrix

        ' Checked before the divisions below. On False, Scale and Position are already
        ' written, but RotationQ keeps the value the caller passed in.
        If Scale.X = 0 OrElse Scale.Y = 0 OrElse Scale.Z = 0 Then
            Return False
        End If

        pMat.M11 = mMatrix.M11 / Scale.X
        pMat.M12 = mMatrix.M12 / Scale.X
        pMat.M13 = mMatrix.M13 / Scale.X

        pMat.M21 = mMatrix.M21 / Scale.Y
        pMat.M22 = mMatrix.M22 / Scale.Y
        pMat.M23 = mMatrix.M23 / Scale.Y

        pMat.M31 = mMatrix.M31 / Scale.Z
        pMat.M32 = mMatrix.M32 / Scale.Z
        pMat.M33 = mMatrix.M33 / Scale.Z

        RotationQ = Quaternion.RotationMatrix(pMat)

        Return True

    End Function

    ''' <summary>
    ''' Decompose the matrix
    ''' </summary>
    ''' <returns>False if cannot decompose</returns>
    Public Function Decompose3(ByRef Scale As Vector3, ByRef RotationQ As Quaternion, ByRef Position As Vector3) As Boolean

        ' Same computation as Decompose2, read through the zero-based indexer, where Me(r, c)
        ' is row r + 1, column c + 1, so Me(3, 0) is M41.
        Dim pMat As New Matrix

        Scale.X = (New Vector3(Me(0, 0), Me(0, 1), Me(0, 2))).Length
        Scale.Y = (New Vector3(Me(1, 0), Me(1, 1), Me(1, 2))).Length
        Scale.Z = (New Vector3(Me(2, 0), Me(2, 1), Me(2, 2))).Length

        Position.X = Me(3, 0)
        Position.Y = Me(3, 1)
        Position.Z = Me(3, 2)

        If Scale.X = 0 OrElse Scale.Y = 0 OrElse Scale.Z = 0 Then
            Return False
        End If

        pMat(0, 0) = Me(0, 0) / Scale.X
        pMat(0, 1) = Me(0, 1) / Scale.X
        pMat(0, 2) = Me(0, 2) / Scale.X

        pMat(1, 0) = Me(1, 0) / Scale.Y
        pMat(1, 1) = Me(1, 1) / Scale.Y
        pMat(1, 2) = Me(1, 2) / Scale.Y

        pMat(2, 0) = Me(2, 0) / Scale.Z
        pMat(2, 1) = Me(2, 1) / Scale.Z
        pMat(2, 2) = Me(2, 2) / Scale.Z

        RotationQ = Quaternion.RotationMatrix(pMat)

        Return True

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Friend Shared Function FromBEPU(ByVal mat As BEPUutilities.Matrix) As Matrix
        ' Copied by name in the same way as ToBEPU, so a round trip returns the same elements.
        Return New Matrix(mat.M11, mat.M12, mat.M13, mat.M14, _
            mat.M21, mat.M22, mat.M23, mat.M24, _
            mat.M31, mat.M32, mat.M33, mat.M34, _
            mat.M41, mat.M42, mat.M43, mat.M44)
    End Function

    ''' <summary>
    ''' Represents the zero matrix.
    ''' </summary>
    Public Shared ReadOnly Property Zero() As Matrix
        Get
            Dim m As New Matrix
            m.mMatrix = SlimDX.Matrix.Zero
            Return m
        End Get
    End Property

    ''' <summary>
    ''' Creates a orthographic projection matrix for left-handed coordinate system.
    ''' </summary>
    ''' <param name="Width">Width of the view volume.</param>
    ''' <param name="Height">Height of the view volume.</param>
    ''' <param name="ZnearPlane">Minimum Z-value of the view volume.</param>
    ''' <param name="ZFarPlane">Maximum Z-value of the view volume.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function OrthoLH( _
       ByVal Width As Single, ByVal Height As Single, ByVal ZnearPlane As Single, ByVal ZFarPlane As Single) As Matrix

        ' m starts as a zero structure, and SlimDX writes the result into m.mMatrix through
        ' its ByRef argument.
        Dim m As Matrix
        SlimDX.Matrix.OrthoLH(Width, Height, ZnearPlane, ZFarPlane, m.mMatrix)
        Return m

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function OrthoLH2( _
    ByVal Width As Single, ByVal Height As Single, ByVal ZnearPlane As Single, ByVal ZFarPlane As Single) As Matrix

        ' Identity supplies M44 = 1 and the zero off-diagonal elements; only the elements
        ' below are overwritten.
        Dim mOrtho As Matrix = Identity

        ' Maps x in [-Width/2, Width/2] and y in [-Height/2, Height/2] to [-1, 1], and z in
        ' [near, far] to [0, 1]. Example: near 1 and far 101 give M33 = 0.01 and M43 = -0.01,
        ' so z = 1 maps to 0 and z = 101 maps to 1. A zero width, height or depth range gives
        ' infinity, not an exception.
        mOrtho.M11 = 2.0F / Width
        mOrtho.M22 = 2.0F / Height
        mOrtho.M33 = 1 / (ZFarPlane - ZnearPlane)
        mOrtho.M43 = ZnearPlane / (ZnearPlane - ZFarPlane)

        Return mOrtho

    End Function

    ''' <summary>
    ''' Creates a customized, orthographic projection matrix.
    ''' </summary>
    ''' <param name="X_Min">Minimum X-value of the view volume.</param>
    ''' <param name="X_Max">Maximum X-value of the view volume.</param>
    ''' <param name="Y_Min">Minimum Y-value of the view volume.</param>
    ''' <param name="Y_Max">Maximum Y-value of the view volume.</param>
    ''' <param name="ZnearPlane">Minimum Z-value of the view volume.</param>
    ''' <param name="ZFarPlane">Maximum Z-value of the view volume.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
     Public Shared Function OrthoOffCenterLH( _
        ByVal X_Min As Single, ByVal X_Max As Single, ByVal Y_Min As Single, ByVal Y_Max As Single, ByVal ZnearPlane As Single, ByVal ZFarPlane As Single) As Matrix

        Dim m As Matrix
        SlimDX.Matrix.OrthoOffCenterLH(X_Min, X_Max, Y_Min, Y_Max, ZnearPlane, ZFarPlane, m.mMatrix)
        Return m

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function OrthoOffCenterLH2( _
        ByVal left As Single, ByVal right As Single, ByVal bottom As Single, ByVal top As Single, ByVal ZnearPlane As Single, ByVal ZFarPlane As Single) As Matrix

        Dim mOrtho As Matrix = Identity

        ' M41 works out to -(right + left) / (right - left) and M42 to (bottom + top) /
        ' (bottom - top). Example: left 0, right 800, bottom 600 and top 0 give M11 = 0.0025,
        ' M41 = -1, M22 = -1/300 and M42 = 1. So x = 0..800 maps to -1..1, y = 0 maps to 1 and
        ' y = 600 maps to -1.
        mOrtho.M11 = 2.0F / (right - left)
        mOrtho.M22 = 2.0F / (top - bottom)
        mOrtho.M33 = 1 / (ZFarPlane - ZnearPlane)
        mOrtho.M41 = -1 - 2 * left / (right - left)
        mOrtho.M42 = 1 + 2 * top / (bottom - top)
        mOrtho.M43 = ZnearPlane / (ZnearPlane - ZFarPlane)

        Return mOrtho

    End Function

    ''' <summary>
    ''' Represents the identity matrix.
    ''' </summary>
    Public Shared ReadOnly Property Identity() As Matrix
        Get
            ' New Matrix is all zero, so setting the four diagonal elements is enough.
            Dim mOut As New Matrix

            mOut.M11 = 1
            mOut.M22 = 1
            mOut.M33 = 1
            mOut.M44 = 1

            Return mOut

        End Get
    End Property

    ''' <summary>
    ''' Performs the multiplication between two matrix.
    ''' </summary>
    ''' <param name="left">The first matrix to multiply.</param>
    ''' <param name="right">The second matrix to multiply.</param>
    ''' <returns>The product of the left * right.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
     Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix

        ' result(i, j) is row i of left dotted with column j of right. With row vectors, v *
        ' (left * right) applies left first. The locals only cache elements, so their order
        ' does not change the result.
        Dim mResult As New Matrix

        Dim r21 As Single = right.M21
        Dim l12 As Single = left.M12
        Dim l11 As Single = left.M11
        Dim r11 As Single = right.M11
        Dim r31 As Single = right.M31
        Dim l13 As Single = left.M13
        Dim r41 As Single = right.M41
        Dim l14 As Single = left.M14
        mResult.M11 = r11 * l11 + l12 * r21 + l13 * r31 + l14 * r41
        Dim r22 As Single = right.M22
        Dim r12 As Single = right.M12
        Dim r32 As Single = right.M32
        Dim r42 As Single = right.M42
        mResult.M12 = r12 * l11 + r22 * l12 + r32 * l13 + r42 * l14
        Dim r23 As Single = right.M23
        Dim r13 As Single = right.M13
        Dim r33 As Single = right.M33
        Dim r43 As Single = right.M43

        mResult.M13 = r13 * l11 + r23 * l12 + r33 * l13 + r43 * l14
        Dim r24 As Single = right.M24
        Dim r14 As Single = right.M14
        Dim r34 As Single = right.M34
        Dim r44 As Single = right.M44

        mResult.M14 = r14 * l11 + r24 * l12 + r34 * l13 + r44 * l14
        Dim l22 As Single = left.M22
        Dim l21 As Single = left.M21
        Dim l23 As Single = left.M23
        Dim l24 As Single = left.M24

        mResult.M21 = l21 * r11 + l22 * r21 + l23 * r31 + l24 * r41
        mResult.M22 = l21 * r12 + l22 * r22 + l23 * r32 + l24 * r42
        mResult.M23 = l21 * r13 + l22 * r23 + l23 * r33 + l24 * r43
        mResult.M24 = l21 * r14 + l22 * r24 + l23 * r34 + l24 * r44
        Dim l32 As Single = left.M32
        Dim l31 As Single = left.M31
        Dim l33 As Single = left.M33
        Dim l34 As Single = left.M34

        mResult.M31 = l31 * r11 + l32 * r21 + l33 * r31 + l34 * r41
        mResult.M32 = l31 * r12 + l32 * r22 + l33 * r32 + l34 * r42
        mResult.M33 = l31 * r13 + l32 * r23 + l33 * r33 + l34 * r43
        mResult.M34 = l31 * r14 + l32 * r24 + l33 * r34 + l34 * r44
        Dim l42 As Single = left.M42
        Dim l41 As Single = left.M41
        Dim l43 As Single = left.M43
        Dim l44 As Single = left.M44
        mResult.M41 = l41 * r11 + l42 * r21 + l43 * r31 + l44 * r41
        mResult.M42 = l41 * r12 + l42 * r22 + l43 * r32 + l44 * r42
        mResult.M43 = l41 * r13 + l42 * r23 + l43 * r33 + l44 * r43
        mResult.M44 = l41 * r14 + l42 * r24 + l43 * r34 + l44 * r44

        Return mResult

    End Function

    ''' <summary>
    ''' Adds the matrix.
    ''' </summary>
    ''' <param name="Left">The left matrix.</param>
    ''' <param name="right">The right matrix.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
      Public Shared Function Add(ByVal Left As Matrix, ByVal right As Matrix) As Matrix

        Dim mResult As New Matrix

        mResult.M11 = Left.M11 + right.M11
        mResult.M12 = Left.M12 + right.M12
        mResult.M13 = Left.M13 + right.M13
        mResult.M14 = Left.M14 + right.M14

        mResult.M21 = Left.M21 + right.M21
        mResult.M22 = Left.M22 + right.M22
        mResult.M23 = Left.M23 + right.M23
        mResult.M24 = Left.M24 + right.M24

        mResult.M31 = Left.M31 + right.M31
        mResult.M32 = Left.M32 + right.M32
        mResult.M33 = Left.M33 + right.M33
        mResult.M34 = Left.M34 + right.M34

        mResult.M41 = Left.M41 + right.M41
        mResult.M42 = Left.M42 + right.M42
        mResult.M43 = Left.M43 + right.M43
        mResult.M44 = Left.M44 + right.M44

        Return mResult

    End Function

    ''' <summary>
    ''' Subtract the matrix.
    ''' </summary>
    ''' <param name="Left">The left matrix.</param>
    ''' <param name="right">The right matrix.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
      Public Shared Function Subtract(ByVal Left As Matrix, ByVal right As Matrix) As Matrix

        Dim mResult As New Matrix

        mResult.M11 = Left.M11 - right.M11
        mResult.M12 = Left.M12 - right.M12
        mResult.M13 = Left.M13 - right.M13
        mResult.M14 = Left.M14 - right.M14

        mResult.M21 = Left.M21 - right.M21
        mResult.M22 = Left.M22 - right.M22
        mResult.M23 = Left.M23 - right.M23
        mResult.M24 = Left.M24 - right.M24

        mResult.M31 = Left.M31 - right.M31
        mResult.M32 = Left.M32 - right.M32
        mResult.M33 = Left.M33 - right.M33
        mResult.M34 = Left.M34 - right.M34

        mResult.M41 = Left.M41 - right.M41
        mResult.M42 = Left.M42 - right.M42
        mResult.M43 = Left.M43 - right.M43
        mResult.M44 = Left.M44 - right.M44

        Return mResult

    End Function

    ''' <summary>
    ''' Matrix multiplication and then transpose. Left * Right
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function MultiplyTranspose(ByVal left As Matrix, ByVal right As Matrix) As Matrix

        ' Equals Transpose(right) * Transpose(left).
        Return Transpose(Multiply(left, right))

    End Function

    ''' <summary>
    ''' Builds a rotation matrix from the specified Quaternion.
    ''' </summary>
    ''' <param name="quat">The Quaternion to use to build the matrix.</param>
    ''' <returns>The created rotation matrix.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationQuaternion(ByVal quat As Quaternion) As Matrix

        Dim mResult As New Matrix


        ' The quaternion is not normalized here, so a non-unit quaternion gives a matrix that
        ' also scales. Products are formed in Single and combined in Double before rounding
        ' back. Example: a 90 degree turn about Z, (0, 0, 0.7071, 0.7071), gives zz = wz =
        ' 0.5. That makes M11 = 0, M12 = 1, M21 = -1 and M22 = 0, the same as RotationZ(pi /
        ' 2).
        Dim qx As Single = quat.X
        Dim qxD As Double = quat.X
        Dim xx As Single = CSng(qxD * qxD)
        Dim qy As Single = quat.Y
        Dim yy As Single = CSng(qy * qy)
        Dim qz As Single = quat.Z
        Dim zz As Single = CSng(qz * qz)
        Dim xy As Single = CSng(qy * qx)
        Dim qw As Single = quat.W
        Dim wz As Single = CSng(qw * qz)
        Dim xz As Single = CSng(qz * qx)
        Dim wy As Single = CSng(qw * qy)
        Dim yz As Single = CSng(qz * qy)
        Dim wx As Single = CSng(qw * qx)
        mResult.M11 = CSng(1.0 - (CDbl(zz) + CDbl(yy)) * 2.0)
        mResult.M12 = CSng((CDbl(wz) + CDbl(xy)) * 2.0)
        mResult.M13 = CSng((CDbl(xz) - CDbl(wy)) * 2.0)
        mResult.M14 = 0.0F
        mResult.M21 = CSng((CDbl(xy) - CDbl(wz)) * 2.0)
        mResult.M22 = CSng(1.0 - (CDbl(zz) + CDbl(xx)) * 2.0)
        mResult.M23 = CSng((CDbl(wx) + CDbl(yz)) * 2.0)
        mResult.M24 = 0.0F
        mResult.M31 = CSng((CDbl(wy) + CDbl(xz)) * 2.0)
        mResult.M32 = CSng((CDbl(yz) - CDbl(wx)) * 2.0)
        mResult.M33 = CSng(1.0 - (CDbl(yy) + CDbl(xx)) * 2.0)
        mResult.M34 = 0.0F
        mResult.M41 = 0.0F
        mResult.M42 = 0.0F
        mResult.M43 = 0.0F
        mResult.M44 = 1.0F

        Return mResult

    End Function


    ''' <summary>
    ''' Billboarding Matrix.
    ''' </summary>
    ''' <param name="View">The view matrix.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function CreateBillboard(ByVal View As Matrix, ByVal Position As Vector3) As Matrix

        ' The inverse of the view matrix holds the camera orientation in its upper 3x3 block.
        ' Keeping that block and replacing the fourth row with Position turns the object to
        ' the camera and places it at Position. A singular view makes Invert return
        ' Matrix.Zero, and the result then has M44 = 0.
        Dim t As Matrix = Matrix.Invert(View)
        t.M41 = Position.X
        t.M42 = Position.Y
        t.M43 = Position.Z
        Return t

    End Function

    ''' <summary>
    ''' Builds a rotation matrix from a normalized axis, Pitch, Yaw, /and Roll.
    ''' </summary>
    ''' <param name="Pitch">The Pitch angle, in radians, around the x-axis.</param>
    ''' <param name="Yaw">The Yaw angle, in radians, around the y-axis.</param>
    ''' <param name="Roll">The Roll angle, in radians, around the z-axis.</param>
    ''' <returns>The created rotation matrix.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationYawPitchRoll(ByVal Pitch As Single, ByVal Yaw As Single, ByVal Roll As Single) As Matrix
        ' Pitch and Yaw swap places in this call; this overload takes pitch first.
        Dim Q As Quaternion = Quaternion.RotationYawPitchRoll(Yaw, Pitch, Roll)
        Return Matrix.RotationQuaternion(Q)
    End Function

    ''' <summary>
    ''' Builds a rotation matrix from a normalized axis, Pitch, Yaw, /and Roll.
    ''' </summary>
    ''' <param name="YawPitchRoll">The Pitch, Yaw and roll.</param>
    ''' <returns>The created rotation matrix.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationYawPitchRoll(ByVal YawPitchRoll As Vector3) As Matrix
        ' The vector is passed as X = yaw, Y = pitch and Z = roll, a different component order
        ' from the three-argument overload.
        Dim Q As Quaternion = Quaternion.RotationYawPitchRoll(YawPitchRoll.X, YawPitchRoll.Y, YawPitchRoll.Z)
        Return Matrix.RotationQuaternion(Q)
    End Function

    ''' <summary>
    ''' Create a translation Matrix
    ''' </summary>
    ''' <param name="v">Position</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Translation(ByVal v As Vector3) As Matrix
        Dim mOut As New Matrix
        mOut.M11 = 1.0F
        mOut.M12 = 0.0F
        mOut.M13 = 0.0F
        mOut.M14 = 0.0F

        mOut.M21 = 0.0F
        mOut.M22 = 1.0F
        mOut.M23 = 0.0F
        mOut.M24 = 0.0F

        mOut.M31 = 0.0F
        mOut.M32 = 0.0F
        mOut.M33 = 1.0F
        mOut.M34 = 0.0F

        mOut.M41 = v.X
        mOut.M42 = v.Y
        mOut.M43 = v.Z
        mOut.M44 = 1.0F

        Return mOut

    End Function

    ''' <summary>
    ''' Translation Matrix.
    ''' </summary>
    ''' <param name="X">X position.</param>
    ''' <param name="Y">Y position.</param>
    ''' <param name="Z">Z position.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
        Public Shared Function Translation(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Matrix

        Dim mOut As New Matrix
        mOut.M11 = 1.0F
        mOut.M12 = 0.0F
        mOut.M13 = 0.0F
        mOut.M14 = 0.0F

        mOut.M21 = 0.0F
        mOut.M22 = 1.0F
        mOut.M23 = 0.0F
        mOut.M24 = 0.0F

        mOut.M31 = 0.0F
        mOut.M32 = 0.0F
        mOut.M33 = 1.0F
        mOut.M34 = 0.0F

        mOut.M41 = X
        mOut.M42 = Y
        mOut.M43 = Z
        mOut.M44 = 1.0F

        Return mOut

    End Function

    ''' <summary>
    ''' Returns an inverted matrix.
    ''' </summary>
    ''' <param name="source">Matrix to be inverted.</param>
    ''' <returns>Inverted matrix.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
     Public Shared Function Invert2(ByVal source As Matrix) As Matrix
        ' Inversion is handed to SlimDX here, whereas Invert uses the cofactor code and
        ' returns Matrix.Zero for a singular input.
        Invert2 = New Matrix
        SlimDX.Matrix.Invert(source.mMatrix, Invert2.mMatrix)
    End Function


    ''' <summary>
    ''' Returns an inverted matrix.
    ''' </summary>
    ''' <param name="source">Matrix to be inverted.</param>
    ''' <returns>Inverted matrix.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
     Public Shared Function Invert(ByVal source As Matrix) As Matrix
        ' Inverts by cofactor expansion: the adjugate divided by the determinant. The four
        ' cofactors of the first row are computed before the rest so that a singular input
        ' leaves early. For example, Scaling(2) gives det = 8 and an inverse with 0.5 on the
        ' diagonal.
        Dim det As Single
        Dim tmp() As Single = New Single(3) {}
        Dim dst() As Single = New Single(16) {}

        tmp(0) = ((source(2, 2) * source(3, 3)) - (source(2, 3) * source(3, 2)))
        tmp(1) = ((source(1, 2) * source(3, 3)) - (source(1, 3) * source(3, 2)))
        tmp(2) = ((source(1, 2) * source(2, 3)) - (source(1, 3) * source(2, 2)))

        ' dst(0), dst(4), dst(8) and dst(12) are the cofactors of source row 0, columns 0 to
        ' 3; det below is the expansion along that row.
        dst(0) = ((source(1, 1) * tmp(0)) - (source(2, 1) * tmp(1))) + (source(3, 1) * tmp(2))
        dst(4) = -(((source(1, 0) * tmp(0)) - (source(2, 0) * tmp(1))) + (source(3, 0) * tmp(2)))

        tmp(0) = ((source(1, 0) * source(2, 1)) - (source(2, 0) * source(1, 1)))
        tmp(1) = ((source(1, 0) * source(3, 1)) - (source(3, 0) * source(1, 1)))
        tmp(2) = ((source(2, 0) * source(3, 1)) - (source(3, 0) * source(2, 1)))

        dst(8) = ((source(3, 3) * tmp(0)) - (source(2, 3) * tmp(1))) + (source(1, 3) * tmp(2))
        dst(12) = -(((source(3, 2) * tmp(0)) - (source(2, 2) * tmp(1))) + (source(1, 2) * tmp(2)))

        det = ((((source(0, 0) * dst(0)) + (source(0, 1) * dst(4))) + (source(0, 2) * dst(8))) + (source(0, 3) * dst(12)))

        ' Only an exact zero is caught. A nearly singular matrix passes and yields very large
        ' entries. A singular one yields Matrix.Zero, not an exception, and callers get no
        ' other signal.
        If det = 0.0F Then
            Return Matrix.Zero
        End If

        ' tmp is reused for each group of 2x2 minors, so each group must be computed right
        ' before the dst entries that read it.
        tmp(0) = ((source(2, 2) * source(3, 3)) - (source(2, 3) * source(3, 2)))
        tmp(1) = ((source(0, 2) * source(3, 3)) - (source(0, 3) * source(3, 2)))
        tmp(2) = ((source(0, 2) * source(2, 3)) - (source(0, 3) * source(2, 2)))

        dst(1) = -(((source(0, 1) * tmp(0)) - (source(2, 1) * tmp(1))) + (source(3, 1) * tmp(2)))
        dst(5) = (((source(0, 0) * tmp(0)) - (source(2, 0) * tmp(1))) + (source(3, 0) * tmp(2)))

        tmp(0) = ((source(0, 0) * source(2, 1)) - (source(2, 0) * source(0, 1)))
        tmp(1) = ((source(3, 0) * source(0, 1)) - (source(0, 0) * source(3, 1)))
        tmp(2) = ((source(2, 0) * source(3, 1)) - (source(3, 0) * source(2, 1)))

        dst(9) = -(((source(3, 3) * tmp(0)) + (source(2, 3) * tmp(1))) + (source(0, 3) * tmp(2)))
        dst(13) = (((source(3, 2) * tmp(0)) + (source(2, 2) * tmp(1))) + (source(0, 2) * tmp(2)))

        tmp(0) = ((source(1, 2) * source(3, 3)) - (source(1, 3) * source(3, 2)))
        tmp(1) = ((source(0, 2) * source(3, 3)) - (source(0, 3) * source(3, 2)))
        tmp(2) = ((source(0, 2) * source(1, 3)) - (source(0, 3) * source(1, 2)))

        dst(2) = (((source(0, 1) * tmp(0)) - (source(1, 1) * tmp(1))) + (source(3, 1) * tmp(2)))
        dst(6) = -(((source(0, 0) * tmp(0)) - (source(1, 0) * tmp(1))) + (source(3, 0) * tmp(2)))

        tmp(0) = ((source(0, 0) * source(1, 1)) - (source(1, 0) * source(0, 1)))
        tmp(1) = ((source(3, 0) * source(0, 1)) - (source(0, 0) * source(3, 1)))
        tmp(2) = ((source(1, 0) * source(3, 1)) - (source(3, 0) * source(1, 1)))

        dst(10) = (((source(3, 3) * tmp(0)) + (source(1, 3) * tmp(1))) + (source(0, 3) * tmp(2)))
        dst(14) = -(((source(3, 2) * tmp(0)) + (source(1, 2) * tmp(1))) + (source(0, 2) * tmp(2)))

        tmp(0) = ((source(1, 2) * source(2, 3)) - (source(1, 3) * source(2, 2)))
        tmp(1) = ((source(0, 2) * source(2, 3)) - (source(0, 3) * source(2, 2)))
        tmp(2) = ((source(0, 2) * source(1, 3)) - (source(0, 3) * source(1, 2)))

        dst(3) = -(((source(0, 1) * tmp(0)) - (source(1, 1) * tmp(1))) + (source(2, 1) * tmp(2)))
        dst(7) = (((source(0, 0) * tmp(0)) - (source(1, 0) * tmp(1))) + (source(2, 0) * tmp(2)))
        dst(11) = -((((source(0, 0) * ((source(1, 1) * source(2, 3)) - (source(1, 3) * source(2, 1)))) - (source(1, 0) * ((source(0, 1) * source(2, 3)) - (source(0, 3) * source(2, 1))))) + (source(2, 0) * ((source(0, 1) * source(1, 3)) - (source(0, 3) * source(1, 1))))))
        dst(15) = ((((source(0, 0) * ((source(1, 1) * source(2, 2)) - (source(1, 2) * source(2, 1)))) - (source(1, 0) * ((source(0, 1) * source(2, 2)) - (source(0, 2) * source(2, 1))))) + (source(2, 0) * ((source(0, 1) * source(1, 2)) - (source(0, 2) * source(1, 1))))))

        Dim invDet As Single = (1.0F / det)
        Dim mResult As New Matrix
        ' The loop reads dst as the adjugate in row-major order: entry (i, j) takes dst(4 * i
        ' + j) scaled by 1 / det.
        For i As Integer = 0 To 3
            For j As Integer = 0 To 3
                mResult(i, j) = (dst(((4 * i) + j)) * invDet)
            Next
        Next
        Return mResult

    End Function

    ''' <summary>
    ''' Return Reflected Matrix
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Reflect(ByVal source As Matrix) As Matrix
        Dim m As New Matrix
        ' With row vectors, Scaling(-1, -1, -1) on the left negates the first three rows of
        ' source and leaves the translation row as it is. Points are mirrored through the
        ' local origin before source applies. The determinant changes sign, so triangle
        ' winding order flips.
        m.mMatrix = SlimDX.Matrix.Scaling(-1, -1, -1) * source.mMatrix
        Return m

    End Function

    ''' <summary>
    ''' Create a left-handed look at matrix.
    ''' </summary>
    ''' <param name="Position">The position of the viewer's eye.</param>
    ''' <param name="Target">The camera look-at target.</param>
    ''' <param name="UpVector">The camera's up vector.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function LookAtLH(ByVal Position As Vector3, _
            ByVal Target As Vector3, ByVal UpVector As Vector3) As Matrix

        Dim m As Matrix
        SlimDX.Matrix.LookAtLH(Position.mVector3, Target.mVector3, UpVector.mVector3, m.mMatrix)
        Return m

    End Function

    ''' <summary>
    ''' Creates a perspective projection matrix based on a field of view for left-handed coordinate system.
    ''' </summary>
    ''' <param name="fieldOfViewY">Field of view of the y axis, in radians.</param>
    ''' <param name="aspectRatio">Aspect ratio, defined as view space width divided by height.</param>
    ''' <param name="znearPlane">Z-value of the near view-plane.</param>
    ''' <param name="zfarPlane">Z-value of the far view-plane.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znearPlane As Single, ByVal zfarPlane As Single) As Matrix

        Dim m As Matrix
        SlimDX.Matrix.PerspectiveFovLH(fieldOfViewY, aspectRatio, znearPlane, zfarPlane, m.mMatrix)
        Return m

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Transformation2D(ByVal ScalingCenter As Vector2, ByVal ScalingRotation As Single, ByVal Scaling As Vector2, ByVal RotationCenter As Vector2, ByVal Rotation As Single, ByVal Translation As Vector2) As Matrix
        Dim mOut As New Matrix
        SlimDX.Matrix.Transformation2D(ScalingCenter.mVector2, ScalingRotation, Scaling.mVector2, _
            RotationCenter.mVector2, Rotation, Translation.mVector2, mOut.mMatrix)
        Return mOut
    End Function

    ''' <summary>
    ''' Scaling Matrix
    ''' </summary>
    ''' <param name="v">Scaling</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Scaling(ByVal v As Vector3) As Matrix
        Return Matrix.Scaling(v.X, v.Y, v.Z)
    End Function

    ''' <summary>
    ''' Scaling Matrix
    ''' </summary>
    ''' <param name="X">X Scaling</param>
    ''' <param name="Y">Y Scaling</param>
    ''' <param name="Z">Z Scaling</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Scaling(ByVal X As Single, ByVal Y As Single, ByVal Z As Single) As Matrix

        ' New Matrix is all zero, so only the diagonal needs setting. A zero component makes
        ' the matrix singular, and Invert then returns Matrix.Zero.
        Dim mOut As New Matrix
        mOut.M11 = X
        mOut.M22 = Y
        mOut.M33 = Z
        mOut.M44 = 1

        Return mOut

    End Function

    ''' <summary>
    ''' Scaling Matrix
    ''' </summary>
    ''' <param name="Scale">The uniform scale to be applied to the x-, y-, and z-axes.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Scaling(ByVal Scale As Single) As Matrix

        Dim mOut As New Matrix
        mOut.M11 = Scale
        mOut.M22 = Scale
        mOut.M33 = Scale
        mOut.M44 = 1

        Return mOut

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationX(ByVal Angle As Single) As Matrix

        ' Angle is in radians. Example: pi / 2 gives M23 = 1 and M32 = -1, so the row vector
        ' (0, 1, 0) maps to about (0, 0, 1).
        Dim mOut As New Matrix
        Dim fCosTheta As Single = CSng(System.Math.Cos(Angle))
        Dim fSinTheta As Single = CSng(System.Math.Sin(Angle))

        mOut.M11 = 1.0F
        mOut.M22 = fCosTheta
        mOut.M23 = fSinTheta
        mOut.M32 = -fSinTheta
        mOut.M33 = +fCosTheta
        mOut.M44 = 1.0F

        Return mOut

    End Function

    ''' <summary>
    ''' Build a matrix which rotates around the y-axis.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationY(ByVal Angle As Single) As Matrix
        ' Example: pi / 2 gives M13 = -1 and M31 = 1, so (1, 0, 0) maps to about (0, 0, -1).
        Dim mOut As New Matrix

        Dim fCosTheta As Single = CSng(System.Math.Cos(Angle))
        Dim fSinTheta As Single = CSng(System.Math.Sin(Angle))

        mOut.M11 = fCosTheta
        mOut.M13 = -fSinTheta
        mOut.M22 = 1.0F
        mOut.M31 = fSinTheta
        mOut.M33 = +fCosTheta
        mOut.M44 = 1.0F

        Return mOut
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function RotationZ(ByVal Angle As Single) As Matrix
        ' Example: pi / 2 gives M12 = 1 and M21 = -1, so (1, 0, 0) maps to about (0, 1, 0).
        Dim mOut As New Matrix

        Dim fCosTheta As Single = CSng(System.Math.Cos(Angle))
        Dim fSinTheta As Single = CSng(System.Math.Sin(Angle))

        mOut.M11 = fCosTheta
        mOut.M12 = fSinTheta
        mOut.M21 = -fSinTheta
        mOut.M22 = +fCosTheta
        mOut.M33 = 1.0F
        mOut.M44 = 1.0F

        Return mOut
    End Function

    ''' <summary>
    ''' Performs the multiplication between two matrix.
    ''' </summary>
    ''' <param name="left">The first matrix to multiply.</param>
    ''' <param name="Right">The second matrix to multiply.</param>
    ''' <returns>The product of the left * right.</returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
     Public Shared Operator *(ByVal left As Matrix, ByVal Right As Matrix) As Matrix

        Return Matrix.Multiply(left, Right)

    End Operator

    ''' <summary>
    ''' Subtract the matrix.
    ''' </summary>
    ''' <param name="left">The left matrix.</param>
    ''' <param name="Right">The right matrix.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
      Public Shared Operator -(ByVal left As Matrix, ByVal Right As Matrix) As Matrix

        Return Matrix.Subtract(left, Right)

    End Operator

    ''' <summary>
    ''' Adds the matrix.
    ''' </summary>
    ''' <param name="left">The left matrix.</param>
    ''' <param name="Right">The right matrix.</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
      Public Shared Operator +(ByVal left As Matrix, ByVal Right As Matrix) As Matrix

        Return Matrix.Add(left, Right)

    End Operator

    ''' <summary>
    ''' Get Transposed Matrix.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Transpose(ByVal source As Matrix) As Matrix

        ' The diagonal is copied and each off-diagonal pair swaps places.
        Dim mOut As New Matrix

        mOut.M11 = source.M11
        mOut.M12 = source.M21
        mOut.M13 = source.M31
        mOut.M14 = source.M41

        mOut.M21 = source.M12
        mOut.M22 = source.M22
        mOut.M23 = source.M32
        mOut.M24 = source.M42

        mOut.M31 = source.M13
        mOut.M32 = source.M23
        mOut.M33 = source.M33
        mOut.M34 = source.M43

        mOut.M41 = source.M14
        mOut.M42 = source.M24
        mOut.M43 = source.M34
        mOut.M44 = source.M44

        Return mOut

    End Function

    ''' <summary>
    ''' Update Projectionview matrix.
    ''' </summary>
    ''' <param name="ClipPlane">Clipplane.</param>
    ''' <param name="view">View matrix</param>
    ''' <param name="projection">Projection matrix</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function ClipProjectionMatrix(ByVal ClipPlane As Plane, ByVal view As Matrix, ByVal projection As Matrix) As Matrix

        ' The plane is moved into clip space with the inverse transpose of view * projection,
        ' the usual rule for transforming plane coefficients. If that product is singular,
        ' Invert returns Zero, q becomes zero, and so does every clip-space z the result
        ' produces.
        Dim mViewproj As Matrix = view * projection
        mViewproj = Matrix.Transpose(Matrix.Invert(mViewproj))

        Dim q As Vector4 = Vector4.Transform(ClipPlane.ToVector4, mViewproj)

        Dim newProjectionMatrix As Matrix = Nothing

        ' Identity except for the third column, which becomes q. Multiplying by it leaves x, y
        ' and w of a clip-space point unchanged and replaces z with the plane equation
        ' evaluated at that point, so points on the negative side of the plane get z below
        ' zero.
        newProjectionMatrix = Matrix.Identity

        newProjectionMatrix.M13 = q.X
        newProjectionMatrix.M23 = q.Y
        newProjectionMatrix.M33 = q.Z
        newProjectionMatrix.M43 = q.W

        Return projection * newProjectionMatrix

    End Function

    ''' <summary>
    ''' Get projeciton Nearplane.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Projection_Nearplane(ByVal Proj As Matrix) As Single

        ' For perspective and orthographic left-handed matrices this gives the near distance.
        ' Perspective with near 1 and far 100 has M33 = 100/99 and M43 = -100/99, so the
        ' result is 1. OrthoLH2 sets M33 = 1/(far - near) and M43 = near/(near - far), so the
        ' ratio is again near. An M33 of zero yields infinity or NaN.
        Return Proj.M43 / Proj.M33 * -1

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Friend Shared Function Set_World(ByVal position As Vector3, ByVal scale As Vector3, ByVal rotation As Vector3) As Matrix

        ' The result equals Scaling(scale) * RotationX(a) * RotationY(b) * RotationZ(c) *
        ' Translation(position), where a, b and c are the rotation components after
        ' TZGlobal.Maths.DegToRad. With row vectors this scales first, then rotates about X, Y
        ' and Z in that order, then translates. Each row carries one scale component, so row
        ' lengths give the scale back.
        Dim cXX As Single = CSng(System.Math.Cos(TZGlobal.Maths.DegToRad(rotation.X)))
        Dim cyy As Single = CSng(System.Math.Cos(TZGlobal.Maths.DegToRad(rotation.Y)))
        Dim czz As Single = CSng(System.Math.Cos(TZGlobal.Maths.DegToRad(rotation.Z)))
        Dim sXX As Single = CSng(System.Math.Sin(TZGlobal.Maths.DegToRad(rotation.X)))
        Dim syy As Single = CSng(System.Math.Sin(TZGlobal.Maths.DegToRad(rotation.Y)))
        Dim szz As Single = CSng(System.Math.Sin(TZGlobal.Maths.DegToRad(rotation.Z)))
        ' Nothing gives an all-zero structure; M14, M24 and M34 are never assigned and stay
        ' zero.
        Dim pmWorld As Matrix = Nothing
        pmWorld.M11 = scale.X * cyy * czz
        pmWorld.M12 = scale.X * cyy * szz
        pmWorld.M13 = -scale.X * syy
        pmWorld.M21 = -scale.Y * cXX * szz + scale.Y * sXX * syy * czz
        pmWorld.M22 = scale.Y * cXX * czz + scale.Y * sXX * syy * szz
        pmWorld.M23 = scale.Y * sXX * cyy
        pmWorld.M31 = scale.Z * sXX * szz + scale.Z * cXX * syy * czz
        pmWorld.M32 = -scale.Z * sXX * czz + scale.Z * cXX * syy * szz
        pmWorld.M33 = scale.Z * cXX * cyy
        pmWorld.M41 = position.X
        pmWorld.M42 = position.Y
        pmWorld.M43 = position.Z
        pmWorld.M44 = 1.0F

        Return pmWorld

    End Function

    ''' <summary>
    ''' Return the reflection plane.
    ''' </summary>
    ''' <param name="p">Plane</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Shared Function Reflect(ByVal p As Plane) As Matrix

        ' The rows below are I - 2 n n^T with translation -2 d n, which is a reflection only
        ' when n has unit length, hence the normalization first. Example: normal (0, 1, 0)
        ' with d = -5, the plane y = 5, gives M22 = -1 and M42 = 10, so y = 0 maps to y = 10.
        p.Normalize()

        Dim a As Single = p.Normal.X, b As Single = p.Normal.Y, c As Single = p.Normal.Z, d As Single = p.D
        Dim l9 As Single = a * -2.0F
        Dim l8 As Single = b * -2.0F
        Dim l7 As Single = c * -2.0F
        Dim result As Matrix = New Matrix

        result.M11 = l9 * a + 1.0F
        result.M12 = l8 * a
        result.M13 = l7 * a
        result.M14 = 0

        result.M21 = l9 * b
        result.M22 = l8 * b + 1.0F
        result.M23 = l7 * b
        result.M24 = 0

        result.M31 = l9 * c
        result.M32 = l8 * c
        result.M33 = l7 * c + 1.0F
        result.M34 = 0

        result.M41 = d * l9
        result.M42 = d * l8
        result.M43 = d * l7
        result.M44 = 1.0F

        Return result

    End Function

    ''' <summary>
    ''' Sets the matrix to be translated.
    ''' </summary>
    ''' <param name="v">X, Y and Z Components</param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Sub Translate(ByVal v As Vector3)
        ' Overwrites the fourth row instead of adding to it. Rotation and scale stay, and any
        ' earlier translation is lost.
        mMatrix.M41 = v.X
        mMatrix.M42 = v.Y
        mMatrix.M43 = v.Z
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)> _
    Public Sub Invert()
        ' Inverts in place through SlimDX, unlike the shared Invert, which returns a new
        ' matrix.
        mMatrix.Invert()
    End Sub

#Region "Additional Property"

    ''' <summary>
    ''' Get position vector.
    ''' </summary>
    Public ReadOnly Property Position() As Vector3
        Get
            Return New Vector3(mMatrix.M41, mMatrix.M42, mMatrix.M43)
        End Get
    End Property

    ''' <summary>
    ''' Get Rotation in quaternion.
    ''' </summary>
    Public ReadOnly Property RotationQ() As Quaternion
        Get
            ' Same computation as Decompose3 without position. When any of the first three
            ' rows has zero length it returns Nothing instead of a rotation.
            Dim pScale As Vector3
            Dim pMat As New Matrix

            Dim pVec As New Vector3

            pVec.X = Me(0, 0)
            pVec.Y = Me(0, 1)
            pVec.Z = Me(0, 2)

            pScale.X = pVec.Length

            pVec.X = Me(1, 0)
            pVec.Y = Me(1, 1)
            pVec.Z = Me(1, 2)

            pScale.Y = pVec.Length

            pVec.X = Me(2, 0)
            pVec.Y = Me(2, 1)
            pVec.Z = Me(2, 2)

            pScale.Z = pVec.Length

            If pScale.X = 0 OrElse pScale.Y = 0 OrElse pScale.Z = 0 Then
                Return Nothing
            End If

            pMat(0, 0) = Me(0, 0) / pScale.X
            pMat(0, 1) = Me(0, 1) / pScale.X
            pMat(0, 2) = Me(0, 2) / pScale.X

            pMat(1, 0) = Me(1, 0) / pScale.Y
            pMat(1, 1) = Me(1, 1) / pScale.Y
            pMat(1, 2) = Me(1, 2) / pScale.Y

            pMat(2, 0) = Me(2, 0) / pScale.Z
            pMat(2, 1) = Me(2, 1) / pScale.Z
            pMat(2, 2) = Me(2, 2) / pScale.Z

            Return Quaternion.RotationMatrix(pMat)

        End Get
    End Property

    ''' <summary>
    ''' Scale to 1.
    ''' </summary>
    Public ReadOnly Property UnScale() As Matrix
        Get
            ' Each of the first three rows, whose length is the scale on that axis, is
            ' normalized; the translation row is copied unchanged.
            Dim pM As Matrix = Me
            For Row As Integer = 0 To 2
                Dim mTemp As New Vector3(Me(Row, 0), Me(Row, 1), Me(Row, 2))
                mTemp.Normalize()

                pM(Row, 0) = mTemp.X
                pM(Row, 1) = mTemp.Y
                pM(Row, 2) = mTemp.Z
            Next

            Return pM

        End Get
    End Property

    ''' <summary>
    ''' Get UP vector.
    ''' </summary>
    Public ReadOnly Property Up() As Vector3
        Get
            ' Direction vectors are rows of the matrix: Right is row 1, Up is row 2 and
            ' Backward is row 3, with Left, Down and Forward their negations. They carry any
            ' scale, so they have unit length only when the matrix is unscaled.
            Return New Vector3(mMatrix.M21, mMatrix.M22, mMatrix.M23)
        End Get
    End Property


    ''' <summary>
    ''' Get DOWN vector.
    ''' </summary>
    Public ReadOnly Property Down() As Vector3
        Get
            Return New Vector3(-mMatrix.M21, -mMatrix.M22, -mMatrix.M23)
        End Get
    End Property

    ''' <summary>
    ''' Get RIGHT vector.
    ''' </summary>
    Public ReadOnly Property Right() As Vector3
        Get
            Return New Vector3(mMatrix.M11, mMatrix.M12, mMatrix.M13)
        End Get
    End Property

    ''' <summary>
    ''' Get LEFT vector.
    ''' </summary>
    Public ReadOnly Property Left() As Vector3
        Get
            Return New Vector3(-mMatrix.M11, -mMatrix.M12, -mMatrix.M13)
        End Get
    End Property

    ''' <summary>
    ''' Get FORWARD vector.
    ''' </summary>
    Public ReadOnly Property Forward() As Vector3
        Get
            Return New Vector3(-mMatrix.M31, -mMatrix.M32, -mMatrix.M33)
        End Get
    End Property

    ''' <summary>
    ''' Get BACKWARD vector.
    ''' </summary>
    Public ReadOnly Property Backward() As Vector3
        Get
            Return New Vector3(mMatrix.M31, mMatrix.M32, mMatrix.M33)
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the matrix is the identity matrix.
    ''' </summary>
    Public ReadOnly Property IsIdentity() As Boolean
        Get
            Return mMatrix.IsIdentity
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Tests for equality between two objects.
    ''' </summary>
    ''' <param name="left">The first value to compare.</param>
    ''' <param name="right">The second value to compare.</param>
    ''' <returns><c>true</c> if <paramref name="left"/> has the same value as <paramref name="right"/>; otherwise, <c>false</c>.</returns>
    Public Shared Operator =(ByVal left As Matrix, ByVal right As Matrix) As Boolean

        ' Exact comparison of all 16 elements with no tolerance. Values that differ only by
        ' rounding compare unequal, and a matrix containing NaN is never equal to itself.
        For i As Integer = 0 To 4 - 1
            For j As Integer = 0 To 4 - 1
                If left(j, i) <> right(j, i) Then
                    Return False
                End If
            Next
        Next

        Return True

    End Operator

    ''' <summary>
    ''' Tests for inequality between two objects.
    ''' </summary>
    ''' <param name="left">The first value to compare.</param>
    ''' <param name="right">The second value to compare.</param>
    ''' <returns><c>true</c> if <paramref name="left"/> has a different value than <paramref name="right"/>; otherwise, <c>false</c>.</returns>
    Public Shared Operator <>(ByVal left As Matrix, ByVal right As Matrix) As Boolean
        ' Element by element like =, returning True on the first mismatch.
        For i As Integer = 0 To 4 - 1
            For j As Integer = 0 To 4 - 1
                If left(j, i) <> right(j, i) Then
                    Return True
                End If
            Next
        Next

        Return False

    End Operator

End Structure
