Imports ValdeNor.GUI

''' <summary>GUI controls and input, driven by mouse and key events raised on the engine's form.</summary>
<Collection("Engine")>
Public Class GuiInputTests
    ''' <summary>
    ''' The fixture xUnit shares across the "Engine" collection, so every test drives the same
    ''' engine and the same 640x480 form.
    ''' </summary>
    Private ReadOnly F As EngineFixture
    ''' <summary>
    ''' These flags find the form's protected On* event methods, which Raise calls by reflection.
    ''' </summary>
    Private Const NP As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' Both are read from the manager's single instance when xUnit builds each test object.
    ''' </summary>
    Private ReadOnly Input As Manager.TZInput = Manager.TZManager.Instance.Input
    Private ReadOnly Windows As TZWindowManager = Manager.TZManager.Instance.Windows

    ''' <summary>
    ''' Calls a protected Control method such as "OnMouseMove" on the fixture's form, so the form
    ''' raises the event as it would for real input, without a message loop. Input is updated
    ''' straight from these events: the first test asserts state after raising, before any frame.
    ''' </summary>
    Private Sub Raise(Method As String, e As EventArgs)
        GetType(Control).GetMethod(Method, NP).Invoke(F.Form, New Object() {e})
    End Sub
    ''' <summary>
    ''' Button lets a move report a held button. The drag tests pass MouseButtons.Left between Press
    ''' and Release.
    ''' </summary>
    Private Sub MoveTo(X As Integer, Y As Integer, Optional Button As MouseButtons = MouseButtons.None)
        Raise("OnMouseMove", New MouseEventArgs(Button, 0, X, Y, 0))
    End Sub
    Private Sub Press(X As Integer, Y As Integer)
        Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
    End Sub
    Private Sub Release(X As Integer, Y As Integer)
        Raise("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
    End Sub
    ''' <summary>A user's click: move over (X,Y), press in one frame, release in the next.</summary>
    Private Sub Click(X As Integer, Y As Integer)
        ' Each step gets its own frame, so the GUI sees hover, press and release in separate
        ' frames. The frame's Render_End clears the press state between them.
        MoveTo(X, Y) : F.Frame()
        Press(X, Y) : F.Frame()
        Release(X, Y) : F.Frame()
    End Sub

    ''' <summary>Loads a scene and runs a frame, so the input is hooked and its frame is clear.</summary>
    Private Sub Start(Name As String)
        ' A scene holding only a camera actor is enough for Render to run.
        Dim scene As New TZScene(Name)
        Dim camera As New TZCamera(Name & "Camera")
        scene.Add(New TZActor(Name & "CameraActor", camera))
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        ' The value is discarded; the read is done only for its effect, before the frame that
        ' clears the input.
        Dim unused As Vector2 = Input.Mouse_Position
        F.Frame()
    End Sub
    ''' <summary>Moves the mouse off every control (they get their leave) and disposes the test's controls.</summary>
    Private Sub Finish(ParamArray Controls() As TZControl)
        ' (635,475) lies just inside the 640x480 client area, away from the small controls most
        ' tests place. The frame lets a control under the old position see the mouse go before it
        ' is disposed.
        MoveTo(635, 475) : F.Frame()
        For Each c In Controls
            c.Dispose()
        Next
    End Sub

    ''' <summary>The first Count instances a sprite (Nothing: the GUI font's) last drew: colour (0-3), source (4-7), destination (8-11).</summary>
    Private Function Drawn(Sprite As Graphics.TZSprite, Count As Integer) As Single()()
        ' Nothing picks the first sprite of the GUI text object. The sprite's InstanceData object
        ' exposes DataPointer, the address of its instance records.
        If Sprite Is Nothing Then Sprite = Field(Of Graphics.TZSprite())(Windows.mText, "mSprites")(0)
        Dim stream As Object = Field(Sprite, "InstanceData")
        Dim ptr As IntPtr = CType(stream.GetType().GetProperty("DataPointer").GetValue(stream), IntPtr)
        ' One row of 29 Singles per instance. With Count = 0 the array is empty and the loop does
        ' not run.
        Dim result(Count - 1)() As Single
        For i As Integer = 0 To Count - 1
            result(i) = New Single(28) {}
            ' Each record is 116 bytes, that is 29 four-byte Singles. Instance i starts at ptr +
            ' i*116; for example instance 2 starts at ptr + 232. Only floats 0-11 are read by the
            ' tests.
            Runtime.InteropServices.Marshal.Copy(ptr + i * 116, result(i), 0, 29)
        Next
        Return result
    End Function

    <Fact>
    Public Sub Input_Follows_The_Window_Mouse_And_Keys_And_Render_End_Clears_The_Frame()
        Start("GuiInputScene")
        MoveTo(100, 200) : F.Frame()
        ' The first frame's Render_End has already cleared the movement, so the relative value
        ' starts at zero.
        Assert.Equal(New Vector2(100, 200), Input.Mouse_Position)
        Assert.Equal(New Vector3(0, 0, 0), Input.Mouse_Position_Relative)

        MoveTo(110, 190)
        MoveTo(130, 195)
        Raise("OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 130, 195, 120))
        Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 130, 195, 0))
        Raise("OnKeyDown", New KeyEventArgs(Keys.F5))
        Raise("OnKeyPress", New KeyPressEventArgs("a"c))
        ' X and Y add up the moves since the clear: (130-100, 195-200) = (30,-5). Z adds up the
        ' wheel deltas, here 120.
        Assert.Equal(New Vector3(30, -5, 120), Input.Mouse_Position_Relative)
        Assert.True(Input.Mouse_Buttons(eMouseButton.Button_2))
        ' A held button counts in Mouse_Buttons. It counts in Mouse_Buttons_Pressed only once
        ' released.
        Assert.False(Input.Mouse_Buttons_Pressed(eMouseButton.Button_2))
        ' A non-character key reads as its name in braces; a typed character reads as itself.
        Assert.Equal("{F5}a", Input.Key_Read_Pressed())

        Raise("OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 130, 195, 0))
        Assert.False(Input.Mouse_Buttons(eMouseButton.Button_2))
        Assert.True(Input.Mouse_Buttons_Pressed(eMouseButton.Button_2))
        ' With no argument, it is true if any button was pressed this frame.
        Assert.True(Input.Mouse_Buttons_Pressed())

        ' Render_End(False) keeps the frame's clicks and movement; Render_End clears them.
        F.Engine.Render_Begin(Color.Black) : F.Engine.Render() : F.Engine.Render_End(False)
        Assert.True(Input.Mouse_Buttons_Pressed())
        F.Frame()
        Assert.False(Input.Mouse_Buttons_Pressed())
        Assert.Equal(New Vector3(0, 0, 0), Input.Mouse_Position_Relative)
        ' The absolute position survives the clear; only the relative movement and the pressed
        ' state reset.
        Assert.Equal(New Vector2(130, 195), Input.Mouse_Position)
    End Sub

    <Fact>
    Public Sub Clicking_A_Button_Raises_Its_Events_Focuses_It_And_Brings_Its_Window_To_Front()
        Start("GuiClickScene")
        Dim winA As New TZPanel(20, 20, 200, 120)
        Dim button As New TZButton(10, 10, 100, 30, "OK") With {.BorderStyle = eBorderStyle.Up, .BorderSize = 6}
        winA.Add(button)
        Dim winB As New TZPanel(300, 20, 200, 120)
        Windows.Add(winA)
        Windows.Add(winB)
        ' Windows.Add puts each panel under one shared root control. The last child in the root's
        ' list is the front window, so winB, added last, starts in front.
        Dim root As TZControl = winA.Parent
        Dim log As New List(Of String)
        AddHandler button.MouseEnter, Sub(s, e) log.Add("Enter")
        ' The guard keeps one Hover entry, however many times Hover is raised while the mouse
        ' stays.
        AddHandler button.MouseHover, Sub(s, e) If Not log.Contains("Hover") Then log.Add("Hover")
        AddHandler button.MouseDown, Sub(s, e) log.Add("Down")
        AddHandler button.Click, Sub(s, e) log.Add("Click")
        AddHandler button.MouseUp, Sub(s, e) log.Add("Up")
        AddHandler button.MouseLeave, Sub(s, e) log.Add("Leave")
        Try
            Assert.Same(winB, root.Controls.Last())
            MoveTo(80, 45) : F.Frame()
            ' The button sits at (30,30)-(130,60) in absolute terms, so (80,45) is over it.
            ' Hovering shows HoverColor and halves BorderSize from 6 to 3.
            Assert.Equal(button.HoverColor, button.BackColor)
            Assert.Equal(3, button.BorderSize)
            Press(80, 45) : F.Frame()
            Assert.Equal(button.DownColor, button.BackColor)
            Assert.Equal(3, button.BorderSize) ' hovered a second frame: still half its size
            Assert.Equal(eBorderStyle.Down, button.BorderStyle)
            ' The press focuses the button and moves its window, winA, to the end of the root's
            ' list.
            Assert.True(button.Focused)
            Assert.Same(button, Windows.FocusedControl)
            Assert.Same(winA, root.Controls.Last())
            Release(80, 45) : F.Frame()
            ' Click is raised before MouseUp.
            Assert.Equal({"Enter", "Hover", "Down", "Click", "Up"}, log.ToArray())
            Assert.Equal(eBorderStyle.Up, button.BorderStyle)
            Assert.Equal(button.UpColor, button.BackColor)

            ' Clicking the other window moves focus and order there; the button leaves.
            Click(400, 100)
            ' (400,100) lies inside winB, which spans (300,20)-(500,140). The button gets its
            ' leave, and its BorderSize goes back to the 6 it was given.
            Assert.Equal("Leave", log.Last())
            Assert.Equal(6, button.BorderSize)
            Assert.Same(winB, Windows.FocusedControl)
            Assert.True(winB.Focused And Not button.Focused)
            Assert.Same(winB, root.Controls.Last())
            winA.BringToFront()
            Assert.Same(winA, root.Controls.Last())
            ' BringToFront also moves the focus to winA.
            Assert.Same(winA, Windows.FocusedControl)
            Click(400, 100) ' a release over a control ends the focus change
        Finally
            Finish(winA, winB)
        End Try
    End Sub

    <Fact>
    Public Sub Control_Tree_Gives_Levels_Ids_Absolute_Positions_And_Hit_Tests()
        Start("GuiTreeScene")
        Dim outer As New TZPanel(50, 40, 300, 200)
        Dim inner As New TZPanel(20, 30, 150, 100)
        Dim button As New TZButton(5, 5, 60, 20, "b")
        Dim outside As New TZLabel(140, 0, 50, 20, "x")
        inner.Add(button)
        inner.Add(outside)
        outer.Add(inner)
        Dim picture As New TZPicture(200, 10, 40, 40)
        outer.Add(picture)
        Dim combo As New TZCombo(200, 100, 90, 20, "c")
        outer.Add(combo)
        Windows.Add(outer)
        Try
            ' Level counts steps below the root: outer is 0 and its direct children are 1. ID is a
            ' control's index among its siblings.
            Assert.Equal({0, 1, 2, 2, 1, 1}, {outer.Level, inner.Level, button.Level, outside.Level, picture.Level, combo.Level})
            Assert.Equal({0, 1, 0, 1, 2}, {button.ID, outside.ID, inner.ID, picture.ID, combo.ID})
            Assert.Equal({inner, picture, combo}, outer.Controls.ToArray())
            ' TopLevelControl is the shared root, not the outermost panel.
            Assert.Same(outer.Parent, button.TopLevelControl)
            ' Position is absolute: button = outer (50,40) + inner (20,30) + (5,5) = (75,75);
            ' outside = (50+20+140, 40+30+0) = (210,70).
            Assert.Equal(New Vector2(75, 75), button.Position)
            Assert.Equal(New Vector2(210, 70), outside.Position)

            ' The topmost direct child under the point; a child clips its children. The root
            ' takes the viewport's size on the first frame.
            F.Frame()
            ' Points are absolute. inner covers (70,70)-(220,170) and button covers
            ' (75,75)-(135,95), so (80,80) hits inner in outer, then button in inner.
            Assert.Same(inner, outer.GetChildAtPoint(New Vector2(80, 80)))
            Assert.Same(button, inner.GetChildAtPoint(New Vector2(80, 80)))
            Assert.Same(outside, inner.GetChildAtPoint(New Vector2(215, 75)))
            ' (235,75) is inside outside's rectangle (210-260) but past inner's right edge at 220,
            ' so inner's bounds clip it.
            Assert.Null(inner.GetChildAtPoint(New Vector2(235, 75)))
            Assert.Same(picture, outer.GetChildAtPoint(New Vector2(260, 60)))
            ' (60,45) is inside outer but over none of its children; the control itself is never
            ' returned.
            Assert.Null(outer.GetChildAtPoint(New Vector2(60, 45)))

            MoveTo(80, 80) : F.Frame()
            ' Only the deepest control under the mouse is inside; its parent reports the mouse in
            ' a child. picture is elsewhere.
            Assert.Equal({True, False, True, True}, {button.MouseIsInside, picture.MouseIsInside, inner.MouseIsInsideChild, Windows.MouseIsInside})
            MoveTo(600, 400) : F.Frame()
            ' (600,400) is past outer's far corner at (350,240), so no control holds the mouse.
            Assert.Equal({False, False}, {button.MouseIsInside, Windows.MouseIsInside})

            ' Tab order: the next later sibling whose TabIndex is at least as high.
            button.TabIndex = 1 : outside.TabIndex = 0
            Dim last As New TZButton(0, 60, 10, 10, "t") With {.TabIndex = 2}
            inner.Add(last)
            ' The sibling IDs are button 0, outside 1, last 2. Going forward from button skips
            ' outside (TabIndex 0) and stops at last (TabIndex 2). Nothing follows last, so it
            ' returns itself. Going backward from last gives outside.
            Assert.Same(last, button.GetNextControl(button, True))
            Assert.Same(last, last.GetNextControl(last, True))
            Assert.Same(outside, last.GetNextControl(last, False))
        Finally
            Finish(outer)
        End Try
    End Sub

    <Fact>
    Public Sub Mouse_Events_Go_To_The_Topmost_Control_And_CanRaiseEvents_Silences_A_Subtree()
        Start("GuiEventsScene")
        Dim lower As New TZPanel(100, 100, 100, 100)
        Dim upper As New TZPanel(150, 150, 100, 100)
        Dim mute As New TZPanel(300, 100, 100, 100) With {.CanRaiseEvents = False}
        Dim muted As New TZButton(10, 10, 50, 50, "m")
        mute.Add(muted)
        Windows.Add(lower)
        Windows.Add(upper)
        Windows.Add(mute)
        Dim log As New List(Of String)
        For Each c As TZControl In New TZControl() {lower, upper, muted}
            ' n is declared inside the loop, so each lambda keeps its own letter.
            Dim n As String = If(c Is lower, "L", If(c Is upper, "U", "M"))
            AddHandler c.MouseEnter, Sub(s, e) log.Add(n & "Enter")
            AddHandler c.MouseLeave, Sub(s, e) log.Add(n & "Leave")
            AddHandler c.MouseMove, Sub(s, e) log.Add(n & "Move")
            AddHandler c.MouseDown, Sub(s, e) log.Add(n & "Down")
        Next
        Try
            MoveTo(175, 175) : F.Frame()
            ' (175,175) is inside both lower and upper. Only upper, added later and so on top,
            ' gets the events.
            Assert.Equal({"UEnter", "UMove"}, log.ToArray())
            log.Clear()
            MoveTo(120, 120) : F.Frame()
            ' upper's leave is raised before lower's enter.
            Assert.Equal({"ULeave", "LEnter", "LMove"}, log.ToArray())
            log.Clear()
            Click(330, 130)
            ' (330,130) is over muted at (310,110)-(360,160), but its parent has CanRaiseEvents
            ' False, so muted logs nothing. Only lower's leave appears.
            Assert.Equal({"LLeave"}, log.ToArray())
        Finally
            Finish(lower, upper, mute)
        End Try
    End Sub

    <Fact>
    Public Sub A_CanMove_Control_Follows_The_Mouse_While_The_Left_Button_Is_Held()
        Start("GuiDragScene")
        Dim window As New TZPanel(300, 300, 150, 100) With {.CanMove = True}
        Dim child As New TZPanel(100, 60, 40, 30) With {.CanMove = True}
        window.Add(child)
        Windows.Add(window)
        Try
            MoveTo(320, 320) : F.Frame()
            Press(320, 320) : F.Frame()
            MoveTo(340, 330, MouseButtons.Left) : F.Frame()
            MoveTo(350, 335, MouseButtons.Left) : F.Frame()
            ' The held moves add (350-320, 335-320) = (30,15) to the start (300,300).
            Assert.Equal(New Vector2(330, 315), window.Position)
            Release(350, 335) : F.Frame()
            MoveTo(360, 340) : F.Frame()
            ' After the release, moving no longer drags the window.
            Assert.Equal(New Vector2(330, 315), window.Position)

            ' A child moves by its local offset inside its window.
            MoveTo(440, 380) : F.Frame()
            Press(440, 380) : F.Frame()
            MoveTo(435, 390, MouseButtons.Left) : F.Frame()
            Release(435, 390) : F.Frame()
            ' The delta (-5,10) moves the child to (425,385) in absolute terms; its window stays
            ' where it was.
            Assert.Equal(New Vector2(425, 385), child.Position)
            Assert.Equal(New Vector2(330, 315), window.Position)
        Finally
            Finish(window)
        End Try
    End Sub

    <Fact>
    Public Sub Label_Wraps_Aligns_AutoSizes_And_Draws_Its_Colour_Codes()
        Start("GuiLabelScene")
        Dim cell As Vector2 = Windows.mText.CharSize
        Dim panel As New TZPanel(0, 0, 640, 480)
        Dim label As New TZLabel(100, 100, CInt(cell.X * 8), 5, "aaa bbb ccc ddd")
        panel.Add(label)
        Windows.Add(panel)
        Try
            F.Frame()
            ' "aaa bbb ccc ddd" does not fit in 8 cells, so it wraps to two lines. The height of 5
            ' grows to two cell heights.
            Assert.Equal(New Vector2(cell.X * 8, cell.Y * 2), label.Size)
            Dim lines As Single()() = Drawn(Nothing, 7)
            ' Right-aligned by default: the line ends at the label's right edge.
            Assert.Equal(100 + cell.X, lines(0)(8), 2)
            ' Instance 6 starts the second line, so the six letters of "aaa bbb" take instances
            ' 0-5 and spaces take none. Both 7-character lines start one cell in from the left.
            Assert.Equal(100 + cell.X, lines(6)(8), 2)
            Assert.Equal(100 + cell.Y, lines(6)(9), 2)

            For Each align In {eTextAlign.Left, eTextAlign.Center, eTextAlign.Right}
                label.TextAlign = align
                ' The "#<argb>#" code is not drawn; it sets the colour of the text after it.
                label.Text = "#" & Color.Red.ToArgb() & "#ab" & align.ToString()
                F.Frame()
                Dim glyphs As Single()() = Drawn(Nothing, 1)
                ' Only "ab" plus the alignment name is drawn. For example, Center gives
                ' "abCenter", 8 cells, the label's full width, so it starts at 100. Right gives
                ' "abRight", 7 cells, so it starts at 100 + cell.X.
                Dim width As Single = (2 + align.ToString().Length) * cell.X
                Dim expected As Single = If(align = eTextAlign.Left, 100, If(align = eTextAlign.Center, 100 + label.Size.X / 2 - width / 2, 100 + label.Size.X - width))
                Assert.Equal(expected, glyphs(0)(8), 2)
                ' The colour floats are RGBA, here opaque red.
                Assert.Equal({1.0F, 0.0F, 0.0F, 1.0F}, glyphs(0).Take(4).ToArray())
            Next
        Finally
            Finish(panel)
        End Try
    End Sub

    <Fact>
    Public Sub Combo_Expands_On_Its_Arrow_And_Takes_The_Clicked_Item()
        Start("GuiComboScene")
        Dim cell As Vector2 = Windows.mText.CharSize
        Dim window As New TZPanel(0, 0, 400, 300)
        Dim combo As New TZCombo(50, 50, 200, 100, "none")
        combo.Items.AddRange({"one", "two", "three"})
        window.Add(combo)
        Windows.Add(window)
        Try
            ' Collapsed, the combo is one text row high, whatever height it was given.
            Assert.Equal(cell.Y, combo.Size.Y)
            ' The click lands one cell in from the right edge, halfway down the first row.
            Click(CInt(250 - cell.X), CInt(50 + cell.Y / 2))
            ' Three items make the list 60 pixels high.
            Assert.Equal(cell.Y + 60, combo.Size.Y)
            ' "v" is the arrow button's text; the visible rows are the other buttons.
            Dim rows = combo.Controls.OfType(Of TZButton)().Where(Function(b) b.Text <> "v" AndAlso b.Visible).ToList()
            Assert.Equal({"one", "two", "three"}, rows.Select(Function(b) b.Text).ToArray())
            ' This point is 50 pixels below the list's top edge, which falls on the third row, so
            ' the click picks "three".
            Click(100, CInt(50 + cell.Y + 50))
            Assert.Equal("three", combo.Value)
            Assert.Equal(cell.Y, combo.Size.Y)
            Assert.False(rows.Any(Function(c) c.Visible))
        Finally
            Finish(window)
        End Try
    End Sub

    <Fact>
    Public Sub Controls_Queue_Border_Background_Caption_And_Image_Each_Frame()
        Start("GuiDrawScene")
        Dim cell As Vector2 = Windows.mText.CharSize
        Dim window As New TZPanel(0, 0, 640, 480)
        Dim button As New TZButton(40, 300, 100, 30, "OK")
        Dim picture As New TZPicture(200, 100, 64, 32) With {.Image = New Texture.TZTexture(IO.Path.Combine(F.DataPath, "checker.png"), "GuiChecker"), .Texture_Source = New Vector4(2, 4, 8, 6)}
        window.Add(picture)
        window.Add(button)
        Windows.Add(window)
        Try
            For n As Integer = 1 To 50
                F.Frame()
                ' The texture may not be loaded at once: up to 50 frames are tried, with 20 ms
                ' sleeps in between, and one more frame is drawn after it loads.
                If picture.Image.Loaded Then Exit For
                Threading.Thread.Sleep(20)
            Next
            Assert.True(picture.Image.Loaded)
            F.Frame()
            ' The button is drawn last: eight border pieces, then its background, then its caption.
            Dim quads As Single()() = Drawn(Windows.mSprite, 9)
            ' The first border piece is a 2x2 corner, two pixels up and left of the button at
            ' (40,300).
            Assert.Equal({38.0F, 298.0F, 2.0F, 2.0F}, quads(0).Skip(8).Take(4).ToArray())
            Assert.Equal({0.0F, 120 / 255.0F, 215 / 255.0F, 1.0F}, quads(0).Take(4).ToArray())
            Assert.Equal({40.0F, 300.0F, 100.0F, 30.0F}, quads(8).Skip(8).Take(4).ToArray())
            Assert.Equal(225 / 255.0F, quads(8)(0), 4)
            Dim glyphs As Single()() = Drawn(Nothing, 2)
            ' The 2-character caption is centred on the button: its centre is (40+50, 300+15) =
            ' (90,315), so "O" starts one cell left of 90 and half a cell above 315.
            Assert.Equal(90 - cell.X, glyphs(0)(8), 2)
            Assert.Equal(315 - cell.Y / 2, glyphs(0)(9), 2)
            Assert.Equal(90.0F, glyphs(1)(8), 2)

            ' The picture's image: cropped to Texture_Source, or whole, stretched over the control.
            button.Dispose()
            F.Frame()
            ' Floats 4-7 take Texture_Source as given; floats 8-11 are the picture's rectangle.
            Assert.Equal({2.0F, 4.0F, 8.0F, 6.0F, 200.0F, 100.0F, 64.0F, 32.0F}, Drawn(Windows.mSprite, 1)(0).Skip(4).Take(8).ToArray())
            picture.Texture_Source = Vector4.Zero
            F.Frame()
            ' A zero Texture_Source draws the whole image, from (0,0) to its width and height.
            Assert.Equal({0.0F, 0.0F, CSng(picture.Image.Width), CSng(picture.Image.Height)}, Drawn(Windows.mSprite, 1)(0).Skip(4).Take(4).ToArray())
        Finally
            Finish(window)
            ' The test created this texture, and it disposes of it after the controls.
            picture.Image.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Disposing_A_Child_Keeps_Sorting_And_Each_Press_Can_Move_Focus()
        Start("GuiFocusScene")
        Dim window As New TZPanel(20, 20, 300, 100)
        Dim a As New TZButton(10, 10, 50, 30, "a"), b As New TZButton(70, 10, 50, 30, "b"), c As New TZButton(130, 10, 50, 30, "c")
        window.Add(a) : window.Add(b) : window.Add(c)
        Windows.Add(window)
        Try
            a.Dispose()
            ' When a is disposed, the remaining children are renumbered from 0.
            Assert.Equal({0, 1}, {b.ID, c.ID})
            ' (175,45) is over c, which spans absolute (150,30)-(200,60). b spans
            ' (90,30)-(140,60).
            Click(175, 45)
            Assert.True(c.Focused)
            window.BringToFront()
            Click(115, 45)
            Assert.True(b.Focused)
            ' A press on c released outside it, then a click on b.
            MoveTo(175, 45) : F.Frame()
            Press(175, 45) : F.Frame()
            MoveTo(400, 300, MouseButtons.Left) : F.Frame()
            Release(400, 300) : F.Frame()
            Click(115, 45)
            ' The press on c was released away from it, and the later click on b still moves the
            ' focus.
            Assert.True(b.Focused And Not c.Focused)
            ' Each child's ID is its place in the list, which tab order reads.
            Dim kids As List(Of TZControl) = window.Controls.ToList()
            ' After the clicks, b, the last one pressed, ends up last in the list.
            Assert.Equal({c, b}, kids)
            Assert.Equal({0, 1}, kids.Select(Function(k) k.ID))
        Finally
            Finish(window)
        End Try
    End Sub

    <Fact>
    Public Sub Hidden_Controls_Take_No_Mouse_And_The_Wheel_Reaches_The_Control_Under_It()
        Start("GuiHiddenScene")
        Dim window As New TZPanel(20, 20, 200, 100)
        Dim button As New TZButton(10, 10, 100, 30, "w") With {.Visible = False}
        window.Add(button)
        Windows.Add(window)
        Dim log As New List(Of String)
        AddHandler button.MouseEnter, Sub(s, e) log.Add("Enter")
        AddHandler button.MouseDown, Sub(s, e) log.Add("Down")
        AddHandler button.Click, Sub(s, e) log.Add("Click")
        AddHandler button.MouseWheel, Sub(s, e) log.Add("Wheel" & e.Delta)
        Try
            ' The hidden button takes no part of this click.
            Click(80, 45)
            button.Visible = True : window.Visible = False
            MoveTo(81, 45) : F.Frame()
            ' A hidden window hides its visible child as well: nothing is under the mouse.
            Assert.False(Windows.MouseIsInside)
            Assert.Empty(log)
            window.Visible = True
            MoveTo(80, 45) : F.Frame()
            Raise("OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 80, 45, 120)) : F.Frame()
            ' The wheel event goes to the control under the mouse and carries the delta of 120.
            Assert.Equal({"Enter", "Wheel120"}, log.ToArray())
        Finally
            Finish(window)
        End Try
    End Sub

    <Fact>
    Public Sub Typed_Keys_Reach_The_Focused_Control_And_Still_The_Game()
        Start("GuiKeysScene")
        Dim window As New TZPanel(20, 20, 200, 100)
        Dim button As New TZButton(10, 10, 100, 30, "k")
        window.Add(button)
        Windows.Add(window)
        Dim log As New List(Of String)
        AddHandler button.KeyDown, Sub(s, e) log.Add("Down" & e.KeyCode.ToString())
        AddHandler button.KeyPress, Sub(s, e) log.Add("Press" & e.KeyChar)
        AddHandler button.KeyUp, Sub(s, e) log.Add("Up" & e.KeyCode.ToString())
        Try
            Click(80, 45)
            Assert.True(button.Focused)
            Raise("OnKeyDown", New KeyEventArgs(Keys.F5)) : Raise("OnKeyUp", New KeyEventArgs(Keys.F5))
            Raise("OnKeyDown", New KeyEventArgs(Keys.A)) : Raise("OnKeyPress", New KeyPressEventArgs("a"c)) : Raise("OnKeyUp", New KeyEventArgs(Keys.A))
            F.Frame()
            ' F5's down and up reach the focused button. The letter reaches it only as a press:
            ' the A key's own down and up are not logged.
            Assert.Equal({"DownF5", "UpF5", "Pressa"}, log.ToArray())
            ' The game's input still reads the same keys, whether or not a control took them.
            Assert.Equal("{F5}a", Input.Key_Read_Pressed())
            ' A later frame hands on only what was typed since.
            Raise("OnKeyPress", New KeyPressEventArgs("b"c)) : F.Frame()
            Assert.Equal("Pressb", log.Last())
            ' Only the new press was added, so the earlier three entries were not handed on again.
            Assert.Equal(4, log.Count)
            Assert.Equal("b", Input.Key_Read_Pressed())
        Finally
            Finish(window)
        End Try
    End Sub

    <Fact>
    Public Sub Combo_Rows_Follow_Its_Items_And_A_Lone_Colour_Separator_Is_Text()
        Start("GuiComboItemsScene")
        Dim window As New TZPanel(0, 0, 400, 300)
        Dim combo As New TZCombo(50, 50, 200, 100, "Item #1")
        combo.Items.AddRange({"one", "two", "three"})
        window.Add(combo)
        Windows.Add(window)
        Try
            F.Frame()
            combo.Items.RemoveAt(2) : F.Frame()
            ' The controls are one row per item plus two others: 2 rows + 2 after the removal, 3 +
            ' 2 after the add.
            Assert.Equal(4, combo.Controls.Count)
            combo.Items.Add("four") : F.Frame()
            Assert.Equal(5, combo.Controls.Count)
            ' The lone "#" in the starting text is no colour code, so the value keeps its text
            ' unchanged.
            Assert.Equal("Item #1", combo.Value)
            ' An item replaced in place shows in its row.
            combo.Items(0) = "uno" : F.Frame()
            ' Leaving out the arrow's "v" leaves the row captions, in item order.
            Assert.Equal({"uno", "two", "four"}, combo.Controls.OfType(Of TZButton)().Select(Function(r) r.Text).Where(Function(t) t <> "v"))
        Finally
            Finish(window)
        End Try
    End Sub

End Class
