''' <summary>
''' Keeps one SlimDX.Plane in mPlane and reads or writes it everywhere: A, B and C are the normal's
''' X, Y and Z, and D is the constant term. Most members unwrap the project's Vector3, Vector4 and
''' Matrix through their Friend fields, call SlimDX's plane functions and wrap the result in a new
''' Plane. Distance, FromPoints, FromPointsNormal and FrustumFromMat work out their coefficients
''' here instead. Because a Plane is a structure, it is copied on assignment, so the instance
''' Normalize and the setters change only the variable they are called on.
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
    ''' SlimDX's n·p + D is zero on the plane and its sign gives the side; it is a true distance
    ''' only once the plane is normalized.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Dot(v As Vector3) As Single
        Return SlimDX.Plane.DotCoordinate(mPlane, v.mVector3)
    End Function
    ''' <summary>
    ''' A, B and C write straight into the normal, so setting one after Normalize leaves the plane
    ''' unnormalized.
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
    ''' Divides all four coefficients by the normal's length in place, e.g. (0, 0, 2, 4) becomes (0,
    ''' 0, 1, 2).
    ''' </summary>
    Public Sub Normalize()
        mPlane.Normalize()
    End Sub

    Public Property Normal As Vector3
        Set(ByVal value As Vector3)
            mPlane.Normal = value.mVector3
        End Set
        Get
            Return New Vector3 With {.mVector3 = mPlane.Normal}
        End Get
    End Property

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

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ToVector3() As Vector3
        Return New Vector3(A, B, C)
    End Function

    ''' <summary>
    ''' Computes A·x + B·y + C·z + D·w, so w = 1 matches DotCoordinate and w = 0 matches DotNormal.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Dot(v As Vector4) As Single
        Return SlimDX.Plane.Dot(mPlane, v.mVector4)
    End Function

    ''' <summary>
    ''' Uses no field of this instance: each plane is row 4 plus or minus row 1 (left, right), row 2
    ''' (bottom, top) or row 3 (near, far). With Mat the identity, left is (1, 0, 0, 1), the plane x
    ''' = -1.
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

        Dim myplanes(5) As Plane
        myplanes(0) = Left
        myplanes(1) = right
        myplanes(2) = top
        myplanes(3) = bottom
        myplanes(4) = near
        myplanes(5) = far
        For i As Integer = 0 To 5
            ' Normalizing the array element itself keeps the change, and after it each plane's
            ' DotCoordinate is a signed distance.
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

    ''' <summary>
    ''' Intersection's field goes to SlimDX's out parameter, so the point lands in the caller's
    ''' variable; the Boolean reports whether SlimDX found one.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function IntersectLine(ByVal myPlane As Plane, ByVal Start As Vector3, Ends As Vector3, ByRef Intersection As Vector3) As Boolean
        Return SlimDX.Plane.Intersects(myPlane.mPlane, Start.mVector3, Ends.mVector3, Intersection.mVector3)
    End Function
    ''' <summary>
    ''' Creates a plane from 3 points.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromPoints(ByVal p1 As Vector3, ByVal p2 As Vector3, ByVal p3 As Vector3) As Plane

        Dim v1 As Vector3 = (p2 - p1)
        Dim v2 As Vector3 = (p3 - p1)
        ' The normal follows the winding p1, p2, p3 and flips if p2 and p3 swap. D is normal · p1
        ' with no sign change: p1 (0, 0, 1), p2 (1, 0, 1) and p3 (0, 1, 1) give edges (1, 0, 0)
        ' and (0, 1, 0), normal (0, 0, 1) and the plane (0, 0, 1, 1).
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

        ' The normal is neither normalized nor checked, so the coefficients scale with its length:
        ' normal (0, 0, 2) at point (0, 0, 3) gives (0, 0, 2, 6).
        Dim D As Single = Vector3.Dot(normal, point)
        Dim returnplane As New Plane With {.D = D,
                                               .A = normal.X,
                                               .B = normal.Y,
                                               .C = normal.Z}
        Return returnplane
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Distance(ByVal myPlane As Plane, ByVal Point As Vector3) As Single
        ' Dividing by the normal's length makes this work on unnormalized planes: plane (0, 0, 2,
        ' -4) and point (0, 0, 5) give |10 - 4| / 2 = 3. A zero normal makes the Single division
        ' return Infinity, or NaN when the numerator is zero too.
        Dim nom As Single = Math.Abs(myPlane.A * Point.X + myPlane.B * Point.Y + myPlane.C * Point.Z + myPlane.D)
        Dim denom As Single = CSng(Math.Sqrt(CDbl(myPlane.A * myPlane.A + myPlane.B * myPlane.B + myPlane.C * myPlane.C)))
        Return nom / denom
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Plane, ByVal s As Single) As Plane

        Dim myplane As New Plane
        ' Scales A, B, C and D together; for a nonzero s the same points still lie on the plane.
        myplane.mPlane = SlimDX.Plane.Multiply(left.mPlane, s)
        Return myplane
    End Operator

End Structure
