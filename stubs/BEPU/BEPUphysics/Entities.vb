' Stand-in for BEPUphysics' entities: a pose, velocities, mass and inertia. A dynamic entity
' (mass > 0) is moved by Space.Update; a kinematic one (mass 0) stays where it is put.
Imports BEPUutilities
Imports BEPUphysics.BroadPhaseEntries.MobileCollidables
Imports BEPUphysics.CollisionShapes

Namespace BEPUphysics.PositionUpdating
    ''' <summary>Same value order as the engine's ePositionUpdateMode. Stored only.</summary>
    Public Enum PositionUpdateMode
        Discrete
        Passive
        Continuous
    End Enum
End Namespace

Namespace BEPUphysics.EntityStateManagement
    Public Structure MotionState
        Public Position As Vector3
        Public Orientation As Quaternion
        Public LinearVelocity As Vector3
        Public AngularVelocity As Vector3

        Public ReadOnly Property OrientationMatrix As Matrix3x3
            Get
                Return Matrix3x3.CreateFromQuaternion(Orientation)
            End Get
        End Property

        Public ReadOnly Property WorldTransform As Matrix
            Get
                Return Matrix.CreateRigid(Orientation, Position)
            End Get
        End Property
    End Structure
End Namespace

Namespace BEPUphysics.DeactivationManagement
    ''' <summary>Nothing ever sleeps in this stand-in; the flag is stored only.</summary>
    Public Class SimulationIslandMember
        Public Property IsAlwaysActive As Boolean

        ''' <summary>
        ''' Does nothing here. BEPU's SimulationIslandMember.Activate wakes the member's simulation
        ''' island.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class
End Namespace

Namespace BEPUphysics.Entities

    Public Class Entity
        Friend ReadOnly mShape As EntityShape
        ''' <summary>Set when a character controller owns this body and moves it.</summary>
        Friend mCharacter As Character.CharacterController
        Private mPosition As Vector3
        Private mOrientation As Quaternion = Quaternion.Identity
        Private mMass As Single, mInverseMass As Single
        Private mLocalInertia As Matrix3x3, mLocalInertiaInverse As Matrix3x3
        Private mLinearDampingBoost As Single, mAngularDampingBoost As Single

        Public Property LinearVelocity As Vector3
        Public Property AngularVelocity As Vector3
        Public Property LinearDamping As Single = 0.03F
        Public Property AngularDamping As Single = 0.15F
        Public Property IsAffectedByGravity As Boolean = True
        Public Property IgnoreShapeChanges As Boolean
        Public Property PositionUpdateMode As PositionUpdating.PositionUpdateMode
        Public Property Tag As Object
        Public ReadOnly Property CollisionInformation As EntityCollidable
        Public ReadOnly Property ActivityInformation As New DeactivationManagement.SimulationIslandMember

        ''' <summary>Dynamic with the given mass; a mass of 0 or less gives a kinematic entity.</summary>
        Public Sub New(shape As EntityShape, mass As Single)
            mShape = shape
            CollisionInformation = New EntityCollidable(Me)
            Me.Mass = mass
        End Sub

        Public ReadOnly Property Space As Space
            Get
                Return CollisionInformation.mSpace
            End Get
        End Property

        Public Property Position As Vector3
            Get
                Return mPosition
            End Get
            Set(value As Vector3)
                mPosition = value
            End Set
        End Property

        Public Property Orientation As Quaternion
            Get
                Return mOrientation
            End Get
            Set(value As Quaternion)
                mOrientation = Quaternion.Normalize(value)
            End Set
        End Property

        Public Property WorldTransform As Matrix
            Get
                Return Matrix.CreateRigid(mOrientation, mPosition)
            End Get
            Set(value As Matrix)
                Orientation = Quaternion.CreateFromRotationMatrix(value.Linear())
                mPosition = value.Translation
            End Set
        End Property

        Public Property MotionState As EntityStateManagement.MotionState
            Get
                Return New EntityStateManagement.MotionState With {.Position = mPosition, .Orientation = mOrientation, .LinearVelocity = LinearVelocity, .AngularVelocity = AngularVelocity}
            End Get
            Set(value As EntityStateManagement.MotionState)
                mPosition = value.Position
                Orientation = value.Orientation
                LinearVelocity = value.LinearVelocity
                AngularVelocity = value.AngularVelocity
            End Set
        End Property

        Public ReadOnly Property IsDynamic As Boolean
            Get
                Return mInverseMass > 0
            End Get
        End Property

        ''' <summary>Infinite for a kinematic entity. Setting 0 or less makes the entity kinematic.</summary>
        Public Property Mass As Single
            Get
                Return mMass
            End Get
            Set(value As Single)
                If value <= 0 OrElse Single.IsInfinity(value) OrElse Single.IsNaN(value) Then
                    BecomeKinematic()
                ElseIf IsDynamic Then
                    ' The inertia keeps its distribution and scales with the mass.
                    LocalInertiaTensor = Matrix3x3.Multiply(mLocalInertia, value / mMass)
                    mMass = value : mInverseMass = 1 / value
                Else
                    BecomeDynamic(value)
                End If
            End Set
        End Property

        Public Property InverseMass As Single
            Get
                Return mInverseMass
            End Get
            Set(value As Single)
                Mass = If(value > 0, 1 / value, 0)
            End Set
        End Property

        Public Sub BecomeDynamic(mass As Single)
            ' This stub accepts any mass without a check, while BEPU's BecomeDynamic throws for a
            ' mass that is not positive and finite. The Mass setter above sends such values to
            ' BecomeKinematic before they reach this point.
            mMass = mass : mInverseMass = 1 / mass
            LocalInertiaTensor = Matrix3x3.Multiply(mShape.UnitInertia(), mass)
        End Sub

        Public Sub BecomeKinematic()
            mMass = Single.PositiveInfinity : mInverseMass = 0
            mLocalInertia = New Matrix3x3 : mLocalInertiaInverse = New Matrix3x3
        End Sub

        Public Property LocalInertiaTensor As Matrix3x3
            Get
                Return mLocalInertia
            End Get
            Set(value As Matrix3x3)
                mLocalInertia = value
                Matrix3x3.AdaptiveInvert(value, mLocalInertiaInverse)
            End Set
        End Property

        Public Property LocalInertiaTensorInverse As Matrix3x3
            Get
                Return mLocalInertiaInverse
            End Get
            Set(value As Matrix3x3)
                mLocalInertiaInverse = value
                Matrix3x3.AdaptiveInvert(value, mLocalInertia)
            End Set
        End Property

        ''' <summary>World inertia R^T * I * R (row vectors: L = w * I).</summary>
        Private Function ToWorld(local As Matrix3x3) As Matrix3x3
            Dim r As Matrix3x3 = Matrix3x3.CreateFromQuaternion(mOrientation)
            Return Matrix3x3.Multiply(Matrix3x3.Multiply(Matrix3x3.Transpose(r), local), r)
        End Function

        Public ReadOnly Property InertiaTensor As Matrix3x3
            Get
                Return ToWorld(mLocalInertia)
            End Get
        End Property

        Public ReadOnly Property InertiaTensorInverse As Matrix3x3
            Get
                Return ToWorld(mLocalInertiaInverse)
            End Get
        End Property

        Public Property LinearMomentum As Vector3
            Get
                Return If(IsDynamic, LinearVelocity * mMass, Vector3.Zero)
            End Get
            Set(value As Vector3)
                LinearVelocity = value * mInverseMass
            End Set
        End Property

        Public Property AngularMomentum As Vector3
            Get
                Return Matrix3x3.Transform(AngularVelocity, InertiaTensor)
            End Get
            Set(value As Vector3)
                AngularVelocity = Matrix3x3.Transform(value, InertiaTensorInverse)
            End Set
        End Property

        ''' <summary>Changes the linear velocity by impulse / mass (dynamic entities only).</summary>
        Public Sub ApplyLinearImpulse(ByRef impulse As Vector3)
            If IsDynamic Then LinearVelocity += impulse * mInverseMass
        End Sub

        Public Sub ApplyAngularImpulse(ByRef impulse As Vector3)
            If IsDynamic Then AngularVelocity += Matrix3x3.Transform(impulse, InertiaTensorInverse)
        End Sub

        ''' <summary>Adds damping for the next step only.</summary>
        Public Sub ModifyLinearDamping(damping As Single)
            mLinearDampingBoost += damping
        End Sub

        Public Sub ModifyAngularDamping(damping As Single)
            mAngularDampingBoost += damping
        End Sub

        ''' <summary>One step of a dynamic entity: gravity, damping (v *= (1 - d)^dt), then motion.</summary>
        Friend Sub Integrate(dt As Single, gravity As Vector3)
            If IsAffectedByGravity Then LinearVelocity += gravity * dt
            LinearVelocity *= CSng(Math.Pow(1 - Math.Min(1, Math.Max(0, LinearDamping + mLinearDampingBoost)), dt))
            AngularVelocity *= CSng(Math.Pow(1 - Math.Min(1, Math.Max(0, AngularDamping + mAngularDampingBoost)), dt))
            mLinearDampingBoost = 0 : mAngularDampingBoost = 0
            mPosition += LinearVelocity * dt
            Dim w As Single = AngularVelocity.Length()
            If w > 0 Then
                Dim axis As Vector3 = AngularVelocity / w, half As Double = w * dt / 2
                Dim s As Single = CSng(Math.Sin(half))
                Orientation = Quaternion.Multiply(New Quaternion(axis.X * s, axis.Y * s, axis.Z * s, CSng(Math.Cos(half))), mOrientation)
            End If
        End Sub
    End Class

End Namespace
