' Wraps a SlimDX.Vector3 in a project-level structure so the rest of the engine does 3D vector
' math without touching SlimDX or BEPUutilities directly. All state is the single mVector3 field;
' X, Y and Z read and write it, and every shared function and operator builds and returns a new
' value, so callers never share storage. Matrix work runs either through SlimDX (TransformNormal,
' Project, Unproject, Barycentric) or through hand-written row-vector math (TransformCoordinate,
' Transform). The Unproject overloads also read the depth range of
' TZEngine.Instance.mViewport_Current, so they depend on that engine state being set up first.
' ToBEPU and FromBEPU copy components across to the physics library's vector type.
Imports System.Runtime.CompilerServices
Imports BEPU = BEPUutilities

Public Structure Vector3

    ' CONSTANTS
    Public Const Epsilon As Single = 0.00001

#Region "Vars"
    ' VARIABLES
    Friend mVector3 As SlimDX.Vector3
    ''' <summary>
    ''' nur intern
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(SlimDX.Vector3))

#End Region


#Region "Setup"
    ''' <summary>
    ''' Every factory, arithmetic function and most operators funnel through this constructor, so
    ''' each result is a fresh value.
    ''' </summary>
    Public Sub New(Value_X As Single, Value_Y As Single, Value_Z As Single)
        mVector3 = New SlimDX.Vector3(Value_X, Value_Y, Value_Z)
    End Sub
    ''' <summary>
    ''' Lifts a 2D vector into 3D with the given Z; the inverse of XY() for the first two
    ''' components.
    ''' </summary>
    Public Shared Function Vector2(Value As Vector2, Z As Single) As Vector3
        Return New Vector3(Value.X, Value.Y, Z)
    End Function

    ''' <summary>
    ''' These are functions rather than shared fields, so each call returns a new value that callers
    ''' can modify without affecting later calls.
    ''' </summary>
    Public Shared Function Zero() As Vector3
        Return New Vector3(0, 0, 0)
    End Function
    Public Shared Function One() As Vector3
        Return New Vector3(1, 1, 1)
    End Function
    Public Shared Function Forward() As Vector3
        Return New Vector3(0, 0, 1)
    End Function
    Public Shared Function Backward() As Vector3
        Return New Vector3(0, 0, -1)
    End Function
    Public Shared Function Up() As Vector3
        Return New Vector3(0, 1, 0)
    End Function
    Public Shared Function Down() As Vector3
        Return New Vector3(0, -1, 0)
    End Function
    Public Shared Function Left() As Vector3
        Return New Vector3(-1, 0, 0)
    End Function
    Public Shared Function Right() As Vector3
        Return New Vector3(1, 0, 0)
    End Function
    ''' <summary>
    ''' Extremes of Single; Min() of any vector against MaxValue() returns that vector, and Max()
    ''' against MinValue() likewise.
    ''' </summary>
    Public Shared Function MinValue() As Vector3
        Return New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
    End Function
    Public Shared Function MaxValue() As Vector3
        Return New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
    End Function
#End Region


#Region "Properties"

    Public Property X As Single
        Get
            Return mVector3.X
        End Get
        Set(ByVal value As Single)
            mVector3.X = value
        End Set
    End Property

    Public Property Y As Single
        Get
            Return mVector3.Y
        End Get
        Set(ByVal value As Single)
            mVector3.Y = value
        End Set
    End Property

    Public Property Z As Single
        Get
            Return mVector3.Z
        End Get
        Set(ByVal value As Single)
            mVector3.Z = value
        End Set
    End Property
#End Region


