Namespace Manager
    ''' <summary>
    ''' Keyboard, mouse and joypad state, fed by the WinForms events of the engine's windows. It is
    ''' created before any window exists, so each reader hooks the windows TZEngine has made since.
    ''' Mouse positions are client pixels of the window the event came from. "Pressed" means
    ''' released this frame (a click); Clear_MouseState, called by Render_End, ends the frame.
    ''' </summary>
    Public Class TZInput

        Private Shared _Instance As TZInput
        Private Shared ReadOnly mylock As New Object

        Private ReadOnly mEngine As TZEngine = TZEngine.Instance
        Private ReadOnly mHooked As New List(Of System.Windows.Forms.Control)
        Private ReadOnly mHookedForms As New List(Of System.Windows.Forms.Form)

        Private mPosition As Vector2
        Private mHavePosition As Boolean
        Private mRelative As Vector3
        Private ReadOnly mDown(4) As Boolean
        Private ReadOnly mReleased(4) As Boolean
        Private ReadOnly mKeys As New System.Text.StringBuilder
        ' The same keys for the GUI, read apart so that the game's buffer is left as it is.
        Private ReadOnly mKeysGui As New System.Text.StringBuilder
        Private mJoypadPressed As Boolean

        Public Shared Function Instance() As TZInput
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New TZInput
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub New()
        End Sub

