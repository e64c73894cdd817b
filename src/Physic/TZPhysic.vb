Namespace Physic
    ''' <summary>
    ''' One physics world per scene: a BEPU space with gravity (0, -9.81, 0). Add puts a loaded
    ''' body's entity, static mesh or character controller into it; Update steps it by the
    ''' engine's frame delta time once Start was called, while the engine allows physics updates.
    ''' </summary>
    Public Class TZPhysic
        Implements IDisposable

        Private mSpace As BEPUphysics.Space
        Private ReadOnly mBodies As New List(Of Component.TZPhysicBody)
        Private mStarted As Boolean

        Public Sub New(Name As String)
            mSpace = New BEPUphysics.Space
            mSpace.ForceUpdater.Gravity = New BEPUutilities.Vector3(0, -9.81F, 0)
        End Sub

        ''' <summary>Number of bodies added and not removed.</summary>
        Friend ReadOnly Property mBodyCount As Integer
            Get
                Return mBodies.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds what the loaded body built; a body that built nothing (not loaded) is skipped, and
        ''' one already added is only brought up to date. Bodies starting in the parallel update
        ''' pass call it, so adds are serialized.
        ''' </summary>
        Public Sub Add(Body As Component.TZPhysicBody)
            If mSpace Is Nothing Then Exit Sub
            SyncLock mBodies
                With Body
                    If .mEntity IsNot Nothing Then
                        If .mEntity.Space IsNot mSpace Then
                            If .mEntity.Space IsNot Nothing Then .mEntity.Space.Remove(.mEntity)
                            mSpace.Add(.mEntity)
                        End If
                    ElseIf .pStaticMesh IsNot Nothing Then
                        If .pStaticMesh.Space IsNot mSpace Then
                            If .pStaticMesh.Space IsNot Nothing Then .pStaticMesh.Space.Remove(.pStaticMesh)
                            mSpace.Add(.pStaticMesh)
                        End If
                    ElseIf .mCharacterController IsNot Nothing Then
                        If .mCharacterController.Body.Space IsNot Nothing AndAlso .mCharacterController.Body.Space IsNot mSpace Then
                            .mCharacterController.Body.Space.Remove(.mCharacterController)
                        End If
                        mSpace.Add(.mCharacterController)
                    Else
                        Exit Sub
                    End If
                End With
                If Not mBodies.Contains(Body) Then mBodies.Add(Body)
            End SyncLock
        End Sub

        ''' <summary>Takes the body's objects out of this world; a body that is not in it is ignored.</summary>
        Public Sub Remove(Body As Component.TZPhysicBody)
            If mSpace IsNot Nothing Then
                With Body
                    If .mEntity IsNot Nothing Then mSpace.Remove(.mEntity)
                    If .pStaticMesh IsNot Nothing Then mSpace.Remove(.pStaticMesh)
                    If .mCharacterController IsNot Nothing Then mSpace.Remove(.mCharacterController)
                End With
            End If
            mBodies.Remove(Body)
        End Sub

        Public Sub Start()
            mStarted = True
        End Sub

        Public Sub Update()
            If Not mStarted OrElse mSpace Is Nothing Then Exit Sub
            Dim Engine As TZEngine = TZEngine.Instance()
            If Not Engine.CanUpdatePhysics Then Exit Sub
            Dim DeltaTime As Single = Engine.DeltaTime
            If DeltaTime > 0 Then mSpace.Update(DeltaTime)
        End Sub

        ''' <summary>Every body leaves the world; the world is not used again.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each Body As Component.TZPhysicBody In mBodies.ToArray()
                Remove(Body)
            Next
            mSpace = Nothing
            mStarted = False
        End Sub

#Region "Types"

        ''' <summary>
        ''' How a body is built. Width, Height, Depth and Radius at -1 are taken from the actor's
        ''' bounds when the body starts (not for a character, which uses them as given). A default
        ''' (unset) description has PhysicShape None: no body.
        ''' </summary>
        Public Structure Struct_ShapeDescription
            Public Enum Shape As Byte
                UNDEFINED = ePhysicShape.None
            End Enum

            Public PhysicShape As ePhysicShape
            ''' <summary>Mass of the body; 0 or less gives a kinematic (unmoved) body.</summary>
            Public Mass As Single
            Public Width As Single
            Public Height As Single
            Public Depth As Single
            Public Radius As Single
            ''' <summary>Bodies with equal GroupeID share a collision group (see TZPhysicsGroup).</summary>
            Public GroupeID As Integer
            Public Sidedness As ePhysicTriangleSidedness
            Public Character As Struct_Character

            ''' <summary>
            ''' Sizes -1 and mass 1; a Character gets height 1.7, radius 0.6 and mass 10. Character
            ''' settings get BEPU's defaults.
            ''' </summary>
            Public Sub New(PhysicShape As ePhysicShape)
                Me.PhysicShape = PhysicShape
                Width = -1 : Height = -1 : Depth = -1 : Radius = -1 : Mass = 1
                If PhysicShape = ePhysicShape.Character Then
                    Height = 1.7F : Radius = 0.6F : Mass = 10
                End If
                Character = New Struct_Character With {.CrouchingHeight = 1.19F, .Margin = 0.1F, .MaximumTractionSlope = 0.8F,
                    .MaximumSupportSlope = 1.3F, .StandingSpeed = 8, .CrouchingSpeed = 3, .TractionForce = 1000, .SlidingSpeed = 6,
                    .SlidingForce = 50, .AirSpeed = 4, .AirForce = 250, .JumpSpeed = 4.5F, .SlidingJumpSpeed = 3, .MaximumGlueForce = 5000}
            End Sub
        End Structure

        ''' <summary>Character controller settings (constructor arguments of BEPU's controller).</summary>
        Public Structure Struct_Character
            Public CrouchingHeight As Single
            Public Margin As Single
            Public MaximumTractionSlope As Single
            Public MaximumSupportSlope As Single
            Public StandingSpeed As Single
            Public CrouchingSpeed As Single
            Public TractionForce As Single
            Public SlidingSpeed As Single
            Public SlidingForce As Single
            Public AirSpeed As Single
            Public AirForce As Single
            Public JumpSpeed As Single
            Public SlidingJumpSpeed As Single
            Public MaximumGlueForce As Single
        End Structure

        ''' <summary>
        ''' A body's values kept while it has no entity; New(0) gives BEPU's entity defaults
        ''' (gravity on, linear damping 0.03, angular damping 0.15, Discrete). Setting
        ''' InverseMass or a local inertia tensor marks it as explicitly set.
        ''' </summary>
        Public Structure Struct_EntityData
            Public Mass As Single
            Public AngularDamping As Single
            Public LinearDamping As Single
            Public AngularMomentum As Vector3
            Public AngularVelocity As Vector3
            Public LinearMomentum As Vector3
            Public LinearVelocity As Vector3
            Public IsAlwaysActive As Boolean
            Public IgnoreShapeChanges As Boolean
            Public IsAffectedByGravity As Boolean
            Public BecomeDynamic As Boolean
            Public BecomeKinematic As Boolean
            Public PositionUpdateMode As ePositionUpdateMode
            Public IsApplyAngularImpulse As Boolean
            Public IsApplyLinearImpulse As Boolean
            Public IsModifyAngularDamping As Boolean
            Public IsModifyLinearDamping As Boolean
            Public IsInverseMass As Boolean
            Public IsLocalInertiaTensor As Boolean
            Public IsLocalInertiaTensorInverse As Boolean
            Public mApplyAngularImpulse As Vector3
            Public mApplyLinearImpulse As Vector3
            Public mModifyAngularDamping As Single
            Public mModifyLinearDamping As Single
            Private mInverseMass As Single
            Private mLocalInertiaTensor As Matrix3x3
            Private mLocalInertiaTensorInverse As Matrix3x3

            Public Sub New(Dummy As Integer)
                Mass = 1 : mInverseMass = 1
                AngularDamping = 0.15F : LinearDamping = 0.03F
                IsAffectedByGravity = True
                PositionUpdateMode = ePositionUpdateMode.Discrete
            End Sub

            Public Property InverseMass As Single
                Get
                    Return mInverseMass
                End Get
                Set(value As Single)
                    mInverseMass = value : IsInverseMass = True
                End Set
            End Property

            Public Property LocalInertiaTensor As Matrix3x3
                Get
                    Return mLocalInertiaTensor
                End Get
                Set(value As Matrix3x3)
                    mLocalInertiaTensor = value : IsLocalInertiaTensor = True
                End Set
            End Property

            Public Property LocalInertiaTensorInverse As Matrix3x3
                Get
                    Return mLocalInertiaTensorInverse
                End Get
                Set(value As Matrix3x3)
                    mLocalInertiaTensorInverse = value : IsLocalInertiaTensorInverse = True
                End Set
            End Property

            ''' <summary>Queued until the entity exists; queued impulses add up.</summary>
            Public Sub ApplyAngularImpulse(Impulse As Vector3)
                mApplyAngularImpulse = If(IsApplyAngularImpulse, mApplyAngularImpulse + Impulse, Impulse)
                IsApplyAngularImpulse = True
            End Sub

            Public Sub ApplyLinearImpulse(Impulse As Vector3)
                mApplyLinearImpulse = If(IsApplyLinearImpulse, mApplyLinearImpulse + Impulse, Impulse)
                IsApplyLinearImpulse = True
            End Sub

            Public Sub ModifyAngularDamping(Damping As Single)
                mModifyAngularDamping = Damping : IsModifyAngularDamping = True
            End Sub

            Public Sub ModifyLinearDamping(Damping As Single)
                mModifyLinearDamping = Damping : IsModifyLinearDamping = True
            End Sub
        End Structure

        Public Structure Struct_MotionState
            Public Position As Vector3
            Public Orientation As Quaternion
            Public LinearVelocity As Vector3
            Public AngularVelocity As Vector3
            Public mOrientationMatrix As Matrix3x3
            Public mWorldTransform As Matrix
        End Structure

        ''' <summary>T is the distance in multiples of the ray direction's length.</summary>
        Public Structure Struct_HitData
            Public IsHit As Boolean
            Public Location As Vector3
            Public Normal As Vector3
            Public T As Single
        End Structure

        Public Structure Struct_ContactData
            Public Position As Vector3
            Public Normal As Vector3
            Public PenetrationDepth As Single
            Public Id As Integer

            Public Sub FromBEPU(Contact As BEPUphysics.CollisionTests.ContactData)
                Position = Vector3.FromBEPU(Contact.Position)
                Normal = Vector3.FromBEPU(Contact.Normal)
                PenetrationDepth = Contact.PenetrationDepth
                Id = Contact.Id
            End Sub
        End Structure

        ''' <summary>The collision groups shared by all bodies: one group per GroupeID.</summary>
        Public Class TZPhysicsGroup
            Private Shared ReadOnly mInstance As New TZPhysicsGroup
            Private ReadOnly mGroups As New Dictionary(Of Integer, BEPUphysics.CollisionRuleManagement.CollisionGroup)

            Private Sub New()
            End Sub

            Public Shared ReadOnly Property Instance As TZPhysicsGroup
                Get
                    Return mInstance
                End Get
            End Property

            Public Function Get_Group(GroupeID As Integer) As BEPUphysics.CollisionRuleManagement.CollisionGroup
                SyncLock mGroups
                    If Not mGroups.ContainsKey(GroupeID) Then mGroups.Add(GroupeID, New BEPUphysics.CollisionRuleManagement.CollisionGroup)
                    Return mGroups(GroupeID)
                End SyncLock
            End Function

            ''' <summary>
            ''' How bodies of the two groups meet (either order). NoNarrowPhaseUpdate and the rules
            ''' after it stop their collision events; the default (Defer) lets them through.
            ''' </summary>
            Public Sub Set_Rule(GroupeID1 As Integer, GroupeID2 As Integer, Rule As ePhysicsGroupRules)
                BEPUphysics.CollisionRuleManagement.CollisionGroup.DefineCollisionRule(Get_Group(GroupeID1), Get_Group(GroupeID2), CType(Rule, BEPUphysics.CollisionRuleManagement.CollisionRule))
            End Sub
        End Class

#End Region

    End Class
End Namespace