#Region "Functions"

    Public Function XY() As Vector2
        Return New Vector2(mVector3.X, mVector3.Y)
    End Function
    Public Function XZ() As Vector2
        Return New Vector2(mVector3.X, mVector3.Z)
    End Function
    ''' <summary>
    ''' W is set to 1 so the result acts as a point: a matrix product then applies translation,
    ''' which a W of 0 would drop.
    ''' </summary>
    Public Function XYZW() As Vector4
        Return New Vector4(mVector3.X, mVector3.Y, mVector3.Z, 1.0F)
    End Function

    ''' <summary>
    ''' Wenn nur Transform, dann liefert das Vektor4 zurück, ich möchte aber direkt ändern (W wird nicht benötigt)
    ''' </summary>
    ''' <param name="Mat"></param>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub TransformCoordinate(Mat As Matrix)

        ' Row-vector convention: the point (x, y, z, 1) is multiplied by Mat, so the fourth row
        ' M41..M43 holds translation and the fourth column feeds the divisor w. Because this
        ' changes the structure itself, calling it on a value returned by a property or function
        ' alters only a temporary copy.
        Dim vX As Single = mVector3.X * Mat.M11 + mVector3.Y * Mat.M21 + mVector3.Z * Mat.M31 + Mat.M41
        Dim vY As Single = mVector3.X * Mat.M12 + mVector3.Y * Mat.M22 + mVector3.Z * Mat.M32 + Mat.M42
        Dim vZ As Single = mVector3.X * Mat.M13 + mVector3.Y * Mat.M23 + mVector3.Z * Mat.M33 + Mat.M43
        Dim vW As Single = mVector3.X * Mat.M14 + mVector3.Y * Mat.M24 + mVector3.Z * Mat.M34 + Mat.M44

        ' Perspective divide. Example: a translation matrix with M41 = 5 and w = 1 maps (1, 2, 3)
        ' to (6, 2, 3). A w of zero gives infinite or NaN components, since Single division does
        ' not throw.
        vW = 1.0F / vW
        mVector3.X = vX * vW
        mVector3.Y = vY * vW
        mVector3.Z = vZ * vW

    End Sub
    ''' <summary>
    ''' All lower bounds are applied before all upper bounds. Example with Min 0, Max 1: (-2, 0.5,
    ''' 3) becomes (0, 0.5, 1). If Min exceeds Max, any low component is first raised to Min and
    ''' then lowered to Max, so it ends at Max.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Clamp(Source As Vector3, Min As Single, Max As Single) As Vector3
        If Source.X < Min Then Source.X = Min
        If Source.Y < Min Then Source.Y = Min
        If Source.Z < Min Then Source.Z = Min

        If Source.X > Max Then Source.X = Max
        If Source.Y > Max Then Source.Y = Max
        If Source.Z > Max Then Source.Z = Max

        Return Source
    End Function

    ''' <summary>
    ''' SlimDX's TransformNormal uses only the upper 3x3 of the matrix, so translation is ignored.
    ''' The result is written into the function's implicit return variable, which starts as the
    ''' default zero structure.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TransformNormal(Source As Vector3, SourceMatrix As Matrix) As Vector3
        TransformNormal.mVector3 = SlimDX.Vector3.TransformNormal(Source.mVector3, SourceMatrix.mMatrix)
    End Function
    ''' <summary>
    ''' The ViewPort vector supplies x, y, width and height in that order, while the depth range
    ''' always comes from the engine's current viewport rather than from the arguments. World, View
    ''' and Projection are combined in that order before unprojecting.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Unproject(v As Vector3, ViewPort As Vector4, World As Matrix, View As Matrix, Projection As Matrix) As Vector3
        With TZEngine.Instance.mViewport_Current
            Unproject.mVector3 =
                SlimDX.Vector3.Unproject(v.mVector3, ViewPort.X, ViewPort.Y, ViewPort.Z, ViewPort.W, .MinZ, .MaxZ, World.mMatrix * View.mMatrix * Projection.mMatrix)
        End With
    End Function
    ''' <summary>
    ''' Same as the overload above but takes an already combined world-view-projection matrix; the
    ''' depth range again comes from TZEngine.Instance.mViewport_Current.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Unproject(v As Vector3, ViewPort As Vector4, WorldViewProj As Matrix) As Vector3
        SlimDX.Vector3.Unproject(v.mVector3, ViewPort.X, ViewPort.Y, ViewPort.Z, ViewPort.W, TZEngine.Instance.mViewport_Current.MinZ, TZEngine.Instance.mViewport_Current.MaxZ, WorldViewProj.mMatrix, Unproject.mVector3)
    End Function
    ''' <summary>
    ''' Unlike Unproject, the depth range is passed in explicitly, so projecting and then
    ''' unprojecting only round-trips when ZNear and ZFar match the engine viewport's MinZ and MaxZ.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Project(v As Vector3, Viewport As Vector4, ZNear As Single, ZFar As Single, WorldViewProj As Matrix) As Vector3
        SlimDX.Vector3.Project(v.mVector3, Viewport.X, Viewport.Y, Viewport.Z, Viewport.W, ZNear, ZFar, WorldViewProj.mMatrix, Project.mVector3)
    End Function
    ''' <summary>
    ''' SlimDX computes v1 + f*(v2 - v1) + g*(v3 - v1): f = g = 0 gives v1, f = 1, g = 0 gives v2,
    ''' and f = 0, g = 1 gives v3.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Baricentric(v1 As Vector3, v2 As Vector3, v3 As Vector3, f As Single, g As Single) As Vector3
        SlimDX.Vector3.Barycentric(v1.mVector3, v2.mVector3, v3.mVector3, f, g, Baricentric.mVector3)
    End Function

    ' STATIC
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Add(Left As Vector3, Right As Vector3) As Vector3
        ' Component-wise; Add, Subtract and Scale go through the X, Y, Z properties and give the
        ' same results as the +, - and scalar * operators.
        Return New Vector3(Left.X + Right.X, Left.Y + Right.Y, Left.Z + Right.Z)
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Subtract(Left As Vector3, Right As Vector3) As Vector3
        Return New Vector3(Left.X - Right.X, Left.Y - Right.Y, Left.Z - Right.Z)
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Scale(Source As Vector3, ScaleFactor As Single) As Vector3
        Return New Vector3(Source.X * ScaleFactor, Source.Y * ScaleFactor, Source.Z * ScaleFactor)
    End Function
    ''' <summary>
    ''' Both overloads defer to the * operators; with two vectors that is a per-component product,
    ''' neither a dot nor a cross product.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Multiply(Left As Vector3, Right As Vector3) As Vector3
        Return Left * Right
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Multiply(Source As Vector3, Factor As Single) As Vector3
        Return Source * Factor
    End Function

    ''' <summary>
    ''' Shared form of the in-place TransformCoordinate with the same math. Source is passed by
    ''' value, so the caller's vector is untouched and the transformed copy is returned.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TransformCoordinate(Source As Vector3, Mat As Matrix) As Vector3
        Dim vX As Single = Source.X * Mat.M11 + Source.Y * Mat.M21 + Source.Z * Mat.M31 + Mat.M41
        Dim vY As Single = Source.X * Mat.M12 + Source.Y * Mat.M22 + Source.Z * Mat.M32 + Mat.M42
        Dim vZ As Single = Source.X * Mat.M13 + Source.Y * Mat.M23 + Source.Z * Mat.M33 + Mat.M43
        Dim vW As Single = Source.X * Mat.M14 + Source.Y * Mat.M24 + Source.Z * Mat.M34 + Mat.M44

        vW = 1.0F / vW
        Source.X = vX * vW
        Source.Y = vY * vW
        Source.Z = vZ * vW

        Return Source
    End Function
    ''' <summary>
    ''' Overwrites each element of the passed array and returns that same array, so the caller's
    ''' array is changed. Mat is passed ByRef but only read.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function TransformCoordinate(Source() As Vector3, ByRef Mat As Matrix) As Vector3()
        For i As Integer = 0 To Source.Count - 1
            Source(i) = TransformCoordinate(Source(i), Mat)
        Next
        Return Source
    End Function
    ''' <summary>
    ''' Same products as TransformCoordinate but without dividing by w; the raw w is returned in the
    ''' fourth component for callers that need clip-space values.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Transform(Source As Vector3, Mat As Matrix) As Vector4
        Dim vX As Single = Source.X * Mat.M11 + Source.Y * Mat.M21 + Source.Z * Mat.M31 + Mat.M41
        Dim vY As Single = Source.X * Mat.M12 + Source.Y * Mat.M22 + Source.Z * Mat.M32 + Mat.M42
        Dim vZ As Single = Source.X * Mat.M13 + Source.Y * Mat.M23 + Source.Z * Mat.M33 + Mat.M43
        Dim vW As Single = Source.X * Mat.M14 + Source.Y * Mat.M24 + Source.Z * Mat.M34 + Mat.M44

        Return New Vector4(vX, vY, vZ, vW)
    End Function
    ''' <summary>
    ''' Unlike the TransformCoordinate array overload, this fills a new array and leaves Source
    ''' unchanged; an empty input yields an empty result.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Transform(Source() As Vector3, Mat As Matrix) As Vector4()
        Dim Ergebnis(Source.Length - 1) As Vector4
        For i As Integer = 0 To Source.Length - 1
            Ergebnis(i) = Vector3.Transform(Source(i), Mat)
        Next
        Return Ergebnis
    End Function
    ''' <summary>
    ''' Math.Sqrt works in Double, and the result is narrowed to Single on assignment; Length()
    ''' gives the same value for an instance.
    ''' </summary>
    Public Shared Function Magnitude(Vector As Vector3) As Single
        Magnitude = Math.Sqrt(Vector.X * Vector.X + Vector.Y * Vector.Y + Vector.Z * Vector.Z)
    End Function

    ''' <summary>
    ''' Gibt den Normalisierten Vektor zurück, bei Fehler = Vector.Zero,
    ''' was aber nicht normalisiert ist
    ''' d.h. Length = 0
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Normalize(source As Vector3) As Vector3
        ' Example: (3, 0, 4) has length 5 and gives (0.6, 0, 0.8). (0.000001, 0, 0) has length
        ' 1e-6, below Epsilon, and gives Zero().
        Dim Length As Single = Vector3.Magnitude(source)

        If Length > Epsilon Then
            Normalize = source / Length
        Else
            Normalize = Zero()
        End If
    End Function
    ''' <summary>
    ''' Nomalizing Self, ACHTUNG: wenn length fehlerhaft, dann wird nicht geändert!
    ''' </summary>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Normalize()
        ' Changes the wrapped SlimDX field in place, so as with the in-place TransformCoordinate,
        ' calling it on a temporary copy has no lasting effect.
        mVector3.Normalize()
    End Sub

    ''' <summary>
    ''' Conversion to and from BEPUutilities copies the three components one by one; no scaling or
    ''' axis swap is applied.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function ToBEPU() As BEPU.Vector3
        Return New BEPU.Vector3(mVector3.X, mVector3.Y, mVector3.Z)
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Shared Function FromBEPU(vec As BEPU.Vector3) As Vector3
        Return New Vector3(vec.X, vec.Y, vec.Z)
    End Function

    ''' <summary>
    ''' Builds a translation from Position and multiplies it by the inverse of World, then reads the
    ''' resulting matrix's position, expressing Position in World's local frame.
    ''' </summary>
    Friend Shared Function Position_ToRelative(World As Matrix, Position As Vector3) As Vector3
        Return (Matrix.Translation(Position) * Matrix.Invert(World)).Position
    End Function
    ''' <summary>
    ''' Ergebnis starts as the zero default and each component is then set. Example: (1, 0, 0) x (0,
    ''' 1, 0) = (0*0 - 0*1, 0*0 - 1*0, 1*1 - 0*0) = (0, 0, 1). Swapping the arguments negates the
    ''' result.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Cross(left As Vector3, right As Vector3) As Vector3
        Dim Ergebnis As Vector3
        Ergebnis.X = left.Y * right.Z - left.Z * right.Y
        Ergebnis.Y = left.Z * right.X - left.X * right.Z
        Ergebnis.Z = left.X * right.Y - left.Y * right.X
        Return Ergebnis
    End Function
    ''' <summary>
    ''' The angles are passed as one vector to Matrix.RotationYawPitchRoll, and that matrix is
    ''' applied with TransformCoordinate, including its divide by w.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Rotate(Source As Vector3, YawPitchRoll As Vector3) As Vector3
        Rotate = Vector3.TransformCoordinate(Source, Matrix.RotationYawPitchRoll(YawPitchRoll))
    End Function
    ''' <summary>
    ''' Example: (1, 2, 3) · (4, 5, 6) = 4 + 10 + 18 = 32. The instance overload below gives the
    ''' same value with Me as the left side.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Dot(left As Vector3, right As Vector3) As Single
        Return left.X * right.X + left.Y * right.Y + left.Z * right.Z
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Dot(right As Vector3) As Single
        Return Me.X * right.X + Me.Y * right.Y + Me.Z * right.Z
    End Function
    ''' <summary>
    ''' Each component is Start + (End - Start) * Amount, after Amount has gone through
    ''' TZGlobal.Maths.Clamp; an Amount of 0 returns Start and 1 returns End.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Lerp(Start As Vector3, [End] As Vector3, Amount As Single) As Vector3
        Amount = TZGlobal.Maths.Clamp(Amount)
        Return New Vector3(Start.X + ([End].X - Start.X) * Amount, Start.Y + ([End].Y - Start.Y) * Amount, Start.Z + ([End].Z - Start.Z) * Amount)
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Length() As Single
        Return Math.Sqrt(Me.mVector3.X * Me.mVector3.X + Me.mVector3.Y * Me.mVector3.Y + Me.mVector3.Z * Me.mVector3.Z)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function LengthSquared() As Single
        Return Me.mVector3.X * Me.mVector3.X + Me.mVector3.Y * Me.mVector3.Y + Me.mVector3.Z * Me.mVector3.Z
    End Function

    ''' <summary>
    ''' Math.Floor and Math.Ceiling work in Double, hence the CSng. Example: Floor of (-1.5, 2.7, 0)
    ''' is (-2, 2, 0), and Ceilling of it is (-1, 3, 0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Floor(left As Vector3) As Vector3
        Return New Vector3(CSng(Math.Floor(left.X)), CSng(Math.Floor(left.Y)), CSng(Math.Floor(left.Z)))
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Ceilling(Vec As Vector3) As Vector3
        Return New Vector3(CSng(Math.Ceiling(Vec.X)), CSng(Math.Ceiling(Vec.Y)), CSng(Math.Ceiling(Vec.Z)))
    End Function

    ''' <summary>
    ''' Square root of the same sum that DistanceSquared returns.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Distance(left As Vector3, right As Vector3) As Single
        Dim X As Single = left.X - right.X
        Dim Y As Single = left.Y - right.Y
        Dim Z As Single = left.Z - right.Z
        Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
    End Function
    ''' <summary>
    ''' Skipping the square root keeps the same ordering, so comparing squared distances ranks
    ''' points exactly as Distance would.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function DistanceSquared(left As Vector3, right As Vector3) As Single
        Dim X As Single = left.X - right.X
        Dim Y As Single = left.Y - right.Y
        Dim Z As Single = left.Z - right.Z
        Return X * X + Y * Y + Z * Z
    End Function

    ''' <summary>
    ''' Closed-form intersection point of three planes. Worked example, if ToVector3 yields (A, B,
    ''' C): the planes x = 1, y = 2, z = 3 have D = -1, -2, -3. The scaled cross products are (-1,
    ''' 0, 0), (0, -2, 0) and (0, 0, -3), the divisor is -1, and the result is (1, 2, 3). If two
    ''' normals are parallel, or all three lie in one plane, the divisor is zero and the components
    ''' become infinite or NaN.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect3Planes(pP1 As Plane, pP2 As Plane, pP3 As Plane) As Vector3
        Dim V1 As Vector3 = pP1.ToVector3()
        Dim V2 As Vector3 = pP2.ToVector3()
        Dim V3 As Vector3 = pP3.ToVector3()

        Dim V2xV3 As Vector3 = Vector3.Cross(V2, V3)
        Dim V3xV1 As Vector3 = Vector3.Cross(V3, V1)
        Dim V1xV2 As Vector3 = Vector3.Cross(V1, V2)

        'P1.D * (V2 x V3) + P2.D * (V3 x V1) + P3.D * (V1 x V2)
        V2xV3.X = V2xV3.X * pP1.D
        V2xV3.Y = V2xV3.Y * pP1.D
        V2xV3.Z = V2xV3.Z * pP1.D
        V3xV1.X = V3xV1.X * pP2.D
        V3xV1.Y = V3xV1.Y * pP2.D
        V3xV1.Z = V3xV1.Z * pP2.D
        V1xV2.X = V1xV2.X * pP3.D
        V1xV2.Y = V1xV2.Y * pP3.D
        V1xV2.Z = V1xV2.Z * pP3.D

        ' Resultierender Vektor
        Dim Result As Vector3
        Result.X = V2xV3.X + V3xV1.X + V1xV2.X
        Result.Y = V2xV3.Y + V3xV1.Y + V1xV2.Y
        Result.Z = V2xV3.Z + V3xV1.Z + V1xV2.Z

        'divisor, negated since each plane holds A*x + B*y + C*z + D = 0
        Dim fDivisor As Single = -Vector3.Dot(V1, Vector3.Cross(V2, V3))

        ' LÖsung:
        Return New Vector3(Result.X / fDivisor, Result.Y / fDivisor, Result.Z / fDivisor)
    End Function
    ''' <summary>
    ''' Same intersection as Intersect3Planes, reached another way: the normals are normalized, a
    ''' point is found on each plane, and each n·p becomes the plane's signed offset. The x = 1, y =
    ''' 2, z = 3 example gives points (1, 0, 0), (0, 2, 0) and (0, 0, 3), offsets 1, 2, 3, a
    ''' determinant of 1, and the result (1, 2, 3). A plane with A = B = C = 0 normalizes to Zero(),
    ''' which makes the determinant zero.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Intersect3Planes2(plane1 As Plane, plane2 As Plane, plane3 As Plane) As Vector3
        Dim DREIBEENE As Vector3
        Dim Vec1 As Vector3

        Dim VecX As Vector3
        Dim VecY As Vector3
        Dim VecZ As Vector3
        VecX.X = plane1.A
        VecX.Y = plane1.B
        VecX.Z = plane1.C
        VecY.X = plane2.A
        VecY.Y = plane2.B
        VecY.Z = plane2.C
        VecZ.X = plane3.A
        VecZ.Y = plane3.B
        VecZ.Z = plane3.C

        VecX = Vector3.Normalize(VecX)
        VecY = Vector3.Normalize(VecY)
        VecZ = Vector3.Normalize(VecZ)

        ' The six products expand the 3x3 determinant of the unit normals by the rule of Sarrus,
        ' so vzz equals VecX · (VecY x VecZ) and is zero when the normals are coplanar.
        Dim vz1 As Single = VecX.X * VecY.Y * VecZ.Z
        Dim vz2 As Single = VecX.Y * VecY.Z * VecZ.X
        Dim vz3 As Single = VecX.Z * VecY.X * VecZ.Y
        Dim vn1 As Single = VecZ.X * VecY.Y * VecX.Z
        Dim vn2 As Single = VecZ.Y * VecY.Z * VecX.X
        Dim vn3 As Single = VecZ.Z * VecY.X * VecX.Y
        Dim vzz As Single = vz1 + vz2 + vz3 - vn1 - vn2 - vn3

        ' Each VecN is the plane's intercept on the first axis it crosses, a point on the plane.
        If plane1.A <> 0 Then Vec1.X = -1 * (plane1.D / plane1.A) Else Vec1.X = 0
        If plane1.B <> 0 AndAlso plane1.A = 0 Then Vec1.Y = -1 * (plane1.D / plane1.B) Else Vec1.Y = 0
        If plane1.C <> 0 AndAlso plane1.A = 0 AndAlso plane1.B = 0 Then Vec1.Z = -1 * (plane1.D / plane1.C) Else Vec1.Z = 0

        Dim Vec2 As Vector3
        If plane2.A <> 0 Then Vec2.X = -1 * (plane2.D / plane2.A) Else Vec2.X = 0
        If plane2.B <> 0 AndAlso plane2.A = 0 Then Vec2.Y = -1 * (plane2.D / plane2.B) Else Vec2.Y = 0
        If plane2.C <> 0 AndAlso plane2.A = 0 AndAlso plane2.B = 0 Then Vec2.Z = -1 * (plane2.D / plane2.C) Else Vec2.Z = 0

        Dim Vec3 As Vector3
        If plane3.A <> 0 Then Vec3.X = -1 * (plane3.D / plane3.A) Else Vec3.X = 0
        If plane3.B <> 0 AndAlso plane3.A = 0 Then Vec3.Y = -1 * (plane3.D / plane3.B) Else Vec3.Y = 0
        If plane3.C <> 0 AndAlso plane3.A = 0 AndAlso plane3.B = 0 Then Vec3.Z = -1 * (plane3.D / plane3.C) Else Vec3.Z = 0

        ' Dot(VecN, point on plane) equals -D divided by that plane's normal length, so the points
        ' do not need rescaling after the normals were normalized.
        Dim Xx As Vector3 = Vector3.Cross(VecY, VecZ)
        Xx *= Vector3.Dot(Vec1, VecX)
        Dim Yx As Vector3 = Vector3.Cross(VecZ, VecX)
        Yx *= Vector3.Dot(Vec2, VecY)
        Dim Zx As Vector3 = Vector3.Cross(VecX, VecY)
        Zx *= Vector3.Dot(Vec3, VecZ)

        DREIBEENE = Xx + Yx + Zx
        ' No negation here, unlike Intersect3Planes, because the dot products already carry the
        ' sign of -D.
        DREIBEENE /= vzz
        Return DREIBEENE
    End Function

    ''' <summary>
    ''' Per component, so the result can mix components from both inputs: Min of (1, 5, 0) and (2,
    ''' 3, 4) is (1, 3, 0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Min(left As Vector3, right As Vector3) As Vector3
        Return New Vector3(Math.Min(left.X, right.X), Math.Min(left.Y, right.Y), Math.Min(left.Z, right.Z))
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Max(left As Vector3, right As Vector3) As Vector3
        Return New Vector3(Math.Max(left.X, right.X), Math.Max(left.Y, right.Y), Math.Max(left.Z, right.Z))
    End Function

    ''' <summary>
    ''' True if any component is positive or negative infinity. NaN components are not infinite, so
    ''' a NaN vector returns False.
    ''' </summary>
    Public Shared Function IsInfinity(Value As Vector3) As Boolean
        If Single.IsInfinity(Value.X) Then
            Return True
        ElseIf Single.IsInfinity(Value.Y) Then
            Return True
        ElseIf Single.IsInfinity(Value.Z) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' One Gram-Schmidt step that removes from tangent its part along normal, and is only exact for
    ''' a unit-length normal. Example: normal (0, 1, 0) and tangent (1, 1, 0) give (1, 1, 0) - (0,
    ''' 1, 0) = (1, 0, 0). A tangent parallel to normal leaves almost nothing, and Normalize then
    ''' returns Zero().
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function OrthoNormalize(normal As Vector3, tangent As Vector3) As Vector3
        Return Normalize(Subtract(tangent, Multiply(normal, Dot(tangent, normal))))
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Abs(Vec As Vector3) As Vector3
        Return New Vector3(Math.Abs(Vec.X), Math.Abs(Vec.Y), Math.Abs(Vec.Z))
    End Function

    ''' <summary>
    ''' Numbers are concatenated with VB's culture-aware conversion, so the decimal separator may be
    ''' a comma; the semicolon separator keeps that from clashing with the components.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overrides Function ToString() As String
        Return mVector3.X & ";" & mVector3.Y & ";" & mVector3.Z
    End Function
    ''' <summary>
    ''' Null or empty input returns Zero(). Fewer than three ';'-separated parts throws an index
    ''' exception.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromString(value As String) As Vector3
        If String.IsNullOrEmpty(value) Then
            Return Zero()
        End If
        ' Commas become dots because Val only accepts '.' as the decimal separator, whatever the
        ' culture; this lets ToString output from a comma-decimal culture round-trip. Val reads up
        ' to the first character it cannot parse and gives 0 for text that does not start with a
        ' number.
        Dim Splitted() As String = Split(value.Replace(",", "."), ";")
        Return New Vector3(Val(Splitted(0)), Val(Splitted(1)), Val(Splitted(2)))
    End Function


#End Region


#Region "Operatoren"
    ''' <summary>
    ''' MODULO
    ''' </summary>
    ''' <param name="left"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator Mod(left As Vector3, value As Single) As Vector3
        ' Floating-point Mod keeps the sign of the dividend: -5.5 Mod 2 is -1.5. A zero divisor
        ' gives NaN rather than an exception.
        Return New Vector3(left.mVector3.X Mod value, left.mVector3.Y Mod value, left.mVector3.Z Mod value)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator Mod(left As Vector3, value As Vector3) As Vector3
        Return New Vector3(left.mVector3.X Mod value.X, left.mVector3.Y Mod value.Y, left.mVector3.Z Mod value.Z)
    End Operator

    ''' <summary>
    ''' Single division by zero yields infinity or NaN per component and does not throw; the vector
    ''' overload divides component by component.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator /(left As Vector3, value As Single) As Vector3
        Return New Vector3(left.mVector3.X / value, left.mVector3.Y / value, left.mVector3.Z / value)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator /(left As Vector3, right As Vector3) As Vector3
        Return New Vector3(left.mVector3.X / right.X, left.mVector3.Y / right.Y, left.mVector3.Z / right.Z)
    End Operator
    ''' <summary>
    ''' GANZZAHLDIVISION
    ''' </summary>
    ''' <param name="left"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator \(left As Vector3, value As Single) As Vector3
        ' Each operand is rounded to Integer first, using banker's rounding, before whole-number
        ' division. Example: 7.6 \ 2 becomes 8 \ 2 = 4, and 2.5 rounds to 2. A divisor that rounds
        ' to 0, such as 0.4, throws DivideByZeroException.
        Return New Vector3(CInt(left.mVector3.X) \ CInt(value), CInt(left.mVector3.Y) \ CInt(value), CInt(left.mVector3.Z) \ CInt(value))
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator \(left As Vector3, right As Vector3) As Vector3
        Return New Vector3(CInt(left.mVector3.X) \ CInt(right.X), CInt(left.mVector3.Y) \ CInt(right.Y), CInt(left.mVector3.Z) \ CInt(right.Z))
    End Operator

    ''' <summary>
    ''' These three operators work on the wrapped SlimDX field directly; the results match the
    ''' component-wise Add and Subtract.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator +(left As Vector3, right As Vector3) As Vector3
        Return New Vector3() With {.mVector3 = left.mVector3 + right.mVector3}
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(left As Vector3, right As Vector3) As Vector3
        Return New Vector3() With {.mVector3 = left.mVector3 - right.mVector3}
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(left As Vector3) As Vector3
        Return New Vector3() With {.mVector3 = -left.mVector3}
    End Operator

    ' SUBSTRAKT
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator -(left As Vector3, value As Single) As Vector3
        ' Scalar forms apply the same value to every component; with the scalar on the left, value
        ' - v gives (value - x, value - y, value - z), not the negation of v - value.
        Return New Vector3(left.X - value, left.Y - value, left.Z - value)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator -(value As Single, right As Vector3) As Vector3
        Return New Vector3(value - right.X, value - right.Y, value - right.Z)
    End Operator

    ' ADD
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator +(left As Vector3, value As Single) As Vector3
        Return New Vector3(left.X + value, left.Y + value, left.Z + value)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator +(value As Single, right As Vector3) As Vector3
        Return New Vector3(value + right.X, value + right.Y, value + right.Z)
    End Operator

    ' Faktor einaerseite
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator *(left As Vector3, right As Vector3) As Vector3
        ' Vector times vector is the per-component product: (1, 2, 3) * (4, 5, 6) = (4, 10, 18).
        ' Scalar multiplication accepts the scalar on either side.
        Return New Vector3(left.X * right.X, left.Y * right.Y, left.Z * right.Z)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator *(source As Vector3, f As Single) As Vector3
        Return New Vector3(source.X * f, source.Y * f, source.Z * f)
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overloads Shared Operator *(f As Single, source As Vector3) As Vector3
        Return New Vector3(source.X * f, source.Y * f, source.Z * f)
    End Operator


    ' VERGLEICH Kleiner(Vektor skalieren)
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <(left As Vector3, right As Vector3) As Boolean
        ' The relational operators return True as soon as any one component satisfies the test,
        ' checked X, then Y, then Z. So for (1, 5, 5) and (2, 0, 0), both < and > are True, and
        ' they are not a consistent ordering.
        If left.X < right.X Then
            Return True
        ElseIf left.Y < right.Y Then
            Return True
        ElseIf left.Z < right.Z Then
            Return True
        End If

        Return False
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <=(left As Vector3, right As Vector3) As Boolean
        If left.X <= right.X Then
            Return True
        ElseIf left.Y <= right.Y Then
            Return True
        ElseIf left.Z <= right.Z Then
            Return True
        End If

        Return False
    End Operator

    ' Größer(vektor skalieren)
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator >=(left As Vector3, right As Vector3) As Boolean
        If left.X >= right.X Then
            Return True
        ElseIf left.Y >= right.Y Then
            Return True
        ElseIf left.Z >= right.Z Then
            Return True
        End If

        Return False
    End Operator
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator >(left As Vector3, right As Vector3) As Boolean
        If left.X > right.X Then
            Return True
        ElseIf left.Y > right.Y Then
            Return True
        ElseIf left.Z > right.Z Then
            Return True
        End If

        Return False
    End Operator

    ' UNGLEICH
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <>(left As Vector3, right As Vector3) As Boolean
        ' Exact comparison of each component; a NaN component makes <> True even against the same
        ' vector.
        If left.X <> right.X Then Return True
        If left.Y <> right.Y Then Return True
        If left.Z <> right.Z Then Return True
        Return False
    End Operator

    ' Testen auf x decimal stellen 
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function IsEqual(Left As Vector3, right As Vector3, Decimals As Integer) As Boolean
        ' Values are widened to Double and rounded with Math.Round's default to-even midpoint
        ' rule. With Decimals = 2, 0.126 and 0.124 round to 0.13 and 0.12 and differ. Math.Round
        ' rejects Decimals outside 0 to 15.
        If Math.Round(Left.X, Decimals) <> Math.Round(right.X, Decimals) Then Return False
        If Math.Round(Left.Y, Decimals) <> Math.Round(right.Y, Decimals) Then Return False
        If Math.Round(Left.Z, Decimals) <> Math.Round(right.Z, Decimals) Then Return False
        Return True
    End Function

    ' Ungleich (das Gegenteil, Gleich != )
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator =(left As Vector3, right As Vector3) As Boolean
        ' Exact per-component equality with no tolerance; use IsEqual for results that carry
        ' rounding error.
        If left.X <> right.X Then Return False
        If left.Y <> right.Y Then Return False
        If left.Z <> right.Z Then Return False
        Return True
    End Operator

#End Region


End Structure
