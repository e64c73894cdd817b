Imports SlimDX

''' <summary>
''' Wraps a SlimDX.Vector4 and exposes it through value-type properties, so a copy of this structure
''' carries its own components.
''' </summary>
Public Structure Vector4

#Region " Variables "

    ''' <summary>
    ''' The only state of the structure: every property, function and operator reads or writes this
    ''' wrapped SlimDX vector. A newly declared Vector4 therefore starts with all four components at
    ''' zero.
    ''' </summary>
    Friend mVector4 As SlimDX.Vector4

#End Region

#Region " New "

    ''' <summary>
    ''' Stores the four components in the order given; for example, New Vector4(1, 2, 3, 4) gives
    ''' X=1, Y=2, Z=3, W=4.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Sub New(ByVal Value_X As Single, ByVal Value_Y As Single, ByVal Value_Z As Single, ByVal Value_W As Single)
        Me.mVector4 = New SlimDX.Vector4(Value_X, Value_Y, Value_Z, Value_W)
    End Sub

    ''' <summary>
    ''' Fills X and Y from the first pair and Z and W from the second, so (1, 2) with (3, 4) gives
    ''' 1, 2, 3, 4.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Sub New(ByVal XY As Vector2, ByVal ZW As Vector2)
        Me.mVector4 = New SlimDX.Vector4(XY.X, XY.Y, ZW.X, ZW.Y)
    End Sub

    ''' <summary>
    ''' The W passed here decides how Transform treats the vector: W=1 picks up the matrix
    ''' translation, while W=0 leaves it out.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Sub New(ByVal XYZ As Vector3, ByVal W As Single)
        Me.mVector4 = New SlimDX.Vector4(XYZ.X, XYZ.Y, XYZ.Z, W)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Each component property goes straight to the wrapped field. Because this is a structure,
    ''' setting X on a copy leaves the vector it was copied from unchanged.
    ''' </summary>
    Property X As Single
        Get
            Return mVector4.X
        End Get
        Set(value As Single)
            mVector4.X = value
        End Set
    End Property
    Property Y As Single
        Get
            Return mVector4.Y
        End Get
        Set(value As Single)
            mVector4.Y = value
        End Set
    End Property
    Property Z As Single
        Get
            Return mVector4.Z
        End Get
        Set(value As Single)
            mVector4.Z = value
        End Set
    End Property
    Property W As Single
        Get
            Return mVector4.W
        End Get
        Set(value As Single)
            mVector4.W = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new value on every call, so a caller can change the result without affecting later
    ''' calls.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Zero() As Vector4
        Return New Vector4(0, 0, 0, 0)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function One() As Vector4
        Return New Vector4(1, 1, 1, 1)
    End Function

    ''' <summary>
    ''' Returns a new Vector2 each time, so changing the returned value does not write back into
    ''' this vector; assign XY to change X and Y.
    ''' </summary>
    Property XY As Vector2
        Get
            Return New Vector2(Me.mVector4.X, Me.mVector4.Y)
        End Get
        Set(Value As Vector2)
            Me.mVector4.X = Value.X
            Me.mVector4.Y = Value.Y
        End Set
    End Property

    ''' <summary>
    ''' Z goes to the Vector2's X and W goes to its Y. As with XY, the getter returns a separate
    ''' copy.
    ''' </summary>
    Property ZW As Vector2
        Get
            Return New Vector2(Me.mVector4.Z, Me.mVector4.W)
        End Get
        Set(Value As Vector2)
            Me.mVector4.Z = Value.X
            Me.mVector4.W = Value.Y
        End Set
    End Property

    ''' <summary>
    ''' The setter writes only X, Y and Z, so W keeps its value; assigning (1, 2, 3) to XYZ of (0,
    ''' 0, 0, 9) gives (1, 2, 3, 9).
    ''' </summary>
    Property XYZ As Vector3
        Get
            Return New Vector3(Me.mVector4.X, Me.mVector4.Y, Me.mVector4.Z)
        End Get
        Set(Value As Vector3)
            Me.mVector4.X = Value.X
            Me.mVector4.Y = Value.Y
            Me.mVector4.Z = Value.Z
        End Set
    End Property

#End Region

#Region " Functions "

    ''' <summary>
    ''' Passes X, Y, Z and W as the four plane values, in that order.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Function ToPlane() As Plane
        Return New Plane(Me.mVector4.X, Me.mVector4.Y, Me.mVector4.Z, Me.mVector4.W)
    End Function

    ''' <summary>
    ''' The &amp; operator turns each Single into text using the current culture. Under a culture
    ''' with a comma decimal separator, 1.5 is written as "1,5", which FromString reads back because
    ''' it converts commas to periods.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Overrides Function ToString() As String
        Return mVector4.X & ";" & mVector4.Y & ";" & mVector4.Z & ";" & mVector4.W
    End Function
    ''' <summary>
    ''' Reads the ";"-separated form that ToString writes. Any parts after the fourth are ignored.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromString(ByVal value As String) As Vector4
        ' Null or empty text yields the zero vector instead of throwing.
        If String.IsNullOrEmpty(value) Then Return Zero()

        ' Val only reads a period as the decimal point, so commas are turned into periods first;
        ' "1,5;2;3;4" reads as 1.5, 2, 3, 4.
        Dim Comp() As String = Split(value.Replace(",", "."), ";")

        ' The text must hold at least four parts, or the indexing throws; a part Val cannot read
        ' becomes 0.
        Return New Vector4(CSng(Val(Comp(0))), CSng(Val(Comp(1))), CSng(Val(Comp(2))), CSng(Val(Comp(3))))
    End Function

    ''' <summary>
    ''' Builds a fresh SlimDX vector from Source's components and multiplies it by the wrapped
    ''' matrix as a row vector. All four components of the result depend on W, so (1, 2, 3, 1) picks
    ''' up the matrix translation while (1, 2, 3, 0) does not.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Transform(ByVal Source As Vector4, ByVal Mat As Matrix) As Vector4
        ' The implicit function result starts zeroed and then receives the transformed vector.
        Transform.mVector4 = SlimDX.Vector4.Transform(New SlimDX.Vector4(Source.X, Source.Y, Source.Z, Source.W), Mat.mMatrix)
    End Function

    ''' <summary>
    ''' Each component is computed as left + (right - left) * Interpolater. For example, (0, 0, 0,
    ''' 0) and (2, 4, 6, 8) at 0.5 give (1, 2, 3, 4).
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Lerp(ByVal left As Vector4, ByVal right As Vector4, ByVal Interpolater As Single) As Vector4
        ' The interpolater is not clamped here: 0 yields left, 1 yields right, and values outside
        ' that range extrapolate.
        Lerp.mVector4 = SlimDX.Vector4.Lerp(left.mVector4, right.mVector4, Interpolater)
    End Function

    ''' <summary>
    ''' Math.Abs has a Single overload, so unlike Floor and Ceiling no narrowing is needed.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Abs(ByVal Vec As Vector4) As Vector4
        Return New Vector4(Math.Abs(Vec.X), Math.Abs(Vec.Y), Math.Abs(Vec.Z), Math.Abs(Vec.W))
    End Function

    ''' <summary>
    ''' Rounds toward negative infinity, so -1.5 becomes -2 and 1.7 becomes 1.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Floor(ByVal Vec As Vector4) As Vector4
        ' Math.Floor works on Double, so each component is narrowed back to Single.
        Return New Vector4(CSng(Math.Floor(Vec.X)), CSng(Math.Floor(Vec.Y)), CSng(Math.Floor(Vec.Z)), CSng(Math.Floor(Vec.W)))
    End Function

    ''' <summary>
    ''' Rounds toward positive infinity, so -1.5 becomes -1 and 1.2 becomes 2.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Function Ceiling(ByVal Vec As Vector4) As Vector4
        Return New Vector4(CSng(Math.Ceiling(Vec.X)), CSng(Math.Ceiling(Vec.Y)), CSng(Math.Ceiling(Vec.Z)), CSng(Math.Ceiling(Vec.W)))
    End Function

