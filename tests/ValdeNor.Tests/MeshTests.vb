''' <summary>
''' Runs meshes, textures and shared resources through the real engine held by EngineFixture. Each
''' fact builds its objects, usually loads them into a scene with a camera through LoadScene, waits
''' for loading, renders one frame and then checks the results. These include loaded geometry and
''' bounds, materials and culling, draw-call counts, decoded texture pixels, file reloads, and the
''' reference counts of shared data. Facts in the Engine collection share one fixture, and xUnit
''' runs them one after another. Logs are captured through Logged and searched for the engine's load
''' messages.
''' </summary>
<Collection("Engine")>
Public Class MeshTests
    ''' <summary>
    ''' The shared fixture supplies the engine, the test data folder, frame rendering and the
    ''' draw-call count.
    ''' </summary>
    Private ReadOnly F As EngineFixture

    ''' <summary>
    ''' xUnit passes in the collection's fixture instance.
    ''' </summary>
    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>Loads a scene (with a camera) holding the actors, renders one frame; returns the console log.</summary>
    Private Function LoadScene(Name As String, ParamArray Actors() As TZActor) As String
        ' The camera is placed at (0,0,-10) facing the origin. WaitLoad runs before Frame, so the
        ' frame and the caller's assertions see finished loads, including failed ones.
        Return Logged(Sub()
                           Dim scene As New TZScene(Name)
                           Dim camera As New TZCamera(Name & "Camera")
                           scene.Add(New TZActor(Name & "CameraActor", camera))
                           camera.LookAt(New Vector3(0, 0, -10), Vector3.Zero)
                           For Each a In Actors
                               scene.Add(a)
                           Next
                           F.Engine.Load_Scene(scene, True)
                           F.Engine.WaitLoad(False, False, False, False)
                           F.Frame()
                       End Sub)
    End Function


    ''' <summary>
    ''' Checks all six extents within 0.001, and the failure message shows the actual box next to
    ''' the wanted values.
    ''' </summary>
    Private Shared Sub AssertBox(Box As Cube, MinX As Single, MinY As Single, MinZ As Single, MaxX As Single, MaxY As Single, MaxZ As Single)
        Dim got As Single() = {Box.Min.X, Box.Min.Y, Box.Min.Z, Box.Max.X, Box.Max.Y, Box.Max.Z}
        Dim want As Single() = {MinX, MinY, MinZ, MaxX, MaxY, MaxZ}
        For i As Integer = 0 To 5
            Assert.True(Math.Abs(got(i) - want(i)) < 0.001F, String.Format("box {0};{1} expected {2}", Box.Min, Box.Max, String.Join(";", want)))
        Next
    End Sub

    Private Function TempDir() As String
        ' A GUID in the name gives every call its own folder, so facts never share or overwrite
        ' files.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "MeshTests_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub Cube_Has_Asked_Sizes_And_Missing_Path_Gives_Fallback_Cube()
        Dim cube As New TZMesh("MTCube")
        ' Sizes 2, 4 and 6 give a centred box with half extents 1, 2 and 3.
        cube.Create_Cube(2, 4, 6)
        Dim missing As New TZMesh("MTMissing")
        Dim cubeActor As New TZActor("MTCubeActor", cube)
        Dim log As String = LoadScene("MTCubeScene", cubeActor, New TZActor("MTMissingActor", missing))

        Assert.Equal({True, False}, {cube.Loaded, cube.Load_Failed})
        ' One part with 4 vertices for each of the 6 faces, so 24 vertices, and 12 triangles, so
        ' 36 indices.
        Assert.Equal({1, 24, 36}, {cube.SubMesh_Count, cube(0).mVertexCount, cube(0).mIndexCount})
        Dim points As Vector3() = cube.Get_Points()
        Assert.Equal(24, points.Length)
        Assert.Equal({1.0F, 2.0F, -3.0F}, {points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Min(Function(p) p.Z)})
        ' The mesh's part becomes the actor's first child, and its box is the centred cube.
        AssertBox(cubeActor.Get_Child(0).Bounding_Box, -1, -2, -3, 1, 2, 3)
        Assert.Contains("MESH: LOAD Primitive: cube Success! (SubMesh=1 Vertex=24 Triangle=12)", log)

        ' No path: the "missing" placeholder, a 1x1x1 cube, logged as an error.
        Assert.True(missing.Loaded)
        ' The placeholder has the same 24-vertex layout, half-size 0.5.
        Assert.Equal(24, missing.Get_Points().Length)
        Assert.Equal(0.5F, missing.Get_Points().Max(Function(p) p.Y))
        Assert.Contains("ERROR: MESH: LOAD Primitive: cube Failed! No Shape", log)
    End Sub

    <Fact>
    Public Sub Model_File_Loads_One_Child_Per_Part_With_Node_Transforms()
        Dim model As New TZMesh(IO.Path.Combine(F.DataPath, "static.gltf"), "MTModel")
        Dim actor As New TZActor("MTModelActor", model)
        Dim log As String = LoadScene("MTModelScene", actor)

        Assert.Equal({True, False}, {model.Loaded, model.Load_Failed})
        ' Each part of the file becomes one child actor, named after its node.
        Assert.Equal(2, actor.Child_Count)
        Dim cubePart As TZActor = actor.Get_Child("Cube")
        Dim quadPart As TZActor = actor.Get_Child("Quad")
        ' Cube 24 + quad 4 = 28 vertices; 12 + 2 = 14 triangles, as the log line reports.
        Assert.Equal({24, 36, 4, 6}, {cubePart.GetSubMesh().mVertexCount, cubePart.GetSubMesh().mIndexCount, quadPart.GetSubMesh().mVertexCount, quadPart.GetSubMesh().mIndexCount})
        Assert.Equal(28, model.Get_Points().Length)
        ' Root at (1,2,3) turned 90 degrees about Y, read left-handed (Z negated): the cube node
        ' (-2,0,0) lands at (1,2,-5), the quad node (2,0,0), scale 2, at (1,2,-1).
        AssertBox(cubePart.Bounding_Box, 0.5F, 1.5F, -5.5F, 1.5F, 2.5F, -4.5F)
        ' The quad is scaled 2 around (1,2,-1) and turned flat in the Y plane, so it spans ±2 in X
        ' and Z.
        AssertBox(quadPart.Bounding_Box, -1, 2, -3, 3, 2, 1)
        Assert.Contains("MESH: LOAD: static.gltf Success! (SubMesh=2 Vertex=28 Triangle=14)", log)
    End Sub

    <Fact>
    Public Sub Parts_Under_Scaled_Or_Turned_Nodes_Sit_Where_The_File_Places_Them()
        ' offset.gltf: the quad (0,0,0)-(2,2,0) under a node at (5,0,0) scaled by 2 (part "A") and
        ' under a node turned 90 degrees about Z (part "B").
        Dim model As New TZMesh(IO.Path.Combine(F.DataPath, "offset.gltf"), "MTOffset")
        Dim actor As New TZActor("MTOffsetActor", model)
        LoadScene("MTOffsetScene", actor)
        ' Part A: the quad's 0..2 scaled by 2 is 0..4, then moved by 5 to 5..9 in X, and 0..4 in
        ' Y.
        AssertBox(actor.Get_Child("A").Bounding_Box, 5, 0, 0, 9, 4, 0)
        ' Part B: turning 90° about Z maps (x,y) to (-y,x), so corner (2,2) goes to (-2,2) and X
        ' spans -2..0.
        AssertBox(actor.Get_Child("B").Bounding_Box, -2, 0, 0, 0, 2, 0)
        ' The loaded mesh added to another actor places its parts the same way.
        Dim other As New TZActor("MTOffsetOther", model)
        ' The second actor is made after loading, without a further load or frame, and must get
        ' the same part positions.
        Assert.Equal(actor.Get_Child("A").Position, other.Get_Child(0).Position)
        Assert.Equal(actor.Get_Child("B").Position, other.Get_Child(1).Position)
    End Sub

    <Fact>
    Public Sub Two_Sided_File_Materials_Keep_Their_Culling_Unless_The_Game_Sets_One()
        ' offset.gltf's material is two-sided; the skinned copy is made two-sided here.
        Dim skinFile As String = IO.Path.Combine(TempDir(), "twosided.gltf")
        ' Inserts doubleSided into the Skin material's JSON. This depends on the exact text
        ' `"name": "Skin",` in the source file; without a match, Replace changes nothing.
        IO.File.WriteAllText(skinFile, IO.File.ReadAllText(IO.Path.Combine(F.DataPath, "skinned.gltf")).Replace("""name"": ""Skin"",", """name"": ""Skin"", ""doubleSided"": true,"))
        Dim path As String = IO.Path.Combine(F.DataPath, "offset.gltf")
        Dim fromFile As New TZMesh(path, "MTCullFile")
        ' A CullMode set before loading takes precedence over the file's two-sided flag.
        Dim chosen As New TZMesh(path, "MTCullSet") With {.CullMode = eCullMode.Back}
        Dim skinned As New TZSkinnedMesh(skinFile, "MTCullSkin")
        LoadScene("MTCullScene", New TZActor("MTCullA", fromFile), New TZActor("MTCullB", chosen), New TZActor("MTCullC", skinned))
        ' Two-sided file materials load with no culling, and the game-set Back survives loading.
        Assert.Equal({eCullMode.None, eCullMode.Back, eCullMode.None}, {fromFile.Material(1).CullMode, chosen.Material(1).CullMode, skinned.Material(0).CullMode})
    End Sub

    <Fact>
    Public Sub Model_File_Missing_Or_Unreadable_Fails()
        Dim dir As String = TempDir()
        Dim bad As String = IO.Path.Combine(dir, "bad.gltf")
        ' Any file that isn't valid model data takes the "Error found in the file" path.
        IO.File.WriteAllText(bad, "this is no model")
        Dim missingPath As String = IO.Path.Combine(dir, "none.gltf")
        Dim missing As New TZMesh(missingPath, "MTNone")
        Dim broken As New TZMesh(bad, "MTBad")
        Dim log As String = LoadScene("MTFailScene", New TZActor("MTNoneActor", missing), New TZActor("MTBadActor", broken))

        ' Failure still ends loading: Loaded and Load_Failed are both True, so waiting code stops
        ' waiting.
        Assert.Equal({True, True, True, True}, {missing.Loaded, missing.Load_Failed, broken.Loaded, broken.Load_Failed})
        Assert.Equal(0, missing.SubMesh_Count)
        ' A failed file keeps a part's physic shape as a pending value.
        missing.Physic_Shape_SubMesh(0) = New Physic.TZPhysic.Struct_ShapeDescription
        Assert.Equal(New Physic.TZPhysic.Struct_ShapeDescription, missing.Physic_Shape_SubMesh(0))
        ' The missing path and the unreadable file give different log messages.
        Assert.Contains("MESH: LOAD: " & missingPath & " FAILED! File not found.", log)
        Assert.Contains("MESH: LOAD: " & bad & " FAILED! Error found in the file", log)
    End Sub

    <Fact>
    Public Sub Materials_Come_From_The_File_And_Per_Part_Calls_Apply_Before_And_After_Loading()
        Dim dir As String = TempDir()
        Dim twoSided As String = IO.Path.Combine(dir, "twosided.gltf")
        IO.File.WriteAllText(twoSided, IO.File.ReadAllText(IO.Path.Combine(F.DataPath, "static.gltf")).Replace("""name"": ""Checker"",", """name"": ""Checker"", ""doubleSided"": true,"))
        Dim model As New TZMesh(IO.Path.Combine(F.DataPath, "static.gltf"), "MTMatModel")
        ' Before loading: pooled per part, applied when the parts are made.
        model.Visible(1) = False
        ' These calls come before the parts exist, so they are stored per part index and applied
        ' when the parts are made.
        model.Shadow_Cast(0) = False
        model.Material_Enable_Specular(1, True)
        ' Before loading, a part reads as not visible.
        Assert.False(model.Visible(0))
        Dim other As New TZMesh(twoSided, "MTTwoSided")
        Dim actor As New TZActor("MTMatActor", model)
        LoadScene("MTMatScene", actor, New TZActor("MTTwoSidedActor", other))

        Dim mat As ValdeNor.Texture.TZMaterial = model.Material(0)
        Assert.Equal("Checker", mat.Name)
        ' The diffuse colour, name and texture all come from the file's Checker material.
        Assert.Equal(Color.FromArgb(255, 255, 128, 64).ToArgb, mat.ColorDiffuse.ToArgb)
        Assert.Equal(eCullMode.Front, mat.CullMode)
        Assert.Equal("checker.png", mat.Texture_Diffuse.Filename)
        Assert.Equal(4, mat.Texture_Diffuse.Width)
        ' The texture's file name is kept resolved against the model's folder.
        Assert.Equal(IO.Path.Combine(F.DataPath, "checker.png"), model.Material_FromData(0).mTexture_Diffuse_Filename)
        ' A two-sided file material gets None, and a one-sided one gets Front culling.
        Assert.Equal({eCullMode.None, eCullMode.Front}, {other.Material_FromData(0).mCullMode, model.Material_FromData(0).mCullMode})
        ' The pre-load calls took effect: part 1 is hidden, part 0 casts no shadow and part 1 has
        ' specular enabled, while untouched settings keep their defaults.
        Assert.Equal({True, False, False, True, True}, {model.Visible(0), model.Visible(1), model.Shadow_Cast(0), model.Shadow_Cast(1), model(1).Material.Enable_Specular})

        ' After loading: the calls change the part's own material.
        model.Material_Texture_Diffuse(1, mat.Texture_Diffuse)
        model.Material_Enable_Normal(1, True)
        Dim red As ValdeNor.Texture.TZMaterial = model.Material(0)
        red.ColorDiffuse = Color.Red
        ' The edited colour takes effect when it is written back through the Material setter.
        model.Material(0) = red
        Assert.Same(mat.Texture_Diffuse, model(1).Material.Texture_Diffuse)
        Assert.True(model(1).Material.Enable_NormalMap)
        Assert.Equal(Color.Red.ToArgb, model(0).Material.ColorDiffuse.ToArgb)
        ' Puts the file's diffuse colour back on the parts, undoing the red set above.
        model.Material_FromData_Reset_Color()
        Assert.Equal(Color.FromArgb(255, 255, 128, 64).ToArgb, model(0).Material.ColorDiffuse.ToArgb)
        model.Visible(1) = True
        Assert.True(model(1).Visible)
    End Sub

    <Fact>
    Public Sub Visible_Parts_Are_Batched_Per_Mesh_And_Material()
        Dim cubes(2) As TZMesh
        Dim actors(2) As TZActor
        For i As Integer = 0 To 2
            cubes(i) = New TZMesh("MTDrawCube" & i)
            ' Three separate meshes of the same size and material.
            cubes(i).Create_Cube(0.75F, 0.75F, 0.75F)
            actors(i) = New TZActor("MTDrawActor" & i, cubes(i))
            actors(i).Position = New Vector3(i - 1, 0, 0)
        Next
        LoadScene("MTDrawScene", actors)
        ' Baseline draw calls with the three matching cubes drawn together.
        Dim shared3 As Integer = F.DrawCalls()
        ' Another colour is another material: one more instanced draw.
        Dim mat As ValdeNor.Texture.TZMaterial = cubes(1).Material(0)
        mat.ColorDiffuse = Color.Green
        cubes(1).Material(0) = mat
        ' A different colour gives cube 1 its own material, so it needs one more draw.
        Assert.Equal(shared3 + 1, F.DrawCalls())
        cubes(1).Visible(0) = False
        ' Hiding that cube removes its draw, and the count returns to the baseline.
        Assert.Equal(shared3, F.DrawCalls())

        ' A cloud draws its mesh once for all instances.
        Dim cloud As New TZCloudMeshs("MTCloud", cubes(0), 3)
        Dim cloudActor As New TZActor("MTCloudActor", cloud)
        Dim scene As TZScene = F.Engine.Current_Scene
        ' The cloud joins the already loaded scene, so only WaitLoad and a frame are needed.
        Logged(Sub()
                    scene.Add(cloudActor)
                    F.Engine.WaitLoad(False, False, False, False)
                    F.Frame()
                End Sub)
        cloud.Set_Meshs({New Vector3(0, 0, 0), New Vector3(10, 0, 0), New Vector3(0, 5, 0), New Vector3(99, 0, 0)}, New Vector3(2, 2, 2))
        ' All instances together add exactly one draw.
        Assert.Equal(shared3 + 1, F.DrawCalls())
        Assert.Equal(3, Field(Of Integer)(cloud, "mInstanceCount"))
        ' Drawn at scale 2: each instance's box is twice the base mesh's.
        AssertBox(cloudActor.Bounding_Box, -0.75F, -0.75F, -0.75F, 10.75F, 5.75F, 0.75F)
        ' A full instance sets its own colour and matrix; with no scale, the 0.75 cube keeps half
        ' extents 0.375.
        Dim one As New TZCloudMeshs.Struct_Instance With {.Color = New Vector3(1, 0, 0), .Mat = Matrix.Translation(New Vector3(0, 0, 4))}
        cloud.Set_Meshs({one})
        Assert.Equal(1, Field(Of Integer)(cloud, "mInstanceCount"))
        ' The actor's bounds shrink to the new set.
        F.Frame()
        ' The instance is moved to z = 4, so Z spans 4 ± 0.375.
        AssertBox(cloudActor.Bounding_Box, -0.375F, -0.375F, 3.625F, 0.375F, 0.375F, 4.375F)
    End Sub

    ''' <summary>A 2x2 TGA: 18-byte header (type, bits per pixel, descriptor) then the pixel bytes.</summary>
    Private Shared Function Tga(Type As Byte, Bits As Byte, Descriptor As Byte, ParamArray Pixels() As Byte) As Byte()
        ' Type, bits and descriptor go into the header's image-type, pixel-depth and descriptor
        ' bytes; the other header bytes are fixed, so each image is 2x2 with no ID or colour map.
        Dim header As Byte() = {0, 0, Type, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2, 0, 2, 0, Bits, Descriptor}
        Return header.Concat(Pixels).ToArray()
    End Function

    ''' <summary>The texture's pixels as ARGB, rows top down, read back from the renderer.</summary>
    Private Function Pixels(Tex As ValdeNor.Texture.TZTexture) As Integer()
        ' Maps the texture's GPU resource and reads four bytes per pixel for Width*Height pixels.
        Dim box = F.Engine.mImmediateContext.MapSubresource(Tex.Texture.ShaderResource.Resource, SlimDX.Direct3D11.MapMode.WriteDiscard, SlimDX.Direct3D11.MapFlags.None)
        Dim rgba(Tex.Width * Tex.Height * 4 - 1) As Byte
        box.Data.Read(rgba, 0, rgba.Length)
        ' The bytes are taken as R, G, B, A and reordered into FromArgb's (A, R, G, B) order.
        Return Enumerable.Range(0, Tex.Width * Tex.Height).Select(Function(i) Color.FromArgb(rgba(i * 4 + 3), rgba(i * 4), rgba(i * 4 + 1), rgba(i * 4 + 2)).ToArgb).ToArray()
    End Function

    <Fact>
    Public Sub Textures_Load_From_Image_And_Tga_Files_And_Reload_When_Changed()
        Dim dir As String = TempDir()
        Using bmp As New Bitmap(3, 5)
            bmp.Save(IO.Path.Combine(dir, "a.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        Using bmp As New Bitmap(6, 2)
            bmp.Save(IO.Path.Combine(dir, "b.jpg"), Imaging.ImageFormat.Jpeg)
        End Using
        ' Red, green, blue, white; true-colour raw from the bottom row, RLE 32-bit from the top,
        ' grey raw from the top, grey RLE from the bottom.
        Dim files As New Dictionary(Of String, Byte()) From {
            {"raw.tga", Tga(2, 24, &H0, 255, 0, 0, 255, 255, 255, 0, 0, 255, 0, 255, 0)},
            {"rle.tga", Tga(10, 32, &H28, &H2, 0, 0, 255, 255, 0, 255, 0, 255, 255, 0, 0, 255, &H80, 255, 255, 255, 255)},
            {"grey.tga", Tga(3, 8, &H20, 10, 20, 30, 40)},
            {"greyrle.tga", Tga(11, 8, &H0, &H81, 30, &H1, 10, 20)}}
        For Each entry In files
            IO.File.WriteAllBytes(IO.Path.Combine(dir, entry.Key), entry.Value)
        Next
        Dim png As String = IO.Path.Combine(dir, "c.png")
        IO.File.Copy(IO.Path.Combine(F.DataPath, "checker.png"), png)
        Dim t As New Dictionary(Of String, ValdeNor.Texture.TZTexture)
        Dim log As String = Logged(Sub()
                                        ' none.png is never written, so it tests the missing-file
                                        ' path.
                                        For Each name In {"a.bmp", "b.jpg", "c.png", "raw.tga", "rle.tga", "grey.tga", "greyrle.tga", "none.png"}
                                            t(name) = New ValdeNor.Texture.TZTexture(IO.Path.Combine(dir, name), "MT_" & name)
                                        Next
                                        F.Engine.WaitLoad(False, False, False, False)
                                        ' The pause gives a possible change report time to reach
                                        ' the captured log before it is checked.
                                        Threading.Thread.Sleep(300)
                                    End Sub)
        ' Reading a file is no change: nothing is reloaded.
        Assert.DoesNotContain("Changed", log)
        Assert.Equal({3, 5, 6, 2, 4}, {t("a.bmp").Width, t("a.bmp").Height, t("b.jpg").Width, t("b.jpg").Height, t("c.png").Width})
        ' TextureFactor is (1/width, 1/height, 1): a 4x4 image gives (0.25, 0.25, 1).
        Assert.Equal(New Vector3(0.25F, 0.25F, 1), t("c.png").TextureFactor)
        Dim rgbw As Integer() = {Color.Red.ToArgb, Color.Lime.ToArgb, Color.Blue.ToArgb, Color.White.ToArgb}
        Assert.Equal(rgbw, Pixels(t("raw.tga")))
        Assert.Equal(rgbw, Pixels(t("rle.tga")))
        Dim grey = Function(v As Integer) Color.FromArgb(v, v, v).ToArgb
        Assert.Equal({grey(10), grey(20), grey(30), grey(40)}, Pixels(t("grey.tga")))
        Assert.Equal({grey(10), grey(20), grey(30), grey(30)}, Pixels(t("greyrle.tga")))
        ' A missing file still counts as loaded, with width 0 and an error logged.
        Assert.True(t("none.png").Loaded)
        Assert.Equal(0, t("none.png").Width)
        Assert.Contains("TEXTURE: LOAD: " & IO.Path.Combine(dir, "none.png") & " FAILED! File not found.", log)

        ' A changed file is read again (moved in whole: a half-written file can't be read).
        Dim newPng As String = IO.Path.Combine(TempDir(), "c.png")
        Using bmp As New Bitmap(8, 2)
            bmp.Save(newPng, Imaging.ImageFormat.Png)
        End Using
        IO.File.Delete(png)
        IO.File.Move(newPng, png)
        ' Polls every 50 ms, for up to 10 seconds, until the reload shows the new width.
        Dim until As Date = Now.AddSeconds(10)
        While t("c.png").Width <> 8 AndAlso Now < until
            Threading.Thread.Sleep(50)
        End While
        Assert.Equal({8, 2}, {t("c.png").Width, t("c.png").Height})
        ' 8x2 gives (1/8, 1/2, 1).
        Assert.Equal(New Vector3(0.125F, 0.5F, 1), t("c.png").TextureFactor)
        For Each tex In t.Values
            tex.Dispose()
        Next
    End Sub

    <Fact>
    Public Sub Same_File_Shares_One_Counted_Resource_Released_By_The_Last_User()
        ' The manager's resource count is recorded so the fact can check growth and release
        ' relative to it.
        Dim before As Integer = ValdeNor.Manager.TZManager.Instance.Resources.Count
        Dim path As String = IO.Path.Combine(F.DataPath, "checker.png")
        Dim a As New ValdeNor.Texture.TZTexture(path, "MTShared")
        Dim b As New ValdeNor.Texture.TZTexture(path, "MTShared")
        F.Engine.WaitLoad(False, False, False, False)
        ' The same path and name give both textures one resource with a count of 2, and only one
        ' manager entry is added.
        Assert.Same(a.Texture, b.Texture)
        Assert.Equal(2, a.Texture.m_refCount)
        Assert.Equal(before + 1, ValdeNor.Manager.TZManager.Instance.Resources.Count)
        Dim resource = a.Texture
        ' Disposing one user drops the count to 1 and leaves the other loaded.
        a.Dispose()
        Assert.Equal(1, resource.m_refCount)
        Assert.True(b.Loaded)
        ' The last Dispose unloads the resource and removes it from the manager.
        b.Dispose()
        Assert.False(resource.Loaded)
        Assert.Equal(before, ValdeNor.Manager.TZManager.Instance.Resources.Count)

        Dim file As String = IO.Path.Combine(TempDir(), "shared.gltf")
        ' A fresh copy under a new path, so the data can't be shared with loads from other facts.
        IO.File.Copy(IO.Path.Combine(F.DataPath, "static.gltf"), file)
        Dim m1 As New TZMesh(file, "MTShared1")
        Dim m2 As New TZMesh(file, "MTShared2")
        LoadScene("MTSharedScene", New TZActor("MTSharedActor1", m1), New TZActor("MTSharedActor2", m2))
        Dim data = m1.mMeshData
        Assert.Same(data, m2.mMeshData)
        ' One reference for each mesh's load and one for each actor holding a mesh.
        Assert.Equal(4, data.m_refCount)
        ' Unload drops this mesh's load reference and its actor's reference: 4 - 2 = 2.
        m1.Unload()
        Assert.Equal(2, data.m_refCount)
        Assert.True(data.Loaded)
        m2.Unload()
        ' With no references left, the data is unloaded.
        Assert.Equal(0, data.m_refCount)
        Assert.False(data.Loaded)
        Dim again As New TZMesh(file, "MTShared3")
        LoadScene("MTSharedScene2", New TZActor("MTSharedActor3", again))
        ' Loading the same file after release builds new data instead of reusing the released one.
        Assert.NotSame(data, again.mMeshData)
    End Sub
End Class
