' A drop-down picker built from child controls: a centered label showing the chosen text, a narrow
' "v" button to its right, and one hidden row button per item, stacked 20 units apart below that
' top strip. Clicking the label or the arrow toggles the expanded state, growing the height to the
' top strip plus 20 per item and showing the rows. Clicking a row copies its text into the label
' and collapses the list. Render keeps the row buttons in step with Items, so items added to the
' list get rows only after a render.
Namespace GUI
Public Class TZCombo
    Inherits TZControl

    Private WithEvents mLabel_Select As TZLabel
    Private WithEvents mButton As TZButton
    ''' <summary>
    ''' One character cell taken from Windows.mText.CharSize: its height is the collapsed height and
    ''' its width, doubled, is the arrow button's width.
    ''' </summary>
    Private mSizeChar As Vector2
    ''' <summary>
    ''' True while the rows are shown; mButton_Click flips it, while a row click and a focus loss
    ''' only clear it.
    ''' </summary>
    Private mIsExpand As Boolean
    Private mList As List(Of String)
    ''' <summary>
    ''' Starts as an empty array so that Render's count comparison works before any row exists;
    ''' index i holds the row for Items(i).
    ''' </summary>
    Private mButton_List(-1) As TZButton

    Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Value As String)
        Me.New(New Vector2(X, Y), New Vector2(Width, Height), Value)
    End Sub

    Public Sub New(ByVal Position As Vector2, ByVal Size As Vector2, ByVal Value As String)

        Me.ForeColor = Color.White
        Me.BackColor = Color.Gray

        Me.Position = Position
        mSizeChar = Windows.mText.CharSize

        ' The caller's height is ignored, so the control always starts one character line high.
        Me.Size = New Vector2(Size.X, mSizeChar.Y)

        ' Xét thuộc tính
        Me.BorderStyle = eBorderStyle.Flat
        Me.BorderSize = 1
        Me.BorderColor = Color.FromArgb(173, 173, 173)
        Me.HoverColor = Color.FromArgb(229, 241, 251)
        Me.UpColor = Color.FromArgb(225, 225, 225)
        Me.DownColor = Color.FromArgb(204, 228, 247)

        Me.CanRaiseEvents = True
        Me.CanMove = False

        ' Example: a character width of 8 gives _d = 16, so with a width of 120 the label spans 0
        ' to 104 and the arrow sits at X = 104, 16 wide.
        Dim _d As Single = mSizeChar.X * 2

        mLabel_Select = New TZLabel(Vector2.Zero, New Vector2(Size.X - _d, mSizeChar.Y), Value)
        mLabel_Select.TextAlign = eTextAlign.Center
        mLabel_Select.AutoSize = False
        mLabel_Select.BorderStyle = eBorderStyle.None
        mLabel_Select.BackColor = Color.FromArgb(225, 225, 225)

        mButton = New TZButton(New Vector2(Size.X - _d, 0), New Vector2(_d, mSizeChar.Y), "v")
        mButton.AutoSize = False
        mButton.BorderSize = 0
        mButton.BorderStyle = eBorderStyle.None

        Me.Add_Child(mButton)
        Me.Add_Child(mLabel_Select)

        mList = New List(Of String)()
    End Sub

    Protected Overrides Sub Render()
        If (Visible = False) Then Return
        MyBase.Render()

        ' Rows are rebuilt only when the item count differs from the button count. Rows past
        ' the new count are disposed (they leave the children), ReDim Preserve keeps the others,
        ' and new or reused rows always start hidden. With the same count, the texts still
        ' follow items replaced in place.
        If (mList.Count <> mButton_List.Count) Then
            For i As Integer = mList.Count To mButton_List.Count - 1
                mButton_List(i).Dispose()
            Next
            ReDim Preserve mButton_List(0 To mList.Count - 1)
            For i As Integer = 0 To mList.Count - 1
                If (mButton_List(i) Is Nothing) Then
                    ' Row i's top is at the character height plus 20 * i, so with a height of 16,
                    ' row 2 starts at 56; its width is the control's width at the time it is
                    ' built.
                    mButton_List(i) = New TZButton(New Vector2(0, mSizeChar.Y + (i * 20)), New Vector2(Me.Size.X, 20), CStr(mList(i).ToString()))
                    mButton_List(i).BorderStyle = eBorderStyle.Flat
                    mButton_List(i).BorderSize = 0

                    ' Row buttons are not WithEvents fields, so their Click is wired by method
                    ' name and renaming mButton_List_Click breaks this at run time.
                    AttachEvent(mButton_List(i), "Click", Me, "mButton_List_Click")

                    Me.Add_Child(mButton_List(i))
                    mButton_List(i).Visible = False
                Else
                    mButton_List(i).Text = mList(i).ToString()
                    mButton_List(i).Position = New Vector2(0, mSizeChar.Y + (i * 20))
                    mButton_List(i).Visible = False
                End If
            Next
        Else
            For i As Integer = 0 To mList.Count - 1
                If mButton_List(i).Text <> mList(i) Then mButton_List(i).Text = mList(i)
            Next
        End If

        Render_Children()
    End Sub

    Public ReadOnly Property Items() As List(Of String)
        Get
            Return mList
        End Get
    End Property

    Public Property Value() As String
        Get
            Return mLabel_Select.Text
        End Get
        Set(ByVal value As String)
            mLabel_Select.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Expanding uses the current item count, so 3 items with a character height of 16 give a
    ''' height of 76; rows appear only if Render has already built them.
    ''' </summary>
    Private Sub mButton_Click(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mButton.Click
        Me.OnGotFocus(Me)
        If (mIsExpand = False) Then
            Me.Size = New Vector2(Me.Size.X, mSizeChar.Y + (20 * mList.Count))
        Else
            Me.Size = New Vector2(Me.Size.X, mSizeChar.Y)
        End If

        mIsExpand = Not mIsExpand

        Visible_Button_Child(mIsExpand)
    End Sub

    ''' <summary>
    ''' Forwards to the same toggle, so both parts of the top strip open and close the list.
    ''' </summary>
    Private Sub mLabel_Select_Click(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mLabel_Select.Click
        Me.OnGotFocus(Me)
        mButton_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Pressing, hovering and releasing the arrow recolor the label rather than the arrow itself.
    ''' </summary>
    Private Sub mButton_MouseDown(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mButton.MouseDown
        mButton.BorderStyle = eBorderStyle.None
        mLabel_Select.BackColor = Me.DownColor
    End Sub

    Private Sub mButton_MouseHover(ByVal sender As TZControl, ByVal e As System.EventArgs) Handles mButton.MouseHover
        mButton.BorderStyle = eBorderStyle.None
        mLabel_Select.BackColor = Me.HoverColor
    End Sub

    Private Sub mButton_MouseUp(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mButton.MouseUp
        mButton.BorderStyle = eBorderStyle.None
        mLabel_Select.BackColor = Me.UpColor
    End Sub

    Private Sub mButton_MouseLeave(ByVal sender As TZControl, ByVal e As System.EventArgs) Handles mButton.MouseLeave
        mLabel_Select.BackColor = Me.UpColor
    End Sub

    Private Sub mButton_List_Click(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Only a sender whose exact type is TZButton changes the value; any click still collapses
        ' the list.
        If sender.GetType() Is GetType(TZButton) Then
            Dim btn As TZButton = CType(sender, TZButton)
            mLabel_Select.Text = btn.Text
        End If

        Me.Size = New Vector2(Me.Size.X, mSizeChar.Y)
        Visible_Button_Child(False)
        mIsExpand = False
    End Sub

    Private Sub Visible_Button_Child(ByVal Visible As Boolean)

        ' Touches only the rows built so far, not items added since the last render.
        For i As Integer = 0 To mButton_List.Length - 1
            mButton_List(i).Visible = Visible
        Next

    End Sub

    Private Sub Combo_LostFocus(ByVal sender As TZControl) Handles Me.LostFocus
        ' The list stays open when the sender has the arrow button's MyIndex or has this combo as
        ' Parent; any other sender collapses it if expanded.
        If (sender.MyIndex = mButton.MyIndex) Then
            Exit Sub
        End If

        If sender.Parent Is Me Then
            Exit Sub
        End If

        If mIsExpand Then
            Me.Size = New Vector2(Me.Size.X, mSizeChar.Y)
            Visible_Button_Child(False)
            mIsExpand = False
        End If

    End Sub

    ''' <summary>
    ''' eventName must name an event on the target's type, and methodName a method of methodOwner
    ''' whose signature matches that event's delegate type.
    ''' </summary>
    Private Sub AttachEvent(ByVal target As Object, ByVal eventName As String, ByVal methodOwner As Object, ByVal methodName As String)

        Dim ei As System.Reflection.EventInfo = target.GetType().GetEvent(eventName)
        Dim handler As System.Delegate
        handler = [Delegate].CreateDelegate(ei.EventHandlerType, methodOwner, methodName)
        ei.AddEventHandler(target, handler)

    End Sub

    ''' <summary>
    ''' State colors used for the top strip's feedback, set in the constructor.
    ''' </summary>
    Public Property UpColor As System.Drawing.Color
    Public Property DownColor As System.Drawing.Color
    Public Property HoverColor As System.Drawing.Color

    Private Sub mLabel_Select_MouseHover(ByVal sender As TZControl, ByVal e As System.EventArgs) Handles mLabel_Select.MouseHover
        mLabel_Select.BackColor = Me.HoverColor
        mButton.BackColor = Me.HoverColor
    End Sub

    Private Sub mLabel_Select_MouseLeave(ByVal sender As TZControl, ByVal e As System.EventArgs) Handles mLabel_Select.MouseLeave
        mLabel_Select.BackColor = Me.UpColor
        mButton.BackColor = Me.UpColor
        ' Leaving the label restores the saved border color along with the resting colors of both
        ' parts.
        Me.mBorderColor = Me.mBorderColorSaved
    End Sub

    Private Sub mLabel_Select_MouseUp(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mLabel_Select.MouseUp
        mLabel_Select.BackColor = Me.UpColor
        mButton.BackColor = Me.UpColor
        Me.mBorderColor = Me.mBorderColorSaved
    End Sub

    Private Sub mLabel_Select_MouseDown(ByVal sender As TZControl, ByVal e As System.Windows.Forms.MouseEventArgs) Handles mLabel_Select.MouseDown
        ' Pressing the label colors both the label and the arrow, unlike pressing the arrow, which
        ' colors only the label.
        mLabel_Select.BackColor = Me.DownColor
        mButton.BackColor = Me.DownColor
    End Sub
End Class
End Namespace
