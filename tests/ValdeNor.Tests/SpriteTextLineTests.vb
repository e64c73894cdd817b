''' <summary>
''' Tests in the shared "Engine" xUnit collection that drive the sprite, sprite-sheet, tile-map,
''' text, line, grid and cloud-point code through a live engine and check what each one queues. Each
''' test builds its scene with Load, runs frames through the fixture's Frame, and reads internal
''' state by member name through Field. Staged and Count read a sprite's raw instance buffer and
''' queue count, so tests either look before a frame consumes the queue or look inside the frame's
''' callback. Because the fixture is shared, tests put engine toggles back in Finally blocks so that
''' later tests start from the same settings.
''' </summary>
<Collection("Engine")>
Public Class SpriteTextLineTests
    ''' <summary>
    ''' Fixture injected by xUnit. It is shared by every class in the "Engine" collection, and xUnit
    ''' does not run those classes in parallel with each other.
    ''' </summary>
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub


    ' Instance Index of a sprite queue: colour 0-3, source 4-7, destination 8-11, depth 12, matrix 13-28.
    Private Shared Function Staged(Sprite As Graphics.TZSprite, Index As Integer) As Single()
        ' Reads the unmanaged memory behind the instance stream, so the stream's current position
        ' does not matter. The per-instance stride is the stream length divided by the queue
        ' capacity, and the 29 singles are copied from Index × stride bytes past the start. Index
        ' must stay below MaxInstanceCount.
        Dim data As SlimDX.DataStream = Field(Of SlimDX.DataStream)(Sprite, "InstanceData")
        Dim size As Integer = CInt(data.Length \ Field(Of Integer)(Sprite, "MaxInstanceCount"))
        Dim values(28) As Single
        Runtime.InteropServices.Marshal.Copy(New IntPtr(data.DataPointer.ToInt64 + CLng(Index) * size), values, 0, 29)
        Return values
    End Function

    Private Shared Function Count(Sprite As Graphics.TZSprite) As Integer
        ' Number of instances queued since the last clearing render.
        Return Field(Of Integer)(Sprite, "mInstanceFrameCount")
    End Function

    Private Sub Load(Name As String, ParamArray Actors() As TZActor)
        Dim scene As New TZScene(Name)
        Dim camera As New TZCamera(Name & "Camera")
        scene.Add(New TZActor(Name & "CameraActor", camera))
        ' Places the camera on the -Z axis looking at the origin before the scene loads, and
        ' WaitLoad blocks until loading ends.
        camera.LookAt(New Vector3(0, 0, -100), Vector3.Zero)
        For Each a As TZActor In Actors
            scene.Add(a)
        Next
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
    End Sub

    Private Shared Sub Same(Actual As Single(), Start As Integer, ParamArray Expected() As Single)
        ' Checks only the values given, starting at Start, to 3 decimals. For example, Start 8
        ' with one value checks the destination X and nothing else.
        For i As Integer = 0 To Expected.Length - 1
            Assert.Equal(Expected(i), Actual(Start + i), 3)
        Next
    End Sub

    <Fact>
    Public Sub Sprites_Stage_Instances_Grow_Their_Queue_And_The_Batch_Draws_Them_In_Order()
        Load("SpriteScene")
        ' Capacity 2, so the seven queued instances below force the queue to grow more than once.
        Dim sprite As New Graphics.TZSprite(2)
        For n As Integer = 0 To 4
            sprite.Draw(New Vector4(n, 0, 1, 1), New Vector4(10 * n, 5, 8, 4), Color.Red)
        Next
        sprite.DrawLine(Vector4.Zero, New Vector2(10, 10), New Vector2(30, 10), 4, Color.Blue, 0.5F)
        sprite.Draw(Vector4.Zero, New Vector2(3, 4), New Vector2(3, 14), New Vector2(-2, 14), New Vector2(-2, 4), Color.Blue)
        ' Growing past the first capacity keeps what was queued.
        Assert.Equal(7, Count(sprite))
        ' The four-corner quad is staged at its first corner (3,4), with sides of 10 (first to
        ' second corner) and 5 (second to third). Slot 12 holds 1, as it does for every call here
        ' that passes no depth.
        Same(Staged(sprite, 6), 8, 3, 4, 10, 5, 1)
        For n As Integer = 0 To 4
            ' Red is staged as (1,0,0,1), followed by the source rectangle (n,0,1,1) and the
            ' destination (10n,5,8,4), in draw order after the growth.
            Same(Staged(sprite, n), 0, 1, 0, 0, 1, n, 0, 1, 1, 10 * n, 5, 8, 4, 1)
        Next
        Same(Staged(sprite, 5), 0, 0, 0, 1, 1)
        ' The line from (10,10) to (30,10) is staged with a zero destination origin, length 30 -
        ' 10 = 20, thickness 4, and depth 0.5 in slot 12.
        Same(Staged(sprite, 5), 8, 0, 0, 20, 4, 0.5F)

        ' Actor sprites draw first, farthest Z first; screen sprites follow in the order queued.
        Dim screen1 As New Graphics.TZSprite(1), screen2 As New Graphics.TZSprite(1)
        Dim near As New Graphics.TZSprite(1), far As New Graphics.TZSprite(1)
        Dim nearActor As New TZActor("SpriteNear") With {.Position = New Vector3(0, 0, 1)}
        Dim farActor As New TZActor("SpriteFar") With {.Position = New Vector3(0, 0, 9)}
        Dim white As Texture.TZTexture = Manager.TZManager.Instance.mTextures.Texture_White
        For Each s As Graphics.TZSprite In {screen1, near, far, screen2}
            s.Draw(Vector4.Zero, New Vector4(0, 0, 1, 1), Color.White)
        Next
        screen1.Render(white)
        near.Render(white, nearActor, True, True, True, 0)
        far.Render(white, farActor, True, True, True, 0)
        screen2.Render(white)
        ' screen2 is rendered twice, but the sorted list below holds only four entries, so the
        ' second call adds no second entry.
        screen2.Render(white, False)
        Dim batch As Object = Manager.TZManager.Instance.mSprites
        Dim list As Object = Field(batch, "mListSprites")
        ' Calls the list's parameterless Sort through reflection, so the order can be read before
        ' the frame consumes the list.
        list.GetType().GetMethod("Sort", Type.EmptyTypes).Invoke(list, Nothing)
        Dim order As New List(Of Graphics.TZSprite)
        For Each item As Object In CType(list, IEnumerable)
            order.Add(CType(item.GetType().GetField("Sprite").GetValue(item), Graphics.TZSprite))
        Next
        ' The actor at Z 9 sorts before the one at Z 1. The screen sprites follow in the order
        ' Render was first called.
        Assert.Equal(New Graphics.TZSprite() {far, near, screen1, screen2}, order.ToArray)
        sprite.Render(white)
        F.Frame()
        For Each s As Graphics.TZSprite In {sprite, screen1, near, far, screen2}
            ' Render with its default clearing empties every queue once the frame draws it.
            Assert.Equal(0, Count(s))
        Next

        ' A scissor area sets slot 0 until Area_End empties it.
        Dim scissor As Func(Of Rectangle) = Function() Field(Of Rectangle())(Manager.TZManager.Instance.mStates, "mScissorRectangle")(0)
        sprite.Area_Begin(New Vector4(10, 20, 30, 40))
        Assert.Equal(New Rectangle(10, 20, 30, 40), scissor())
        sprite.Area_End()
        Assert.Equal(Rectangle.Empty, scissor())

        ' Drawn without clearing, the queue keeps its instance and the next Draw goes after it.
        sprite.Draw(New Vector4(1, 0, 1, 1), New Vector4(0, 0, 8, 4), Color.Red)
        ' False keeps the instance queued across the frame.
        sprite.Render(white, False)
        F.Frame()
        sprite.Draw(New Vector4(2, 0, 1, 1), New Vector4(0, 0, 8, 4), Color.Red)
        Assert.Equal(2, Count(sprite))
        ' The source X in slot 4 tells the kept instance (1) apart from the new one (2).
        Same(Staged(sprite, 0), 4, 1)
        Same(Staged(sprite, 1), 4, 2)
        sprite.Clear()
    End Sub

    <Fact>
    Public Sub SpriteSheet_Advances_Its_Frames_And_Loops_Or_Stops()
        Dim sheet As New TZSpriteSheet("SheetComponent")
        Load("SheetScene", New TZActor("SheetActor", sheet))
        ' Gives a three-tile row, and the frame ids below run 0 to 2.
        sheet.Create_Animation("run", 2, 1, 0)
        sheet.Animation = "run"
        ' At 10 frames per second a frame lasts 100 ms. Each 130 ms sleep therefore advances
        ' exactly one frame.
        sheet.FramePerSecond = 10
        sheet.Play()
        Dim sprite As Graphics.TZSprite = Field(Of Graphics.TZSprite)(sheet, "mSprite")
        Dim ids As New List(Of Integer)
        For n As Integer = 1 To 8
            ' From the fifth pass, looping is on and Play restarts the animation, so ids 5 to 8
            ' cycle 1, 2, 0, 1.
            If n = 5 Then sheet.Loop_Animation = True : sheet.Play()
            Threading.Thread.Sleep(130)
            F.Frame()
            ids.Add(Field(Of Integer)(sheet, "mCurrentID"))
            If n = 1 Then
                F.Frame()
                ' The sprite shows frame 1 of the sequence: tile 1 of the 3x1 sheet.
                Same(Staged(sprite, 0), 4, 1, 0, 1, 1, 0, 0, 32, 32)
            End If
            ' Not looping: after the last frame the animation stops on frame 0.
            If n = 4 Then Assert.False(Field(Of Boolean)(sheet, "mPlay_Animation"))
        Next
        ' Without looping, the id reaches 2, drops to 0 and stays there once playback stops.
        Assert.Equal({1, 2, 0, 0, 1, 2, 0, 1}, ids.ToArray)
        ' Only the current frame is staged, as a single instance.
        Assert.Equal(1, Count(sprite))
    End Sub

    <Fact>
    Public Sub TileMap_Sets_Tiles_Round_Trips_Its_Map_And_Renders_Every_Tile()
        ' A 120 × 100 map with one layer.
        Dim map As New TZTileMap("MapComponent", 120, 100, 1)
        Load("MapScene", New TZActor("MapActor", map))
        map.Set_Tile(0, 3, 2, 7, Color.Red)
        map.Set_Tile(0, 4, 2, 9, Color.FromArgb(40, 10, 20, 30))
        ' Column 500 is outside the 120-wide map. The call changes nothing, and reading that cell
        ' returns the (-1, Black) tile.
        map.Set_Tile(0, 500, 2, 9)
        Assert.Equal(7, map.Get_TileID(0, 3, 2))
        Assert.Equal(New TZTileMap.Struct_Tile(-1, Color.Black), map.Get_Tile(0, 500, 2))

        Dim text As String = map.MapToString(0)
        Dim layer As Integer = map.Add_Layer("Copy")
        ' The string form keeps each tile's id and its full ARGB colour, alpha included, as the
        ' next assertions show.
        map.MapFromString(text, layer)
        Assert.Equal(text, map.MapToString(layer))
        Assert.Equal(New TZTileMap.Struct_Tile(9, Color.FromArgb(40, 10, 20, 30)), map.Get_Tile(layer, 4, 2))
        Assert.Equal(Color.Red, map.Get_Tile(layer, 3, 2).Color)
        ' Removing the copy leaves only layer 0 to be rendered below.
        map.Remove_Layer(layer)

        ' 12000 tiles outgrow the sprite's first 10000 slots; every tile is still staged.
        F.Frame()
        Dim sprite As Graphics.TZSprite = Field(Of Graphics.TZSprite)(map, "mSprite")
        ' 120 × 100 = 12000 instances, one per tile.
        Assert.Equal(12000, Count(sprite))
        ' Tiles are staged row by row, so tile (3,2) is at index 3 + 2 × 120 = 243. Its
        ' destination is (3 × 32, 2 × 32) = (96, 64) at 32 × 32 per tile.
        Same(Staged(sprite, 3 + 2 * 120), 0, 1, 0, 0, 1, 1, 2, 1, 1, 96, 64, 32, 32)
        ' The last index, 11999, is tile (119, 99).
        Same(Staged(sprite, 11999), 8, 119 * 32, 99 * 32, 32, 32)
    End Sub

    <Fact>
    Public Sub Text_Is_Queued_On_Screen_And_In_3D_With_Colour_Codes_And_Measured_By_The_Font()
        Dim font As Graphics.TZFont = F.Engine.mText
        Dim label As New TZText("TextComponent") With {.Font = font, .Text = "#-65536#AB"}
        Load("TextScene", New TZActor("TextActor", label))
        Dim cell As Vector2 = font.CharSize
        Dim size As Vector2 = font.Text_Size("AB", 0.5, "~")
        ' The label's bounds span twice the font's measure at scale 0.5.
        Assert.Equal(size.X * 2, label.Geometry_Max.X - label.Geometry_Min.X, 3)
        Assert.Equal(size.Y * 2, label.Geometry_Max.Y - label.Geometry_Min.Y, 3)

        Dim queues As Graphics.TZSprite() = Field(Of Graphics.TZSprite())(font, "mSprites")
        Dim counts(1) As Integer
        Dim glyphs(1)() As Single
        F.Frame(Sub()
                    ' The component's "#" code gives two red glyphs, A and B, in the 3D queue.
                    glyphs(0) = Staged(queues(1), 0)
                    glyphs(1) = Staged(queues(1), 1)
                    ' Screen queue 0 gets 3 instances for this text, since the space is not staged
                    ' but still advances the pen. The colour code between the tildes is not drawn.
                    F.Engine.Text_Write("A B~-16776961~C", New Vector2(10, 20), Color.White, 2)
                    ' Text with a matrix goes to queue 1, alongside the label's two glyphs, which
                    ' makes 4.
                    F.Engine.Text_Write("xy", Vector2.Zero, Color.White, 1, Matrix.Translation(1, 2, 3))
                    counts(0) = Count(queues(0))
                    counts(1) = Count(queues(1))
                End Sub)
        ' A glyph is drawn kerning narrower than the cell, while the pen still advances by a full
        ' cell.
        Dim glyph As Single = cell.X - font.Kerning
        Same(glyphs(0), 0, 1, 0, 0, 1, glyph, 2 * cell.Y, glyph, cell.Y)
        Same(glyphs(1), 0, 1, 0, 0, 1, 2 * glyph, 2 * cell.Y, glyph, cell.Y)
        Assert.Equal({3, 4}, counts)
        Same(Staged(queues(0), 0), 0, 1, 1, 1, 1)
        Same(Staged(queues(0), 0), 8, 10, 20, glyph * 2, cell.Y * 2)
        Same(Staged(queues(0), 2), 0, 0, 0, 1, 1)
        ' C is the third drawn glyph but the fourth character, so it starts 3 cells × scale 2 past
        ' X 10.
        Same(Staged(queues(0), 2), 8, 10 + 3 * cell.X * 2, 20)
        ' Slots 25 to 28 are the matrix's fourth row, where the translation (1,2,3) sits.
        Same(Staged(queues(1), 3), 25, 1, 2, 3, 1)
        Assert.Equal(0, Count(queues(0)))

        Using g As System.Drawing.Graphics = F.Form.CreateGraphics, f2 As New Font("Courier New", 20, FontStyle.Bold, GraphicsUnit.Pixel)
            ' Pins the cell height to the ceiling of a 20-pixel bold Courier New line height plus
            ' 2.
            Assert.Equal(CSng(Math.Ceiling(f2.GetHeight(g)) + 2), cell.Y)
        End Using
        ' The colour code is not measured. The widest line has 3 characters and there are 2 lines,
        ' each scaled by 2.
        Assert.Equal(New Vector2(3 * cell.X * 2, 2 * cell.Y * 2), font.Text_Size("ab~-65536~c" & vbLf & "de", 2, "~"))
        ' An unmatched separator is measured as a character, as it is drawn.
        Dim measure As Threading.Tasks.Task(Of Vector2) = Threading.Tasks.Task.Run(Function() font.Text_Size("~abc", 1, "~"))
        Assert.True(measure.Wait(3000))
        Assert.Equal(4 * cell.X, measure.Result.X, 3)
    End Sub

    <Fact>
    Public Sub Text_Bounds_Are_Centred_On_Text_Position()
        Dim label As New TZText("PlacedText") With {.Font = F.Engine.mText, .Text = "AB", .Text_Position = New Vector2(100, 0)}
        Load("PlacedTextScene", New TZActor("PlacedTextActor", label))
        Dim width As Single = F.Engine.mText.Text_Size("AB", 1, "~").X
        ' Built by Load, then again by the Text setter.
        For n As Integer = 0 To 1
            ' The first pass checks the bounds built at load and the second checks them after the
            ' Text setter. Both are centred on Text_Position's X of 100.
            Assert.Equal(100, (label.Geometry_Max.X + label.Geometry_Min.X) / 2, 3)
            Assert.Equal(width, label.Geometry_Max.X - label.Geometry_Min.X, 3)
            label.Text = "AB"
        Next
    End Sub

    <Fact>
    Public Sub Lines_Queue_Shapes_In_Auto_Clear_And_Persistent_Lists_And_Debug_Views_Draw_Through_Them()
        Dim lines As Line.TZLineRender = Manager.TZManager.Instance.mLines
        Dim cube As New TZMesh("LineCube")
        cube.Create_Cube(1, 1, 1)
        Dim actor As New TZActor("LineCubeActor", cube) With {.Show_BoundingBox = True}
        Load("LineScene", actor)
        Dim kept As Integer = lines(True, False)
        Dim names As Graphics.TZSprite = Field(Of Graphics.TZSprite())(F.Engine.mText, "mSprites")(1)
        Try
            F.Engine.Show_BoundingVolume = True
            F.Engine.Show_ComponentName = True
            Dim boxes As Integer = -1
            ' Counted inside the frame because that list empties when the frame ends.
            F.Frame(Sub() boxes = lines(True, True))
            ' The box, and the name as a red billboard centred above it (drawn within the frame).
            Assert.Equal(24, boxes)
            Same(Staged(names, 0), 0, 1, 0, 0, 1)
            ' The name is centred by shifting it left by half its width: characters × cell width ×
            ' scale 0.5 / 2.
            Same(Staged(names, 0), 8, -"LineCubeActor".Length * F.Engine.mText.CharSize.X * 0.5F / 2)
            ' Translation row: 0.5 up, which is the top of the unit cube.
            Same(Staged(names, 0), 25, 0, 0.5, 0, 1)
            ' Three pivot axes and the sphere's three rings of 20 segments.
            actor.Show_BoundingBox = False
            F.Engine.Show_BoundingSphere = True
            F.Engine.Show_Pivot = True
            F.Frame(Sub() boxes = lines(True, True))
            ' 3 axes × 2 points, plus 3 rings × 20 segments × 2 points.
            Assert.Equal(6 + 3 * 40, boxes)
        Finally
            F.Engine.Show_BoundingVolume = False
            F.Engine.Show_ComponentName = False
            F.Engine.Show_BoundingSphere = False
            F.Engine.Show_Pivot = False
        End Try

        lines.Draw_Line(Vector3.Zero, New Vector3(1, 0, 0), Color.Red, Matrix.Identity, True)
        lines.Draw_Square(Vector3.Zero, New Vector3(1, 1, 0), Color.Red, Matrix.Identity, True)
        lines.Draw_Cube(Vector3.Zero, Vector3.One, Color.Red, Matrix.Translation(0, 5, 0), True)
        lines.Draw_Sphere(Vector3.Zero, 2, 8, Color.Red, True)
        Assert.Equal(2 + 8 + 24 + 48, lines(True, True))
        lines.Draw_Cone(Vector3.Zero, Matrix.Identity, 10, 0.5, 12, Color.Red, False, False)
        Dim built As TZGlobal.Vertices.PosColVertexSize() = lines.Build_Line(Vector3.Zero, Vector3.One, Color.Lime, Matrix.Translation(1, 2, 3))
        ' Build_Line applies the matrix and queues nothing: One + (1,2,3) = (2,3,4).
        Assert.Equal(New Vector3(2, 3, 4), built(1).Position)
        ' The count before adding is where the two built points start, so Remove_Point(index, 2)
        ' removes exactly them.
        Dim index As Integer = lines(False, False)
        lines.Add_ArrayPoint(built, False, False)
        Assert.Equal(24 + 10 + 2, lines(False, False))
        lines.Remove_Point(index, 2, False)
        Assert.Equal(24 + 10, lines(False, False))
        F.Frame()
        Assert.Equal(0, lines(True, True))
        ' The frame clears the auto-clear list but leaves the persistent cone's 34 points.
        Assert.Equal(34, lines(False, False))
        lines.Remove_Point(0, 34, False)
        Assert.Equal(kept, lines(True, False))

        Try
            F.Engine.Lines_Fade(True, 5, 10, eFade_Mode.XZ)
            F.Engine.Lines_Soft = True
            Assert.Equal(New Vector4(5, 10, 1, 1), Field(Of Vector4)(lines, "mFADE"))
            ' The XZ mode is stored as 1. The fade start and end take X and Y of mFADE.
            Assert.Equal(1.0F, Field(Of Single)(lines, "mFADE_Mode"))
        Finally
            F.Engine.Lines_Fade(False, 0, 0, eFade_Mode.XYZ)
            F.Engine.Lines_Soft = False
        End Try
    End Sub

    <Fact>
    Public Sub Grid_Setup_Position_Sizes_And_Colours_Produce_Its_Lines()
        Dim lines As Line.TZLineRender = Manager.TZManager.Instance.mLines
        Load("GridScene")
        Dim before As Integer = lines(True, False)
        Try
            F.Engine.Grid_Setup(2, 5)
            F.Engine.Grid_Position = New Vector3(1, 0, 1)
            F.Engine.Grid_BigLine_Size = 0.01
            F.Engine.Grid_Color_Big_Z = Color.Blue
            F.Engine.Grid_Enable = True
            F.Frame()
            ' Five lines in each direction with 2 points each gives 20.
            Assert.Equal(before + 20, lines(True, False))
            Dim data As TZGlobal.Vertices.PosColVertexSize() = Field(Of TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize))(lines, "mPointList_Depth_Enable_NoClear").Data
            Assert.Equal(New Vector3(1, 0, 1), data(before).Position)
            ' The first line runs from the grid position along Z for (5 - 1) × 2 = 8 units, so 1 +
            ' 8 = 9.
            Assert.Equal(New Vector3(1, 0, 9), data(before + 1).Position)
            Assert.Equal(New Vector4(0, 0, 1, 1), data(before).Color)
            Assert.Equal(0.01F, data(before).Size)
            F.Engine.Grid_Setup(2, 3)
            F.Frame()
            ' Three lines per direction give 12 points. The grid's points are replaced, not added
            ' on top of the earlier ones.
            Assert.Equal(before + 12, lines(True, False))
            F.Engine.Grid_Enable = False
            F.Frame()
            Assert.Equal(before, lines(True, False))
        Finally
            F.Engine.Grid_Enable = False
            ' Puts back fixed values so later tests using the shared engine see the same grid.
            F.Engine.Grid_Setup(16, 50)
            F.Engine.Grid_Position = Vector3.Zero
            F.Engine.Grid_BigLine_Size = 0.008
            F.Engine.Grid_Color_Big_Z = Color.LightGray
            F.Frame()
        End Try
    End Sub

    <Fact>
    Public Sub CloudPoints_Set_Bounds_Save_Transformed_Points_And_Clear_Them()
        ' In Fast mode the bounds come from the first and last points only, not from the true
        ' extremes.
        Dim cloud As New TZCloudPoints("CloudComponent", 10, True) With {.Compute_Bounding_Mode = eCloudPoints_BoundingMode.Fast}
        Load("CloudScene", New TZActor("CloudActor", cloud) With {.Position = New Vector3(10, 0, 0)})
        Dim points As Vector3() = {New Vector3(1, 2, 3), New Vector3(5, -1, 0), New Vector3(-4, 7, 2), New Vector3(2, 2, 9)}
        cloud.Set_Points(points)
        Assert.Equal(New Vector3(1, 2, 3), cloud.Geometry_Min)
        Assert.Equal(New Vector3(2, 2, 9), cloud.Geometry_Max)
        ' Points sent to the engine carry the actor's offset: (1,2,3) + (10,0,0).
        Assert.Equal(New Vector3(11, 2, 3), F.Engine.Get_CloudPoints()(0))
        Assert.Equal(New Vector3(12, 2, 9), F.Engine.Get_CloudPoints()(3))
        Dim drawn As Integer = 0
        F.Frame(Sub() drawn = Field(Of Integer)(Component.TZCloudPointsManager.Instance, "CP_Render_Count"))
        Assert.Equal(1, drawn)
        Assert.Equal(4, cloud.mCountRange)

        cloud.Compute_Bounding_Mode = eCloudPoints_BoundingMode.Once
        ' Starts at index 1, so three points are sent. Once mode bounds those three exactly: min
        ' (-4,-1,0), max (5,7,9).
        cloud.Set_Points(points, 1)
        Assert.Equal(New Vector3(-4, -1, 0), cloud.Geometry_Min)
        Assert.Equal(New Vector3(5, 7, 9), cloud.Geometry_Max)
        Assert.Equal(3, cloud.mCountRange)
        Dim length As Integer = F.Engine.Get_CloudPoints().Length
        For Each clear As Action In New Action() {AddressOf F.Engine.CloudsPoints_Clear_All_New_1, AddressOf F.Engine.CloudsPoints_Clear_All_New_2}
            ' The first clear leaves the range at 0, so the cloud sends its points again after a
            ' frame before the second method is tried.
            If cloud.mCountRange = 0 Then
                F.Frame()
                cloud.Set_Points(points, 1)
            End If
            clear()
            Assert.Equal(length - 3, F.Engine.Get_CloudPoints().Length)
            ' (5,-1,0) moved by the actor's offset. It must be gone after the clear.
            Assert.DoesNotContain(New Vector3(15, -1, 0), F.Engine.Get_CloudPoints())
            Assert.Equal(0, cloud.mCountRange)
        Next
        ' With first-and-last bounds, an empty array sends nothing.
        cloud.Compute_Bounding_Mode = eCloudPoints_BoundingMode.Fast
        F.Frame()
        cloud.Set_Points(New Vector3() {})
        Assert.Equal(0, cloud.mCountRange)
        F.Engine.CloudsPoint_Clear_BrutForce()
        ' The brute-force clear leaves no point array at all.
        Assert.Null(F.Engine.Get_CloudPoints())
    End Sub

    <Fact>
    Public Sub CloudPoints_Clear_Every_Saved_Cloud_When_The_First_Saved_Clears_First()
        Dim a As New TZCloudPoints("CloudA", 100, True), b As New TZCloudPoints("CloudB", 50, True)
        Load("CloudsScene", New TZActor("CloudA", a), New TZActor("CloudB", b) With {.Position = New Vector3(0, 50, 0)})
        For Each clear As Action In New Action() {AddressOf F.Engine.CloudsPoints_Clear_All_New_1, AddressOf F.Engine.CloudsPoints_Clear_All_New_2}
            F.Frame()
            a.Set_Points({Vector3.One, Vector3.One})
            b.Set_Points({Vector3.One})
            Dim length As Integer = F.Engine.Get_CloudPoints().Length
            ' Both clouds' points (2 from a, 1 from b) must go, including b's point offset by its
            ' actor to (1,51,1).
            clear()
            Assert.Equal(length - 3, F.Engine.Get_CloudPoints().Length)
            Assert.DoesNotContain(New Vector3(1, 51, 1), F.Engine.Get_CloudPoints())
        Next
    End Sub
End Class
