''' <summary>
''' Tests the engine's physics bodies, one scene per test, in the xUnit "Engine" collection, so
''' tests that share a fixture run one after another. Each test builds a scene with a camera actor
''' and attaches TZPhysicBody components to actors, either before or after loading. It then loads
''' the scene, steps a few frames and checks body state, actor transforms, ray casts and contact
''' events. Shape, NewScene and Body build the inputs, Load blocks until the scene is ready, and Run
''' advances time. Expected positions and velocities are computed from the delta time that Run sums,
''' so the assertions follow whatever frame timing the machine gives.
''' </summary>
<Collection("Engine")>
Public Class PhysicsTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' Builds a shape description of the given kind; Mass defaults to 1, and a Mass of 0 gives a
    ''' body that is not dynamic in the tests below.
    ''' </summary>
    Private Shared Function Shape(Kind As ePhysicShape, Optional Mass As Single = 1) As Physic.TZPhysic.Struct_ShapeDescription
        ' Sizes are given, so these bodies do not depend on the actor's bounds.
        Dim desc As New Physic.TZPhysic.Struct_ShapeDescription(Kind) With {.Mass = Mass}
        ' The three statements after Then all belong to the single-line If. A Character
        ' description therefore keeps the sizes its own constructor gives it.
        If Kind <> ePhysicShape.Character Then desc.Width = 1 : desc.Height = 1 : desc.Depth = 1 : desc.Radius = 0.5F
        Return desc
    End Function

    Private Shared Function NewScene(Name As String) As TZScene
        ' Each scene gets its own named camera actor, placed at z = -20 and aimed at the origin,
        ' so names never collide between tests that share the engine.
        Dim scene As New TZScene(Name)
        Dim camera As New TZCamera(Name & "Cam")
        scene.Add(New TZActor(Name & "CamActor", camera))
        camera.LookAt(New Vector3(0, 0, -20), Vector3.Zero)
        Return scene
    End Function

    ''' <summary>An actor with a 1 x 1 x 1 cube mesh and a body of the given shape, added to the scene.</summary>
    Private Shared Function Body(Scene As TZScene, Name As String, Desc As Physic.TZPhysic.Struct_ShapeDescription, Position As Vector3) As TZPhysicBody
        Dim mesh As New TZMesh(Name & "Mesh")
        mesh.Create_Cube(1, 1, 1)
        Dim actor As New TZActor(Name, mesh) With {.Position = Position}
        Dim result As New TZPhysicBody(Name & "Body", Desc)
        ' The body is attached before the actor joins the scene, so loading the scene is what
        ' builds the physics entity.
        actor.Add_Component(result)
        Scene.Add(actor)
        Return result
    End Function

    Private Sub Load(Scene As TZScene)
        F.Engine.Load_Scene(Scene, True)
        F.Engine.WaitLoad(False, False, False, False)
    End Sub

    ''' <summary>Renders frames about 10 ms apart; returns the sum of the frames' delta times.</summary>
    Private Function Run(Frames As Integer) As Single
        ' The lambda captures t by reference, so each frame's DeltaTime is added to the total that
        ' is returned.
        Dim t As Single = 0
        For n As Integer = 1 To Frames
            Threading.Thread.Sleep(10)
            F.Frame(Sub() t += F.Engine.DeltaTime)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Compares each component to Digits decimal places.
    ''' </summary>
    Private Shared Sub Near(Expected As Vector3, Actual As Vector3, Optional Digits As Integer = 3)
        Assert.Equal(Expected.X, Actual.X, Digits)
        Assert.Equal(Expected.Y, Actual.Y, Digits)
        Assert.Equal(Expected.Z, Actual.Z, Digits)
    End Sub

    <Fact>
    Public Sub Bodies_Fall_At_The_Frame_Rate_And_Actors_Follow()
        Dim scene As TZScene = NewScene("PhyFall")
        Dim kinds As ePhysicShape() = {ePhysicShape.Box, ePhysicShape.Sphere, ePhysicShape.Capsule, ePhysicShape.Cylinder}
        Dim bodies As New List(Of TZPhysicBody)
        For i As Integer = 0 To kinds.Length - 1
            bodies.Add(Body(scene, "PhyFall" & i, Shape(kinds(i)), New Vector3(i * 3, 5, 0)))
            ' With damping at 0, gravity is the only change, so after time t the vertical speed is
            ' exactly -9.81 * t.
            bodies(i).LinearDamping = 0
        Next
        bodies(0).AngularVelocity = New Vector3(0, 2, 0)
        ' Mass 0 gives a body that is not dynamic; it must stay at its start position while the
        ' others fall.
        Dim still As TZPhysicBody = Body(scene, "PhyFallStill", Shape(ePhysicShape.Box, 0), New Vector3(-3, 5, 0))
        Load(scene)
        Dim t As Single = Run(8)

        ' Eight sleeps of 10 ms should add up to more than 0.05 s; this shows time really
        ' advanced.
        Assert.True(t > 0.05F)
        For Each b As TZPhysicBody In bodies
            Assert.Equal(-9.81F * t, b.mEntity.LinearVelocity.Y, 3)
            Assert.True(b.Position.Y < 5)
            ' The actor's position must equal the body's position after every step, to 5 decimals.
            Near(b.Position, b.Actor.Position, 5)
        Next
        Dim q As Quaternion = bodies(0).Orientation
        ' The spin about Y set before load must show up as a non-zero Y in the quaternion. The
        ' actor's RotationQ must copy it.
        Assert.True(Math.Abs(q.Y) > 0.01F)
        Assert.Equal(q.Y, bodies(0).Actor.RotationQ.Y, 4)
        Assert.Equal(q.W, bodies(0).Actor.RotationQ.W, 4)
        Assert.False(still.IsDynamic)
        Near(New Vector3(-3, 5, 0), still.Actor.Position, 6)
    End Sub

    <Fact>
    Public Sub Settings_Before_And_After_Loading_Reach_The_Body()
        Dim scene As TZScene = NewScene("PhySet")
        ' Before loading: shape mass 5, velocity, queued impulse, no gravity, no damping.
        Dim before As TZPhysicBody = Body(scene, "PhySetBefore", Shape(ePhysicShape.Box, 5), New Vector3(0, 0, 0))
        before.IsAffectedByGravity = False
        before.LinearDamping = 0
        before.IsAlwaysActive = True
        before.LinearVelocity = New Vector3(1, 0, 0)
        ' The impulse is queued before the entity exists and must still apply at load. Mass 5
        ' turns (0,10,0) into a velocity change of (0,2,0), so the velocity becomes (1,2,0).
        before.ApplyLinearImpulse(New Vector3(0, 10, 0))
        ' After loading: mass, momentum, impulse, gravity off; a second one is damped.
        Dim after As TZPhysicBody = Body(scene, "PhySetAfter", Shape(ePhysicShape.Sphere), New Vector3(5, 0, 0))
        Dim damped As TZPhysicBody = Body(scene, "PhySetDamped", Shape(ePhysicShape.Sphere), New Vector3(10, 0, 0))
        Load(scene)
        ' These values are set on the live entity. Momentum (0,0,4) at mass 2 gives velocity
        ' (0,0,2), and impulse (2,0,0) then adds (1,0,0).
        after.Mass = 2
        after.IsAffectedByGravity = False
        after.LinearDamping = 0
        after.LinearMomentum = New Vector3(0, 0, 4)
        after.ApplyLinearImpulse(New Vector3(2, 0, 0))
        damped.IsAffectedByGravity = False
        damped.LinearDamping = 0.5F
        damped.LinearVelocity = New Vector3(0, 4, 0)
        Dim t As Single = Run(8)

        Assert.Equal(5, before.mEntity.Mass, 4)
        Assert.True(before.mEntity.ActivityInformation.IsAlwaysActive)
        ' Starting at the origin with velocity (1,2,0), the body is at (1,2,0) * t.
        Near(New Vector3(1, 2, 0) * t, before.Position)
        Assert.Equal(2, after.mEntity.Mass, 4)
        ' The velocity is (1,0,2) from the start (5,0,0); for example, at t = 0.1 the body sits at
        ' (5.1,0,0.2).
        Near(New Vector3(1, 0, 2) * t + New Vector3(5, 0, 0), after.Position)
        ' With damping 0.5 the speed decays as 4 * 0.5^t. At t = 0.1 that gives about 3.732.
        Assert.Equal(CSng(4 * Math.Pow(0.5, t)), damped.mEntity.LinearVelocity.Y, 3)
        ' Gravity back on: the body starts falling.
        after.IsAffectedByGravity = True
        ' Only the time since gravity was turned back on counts toward the new fall speed.
        Dim t2 As Single = Run(3)
        Assert.Equal(-9.81F * t2, after.mEntity.LinearVelocity.Y, 3)
    End Sub

    <Fact>
    Public Sub Mass_And_Momenta_Set_Before_Loading_Hold_And_Getters_Read_The_Body()
        Dim scene As TZScene = NewScene("PhyPre")
        Dim heavy As TZPhysicBody = Body(scene, "PhyPreMass", Shape(ePhysicShape.Box), New Vector3(0, 0, 0))
        ' Mass is set before load, then an 8-unit impulse along X must give velocity 8 / 4 = 2 and
        ' momentum 8.
        heavy.Mass = 4
        heavy.ApplyLinearImpulse(New Vector3(8, 0, 0))
        Dim pushed As TZPhysicBody = Body(scene, "PhyPreMomentum", Shape(ePhysicShape.Box, 2), New Vector3(5, 0, 0))
        ' At mass 2, momentum 6 must become velocity 3.
        pushed.LinearMomentum = New Vector3(6, 0, 0)
        pushed.AngularMomentum = New Vector3(0, 1, 0)
        For Each b As TZPhysicBody In {heavy, pushed}
            b.IsAffectedByGravity = False
            b.LinearDamping = 0
        Next
        Load(scene)
        Run(3)

        Assert.Equal(4, heavy.Mass, 4)
        Near(New Vector3(2, 0, 0), heavy.LinearVelocity)
        Near(New Vector3(8, 0, 0), heavy.LinearMomentum)
        Near(New Vector3(3, 0, 0), pushed.LinearVelocity)
        ' Angular velocity is angular momentum over inertia. A value above 1 for a momentum of 1
        ' shows the box's inertia stays below 1.
        Assert.True(pushed.AngularVelocity.Y > 1)
        ' Angular damping has slowed the spin since load.
        Assert.InRange(pushed.AngularMomentum.Y, 0.9F, 0.9999F)
    End Sub

    <Fact>
    Public Sub Body_Of_An_Actor_Added_After_Start_Joins_The_World()
        Dim scene As TZScene = NewScene("PhyLate")
        Body(scene, "PhyLateFirst", Shape(ePhysicShape.Box), New Vector3(0, 0, 0))
        Load(scene)
        Run(2)
        ' The actor is added after the first load, so the scene does not hold its body yet.
        Dim late As TZPhysicBody = Body(scene, "PhyLateBody", Shape(ePhysicShape.Box, 5), New Vector3(4, 10, 0))
        late.LinearDamping = 0
        ' Loading the scene again picks up the new actor; the count of 2 shows the first body was
        ' not created twice.
        scene.Load()
        F.Engine.WaitLoad(False, False, False, False)
        Run(6)
        Assert.Equal(2, scene.Physic.mBodyCount)
        Assert.Equal(5, late.mEntity.Mass, 4)
        Assert.True(late.Actor.Position.Y < 10)
    End Sub

    <Fact>
    Public Sub RayCast_Reports_Hit_Location_Normal_And_Distance()
        Dim scene As TZScene = NewScene("PhyRay")
        Dim box As TZPhysicBody = Body(scene, "PhyRayBox", Shape(ePhysicShape.Box, 0), New Vector3(0, 0, 0))
        Load(scene)
        Run(1)
        ' The ray starts at z = -10 and points toward +Z. The unit cube's near face is at z =
        ' -0.5, so the hit is 9.5 away with normal (0,0,-1).
        Dim hit As Physic.TZPhysic.Struct_HitData = box.RayCast(New Ray(New Vector3(0, 0, -10), New Vector3(0, 0, 1)), 100)
        Assert.True(hit.IsHit)
        Near(New Vector3(0, 0, -0.5F), hit.Location)
        Near(New Vector3(0, 0, -1), hit.Normal)
        Assert.Equal(9.5F, hit.T, 3)
        ' A ray going straight up from the same point misses the box.
        Assert.False(box.RayCast(New Ray(New Vector3(0, 0, -10), New Vector3(0, 1, 0)), 100).IsHit)
        ' The hit lies 9.5 away, beyond the maximum of 5, so no hit is reported.
        Assert.False(box.RayCast(New Ray(New Vector3(0, 0, -10), New Vector3(0, 0, 1)), 5).IsHit)
    End Sub

    <Fact>
    Public Sub Sizes_Left_At_Minus_One_Come_From_The_Actor_Bounds()
        Dim scene As TZScene = NewScene("PhySize")
        ' No sizes are set, unlike in Shape, so the body must take its size from the actor's
        ' bounds.
        Dim desc As New Physic.TZPhysic.Struct_ShapeDescription(ePhysicShape.Box) With {.Mass = 0}
        Dim cube As TZPhysicBody = Body(scene, "PhySizeCube", desc, New Vector3(0, 0, 0))
        Dim cameraActor As New TZActor("PhySizeCameraActor", New TZCamera("PhySizeCamera") With {.Physic_Shape = desc}) With {.Position = New Vector3(10, 0, 0)}
        scene.Add(cameraActor)
        Load(scene)
        Run(1)

        Dim ray As New Ray(New Vector3(0, 0, -10), New Vector3(0, 0, 1))
        ' A distance of 9.5 matches the 1 x 1 x 1 cube mesh. The miss at x = 100 shows the bounds
        ' are finite.
        Assert.Equal(9.5F, cube.RayCast(ray, 100).T, 3)
        Assert.False(cube.RayCast(New Ray(New Vector3(100, 0, -10), New Vector3(0, 0, 1)), 100).IsHit)
        ' The camera's body takes the camera's icon-sized bounds.
        Dim camBody As TZPhysicBody = cameraActor.GetPhysicBody()
        ' Starting 10 away, the hit lands at 10 - EntitiesIcons_Size, which puts the camera body's
        ' near face at z = -EntitiesIcons_Size.
        Assert.Equal(10 - F.Engine.EntitiesIcons_Size, camBody.RayCast(New Ray(New Vector3(10, 0, -10), New Vector3(0, 0, 1)), 100).T, 3)
        Assert.False(camBody.RayCast(ray, 100).IsHit)
    End Sub

    <Fact>
    Public Sub Touching_Bodies_Raise_Contacts_Unless_Their_Groups_Forbid_It()
        Dim scene As TZScene = NewScene("PhyHit")
        ' Both boxes are 1 high. At y = 0.9 the upper one's bottom (0.4) overlaps the lower one's
        ' top (0.5) by 0.1. Gravity is off so the overlap stays.
        Dim upper As TZPhysicBody = Body(scene, "PhyHitUpper", Shape(ePhysicShape.Box), New Vector3(0, 0.9F, 0))
        upper.IsAffectedByGravity = False
        Body(scene, "PhyHitLower", Shape(ePhysicShape.Box, 0), New Vector3(0, 0, 0))
        Dim g1 As Physic.TZPhysic.Struct_ShapeDescription = Shape(ePhysicShape.Box) : g1.GroupeID = 1201
        Dim g2 As Physic.TZPhysic.Struct_ShapeDescription = Shape(ePhysicShape.Box, 0) : g2.GroupeID = 1202
        Body(scene, "PhyHitGroupA", g1, New Vector3(10, 0.9F, 0)).IsAffectedByGravity = False
        Body(scene, "PhyHitGroupB", g2, New Vector3(10, 0, 0))
        ' The rule is set before load. It stops the pair at x = 10, whose groups are 1201 and
        ' 1202, from producing any contact.
        Physic.TZPhysic.TZPhysicsGroup.Instance.Set_Rule(1201, 1202, ePhysicsGroupRules.NoBroadPhase)
        Dim contacts As New List(Of Tuple(Of String, String, Physic.TZPhysic.Struct_ContactData))
        AddHandler scene.ContactCreated, Sub(s As TZActor, o As TZActor, c As Physic.TZPhysic.Struct_ContactData)
                                             contacts.Add(Tuple.Create(s.Name, o.Name, c))
                                         End Sub
        Load(scene)
        Run(3)

        ' One contact per side of the single touching pair: each actor is reported once as source.
        ' The grouped pair adds none, so the total is exactly 2.
        Assert.Equal(2, contacts.Count)
        Assert.Contains(contacts, Function(c) c.Item1 = "PhyHitUpper" AndAlso c.Item2 = "PhyHitLower")
        Assert.Contains(contacts, Function(c) c.Item1 = "PhyHitLower" AndAlso c.Item2 = "PhyHitUpper")
        Dim data As Physic.TZPhysic.Struct_ContactData = contacts(0).Item3
        ' The contact point lies in the middle of the overlap, halfway between 0.4 and 0.5, and
        ' its depth is 0.1.
        Near(New Vector3(0, 0.45F, 0), data.Position)
        Assert.Equal(1, Math.Abs(data.Normal.Y), 5)
        Assert.Equal(0.1F, data.PenetrationDepth, 4)
    End Sub

    <Fact>
    Public Sub Mesh_And_Camera_Shapes_Create_Their_Bodies()
        Dim scene As TZScene = NewScene("PhyMesh")
        Dim model As New TZMesh(IO.Path.Combine(F.DataPath, "static.gltf"), "PhyMeshModel")
        model.Physic_Shape = Shape(ePhysicShape.Box, 0)
        ' Sub-mesh 1 overrides the model's shape, so the model's two children get a static box and
        ' a dynamic convex hull.
        model.Physic_Shape_SubMesh(1) = Shape(ePhysicShape.ConvexHull)
        scene.Add(New TZActor("PhyMeshModelActor", model))
        Dim ground As New TZMesh(IO.Path.Combine(F.DataPath, "static.gltf"), "PhyMeshGround")
        ground.Physic_Shape = Shape(ePhysicShape.StaticMesh)
        scene.Add(New TZActor("PhyMeshGroundActor", ground) With {.Position = New Vector3(0, -20, 0)})
        Dim camera As New TZCamera("PhyMeshCamera") With {.Physic_Shape = Shape(ePhysicShape.Sphere)}
        Dim cameraActor As New TZActor("PhyMeshCameraActor", camera) With {.Position = New Vector3(0, 30, 0)}
        scene.Add(cameraActor)
        Load(scene)
        Run(4)

        Dim bodies As New List(Of TZPhysicBody)
        For Each root As TZActor In {scene.Get_Actor("PhyMeshModelActor"), scene.Get_Actor("PhyMeshGroundActor")}
            Assert.Equal(2, root.Child_Count)
            For i As Integer = 0 To 1
                ' Bodies are listed as model child 0, model child 1, ground child 0, ground child
                ' 1. This order is what the indexes below rely on.
                bodies.Add(CType(root.Get_Child(i).Get_Component(Of TZPhysicBody)(), TZPhysicBody))
            Next
        Next
        Assert.Equal(ePhysicShape.Box, bodies(0).Type)
        Assert.Equal(ePhysicShape.ConvexHull, bodies(1).Type)
        Assert.True(bodies(1).mEntity.LinearVelocity.Y < 0)
        Near(bodies(1).Position, scene.Get_Actor("PhyMeshModelActor").Get_Child(1).Position, 4)
        Dim groundCube As Vector3 = scene.Get_Actor("PhyMeshGroundActor").Get_Child(0).Position
        ' The ray starts 10 above the ground's first child and points down; the static mesh must
        ' be hit on top, with an upward normal.
        Dim down As Physic.TZPhysic.Struct_HitData = bodies(2).RayCast(New Ray(groundCube + New Vector3(0, 10, 0), New Vector3(0, -1, 0)), 100)
        Assert.Equal(ePhysicShape.StaticMesh, bodies(2).Type)
        Assert.NotNull(bodies(2).pStaticMesh)
        Assert.True(down.IsHit)
        Near(New Vector3(0, 1, 0), down.Normal)
        Assert.Equal(groundCube.X, down.Location.X, 4)
        Assert.True(down.Location.Y > groundCube.Y)
        Dim camBody As TZPhysicBody = CType(cameraActor.Get_Component(Of TZPhysicBody)(), TZPhysicBody)
        Assert.True(camBody.IsDynamic)
        ' The camera's body is dynamic, yet its actor must still be at y = 30.
        Assert.Equal(30, cameraActor.Position.Y, 5)
        ' Four child bodies plus the camera's body make 5. The scene's own camera has no shape and
        ' adds none.
        Assert.Equal(5, scene.Physic.mBodyCount)
    End Sub

    <Fact>
    Public Sub Character_Moves_At_Its_Speed_And_The_Actor_Follows()
        Dim scene As TZScene = NewScene("PhyChar")
        Dim character As TZPhysicBody = Body(scene, "PhyCharBody", Shape(ePhysicShape.Character), New Vector3(0, 0, 0))
        Load(scene)
        ' View and movement directions are set after load, on the live character.
        character.Character_ViewDirection = New Vector3(1, 0, 0)
        character.Character_MovementDirection = New Vector3(0, 1, 0)
        Dim t As Single = Run(6)
        ' With view direction +X, a movement direction of (0,1,0) takes the character along +X, 8
        ' units per second of summed time.
        Near(New Vector3(8 * t, 0, 0), character.Character_Position)
        ' The actor follows the character at a fixed vertical offset of 0.65.
        Near(character.Character_Position + New Vector3(0, 0.65F, 0), character.Actor.Position, 5)
    End Sub
End Class
