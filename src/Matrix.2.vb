Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports SlimDX

''' <summary>
''' Value type around BEPU's Matrix3x3. Every operation copies the nine elements into a BEPU
''' matrix and back, so editing a matrix returned from a method or property never reaches the
''' one it came from.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure Matrix3x3
    Friend mMatrix As BEPUutilities.Matrix3x3
    ''' <summary>
    ''' With sequential layout and a single field, this equals the marshalled size of the
    ''' wrapped BEPU matrix.
    ''' </summary>
    Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Matrix3x3))

    ''' <summary>
    ''' Elements are given row by row: M11, M12 and M13 form the first row.
    ''' </summary>
    Public Sub New(ByVal M11 As Single, ByVal M12 As Single, ByVal M13 As Single, ByVal M21 As Single, ByVal M22 As Single,
                   ByVal M23 As Single, ByVal M31 As Single, ByVal M32 As Single, ByVal M33 As Single)

        mMatrix = New BEPUutilities.Matrix3x3(M11, M12, M13, M21, M22, M23, M31, M32, M33)
    End Sub
    Public Property M11 As Single
        Set(value As Single)
            mMatrix.M11 = value
        End Set
        Get
            Return mMatrix.M11
        End Get
    End Property

    Public Property M12 As Single
        Set(value As Single)
            mMatrix.M12 = value
        End Set
        Get
            Return mMatrix.M12
        End Get
    End Property

    Public Property M13 As Single
        Set(value As Single)
            mMatrix.M13 = value
        End Set
        Get
            Return mMatrix.M13
        End Get
    End Property

    Public Property M21 As Single
        Set(value As Single)
            mMatrix.M21 = value
        End Set
        Get
            Return mMatrix.M21
        End Get
    End Property

    Public Property M22 As Single
        Set(value As Single)
            mMatrix.M22 = value
        End Set
        Get
            Return mMatrix.M22
        End Get
    End Property

    Public Property M23 As Single
        Set(value As Single)
            mMatrix.M23 = value
        End Set
        Get
            Return mMatrix.M23
        End Get
    End Property

    Public Property M31 As Single
        Set(value As Single)
            mMatrix.M31 = value
        End Set
        Get
            Return mMatrix.M31
        End Get
    End Property

    Public Property M32 As Single
        Set(value As Single)
            mMatrix.M32 = value
        End Set
        Get
            Return mMatrix.M32
        End Get
    End Property

    Public Property M33 As Single
        Set(value As Single)
            mMatrix.M33 = value
        End Set
        Get
            Return mMatrix.M33
        End Get
    End Property
    ''' <summary>
    ''' In BEPU, Left/Right, Down/Up and Forward/Backward are opposite views of the same stored
    ''' row, so setting one of a pair also changes the other.
    ''' </summary>
    Public Property Left As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Left)
        End Get
        Set(value As Vector3)
            mMatrix.Left = value.ToBEPU
        End Set
    End Property
    Public Property Forward As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Forward)
        End Get
        Set(value As Vector3)
            mMatrix.Forward = value.ToBEPU
        End Set
    End Property
    Public Property Down As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Down)
        End Get
        Set(value As Vector3)
            mMatrix.Down = value.ToBEPU
        End Set
    End Property
    Public Property Backward As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Backward)
        End Get
        Set(value As Vector3)
            mMatrix.Backward = value.ToBEPU
        End Set
    End Property
    Public Property Right As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Right)
        End Get
        Set(value As Vector3)
            mMatrix.Right = value.ToBEPU
        End Set
    End Property
    Public Property Up As Vector3
        Get
            Return Vector3.FromBEPU(mMatrix.Up)
        End Get
        Set(value As Vector3)
            mMatrix.Up = value.ToBEPU
        End Set
    End Property

    Public Shared ReadOnly Property Identity As Matrix3x3
        Get
            Return FromBEPU(BEPUutilities.Matrix3x3.Identity)
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh BEPU matrix from the properties, so changes made to it are not reflected
    ''' here.
    ''' </summary>
    Friend Function ToBEPU() As BEPUutilities.Matrix3x3
        Return New BEPUutilities.Matrix3x3(M11, M12, M13, M21, M22, M23, M31, M32, M33)
    End Function
    Friend Shared Function FromBEPU(mat As BEPUutilities.Matrix3x3) As Matrix3x3
        Return New Matrix3x3(mat.M11, mat.M12, mat.M13, mat.M21, mat.M22, mat.M23, mat.M31, mat.M32, mat.M33)
    End Function

    ''' <summary>
    ''' The incoming value of matrix is never used: BEPU writes a uniform scale matrix into the
    ''' copy, and that replaces it. Example: scale 2 gives 2 on the diagonal and 0 elsewhere.
    ''' </summary>
    Public Shared Sub CreateScale(ByVal scale As Single, ByRef matrix As Matrix3x3)
        Dim bmatrix = matrix.ToBEPU
        BEPUutilities.Matrix3x3.CreateScale(scale, bmatrix)
        matrix = FromBEPU(bmatrix)
    End Sub
    Public Shared Sub Negate(ByRef matrix As Matrix3x3, ByRef result As Matrix3x3)
        Dim bmatrix = matrix.ToBEPU
        Dim bresult = result.ToBEPU
        BEPUutilities.Matrix3x3.Negate(bmatrix, bresult)

        ' The incoming value of result is overwritten by the negated copy.
        matrix = FromBEPU(bmatrix)
        result = FromBEPU(bresult)

    End Sub
    Public Shared Sub Subtract(ByVal a As Matrix3x3, ByVal b As Matrix3x3, ByRef result As Matrix3x3)
        Dim bresult As BEPUutilities.Matrix3x3
        Dim amatrix = a.ToBEPU
        Dim bmatrix = b.ToBEPU

        ' Element by element, a minus b, so operand order matters.
        BEPUutilities.Matrix3x3.Subtract(amatrix, bmatrix, bresult)
        result = FromBEPU(bresult)
    End Sub
    Public Shared Function Transform(ByVal V As Vector3, ByVal Matrix As Matrix3x3) As Vector3

        Return Vector3.FromBEPU(BEPUutilities.Matrix3x3.Transform(V.ToBEPU, Matrix.ToBEPU))
    End Function
    ''' <summary>
    ''' Angle is in radians, as BEPU expects.
    ''' </summary>
    Public Shared Function CreateFromAxisAngle(ByVal Axis As Vector3, ByVal Angle As Single) As Matrix3x3
        Return FromBEPU(BEPUutilities.Matrix3x3.CreateFromAxisAngle(Axis.ToBEPU, Angle))
    End Function
    ''' <summary>
    ''' Result receives the inverse of Matrix, and its incoming value is overwritten. Matrix is
    ''' also reassigned from its round-trip copy.
    ''' </summary>
    Public Shared Sub AdaptiveInvert(ByRef Matrix As Matrix3x3, ByRef Result As Matrix3x3)
        Dim bmatrix = Matrix.ToBEPU
        Dim bresult = Result.ToBEPU
        BEPUutilities.Matrix3x3.AdaptiveInvert(bmatrix, bresult)
        Matrix = FromBEPU(bmatrix)
        Result = FromBEPU(bresult)
    End Sub