#Region "Window hooks"
        ' Mouse events come from each window's render control, key events from its form (with
        ' KeyPreview, so the keys arrive whichever child control has the focus).
        Private Sub Hook_Windows()
            Dim myWindows = mEngine.mWindows
            If myWindows Is Nothing Then Exit Sub
            SyncLock mHooked
                For i As Integer = 0 To myWindows.Count - 1
                    Dim Ctrl As System.Windows.Forms.Control = myWindows(i).Control
                    If Ctrl Is Nothing OrElse mHooked.Contains(Ctrl) Then Continue For
                    mHooked.Add(Ctrl)
                    AddHandler Ctrl.MouseMove, AddressOf Window_MouseMove
                    AddHandler Ctrl.MouseDown, AddressOf Window_MouseDown
                    AddHandler Ctrl.MouseUp, AddressOf Window_MouseUp
                    AddHandler Ctrl.MouseWheel, AddressOf Window_MouseWheel
                    Dim Frm As System.Windows.Forms.Form = Ctrl.FindForm()
                    If Frm IsNot Nothing AndAlso Not mHookedForms.Contains(Frm) Then
                        mHookedForms.Add(Frm)
                        Frm.KeyPreview = True
                        AddHandler Frm.KeyDown, AddressOf Window_KeyDown
                        AddHandler Frm.KeyPress, AddressOf Window_KeyPress
                    End If
                Next
            End SyncLock
        End Sub

        Private Shared Function Button_Index(Button As System.Windows.Forms.MouseButtons) As Integer
            Select Case Button
                Case System.Windows.Forms.MouseButtons.Left : Return eMouseButton.Button_1
                Case System.Windows.Forms.MouseButtons.Right : Return eMouseButton.Button_2
                Case System.Windows.Forms.MouseButtons.Middle : Return eMouseButton.Button_3
                Case System.Windows.Forms.MouseButtons.XButton1 : Return eMouseButton.Button_4
                Case System.Windows.Forms.MouseButtons.XButton2 : Return eMouseButton.Button_5
            End Select
            Return -1
        End Function

        Private Sub Window_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            If mHavePosition Then
                mRelative.X += e.X - mPosition.X
                mRelative.Y += e.Y - mPosition.Y
            End If
            mPosition = New Vector2(e.X, e.Y)
            mHavePosition = True
        End Sub

        Private Sub Window_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            Dim i As Integer = Button_Index(e.Button)
            If i >= 0 Then mDown(i) = True
        End Sub

        Private Sub Window_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            Dim i As Integer = Button_Index(e.Button)
            If i >= 0 Then
                mDown(i) = False
                mReleased(i) = True
            End If
        End Sub

        Private Sub Window_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            mRelative.Z += e.Delta
        End Sub

        ' Keys that type no character are recorded by name in braces, as SendKeys writes them.
        Private Sub Window_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.F1 To System.Windows.Forms.Keys.F24,
                     System.Windows.Forms.Keys.PageUp To System.Windows.Forms.Keys.Down,
                     System.Windows.Forms.Keys.Insert, System.Windows.Forms.Keys.Delete
                    Key_Add("{" & e.KeyCode.ToString().ToUpper() & "}")
            End Select
        End Sub

        Private Sub Window_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
            Key_Add(e.KeyChar)
        End Sub

        ' Each typed key goes to the game's buffer and to the GUI's.
        Private Sub Key_Add(Typed As String)
            SyncLock mKeys
                mKeys.Append(Typed)
                mKeysGui.Append(Typed)
            End SyncLock
        End Sub
#End Region

#Region "Mouse"
        ''' <summary>Cursor position in client pixels, origin top-left.</summary>
        Public ReadOnly Property Mouse_Position As Vector2
            Get
                Hook_Windows()
                Return mPosition
            End Get
        End Property

        ''' <summary>Movement since the last Clear_MouseState in X and Y; wheel delta in Z.</summary>
        Public ReadOnly Property Mouse_Position_Relative As Vector3
            Get
                Hook_Windows()
                Return mRelative
            End Get
        End Property

        ''' <summary>The button is held down.</summary>
        Public Function Mouse_Buttons(Button As eMouseButton) As Boolean
            Hook_Windows()
            Return mDown(Button)
        End Function

        ''' <summary>The button was released (clicked) this frame.</summary>
        Public Function Mouse_Buttons_Pressed(Button As eMouseButton) As Boolean
            Hook_Windows()
            Return mReleased(Button)
        End Function

        ''' <summary>Any button was released (clicked) this frame.</summary>
        Public Function Mouse_Buttons_Pressed() As Boolean
            Hook_Windows()
            Return Array.IndexOf(mReleased, True) >= 0
        End Function

        ''' <summary>Ends the mouse frame: clears the clicks, the movement and the wheel.</summary>
        Public Sub Clear_MouseState()
            Hook_Windows()
            Array.Clear(mReleased, 0, mReleased.Length)
            mRelative = New Vector3(0, 0, 0)
        End Sub
#End Region

#Region "Keyboard"
        ''' <summary>The keys typed since the last call ("" when none); reading consumes them.</summary>
        Public Function Key_Read_Pressed() As String
            Hook_Windows()
            Return Key_Take(mKeys)
        End Function

        ''' <summary>The keys typed since the last call, for the window manager; the game's keys stay.</summary>
        Friend Function Key_Read_Gui() As String
            Return Key_Take(mKeysGui)
        End Function

        Private Function Key_Take(Keys As System.Text.StringBuilder) As String
            SyncLock mKeys
                Dim Text As String = Keys.ToString()
                Keys.Clear()
                Return Text
            End SyncLock
        End Function

        Public Sub Clear_KeysStates()
            SyncLock mKeys
                mKeys.Clear()
                mKeysGui.Clear()
            End SyncLock
        End Sub
#End Region

#Region "Joypad"
        ''' <summary>Polls the game pads. No pad host is reachable here, so none is found.</summary>
        Public Sub Joypad_Polls()
            Hook_Windows()
            mJoypadPressed = False
        End Sub

        ''' <summary>A pad button was pressed since the last poll.</summary>
        Public ReadOnly Property Joypad_KeyPressed As Boolean
            Get
                Return mJoypadPressed
            End Get
        End Property
#End Region

        ''' <summary>Unhooks the windows and clears the singleton.</summary>
        Public Sub Dispose()
            SyncLock mHooked
                For Each Ctrl In mHooked
                    RemoveHandler Ctrl.MouseMove, AddressOf Window_MouseMove
                    RemoveHandler Ctrl.MouseDown, AddressOf Window_MouseDown
                    RemoveHandler Ctrl.MouseUp, AddressOf Window_MouseUp
                    RemoveHandler Ctrl.MouseWheel, AddressOf Window_MouseWheel
                Next
                For Each Frm In mHookedForms
                    RemoveHandler Frm.KeyDown, AddressOf Window_KeyDown
                    RemoveHandler Frm.KeyPress, AddressOf Window_KeyPress
                Next
                mHooked.Clear()
                mHookedForms.Clear()
            End SyncLock
            SyncLock mylock
                If _Instance Is Me Then _Instance = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
