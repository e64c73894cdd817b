''' <summary>
''' Tests in the shared "Engine" collection that build scenes, load them into the one engine held by
''' the fixture, render frames, and check scene, actor, light and behaviour state. MakeScene creates
''' a scene whose first actor carries a camera, Show loads a scene, waits for the load and renders
''' one frame, and NewScene chains the two. Every test that counts callbacks or renders counts that
''' first frame. The scene registry and the engine persist across tests, so each test uses its own
''' name prefix to avoid clashes. Work that finishes inside a frame is read through the callback
''' overload of F.Frame.
''' </summary>
<Collection("Engine")>
Public Class SceneTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' Counts each lifecycle callback the engine makes, so tests can assert exact numbers of Start,
    ''' Update, Update_Render and Destroy calls.
    ''' </summary>
    Private Class CountingBehavior
        Inherits TZBehavior
        Public Starts, Updates, Renders, Destroys As Integer
        Public Sub New(Name As String)
            MyBase.New(Name)
        End Sub
        Public Overrides Sub Start()
            Starts += 1
        End Sub
        Public Overrides Sub Update()
            Updates += 1
        End Sub
        Public Overrides Sub Update_Render()
            Renders += 1
        End Sub
        Public Overrides Sub Destroy()
            Destroys += 1
        End Sub
    End Class

    ''' <summary>A scene with a camera at (0,0,-10) looking at the origin.</summary>
    Private Shared Function MakeScene(Name As String, ParamArray Actors As TZActor()) As TZScene
        ' The camera actor is added before the given actors and is named from the scene name, so
        ' the scene "Cull" gets "CullCamActor", which the culling test later looks up by that
        ' name.
        Dim scene As New TZScene(Name)
        Dim camera As New TZCamera(Name & "Cam")
        scene.Add(New TZActor(Name & "CamActor", camera))
        ' Looking from (0,0,-10) toward the origin makes world +Z the view direction, and every
        ' position the tests choose relies on that.
        camera.LookAt(New Vector3(0, 0, -10), Vector3.Zero)
        For Each a In Actors
            scene.Add(a)
        Next
        Return scene
    End Function

    ''' <summary>Loads the scene in place of the current one and renders one frame.</summary>
    Private Function Show(Scene As TZScene) As TZScene
        ' The Scene_Registry test shows that loading with True stops the previous scene and
        ' unloads its actors at once.
        F.Engine.Load_Scene(Scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        ' This frame is the scene's first update, so a behaviour's Update and Update_Render counts
        ' are already 1 when Show returns.
        F.Frame()
        Return Scene
    End Function

    Private Function NewScene(Name As String, ParamArray Actors As TZActor()) As TZScene
        Return Show(MakeScene(Name, Actors))
    End Function

    Private Shared Function Cube(Name As String, Position As Vector3) As TZActor
        Dim mesh As New TZMesh(Name & "Mesh")
        ' The picking test depends on the cube spanning half a unit on each side of the actor,
        ' with its near face at z = -0.5.
        mesh.Create_Cube(1, 1, 1)
        Return New TZActor(Name, mesh) With {.Position = Position}
    End Function

    Private Shared Function Dir(A As TZActor) As Vector3
        ' The third row of the absolute matrix is the actor's local Z axis in world space. It is
        ' normalised so that scale does not change the result; an actor at the origin looking at
        ' (5,0,0) gives (1,0,0).
        Dim m = A.Matrix_Absolut
        Return Vector3.Normalize(New Vector3(m.M31, m.M32, m.M33))
    End Function

    Private Shared Sub Near(Expected As Vector3, Actual As Vector3)
        Assert.True(Vector3.Distance(Expected, Actual) < 0.001F, $"expected {Expected} got {Actual}")
    End Sub

    <Fact>
    Public Sub Scene_Registry_Finds_Renames_Removes_And_Load_Scene_Switches()
        Dim scenes = ValdeNor.Manager.TZManager.Instance().Scenes
        Dim a = MakeScene("RegA")
        Dim b = MakeScene("RegB")
        ' Scene lookup ignores case.
        Assert.Same(a, scenes.Get_Scene("rega"))
        ' A second scene whose name differs only in case does not replace the first in the
        ' registry, and disposing it does not remove the first.
        Dim dup As New TZScene("REGA")
        dup.Dispose()
        Assert.Same(a, scenes.Get_Scene("RegA"))
        ' A rename to a name that is already taken is refused and leaves the scene's name
        ' unchanged.
        scenes.Rename("RegA", "RegB")
        Assert.Equal("RegA", a.Name)
        scenes.Rename("RegA", "RegC")
        Assert.Equal("RegC", a.Name)
        Assert.Null(scenes.Get_Scene("RegA"))
        Assert.Same(a, scenes.Get_Scene("regc"))

        F.Engine.Load_Scene(a, True)
        F.Engine.Load_Scene("regb")
        Assert.Same(b, F.Engine.Current_Scene)
        ' An unknown name leaves the current scene as it is.
        F.Engine.Load_Scene("NoSuchScene")
        Assert.Same(b, F.Engine.Current_Scene)
        F.Engine.WaitLoad(False, False, False, False)
        Dim active As TZCamera = Nothing
        ' The callback runs inside the frame, while Camera_Active is set.
        F.Frame(Sub() active = F.Engine.Camera_Active)
        Assert.True(b.Started)
        ' Loading without unloading leaves the previous scene's actors loaded.
        Assert.True(a.Get_Actor("RegACamActor").Loaded)
        Assert.Same(b.Get_Actor("RegBCamActor").GetCamera, active)

        Dim c As New TZScene("RegD")
        c.Add(Cube("RegDCube", Vector3.Zero))
        F.Engine.Load_Scene(c, True)
        ' These checks come before WaitLoad, which shows that stopping and unloading happen during
        ' Load_Scene itself.
        Assert.False(b.Started)
        Assert.False(b.Get_Actor("RegBCamActor").Loaded)
        F.Engine.WaitLoad(False, False, False, False)
        Assert.True(c.Get_Actor("RegDCube").Loaded)
        ' A scene with no camera still runs its frames.
        F.Frame()

        ' Disposing a scene removes it from the registry.
        c.Dispose()
        Assert.Null(scenes.Get_Scene("RegD"))
    End Sub

    <Fact>
    Public Sub Actor_Tree_Attach_Detach_Find_And_Clone()
        Dim root As New TZActor("TreeRoot")
        Dim child As New TZActor("TreeChild")
        Dim grand As New TZActor("TreeGrand", New CountingBehavior("TreeScript"))
        root.Add_Child(child)
        ' Attach is the child-side form of Add_Child.
        grand.Attach(child)
        Dim front = Cube("TreeFront", Vector3.Zero)
        root.Add_Child(front)
        Dim scene = NewScene("Tree", root)
        Assert.Same(grand, scene.Get_Actor("TreeGrand"))
        Assert.Single(front.GetMeshs())
        ' A mesh actor's mesh belongs to that actor, so the root, which has no mesh, returns none.
        Assert.Empty(root.GetMeshs())

        ' Reattaching grand moves it out of child, leaving child with no children.
        grand.Attach(root)
        Assert.Equal(0, child.Child_Count)
        Assert.Same(root, grand.Parent)
        root.Remove_Child(child)
        Assert.Null(child.Parent)
        ' Get_Actor finds actors through the tree, so an actor cut loose from it is no longer
        ' found.
        Assert.Null(scene.Get_Actor("TreeChild"))

        ' With these flags the clone gets its own behaviour, bound to the copied actor. The
        ' default clone at the next step shares the source's behaviour instead.
        Dim copy = root.Clone("TreeCopy", False, True)
        Dim copyGrand = copy.Get_Child("TreeGrand")
        Assert.NotSame(grand, copyGrand)
        Assert.NotSame(grand.GetBehavior, copyGrand.GetBehavior)
        Assert.Same(copyGrand, copyGrand.GetBehavior.Actor)
        Assert.Same(grand.GetBehavior, root.Clone("TreeShared").Get_Child("TreeGrand").GetBehavior)
        ' A clone of a child joins its parent's children; a mesh actor's clone has one sub-mesh child, as its source.
        root.Add_Child(front.Clone("TreeFront2"))
        ' The root now holds grand, front and TreeFront2, which makes 3; child was removed just
        ' before.
        Assert.Equal(3, root.Child_Count)
        Assert.Equal(1, root.Get_Child("TreeFront2").Child_Count)
        Assert.Equal(1, front.Clone("TreeFront3", False, True).Child_Count)
        ' Unloading a deep clone's mesh leaves the source's parts.
        front.Clone("TreeFront4", False, True).GetMesh().Unload()
        Assert.Equal(1, front.GetMesh().SubMesh_Count)

        scene.Remove(root)
        Assert.Null(scene.Get_Actor("TreeRoot"))
        ' Of two root actors sharing a name, removing one leaves the other.
        Dim twinA As New TZActor("TreeTwin")
        Dim twinB As New TZActor("TreeTwin")
        scene.Add(twinA)
        scene.Add(twinB)
        scene.Remove(twinA)
        Assert.Same(twinB, scene.Get_Actor("TreeTwin"))
    End Sub

    <Fact>
    Public Sub Transforms_Compose_Parent_Pivot_Rotation_And_Look()
        Dim parent As New TZActor("TrParent")
        Dim child As New TZActor("TrChild")
        child.Attach(parent)
        Dim looker As New TZActor("TrLook")
        Dim target As New TZActor("TrTarget") With {.Position = New Vector3(0, 0, -5)}
        Dim follower As New TZActor("TrFollow") With {.Position = New Vector3(0, 0, 1)}
        Dim scene = NewScene("Tr", parent, looker, target, follower)
        ' Position reads the world position even before a frame: parent x 10 plus local x 1 gives
        ' 11.
        parent.Position = New Vector3(10, 0, 0)
        child.Position = New Vector3(1, 0, 0)
        Near(New Vector3(11, 0, 0), child.Position)
        F.Frame()
        ' A frame passes the parent's move on to the child: 20 + 1 gives 21.
        parent.Position = New Vector3(20, 0, 0)
        F.Frame()
        Near(New Vector3(21, 0, 0), child.Position)

        ' 90 degrees of yaw turns local +X to world -Z; a pivot at (1,0,0) stays in place.
        parent.Rotation = New Vector3(0, 90, 0)
        F.Frame()
        Near(New Vector3(20, 0, -1), child.Position)
        ' The child sits at local (1,0,0), the same point as the pivot, so the rotation leaves it
        ' at 20 + 1 = 21.
        parent.Pivot = New Vector3(1, 0, 0)
        F.Frame()
        Near(New Vector3(21, 0, 0), child.Position)
        ' The child does not inherit its parent's own scale.
        parent.Scale = New Vector3(2, 2, 2)
        F.Frame()
        Near(New Vector3(21, 0, 0), child.Position)
        ' An absolute matrix given to a child is where the child ends up.
        child.Matrix_Absolut = Matrix.Translation(5, 6, 7)
        F.Frame()
        Near(New Vector3(5, 6, 7), child.Position)
        ' A matrix given to a moved actor is compared with its moved matrix.
        Dim placed As Matrix = child.Matrix_Absolut
        child.Position = Vector3.Zero
        child.Matrix_Absolut = placed
        Near(New Vector3(5, 6, 7), child.Position)

        Dim q As New TZActor("TrQuat")
        q.RotationQ = Quaternion.RotationAxis(Vector3.Up, CSng(Math.PI / 2))
        Near(New Vector3(0, 0, -1), Vector3.TransformNormal(New Vector3(1, 0, 0), q.Matrix_Absolut))
        ' Angles are reported in radians, whereas Rotation above was given in degrees (90).
        Near(New Vector3(0, CSng(Math.PI / 2), 0), q.Angles)

        looker.LookAt = New Vector3(5, 0, 0)
        Near(New Vector3(1, 0, 0), Dir(looker))
        ' looker has no parent, so its Position equals the translation of its relative matrix.
        looker.Matrix_Relative = Matrix.Translation(1, 2, 3)
        Near(New Vector3(1, 2, 3), looker.Position)
        ' From (0,0,1) toward the target at (0,0,-5) the direction is -Z at once. After the target
        ' moves to (0,0,6) and a frame runs, it becomes +Z.
        follower.Target = target
        Near(New Vector3(0, 0, -1), Dir(follower))
        target.Position = New Vector3(0, 0, 6)
        F.Frame()
        Near(New Vector3(0, 0, 1), Dir(follower))
    End Sub

    <Fact>
    Public Sub Behavior_Gets_Start_Update_Render_And_Destroy()
        Dim script As New CountingBehavior("BhScript")
        Dim actor As New TZActor("BhActor", script)
        Dim child As New TZActor("BhChild")
        child.Attach(actor)
        NewScene("Bh", actor)
        F.Frame()
        F.Frame()
        ' The updates are the frame inside NewScene plus two more, which gives 3, while Start runs
        ' only once.
        Assert.Equal(1, script.Starts)
        Assert.Equal(3, script.Updates)
        Assert.Equal(3, script.Renders)
        Try
            ' The Finally block restores the global switch, so a failing frame cannot leave
            ' behaviours off for later tests on the shared engine.
            F.Engine.Behavior_Enable = False
            F.Frame()
        Finally
            F.Engine.Behavior_Enable = True
        End Try
        script.Enable = False
        F.Frame()
        ' Neither the globally disabled frame nor the frame with the script disabled added an
        ' update.
        Assert.Equal(3, script.Updates)
        Assert.Equal(3, script.Renders)
        script.Enable = True
        F.Frame()
        Assert.Equal(4, script.Updates)
        ' A behaviour added at run time to a child actor loads and starts as on a root actor.
        Dim late As New CountingBehavior("BhLate")
        child.Add_Component(late)
        F.Frame()
        Assert.True(child.Loaded AndAlso late.Loaded)
        Assert.Equal(1, late.Starts)

        ' Switching scenes destroys the old scene's behaviours once and unloads its actors.
        NewScene("Bh2")
        Assert.Equal(1, script.Destroys)
        Assert.False(actor.Loaded)
        Assert.False(script.Loaded)
    End Sub

    <Fact>
    Public Sub Culling_Renders_Only_Visible_Actors_In_The_Camera_View()
        Dim names = {"CullIn", "CullBehind", "CullAside", "CullHidden"}
        ' CullIn sits at the origin in view, CullBehind at z = -30 behind the camera at z = -10,
        ' and CullAside at x = 100 outside the view. CullHidden is turned off below.
        Dim places = {New Vector3(0, 0, 0), New Vector3(0, 0, -30), New Vector3(100, 0, 0), New Vector3(0, 1, 0)}
        Dim actors As New List(Of TZActor)
        For i = 0 To 3
            Dim a = Cube(names(i), places(i))
            a.Add_Component(New CountingBehavior(names(i) & "Script"))
            actors.Add(a)
        Next
        actors(3).Visible = False
        NewScene("Cull", actors.ToArray)
        F.Frame()
        Assert.True(actors(0).IsVisible)
        ' Two renders: one from the frame inside NewScene and one from the frame just above.
        Assert.Equal(2, CType(actors(0).GetBehavior, CountingBehavior).Renders)
        For i = 1 To 3
            ' The hidden actor's IsVisible is not checked; only its render count is.
            If i < 3 Then Assert.False(actors(i).IsVisible, names(i))
            Assert.Equal(0, CType(actors(i).GetBehavior, CountingBehavior).Renders)
        Next
        ' Turning the camera round brings the actor behind it into view.
        F.Engine.Current_Scene.Get_Actor("CullCamActor").GetCamera.LookAt(New Vector3(0, 0, -10), New Vector3(0, 0, -40))
        F.Frame()
        F.Frame()
        Assert.True(actors(1).IsVisible)
        Assert.False(actors(0).IsVisible)
        ' Turning on the partitioner must give the same culling result.
        F.Engine.Current_Scene.Use_Partitioner = True
        F.Frame()
        Assert.True(actors(1).IsVisible)
        Assert.False(actors(0).IsVisible)
        ' CullBehind has been rendered in three frames, the two after the turn and the one with
        ' the partitioner on.
        Assert.Equal(3, CType(actors(1).GetBehavior, CountingBehavior).Renders)
    End Sub

    <Fact>
    Public Sub Picking_Finds_The_Nearest_Actor_Under_The_Mouse_In_Each_Mode()
        Dim front = Cube("PickFront", New Vector3(0, 0, 0))
        ' back sits on the same line of sight at z = 4, behind front, so every ray through the
        ' screen centre hits both.
        Dim back = Cube("PickBack", New Vector3(0, 0, 4))
        Dim scene = NewScene("Pick", back, front)
        Dim cx = F.Form.ClientSize.Width \ 2, cy = F.Form.ClientSize.Height \ 2
        For Each m In {ePickingMode.SubMesh, ePickingMode.Mesh, ePickingMode.BoundingBox_SubMesh, ePickingMode.BoundingBox_Mesh}
            ' Picking is a request: results appear only after the next frame.
            scene.Picking(cx, cy, m)
            Assert.False(scene.Picking_Done)
            F.Frame()
            Assert.True(scene.Picking_Done, m.ToString)
            Dim hits = scene.Picking_Result
            Assert.Equal(2, hits.Count)
            ' The sub-mesh modes report the mesh's child actor, while the other modes report the
            ' mesh actor itself.
            Dim expected = If(m = ePickingMode.SubMesh OrElse m = ePickingMode.BoundingBox_SubMesh, front.Get_Child(0), front)
            Assert.Same(expected, hits(0).Actor)
            ' The camera is 10 in front of the cube's near face at z = -0.5.
            Assert.InRange(hits(0).Distance, 9.4F, 9.6F)
            ' The hit index is expected to be -1 exactly for the modes that compare at or after
            ' BoundingBox_Mesh.
            Assert.Equal(m >= ePickingMode.BoundingBox_Mesh, hits(0).Indice = -1)
            ' Marking the result as treated clears it.
            scene.Picking_Treated = True
            Assert.Empty(scene.Picking_Result)
        Next
        ' Pixel (5,5) is far off the centred cubes, so nothing is hit.
        scene.Picking(5, 5, ePickingMode.SubMesh)
        F.Frame()
        Assert.Empty(scene.Picking_Result)
    End Sub

    ''' <summary>Renders one frame and returns how many shadow maps the engine redrew in it.</summary>
    Private Function ShadowUpdates() As Integer
        Dim n As Integer
        ' The private counter is read by reflection inside the frame, before the engine moves on.
        F.Frame(Sub() n = Field(Of Integer)(F.Engine, "mShadowsUpdate"))
        Return n
    End Function

    <Fact>
    Public Sub Moving_Detector_Refreshes_A_Shadow_Only_When_Its_Zone_Changes()
        Dim light As New TZLight("MovLight") With {.Type = eLight_Type.Point, .Range = 10, .Shadow_Enable = True}
        Dim lamp As New TZActor("MovLamp", light) With {.Position = New Vector3(0, 0, 40)}
        Dim box = Cube("MovBox", Vector3.Zero)
        NewScene("Mov", lamp, box)
        F.Frame()
        Assert.Equal(eMovingDetectorType.Point, light.mMovingType)
        Assert.Equal(0, ShadowUpdates())
        ' At z = 2 the box is 38 from the lamp at z = 40, outside the range of 10, so nothing is
        ' redrawn.
        box.Position = New Vector3(0, 0, 2)
        Assert.Equal(0, ShadowUpdates())
        ' At z = 37 the box is 3 from the lamp, inside the range, so the light's shadow maps are
        ' redrawn once (6) and then stay idle (0).
        box.Position = New Vector3(0, 0, 37)
        Assert.Equal(6, ShadowUpdates())
        Assert.Equal(0, ShadowUpdates())
        ' Moving the lamp itself also triggers a single redraw.
        lamp.Position = New Vector3(0, 1, 40)
        Assert.Equal(6, ShadowUpdates())
        Assert.Equal(0, ShadowUpdates())
        F.Engine.Current_Scene.Shadows_ForceUpdate()
        Assert.Equal(6, ShadowUpdates())
        Assert.Equal(0, ShadowUpdates())

        ' A spot light watches a cone along its direction (+Z here), not a sphere.
        Dim spot As New TZLight("MovSpot") With {.Type = eLight_Type.Spot, .Range = 10, .Shadow_Enable = True}
        Dim spotLamp As New TZActor("MovSpotLamp", spot) With {.Position = New Vector3(0, 0, 40)}
        Dim box2 = Cube("MovBox2", Vector3.Zero)
        NewScene("MovSpot", spotLamp, box2)
        F.Frame()
        Assert.Equal(eMovingDetectorType.Cone, spot.mMovingType)
        Assert.Equal(0, ShadowUpdates())
        ' At z = 39 the box is only 1 from the lamp, but it is behind the +Z cone, so nothing is
        ' redrawn. At z = 45 it is 5 ahead, inside the cone, which gives 1 redraw.
        box2.Position = New Vector3(0, 0, 39)
        Assert.Equal(0, ShadowUpdates())
        box2.Position = New Vector3(0, 0, 45)
        Assert.Equal(1, ShadowUpdates())
        ' Turned into a point light, it watches the sphere round it instead.
        spot.Type = eLight_Type.Point
        Assert.Equal(eMovingDetectorType.Point, spot.mMovingType)
        Assert.Equal(6, ShadowUpdates())
        ' At z = 36 the box is 4 from the light, inside the sphere, so this move counts again.
        box2.Position = New Vector3(0, 0, 36)
        Assert.Equal(6, ShadowUpdates())
    End Sub

    <Fact>
    Public Sub Scene_Settings_Reach_The_Light_Engine_And_Bloom()
        Dim scene = MakeScene("Set", Cube("SetBox", Vector3.Zero))
        scene.Light_Ambient = Color.Red
        ' The indexer sets only the Down ambient, while Light_Ambient reaches the Up slot.
        scene(eAmbient.Down) = Color.Blue
        scene.Fog_Enable = True
        scene.Fog_Color = Color.Green
        scene.SSAO_Enable = True
        scene.SSAO_Radius = 3.5F
        scene.Lighting = False
        scene.Bloom_Enable = True
        Show(scene)
        Dim m = ValdeNor.Manager.TZManager.Instance()
        Dim bloom As Boolean
        ' The render graph's bloom flag is read during the frame.
        F.Frame(Sub() bloom = m.mRenderGraph.Bloom_Enable)
        With m.LightEngine
            Assert.Equal(Color.Red, .Ambient(eAmbient.Up))
            Assert.Equal(Color.Blue, .Ambient(eAmbient.Down))
            Assert.True(.Fog_Enable)
            Assert.Equal(Color.Green, .Fog_Color)
            Assert.True(.SSAO_Enable)
            Assert.Equal(3.5F, .SSAO.Radius)
            ' Scene.Lighting is carried through to Lightning_Enable.
            Assert.False(.Lightning_Enable)
        End With
        Assert.True(bloom)

        ' A scene without these settings puts the defaults back.
        NewScene("Set2", Cube("Set2Box", Vector3.Zero))
        F.Frame(Sub() bloom = m.mRenderGraph.Bloom_Enable)
        Assert.Equal(Color.Black, m.LightEngine.Ambient(eAmbient.Up))
        Assert.False(m.LightEngine.Fog_Enable)
        Assert.False(bloom)
    End Sub

    <Fact>
    Public Sub Components_Are_Added_Queried_Loaded_And_Removed()
        Dim actor = Cube("CmpActor", Vector3.Zero)
        Dim light As New TZLight("CmpLight")
        Dim script As New CountingBehavior("CmpScript")
        actor.Add_Component(light)
        actor.Add_Component(script)
        ' A second behaviour with the same name as the first.
        actor.Add_Component(New CountingBehavior("CmpScript"))
        NewScene("Cmp", actor)
        Assert.True(light.Loaded AndAlso script.Loaded AndAlso actor.GetMesh.Loaded AndAlso actor.Loaded(True))
        Assert.True(actor.HaveComponent(eComponentType.Light))
        ' The sub-mesh belongs to the mesh's child actor, so only the search with the extra True
        ' argument finds it.
        Assert.False(actor.HaveComponent(eComponentType.SubMesh))
        Assert.True(actor.HaveComponent(eComponentType.SubMesh, True))
        Assert.True(actor.HaveComponent("CmpScript"))
        Assert.Same(light, actor.GetLight)
        Assert.Same(script, actor.Get_Component(Of CountingBehavior))

        actor.Remove_Component(light)
        Assert.False(actor.HaveComponent(eComponentType.Light))
        ' Removing by name takes out both behaviours called CmpScript, so no behaviour is left.
        actor.Remove_Component("CmpScript")
        Assert.False(actor.HaveComponent(eComponentType.Behavior))
        ' Removing the mesh also removes its sub-mesh child actor, which leaves the actor with no
        ' children and no components.
        actor.Remove_Component(actor.GetMesh)
        Assert.Equal(0, actor.Child_Count)
        Assert.Empty(actor.Get_Components)
    End Sub

    <Fact>
    Public Sub Loading_Waits_For_The_Task_Queue_Then_Unload_And_Reload()
        Dim box = Cube("LdBox", Vector3.Zero)
        Dim script As New CountingBehavior("LdScript")
        box.Add_Component(script)
        Dim scene = MakeScene("Ld", box)
        Try
            ' With Thread_WaitTaskList set, the load stays pending until MainThread_Start runs the
            ' task queue. Finally resets it for the other tests.
            F.Engine.Thread_WaitTaskList = True
            F.Engine.Load_Scene(scene, True)
            F.Frame()
            Assert.True(F.Engine.OnLoad)
            Assert.False(scene.Started)
            F.Engine.MainThread_Start()
            ' OnLoad is polled with a 10-second limit, so a hung load fails the asserts below
            ' rather than blocking the run.
            Dim until = DateTime.Now.AddSeconds(10)
            While F.Engine.OnLoad AndAlso DateTime.Now < until
                Threading.Thread.Sleep(5)
            End While
        Finally
            F.Engine.Thread_WaitTaskList = False
        End Try
        F.Frame()
        Assert.True(scene.Started)
        Assert.True(box.Loaded(True))
        Assert.Equal(1, script.Starts)

        NewScene("Ld2")
        Assert.False(box.Loaded)
        Assert.Equal(1, script.Destroys)
        ' Reloading the unloaded scene goes through Load_Scene, Load and WaitLoad in that order.
        F.Engine.Load_Scene(scene, True)
        F.Engine.Load()
        F.Engine.WaitLoad(False, False, False, False)
        F.Frame()
        F.Frame()
        Assert.True(scene.Started)
        Assert.True(box.Loaded(True))
        ' Reloading starts the behaviour again, so Starts reaches 2, and the mesh is rebuilt with
        ' a single sub-mesh child rather than a second one.
        Assert.Equal(2, script.Starts)
        Assert.Equal(1, box.Child_Count)
        Assert.True(box.IsVisible)
    End Sub
End Class