End Structure

''' <summary>
''' Value type around SlimDX.Plane. A, B and C are the normal's components and D is the constant
''' term, so a point p lies on the plane when A*p.X + B*p.Y + C*p.Z + D = 0.
''' </summary>
Public Structure Plane
    Friend mPlane As SlimDX.Plane
    Sub New(ByVal A As Single, ByVal B As Single, ByVal C As Single, ByVal D As Single)
        mPlane = New SlimDX.Plane(A, B, C, D)
    End Sub
    Sub New(ByVal Value As Vector4)
        mPlane = New SlimDX.Plane(Value.mVector4)
    End Sub
    Sub New(ByVal Normal As Vector3, ByVal D As Single)
        mPlane = New SlimDX.Plane(Normal.mVector3, D)
    End Sub
    Sub New(ByVal Point As Vector3, ByVal Normal As Vector3)
        mPlane = New SlimDX.Plane(Point.mVector3, Normal.mVector3)
    End Sub
    Sub New(ByVal Point1 As Vector3, ByVal Point2 As Vector3, ByVal Point3 As Vector3)
        mPlane = New SlimDX.Plane(Point1.mVector3, Point2.mVector3, Point3.mVector3)
    End Sub


    ''' <summary>
    ''' Treats v as a point (w = 1), so D is included. For a normalized plane the result is the
    ''' signed distance. Example: plane (0,0,1,-2) and point (0,0,5) give 3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Dot(v As Vector3) As Single
        Return SlimDX.Plane.DotCoordinate(mPlane, v.mVector3)
    End Function
    ''' <summary>
    ''' Setting A, B, C or D changes one component only; the plane is not renormalized.
    ''' </summary>
    Public Property A As Single
        Set(ByVal value As Single)
            mPlane.Normal.X = value
        End Set
        Get
            Return mPlane.Normal.X
        End Get
    End Property

    Public Property B As Single
        Set(ByVal value As Single)
            mPlane.Normal.Y = value
        End Set
        Get
            Return mPlane.Normal.Y
        End Get
    End Property

    Public Property C As Single
        Set(ByVal value As Single)
            mPlane.Normal.Z = value
        End Set
        Get
            Return mPlane.Normal.Z
        End Get
    End Property

    Public Property D As Single
        Set(ByVal value As Single)
            mPlane.D = value
        End Set
        Get
            Return mPlane.D
        End Get
    End Property

    ''' <summary>
    ''' Changes this value in place. Called on a copy, such as an element read into a local, it
    ''' leaves the original untouched.
    ''' </summary>
    Public Sub Normalize()
        mPlane.Normalize()
    End Sub

    Public Property Normal As Vector3
        Set(ByVal value As Vector3)
            mPlane.Normal = value.mVector3
        End Set
        Get
            ' Returns a copy, so changing its X, Y or Z does not change the plane.
            Return New Vector3 With {.mVector3 = mPlane.Normal}
        End Get
    End Property

    ''' <summary>
    ''' Returns a normalized copy and leaves p unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Normalize(ByVal p As Plane) As Plane

        Dim returnplane As New Plane
        returnplane.mPlane = SlimDX.Plane.Normalize(p.mPlane)

        Return returnplane
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ToVector4() As Vector4

        Return New Vector4(mPlane.Normal.X, mPlane.Normal.Y, mPlane.Normal.Z, mPlane.D)
    End Function

    ''' <summary>
    ''' Drops D, keeping only the normal.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ToVector3() As Vector3
        Return New Vector3(A, B, C)
    End Function

    ''' <summary>
    ''' Uses all four components of v, with w weighting D.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Dot(v As Vector4) As Single
        Return SlimDX.Plane.Dot(mPlane, v.mVector4)
    End Function

    ''' <summary>
    ''' Builds the six clipping planes from the combined matrix by adding rows 1, 2 and 3 to the
    ''' fourth row or subtracting them from it. Nothing is read from this instance. Example:
    ''' with the identity matrix, left is (1,0,0,1), meaning x &gt;= -1, and right is
    ''' (-1,0,0,1), meaning x &lt;= 1.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function FrustumFromMat(ByVal Mat As Matrix) As Plane()

        Dim Left As New Plane
        Dim right As New Plane
        Dim top As New Plane
        Dim bottom As New Plane
        Dim near As New Plane
        Dim far As New Plane
        'http://www.gamedev.net/topic/359171-how-to-use-standard-plane-class-for-frustum-check/page__st__20#entry3387452
        Left.A = Mat.M41 + Mat.M11
        Left.B = Mat.M42 + Mat.M12
        Left.C = Mat.M43 + Mat.M13
        Left.D = Mat.M44 + Mat.M14
        right.A = Mat.M41 - Mat.M11
        right.B = Mat.M42 - Mat.M12
        right.C = Mat.M43 - Mat.M13
        right.D = Mat.M44 - Mat.M14
        top.A = Mat.M41 - Mat.M21
        top.B = Mat.M42 - Mat.M22
        top.C = Mat.M43 - Mat.M23
        top.D = Mat.M44 - Mat.M24
        bottom.A = Mat.M41 + Mat.M21
        bottom.B = Mat.M42 + Mat.M22
        bottom.C = Mat.M43 + Mat.M23
        bottom.D = Mat.M44 + Mat.M24
        near.A = Mat.M41 + Mat.M31
        near.B = Mat.M42 + Mat.M32
        near.C = Mat.M43 + Mat.M33
        near.D = Mat.M44 + Mat.M34
        far.A = Mat.M41 - Mat.M31
        far.B = Mat.M42 - Mat.M32
        far.C = Mat.M43 - Mat.M33
        far.D = Mat.M44 - Mat.M34

        ' Index order is left, right, top, bottom, near, far.
        Dim myplanes(5) As Plane
        myplanes(0) = Left
        myplanes(1) = right
        myplanes(2) = top
        myplanes(3) = bottom
        myplanes(4) = near
        myplanes(5) = far
        For i As Integer = 0 To 5
            ' Normalizing through the array index changes the stored element, where a For Each
            ' loop variable would only be a copy. Afterwards Dot on a point gives a signed
            ' distance that is positive on the inner side.
            myplanes(i).Normalize()
        Next
        Return myplanes

    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function DotCoordinate(ByVal Plane As Plane, ByVal Point As Vector3) As Single
        Return SlimDX.Plane.DotCoordinate(Plane.mPlane, Point.mVector3)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function DotNormal(ByVal Plane As Plane, ByVal Point As Vector3) As Single
        Return SlimDX.Plane.DotNormal(Plane.mPlane, Point.mVector3)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Transform(p1 As Plane, ByVal Mat As Matrix) As Plane
        Dim p As New Plane
        p.mPlane = SlimDX.Plane.Transform(p1.mPlane, Mat.mMatrix)
        Return p
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function IntersectLine(ByVal myPlane As Plane, ByVal Start As Vector3, Ends As Vector3, ByRef Intersection As Vector3) As Boolean
        Return SlimDX.Plane.Intersects(myPlane.mPlane, Start.mVector3, Ends.mVector3, Intersection.mVector3)
    End Function
    ''' <summary>
    ''' Creates a plane from 3 points.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromPoints(ByVal p1 As Vector3, ByVal p2 As Vector3, ByVal p3 As Vector3) As Plane

        ' Swapping p2 and p3 reverses the cross product and so flips the normal. Example: p1
        ' (0,0,0), p2 (1,0,0) and p3 (0,1,0) give normal (0,0,1) and D = 0.
        Dim v1 As Vector3 = (p2 - p1)
        Dim v2 As Vector3 = (p3 - p1)
        Dim normal As Vector3 = Vector3.Cross(v1, v2)
        normal.Normalize()
        Dim D As Single = Vector3.Dot(normal, p1)
        Dim returnplane As New Plane With {.D = D,
                                               .A = normal.X,
                                               .B = normal.Y,
                                               .C = normal.Z}
        Return returnplane
    End Function
    ''' <summary>
    ''' Creates a plane from a point and a normal.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromPointsNormal(ByVal point As Vector3, ByVal normal As Vector3) As Plane

        ' normal is used as given, not normalized, so D and later dot products scale with its
        ' length.
        Dim D As Single = Vector3.Dot(normal, point)
        Dim returnplane As New Plane With {.D = D,
                                               .A = normal.X,
                                               .B = normal.Y,
                                               .C = normal.Z}
        Return returnplane
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Distance(ByVal myPlane As Plane, ByVal Point As Vector3) As Single
        ' The absolute value makes the result unsigned, unlike Dot.
        Dim nom As Single = Math.Abs(myPlane.A * Point.X + myPlane.B * Point.Y + myPlane.C * Point.Z + myPlane.D)
        ' Dividing by the normal's length makes this correct for planes that are not
        ' normalized. Example: plane (0,0,2,-4) and point (0,0,5) give |10 - 4| / 2 = 3. A
        ' zero normal gives Infinity, or NaN if the numerator is also 0.
        Dim denom As Single = CSng(Math.Sqrt(CDbl(myPlane.A * myPlane.A + myPlane.B * myPlane.B + myPlane.C * myPlane.C)))
        Return nom / denom
    End Function

    ''' <summary>
    ''' Scales all four components. For nonzero s the set of points stays the same but Dot
    ''' results scale by s, and a negative s flips the normal.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Plane, ByVal s As Single) As Plane

        Dim myplane As New Plane
        myplane.mPlane = SlimDX.Plane.Multiply(left.mPlane, s)
        Return myplane
    End Operator

