''' <summary>
''' Checks the engine's cameras and lights against one shared EngineFixture: camera moves and turns,
''' motion over time steps, projection matrices and frustum tests, which camera is active, light
''' bounds, counts, tiles and overlay text, and shadow-atlas slots. Each test builds its own scene
''' through Start and then calls F.Frame. Reads that must happen during a frame, such as
''' Camera_Active (which the tests expect to be Nothing between frames), are made in the callback
''' given to F.Frame and asserted afterwards. Engine-wide settings a test changes are reset in
''' Finally blocks, so a failed assertion does not leave them changed for later tests in the
''' collection.
''' </summary>
<Collection("Engine")>
Public Class CameraLightTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>Loads a scene of a camera and the given actors; returns the camera.</summary>
    Private Function Start(Name As String, ParamArray Actors() As TZActor) As TZCamera
        ' Every object name in these tests starts with the scene's name, so no two tests give the
        ' same name; the camera gets an actor of its own.
        Dim scene As New TZScene(Name)
        Dim cam As New TZCamera(Name & "_Cam")
        scene.Add(New TZActor(Name & "_CamActor", cam))
        For Each a As TZActor In Actors
            scene.Add(a)
        Next
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        Return cam
    End Function


    Private Shared Sub Near(Expected As Vector3, Actual As Vector3)
        ' Compares by the length of the difference, so the 0.001 tolerance covers all three
        ' components together, not each one; on failure the message shows both vectors.
        Assert.True((Expected - Actual).Length < 0.001F, Expected.ToString() & " <> " & Actual.ToString())
    End Sub

    Private Shared Function V(X As Single, Y As Single, Z As Single) As Vector3
        Return New Vector3(X, Y, Z)
    End Function

    Private Shared Function Rad(Degrees As Single) As Single
        ' Worked in Double and narrowed to Single, so Rad(90) is about 1.5707964.
        Return CSng(Degrees * Math.PI / 180)
    End Function

    <Fact>
    Public Sub Camera_Control_Moves_And_Turns_The_Actor()
        Dim cam As TZCamera = Start("CL_Ctl")
        Dim actor As TZActor = cam.mActor
        F.Frame()

        ' Looking from (0, 0, -5) at the origin faces +Z, so for the moves below the camera's
        ' right, up and forward line up with world X, Y and Z.
        cam.LookAt(V(0, 0, -5), Vector3.Zero)
        Near(V(0, 0, -5), actor.Position)
        Near(V(0, 0, 1), actor.Direction)
        ' First person: right, world up, horizontal forward.
        cam.Move(1, 2, 3)
        ' Facing +Z, Move(1, 2, 3) adds straight to (0, 0, -5), giving (1, 2, -2).
        Near(V(1, 2, -2), actor.Position)
        ' Each axis of the direction is scaled by its own speed: (1, 0, 1) * (2, 3, 4) = (2, 0,
        ' 4), so (1, 2, -2) becomes (3, 2, 2).
        cam.Move(V(1, 0, 1), V(2, 3, 4))
        Near(V(3, 2, 2), actor.Position)
        ' Here one scalar scales the whole direction: (0, 1, 0) * 2 lifts Y from 2 to 4.
        cam.Move(V(0, 1, 0), 2.0F)
        Near(V(3, 4, 2), actor.Position)

        ' A yaw of +90 turns +Z to +X; the left-handed right of a camera facing +X with +Y up is
        ' -Z.
        cam.Rotate(90, 0, 0)
        Near(V(1, 0, 0), actor.Direction)
        Near(V(0, 0, -1), cam.Right)
        ' A pitch of +30 tips the view down: the facing becomes (cos 30, -sin 30, 0) and Up leans
        ' forward to (sin 30, cos 30, 0).
        cam.Rotate(0, 30, 0)
        Near(V(0.8660254F, -0.5F, 0), cam.Direction)
        Near(V(0.5F, 0.8660254F, 0), cam.Up)
        ' LookAt seeds the pitch (45 here); the lock trims the step at 60.
        cam.Pitch_Lock = 60
        cam.LookAt(V(0, 0, 0), V(0, 1, 1))
        ' The start is 45 up and -30 asks for 75, which the lock stops at 60. Only 15 of the 30
        ' degrees apply, leaving the facing at (0, sin 60, cos 60).
        cam.Rotate(0, -30, 0)
        Near(V(0, CSng(Math.Sin(Rad(60))), 0.5F), cam.Direction)
        cam.LookAt(V(0, 0, 0), V(1, 0, 0))
        ' One call is expected to apply only 9 of the 30 degrees. From +X a positive yaw swings
        ' toward -Z, giving (cos 9, 0, -sin 9).
        cam.Rotate_Smoothly(30, 0, 0)
        Near(V(CSng(Math.Cos(Rad(9))), 0, -CSng(Math.Sin(Rad(9)))), actor.Direction)

        ' Flight rolls; back to first person relevels and keeps the facing.
        cam.LookAt(V(0, 0, 0), V(0, 0, 1))
        cam.Set_Mode(eCameraMode.Flight)
        ' A roll of 30 in flight tips Axis_X out of the horizontal by sin 30 = 0.5; the sign of
        ' that tilt is not checked.
        cam.Rotate(0, 0, 30)
        Assert.Equal(0.5, Math.Abs(cam.Axis_X.Y), 3)
        cam.Set_Mode(eCameraMode.First_Person)
        Near(V(1, 0, 0), cam.Axis_X)
        Near(V(0, 0, 1), actor.Direction)

        ' Set_Orientation turns the direction in both modes.
        Dim quarter As Quaternion = Quaternion.RotationAxis(V(0, 1, 0), Rad(-90))
        cam.Set_Orientation(quarter)
        Near(V(1, 0, 0), actor.Direction)
        cam.Set_Mode(eCameraMode.Flight)
        cam.Set_Orientation(Quaternion.Identity)
        Near(V(0, 0, 1), cam.Direction)
    End Sub

    <Fact>
    Public Sub Camera_Motion_Accelerates_Clamps_And_Moves_Over_A_Time_Step()
        Dim cam As TZCamera = Start("CL_Mot")
        Dim actor As TZActor = cam.mActor
        F.Frame()
        cam.LookAt(V(0, 0, 0), V(0, 0, 1))

        ' Acceleration 4 on every axis with a speed cap of 1.5. One 0.25 step toward +Z raises the
        ' Z speed from 0 to 4 * 0.25 = 1.
        cam.Set_Acceleration(4, 4, 4)
        cam.Set_Velocity(1.5F, 1.5F, 1.5F)
        cam.Update_Velocity(V(0, 0, 1), 0.25F)
        Assert.Equal(1.0F, cam.m_currentVelocity.Z, 4)
        ' This step adds -1 on X and +1 on Z; Z would reach 2 but is held at the 1.5 cap.
        cam.Update_Velocity(V(-1, 0, 1), 0.25F)
        Near(V(-1, 0, 1.5F), cam.m_currentVelocity)

        ' s = v*t + a*t^2/2 along the camera's own axes: 2*0.5 + 0.5*4*0.25 = 1.5.
        cam.Set_Acceleration(V(0, 0, 4))
        cam.Set_Velocity(V(0, 0, 2))
        cam.Set_CurrentVelocity(V(0, 0, 2))
        cam.Update_Position(V(0, 0, 1), 0.5F)
        Near(V(0, 0, 1.5F), actor.Position)
        ' 2 + 4 * 0.5 = 4 is held at the cap of 2 set just above.
        Assert.Equal(2.0F, cam.m_currentVelocity.Z, 4)

        ' A residual velocity on an idle axis does not move the camera.
        cam.Set_CurrentVelocity(0.0000001F, 0, 0)
        cam.Update_Position(Vector3.Zero, 0.5F)
        Near(V(0, 0, 1.5F), actor.Position)

        ' Released input: the camera slows down (0.22 + 0.18 + 0.14 + 0.1 + 0.06) and stops.
        cam.Set_CurrentVelocity(0, 0, 2)
        ' With no input the Z speed falls by 4 * 0.1 = 0.4 per step (2, 1.6, 1.2, 0.8, 0.4, 0).
        ' Each listed distance is v * 0.1 + 4 * 0.1^2 / 2. So 1.5 + 0.7 = 2.2, and the remaining
        ' 35 steps add nothing.
        For n As Integer = 1 To 40
            cam.Update_Position(Vector3.Zero, 0.1F)
        Next
        Near(V(0, 0, 2.2F), actor.Position)
        Assert.Equal(0.0F, cam.m_currentVelocity.Z, 5)
    End Sub

    <Fact>
    Public Sub Projection_Perspective_Orthographic_And_Frustum()
        Dim cam As TZCamera = Start("CL_Proj")
        cam.LookAt(V(0, 0, 0), V(0, 0, 1))
        ' Fov in degrees: 90 gives M22 = 1 / tan 45 = 1 below.
        cam.Perspective(90, 2, 1, 10)

        ' Automatic aspect: the viewport's 640x480, not the stored 2.
        Dim p As Matrix = cam.Matrix_Projection
        Assert.Equal(1.0F, p.M22, 4)
        ' M11 = M22 / aspect, with the viewport's 640 / 480 = 4/3 in place of the stored 2: 1 /
        ' (4/3) = 0.75.
        Assert.Equal(0.75F, p.M11, 4)
        Dim visible(3) As Boolean
        ' z = 5 lies inside. z = -5 is behind the eye and z = 20 is past the far plane at 10. At z
        ' = 5 the half-width is 5 * 4/3 = 6.67, so a sphere at x = 9 with radius 0.5 is outside.
        F.Frame(Sub()
                    visible(0) = cam.Frustrum.Sphere_Visible(V(0, 0, 5), 0.5F)
                    visible(1) = cam.Frustrum.Sphere_Visible(V(0, 0, -5), 0.5F)
                    visible(2) = cam.Frustrum.Sphere_Visible(V(0, 0, 20), 0.5F)
                    visible(3) = cam.Frustrum.Sphere_Visible(V(9, 0, 5), 0.5F)
                End Sub)
        Assert.Equal({True, False, False, False}, visible)
        ' Corner 0 is near, left, bottom: at z = 1 the half-height is tan 45 = 1 and the
        ' half-width is 4/3.
        Near(V(-4 / 3.0F, -1, 1), cam.FrustumPoints()(0))

        cam.AutoAspect = False
        cam.Aspect = 1
        Dim center As Vector3
        ' With aspect 1 the near corners sit at ±1 on z = 1 and the far ones at ±10 on z = 10.
        ' Corner 6 is far right top, and the center lies midway in depth: (1 + 10) / 2 = 5.5.
        Dim corners() As Vector3 = cam.FrustumPoints(center)
        Near(V(-1, -1, 1), corners(0))
        Near(V(10, 10, 10), corners(6))
        Near(V(0, 0, 5.5F), center)

        ' Values derived back from a given matrix.
        cam.Matrix_Projection = Matrix.PerspectiveFovLH(Rad(60), 1.5F, 0.5F, 200)
        Assert.Equal(60.0F, cam.Fov, 2)
        Assert.Equal(1.5F, cam.Aspect, 3)
        Assert.Equal(200.0F, cam.ZFar, 1)
        Assert.Equal(0.5F, cam.ZNear, 2)

        ' Plan(1, 11) is expected to give near 1 and far 11, so M33 = 1 / (11 - 1) = 0.1. At zoom
        ' 0.5 the 640-pixel width spans 320 units, so M11 = 2 / 320.
        cam.Plan(1, 11)
        cam.Orthographic_Zoom = 0.5F
        cam.Projection_Mode = eCameraProjection.Orthographic
        p = cam.Matrix_Projection
        Assert.Equal(2.0F / 320, p.M11, 5)
        Assert.Equal(0.1F, p.M33, 5)
        ' Between frames too; the 320x240 span, widened by the corners' 10% margin.
        Near(V(-176, -132, 0.5F), cam.FrustumPoints()(0))
        ' For the corner above, half of 320 x 240 is 160 x 120, and the 10% margin gives 176 x
        ' 132. Passing a size builds for that size instead: 100 wide at zoom 0.5 spans 50 units,
        ' so M11 = 2 / 50.
        Assert.Equal(2.0F / 50, cam.Matrix_Projection(100, 60).M11, 5)
    End Sub

    <Fact>
    Public Sub Active_Forced_And_Debug_Camera()
        Dim cam As TZCamera = Start("CL_Act")
        Dim other As New TZCamera("CL_Act_Other")
        Dim otherActor As New TZActor("CL_Act_OtherActor", other) With {.Position = V(0, 5, 0)}
        cam.LookAt(V(1, 2, 3), V(1, 2, 10))

        Dim seen(2) As TZCamera
        ' Read inside the frame, since the next line expects Camera_Active to be Nothing between
        ' frames.
        F.Frame(Sub() seen(0) = F.Engine.Camera_Active)
        Assert.Same(cam, seen(0))
        Assert.Null(F.Engine.Camera_Active)
        Assert.Equal(cam.Matrix_View * cam.Matrix_Projection, cam.VIEWPROJECTION)

        ' A forced camera becomes the active one for that frame even though its actor was never
        ' added to a scene, and its VIEWPROJECTION is built too.
        F.Frame(Sub()
                    F.Engine.Camera_Update_Forced(other)
                    seen(1) = F.Engine.Camera_Active
                End Sub)
        Assert.Same(other, seen(1))
        Assert.Equal(other.Matrix_View * other.Matrix_Projection, other.VIEWPROJECTION)

        ' The debug camera takes over Camera_Active and starts at the position of the camera it
        ' was enabled for, (1, 2, 3); Finally switches it off again.
        Try
            F.Engine.Camera_Debug_Enable(cam) = True
            F.Frame(Sub() seen(2) = F.Engine.Camera_Active)
            Assert.Same(F.Engine.Camera_Debug, seen(2))
            Near(V(1, 2, 3), F.Engine.Camera_Debug.Position)
        Finally
            F.Engine.Camera_Debug_Enable(cam) = False
        End Try
        F.Frame(Sub() seen(2) = F.Engine.Camera_Active)
        Assert.Same(cam, seen(2))
    End Sub

    <Fact>
    Public Sub Only_The_Scene_Camera_Is_Active_And_Looks_Where_Its_Actor_Faces()
        Dim other As New TZCamera("CL_Two_Other")
        ' Rotation (0, 90, 0) is a yaw of 90, which the check further down expects to face +X.
        Dim otherActor As New TZActor("CL_Two_OtherActor", other) With {.Rotation = V(0, 90, 0)}
        Dim cam As TZCamera = Start("CL_Two", otherActor)
        Dim seen As New List(Of TZCamera)
        F.Frame()
        ' The scene camera is switched to each one in turn and then back; in each of three frames
        ' Camera_Active must be that camera.
        For Each main As TZCamera In {cam, other, cam}
            main.mActor.Scene.Set_Camera(main.mActor)
            seen.Clear()
            For n As Integer = 1 To 3
                F.Frame(Sub() seen.Add(F.Engine.Camera_Active))
            Next
            Assert.All(seen, Sub(c) Assert.Same(main, c))
        Next
        Near(V(1, 0, 0), other.Direction)
        Try
            ' The debug camera starts with the direction of the camera it was enabled for.
            F.Engine.Camera_Debug_Enable(other) = True
            F.Frame()
            Near(V(1, 0, 0), F.Engine.Camera_Debug.Direction)
        Finally
            F.Engine.Camera_Debug_Enable(other) = False
        End Try
        ' Setting RotationQ is expected to change the view matrix at once, with no frame in
        ' between.
        otherActor.RotationQ = Quaternion.RotationAxis(V(0, 1, 0), Rad(-90))
        Assert.Equal(-1.0F, other.Matrix_View.M13, 4)
    End Sub

    <Fact>
    Public Sub Light_Bounds_Reach_The_Range()
        Dim cube As New TZMesh("CL_LB_Cube")
        cube.Create_Cube(1, 1, 1)
        Dim point As New TZLight("CL_LB_Point") With {.Range = 20}
        Dim spot As New TZActor("CL_LB_SpotActor", New TZLight("CL_LB_Spot") With {.Type = eLight_Type.Spot, .Range = 30}) With {.Position = V(-3, 0, 0), .Direction = V(1, 0, 0)}
        Dim cam As TZCamera = Start("CL_LB", New TZActor("CL_LB_CubeActor", cube) With {.Position = V(0, 0, 5)},
             New TZActor("CL_LB_PointActor", point) With {.Position = V(0, 0, -19)}, spot)
        cam.LookAt(V(0, 0, 0), V(0, 0, 1))
        Dim count As Integer
        ' The light count is read inside each of two frames, and the second frame's value is the
        ' one asserted.
        For n As Integer = 1 To 2
            F.Frame(Sub() count = Field(Of Integer)(F.Engine, "mLightCount"))
        Next
        ' The point light 19 behind the eye reaches 1 into the view.
        Assert.Equal(2, count)
        ' A spot's bounding sphere is centered halfway along its range from the light: -3 + 30 / 2
        ' = 12 on X.
        Near(V(12, 0, 0), spot.Bounding_Sphere.Center)
    End Sub

    <Fact>
    Public Sub Lights_Are_Counted_Tiled_And_Shown()
        Dim cube As New TZMesh("CL_Lit_Cube")
        cube.Create_Cube(1, 1, 1)
        Dim point As New TZLight("CL_Lit_Point") With {.Range = 20}
        Dim spot As New TZLight("CL_Lit_Spot")
        ' The arguments are read back below: Lime and Blue become diffuse (0, 1, 0) and specular
        ' (0, 0, 1), with range 30, intensity 3, inner cone 20 and outer cone 40 in degrees, and
        ' falloff 0.5; the True is not checked.
        spot.Set_Light(eLight_Type.Spot, Color.Lime, Color.Blue, 30, 3, True, 20, 40, 0.5F)
        Dim cam As TZCamera = Start("CL_Lit", New TZActor("CL_Lit_CubeActor", cube),
             New TZActor("CL_Lit_PointActor", point) With {.Position = V(1, 1, 2)},
             New TZActor("CL_Lit_SpotActor", spot) With {.Position = V(0, 2, 1)},
             New TZActor("CL_Lit_SunActor", New TZLight("CL_Lit_Sun") With {.Type = eLight_Type.Directional}),
             New TZActor("CL_Lit_OffActor", New TZLight("CL_Lit_Off") With {.Enable = False}))
        cam.LookAt(V(0, 0, -5), Vector3.Zero)

        ' What the light engine uploads: colours as vectors, cone angles in radians.
        spot.OuterConeAngle = Rad(50)
        ' Position (0, 2, 1) comes from the light's actor. InnerConeAngle is in radians, while
        ' OuterConeAngleD reads back the 50 degrees set through the radian OuterConeAngle.
        Dim data = spot.DataLight
        Assert.Equal(eLight_Type.Spot, data.mType)
        Assert.Equal({V(0, 1, 0), V(0, 0, 1), V(0, 2, 1)}, {data.Diffuse, data.Specular, data.Position})
        Assert.Equal({30.0F, 3.0F, 0.5F}, {data.Range, data.Intensity, data.Falloff})
        Assert.Equal(Rad(20), data.InnerConeAngle, 4)
        Assert.Equal(50.0F, spot.OuterConeAngleD, 3)

        Dim counts() As Integer = Nothing
        Dim overlay As String = Nothing
        Try
            ' The overlay flags stay on for three frames so mTextFps holds the overlay text;
            ' Finally turns them off for the other tests.
            F.Engine.Show_Fps = True
            F.Engine.Show_Data = True
            For n As Integer = 1 To 3
                F.Frame(Sub() counts = {Field(Of Integer)(F.Engine, "mLightCount"), Field(Of Integer)(F.Engine, "mShadowsCount")})
            Next
            overlay = Field(Of String)(F.Engine, "mTextFps")
        Finally
            F.Engine.Show_Fps = False
            F.Engine.Show_Data = False
        End Try
        ' Three enabled lights, none casting shadows.
        Assert.Equal({3, 0}, counts)
        Dim lights = ValdeNor.Manager.TZManager.Instance.LightEngine
        ' At 640 x 480 with 32-pixel tiles, 640 / 32 = 20 and 480 / 32 = 15. The same size gives
        ' 25 x 12 at 800 x 400 below, with 12.5 rounded down.
        Assert.Equal({20, 15}, {lights.Tile_Count_X(0), lights.Tile_Count_Y(0)})
        ' The overlay puts the colour label between each number and its word, so the expected text
        ' is built the same way.
        Dim label As String = Field(Of String)(Field(Of Object)(F.Engine, "mTextData_Color"), "Label")
        Assert.Contains("3" & label & " lights", overlay)
        Assert.Contains("20x15" & label & " tiles", overlay)

        ' A registered light changing type moves to the detector of the new type.
        Assert.Equal(eMovingDetectorType.Point, point.mMovingType)
        ' The detector is expected to switch at once, with no frame in between.
        point.Type = eLight_Type.Spot
        Assert.Equal(eMovingDetectorType.Cone, point.mMovingType)
        ' Two directional lights rank equal, so a list holding them sorts.
        Dim sun As TZLight = CType(F.Engine.Current_Scene.Get_Actor("CL_Lit_SunActor").Get_Component(eComponentType.Light), TZLight)
        Dim sun2 As New TZLight("CL_Lit_Sun2") With {.Type = eLight_Type.Directional}
        Assert.Equal({0, 0}, {sun.CompareTo(sun), sun.CompareTo(sun2)})
        ' By now point has been turned into a spot light, and the sort expects it ahead of both
        ' directional lights.
        Dim sorted As New List(Of TZLight) From {sun, sun2, point}
        sorted.Sort()
        Assert.Same(point, sorted(0))

        ' The tiles and the automatic aspect follow the window's new size.
        Try
            ' After the resize the automatic aspect becomes 800 / 400 = 2, so M11 = M22 / 2.
            ' Finally restores 640 x 480, which the other tests' numbers assume.
            F.Form.ClientSize = New Size(800, 400)
            F.Engine.Resize_CurrentWindow()
            F.Frame()
            Assert.Equal({25, 12}, {lights.Tile_Count_X(0), lights.Tile_Count_Y(0)})
            Assert.Equal(cam.Matrix_Projection.M22 / 2, cam.Matrix_Projection.M11, 4)
        Finally
            F.Form.ClientSize = New Size(640, 480)
            F.Engine.Resize_CurrentWindow()
            F.Frame()
        End Try
    End Sub

    <Fact>
    Public Sub Shadow_Casting_Lights_Get_Atlas_Slots_And_Free_Them()
        Dim atlas = ValdeNor.Manager.TZManager.Instance.ShadowEngine
        Dim free As Func(Of Integer) = Function() Field(Of List(Of Integer))(atlas, "mFreeSlot").Count
        ' Every slot is freed first, so total is the whole atlas: 8192 / Shadow_Resolution tiles
        ' across, times the tile rows.
        F.Engine.Free_Shadow()
        Dim total As Integer = free()
        Assert.Equal(CSng(8192 / F.Engine.Shadow_Resolution), atlas.Shadow_Tile_Max.X)
        Assert.Equal(CInt(atlas.Shadow_Tile_Max.X * atlas.Shadow_Tile_Max.Y), total)

        Dim cube As New TZMesh("CL_Sh_Cube")
        cube.Create_Cube(1, 1, 1)
        Dim point As New TZLight("CL_Sh_Point") With {.Range = 2, .Shadow_Enable = True}
        Dim spot As New TZLight("CL_Sh_Spot") With {.Type = eLight_Type.Spot, .Range = 10, .Shadow_Enable = True}
        Dim far As New TZLight("CL_Sh_Far") With {.Range = 10, .Shadow_Enable = True} ' out of Shadow_Distance_Max
        Dim cam As TZCamera = Start("CL_Sh", New TZActor("CL_Sh_CubeActor", cube),
             New TZActor("CL_Sh_PointActor", point) With {.Position = V(1, 1, 2)},
             New TZActor("CL_Sh_SpotActor", spot) With {.Position = V(0, 2, -2), .Direction = V(0, 0, 1)},
             New TZActor("CL_Sh_FarActor", far) With {.Position = V(0, 0, 500)})
        cam.LookAt(V(0, 0, -5), Vector3.Zero)

        Dim counts(1) As Integer
        ' Over three frames the last shadow count and the largest update count are kept; the far
        ' light at z = 500 is not expected among the casters.
        For n As Integer = 1 To 3
            F.Frame(Sub()
                        counts(0) = Field(Of Integer)(F.Engine, "mShadowsCount")
                        counts(1) = Math.Max(counts(1), Field(Of Integer)(F.Engine, "mShadowsUpdate"))
                    End Sub)
        Next
        Assert.Equal(2, counts(0))
        Assert.True(counts(1) > 0)
        ' The point light holds six distinct slots and the spot one, so seven leave the free list
        ' and all seven shadow IDs differ.
        Assert.Equal(6, point.ShadowSlotID.Where(Function(i) i >= 0).Distinct().Count())
        Assert.True(spot.ShadowSlotID(0) >= 0)
        Assert.Equal(-1, far.ShadowSlotID(0))
        Assert.Equal(total - 7, free())
        Dim ids = point.LightShadowID
        Assert.Equal(7, {ids.ID_0, ids.ID_1, ids.ID_2, ids.ID_3, ids.ID_4, ids.ID_5, spot.LightShadowID.ID_0}.Distinct().Count())

        ' Shadow_Free returns the point light's six slots at once, and the next frame takes six
        ' again.
        point.Shadow_Free()
        Assert.Equal(total - 1, free())
        F.Frame()
        Assert.Equal(total - 7, free())

        Try
            ' With a limit of 1 the point light is marked too far and loses its slots within one
            ' frame. The test expects the spot to keep its one slot, leaving total - 1 free.
            ' Finally puts the limit back to 50.
            F.Engine.Shadow_Distance_Max = 1
            F.Frame()
            Assert.True(point.mShadow_TooFar)
            Assert.Equal(-1, point.ShadowSlotID(0))
            Assert.Equal(total - 1, free())
        Finally
            F.Engine.Shadow_Distance_Max = 50
        End Try
        Dim spotSlot As Integer = spot.ShadowSlotID(0)
        ' Turning a light's shadow off frees its slot immediately: the slot goes back to the free
        ' list, and -1 is not added to it.
        spot.Shadow_Enable = False
        Assert.Equal(-1, spot.ShadowSlotID(0))
        Assert.Contains(spotSlot, Field(Of List(Of Integer))(atlas, "mFreeSlot"))
        Assert.DoesNotContain(-1, Field(Of List(Of Integer))(atlas, "mFreeSlot"))
        ' Free_Shadow leaves every slot free again for later tests.
        F.Engine.Free_Shadow()
        Assert.Equal(total, free())
    End Sub
End Class
