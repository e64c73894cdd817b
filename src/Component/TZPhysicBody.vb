' Wraps one BEPU physics body for an actor: a dynamic entity with a box, sphere, capsule, cylinder
' or convex hull shape, a static triangle mesh, or a character controller, chosen by the shape
' description. Settings made through the properties before the body exists are kept in
' mEntityData, and Load_UpdateData hands them to the entity when Load builds it. After that, most
' setters write both the stored copy and the live entity. Load builds the body at once unless one
' of its sizes is -1. In that case Starting builds it later from the actor's bounds, and Starting
' then adds the body to the scene's physics world. Each Updating after the start copies the
' simulated position and rotation back onto the actor.
Imports System.Runtime.CompilerServices
Imports BEPUphysics
Imports BEPUphysics.BroadPhaseEntries
Imports BEPUphysics.CollisionShapes.ConvexShapes
Imports BEPUutilities.ResourceManagement
Imports ValdeNor.Physic.TZBEPUExtension
Imports ValdeNor.Geometry

Namespace Component
    ''' <summary>
    ''' Each Load sets only one of mEntity, pStaticMesh and mCharacterController, according to the
    ''' shape kind.
    ''' </summary>
    Public Class TZPhysicBody
        Inherits TZComponent
        ''' <summary>
        ''' Holds the shape kind, sizes, mass, collision group and character settings that the body
        ''' is built from. Load overwrites -1 sizes with bounds values, and it may switch ConvexHull
        ''' or StaticMesh to Sphere, so after Load this describes what was actually built.
        ''' </summary>
        Friend mShapeDescription As ValdeNor.Physic.TZPhysic.Struct_ShapeDescription
        ''' <summary>
        ''' Body settings kept while no entity exists, and mirrored by the setters afterwards.
        ''' Load_UpdateData copies them onto each new entity and clears the one-shot flags it uses.
        ''' </summary>
        Friend mEntityData As New ValdeNor.Physic.TZPhysic.Struct_EntityData(0)
        ''' <summary>
        ''' The simulated body for Box, Sphere, Capsule, Cylinder and ConvexHull shapes. It is
        ''' Nothing before Load, while sizes still wait for bounds, for StaticMesh and Character
        ''' shapes, and after Unload. Most members test it to choose between the live body and
        ''' mEntityData.
        ''' </summary>
        Friend mEntity As BEPUphysics.Entities.Entity
        ''' <summary>
        ''' Set only for StaticMesh shapes. It is placed once, from the actor's absolute matrix, and
        ''' Update never moves it.
        ''' </summary>
        Friend pStaticMesh As BEPUphysics.BroadPhaseEntries.StaticMesh
        ''' <summary>
        ''' Hull shape behind mEntity for ConvexHull bodies; Unload drops it together with the
        ''' entity.
        ''' </summary>
        Private pConvexHullShape As BEPUphysics.CollisionShapes.ConvexShapes.ConvexHullShape
        ''' <summary>
        ''' Box, sphere, capsule or cylinder shape behind mEntity.
        ''' </summary>
        Private pSimpleShape As BEPUphysics.CollisionShapes.ConvexShapes.ConvexShape
        ''' <summary>
        ''' Set only for Character shapes. Every Character_ member dereferences it, so those members
        ''' need a loaded Character body.
        ''' </summary>
        Friend mCharacterController As BEPUphysics.Character.CharacterController
        ''' <summary>
        ''' For ConvexHull bodies this is the hull's computed center in mesh coordinates. It is Zero
        ''' for box, capsule and cylinder bodies.
        ''' </summary>
        Friend mCenter As Vector3
        ''' <summary>
        ''' Shared collision group table. Get_Group turns the description's GroupeID into the BEPU
        ''' group that every shape case of Load assigns.
        ''' </summary>
        Private mGroupPhysics As ValdeNor.Physic.TZPhysic.TZPhysicsGroup
        ''' <summary>
        ''' Only stores the description, and nothing is built until Load, so property setters called
        ''' right after construction land in mEntityData.
        ''' </summary>
        Sub New(Name As String, Shape As ValdeNor.Physic.TZPhysic.Struct_ShapeDescription)
            MyBase.New(Name, eComponentType.Physic)
            mShapeDescription = Shape
            mGroupPhysics = ValdeNor.Physic.TZPhysic.TZPhysicsGroup.Instance
        End Sub
        Public Overrides Function Clone() As TZComponent
            ' The clone shares this body's BEPU entity, shapes, static mesh and controller instead
            ' of building its own. It gets a fresh mEntityData and starts with mStarted False, so
            ' its first Updating runs Starting, which adds it to the scene's physics.
            Return New TZPhysicBody(Name, mShapeDescription) With {.mActor = Me.mActor, .mCenter = Me.mCenter, .mEntity = Me.mEntity, .mLoaded = Me.mLoaded, .mShapeDescription = Me.mShapeDescription, .mStarted = False, .pSimpleShape = Me.pSimpleShape, .pConvexHullShape = Me.pConvexHullShape, .pStaticMesh = Me.pStaticMesh, .mCharacterController = Me.mCharacterController}
        End Function
        ''' <summary>
        ''' Reports the shape kind as currently described. After Load it can read Sphere for a
        ''' ConvexHull or StaticMesh whose actor had no geometry component.
        ''' </summary>
        ReadOnly Property Type As ePhysicShape
            Get
                Return mShapeDescription.PhysicShape
            End Get
        End Property
        Public Overrides Sub Load()
            ' For a body deferred below, Starting clears mLoaded before calling Load again, so
            ' this test passes a second time.
            If Waiting_For_Load() Then
                Geometry_Reset()
                Geometry_Analyze(Vector3.Zero)
                ' Hull and mesh bodies read their vertices from Actor.GetSubMesh, which needs a
                ' geometry component; without one the body falls back to a sphere. Example: a
                ' ConvexHull with Radius -1 and no geometry becomes a Sphere, and its radius then
                ' waits for Starting and the bounding sphere.
                If mShapeDescription.PhysicShape = ePhysicShape.ConvexHull OrElse mShapeDescription.PhysicShape = ePhysicShape.StaticMesh Then
                    If mActor.HaveComponent(eComponentType.Geometry) = False Then
                        mShapeDescription.PhysicShape = ePhysicShape.Sphere
                    End If
                End If
                ' Sizes at -1 are read from the actor's bounds, which exist only once the actor and
                ' all its components are loaded (a mesh loads in the background). Such a body loads
                ' unbuilt, settings wait in mEntityData, and Starting builds it.
                If Not mStarted AndAlso Sizes_From_Bounds() Then
                    Load_Done()
                    Exit Sub
                End If
                Select Case mShapeDescription.PhysicShape
                    Case ePhysicShape.StaticMesh
                        ' The mesh is baked into world space using the actor's absolute matrix as
                        ' it stands now, so later moves of the actor do not reach it.
                        Dim mAffineTransform As New BEPUutilities.AffineTransform With {
                        .Matrix = mActor.Matrix_Absolut.ToBEPU
                    }
                        ' The vertex and index lists are copied into arrays for the StaticMesh
                        ' constructor.
                        pStaticMesh = New StaticMesh(Actor.GetSubMesh.mBEPU_Vertices.ToArray, Actor.GetSubMesh.mBEPU_Indices.ToArray, mAffineTransform)
                        pStaticMesh.Sidedness = mShapeDescription.Sidedness
                        pStaticMesh.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                    Case ePhysicShape.ConvexHull

                        Dim mCenterBEPU As BEPUutilities.Vector3
                        ' BEPU recenters the hull points on its local origin and returns the
                        ' original center through mCenterBEPU, which is then kept as mCenter.
                        pConvexHullShape = New ConvexHullShape(Actor.GetSubMesh.mBEPU_Vertices, mCenterBEPU)
                        mEntity = New BEPUphysics.Entities.Entity(pConvexHullShape, mShapeDescription.Mass)
                        ' The entity's starting position and orientation come from the actor's
                        ' world pose.
                        mEntity.Position = mActor.Position.ToBEPU
                        mEntity.Orientation = mActor.RotationQ.ToBEPU
                        mEntity.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                        mCenter = mCenterBEPU.FromBEPU
                    Case ePhysicShape.Box
                        Dim mBoundingBox As ValdeNor.Geometry.Cube
                        mBoundingBox = Me.mActor.Bounding_Box
                        ' Each size at -1 takes the matching bounding-box size, while explicit
                        ' sizes stay. Example: Width 2 with Height and Depth at -1, on a 4 x 3 x 1
                        ' box, gives a 2 x 3 x 1 box shape.
                        If mShapeDescription.Width = -1 Then mShapeDescription.Width = mBoundingBox.Width
                        If mShapeDescription.Height = -1 Then mShapeDescription.Height = mBoundingBox.Height
                        If mShapeDescription.Depth = -1 Then mShapeDescription.Depth = mBoundingBox.Depth

                        pSimpleShape = New BoxShape(mShapeDescription.Width, mShapeDescription.Height, mShapeDescription.Depth)
                        mEntity = New Entities.Entity(pSimpleShape, mShapeDescription.Mass)
                        mEntity.Position = mActor.Position.ToBEPU
                        mEntity.Orientation = mActor.RotationQ.ToBEPU
                        mEntity.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                        mCenter = Vector3.Zero
                    Case ePhysicShape.Sphere
                        ' A radius of -1 only gets here once the body has started. The radius of
                        ' the actor's bounding sphere is then written back into the description.
                        If mShapeDescription.Radius = -1 Then
                            Dim mBoundingSphere As ValdeNor.Geometry.Sphere
                            mBoundingSphere = Me.mActor.Bounding_Sphere
                            mShapeDescription.Radius = mBoundingSphere.Radius
                        End If
                        pSimpleShape = New SphereShape(mShapeDescription.Radius)
                        mEntity = New Entities.Entity(pSimpleShape, mShapeDescription.Mass)
                        mEntity.Position = mActor.Position.ToBEPU
                        mEntity.Orientation = mActor.RotationQ.ToBEPU
                        mEntity.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                    Case ePhysicShape.Capsule
                        Dim mBoundingBox As ValdeNor.Geometry.Cube
                        mBoundingBox = Me.mActor.Bounding_Box
                        If mShapeDescription.Height = -1 Then mShapeDescription.Height = mBoundingBox.Height
                        ' A height of -1 takes the box height. A radius of -1 takes the smaller
                        ' horizontal extent: a box 1.2 wide and 0.8 deep gives a radius of 0.8.
                        If mShapeDescription.Radius = -1 Then mShapeDescription.Radius = Math.Min(mBoundingBox.Width, mBoundingBox.Depth)
                        pSimpleShape = New CapsuleShape(mShapeDescription.Height, mShapeDescription.Radius)
                        mEntity = New Entities.Entity(pSimpleShape, mShapeDescription.Mass)
                        mEntity.Position = mActor.Position.ToBEPU
                        mCenter = Vector3.Zero
                        mEntity.Orientation = mActor.RotationQ.ToBEPU
                        mEntity.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                    Case ePhysicShape.Cylinder
                        Dim mBoundingBox As ValdeNor.Geometry.Cube
                        mBoundingBox = Me.mActor.Bounding_Box
                        If mShapeDescription.Height = -1 Then mShapeDescription.Height = mBoundingBox.Height
                        ' Uses the same sizing rule as Capsule: height from the box height, radius
                        ' from the smaller of width and depth.
                        If mShapeDescription.Radius = -1 Then mShapeDescription.Radius = Math.Min(mBoundingBox.Width, mBoundingBox.Depth)
                        pSimpleShape = New CylinderShape(mShapeDescription.Height, mShapeDescription.Radius)
                        mEntity = New Entities.Entity(pSimpleShape, mShapeDescription.Mass)
                        mEntity.Position = mActor.Position.ToBEPU
                        mCenter = Vector3.Zero
                        mEntity.Orientation = mActor.RotationQ.ToBEPU
                        mEntity.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                    Case ePhysicShape.Character
                        ' Sizes are used as given, because Sizes_From_Bounds returns False for
                        ' Character, so -1 values are never replaced here. The controller owns its
                        ' body, so mEntity stays Nothing and Load_UpdateData is skipped.
                        mCharacterController = New BEPUphysics.Character.CharacterController(
    mActor.Position.ToBEPU,
    mShapeDescription.Height,
    mShapeDescription.Character.CrouchingHeight,
    mShapeDescription.Radius,
    mShapeDescription.Character.Margin,
    mShapeDescription.Mass,
    mShapeDescription.Character.MaximumTractionSlope,
    mShapeDescription.Character.MaximumSupportSlope,
    mShapeDescription.Character.StandingSpeed,
    mShapeDescription.Character.CrouchingSpeed,
    mShapeDescription.Character.TractionForce,
    mShapeDescription.Character.SlidingSpeed,
    mShapeDescription.Character.SlidingForce,
    mShapeDescription.Character.AirSpeed,
    mShapeDescription.Character.AirForce,
    mShapeDescription.Character.JumpSpeed,
    mShapeDescription.Character.SlidingJumpSpeed,
    mShapeDescription.Character.MaximumGlueForce)
                        mCharacterController.Body.CollisionInformation.CollisionRules.Group = mGroupPhysics.Get_Group(mShapeDescription.GroupeID)
                End Select
                ' Only entity bodies get the stored settings, tags and collision events. A static
                ' mesh gets just its tag, and a character controller gets neither.
                If mEntity IsNot Nothing Then
                    Load_UpdateData()
                ElseIf pStaticMesh IsNot Nothing Then
                    pStaticMesh.Tag = mActor
                End If
                Load_Done()
            End If
        End Sub
        ''' <summary>
        ''' Tells whether the current shape still has a size at -1 that only the actor's bounds can
        ''' supply. Box checks all three sizes, Sphere the radius, and Capsule and Cylinder the
        ''' height and radius. ConvexHull, StaticMesh and Character always give False.
        ''' </summary>
        Private Function Sizes_From_Bounds() As Boolean
            With mShapeDescription
                Select Case .PhysicShape
                    Case ePhysicShape.Box
                        Return .Width = -1 OrElse .Height = -1 OrElse .Depth = -1
                    Case ePhysicShape.Sphere
                        Return .Radius = -1
                    Case ePhysicShape.Capsule, ePhysicShape.Cylinder
                        Return .Height = -1 OrElse .Radius = -1
                End Select
            End With
            Return False
        End Function
        ''' <summary>
        ''' Copies mEntityData onto a newly built entity. Mass changes (BecomeDynamic,
        ''' BecomeKinematic, InverseMass) come before the inertia tensors are read back and before
        ''' the stored momenta are applied as impulses. It then tags the entity with the actor and
        ''' routes the entity's collision events to the actor's scene.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Load_UpdateData()
            mEntity.AngularDamping = mEntityData.AngularDamping

            mEntity.AngularVelocity = mEntityData.AngularVelocity.ToBEPU
            mEntity.ActivityInformation.IsAlwaysActive = mEntityData.IsAlwaysActive
            With mEntity
                .LinearVelocity = mEntityData.LinearVelocity.ToBEPU
                ' Pending impulses are one-shot: each is applied once and its flag is cleared, so
                ' a later Load does not apply it again.
                If mEntityData.IsApplyAngularImpulse Then
                    mEntity.ApplyAngularImpulse(mEntityData.mApplyAngularImpulse.ToBEPU)
                    mEntityData.IsApplyAngularImpulse = False
                End If
                If mEntityData.IsApplyLinearImpulse Then
                    mEntity.ApplyLinearImpulse(mEntityData.mApplyLinearImpulse.ToBEPU)
                    mEntityData.IsApplyLinearImpulse = False
                End If
                ' BecomeDynamic uses mEntityData.Mass as it stands before the reset further down.
                ' BecomeKinematic runs after it, so if both flags are set the body ends kinematic.
                If mEntityData.BecomeDynamic Then
                    .BecomeDynamic(mEntityData.Mass)
                End If
                If mEntityData.BecomeKinematic Then
                    .BecomeKinematic()
                End If
                .IgnoreShapeChanges = mEntityData.IgnoreShapeChanges
                ' Only an inverse mass set through InversMass replaces the shape's mass.
                If mEntityData.IsInverseMass Then .InverseMass = mEntityData.InverseMass
                .IsAffectedByGravity = mEntityData.IsAffectedByGravity
                .LinearDamping = mEntityData.LinearDamping

                ' A tensor set before load replaces the shape's tensor once. Otherwise the
                ' entity's computed tensor is copied back, so the LocalInertiaTensor getter
                ' reports it.
                If mEntityData.IsLocalInertiaTensor Then
                    mEntity.LocalInertiaTensor = mEntityData.LocalInertiaTensor.ToBEPU
                    mEntityData.IsLocalInertiaTensor = False
                Else
                    mEntityData.LocalInertiaTensor = Matrix3x3.FromBEPU(mEntity.LocalInertiaTensor)
                End If


                ' The inverse tensor follows the same rule: it is applied once if set, otherwise
                ' read back from the entity.
                If mEntityData.IsLocalInertiaTensorInverse Then
                    mEntity.LocalInertiaTensorInverse = mEntityData.LocalInertiaTensorInverse.ToBEPU
                    mEntityData.IsLocalInertiaTensorInverse = False
                Else
                    mEntityData.LocalInertiaTensorInverse = Matrix3x3.FromBEPU(mEntity.LocalInertiaTensorInverse)
                End If

                ' Momenta set before load add to the velocities once mass and inertia are final.
                .ApplyLinearImpulse(mEntityData.LinearMomentum.ToBEPU)
                .ApplyAngularImpulse(mEntityData.AngularMomentum.ToBEPU)
                mEntity.PositionUpdateMode = mEntityData.PositionUpdateMode
                ' Damping modifications queued before load are applied once and then cleared.
                If mEntityData.IsModifyAngularDamping Then
                    mEntity.ModifyAngularDamping(mEntityData.mModifyAngularDamping)
                    mEntityData.IsModifyAngularDamping = False
                End If
                If mEntityData.IsModifyLinearDamping Then
                    mEntity.ModifyLinearDamping(mEntityData.mModifyLinearDamping)
                    mEntityData.IsModifyLinearDamping = False
                End If
                ' The body was built with the shape description's mass, which a Mass set before
                ' Load has replaced.
                mEntityData.Mass = mShapeDescription.Mass
                ' Both tags hold the actor, so code reached from either the entity or its
                ' collidable can find the owning actor.
                mEntity.Tag = mActor
                mEntity.CollisionInformation.Tag = mActor
                ' The handlers are bound to Actor.mCurrentScene as it is at this moment, so the
                ' actor must already belong to a scene when the entity is built.
                AddHandler mEntity.CollisionInformation.Events.InitialCollisionDetected, AddressOf Actor.mCurrentScene.BEPU_OnInitialCollisionDetected
                AddHandler mEntity.CollisionInformation.Events.CollisionEnded, AddressOf Actor.mCurrentScene.BEPU_CollisionEnded
                AddHandler mEntity.CollisionInformation.Events.CollisionEnding, AddressOf Actor.mCurrentScene.BEPU_CollisionEnding
                AddHandler mEntity.CollisionInformation.Events.ContactCreated, AddressOf Actor.mCurrentScene.BEPU_ContactCreated
                AddHandler mEntity.CollisionInformation.Events.ContactRemoved, AddressOf Actor.mCurrentScene.BEPU_ContactRemoved
                AddHandler mEntity.CollisionInformation.Events.DetectingInitialCollision, AddressOf Actor.mCurrentScene.BEPU_DetectingInitialCollision
                AddHandler mEntity.CollisionInformation.Events.PairTouched, AddressOf Actor.mCurrentScene.BEPU_PairTouched
                AddHandler mEntity.CollisionInformation.Events.PairTouching, AddressOf Actor.mCurrentScene.BEPU_PairTouching
            End With
        End Sub
        Public Overrides Sub Unload()
            ' Each body kind is removed from its Space only if it is in one, and then dropped.
            ' This lets Unload work whether or not Starting ever added the body.
            If Waiting_For_UnLoad() Then
                If mEntity IsNot Nothing Then
                    If mEntity.Space IsNot Nothing Then
                        mEntity.Space.Remove(mEntity)
                    End If
                    mEntity = Nothing
                End If
                If pStaticMesh IsNot Nothing Then
                    If pStaticMesh.Space IsNot Nothing Then
                        pStaticMesh.Space.Remove(pStaticMesh)
                    End If
                    pStaticMesh = Nothing
                End If
                ' The controller is removed as a whole, through its own Space entry, rather than
                ' through its body.
                If mCharacterController IsNot Nothing Then
                    If mCharacterController.Body.Space IsNot Nothing Then
                        mCharacterController.Body.Space.Remove(mCharacterController)
                    End If
                    mCharacterController = Nothing
                End If
                pConvexHullShape = Nothing
                pSimpleShape = Nothing
                Unload_Done()
            End If
        End Sub
        ''' <summary>
        ''' Only a managed dispose runs Unload; the finalizer path leaves the BEPU objects as they
        ''' are.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Unload()
            End If
        End Sub

        Friend Overrides Sub Rendering()

        End Sub

        Friend Overrides Sub Starting()
            ' Set before Load runs, so that Load's deferral test fails and a body still waiting on
            ' bounds is built now.
            mStarted = True
            ' A body left unbuilt by Load is built now, from the actor's bounds.
            If mEntity Is Nothing AndAlso Sizes_From_Bounds() Then mLoaded = False
            If Not Loaded Then Load()
            ' Bodies of actors that joined after the scene started enter its world here.
            mActor.mCurrentScene.Physic.Add(Me)
        End Sub

        Friend Overrides Sub Updating()
            ' The first Updating only starts the body; copying the pose to the actor begins on the
            ' next call.
            If mStarted = False Then
                Starting()
                Exit Sub
            End If
            ' Static meshes never move, so only characters and entity bodies are synced.
            If mShapeDescription.PhysicShape = ePhysicShape.Character OrElse mEntity IsNot Nothing Then
                Update()
            End If
        End Sub
        Friend Overrides Sub Updating_Render()

        End Sub

        ''' <summary>
        ''' Copies the simulated pose onto the actor. A character's actor takes the controller
        ''' body's position and view direction; any other body's actor takes the entity position and
        ''' orientation, each part gated by its Update_ flag.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Update()
            Select Case mShapeDescription.PhysicShape
                Case ePhysicShape.Character
                    ' The actor sits above the body center by half the height minus twice the
                    ' margin. Example: Height 1.8 and Margin 0.1 give 0.9 - 0.2 = 0.7.
                    mActor.Position = mCharacterController.Body.Position.FromBEPU + New Vector3(0, CSng(mShapeDescription.Height * 0.5F - mShapeDescription.Character.Margin * 2.0F), 0)
                    mActor.Direction = mCharacterController.ViewDirection.FromBEPU

                Case Else
                    If Update_Position Then
                        ' The pose is compared first, so an unchanged pose writes nothing to the
                        ' actor. When the actor has a parent, the world position is turned into
                        ' one relative to the parent's absolute matrix.
                        If mActor.Position <> mEntity.Position.FromBEPU Then
                            If Me.mActor.Have_Parent Then
                                mActor.Position_Relative = Vector3.Position_ToRelative(mActor.mParent.Matrix_Absolut, mEntity.Position.FromBEPU)
                            Else
                                mActor.Position = mEntity.Position.FromBEPU
                            End If
                        End If
                    End If

                    If Update_Rotation Then
                        If mActor.RotationQ <> mEntity.Orientation.FromBEPU Then
                            If Me.mActor.Have_Parent Then
                                mActor.RotationQ_Relative = Quaternion.Rotation_ToRelative(mActor.mParent.Matrix_Absolut, mEntity.Orientation.FromBEPU)
                            Else
                                mActor.RotationQ = mEntity.Orientation.FromBEPU
                            End If
                        End If
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' Clearing either flag leaves that part of the actor's pose untouched by Update, while the
        ''' body keeps simulating.
        ''' </summary>
        Public Property Update_Position As Boolean = True
        Public Property Update_Rotation As Boolean = True

        ''' <summary>
        ''' The getter returns the stored copy. Load_UpdateData resets that copy to the
        ''' description's mass, and BecomeDynamic updates it.
        ''' </summary>
        Public Property Mass As Single
            Get
                Return mEntityData.Mass
            End Get
            Set(value As Single)
                mEntityData.Mass = value
                ' Before Load the body will be built with this mass.
                If mEntity IsNot Nothing Then mEntity.Mass = value Else mShapeDescription.Mass = value
            End Set
        End Property
        Public Property AngularDamping As Single
            Get
                Return mEntityData.AngularDamping
            End Get
            Set(value As Single)
                mEntityData.AngularDamping = value
                If mEntity IsNot Nothing Then mEntity.AngularDamping = value
            End Set
        End Property
        ''' <summary>
        ''' The momentum and velocity getters read the live entity when there is one, and otherwise
        ''' the value stored for Load_UpdateData.
        ''' </summary>
        Public Property AngularMomentum As Vector3
            Get
                If mEntity IsNot Nothing Then Return mEntity.AngularMomentum.FromBEPU
                Return mEntityData.AngularMomentum
            End Get
            Set(value As Vector3)
                mEntityData.AngularMomentum = value
                If mEntity IsNot Nothing Then mEntity.AngularMomentum = value.ToBEPU
            End Set
        End Property
        Public Property AngularVelocity As Vector3
            Get
                If mEntity IsNot Nothing Then Return mEntity.AngularVelocity.FromBEPU
                Return mEntityData.AngularVelocity
            End Get
            Set(value As Vector3)
                mEntityData.AngularVelocity = value
                If mEntity IsNot Nothing Then mEntity.AngularVelocity = value.ToBEPU
            End Set
        End Property
        ''' <summary>
        ''' Without an entity the impulse is handed to mEntityData. Load_UpdateData applies a
        ''' pending impulse once and clears its flag.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub ApplyAngularImpulse(impulse As Vector3)
            If mEntity IsNot Nothing Then
                mEntity.ApplyAngularImpulse(impulse.ToBEPU)
            Else
                mEntityData.ApplyAngularImpulse(impulse)
            End If
        End Sub
        ''' <summary>
        ''' Same rule as ApplyAngularImpulse: live entity if present, otherwise pending in
        ''' mEntityData until Load_UpdateData.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub ApplyLinearImpulse(impulse As Vector3)
            If mEntity IsNot Nothing Then
                mEntity.ApplyLinearImpulse(impulse.ToBEPU)
            Else
                mEntityData.ApplyLinearImpulse(impulse)
            End If
        End Sub
        ''' <summary>
        ''' Gives True only for entity bodies. Static meshes, characters, bodies still waiting on
        ''' bounds and unloaded bodies all give False.
        ''' </summary>
        Public Function IsValide() As Boolean
            Return mEntity IsNot Nothing
        End Function
        ''' <summary>
        ''' Has no effect before Load. Once loaded, it wakes the entity if BEPU has put it to sleep.
        ''' </summary>
        Public Sub Activate()
            If mEntity IsNot Nothing Then
                mEntity.ActivityInformation.Activate()
            End If
        End Sub
        ''' <summary>
        ''' Ignored before Load, and the mass is not stored in that case either. After Load the new
        ''' mass is recorded in mEntityData, so the Mass getter follows it.
        ''' </summary>
        Public Sub BecomeDynamic(mass As Single)
            If mEntity IsNot Nothing Then
                mEntity.BecomeDynamic(mass)
                mEntityData.Mass = mass
            End If
        End Sub
        Public Sub BecomeKinematic()
            If mEntity IsNot Nothing Then
                mEntity.BecomeKinematic()
            End If
        End Sub
        Public Property IgnoreShapeChanges As Boolean
            Get
                Return mEntityData.IgnoreShapeChanges
            End Get
            Set(value As Boolean)
                mEntityData.IgnoreShapeChanges = value
                If mEntity IsNot Nothing Then
                    mEntity.IgnoreShapeChanges = value
                End If
            End Set
        End Property
        Public Property IsAlwaysActive As Boolean
            Get
                Return mEntityData.IsAlwaysActive
            End Get
            Set(value As Boolean)
                mEntityData.IsAlwaysActive = value
                If mEntity IsNot Nothing Then
                    mEntity.ActivityInformation.IsAlwaysActive = value
                End If
            End Set
        End Property
        Public Property InversMass As Single
            Get
                Return mEntityData.InverseMass
            End Get
            Set(value As Single)
                mEntityData.InverseMass = value
                If mEntity IsNot Nothing Then
                    mEntity.InverseMass = value
                End If
            End Set
        End Property
        Public Property IsAffectedByGravity As Boolean
            Get
                Return mEntityData.IsAffectedByGravity
            End Get
            Set(value As Boolean)
                mEntityData.IsAffectedByGravity = value
                If mEntity IsNot Nothing Then
                    mEntity.IsAffectedByGravity = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' False before Load and for static meshes and characters, since they have no entity.
        ''' </summary>
        ReadOnly Property IsDynamic As Boolean
            Get
                If mEntity IsNot Nothing Then Return mEntity.IsDynamic
                Return False
            End Get
        End Property
        Public Property LinearDamping As Single
            Get
                Return mEntityData.LinearDamping
            End Get
            Set(value As Single)
                mEntityData.LinearDamping = value
                If mEntity IsNot Nothing Then
                    mEntity.LinearDamping = value
                End If
            End Set
        End Property
        Public Property LinearMomentum As Vector3
            Get
                If mEntity IsNot Nothing Then Return mEntity.LinearMomentum.FromBEPU
                Return mEntityData.LinearMomentum
            End Get
            Set(value As Vector3)
                mEntityData.LinearMomentum = value
                If mEntity IsNot Nothing Then
                    mEntity.LinearMomentum = value.ToBEPU
                End If
            End Set
        End Property
        Public Property LinearVelocity As Vector3
            Get
                If mEntity IsNot Nothing Then Return mEntity.LinearVelocity.FromBEPU
                Return mEntityData.LinearVelocity
            End Get
            Set(value As Vector3)
                mEntityData.LinearVelocity = value
                If mEntity IsNot Nothing Then
                    mEntity.LinearVelocity = value.ToBEPU
                End If
            End Set
        End Property
        ''' <summary>
        ''' Before load the damping change is queued in mEntityData, and Load_UpdateData applies it
        ''' once.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub ModifyAngularDamping(damping As Single)
            If mEntity IsNot Nothing Then
                mEntity.ModifyAngularDamping(damping)
            Else
                mEntityData.ModifyAngularDamping(damping)
            End If
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Physic_ModifyLinearDamping(damping As Single)
            If mEntity IsNot Nothing Then
                mEntity.ModifyLinearDamping(damping)
            Else
                mEntityData.ModifyLinearDamping(damping)
            End If
        End Sub
        ''' <summary>
        ''' Before Load this returns the default Matrix3x3 rather than a computed tensor; the
        ''' inverse below does the same.
        ''' </summary>
        ReadOnly Property InertiaTensor As Matrix3x3
            Get
                If mEntity IsNot Nothing Then Return Matrix3x3.FromBEPU(mEntity.InertiaTensor)
                Return Nothing
            End Get
        End Property
        ReadOnly Property InertiaTensorInverse As Matrix3x3
            Get
                If mEntity IsNot Nothing Then Return Matrix3x3.FromBEPU(mEntity.InertiaTensorInverse)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored tensor, which Load_UpdateData fills from the entity unless one was
        ''' set before load. A value set after load is both stored and applied.
        ''' </summary>
        Public Property LocalInertiaTensor As Matrix3x3
            Get
                Return mEntityData.LocalInertiaTensor
            End Get
            Set(value As Matrix3x3)
                mEntityData.LocalInertiaTensor = value
                If mEntity IsNot Nothing Then
                    mEntity.LocalInertiaTensor = value.ToBEPU
                End If
            End Set
        End Property
        Public Property LocalInertiaTensorInverse As Matrix3x3
            Get
                Return mEntityData.LocalInertiaTensorInverse
            End Get
            Set(value As Matrix3x3)
                mEntityData.LocalInertiaTensorInverse = value
                If mEntity IsNot Nothing Then
                    mEntity.LocalInertiaTensorInverse = value.ToBEPU
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter reads every field from the entity, so it needs a loaded entity body. The
        ''' setter passes on only the velocities, orientation and position; the struct's matrices
        ''' are not used.
        ''' </summary>
        Public Property MotionState As ValdeNor.Physic.TZPhysic.Struct_MotionState
            Get
                Dim mData As ValdeNor.Physic.TZPhysic.Struct_MotionState
                mData.AngularVelocity = mEntity.MotionState.AngularVelocity.FromBEPU
                mData.LinearVelocity = mEntity.MotionState.LinearVelocity.FromBEPU
                mData.mOrientationMatrix = mEntity.MotionState.OrientationMatrix.FromBEPU
                mData.mWorldTransform = mEntity.MotionState.WorldTransform.FromBEPU
                mData.Orientation = mEntity.MotionState.Orientation.FromBEPU
                mData.Position = mEntity.MotionState.Position.FromBEPU
                Return mData
            End Get
            Set(value As ValdeNor.Physic.TZPhysic.Struct_MotionState)
                With value
                    Dim mMotionState As New BEPUphysics.EntityStateManagement.MotionState
                    mMotionState.AngularVelocity = .AngularVelocity.ToBEPU
                    mMotionState.LinearVelocity = .LinearVelocity.ToBEPU
                    mMotionState.Orientation = .Orientation.ToBEPU
                    mMotionState.Position = .Position.ToBEPU
                    mEntity.MotionState = mMotionState
                End With
            End Set
        End Property
        ''' <summary>
        ''' Orientation and position are not kept before Load: the getters return the default value
        ''' and the setters do nothing.
        ''' </summary>
        Public Property Orientation As Quaternion
            Get
                If mEntity IsNot Nothing Then Return mEntity.Orientation.FromBEPU
                Return Nothing
            End Get
            Set(value As Quaternion)
                If mEntity IsNot Nothing Then
                    mEntity.Orientation = value.ToBEPU
                End If
            End Set
        End Property
        Public Property Position As Vector3
            Get
                If mEntity IsNot Nothing Then Return mEntity.Position.FromBEPU
                Return Nothing
            End Get
            Set(value As Vector3)
                ' Moving the body also switches it to Passive position updating, in place of the
                ' mode set through PositionUpdateMode; mEntityData keeps the earlier mode.
                If mEntity IsNot Nothing Then
                    mEntity.Position = value.ToBEPU
                    mEntity.PositionUpdateMode = BEPUphysics.PositionUpdating.PositionUpdateMode.Passive
                End If
            End Set
        End Property
        ''' <summary>
        ''' Before Load the getter reports Discrete. A value set at that point waits in mEntityData
        ''' for Load_UpdateData.
        ''' </summary>
        Public Property PositionUpdateMode As ePositionUpdateMode
            Get
                If mEntity IsNot Nothing Then Return mEntity.PositionUpdateMode
                Return ePositionUpdateMode.Discrete
            End Get
            Set(value As ePositionUpdateMode)
                mEntityData.PositionUpdateMode = value
                If mEntity IsNot Nothing Then
                    mEntity.PositionUpdateMode = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns Identity before Load, and setting it then does nothing.
        ''' </summary>
        Public Property WorldTransform As Matrix
            Get
                If mEntity IsNot Nothing Then Return mEntity.WorldTransform.FromBEPU
                Return Matrix.Identity
            End Get
            Set(value As Matrix)
                If mEntity IsNot Nothing Then mEntity.WorldTransform = value.ToBEPU
            End Set
        End Property
        ''' <summary>
        ''' Maps the controller's 2D movement direction into X and Y of a Vector3 with Z at 0. The
        ''' setter normalizes before dropping Z, and it ignores calls made before load. Example: (3,
        ''' 4, 0) becomes (0.6, 0.8), while (0, 3, 4) becomes (0, 0.6).
        ''' </summary>
        Public Property Character_MovementDirection As Vector3
            Get
                Dim mDirection As BEPUutilities.Vector2
                mDirection = mCharacterController.HorizontalMotionConstraint.MovementDirection
                Return New Vector3(mDirection.X, mDirection.Y, 0)
            End Get
            Set(value As Vector3)
                If mLoaded Then
                    value.Normalize()
                    mCharacterController.HorizontalMotionConstraint.MovementDirection = New BEPUutilities.Vector2(value.X, value.Y)
                End If

            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the desired stance, which the controller's stance manager then tries to
        ''' reach.
        ''' </summary>
        Public Property Character_Stance As eCharacterStance
            Get
                Return mCharacterController.StanceManager.DesiredStance
            End Get
            Set(value As eCharacterStance)
                mCharacterController.StanceManager.DesiredStance = value
            End Set
        End Property
        ''' <summary>
        ''' Passes straight to the controller, so it needs a loaded Character body.
        ''' </summary>
        Public Sub Character_Jump()
            mCharacterController.Jump()
        End Sub
        ''' <summary>
        ''' Writes are ignored until the body is loaded, but reads need the controller to exist.
        ''' </summary>
        Public Property Character_ViewDirection As Vector3
            Get
                Return mCharacterController.ViewDirection.FromBEPU
            End Get
            Set(value As Vector3)
                If mLoaded Then
                    mCharacterController.ViewDirection = value.ToBEPU
                End If
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the controller body's center directly, without the height offset that
        ''' Update adds for the actor.
        ''' </summary>
        Public Property Character_Position As Vector3
            Get
                Return mCharacterController.Body.Position.FromBEPU
            End Get
            Set(value As Vector3)
                mCharacterController.Body.Position = value.ToBEPU
            End Set
        End Property
        ''' <summary>
        ''' This and the following Character_ properties pass straight through to the controller,
        ''' with no load check.
        ''' </summary>
        Public Property Character_JumpForceFactor As Single
            Get
                Return mCharacterController.JumpForceFactor
            End Get
            Set(value As Single)
                mCharacterController.JumpForceFactor = value
            End Set
        End Property
        Public Property Character_AirForce As Single
            Get
                Return mCharacterController.AirForce
            End Get
            Set(value As Single)
                mCharacterController.AirForce = value
            End Set
        End Property
        Public Property Character_AirSpeed As Single
            Get
                Return mCharacterController.AirSpeed
            End Get
            Set(value As Single)
                mCharacterController.AirSpeed = value
            End Set
        End Property

        Public Property Character_CrouchingSpeed As Single
            Get
                Return mCharacterController.CrouchingSpeed
            End Get
            Set(value As Single)
                mCharacterController.CrouchingSpeed = value
            End Set
        End Property
        Public Property Character_Down As Vector3
            Get
                Return mCharacterController.Down.FromBEPU
            End Get
            Set(value As Vector3)
                mCharacterController.Down = value.ToBEPU
            End Set
        End Property
        Public Property Character_IsUpdatedSequentially As Boolean
            Get
                Return mCharacterController.IsUpdatedSequentially
            End Get
            Set(value As Boolean)
                mCharacterController.IsUpdatedSequentially = value
            End Set
        End Property
        Public Property Character_JumpSpeed As Single
            Get
                Return mCharacterController.JumpSpeed
            End Get
            Set(value As Single)
                mCharacterController.JumpSpeed = value
            End Set
        End Property

        Public Property Character_SlidingForce As Single
            Get
                Return mCharacterController.SlidingForce
            End Get
            Set(value As Single)
                mCharacterController.SlidingForce = value
            End Set
        End Property
        Public Property Character_SlidingJumpSpeed As Single
            Get
                Return mCharacterController.SlidingJumpSpeed
            End Get
            Set(value As Single)
                mCharacterController.SlidingJumpSpeed = value
            End Set
        End Property
        Public Property Character_SlidingSpeed As Single
            Get
                Return mCharacterController.SlidingSpeed
            End Get
            Set(value As Single)
                mCharacterController.SlidingSpeed = value
            End Set
        End Property
        Public Property Character_SpeedScale As Single
            Get
                Return mCharacterController.SpeedScale
            End Get
            Set(value As Single)
                mCharacterController.SpeedScale = value
            End Set
        End Property
        Public Property Character_StandingSpeed As Single
            Get
                Return mCharacterController.StandingSpeed
            End Get
            Set(value As Single)
                mCharacterController.StandingSpeed = value
            End Set
        End Property
        Public Property Character_TractionForce As Single
            Get
                Return mCharacterController.TractionForce
            End Get
            Set(value As Single)
                mCharacterController.TractionForce = value
            End Set
        End Property
        ''' <summary>
        ''' Converts the ray to BEPU's type and asks the controller's query manager whether anything
        ''' lies along it within Length.
        ''' </summary>
        Public Function Character_RayCastHitAnything(ray As Ray, Length As Single) As Boolean
            Return mCharacterController.QueryManager.RayCastHitAnything(New BEPUutilities.Ray(ray.Position.ToBEPU, ray.Direction.ToBEPU), Length)
        End Function
        ''' <summary>
        ''' Tests the ray against this body alone: the entity if there is one, otherwise the static
        ''' mesh. Characters have no entity here, so they are not tested. With no hit, the result
        ''' keeps IsHit False and default fields.
        ''' </summary>
        Public Function RayCast(ray As Ray, MaximumLength As Single) As ValdeNor.Physic.TZPhysic.Struct_HitData
            Dim mRayHit As New BEPUutilities.RayHit, mDataHit As New ValdeNor.Physic.TZPhysic.Struct_HitData
            If mEntity IsNot Nothing Then
                If mEntity.CollisionInformation.RayCast(ray.ToBEPU, MaximumLength, mRayHit) Then
                    mDataHit.IsHit = True
                    mDataHit.Location = mRayHit.Location.FromBEPU
                    mDataHit.Normal = mRayHit.Normal.FromBEPU
                    mDataHit.T = mRayHit.T
                    Return mDataHit
                End If
            ElseIf pStaticMesh IsNot Nothing AndAlso pStaticMesh.RayCast(ray.ToBEPU, MaximumLength, mRayHit) Then
                mDataHit.IsHit = True
                mDataHit.Location = mRayHit.Location.FromBEPU
                mDataHit.Normal = mRayHit.Normal.FromBEPU
                mDataHit.T = mRayHit.T
                Return mDataHit
            End If
            Return mDataHit
        End Function
        Friend Overrides Sub Clean()
        End Sub

    End Class
End Namespace
