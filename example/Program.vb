' Starts the engine in a window, renders a small scene until the window closes (or for the
' number of frames given by --frames N), prints the last figures and disposes the engine.
Module Program

    Sub Main(args As String())
        ' -1 means no limit: the loop test maxFrames < 0 then keeps rendering until the window
        ' closes.
        Dim maxFrames As Integer = -1
        Dim i As Integer = Array.IndexOf(args, "--frames")
        ' The count must follow the flag, so a trailing "--frames" is ignored; "--frames 100" sets
        ' maxFrames to 100, and CInt fails on a value that is not a number.
        If i >= 0 AndAlso i + 1 < args.Length Then maxFrames = CInt(args(i + 1))

        Dim form As New Form With {.Text = "ValdeNor example", .ClientSize = New Size(800, 600)}
        Dim engine As TZEngine = TZEngine.Instance()
        engine.Init(form.Handle)
        ' Relative file names such as "static.gltf" are searched for in the Data folder beside the
        ' executable.
        engine.Add_MediaPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))

        Dim scene As New TZScene("Example")
        Dim camera As New TZCamera("Camera")
        Dim cameraActor As New TZActor("CameraActor", camera)
        scene.Add(cameraActor)
        camera.LookAt(New Vector3(0, 3, -8), Vector3.Zero)

        Dim light As New TZLight("Light")
        light.Set_Light(eLight_Type.Point, Color.White, Color.White, 50, 1, True, 30, 45, 1)
        scene.Add(New TZActor("LightActor", light) With {.Position = New Vector3(0, 5, -3)})

        Dim cube As New TZMesh("Cube")
        cube.Create_Cube(1, 1, 1)
        scene.Add(New TZActor("CubeActor", cube) With {.Position = New Vector3(-2, 0, 0)})
        scene.Add(New TZActor("ModelActor", New TZMesh("static.gltf", "Model")) With {.Position = New Vector3(2, 0, 0)})

        engine.Load_Scene(scene)
        engine.WaitLoad(False, False, False, False)

        Dim frames As Integer = 0
        While Not form.IsDisposed AndAlso form.Visible AndAlso (maxFrames < 0 OrElse frames < maxFrames)
            ' Pumps the window messages so that closing the form can dispose it and end the loop.
            Application.DoEvents()
            engine.Render_Begin(Color.CornflowerBlue)
            engine.Render()
            engine.Text_Write("Hello from ValdeNor", New Vector2(10, 10), Color.White, 0.5)
            engine.Render_End()
            ' With --frames 3 the loop stops after its third pass, so frames then prints 3.
            frames += 1
        End While

        Console.WriteLine("Frames: " & frames)
        Console.WriteLine("Frame rate: " & engine.FramePerSecond)
        engine.Dispose()
    End Sub

End Module
