''' <summary>
''' Two xUnit tests share one engine fixture through the "Engine" collection. The first checks
''' start-up state, then loads a scene holding a camera and a unit cube, runs three frames and reads
''' the active camera and the private draw-call counter. The second checks that the index manager's
''' counters step by one and that the mesh batch array is large enough for every mesh index handed
''' out.
''' </summary>
<Collection("Engine")>
Public Class StartTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    <Fact>
    Public Sub Engine_Starts_Loads_A_Scene_And_Renders()
        Assert.Contains("Engine Ready", F.StartLog)
        Assert.True(F.Engine.DoRender)
        Assert.Equal(F.Form.ClientSize.Width, F.Engine.Viewport_Width())
        Assert.Equal(F.Form.ClientSize.Height, F.Engine.Viewport_Height())

        Dim scene As New TZScene("Start")
        Dim camera As New TZCamera("StartCamera")
        scene.Add(New TZActor("StartCameraActor", camera))
        camera.LookAt(New Vector3(0, 0, -5), Vector3.Zero)
        Dim cube As New TZMesh("StartCube")
        cube.Create_Cube(1, 1, 1)
        scene.Add(New TZActor("StartCubeActor", cube))
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)

        Dim drawCalls As Integer = 0
        Dim active As TZCamera = Nothing
        ' Each frame overwrites both values, so the asserts below see only the third frame's
        ' results.
        For n As Integer = 1 To 3
            F.Frame(Sub()
                        active = F.Engine.Camera_Active
                        drawCalls = Field(Of Integer)(F.Engine, "mDrawCall")
                    End Sub)
        Next
        Assert.True(cube.Loaded)
        Assert.Same(camera, active)
        Assert.True(drawCalls > 0)
    End Sub
    <Fact>
    Public Sub IndexManager_Hands_Out_Consecutive_Indices_And_Sizes_The_Mesh_Batch()
        Dim index As Manager.IndexManager = Manager.TZManager.Instance.Index
        Dim first As Integer = index.Get_Index
        Assert.Equal(first + 1, index.Get_Index)
        Dim mesh As Integer = index.Get_IndexMesh
        ' Every call must return exactly one more than the previous one, so 1000 calls starting
        ' after mesh return mesh+1 through mesh+1000.
        For n As Integer = 1 To 1000
            Assert.Equal(mesh + n, index.Get_IndexMesh)
        Next
        Dim slots As Array = Field(Of Array)(TZMeshBatch.Instance, "Meshs")
        ' The batch array must hold index mesh+1000, so its length must be greater than that. For
        ' example, if mesh is 5, the array needs at least 1006 slots.
        Assert.True(slots.Length > mesh + 1000)
    End Sub
End Class