End Structure

''' <summary>
''' Value type around SlimDX.Quaternion. X, Y and Z are the vector part and W the scalar part;
''' identity is (0,0,0,1).
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure Quaternion
    Friend mQuaternion As SlimDX.Quaternion
    Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal W As Single)
        mQuaternion = New SlimDX.Quaternion(X, Y, Z, W)
    End Sub
    Public Property X() As Single
        Get
            Return mQuaternion.X
        End Get
        Set(ByVal value As Single)
            mQuaternion.X = value
        End Set
    End Property

    Public Property Y() As Single
        Get
            Return mQuaternion.Y
        End Get
        Set(ByVal value As Single)
            mQuaternion.Y = value
        End Set
    End Property

    Public Property Z() As Single
        Get
            Return mQuaternion.Z
        End Get
        Set(ByVal value As Single)
            mQuaternion.Z = value
        End Set
    End Property

    Public Property W() As Single
        Get
            Return mQuaternion.W
        End Get
        Set(ByVal value As Single)
            mQuaternion.W = value
        End Set
    End Property

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function ToBEPU() As BEPUutilities.Quaternion
        Return New BEPUutilities.Quaternion(X, Y, Z, W)
    End Function

    Friend Shared Function ToBEPU(Quat As Quaternion) As BEPUutilities.Quaternion
        Return New BEPUutilities.Quaternion(Quat.X, Quat.Y, Quat.Z, Quat.W)
    End Function

    ''' <summary>
    ''' Rotates +Z by this quaternion; Up rotates +Y and Right rotates +X. Results are unit
    ''' length only for a unit quaternion. Example: identity gives Forward (0,0,1), Up (0,1,0)
    ''' and Right (1,0,0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Forward() As Vector3
        Return New Vector3(2.0F * (X * Z + W * Y), 2.0F * (Y * Z - W * X), 1.0F - 2.0F * (X * X + Y * Y))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Up() As Vector3
        Return New Vector3(2.0F * (X * Y - W * Z), 1.0F - 2.0F * (X * X + Z * Z), 2.0F * (Y * Z + W * X))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Right() As Vector3
        Return New Vector3(1.0F - 2.0F * (Y * Y + Z * Z), 2.0F * (X * Y + W * Z), 2.0F * (X * Z - W * Y))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Shared Function FromBEPU(quat As BEPUutilities.Quaternion) As Quaternion
        Return New Quaternion(quat.X, quat.Y, quat.Z, quat.W)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Add(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Quaternion
        Return m1 + m2
    End Function

    ''' <summary>
    ''' Compares components exactly, so q and -q describe the same rotation yet compare unequal,
    ''' and tiny float differences also count.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator =(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Boolean
        Return SlimDX.Quaternion.Equals(m1.mQuaternion, m2.mQuaternion)
    End Operator

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <>(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Boolean
        Return Not SlimDX.Quaternion.Equals(m1.mQuaternion, m2.mQuaternion)
    End Operator

    ''' <summary>
    ''' f and g are the weights SlimDX applies toward q2 and q3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Barycentre(ByVal q1 As Quaternion, ByVal q2 As Quaternion, ByVal q3 As Quaternion, ByVal f As Single, ByVal g As Single) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Barycentric(q1.mQuaternion, q2.mQuaternion, q3.mQuaternion, f, g, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Conjugate(ByVal q1 As Quaternion) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Conjugate(q1.mQuaternion, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Returns a new value on each call.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Identity() As Quaternion

        Dim LeftQ As New Quaternion()
        LeftQ.mQuaternion = SlimDX.Quaternion.Identity
        Return LeftQ
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Slerp(ByVal start As Quaternion, ByVal [end] As Quaternion, ByVal amount As Single) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Slerp(start.mQuaternion, [end].mQuaternion, amount, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function RotationMatrix(ByVal m As Matrix) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.RotationMatrix(m.mMatrix, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function RotationAxis(ByVal v As Vector3, ByVal angle As Single) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.RotationAxis(v.mVector3, angle, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Quaternion multiplication does not commute, so Multiply(a, b) and Multiply(b, a) differ
    ''' in general.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Multiply(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Multiply(m1.mQuaternion, m2.mQuaternion, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Angles are in radians. The result matches FromEuler with pitch in X, yaw in Y and roll
    ''' in Z, except for FromEuler's preprocessing of the angles. Example: yaw = π with pitch
    ''' and roll 0 gives about (0,1,0,0), a half turn about Y.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Quaternion

        ' The half-angle product is taken in Single, then widened to Double for Sin and Cos.
        Dim halfRoll As Double = roll * 0.5F
        Dim sinRollOver2 As Single = CSng(Math.Sin(halfRoll))
        Dim cosRollOver2 As Single = CSng(Math.Cos(halfRoll))
        Dim halfPitch As Double = pitch * 0.5F
        Dim sinPitchOver2 As Single = CSng(Math.Sin(halfPitch))
        Dim cosPitchOver2 As Single = CSng(Math.Cos(halfPitch))
        Dim halfYaw As Double = yaw * 0.5F
        Dim sinYawOver2 As Single = CSng(Math.Sin(halfYaw))
        Dim cosYawOver2 As Single = CSng(Math.Cos(halfYaw))
        Dim cosYawOver2SinPitchOver2 As Double = cosYawOver2 * CDbl(sinPitchOver2)
        Dim sinYawOver2CosPitchOver2 As Double = sinYawOver2 * CDbl(cosPitchOver2)
        Dim cosYawOver2CosPitchOver2 As Double = cosYawOver2 * CDbl(cosPitchOver2)
        Dim sinYawOver2SinPitchOver2 As Double = sinYawOver2 * CDbl(sinPitchOver2)
        Return New Quaternion(CSng((sinRollOver2 * sinYawOver2CosPitchOver2) + (cosRollOver2 * cosYawOver2SinPitchOver2)), CSng((cosRollOver2 * sinYawOver2CosPitchOver2) - (sinRollOver2 * cosYawOver2SinPitchOver2)), CSng((sinRollOver2 * cosYawOver2CosPitchOver2) - (cosRollOver2 * sinYawOver2SinPitchOver2)), CSng((sinRollOver2 * sinYawOver2SinPitchOver2) + (cosRollOver2 * cosYawOver2CosPitchOver2)))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Normalize(ByVal q1 As Quaternion) As Quaternion

        Dim LeftQ As New Quaternion()
        LeftQ.mQuaternion = SlimDX.Quaternion.Normalize(q1.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Replaces the stored rotation instead of composing with it, so the old value is lost.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate(ByVal Yaw As Single, ByVal Pitch As Single, ByVal Roll As Single)
        SlimDX.Quaternion.RotationYawPitchRoll(Yaw, Pitch, Roll, mQuaternion)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function ToEuler(ByVal mQuaternion As Quaternion) As Vector3

        Dim sqw As Single = mQuaternion.W * mQuaternion.W
        Dim sqx As Single = mQuaternion.X * mQuaternion.X
        Dim sqy As Single = mQuaternion.Y * mQuaternion.Y
        Dim sqz As Single = mQuaternion.Z * mQuaternion.Z
        ' This is the squared length, which is 1 for a unit quaternion. Comparing test against
        ' a fraction of it lets the pole check work without normalizing first.
        Dim unit As Single = sqx + sqy + sqz + sqw
        Dim test As Single = mQuaternion.X * mQuaternion.W - mQuaternion.Y * mQuaternion.Z

        Dim retVal As Vector3
        Dim returnVal As Vector3

        ' test is half the sine of pitch, so 0.4995 means sin(pitch) > 0.999, about 87.4
        ' degrees. Near these poles yaw and roll cannot be told apart, so roll is set to 0 and
        ' the whole turn goes into Y.
        If test > 0.4995F * unit Then
            retVal.X = CSng(Math.PI / 2)
            retVal.Y = CSng(2 * Math.Atan2(mQuaternion.Y, mQuaternion.X))
            retVal.Z = 0
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        ElseIf test < -0.4995F * unit Then
            retVal.X = CSng(Math.PI / -2)
            retVal.Y = CSng(-2 * Math.Atan2(mQuaternion.Y, mQuaternion.X))
            retVal.Z = 0
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        Else
            ' This is not divided by unit, so it expects a unit quaternion. If the squared
            ' length is above about 1.001, the argument can leave [-1, 1] and Asin returns
            ' NaN.
            retVal.X = CSng(Math.Asin(CDbl(2 * (mQuaternion.W * mQuaternion.X - mQuaternion.Y * mQuaternion.Z))))
            retVal.Y = CSng(Math.Atan2(CDbl(2 * mQuaternion.W * mQuaternion.Y + 2 * mQuaternion.Z * mQuaternion.X), CDbl(1 - 2 * (mQuaternion.X * mQuaternion.X + mQuaternion.Y * mQuaternion.Y))))
            retVal.Z = CSng(Math.Atan2(CDbl(2 * mQuaternion.W * mQuaternion.Z + 2 * mQuaternion.X * mQuaternion.Y), CDbl(1 - 2 * (mQuaternion.Z * mQuaternion.Z + mQuaternion.X * mQuaternion.X))))
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        End If

        Return returnVal
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromEuler(ByVal Euler As Vector3) As Quaternion

        ' The angles pass through TZGlobal.Maths.NormalizeAngles and back, so the quaternion
        ' is built from the adjusted values rather than the raw input.
        Euler = TZGlobal.Maths.NormalizeAngles(Euler * TZGlobal.Maths.RadtoDeg()) * TZGlobal.Maths.DegToRad()

        ' Same component order as ToEuler's result: X is pitch, Y is yaw, Z is roll.
        Dim p As Single = Euler.X
        Dim y As Single = Euler.Y
        Dim r As Single = Euler.Z

        Dim halfRoll As Double = r * 0.5F
        Dim sinRollOver2 As Single = CSng(Math.Sin(halfRoll))
        Dim cosRollOver2 As Single = CSng(Math.Cos(halfRoll))
        Dim halfPitch As Double = p * 0.5F
        Dim sinPitchOver2 As Single = CSng(Math.Sin(halfPitch))
        Dim cosPitchOver2 As Single = CSng(Math.Cos(halfPitch))
        Dim halfYaw As Double = y * 0.5F
        Dim sinYawOver2 As Single = CSng(Math.Sin(halfYaw))
        Dim cosYawOver2 As Single = CSng(Math.Cos(halfYaw))


        Dim quat As New Quaternion

        ' This is the same product as RotationYawPitchRoll, written per component.
        quat.W = cosYawOver2 * cosPitchOver2 * cosRollOver2 + sinYawOver2 * sinPitchOver2 * sinRollOver2
        quat.X = cosYawOver2 * sinPitchOver2 * cosRollOver2 + sinYawOver2 * cosPitchOver2 * sinRollOver2
        quat.Y = sinYawOver2 * cosPitchOver2 * cosRollOver2 - cosYawOver2 * sinPitchOver2 * sinRollOver2
        quat.Z = cosYawOver2 * cosPitchOver2 * sinRollOver2 - sinYawOver2 * sinPitchOver2 * cosRollOver2
        Return quat
    End Function

    Public Shared Function Rotation_ToRelative(World As Matrix, Rotation As Quaternion) As Quaternion
        ' Order matters: the rotation matrix is multiplied by the inverse of World, which
        ' expresses Rotation relative to World.
        Return (Matrix.RotationQuaternion(Rotation) * Matrix.Invert(World)).RotationQ
    End Function

    ''' <summary>
    ''' Rebuilds W for a unit quaternion from X, Y and Z alone.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FoundW(ByVal quat As Quaternion) As Quaternion

        Dim t As Single = 1.0F - (quat.X * quat.X) - (quat.Y * quat.Y) - (quat.Z * quat.Z)

        ' If X, Y and Z already exceed unit length, W is clamped to 0 instead of taking the
        ' root of a negative number, which would give NaN.
        If t < 0.0F Then
            quat.W = 0.0F
        Else
            ' The negative root is chosen. Since q and -q are the same rotation, the sign does
            ' not change the rotation. Example: (0.6, 0, 0) gives t = 0.64 and W = -0.8.
            quat.W = CSng(-Math.Sqrt(CDbl(t)))
        End If

        Return quat
    End Function
    ''' <summary>
    ''' Component-wise sum; the result is generally not unit length.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator +(ByVal left As Quaternion, ByVal right As Quaternion) As Quaternion

        Dim nQuat As New Quaternion
        SlimDX.Quaternion.Add(left.mQuaternion, right.mQuaternion, nQuat.mQuaternion)
        Return nQuat
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(ByVal left As Quaternion, ByVal right As Quaternion) As Quaternion

        Dim nQuat As New Quaternion
        SlimDX.Quaternion.Subtract(left.mQuaternion, right.mQuaternion, nQuat.mQuaternion)
        Return nQuat
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator /(ByVal left As Quaternion, ByVal right As Quaternion) As Quaternion

        Dim nQuat As New Quaternion
        SlimDX.Quaternion.Divide(left.mQuaternion, right.mQuaternion, nQuat.mQuaternion)
        Return nQuat
    End Operator
    ''' <summary>
    ''' Same as Multiply, and the order of operands matters.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Quaternion, ByVal right As Quaternion) As Quaternion

        Dim nQuat As New Quaternion
        SlimDX.Quaternion.Multiply(left.mQuaternion, right.mQuaternion, nQuat.mQuaternion)
        Return nQuat
    End Operator

End Structure
