' Ray wraps a SlimDX ray and exposes its origin and direction as the program's own Vector3 type.
' Picking builds a ray from a screen point, and the Intersect overloads convert boxes, spheres,
' triangles and planes to SlimDX types and delegate the hit test to SlimDX. RayIntersectsTriangle
' instead runs the Möller–Trumbore triangle test on the wrapper's own components. ToBEPU converts
' the ray for BEPUutilities code.
Imports SlimDX

Public Structure Ray
    ''' <summary>
    ''' The only state; every property, Intersect overload and ToBEPU reads or writes this wrapped
    ''' ray.
    ''' </summary>
    Private mRay As SlimDX.Ray
    ''' <summary>
    ''' Small floating point value used to compare with zero.
    ''' If the floating point value is smaller than this value, it is considered a zero.
    ''' </summary>
    Private Const ZeroTolerance As Single = 0.000001F
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub New(ByVal Pos As Vector3, ByVal Dir As Vector3)
        mRay = New SlimDX.Ray(Pos.mVector3, Dir.mVector3)
    End Sub
    Public Property Position As Vector3
        Get
            ' The getter rebuilds a Vector3 from the wrapped components on every call, so each
            ' Position access in RayIntersectsTriangle does this again.
            Return New Vector3(mRay.Position.X, mRay.Position.Y, mRay.Position.Z)
        End Get
        Set(ByVal value As Vector3)
            ' Ray is a Structure, so setting this on a copy of a ray leaves the original
            ' unchanged.
            mRay.Position = value.mVector3
        End Set
    End Property
    Public Property Direction As Vector3
        Get
            Return New Vector3(mRay.Direction.X, mRay.Direction.Y, mRay.Direction.Z)
        End Get
        Set(ByVal value As Vector3)
            mRay.Direction = value.mVector3
        End Set
    End Property
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Picking(ByVal Mouse_X As Integer, ByVal Mouse_Y As Integer, ByVal Viewport As Vector4, ByVal Projection As Matrix, ByVal View As Matrix, ByVal World As Matrix) As Ray
        ' Unprojects the screen point at depth 0, the near plane, and below at depth 1, the far
        ' plane, through the same viewport and matrices; the ray starts at the near point.
        Dim V1 As Vector3 = Vector3.Unproject(New Vector3(Mouse_X, Mouse_Y, 0), Viewport, World, View, Projection)
        Dim V2 As Vector3 = Vector3.Unproject(New Vector3(Mouse_X, Mouse_Y, 1), Viewport, World, View, Projection)
        ' The direction is unit length. For example, V1 (0,0,0) and V2 (0,0,10) give direction
        ' (0,0,1).
        Return New Ray(V1, Vector3.Normalize(V2 - V1))
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect(ByVal mRay As Ray, ByVal Box As Geometry.Cube, ByRef Distance As Single) As Boolean
        ' The cube becomes an axis-aligned box built only from its Min and Max corners.
        Dim mBox As SlimDX.BoundingBox = New SlimDX.BoundingBox(Box.Min.mVector3, Box.Max.mVector3)
        Return SlimDX.Ray.Intersects(mRay.mRay, mBox, Distance)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect(ByVal mRay As Ray, ByVal Sphere As Geometry.Sphere, ByRef Distance As Single) As Boolean
        Dim mSphere As SlimDX.BoundingSphere = New SlimDX.BoundingSphere(Sphere.Center.mVector3, Sphere.Radius)
        Return SlimDX.Ray.Intersects(mRay.mRay, mSphere, Distance)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect(ByVal mRay As Ray, ByVal Vertex1 As Vector3, ByVal Vertex2 As Vector3, ByVal Vertex3 As Vector3, ByRef Distance As Single) As Boolean
        Return SlimDX.Ray.Intersects(mRay.mRay, Vertex1.mVector3, Vertex2.mVector3, Vertex3.mVector3, Distance)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect(ByVal mRay As Ray, ByVal Vertex1 As Vector3, ByVal Vertex2 As Vector3, ByVal Vertex3 As Vector3, ByRef Distance As Single, ByRef BarycentricU As Single, ByRef BarycentricV As Single) As Boolean
        ' Also returns the barycentric coordinates of the hit point within the triangle.
        Return SlimDX.Ray.Intersects(mRay.mRay, Vertex1.mVector3, Vertex2.mVector3, Vertex3.mVector3, Distance, BarycentricU, BarycentricV)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect(ByVal mRay As Ray, ByVal Plane As Plane, ByRef Distance As Single) As Boolean
        Return SlimDX.Ray.Intersects(mRay.mRay, Plane.mPlane, Distance)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Shared Function IsZero(ByVal a As Single) As Boolean
        ' The tolerance catches determinants too small to divide by safely.
        Return (System.Math.Abs(a) < ZeroTolerance)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function RayIntersectsTriangle(ray As Ray, vertex1 As Vector3, vertex2 As Vector3, vertex3 As Vector3, ByRef distance As Single) As Boolean
        Dim edge1 As Vector3, edge2 As Vector3, pvec As Vector3, qvec As Vector3
        Dim tvec As Vector3

        edge1.X = vertex2.X - vertex1.X
        edge1.Y = vertex2.Y - vertex1.Y
        edge1.Z = vertex2.Z - vertex1.Z
        edge2.X = vertex3.X - vertex1.X
        edge2.Y = vertex3.Y - vertex1.Y
        edge2.Z = vertex3.Z - vertex1.Z

        pvec.X = ray.Direction.Y * edge2.Z - ray.Direction.Z * edge2.Y
        pvec.Y = ray.Direction.Z * edge2.X - ray.Direction.X * edge2.Z
        pvec.Z = ray.Direction.X * edge2.Y - ray.Direction.Y * edge2.X


        ' det is edge1·(direction×edge2). Near zero means the ray runs parallel to the triangle's
        ' plane, so every early exit reports a miss with distance 0.
        Dim det As Single = edge1.X * pvec.X + edge1.Y * pvec.Y + edge1.Z * pvec.Z

        If (IsZero(det)) Then
            distance = 0
            Return False
        End If

        Dim invDet As Single = 1.0F / det

        tvec.X = ray.Position.X - vertex1.X
        tvec.Y = ray.Position.Y - vertex1.Y
        tvec.Z = ray.Position.Z - vertex1.Z


        Dim u As Single
        u = tvec.X * pvec.X + tvec.Y * pvec.Y + tvec.Z * pvec.Z
        ' u is the hit point's weight toward vertex2; outside 0..1 means the ray passes outside
        ' the triangle.
        u *= invDet

        If (u < 0.0F OrElse u > 1.0F) Then
            distance = 0
            Return False
        End If

        qvec.X = tvec.Y * edge1.Z - tvec.Z * edge1.Y
        qvec.Y = tvec.Z * edge1.X - tvec.X * edge1.Z
        qvec.Z = tvec.X * edge1.Y - tvec.Y * edge1.X

        Dim v As Single
        v = ray.Direction.X * qvec.X + ray.Direction.Y * qvec.Y + ray.Direction.Z * qvec.Z
        v *= invDet

        ' v is the weight toward vertex3; u+v above 1 puts the hit past the edge joining vertex2
        ' and vertex3.
        If (v < 0.0F OrElse u + v > 1.0F) Then
            distance = 0
            Return False
        End If

        Dim t As Single
        t = edge2.X * qvec.X + edge2.Y * qvec.Y + edge2.Z * qvec.Z
        ' t is measured in multiples of the direction's length and equals world distance only for
        ' a unit direction. For example, origin (0,0,-1), direction (0,0,1) and triangle
        ' (0,0,0),(1,0,0),(0,1,0) give det -1, u 0, v 0 and t 1.
        t *= invDet

        ' A negative t means the triangle lies behind the ray's origin.
        If (t < 0.0F) Then
            distance = 0
            Return False
        End If

        distance = t
        Return True
    End Function
    Friend Function ToBEPU() As BEPUutilities.Ray
        ' Converts each vector with its own ToBEPU.
        Return New BEPUutilities.Ray(Position.ToBEPU, Direction.ToBEPU)
    End Function
End Structure
