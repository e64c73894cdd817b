''' <summary>
''' Skinned models (skinned.gltf: Armature with Bone0 -> Bone1; clip "Bend": Bone1 turns to 45 deg
''' about Z at 0.5 s and back at 1 s, Bone0 rises by 0.5 over 1 s).
''' </summary>
<Collection("Engine")>
Public Class SkinnedTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    Private Function LoadScene(Name As String, ParamArray Models As TZSkinnedMesh()) As TZActor()
        Dim scene As New TZScene(Name)
        Dim camera As New TZCamera(Name & "Cam")
        scene.Add(New TZActor(Name & "CamActor", camera))
        camera.LookAt(New Vector3(0, 1, -6), New Vector3(0, 1, 0))
        Dim actors As New List(Of TZActor)
        For i As Integer = 0 To Models.Length - 1
            actors.Add(New TZActor(Name & "Actor" & i, Models(i)))
            scene.Add(actors(i))
        Next
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        F.Frame() ' the first update starts clip 0 by itself
        Return actors.ToArray
    End Function


    ''' <summary>Starts a clip, waits, renders one frame and returns the bounds of the clip time (ms) the frame used.</summary>
    Private Function PlayFor(Sk As TZSkinnedMesh, Clip As Integer, WaitMs As Integer) As Double()
        Dim s0 As Long = F.Engine.ElapsedMilliseconds
        Sk.Animation_Begin(Clip)
        Dim s1 As Long = F.Engine.ElapsedMilliseconds
        Threading.Thread.Sleep(WaitMs)
        Return Frame_Range(s0, s1)
    End Function

    Private Function Frame_Range(s0 As Long, s1 As Long) As Double()
        Dim t0 As Long = F.Engine.ElapsedMilliseconds
        F.Frame()
        Dim t1 As Long = F.Engine.ElapsedMilliseconds
        Return {t0 - s1, t1 - s0}
    End Function

    Private Shared Function Node(Sk As TZSkinnedMesh, Name As String) As Component.Type.SkinnedData.ModelNode
        Return Component.Type.SkinnedData.GetRefToNode(Name, Sk.mSkinnedMeshData.Default_InstanceData.RootNodeOfTree)
    End Function

    ''' <summary>Asserts the top vertex (0,2,0), weighted to Bone1, sits where clip "Bend" puts it at some time in Range (ms).</summary>
    Private Shared Sub Assert_Bend(Bones As Matrix(), Range As Double())
        Dim p As Vector3 = Vector3.TransformCoordinate(New Vector3(0, 2, 0), Bones(2))
        Dim angle As Double = Math.Atan2(-p.X, p.Y - 1 - 0.5 * ((Range(0) + Range(1)) / 2000)) * 180 / Math.PI
        Dim lo As Double = 45 * Range(0) / 500, hi As Double = 45 * Range(1) / 500
        Assert.True(Range(1) < 500, "the machine stalled")
        Assert.InRange(angle, lo - 1, hi + 1)
        Assert.InRange(CDbl(p.Y), 1 + 0.5 * Range(0) / 1000 + Math.Cos(hi * Math.PI / 180) - 0.02, 1 + 0.5 * Range(1) / 1000 + Math.Cos(lo * Math.PI / 180) + 0.02)
    End Sub

    <Fact>
    Public Sub Skinned_Model_Loads_Bones_Weights_And_Clips()
        Dim sk As New TZSkinnedMesh("skinned.gltf", "SkLoadModel")
        Dim log As String = Logged(Sub() LoadScene("SkLoad", sk))
        Assert.Contains("SKINNEDMESH: LOAD: skinned.gltf Success! (SubMesh=1 Animations=1 Vertex=6 Triangle=4)", log)
        Assert.Equal(1, sk.Animation_Count)
        Dim mesh = sk.mSkinnedMeshData.Meshs(0)
        ' slot 0 is the mesh itself, then the joints in order
        Assert.Equal({"Strip", "Bone0", "Bone1"}, mesh.MeshBones.Select(Function(b) b.Name).ToArray)
        ' node tree: Armature -> Bone0 -> Bone1, each joint node drives its bone slot
        Assert.Equal("Armature", Node(sk, "Bone0").Parent.Name)
        Assert.Same(mesh.MeshBones(2), Node(sk, "Bone1").UniqueMeshBones.Single)
        Assert.Same(Node(sk, "Bone0"), Node(sk, "Bone1").Parent)
        ' weights: bottom pair to Bone0, middle pair half and half, top pair to Bone1
        Dim v = mesh.vertices
        Assert.Equal({1.0F, 1.0F, 1.0F, 1.0F, 2.0F, 2.0F}, v.Select(Function(x) x.BlendIndices.X).ToArray)
        Assert.Equal({0.0F, 0.0F, 2.0F, 2.0F, 0.0F, 0.0F}, v.Select(Function(x) x.BlendIndices.Y).ToArray)
        Assert.Equal({1.0F, 1.0F, 0.5F, 0.5F, 1.0F, 1.0F}, v.Select(Function(x) x.BlendWeights.X).ToArray)
        ' the clip, in ticks of the file
        Dim clip = sk.mSkinnedMeshData.mAnimations(0)
        Assert.Equal("Bend", clip.Animation_Name)
        Assert.Equal(1000.0, clip.DurationInTicks / clip.TickPerSecond * 1000, 3)
        ' channels bound to the model's nodes by name (file order: Bone1 rotation, Bone0 translation)
        Assert.Equal({Node(sk, "Bone1"), Node(sk, "Bone0")}, clip.AnimatedNodes.Select(Function(n) n.NodeRef).ToArray)

        ' Two meshes sharing the one material load too.
        Dim twin As String = IO.Path.Combine(IO.Path.GetTempPath(), "vn_twin_skin.gltf")
        Dim gltf As String = IO.File.ReadAllText(IO.Path.Combine(F.DataPath, "skinned.gltf"))
        IO.File.WriteAllText(twin, Text.RegularExpressions.Regex.Replace(gltf, "(""primitives"": \[)(\s*\{[^]]*?""material"": 0\s*\})", "$1$2,$2"))
        Dim two As New TZSkinnedMesh(twin, "SkTwinModel")
        Dim twoLog As String = Logged(Sub() LoadScene("SkTwin", two))
        Assert.Contains("SKINNEDMESH: LOAD: vn_twin_skin.gltf Success! (SubMesh=2 Animations=1 Vertex=12 Triangle=8)", twoLog)
    End Sub

    <Fact>
    Public Sub Missing_Or_Broken_Model_Fails_With_Its_Log_Line()
        Dim broken As String = IO.Path.Combine(IO.Path.GetTempPath(), "vn_broken_skin.gltf")
        IO.File.WriteAllText(broken, "{ not a model")
        Dim missing As New TZSkinnedMesh("vn_no_such_skin.gltf", "SkMissModel")
        Dim bad As New TZSkinnedMesh(broken, "SkBadModel")
        Dim log As String = Logged(Sub() LoadScene("SkMiss", missing, bad))
        Assert.Contains("SKINNEDMESH: LOAD: vn_no_such_skin.gltf FAILED! File not found.", log)
        Assert.Contains("SKINNEDMESH: LOAD: " & broken & " FAILED! Error found in the files", log)
        For Each sk In {missing, bad}
            Assert.True(sk.Loaded)
            Assert.True(sk.Load_Failed)
            Assert.Equal(0, sk.Material_Count)
            Assert.Equal(0, sk.CurrentAnimationIndex)
            sk.CullMode = eCullMode.None
        Next
        ' An empty path fails too, beside a mesh that holds the empty path's cube.
        Dim emptyMesh As New TZMesh("SkEmptyMesh")
        Dim empty As New TZSkinnedMesh("", "SkEmptyModel")
        F.Engine.Current_Scene.Add(New TZActor("SkEmptyMeshActor", emptyMesh))
        F.Engine.Current_Scene.Add(New TZActor("SkEmptyActor", empty))
        F.Frame()
        F.Engine.WaitLoad(False, False, False, False)
        Assert.Equal({True, True}, {empty.Loaded, empty.Load_Failed})
        Assert.Equal(24, emptyMesh.Get_Points().Length)
    End Sub

    <Fact>
    Public Sub Playing_A_Clip_Moves_The_Bones_As_The_Keys_Say()
        Dim sk As New TZSkinnedMesh("skinned.gltf", "SkPlayModel")
        LoadScene("SkPlay", sk)
        Dim range As Double() = PlayFor(sk, 0, 200)
        Assert_Bend(sk.mSkinnedMeshData.Meshs(0).Shader_Matrices, range)
    End Sub

    <Fact>
    Public Sub Clip_Loops_Stops_And_Resumes()
        Dim sk As New TZSkinnedMesh("skinned.gltf", "SkLoopModel")
        LoadScene("SkLoop", sk)
        Dim bones As Matrix() = sk.mSkinnedMeshData.Meshs(0).Shader_Matrices
        ' past the end of the 1 s clip it starts over
        Dim range As Double() = PlayFor(sk, 0, 1150)
        Dim p As Vector3 = Vector3.TransformCoordinate(New Vector3(0, 2, 0), bones(2))
        Dim angle As Double = Math.Atan2(-p.X, p.Y - 1 - 0.5 * (range(0) - 1000) / 1000) * 180 / Math.PI
        Assert.True(range(1) < 1500, "the machine stalled")
        Assert.InRange(angle, 45 * (range(0) - 1000) / 500 - 1, 45 * (range(1) - 1000) / 500 + 1)
        ' stopped: the pose stays
        sk.StopAnimation()
        F.Frame()
        Dim frozen As Matrix = bones(2)
        Threading.Thread.Sleep(100)
        F.Frame()
        Assert.Equal(frozen, bones(2))
        ' resumed: it moves again
        sk.StartStopAnimation()
        Threading.Thread.Sleep(200)
        F.Frame()
        Assert.NotEqual(frozen, bones(2))
    End Sub

    ''' <summary>An extra file whose clip "Wave" turns Bone1 by 90 deg about Z over 1 s and also animates "Ghost", a node the model lacks.</summary>
    Private Shared Function Write_ExtraClip() As String
        Dim data As New List(Of Byte)
        For Each x As Single In {0, 1, 0, 0, 0, 1, 0, 0, CSng(Math.Sqrt(0.5)), CSng(Math.Sqrt(0.5))}
            data.AddRange(BitConverter.GetBytes(x))
        Next
        Dim json As String = "{""asset"":{""version"":""2.0""},""scene"":0,""scenes"":[{""nodes"":[0]}]," &
            """nodes"":[{""name"":""Armature"",""children"":[1,2]},{""name"":""Bone1"",""translation"":[0,1,0]},{""name"":""Ghost""}]," &
            """animations"":[{""name"":""Wave"",""samplers"":[{""input"":0,""output"":1,""interpolation"":""LINEAR""}]," &
            """channels"":[{""sampler"":0,""target"":{""node"":1,""path"":""rotation""}},{""sampler"":0,""target"":{""node"":2,""path"":""rotation""}}]}]," &
            """buffers"":[{""byteLength"":40,""uri"":""data:application/octet-stream;base64," & Convert.ToBase64String(data.ToArray) & """}]," &
            """bufferViews"":[{""buffer"":0,""byteOffset"":0,""byteLength"":8},{""buffer"":0,""byteOffset"":8,""byteLength"":32}]," &
            """accessors"":[{""bufferView"":0,""componentType"":5126,""count"":2,""type"":""SCALAR"",""min"":[0],""max"":[1]},{""bufferView"":1,""componentType"":5126,""count"":2,""type"":""VEC4""}]}"
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "vn_extra_clip.gltf")
        IO.File.WriteAllText(path, json)
        Return path
    End Function

    <Fact>
    Public Sub Extra_Clip_File_Binds_By_Node_Name_And_Plays()
        Dim path As String = Write_ExtraClip()
        Dim sk As New TZSkinnedMesh("skinned.gltf", "SkExtraModel")
        sk.Add_Animation(path)
        sk.Add_Animation("vn_no_such_clip.gltf") ' skipped
        Try
            LoadScene("SkExtra", sk)
        Finally
            IO.File.Delete(path)
        End Try
        Assert.Equal(2, sk.Animation_Count)
        Dim clip = Field(Of Component.Type.SkinnedData.AnimationLogic)(sk, "mLogic").Animations(1)
        Assert.Equal("Wave", clip.Animation_Name)
        ' channels: Bone1 bound to the model's node, Ghost (not in the model) left unbound
        Assert.Equal({Node(sk, "Bone1"), Nothing}, clip.AnimatedNodes.Select(Function(n) n.NodeRef).ToArray)
        ' playing it turns Bone1 by 90 deg over 1 s
        Dim range As Double() = PlayFor(sk, 1, 200)
        Dim m As Matrix = Node(sk, "Bone1").Local_mtx
        Assert.InRange(Math.Atan2(m.M12, m.M11) * 180 / Math.PI, 90 * range(0) / 1000 - 1, 90 * range(1) / 1000 + 1)
        Assert.Equal(1, sk.CurrentAnimationIndex)
        ' cycling wraps to the first clip; an index past the end falls back to 0
        sk.Cycle_Animation()
        Assert.Equal(0, sk.CurrentAnimationIndex)
        sk.CurrentAnimationIndex = 1
        sk.CurrentAnimationIndex = 5
        Assert.Equal(0, sk.CurrentAnimationIndex)
    End Sub

    <Fact>
    Public Sub Actors_Sharing_A_Model_Keep_Their_Own_Pose_And_Time()
        Dim a As New TZSkinnedMesh("skinned.gltf", "SkTwinA")
        Dim b As New TZSkinnedMesh("skinned.gltf", "SkTwinB")
        LoadScene("SkTwin", a, b)
        Assert.Same(a.mSkinnedMeshData, b.mSkinnedMeshData)
        ' A copy takes an axis lock before it has its own instance data.
        Dim copy As TZSkinnedMesh = CType(a.Clone(), TZSkinnedMesh)
        copy.Lock_Animation_X = True
        ' a starts 150 ms before b
        Dim a0 As Long = F.Engine.ElapsedMilliseconds
        a.Animation_Begin(0)
        Dim a1 As Long = F.Engine.ElapsedMilliseconds
        Threading.Thread.Sleep(150)
        Dim b0 As Long = F.Engine.ElapsedMilliseconds
        b.Animation_Begin(0)
        Dim b1 As Long = F.Engine.ElapsedMilliseconds
        Threading.Thread.Sleep(100)
        ' queue both draws the way a frame does, and look at what each one will draw
        Dim t0 As Long = F.Engine.ElapsedMilliseconds
        a.Rendering()
        b.Rendering()
        Dim t1 As Long = F.Engine.ElapsedMilliseconds
        Dim queue = Field(Of IList)(Component.TZSkinMeshBatch.Instance(), "mSkinModel_List")
        Dim drawn As List(Of Matrix()) = queue.Cast(Of Object).Select(Function(item) DirectCast(item.GetType.GetField("Bones").GetValue(item), Matrix())).ToList
        F.Frame()
        Assert.Equal(2, drawn.Count)
        Assert_Bend(drawn(0), {t0 - a1, t1 - a0})
        Assert_Bend(drawn(1), {t0 - b1, t1 - b0})
    End Sub

    <Fact>
    Public Sub Unloading_One_User_Of_A_Model_Leaves_The_Others_And_Reloads()
        Dim a As New TZSkinnedMesh("skinned.gltf", "SkShareA")
        Dim b As New TZSkinnedMesh("skinned.gltf", "SkShareB")
        LoadScene("SkShare", a, b)
        a.Unload()
        Dim range As Double() = PlayFor(b, 0, 200)
        Assert_Bend(b.mSkinnedMeshData.Meshs(0).Shader_Matrices, range)
        ' the next scene loads the model again
        Dim c As New TZSkinnedMesh("skinned.gltf", "SkShareC")
        Dim log As String = Logged(Sub() LoadScene("SkShare2", c))
        Assert.Contains("SKINNEDMESH: LOAD: skinned.gltf Success! (SubMesh=1 Animations=1 Vertex=6 Triangle=4)", log)
        Assert.Equal(2, c.mSkinnedMeshData.mAnimations(0).AnimatedNodes.Count)
    End Sub

    <Fact>
    Public Sub Reading_The_Model_File_Does_Not_Reload_It()
        ' a fresh copy: the engine watches the file it loads
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "vn_watch_skinned.gltf")
        IO.File.Copy(IO.Path.Combine(F.DataPath, "skinned.gltf"), path, True)
        LoadScene("SkWatch", New TZSkinnedMesh(path, "SkWatchModel"))
        Dim sk As New TZSkinnedMesh(path, "SkWatchModel2")
        LoadScene("SkWatch2", sk) ' loads it again
        Dim meshs = sk.mSkinnedMeshData.Meshs
        For n As Integer = 1 To 12
            Threading.Thread.Sleep(100)
            F.Frame()
        Next
        Assert.Same(meshs, sk.mSkinnedMeshData.Meshs)
    End Sub

    <Fact>
    Public Sub Skinned_Meshes_Are_Queued_And_Drawn()
        Dim sk As New TZSkinnedMesh("skinned.gltf", "SkDrawModel")
        Dim actor As TZActor = LoadScene("SkDraw", sk)(0)
        Dim calls As New List(Of Integer)
        For Each visible In {True, False}
            actor.Visible = visible
            calls.Add(F.DrawCalls())
        Next
        actor.Visible = True
        Assert.True(calls(0) > calls(1))
        Assert.False(Component.TZSkinMeshBatch.Instance().HaveMeshToRender)
    End Sub
End Class
