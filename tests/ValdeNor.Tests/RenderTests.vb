''' <summary>
''' Tests the renderer's targets, effects, shaders, states, windows and frame loop against one
''' engine, in the xUnit "Engine" collection so tests run in sequence. Small helpers read back what
''' reached the device context: the bound render targets, the first viewport, values stored in an
''' effect variable, and the engine's count of state calls. Load builds a scene with a camera and a
''' unit cube, then waits. Settle waits again after a pause so file-triggered reloads finish before
''' asserting. Tests that change shared engine settings, windows or the current target restore them
''' in Finally blocks, because later tests use the same engine.
''' </summary>
<Collection("Engine")>
Public Class RenderTests
    Private ReadOnly F As EngineFixture
    Private ReadOnly M As ValdeNor.Manager.TZManager

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
        M = ValdeNor.Manager.TZManager.Instance()
    End Sub

    ''' <summary>The value the effect holds for a shader variable.</summary>
    Private Shared Function Sent(shader As Object, name As String) As Object
        ' Goes through the effect variable's mStorage member to reach the value last sent to it.
        Return Field(Field(CType(shader, ValdeNor.Shader.TZShader).HLSL.mEffect.GetVariableByName(name), "mStorage"), "Value")
    End Function
    ''' <summary>The targets and the first viewport bound on the engine's context.</summary>
    Private Function Targets() As SlimDX.Direct3D11.RenderTargetView()
        ' Returns every target bound on the output merger, not only the first.
        Return CType(Field(F.Engine.mImmediateContext.OutputMerger, "mRenderTargets"), SlimDX.Direct3D11.RenderTargetView())
    End Function
    Private Function View() As SlimDX.Direct3D11.Viewport
        Return CType(Field(F.Engine.mImmediateContext.Rasterizer, "mViewports"), SlimDX.Direct3D11.Viewport())(0)
    End Function
    Private Function StateCalls() As Integer
        ' The engine's running count of device state changes; tests compare it before and after
        ' calls.
        Return CInt(Field(F.Engine, "mStateCall"))
    End Function
    Private Sub Load(name As String, Optional extra As Action(Of TZScene) = Nothing)
        Dim s As New TZScene(name)
        Dim camera As New TZCamera(name & "Camera")
        s.Add(New TZActor(name & "CameraActor", camera))
        camera.LookAt(New Vector3(0, 0, -5), Vector3.Zero)
        Dim cube As New TZMesh(name & "Cube")
        cube.Create_Cube(1, 1, 1)
        s.Add(New TZActor(name & "CubeActor", cube))
        ' The extra callback can change the scene before it is loaded, for example to enable
        ' effects.
        If extra IsNot Nothing Then extra(s)
        F.Engine.Load_Scene(s, True)
        Settle()
    End Sub
    ''' <summary>Waits for loads, and for the reload the file watcher starts after a file is read.</summary>
    Private Sub Settle()
        F.Engine.WaitLoad(False, False, False, False)
        ' The pause gives the watcher time to queue its reload; the second wait then lets that
        ' reload finish.
        Threading.Thread.Sleep(500)
        F.Engine.WaitLoad(False, False, False, False)
    End Sub
    ''' <summary>A DDS header of a six-face cube map, loaded as a texture.</summary>
    Private Function CubeTexture(name As String, size As Integer) As ValdeNor.Texture.TZTexture
        ' A 128-byte header with no pixel data follows. The same size is written at offsets 12 and
        ' 16, so each face is size by size.
        Dim b(127) As Byte
        BitConverter.GetBytes(&H20534444).CopyTo(b, 0)
        BitConverter.GetBytes(124).CopyTo(b, 4)
        BitConverter.GetBytes(size).CopyTo(b, 12)
        BitConverter.GetBytes(size).CopyTo(b, 16)
        BitConverter.GetBytes(&HFE00).CopyTo(b, 112)
        ' The file is written to the temp folder under the given name, so each call with a new
        ' name yields a separate texture file.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), name & ".dds")
        IO.File.WriteAllBytes(path, b)
        Return New ValdeNor.Texture.TZTexture(path, name)
    End Function

    <Fact>
    Public Sub Render_To_Texture_Uses_Target_Size_Then_Window()
        ' Two 128 x 64 targets are created; both are bound at once as render targets.
        Dim tex() = M.Textures.Create_TextureTarget(128, 64, "RttTarget", eTexFormat.R8G8B8A8_UNorm, 2, True)
        Dim rtt As New Graphics.TZRenderToTexture(tex) With {.Device_Stencil = False}
        F.Engine.WaitLoad(False, False, False, False)
        F.Frame(Sub()
                    rtt.Render_Begin(Color.Red)
                    ' While the texture is being rendered, the viewport takes the target's size
                    ' rather than the window's.
                    Assert.Equal(New Size(128, 64), New Size(F.Engine.Viewport_Width(), F.Engine.Viewport_Height()))
                    Assert.Equal({tex(0).Texture.ShaderResource.Resource, tex(1).Texture.ShaderResource.Resource}, Targets().Select(Function(t) Field(t, "mResource")))
                    ' The clear colour reaches the second target too, not only the first.
                    Assert.Equal(Color.Red.ToArgb(), CInt(Field(tex(1).Texture.ShaderResource.Resource, "mClearArgb")))
                    rtt.Render_End()
                    ' Render_End restores the window's viewport size and binds the window's own
                    ' target again.
                    Assert.Equal(F.Form.ClientSize, New Size(F.Engine.Viewport_Width(), F.Engine.Viewport_Height()))
                    Assert.Same(F.Engine.mWindows(0).RenderTargetView, Targets()(0))
                End Sub)
        rtt.Dispose()
    End Sub

    <Fact>
    Public Sub Render_To_Cube_Binds_And_Clears_Each_Face()
        Dim cube = CubeTexture("RenderCube", 32)
        Settle()
        Dim rc As New Graphics.TZRenderToCube(cube)
        Dim colors() As Color = {Color.Red, Color.Green, Color.Blue, Color.Yellow, Color.Cyan, Color.Magenta}
        F.Frame(Sub()
                    rc.Render_Begin()
                    ' Inside Render_Begin the viewport is the face size, 32.
                    Assert.Equal(32.0F, View().Width)
                    Assert.Equal(32, F.Engine.Viewport_Width())
                    For face As Integer = 0 To 5
                        rc.Set_Face(face, colors(face))
                        ' Each face is bound as a view on the array slice equal to its index, then
                        ' cleared with its own colour.
                        Assert.Equal(face, CType(Field(Targets()(0), "mDescription"), SlimDX.Direct3D11.RenderTargetViewDescription).FirstArraySlice)
                        Assert.Same(cube.Texture.ShaderResource.Resource, Field(Targets()(0), "mResource"))
                        Assert.Equal(colors(face).ToArgb(), CInt(Field(cube.Texture.ShaderResource.Resource, "mClearArgb")))
                    Next
                    rc.Render_End()
                    Assert.Same(F.Engine.mWindows(0).RenderTargetView, Targets()(0))
                End Sub)
        rc.Dispose()
    End Sub

    <Fact>
    Public Sub Post_Render_Runs_Its_Shaders_In_Order()
        Dim first As New ValdeNor.Shader.TZShader("string://technique11 a {}", "PostFirst", False)
        Dim second As New ValdeNor.Shader.TZShader("string://Texture2D SOURCE_MAP;" & vbLf & "cbuffer c { float4 VIEWPORT_SIZE; }" & vbLf & "technique11 b {}", "PostSecond")
        Dim pr As New Graphics.TZPostRender(eTexFormat.R8G8B8A8_UNorm, 0.5)
        pr.Add_Shader(first, False)
        ' The shader is added but never loads; it has to be skipped without breaking the chain.
        pr.Add_Shader(New ValdeNor.Shader.TZShader("missing_post_shader.fx", "PostMissing"), True)
        pr.Add_Shader(second, True)
        Load("PostScene")
        F.Frame(Sub()
                    pr.Render_Begin()
                    pr.Render_End()
                    pr.Process()
                    pr.Render()
                End Sub)
        ' the first writes target 0, the unloaded one is skipped, the second reads 0 and writes 1
        Assert.Same(pr.mTexture(0).Texture.ShaderResource, Sent(second, "SOURCE_MAP"))
        Assert.Same(pr.mTexture(1), pr.Texture)
        ' The post targets are half the main window: 0.5 applied to 640 wide gives 320, and the
        ' height gives 240.
        Assert.Equal(New Size(320, 240), New Size(pr.Texture.Width, pr.Texture.Height))

        ' drawn in a window of another size, the scene is captured at that size
        Dim form2 As New Form With {.ClientSize = New Size(400, 300)}
        Dim id As Integer = F.Engine.Create_New_Window(form2.Handle, True, 0, 0)
        Try
            F.Engine.Render_Begin(Color.Black, id)
            pr.Render_Begin()
            Assert.Equal(400.0F, View().Width)
            ' While drawing in the second window, the scene is captured into the source texture,
            ' which is bound as the target.
            Assert.Same(CType(Field(pr, "Rtt_Texture_Source"), ValdeNor.Texture.TZTexture).Texture.ShaderResource.Resource, Field(Targets()(0), "mResource"))
            pr.Render_End()
            pr.Process()
            ' the effect targets follow the resize too, and the shader is sent their viewport
            Assert.Equal(New Size(200, 150), New Size(pr.Texture.Width, pr.Texture.Height))
            ' Half of 400 x 300 gives 200 x 150. The second shader receives that viewport as
            ' (0,0,200,150).
            Assert.Equal(New SlimDX.Vector4(0, 0, 200, 150), Sent(second, "VIEWPORT_SIZE"))
            F.Engine.Render_End(id, True)
        Finally
            ' The current target goes back to the main window before the extra one is removed, so
            ' later frames do not draw to a removed window.
            F.Engine.CurrentTargetID = 0
            F.Engine.Remove_Window(id)
            form2.Dispose()
            pr.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Scene_Feeds_And_Draws_Bloom_SSAO_And_SkyBox()
        Dim sky As New Graphics.TZSkyBox(CubeTexture("SkyCube", 16))
        Dim bloom As Graphics.TZBloom = M.mRenderGraph.Bloom
        bloom.ThresHold = 0.6F
        Try
            Load("EffectScene", Sub(s)
                                    s.Set_SkyBox(sky)
                                    s.Add(New TZActor("EffectLightActor", New TZLight("EffectLight")))
                                    s.Bloom_Enable = True
                                    s.SSAO_Enable = True
                                    s.SSAO_Radius = 0.75F
                                End Sub)
            Dim skySent As Object = Nothing
            ' Three frames give the skybox time to load its texture into its shader; the last
            ' value sent is kept.
            For n As Integer = 1 To 3
                F.Frame(Sub() skySent = Sent(Field(sky, "mShader"), "TEXTURE_DIFFUSE"))
            Next
            Assert.True(M.mRenderGraph.Bloom_Enable)
            ' The threshold set on the render graph's bloom before loading must reach its shader.
            Assert.Equal(0.6F, CSng(Sent(Field(bloom, "Shader_Threshold"), "THRESHOLD")))
            Assert.True(M.LightEngine.SSAO.Enable)
            Assert.Equal(0.75F, CSng(Sent(Field(M.LightEngine.SSAO, "Shader_SSAO"), "mRadius")))
            Assert.Same(sky.Texture.Texture.ShaderResource, skySent)
            ' Unloaded on its own or with its scene, the skybox draws its texture again.
            sky.Unload()
            ' One frame passes after unloading before the texture sent to the shader is read
            ' again.
            F.Frame()
            F.Frame(Sub() skySent = Sent(Field(sky, "mShader"), "TEXTURE_DIFFUSE"))
            Assert.Same(sky.Texture.Texture.ShaderResource, skySent)
            Dim scene As TZScene = F.Engine.Current_Scene
            scene.Unload()
            ' The scene is unloaded and loaded again; Settle then waits for the skybox texture to
            ' reload before the check.
            F.Engine.Load_Scene(scene)
            Settle()
            F.Frame()
            F.Frame(Sub() skySent = Sent(Field(sky, "mShader"), "TEXTURE_DIFFUSE"))
            Assert.Same(sky.Texture.Texture.ShaderResource, skySent)
        Finally
            ' Effects are turned off and the threshold set to 0.8, and one frame is drawn so the
            ' shared render graph uses these values in later tests.
            F.Engine.Current_Scene.Bloom_Enable = False
            F.Engine.Current_Scene.SSAO_Enable = False
            bloom.ThresHold = 0.8F
            F.Frame()
        End Try
    End Sub

    <Fact>
    Public Sub Shaders_Load_Send_Values_And_States_Are_Cached()
        Dim s As New ValdeNor.Shader.TZShader("string://technique11 s {}", "ShaderString")
        Dim fromRes As New ValdeNor.Shader.TZShader("ressource://compute_shader_fillgrid", "ShaderRes")
        Dim missing As New ValdeNor.Shader.TZShader("no_such_shader.fx", "ShaderMissing")
        F.Engine.WaitLoad(False, False, False, False)
        Assert.True(s.Loaded AndAlso fromRes.Loaded)
        ' A file that cannot be found leaves the shader unloaded, with no exception.
        Assert.False(missing.Loaded)
        s.Technique = "Glow"
        Assert.Equal(1, s.Begin())
        Assert.Equal("Glow", s.mEffectTechnique.Description.Name)
        s.Shader_End()
        ' A disposed copy leaves the shader registered, its effect still shared by its path.
        s.Clone().Dispose()
        Assert.Same(s, M.mShaders.GetShader("ShaderString"))
        Assert.Same(s.HLSL, New ValdeNor.Shader.TZShader("string://technique11 s {}", "ShaderString2").HLSL)

        s.SendValue("I", 7)
        s.SendValue("F", 2.5F)
        s.SendValue("FA", {1.0F, 2.0F})
        s.SendValue("B", True)
        s.SendValue("V2", New Vector2(1, 2))
        s.SendValue("V3", New Vector3(1, 2, 3))
        s.SendValue("V3s", {New Vector3(1, 2, 3)})
        s.SendValue("V4", New Vector4(1, 2, 3, 4))
        s.SendValue("M", Matrix.Scaling(2, 2, 2))
        s.SendValue("C", Color.Red)
        Assert.Equal(7, CInt(Sent(s, "I")))
        Assert.Equal(2.5F, CSng(Sent(s, "F")))
        Assert.Equal({1.0F, 2.0F}, CType(Sent(s, "FA"), Single()))
        Assert.True(CBool(Sent(s, "B")))
        Assert.Equal(New SlimDX.Vector2(1, 2), Sent(s, "V2"))
        Assert.Equal(New SlimDX.Vector3(1, 2, 3), Sent(s, "V3"))
        ' A Vector3 array is stored as Vector4 values whose W is 1.
        Assert.Equal(New SlimDX.Vector4(1, 2, 3, 1), CType(Sent(s, "V3s"), SlimDX.Vector4())(0))
        Assert.Equal(New SlimDX.Vector4(1, 2, 3, 4), Sent(s, "V4"))
        Assert.Equal(2.0F, CType(Sent(s, "M"), SlimDX.Matrix).M22)
        ' A Color is stored as a Color4; comparing ARGB checks that the channels match.
        Assert.Equal(Color.Red.ToArgb(), CType(Sent(s, "C"), SlimDX.Color4).ToArgb())

        ' a state already set is not sent again
        Dim st = M.mStates
        st.Blend_SourceAlphaInvSourceAlpha()
        st.Depth_Disable_Stencil_Disable()
        st.CullMode = eCullMode.Front
        Dim before As Integer = StateCalls()
        ' Repeating the same three settings must not add state calls.
        st.Blend_SourceAlphaInvSourceAlpha()
        st.Depth_Disable_Stencil_Disable()
        st.CullMode = eCullMode.Front
        Assert.Equal(before, StateCalls())
        st.Blend_OneOne()
        st.Stencil_Clear()
        st.CullMode = eCullMode.Back
        ' Each of the three new settings costs exactly one state call.
        Assert.Equal(before + 3, StateCalls())
        ' Alpha to coverage keeps one state of its own and releases the one it replaces.
        st.AlphaToCoverage = True
        Dim coverage As SlimDX.Direct3D11.BlendState = F.Engine.mImmediateContext.OutputMerger.BlendState
        ' Setting alpha to coverage a second time replaces the first state object, and the first
        ' must then be disposed.
        st.AlphaToCoverage = True
        Assert.True(coverage.Disposed)
        Assert.True(F.Engine.mImmediateContext.OutputMerger.BlendState.Description.AlphaToCoverageEnable)
        st.AlphaToCoverage = False
        F.Engine.Filter = eFilter.Point
        Dim point = F.Engine.mFilter_Current
        F.Engine.Filter = eFilter.Bilinear
        Assert.NotSame(point, F.Engine.mFilter_Current)
        F.Engine.Filter = eFilter.Point
        ' Going back to Point returns the sampler object made the first time, so each filter is
        ' built once and then reused.
        Assert.Same(point, F.Engine.mFilter_Current)
        F.Engine.Filter = eFilter.AnisotropicX8
    End Sub

    <Fact>
    Public Sub Media_Paths_Find_Files_By_Name()
        For Each d In {"MediaFlat", "MediaDeep", "Media.Dot"}
            Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "RenderTests", d)
            IO.Directory.CreateDirectory(IO.Path.Combine(dir, "inner"))
            IO.File.WriteAllText(IO.Path.Combine(dir, "inner", d & "_inner.fx"), "technique11 t {}")
            IO.File.WriteAllText(IO.Path.Combine(dir, d & "_top.fx"), "x")
            ' Only the MediaDeep folder is added with True; the asserts show that only that
            ' folder's inner subfolder is searched.
            F.Engine.Add_MediaPath(dir, d = "MediaDeep")
        Next
        Dim top As String = "MediaFlat_top.fx", flatInner As String = "MediaFlat_inner.fx"
        Assert.True(F.Engine.File_Exist(top))
        ' File_Exist replaces the name passed in with the full path where the file was found.
        Assert.Equal(IO.Path.Combine(IO.Path.GetTempPath(), "RenderTests", "MediaFlat", "MediaFlat_top.fx"), top)
        ' The inner file of the flat folder is not found, because its subfolder is not searched.
        Assert.False(F.Engine.File_Exist(flatInner))
        Dim dotted As String = "Media.Dot_top.fx"
        ' A dot in the folder name does not stop the lookup.
        Assert.True(F.Engine.File_Exist(dotted))
        Dim byName As New ValdeNor.Shader.TZShader("MediaDeep_inner.fx", "MediaShader")
        ' checker.png is found by name only. The loaded size must match the file's own size.
        Dim tex As New ValdeNor.Texture.TZTexture("checker.png", "MediaChecker")
        F.Engine.WaitLoad(False, False, False, False)
        Assert.True(byName.Loaded)
        Using img As Image = Image.FromFile(IO.Path.Combine(F.DataPath, "checker.png"))
            Assert.Equal(img.Size, New Size(tex.Width, tex.Height))
        End Using
    End Sub

    <Fact>
    Public Sub Windows_Create_Remove_Resize_And_Switch()
        Dim form2 As New Form With {.ClientSize = New Size(320, 200)}
        Dim id As Integer = -1
        Try
            id = F.Engine.Create_New_Window(form2.Handle, True, 0, 0)
            ' The main window is id 0, so the first added window gets id 1. After it is removed,
            ' the next one reuses id 1.
            Assert.Equal(1, id)
            Assert.Equal(form2.Handle, F.Engine.Window_Handle(id))
            Assert.Equal(New Size(320, 200), New Size(F.Engine.Viewport_Width(id), F.Engine.Viewport_Height(id)))
            ' Light tiles follow the window width: 10 across at 320, 12 across at 400.
            Assert.Equal(10, M.LightEngine.Tile_Count_X(id))
            F.Engine.Remove_Window(id)
            Assert.Equal(id, F.Engine.Create_New_Window(form2.Handle, True, 0, 0))
            F.Engine.CurrentTargetID = id
            Assert.Equal(320, F.Engine.Viewport_Width())
            F.Engine.CurrentTargetID = 0
            ' Viewport_Width without an id reads the current target, so it changes when
            ' CurrentTargetID does.
            Assert.Equal(640, F.Engine.Viewport_Width())

            form2.ClientSize = New Size(400, 300)
            F.Engine.Resize(id)
            Assert.Equal(New Size(400, 300), New Size(F.Engine.Viewport_Width(id), F.Engine.Viewport_Height(id)))
            Assert.Equal(12, M.LightEngine.Tile_Count_X(id))
            Assert.Equal(640, F.Engine.Viewport_Width(0))
            ' the camera drawn in the resized window takes its aspect
            Load("WindowScene")
            Dim cam As TZCamera = Nothing
            F.Engine.Render_Begin(Color.Black, id)
            F.Engine.Render()
            cam = F.Engine.mCamera_Active
            F.Engine.Render_End(id, True)
            ' In a perspective projection M22 / M11 equals the aspect ratio, so the camera must
            ' use the resized window's 400 / 300.
            Assert.Equal(400.0F / 300.0F, cam.Matrix_Projection.M22 / cam.Matrix_Projection.M11, 3)
            F.Engine.CurrentTargetID = 0

            ' switching window id resizes that window's buffers, not the current window's
            F.Engine.FullScreen_Switch(400, 300, 800, 600, id)
            Assert.True(F.Engine.mWindows(id).Swap.IsFullScreen)
            Assert.Equal(600, F.Engine.mWindows(id).BackBuffer.Description.Height)
            Assert.Equal(640, F.Engine.Viewport_Width(0))
            F.Engine.FullScreen_Switch(400, 300, 800, 600, id)
            Assert.False(F.Engine.mWindows(id).Swap.IsFullScreen)
            Assert.Equal(400, F.Engine.Viewport_Width(id))
            Assert.Equal(640, F.Engine.Viewport_Width(0))
        Finally
            F.Engine.CurrentTargetID = 0
            ' A window is removed only if it was created (id stays -1 on failure) and is still
            ' active. Id 0, the main window, is never touched.
            If id > 0 AndAlso F.Engine.mWindows(id).Actif Then F.Engine.Remove_Window(id)
            form2.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Screenshot_Writes_A_Png_Of_The_Window_At_Render_End()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "render_shot")
        ' An old file is deleted first, so only this frame can make the check pass.
        IO.File.Delete(path & ".png")
        ' Although a .jpg name is given, the file written is a .png under the same base path.
        F.Engine.Screenshot(path & ".jpg")
        ' The file does not exist yet inside the frame callback, so it is written only when the
        ' frame ends.
        F.Frame(Sub() Assert.False(IO.File.Exists(path & ".png")))
        Using img As Image = Image.FromFile(path & ".png")
            Assert.Equal(Imaging.ImageFormat.Png.Guid, img.RawFormat.Guid)
            Assert.Equal(F.Form.ClientSize, img.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Frame_Loop_Measures_Time_Ticks_And_Overlay()
        Load("LoopScene")
        Dim start As Long = F.Engine.ElapsedMilliseconds
        F.Frame()
        Threading.Thread.Sleep(50)
        F.Frame()
        ' A 50 ms sleep between two frames must show up as a delta of at least 0.045 s.
        Assert.InRange(F.Engine.DeltaTime, 0.045F, 1.0F)
        Dim frames As Integer = 0
        Dim watch = Stopwatch.StartNew()
        ' Looping for over two seconds gives the FPS counter a full measurement; the count cannot
        ' exceed the frames drawn.
        While watch.ElapsedMilliseconds < 2100
            F.Frame()
            frames += 1
        End While
        Assert.True(F.Engine.ElapsedMilliseconds - start >= 2100)
        Assert.InRange(F.Engine.FramePerSecond, 1, frames)
        Dim rate = F.Engine.mWindows(0).FrameRate
        Assert.InRange(F.Engine.FramePerSecond, rate.mFrameMin, rate.mFrameMax)

        Dim ticks As Long = F.Engine.TickBySecond
        Try
            ' With TickBySecond at 0, Tick_Update ticks at once and adds one to TickCount. Tick
            ' stays set only until the next frame.
            F.Engine.TickBySecond = 0
            Dim count As Integer = F.Engine.TickCount
            F.Engine.Tick_Update()
            Assert.True(F.Engine.Tick)
            Assert.Equal(count + 1, F.Engine.TickCount)
            F.Frame()
            Assert.False(F.Engine.Tick)
            F.Engine.TickBySecond = 100000
            ' With 100000 this call does not tick, and the count stays unchanged.
            F.Engine.Tick_Update()
            Assert.False(F.Engine.Tick)
            Assert.Equal(count + 1, F.Engine.TickCount)

            F.Engine.Show_Fps = True
            F.Frame()
            Assert.Contains("fps", CStr(Field(F.Engine, "mTextFps")))
            ' Only the fps text is shown until Show_Data adds the draw-call figures.
            Assert.DoesNotContain("dc/f", CStr(Field(F.Engine, "mTextFps")))
            F.Engine.Show_Data = True
            F.Frame()
            Assert.Contains("dc/f", CStr(Field(F.Engine, "mTextFps")))
            ' wireframe is switched on around the meshes and off again: two more state calls
            Dim solid, wire As Integer
            F.Frame(Sub() solid = StateCalls())
            F.Engine.Render_Wireframe = True
            F.Frame(Sub() wire = StateCalls())
            ' Turning wireframe on adds exactly two state calls per frame.
            Assert.Equal(solid + 2, wire)
            F.Engine.VSync_Enable = True
            F.Engine.WaitLoad(False, False, False, False)
            Assert.True(F.Engine.VSync_Enable)
        Finally
            F.Engine.TickBySecond = ticks
            F.Engine.Show_Fps = False
            F.Engine.Show_Data = False
            F.Engine.Render_Wireframe = False
            F.Engine.VSync_Enable = False
        End Try
    End Sub

    <Fact>
    Public Sub Quit_And_Dispose_Then_A_New_Engine_Starts_Clean()
        Dim old As TZEngine = F.Engine
        Try
            ' While quitting is disabled, Quit only records the request for window 0 and rendering
            ' continues.
            old.Quit_Disable = True
            old.Quit()
            Assert.True(old.Quit_Requested AndAlso old.DoRender)
            Assert.Equal(0, old.Quit_WindowID_Requested)
            old.Quit_Reset()
            Assert.False(old.Quit_Requested OrElse old.Quit_Disable)
            ' Quit_Reset clears the request, re-enables quitting and sets the window id back to
            ' -1.
            Assert.Equal(-1, old.Quit_WindowID_Requested)
            old.Quit()
            ' With quitting enabled, Quit stops rendering.
            Assert.False(old.DoRender)

            Dim output As IO.TextWriter = Console.Out
            Dim captured As New IO.StringWriter
            ' Console output is captured so the final log line of Dispose can be checked. The
            ' original writer is restored even if Dispose throws.
            Console.SetOut(captured)
            Try
                old.Debug_LogOutput = True
                old.Dispose()
            Finally
                Console.SetOut(output)
            End Try
            Assert.EndsWith("Engine DISPOSED. bye :)", captured.ToString().TrimEnd())
            Assert.True(old.Disposed)
            Assert.False(TZEngine.IsInstanced())
            ' Dispose clears the manager's collections and the engine's device and windows, and
            ' leaves no engine instance.
            Assert.True(M.mScenes Is Nothing AndAlso M.mTextures Is Nothing AndAlso M.mStates Is Nothing AndAlso M.mShaders Is Nothing)
            Assert.True(old.mDev Is Nothing AndAlso old.mWindows Is Nothing)
        Finally
            ' A new engine starts on the test form with the data path, so later tests in the
            ' collection still have a working engine.
            F.Engine.Init(F.Form.Handle)
            F.Engine.Add_MediaPath(F.DataPath)
        End Try
        Assert.NotSame(old, F.Engine)
        Assert.True(F.Engine.DoRender)
        Assert.Null(F.Engine.Current_Scene)
        Assert.False(F.Engine.Quit_Requested)
        ' The new engine starts with only the main window, no scene and no pending quit.
        Assert.Single(F.Engine.mWindows)
        F.Frame()
    End Sub
End Class