#End Region

#Region " Operators "

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(ByVal left As Vector4) As Vector4
        ' Starts at zero; the next line then replaces the whole wrapped vector at once.
        Dim result As Vector4
        result.mVector4 = -left.mVector4
        Return result
    End Operator

    ''' <summary>
    ''' Components are compared exactly, with no tolerance. A NaN component makes this return True
    ''' even against the same vector.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <>(ByVal left As Vector4, ByVal right As Vector4) As Boolean

        If left.X <> right.X Then Return True

        If left.Y <> right.Y Then Return True

        If left.Z <> right.Z Then Return True

        If left.W <> right.W Then Return True

        Return False

    End Operator

    ''' <summary>
    ''' Compares components exactly, like the &lt;&gt; operator. A NaN component makes this return
    ''' False, so = and &lt;&gt; always give opposite answers. Positive and negative zero compare
    ''' equal.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator =(ByVal left As Vector4, ByVal right As Vector4) As Boolean

        ' Returns at the first component that differs, so any later components are not compared.
        If left.X <> right.X Then Return False

        If left.Y <> right.Y Then Return False

        If left.Z <> right.Z Then Return False

        If left.W <> right.W Then Return False

        Return True

    End Operator

    ''' <summary>
    ''' Scales every component by f, so (1, 2, 3, 4) * 2 gives (2, 4, 6, 8). The mirrored overload
    ''' below gives the same result for either operand order.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal source As Vector4, ByVal f As Single) As Vector4
        Dim result As Vector4
        result.mVector4 = source.mVector4 * f
        Return result
    End Operator

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal f As Single, ByVal source As Vector4) As Vector4
        Dim result As Vector4
        result.mVector4 = source.mVector4 * f
        Return result
    End Operator

    ''' <summary>
    ''' This is floating-point division, so dividing by zero returns infinity or NaN instead of
    ''' throwing. For example, (1, 0, -1, 2) / 0 gives (+Infinity, NaN, -Infinity, +Infinity).
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator /(ByVal source As Vector4, ByVal f As Single) As Vector4
        ' Each property assignment writes into the zeroed wrapped field of result.
        Dim result As Vector4
        result.X = source.X / f
        result.Y = source.Y / f
        result.Z = source.Z / f
        result.W = source.W / f
        Return result
    End Operator

    ''' <summary>
    ''' Subtracts component by component; (5, 5, 5, 5) - (1, 2, 3, 4) gives (4, 3, 2, 1).
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator -(ByVal source As Vector4, ByVal right As Vector4) As Vector4
        Dim result As Vector4
        result.X = source.X - right.X
        result.Y = source.Y - right.Y
        result.Z = source.Z - right.Z
        result.W = source.W - right.W
        Return result
    End Operator

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator +(ByVal source As Vector4, ByVal right As Vector4) As Vector4
        Dim result As Vector4
        result.X = source.X + right.X
        result.Y = source.Y + right.Y
        result.Z = source.Z + right.Z
        result.W = source.W + right.W
        Return result
    End Operator

    ''' <summary>
    ''' Multiplies matching components and gives a vector, not a dot product; (1, 2, 3, 4) * (2, 2,
    ''' 2, 2) gives (2, 4, 6, 8).
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal source As Vector4, ByVal right As Vector4) As Vector4
        Dim result As Vector4
        result.X = source.X * right.X
        result.Y = source.Y * right.Y
        result.Z = source.Z * right.Z
        result.W = source.W * right.W
        Return result
    End Operator

    ''' <summary>
    ''' Divides matching components. A zero divisor component gives infinity or NaN in that position
    ''' only; the other components are unaffected.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator /(ByVal source As Vector4, ByVal right As Vector4) As Vector4
        Dim result As Vector4
        result.X = source.X / right.X
        result.Y = source.Y / right.Y
        result.Z = source.Z / right.Z
        result.W = source.W / right.W
        Return result
    End Operator

    ''' <summary>
    ''' Each component is rounded to Integer before the integer division. CInt rounds halves to
    ''' even, so 7.6 \ 2.4 becomes 8 \ 2 = 4, and 2.5 becomes 2.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Shared Operator \(ByVal source As Vector4, ByVal right As Vector4) As Vector4
        Dim result As Vector4
        ' Throws when a divisor rounds to 0, such as 0.4. Throws on overflow when a value lies
        ' outside the Integer range.
        result.X = CInt(source.X) \ CInt(right.X)
        ' The remaining components use the same rounding. If any component throws, the exception
        ' leaves the operator and no vector is returned.
        result.Y = CInt(source.Y) \ CInt(right.Y)
        result.Z = CInt(source.Z) \ CInt(right.Z)
        result.W = CInt(source.W) \ CInt(right.W)
        ' Each component is an Integer quotient widened back to Single, so the result holds only
        ' whole numbers.
        Return result
    End Operator

#End Region

End Structure
