' Draws multi-line text as a GUI control. Setting Text wraps it to the control's width, splits it
' into lines and marks the layout stale. The next Render runs Calculate_Alignement once to measure
' each line and set its horizontal offset for TextAlign. With AutoSize, that pass also enlarges
' the control to fit. Render then writes each line through the window manager's font, one line
' height apart, and then draws the base control and its children.
Imports ValdeNor.Graphics
Imports ValdeNor.Engine
Imports ValdeNor.Manager
Imports SlimDX

Namespace GUI
    Public Class TZLabel
        Inherits TZControl

#Region "Declaration"
        Private mText As String
        ''' <summary>
        ''' Holds one offset per line, subtracted from the control's horizontal centre when drawing.
        ''' Only X is used.
        ''' </summary>
        Private TextSize_Div2() As Vector2

        Private mAutoSize As Boolean
        Private mSplitted() As String
        Private mLineCount As Integer
        Private mInc As Integer
        Private mCleanedText As String
        Private mMaxTextSize As Integer
        Private mCalcSizeX, mCalcSizeY As Integer
        Private mNeedCalculate As Boolean
        Private mTextAlign As eTextAlign
#End Region

#Region "Constructors"
        Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Text As String)
            Me.New(New Vector2(X, Y), New Vector2(Width, Height), Text)
        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Size As Vector2, ByVal Text As String)
            MyBase.New()
            Me.ForeColor = System.Drawing.SystemColors.ControlText
            Me.BackColor = Drawing.Color.FromArgb(240, 240, 240)

            Me.Position = Position
            Me.Size = Size
            ' Font_Scale and Size are set before Text because the Text setter wraps with them.
            Me.Font_Scale = 1
            Me.BorderStyle = eBorderStyle.None
            Me.BorderColor = Drawing.Color.Black
            Me.BorderSize = 1
            Me.TextAlign = eTextAlign.Right

            Me.Text = Text

            Me.AutoSize = True
            Me.CanRaiseEvents = True
        End Sub
#End Region
        Protected Overrides Sub Render()
            If Not Visible Then Exit Sub
            If mNeedCalculate Then
                Calculate_Alignement()
            End If
            For mInc = 0 To mLineCount - 1
                ' Each line starts at Position.X + Size.X/2 minus its offset, mInc line heights
                ' down. Alpha is the lower of the parent's background alpha and ForeColor's.
                Windows.mText.Write_Text(mSplitted(mInc), (Position - TextSize_Div2(mInc)) + New Vector2(Size.X * 0.5F, 0.0F) + New Vector2(0, mInc * Windows.mText.CharSize.Y * Font_Scale), Drawing.Color.FromArgb(Math.Min(Parent.BackColor.A, ForeColor.A), ForeColor), Font_Scale)
            Next
            MyBase.Render()
            Render_Children()
        End Sub

        Public Property AutoSize As Boolean
            Get
                Return mAutoSize
            End Get
            Set(ByVal value As Boolean)
                mAutoSize = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                ' VB compares Nothing as an empty string. So a new label given "" or Nothing keeps
                ' mSplitted Nothing, and nothing is drawn.
                If value <> mText Then
                    mText = value
                    ' Wrapping uses the current Size.X and Font_Scale. Later changes to either
                    ' take effect only when Text changes.
                    value = TZGlobal.Text.Word_Split(value, CInt(Size.X), Font_Scale, Windows.mText.CharSize)
                    mSplitted = Split(value, vbNewLine)
                    mNeedCalculate = True
                End If
            End Set
        End Property

        Public Property TextAlign As eTextAlign
            Get
                Return mTextAlign
            End Get
            Set(ByVal value As eTextAlign)
                mTextAlign = value
                ' The flag is set only once lines exist, so setting alignment in the constructor
                ' never runs Calculate_Alignement on Nothing.
                If mSplitted IsNot Nothing Then mNeedCalculate = True
            End Set
        End Property

        Private Sub Calculate_Alignement()
            mNeedCalculate = False
            mMaxTextSize = 0
            ReDim TextSize_Div2(mSplitted.Length - 1)
            For mInc = 0 To mSplitted.Length - 1
                mCleanedText = TZGlobal.Text.Clean_Text(mSplitted(mInc), ColorSeparator)
                ' Assumes every character is CharSize.X wide, measured on the text returned by
                ' Clean_Text.
                mCalcSizeX = CInt(mCleanedText.Length * Windows.mText.CharSize.X * Font_Scale)
                If mCalcSizeX > mMaxTextSize Then mMaxTextSize = mCalcSizeX
                'calculate text alignment
                Select Case TextAlign
                    Case eTextAlign.Left
                        TextSize_Div2(mInc) = New Vector2(Size.X * 0.5F, 0.0F)
                    Case eTextAlign.Center
                        TextSize_Div2(mInc) = New Vector2((mCleanedText.Length * Windows.mText.CharSize.X * Font_Scale) * 0.5F, 0.0F)
                    Case eTextAlign.Right
                        TextSize_Div2(mInc) = New Vector2(mCleanedText.Length * Windows.mText.CharSize.X * Font_Scale - (Size.X * 0.5F), 0.0F)
                End Select
            Next

            'if autosize, adjust control size
            If AutoSize Then
                If Size.X < mMaxTextSize Then
                    Dim oldHalf As Single = Size.X * 0.5F
                    Size = New Vector2(mMaxTextSize, Size.Y)
                    For mInc = 0 To mSplitted.Length - 1
                        ' Widening shifts the centre by the change in half width. Going from 100
                        ' to 140 adds 20 to Left offsets, and a 140-pixel Right line goes from 90
                        ' to 70. Center offsets stay unchanged.
                        If TextAlign = eTextAlign.Left Then TextSize_Div2(mInc).X += Size.X * 0.5F - oldHalf
                        If TextAlign = eTextAlign.Right Then TextSize_Div2(mInc).X -= Size.X * 0.5F - oldHalf
                    Next
                End If
                mCalcSizeY = CInt(mSplitted.Length * Windows.mText.CharSize.Y * Font_Scale)
                If Size.Y < mCalcSizeY Then Size = New Vector2(Size.X, mCalcSizeY)

                mLineCount = mSplitted.Length
            Else
                ' Only lines that fit the height are drawn. CInt rounds, so a 26-pixel height with
                ' 10-pixel lines gives 3. The offset array is trimmed to match.
                mLineCount = Math.Min(CInt(Size.Y / (Windows.mText.CharSize.Y * Font_Scale)), mSplitted.Length)
                ReDim Preserve TextSize_Div2(mLineCount - 1)
            End If
        End Sub

        Public Property Font_Scale As Single
    End Class
End Namespace
