Namespace Graphics
    ''' <summary>
    ''' Bitmap font: the glyphs of one System.Drawing font are drawn white into a texture, in
    ''' cells of one fixed size (CharSize), and every character written becomes one sprite
    ''' instance of that texture, tinted with its colour. 2D text (screen pixels, top-left
    ''' origin) and 3D text (a World matrix) are queued in two separate sprites and handed to the
    ''' sprite batch by RenderText. Colour runs are written as Color_Separator, the colour's ARGB
    ''' integer, Color_Separator (TZGlobal.Colors.ColorString); "~-65536~abc" draws "abc" red.
    ''' </summary>
    Public Class TZFont
        Implements IDisposable

        ' The atlas holds characters 32 to 126 and 160 to 255, 16 to a row; any other character
        ' is drawn as "?".
        Private Const Columns As Integer = 16
        Private Const Glyph_Count_Total As Integer = 95 + 96

        Private ReadOnly Manager As ValdeNor.Manager.TZManager
        Private mBitmap As Bitmap
        Private mTexture As ValdeNor.Texture.TZTexture
        ' Index 0 holds the 2D queue, index 1 the 3D queue.
        Private ReadOnly mSprites(1) As TZSprite
        Private mCell As Vector2
        Private mKerning As Single
        Private mColor_Separator As String = "~"

        ''' <summary>
        ''' Builds the glyph texture. Size is the font's em height in pixels. Shadow adds a black
        ''' copy one pixel down-right of each glyph and Borderline a one-pixel black outline; both
        ''' make the cell larger. A family that is not installed falls back to the system's
        ''' default font.
        ''' </summary>
        Public Sub New(ByVal FontName As String, ByVal Size As Single, ByVal Style As FontStyle, ByVal Effect As eTextEffect)
            Manager = ValdeNor.Manager.TZManager.Instance
            Manager.mLog.Write("NEW CLASS: FONT (" & FontName & " " & Size & " " & Style.ToString & ")", eLogState.Creation)

            Dim myPad As Integer = 0
            If Effect = eTextEffect.Shadow Then myPad = 1
            If Effect = eTextEffect.Borderline Then myPad = 2

            Using myFont As New Font(FontName, Size, Style, GraphicsUnit.Pixel)
                Using myTypo As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
                    myTypo.FormatFlags = myTypo.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces

                    ' The cell is as wide as the widest glyph and as high as the font's line.
                    Dim myWidth As Single = 1
                    Dim myHeight As Single = 1
                    Using myMeasure As New Bitmap(1, 1)
                        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(myMeasure)
                            For i As Integer = 0 To Glyph_Count_Total - 1
                                myWidth = Math.Max(myWidth, g.MeasureString(Glyph_Char(i), myFont, PointF.Empty, myTypo).Width)
                            Next
                            myHeight = Math.Max(myHeight, myFont.GetHeight(g))
                        End Using
                    End Using
                    mCell = New Vector2(CSng(Math.Ceiling(myWidth)) + myPad, CSng(Math.Ceiling(myHeight)) + myPad)

                    Dim myRows As Integer = (Glyph_Count_Total + Columns - 1) \ Columns
                    mBitmap = New Bitmap(Columns * CInt(mCell.X), myRows * CInt(mCell.Y), System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                    Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(mBitmap)
                        g.Clear(Color.Transparent)
                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
                        Using myBack As New SolidBrush(Color.Black), myFore As New SolidBrush(Color.White)
                            For i As Integer = 0 To Glyph_Count_Total - 1
                                Dim mySource As Vector4 = Glyph_Source(i)
                                Dim myChar As String = Glyph_Char(i)
                                Select Case Effect
                                    Case eTextEffect.Shadow
                                        g.DrawString(myChar, myFont, myBack, mySource.X + 1, mySource.Y + 1, myTypo)
                                        g.DrawString(myChar, myFont, myFore, mySource.X, mySource.Y, myTypo)
                                    Case eTextEffect.Borderline
                                        For dy As Integer = -1 To 1
                                            For dx As Integer = -1 To 1
                                                If dx <> 0 OrElse dy <> 0 Then g.DrawString(myChar, myFont, myBack, mySource.X + 1 + dx, mySource.Y + 1 + dy, myTypo)
                                            Next
                                        Next
                                        g.DrawString(myChar, myFont, myFore, mySource.X + 1, mySource.Y + 1, myTypo)
                                    Case Else
                                        g.DrawString(myChar, myFont, myFore, mySource.X, mySource.Y, myTypo)
                                End Select
                            Next
                        End Using
                    End Using
                End Using
            End Using

            ' The name makes the texture's resource key unique, so two fonts never share a cache
            ' entry.
            mTexture = New ValdeNor.Texture.TZTexture("TZFont_" & FontName & "_" & Size & "_" & CInt(Style) & "_" & Manager.mIndex.Get_Index(), mBitmap)

            mSprites(0) = New TZSprite(2048)
            mSprites(1) = New TZSprite(2048)
        End Sub

        ''' <summary>
        ''' Advance from one character to the next (cell width plus Kerning) and line height, in
        ''' pixels at scale 1. Text_Size measures with it, so drawn and measured text agree.
        ''' </summary>
        Public ReadOnly Property CharSize As Vector2
            Get
                Return New Vector2(mCell.X + mKerning, mCell.Y)
            End Get
        End Property

        ''' <summary>
        ''' Pixels added to the advance between characters; negative values pack them closer.
        ''' </summary>
        Public Property Kerning As Single
            Get
                Return mKerning
            End Get
            Set(ByVal value As Single)
                mKerning = value
            End Set
        End Property

        ''' <summary>
        ''' Delimiter of the colour codes that Write_Text reads. The default "~" is the one of
        ''' TZGlobal.Colors.ColorString(Color).
        ''' </summary>
        Public Property Color_Separator As String
            Get
                Return mColor_Separator
            End Get
            Set(ByVal value As String)
                mColor_Separator = value
            End Set
        End Property


        Public Sub Filter(ByVal TextureFilter As eFilter)
            mSprites(0).Filter(TextureFilter)
            mSprites(1).Filter(TextureFilter)
        End Sub

        ''' <summary>
        ''' Size of the text without its colour codes: longest line by line count, in CharSize
        ''' cells times Scale.
        ''' </summary>
        Public Function Text_Size(ByVal Text As String, ByVal Scale As Single, ByVal Separator As String) As Vector2
            Return TZGlobal.Text.Text_Size(Text, Scale, Separator, CharSize)
        End Function

        ''' <summary>
        ''' Queues 2D text; Position is its top-left corner in viewport pixels.
        ''' </summary>
        Public Sub Write_Text(ByVal Text As String, ByVal Position As Vector2, ByVal Color As Color, ByVal Scale As Single)
            Queue_Text(Text, Position, Color, Scale, 0, Matrix.Identity, False)
        End Sub

        ''' <summary>
        ''' Queues 3D text: the glyph quads are laid out as in 2D from Position and then moved by
        ''' World.
        ''' </summary>
        Public Sub Write_Text(ByVal Text As String, ByVal Position As Vector2, ByVal Color As Color, ByVal Scale As Single, ByVal Depth As Single, ByVal World As Matrix)
            Queue_Text(Text, Position, Color, Scale, Depth, World, True)
        End Sub

        ''' <summary>
        ''' A new line (LF) goes back to Position.X one line down; CR takes no room; other
        ''' characters advance by CharSize.X * Scale.
        ''' </summary>
        Private Sub Queue_Text(ByVal Text As String, ByVal Position As Vector2, ByVal Color As Color, ByVal Scale As Single, ByVal Depth As Single, ByVal World As Matrix, ByVal Is3D As Boolean)
            If String.IsNullOrEmpty(Text) Then Exit Sub
            Dim q As Integer = If(Is3D, 1, 0)

            Dim mySprite As TZSprite = mSprites(q)
            Dim myColor As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)
            Dim myAdvance As Single = CharSize.X * Scale
            Dim myX As Single = Position.X
            Dim myY As Single = Position.Y
            Dim mySep As String = mColor_Separator
            Dim i As Integer = 0

            Do While i < Text.Length
                ' A colour code: the span up to the next separator is removed, as Clean_Text does,
                ' and an ARGB integer in it becomes the colour of what follows, faded by the
                ' alpha of Color.
                If Not String.IsNullOrEmpty(mySep) AndAlso String.CompareOrdinal(Text, i, mySep, 0, mySep.Length) = 0 Then
                    Dim myEnd As Integer = Text.IndexOf(mySep, i + mySep.Length, StringComparison.Ordinal)
                    If myEnd <> -1 Then
                        Dim myCode As Integer
                        If Integer.TryParse(Text.Substring(i + mySep.Length, myEnd - i - mySep.Length), myCode) Then
                            Dim myRun As Color = System.Drawing.Color.FromArgb(myCode)
                            myColor = TZGlobal.Colors.Get_ColorVector4(System.Drawing.Color.FromArgb(CInt(myRun.A) * Color.A \ 255, myRun))
                        End If
                        i = myEnd + mySep.Length
                        Continue Do
                    End If
                End If

                Dim c As Char = Text(i)
                If c = ControlChars.Lf Then
                    myX = Position.X
                    myY += mCell.Y * Scale
                ElseIf c <> ControlChars.Cr Then
                    If c <> " "c AndAlso AscW(c) >= 32 Then
                        mySprite.Draw(Glyph_Source(Glyph_Index(c)), New Vector4(myX, myY, mCell.X * Scale, mCell.Y * Scale), myColor, World, Depth)
                    End If
                    myX += myAdvance
                End If
                i += 1
            Loop
        End Sub

        ''' <summary>
        ''' Hands the 2D queue to the sprite batch (drawn by Manager.mSprites.Render).
        ''' </summary>
        Public Sub RenderText()
            RenderText(Nothing, False, False)
        End Sub

        ''' <summary>
        ''' Hands the 3D queue (Is3D True, drawn with the active camera) or the 2D queue to the
        ''' sprite batch.
        ''' </summary>
        Public Sub RenderText(ByVal Is3D As Boolean, ByVal DepthTest As Boolean)
            RenderText(Nothing, Is3D, DepthTest)
        End Sub

        ''' <summary>
        ''' As RenderText(Is3D, DepthTest); the batch sorts the text by the actor's depth.
        ''' </summary>
        Public Sub RenderText(ByVal Actor As Scene.TZActor, ByVal Is3D As Boolean, ByVal DepthTest As Boolean)
            Dim q As Integer = If(Is3D, 1, 0)
            ' Until the glyph texture has loaded the sprite would keep its queue from frame to
            ' frame, so the queue is dropped instead.
            If Not mTexture.Loaded Then
                mSprites(q).Clear()
                Exit Sub
            End If
            mSprites(q).Render(mTexture, Actor, True, Is3D, DepthTest, 0)
        End Sub

        ''' <summary>
        ''' Clips 2D text drawn by Rendering to Area (X, Y, width, height in pixels).
        ''' </summary>
        Public Sub Area_Begin(ByVal Area As Vector4)
            mSprites(0).Area_Begin(Area)
        End Sub

        Public Sub Area_End()
            mSprites(0).Area_End()
        End Sub

        ''' <summary>
        ''' Draws the 2D queue at once, without the sprite batch.
        ''' </summary>
        Public Sub Rendering()
            If Not mTexture.Loaded Then
                mSprites(0).Clear()
                Exit Sub
            End If
            mSprites(0).Rendering(mTexture, True, False, False, 0)
        End Sub

        Private Shared Function Glyph_Char(ByVal Index As Integer) As String
            Return ChrW(If(Index < 95, Index + 32, Index + 65)).ToString
        End Function

        Private Shared Function Glyph_Index(ByVal c As Char) As Integer
            Dim code As Integer = AscW(c)
            If code >= 32 AndAlso code <= 126 Then Return code - 32
            If code >= 160 AndAlso code <= 255 Then Return code - 65
            Return AscW("?"c) - 32
        End Function

        ''' <summary>
        ''' Cell of glyph Index in the texture, in pixels (X, Y, width, height).
        ''' </summary>
        Private Function Glyph_Source(ByVal Index As Integer) As Vector4
            Return New Vector4((Index Mod Columns) * mCell.X, (Index \ Columns) * mCell.Y, mCell.X, mCell.Y)
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not disposing Then Return
            If mSprites(0) IsNot Nothing Then mSprites(0).Dispose()
            If mSprites(1) IsNot Nothing Then mSprites(1).Dispose()
            If mTexture IsNot Nothing Then mTexture.Dispose()
            If mBitmap IsNot Nothing Then mBitmap.Dispose()
            mSprites(0) = Nothing
            mSprites(1) = Nothing
            mTexture = Nothing
            mBitmap = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
