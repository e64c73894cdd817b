Imports SlimDX

''' <summary>
''' Value type wrapping a SlimDX vector, so assignment and ByVal passing copy it. Calling a Sub
''' such as Normalize or Position_Step_X on a copy, for example one returned by a property,
''' changes only that copy.
''' </summary>
Public Structure Vector2
    ''' <summary>
    ''' The single stored state; every member reads or writes this SlimDX vector. It is Friend, so
    ''' code elsewhere in the assembly can reach it directly, as Reflect and Cross do with the
    ''' mVector3 field of Vector3.
    ''' </summary>
    Friend mVector2 As SlimDX.Vector2
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub New(ByVal Value_X As Single, ByVal Value_Y As Single)
        ' Both components go straight into the wrapped SlimDX vector with no checks, so NaN or
        ' infinity is stored as given.
        mVector2 = New SlimDX.Vector2(Value_X, Value_Y)
    End Sub
    ''' <summary>
    ''' Reads and writes go through to mVector2, so this property and Position_X change the same
    ''' value.
    ''' </summary>
    Public Property X As Single
        Get
            Return mVector2.X
        End Get
        Set(ByVal value As Single)
            mVector2.X = value
        End Set
    End Property
    Public Property Y As Single
        Get
            Return mVector2.Y
        End Get
        Set(ByVal value As Single)
            mVector2.Y = value
        End Set
    End Property
    ''' <summary>
    ''' Z is always 0.
    ''' </summary>
    Public ReadOnly Property XYZ As Vector3
        Get
            Return New Vector3(mVector2.X, mVector2.Y, 0)
        End Get
    End Property
#Region "Static Shared - Standards"
    ''' <summary>
    ''' Each call returns a fresh value.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Zero() As Vector2
        ' Each call builds a new value, so a caller can change the result without touching
        ' anything shared.
        Return New Vector2(0.0F, 0.0F)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function One() As Vector2
        Return New Vector2(1.0F, 1.0F)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function MinValue() As Vector2
        ' Single.MinValue is the most negative finite Single, not the smallest positive one, so
        ' this is the lower corner of the whole float range.
        Return New Vector2(Single.MinValue, Single.MinValue)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function MaxValue() As Vector2
        Return New Vector2(Single.MaxValue, Single.MaxValue)
    End Function
#End Region
#Region "Position"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Position_X(ByVal value As Single)
        ' Has the same effect as setting the X property.
        mVector2.X = value
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Position_Y(ByVal value As Single)
        mVector2.Y = value
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Position_Step_X(ByVal value As Single)
        ' Adds to X in place; for example, X = 2 stepped by -0.5 becomes 1.5.
        mVector2.X += value
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Position_Step_Y(ByVal value As Single)
        mVector2.Y += value
    End Sub
#End Region '*
#Region "String"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Overrides Function ToString() As String
        ' Each Single is turned into text in the current culture, so (1.5, 2) gives "1.5;2" or
        ' "1,5;2". FromString turns the comma back into a dot, so either form can be read back.
        Return mVector2.X & ";" & mVector2.Y
    End Function
    ''' <summary>
    ''' Null or empty input returns Zero. Commas become dots because Val reads only '.' as the
    ''' decimal separator. Val stops at the first character it cannot parse and gives 0 for
    ''' non-numeric text. Fields after the second are ignored. Input without a ';' splits into
    ''' one element, so reading mLine(1) throws.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromString(ByVal value As String) As Vector2
        'X;Y
        If String.IsNullOrEmpty(value) Then Return Vector2.Zero
        Dim mLine() As String = Split(value.Replace(",", "."), ";")
        ' Val returns a Double, which is narrowed to Single here. For example, "3,5;-2" becomes
        ' "3.5;-2" and then (3.5, -2).
        Return New Vector2(Val(mLine(0)), Val(mLine(1)))
    End Function
