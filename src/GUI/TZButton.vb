' A clickable text control built on TZControl. When rendered, it centres its text within its own
' bounds and then draws the base control and its children. Mouse events raised by the base control
' drive its look: each press, hover, leave or release assigns UpColor, DownColor or HoverColor to
' BackColor, and the border width narrows on hover and returns to mBorderSizeSaved on leave or
' release. The constructor assigns in a set order because the Text and AutoSize setters read
' Font_Scale, Text and mSavedSize.
Imports ValdeNor.Windows
Namespace GUI
    Public Class TZButton
        Inherits TZControl
        Public Sub New(X As Integer, Y As Integer, Width As Integer, Height As Integer, Text As String)
            Me.New(New Vector2(X, Y), New Vector2(Width, Height), Text)
        End Sub
        Public Sub New(Position As Vector2, Size As Vector2, Text As String)
            MyBase.New()
            Me.Position = Position
            Me.Size = Size
            ' This must be captured before AutoSize is assigned below, because setting AutoSize to
            ' False copies mSavedSize back into Size.
            mSavedSize = Size
            ' Font_Scale is set before Text because the Text setter caches the half text size
            ' using the current Font_Scale; with the order reversed, the cache would be built with
            ' scale 0.
            Me.Font_Scale = 1
            Me.BorderSize = 2
            Me.Text = Text
            Me.AutoSize = False
            Me.Texture_Source = New Vector4(0, 0, 0, 0)
            Me.CanRaiseEvents = True
            ' With Flat, the press and release handlers never switch to Down or Up, since they act
            ' only on those two styles; only the colours change.
            BorderStyle = eBorderStyle.Flat
            Me.ForeColor = Drawing.SystemColors.ControlText
            Me.BorderColor = Drawing.Color.FromArgb(0, 120, 215)
            UpColor = Drawing.Color.FromArgb(225, 225, 225)
            DownColor = Drawing.Color.FromArgb(204, 228, 247)
            HoverColor = Drawing.Color.FromArgb(229, 241, 251)
            Me.BackColor = UpColor
        End Sub
        Protected Overrides Sub Render()
            If Visible Then
                ' The text is centred within the control. For example, with Position (10,10), Size
                ' (100,30) and a text size of (40,10), the text is placed at (10-20+50, 10-5+15) =
                ' (40,20).
                Windows.mText.Write_Text(Text, Position - TextSize_Div2 + Size * 0.5F, ForeColor, Font_Scale)
                MyBase.Render()
                Render_Children()
            End If
        End Sub
        Private Sub Button_MouseDown(sender As TZControl, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
            ' Only an Up border turns to Down here, so the border style is left alone for any
            ' other style.
            If BorderStyle = eBorderStyle.Up Then BorderStyle = eBorderStyle.Down
            BackColor = DownColor
        End Sub
        Private Sub Button_MouseHover(sender As TZControl, e As EventArgs) Handles Me.MouseHover
            BackColor = HoverColor
            ' Half the saved size, so it holds while hovered: 2 gives 1; 5 gives 2.5, which CInt
            ' rounds to even as 2.
            mBorderSize = CInt(Math.Max(Math.Min(mBorderSizeSaved, 1), mBorderSizeSaved / 2))
        End Sub
        Private Sub Button_MouseLeave(sender As TZControl, e As EventArgs) Handles Me.MouseLeave
            BackColor = UpColor
            ' Leaving the control while the button is held returns a Down border to Up, so the
            ' button does not look pressed once the pointer is outside it.
            If BorderStyle = eBorderStyle.Down Then BorderStyle = eBorderStyle.Up
            mBorderSize = mBorderSizeSaved
        End Sub
        Private Sub Button_MouseUp(sender As TZControl, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            If BorderStyle = eBorderStyle.Down Then BorderStyle = eBorderStyle.Up
            BackColor = UpColor
            mBorderSize = mBorderSizeSaved
        End Sub

        Property AutoSize As Boolean
            Get
                Return mAutoSize
            End Get
            Set(value As Boolean)
                mAutoSize = value
                ' This branch only grows the control. With 10 cleaned characters, CharSize (8,16)
                ' and scale 1, the needed size is (80,16), so a size of (60,30) becomes (80,30).
                ' Each axis is only raised, never lowered.
                If value Then
                    ' The width is based on the character count that Clean_Text returns, not on
                    ' the raw string length.
                    Dim Length = TZGlobal.Text.Clean_Text(Text, ColorSeparator).Length
                    Dim mSize = New Vector2(Length * Windows.mText.CharSize.X * Font_Scale, Windows.mText.CharSize.Y * Font_Scale)
                    If Size.X < mSize.X Then Size = New Vector2(mSize.X, Size.Y)
                    If Size.Y < mSize.Y Then Size = New Vector2(Size.X, mSize.Y)
                Else
                    ' This restores the constructor's size, because mSavedSize is assigned only
                    ' there; any Size set later is replaced.
                    Size = mSavedSize
                End If
            End Set
        End Property
        Private mAutoSize As Boolean
        Private mSavedSize As Vector2
        Property Text As String
            Get
                Return mText
            End Get
            Set(value As String)
                mText = value
                ' The centring offset is refreshed only here, so it reflects the Font_Scale in
                ' effect when Text was last assigned. A change to Font_Scale on its own does not
                ' re-centre the text, and a new Text does not re-run the AutoSize growth.
                TextSize_Div2 = Windows.mText.Text_Size(Text, Font_Scale, ColorSeparator) * 0.5F
            End Set
        End Property
        Private mText As String
        Private TextSize_Div2 As Vector2
        ''' <summary>
        ''' Sets the font-scale.
        ''' </summary>
        Property Font_Scale As Single
        Property UpColor As Drawing.Color
        Property DownColor As Drawing.Color
        Property HoverColor As Drawing.Color
    End Class
End Namespace
