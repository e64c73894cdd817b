''' <summary>
''' Keeps one SlimDX.Quaternion in mQuaternion and exposes its X, Y, Z and W. Most operations unwrap
''' that field, let SlimDX write the result into a new local's field, and return the local. ToBEPU
''' and FromBEPU copy the four components to and from BEPUutilities quaternions. Forward, Up and
''' Right rotate the unit axes straight from the components. RotationYawPitchRoll, FromEuler and
''' ToEuler do their own trigonometry, and the Euler pair passes its angles through the
''' TZGlobal.Maths scaling helpers and NormalizeAngles.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure Quaternion
    Friend mQuaternion As SlimDX.Quaternion
    Public Sub New(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal W As Single)
        mQuaternion = New SlimDX.Quaternion(X, Y, Z, W)
    End Sub
    ''' <summary>
    ''' The component setters write straight into mQuaternion with no renormalization, while
    ''' Forward, Up, Right and ToEuler assume unit length.
    ''' </summary>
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
    ''' Returns (0, 0, 1) rotated: e.g. (0, 0.7071, 0, 0.7071), a quarter turn about Y, gives (1, 0,
    ''' 0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Forward() As Vector3
        Return New Vector3(2.0F * (X * Z + W * Y), 2.0F * (Y * Z - W * X), 1.0F - 2.0F * (X * X + Y * Y))
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Up() As Vector3
        Return New Vector3(2.0F * (X * Y - W * Z), 1.0F - 2.0F * (X * X + Z * Z), 2.0F * (Y * Z + W * X))
    End Function

    ''' <summary>
    ''' Returns (1, 0, 0) rotated; the same quarter turn about Y gives (0, 0, -1).
    ''' </summary>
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

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator =(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Boolean
        Return SlimDX.Quaternion.Equals(m1.mQuaternion, m2.mQuaternion)
    End Operator

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator <>(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Boolean
        Return Not SlimDX.Quaternion.Equals(m1.mQuaternion, m2.mQuaternion)
    End Operator

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Barycentre(ByVal q1 As Quaternion, ByVal q2 As Quaternion, ByVal q3 As Quaternion, ByVal f As Single, ByVal g As Single) As Quaternion

        ' SlimDX writes its result into LeftQ.mQuaternion through an out parameter, which works
        ' because LeftQ is a local variable; the later wrappers and operators use the same
        ' pattern.
        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Barycentric(q1.mQuaternion, q2.mQuaternion, q3.mQuaternion, f, g, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Negates X, Y and Z; for a unit quaternion that is the inverse rotation.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Conjugate(ByVal q1 As Quaternion) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Conjugate(q1.mQuaternion, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Returns (0, 0, 0, 1); a New Quaternion() is all zeros, not the identity.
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
    ''' Products do not commute, so swapping m1 and m2 generally changes the combined rotation; the
    ''' * operator gives the same product.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function Multiply(ByVal m1 As Quaternion, ByVal m2 As Quaternion) As Quaternion

        Dim LeftQ As New Quaternion()
        SlimDX.Quaternion.Multiply(m1.mQuaternion, m2.mQuaternion, LeftQ.mQuaternion)
        Return LeftQ
    End Function

    ''' <summary>
    ''' Angles are radians fed into half-angle sines and cosines, and the products stay in Double
    ''' until each component is narrowed. Example: yaw = π with pitch = roll = 0 gives sinYawOver2 =
    ''' 1, cosYawOver2 = 0 and the result (0, 1, 0, 0), a half turn about Y.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Quaternion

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
    ''' Replaces the current value with SlimDX's yaw-pitch-roll quaternion instead of composing with
    ''' it.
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
        ' unit is the squared length, so the pole tests below also hold for unnormalized input.
        Dim unit As Single = sqx + sqy + sqz + sqw
        Dim test As Single = mQuaternion.X * mQuaternion.W - mQuaternion.Y * mQuaternion.Z

        Dim retVal As Vector3
        Dim returnVal As Vector3

        ' 2·test/unit is the sine of the X angle, so beyond 0.4995 that angle is past about 87.4
        ' degrees. Near this pole Y and Z turn about the same axis, so Z is fixed at 0 and Y takes
        ' the whole turn from atan2(Y, X).
        If test > 0.4995F * unit Then
            retVal.X = CSng(Math.PI / 2)
            retVal.Y = CSng(2 * Math.Atan2(mQuaternion.Y, mQuaternion.X))
            retVal.Z = 0
            ' Every branch scales the radian triple by RadtoDeg and passes it through
            ' NormalizeAngles, so the result has those helpers' units and range.
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        ElseIf test < -0.4995F * unit Then
            retVal.X = CSng(Math.PI / -2)
            retVal.Y = CSng(-2 * Math.Atan2(mQuaternion.Y, mQuaternion.X))
            retVal.Z = 0
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        Else
            ' Unit length is assumed here; e.g. (0, 0.7071, 0, 0.7071) gives X = asin(0) = 0, Y =
            ' atan2(1, 0) = π/2 and Z = atan2(0, 1) = 0 before scaling.
            retVal.X = CSng(Math.Asin(CDbl(2 * (mQuaternion.W * mQuaternion.X - mQuaternion.Y * mQuaternion.Z))))
            retVal.Y = CSng(Math.Atan2(CDbl(2 * mQuaternion.W * mQuaternion.Y + 2 * mQuaternion.Z * mQuaternion.X), CDbl(1 - 2 * (mQuaternion.X * mQuaternion.X + mQuaternion.Y * mQuaternion.Y))))
            retVal.Z = CSng(Math.Atan2(CDbl(2 * mQuaternion.W * mQuaternion.Z + 2 * mQuaternion.X * mQuaternion.Y), CDbl(1 - 2 * (mQuaternion.Z * mQuaternion.Z + mQuaternion.X * mQuaternion.X))))
            returnVal = TZGlobal.Maths.NormalizeAngles(retVal * TZGlobal.Maths.RadtoDeg())
        End If

        Return returnVal
    End Function


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FromEuler(ByVal Euler As Vector3) As Quaternion

        ' The round trip through RadtoDeg, NormalizeAngles and DegToRad wraps the angles, which
        ' then go to Math.Sin and Math.Cos as radians.
        Euler = TZGlobal.Maths.NormalizeAngles(Euler * TZGlobal.Maths.RadtoDeg()) * TZGlobal.Maths.DegToRad()

        ' X is pitch, Y is yaw and Z is roll, the same axes ToEuler fills.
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

        ' Uses the same products as RotationYawPitchRoll with Euler.Y as yaw, Euler.X as pitch and
        ' Euler.Z as roll, but in Single throughout.
        quat.W = cosYawOver2 * cosPitchOver2 * cosRollOver2 + sinYawOver2 * sinPitchOver2 * sinRollOver2
        quat.X = cosYawOver2 * sinPitchOver2 * cosRollOver2 + sinYawOver2 * cosPitchOver2 * sinRollOver2
        quat.Y = sinYawOver2 * cosPitchOver2 * cosRollOver2 - cosYawOver2 * sinPitchOver2 * sinRollOver2
        quat.Z = cosYawOver2 * cosPitchOver2 * sinRollOver2 - sinYawOver2 * sinPitchOver2 * cosRollOver2
        Return quat
    End Function

    ''' <summary>
    ''' Multiplies the rotation's matrix by World's inverse, in that order, and reads the rotation
    ''' back through RotationQ.
    ''' </summary>
    Public Shared Function Rotation_ToRelative(World As Matrix, Rotation As Quaternion) As Quaternion
        Return (Matrix.RotationQuaternion(Rotation) * Matrix.Invert(World)).RotationQ
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Function FoundW(ByVal quat As Quaternion) As Quaternion

        ' Rebuilds W assuming unit length and takes the non-positive root: (0.6, 0, 0) gives t =
        ' 0.64 and W = -0.8. If X, Y and Z already exceed unit length, t is negative and W is 0.
        ' quat is passed ByVal, so the caller's value is untouched.
        Dim t As Single = 1.0F - (quat.X * quat.X) - (quat.Y * quat.Y) - (quat.Z * quat.Z)

        If t < 0.0F Then
            quat.W = 0.0F
        Else
            quat.W = CSng(-Math.Sqrt(CDbl(t)))
        End If

        Return quat
    End Function
    ''' <summary>
    ''' The componentwise sum is generally not unit length, so normalize it before using it as a
    ''' rotation.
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
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Operator *(ByVal left As Quaternion, ByVal right As Quaternion) As Quaternion

        Dim nQuat As New Quaternion
        SlimDX.Quaternion.Multiply(left.mQuaternion, right.mQuaternion, nQuat.mQuaternion)
        Return nQuat
    End Operator

End Structure