#End Region '*
#Region "Length and Normalized"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Normalize()
        ' Copies the components into a new value, normalizes that copy through the Shared
        ' overload, and stores its inner vector back. A zero vector stays zero.
        mVector2 = Normalize(New Vector2(Me.X, Me.Y)).mVector2
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function Length() As Single
        ' Euclidean length sqrt(X² + Y²); for example, (3, 4) gives 5.
        Return mVector2.Length
    End Function
    ''' <summary>
    ''' Angle is in radians, and a positive angle turns +X toward +Y. Example: (1,0) rotated by
    ''' π/2 gives about (0,1). The math runs in Double and is narrowed back to Single.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Rotate(ByVal Vector As Vector2, ByVal Angle As Single) As Vector2
        ' Vector is passed ByVal, so writing to it below changes only the local copy, and the
        ' caller's value stays as it was.
        Dim mCos As Double = System.Math.Cos(CDbl(Angle))
        Dim mSin As Double = System.Math.Sin(CDbl(Angle))
        ' X and Y are saved first because Vector.X is overwritten before the new Y is computed
        ' from the old X.
        Dim mX As Single = Vector.X
        Dim mY As Single = Vector.Y
        Vector.X = CSng(mCos * mX - mSin * mY)
        Vector.Y = CSng(mSin * mX + mCos * mY)
        Return Vector
    End Function
#End Region '*
#Region "Max - Min"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Abs(ByVal Vec As Vector2) As Vector2
        ' Works on each component; for example, (-2, 3) gives (2, 3).
        Return New Vector2(System.Math.Abs(Vec.X), System.Math.Abs(Vec.Y))
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Floor(ByVal Vec As Vector2) As Vector2
        ' Math.Floor takes the Single widened to Double, and CSng narrows the result back.
        ' Flooring goes toward negative infinity, so -1.5 gives -2.
        Return New Vector2(CSng(System.Math.Floor(Vec.X)), CSng(System.Math.Floor(Vec.Y)))
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Ceiling(ByVal Vec As Vector2) As Vector2
        ' Ceiling goes toward positive infinity, so -1.5 gives -1 and 1.2 gives 2.
        Return New Vector2(CSng(System.Math.Ceiling(Vec.X)), CSng(System.Math.Ceiling(Vec.Y)))
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Round(ByVal Vec As Vector2) As Vector2
        ' Math.Round with no mode uses banker's rounding, so 2.5 gives 2 and 3.5 gives 4.
        Return New Vector2(CSng(System.Math.Round(Vec.X)), CSng(System.Math.Round(Vec.Y)))
    End Function
#End Region '*
#Region "Shared Statics Functions"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Reflect(ByVal Left As Vector2, ByVal Normal As Vector2) As Vector2
        Dim mResult As Vector3
        ' Both vectors are lifted to 3D with Z = 0 and reflected there by SlimDX as v − 2(v·n)n.
        ' For example, (1, -1) with the normal (0, 1) gives (1, 1), which is returned through XY.
        mResult.mVector3 = SlimDX.Vector3.Reflect(New SlimDX.Vector3(Left.X, Left.Y, 0), New SlimDX.Vector3(Normal.X, Normal.Y, 0))
        Return mResult.XY
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Cross(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        Dim mResult As Vector3
        ' With both Z values 0, the 3D cross product has only a Z part, equal to left.X·right.Y −
        ' left.Y·right.X. That scalar goes into both components; for example, (1, 0) and (0, 1)
        ' give (1, 1).
        mResult.mVector3 = SlimDX.Vector3.Cross(New SlimDX.Vector3(left.X, left.Y, 0), New SlimDX.Vector3(right.X, right.Y, 0))
        Return New Vector2(mResult.Z, mResult.Z)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Distance(ByVal left As Vector2, ByVal right As Vector2) As Single
        ' The arguments are swapped relative to the signature, but distance is symmetric, so the
        ' result is the same. For example, (0, 0) and (3, 4) give 5.
        Return SlimDX.Vector2.Distance(right.mVector2, left.mVector2)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function DistanceSquared(ByVal left As Vector2, ByVal right As Vector2) As Single
        ' Leaves out the square root, so (0, 0) and (3, 4) give 25. This is useful for comparing
        ' distances.
        Return SlimDX.Vector2.DistanceSquared(right.mVector2, left.mVector2)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Normalize(ByVal source As Vector2) As Vector2
        ' A zero length returns Zero instead of dividing by it, so the result never contains NaN
        ' from a zero input.
        Dim mLength As Single = source.Length()
        If mLength = 0 Then Return Vector2.Zero
        ' Takes the reciprocal once and multiplies both components by it. For example, (3, 4) has
        ' length 5, inverse 0.2, and becomes (0.6, 0.8).
        Dim inverse As Single = 1.0F / mLength
        source.X *= inverse
        source.Y *= inverse
        ' source is a ByVal copy, so the caller's vector is not changed.
        Return source
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Dot(ByVal left As Vector2, ByVal right As Vector2) As Single
        ' X1·X2 + Y1·Y2; for example, (1, 2)·(3, 4) gives 11.
        Return SlimDX.Vector2.Dot(left.mVector2, right.mVector2)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function Dot(ByVal right As Vector2) As Single
        ' Gives the same result as the Shared Dot, with Me as the left operand.
        Return SlimDX.Vector2.Dot(Me.mVector2, right.mVector2)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Lerp(ByVal left As Vector2, ByVal right As Vector2, ByVal Interpolater As Single) As Vector2
        Dim mResult As Vector2
        ' Unlike SmoothStep, the interpolater is handed to SlimDX without clamping here. At 0.5,
        ' (0, 0) and (10, 20) give (5, 10).
        mResult.mVector2 = SlimDX.Vector2.Lerp(left.mVector2, right.mVector2, Interpolater)
        Return mResult
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function SmoothStep(ByVal left As Vector2, ByVal right As Vector2, ByVal Interpolater As Single) As Vector2
        ' The interpolater is clamped to [0,1], so the result never leaves the range between
        ' left and right.
        If (Interpolater > 1.0F) Then
            Interpolater = 1.0F
        End If
        If (Interpolater < 0.0F) Then
            Interpolater = 0.0F
        End If
        ' Hermite curve 3t² − 2t³, for example t = 0.25 gives 0.15625. It is flat at both
        ' ends.
        Interpolater = (Interpolater * Interpolater) * (3.0F - (2.0F * Interpolater))
        Dim mResult As Vector2
        ' Linear blend using the eased factor. For example, left.X = 0, right.X = 10 and t = 0.25
        ' give 1.5625.
        mResult.X = left.X + ((right.X - left.X) * Interpolater)
        mResult.Y = left.Y + ((right.Y - left.Y) * Interpolater)
        Return mResult
    End Function
#End Region '*
#Region "Math + Math Logik"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator Mod(ByVal left As Vector2, ByVal value As Single) As Vector2
        ' Floating-point Mod keeps the sign of the dividend; for example, (7.5, -7.5) Mod 2 gives
        ' (1.5, -1.5). A divisor of 0 gives NaN rather than an exception.
        Return New Vector2(left.mVector2.X Mod value, left.mVector2.Y Mod value)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator Mod(ByVal left As Vector2, ByVal value As Vector2) As Vector2
        Return New Vector2(left.mVector2.X Mod value.X, left.mVector2.Y Mod value.Y)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator /(ByVal left As Vector2, ByVal value As Single) As Vector2
        ' Single division by 0 gives infinity or NaN instead of throwing.
        Return New Vector2(left.mVector2.X / value, left.mVector2.Y / value)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator /(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        ' Divides each component by the matching one, so (6, 8) / (2, 4) gives (3, 2).
        Return New Vector2(left.mVector2.X / right.X, left.mVector2.Y / right.Y)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator \(ByVal left As Vector2, ByVal value As Single) As Vector2
        ' CInt rounds each operand to an Int32 with banker's rounding before integer division. For
        ' example, (7.6, 5) \ 2 gives 8 \ 2 = 4 and 5 \ 2 = 2. If CInt(value) is 0, this throws
        ' DivideByZeroException. Values outside the Int32 range throw OverflowException.
        Return New Vector2(CInt(left.mVector2.X) \ CInt(value), CInt(left.mVector2.Y) \ CInt(value))
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator \(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        ' Same rounding and integer division as the scalar form, but each component has its own
        ' divisor; for example, (9, 9) \ (2, 4) gives (4, 2).
        Return New Vector2(CInt(left.mVector2.X) \ CInt(right.X), CInt(left.mVector2.Y) \ CInt(right.Y))
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Vector2, ByVal value As Single) As Vector2
        Return New Vector2(left.mVector2.X * value, left.mVector2.Y * value)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal value As Single, ByVal left As Vector2) As Vector2
        Return New Vector2(value * left.mVector2.X, value * left.mVector2.Y)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        ' Multiplies each component by the matching one, not a dot product; for example, (2, 3) *
        ' (4, 5) gives (8, 15).
        Return New Vector2(left.mVector2.X * right.X, left.mVector2.Y * right.Y)
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(ByVal left As Vector2) As Vector2
        Dim mResult As Vector2
        ' SlimDX negates both components; for example, (1, -2) gives (-1, 2).
        mResult.mVector2 = -left.mVector2
        Return mResult
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        Dim mResult As Vector2
        ' Subtracts each component; for example, (5, 5) - (2, 3) gives (3, 2).
        mResult.mVector2 = left.mVector2 - right.mVector2
        Return mResult
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator +(ByVal left As Vector2, ByVal right As Vector2) As Vector2
        Dim mResult As Vector2
        mResult.mVector2 = left.mVector2 + right.mVector2
        Return mResult
    End Operator
#End Region '*
#Region "Size Gressness"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' True when either component is smaller. Y is checked only if X is not smaller. For
        ' example, (0, 5) < (1, 0) and (1, 0) < (0, 5) are both true.
        If left.X < right.X Then Return True
        If left.Y < right.Y Then Return True
        Return False
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <=(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' True when X or Y is less than or equal, so any vector is <= itself.
        If left.X <= right.X Then Return True
        If left.Y <= right.Y Then Return True
        Return False
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator >=(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' True when X or Y is greater than or equal; (0, 5) >= (1, 0) is true because of Y.
        If left.X >= right.X Then Return True
        If left.Y >= right.Y Then Return True
        Return False
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator >(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' True when either component is larger; (2, 0) > (1, 9) is true because of X.
        If left.X > right.X Then Return True
        If left.Y > right.Y Then Return True
        Return False
    End Operator
#End Region '*
#Region "Size Comparison"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <>(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' True when any component differs. Since NaN <> NaN holds in Single comparisons, a vector
        ' containing NaN is always unequal to itself.
        If left.X <> right.X Then Return True
        If left.Y <> right.Y Then Return True
        Return False
    End Operator
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator =(ByVal left As Vector2, ByVal right As Vector2) As Boolean
        ' Exact component-wise Single comparison with no tolerance, so 0.1 + 0.2 and 0.3 may
        ' compare unequal.
        If left.X <> right.X Then Return False
        If left.Y <> right.Y Then Return False
        Return True
    End Operator
#End Region '*
End Structure
