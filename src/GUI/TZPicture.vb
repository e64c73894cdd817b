' Draws an optional texture stretched over the control's rectangle and tinted by ForeColor. It
' draws on top of the base control's background and border and beneath its children.
Imports ValdeNor.Manager
Imports ValdeNor.Engine
Imports ValdeNor.Paradigm
Imports ValdeNor.Texture
Imports ValdeNor.Graphics
Imports SlimDX


Namespace GUI
    Public Class TZPicture
        Inherits TZControl

#Region "Properties"
        Public Property Image As TZTexture

        '*********
        '*** Constructors
        '*********
        Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.New(New Vector2(X, Y), New Vector2(Width, Height))
        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Size As Vector2)
            MyBase.New()
            Me.ForeColor = Drawing.Color.White
            Me.BackColor = Drawing.Color.White

            Me.Position = Position
            Me.Size = Size
            Me.BorderStyle = eBorderStyle.Flat
            Me.BorderSize = 0
            Me.Texture_Source = New Vector4(0, 0, 0, 0)
            Me.BorderColor = Drawing.Color.Black
            Me.CanRaiseEvents = True
        End Sub
#End Region

        Protected Overrides Sub Render()
            If Not Visible Then Exit Sub

            MyBase.Render()

            If Image Is Nothing = False Then
                ' Texture_Source is used only when both its width (Z) and height (W) are positive.
                ' Otherwise, as with the zero rectangle set in the constructor, the whole image
                ' from 0,0 to Image.Width,Image.Height is drawn.
                Windows.mSprite.Draw(If(Texture_Source.Z > 0 AndAlso Texture_Source.W > 0, Texture_Source, New Vector4(0, 0, Image.Width, Image.Height)), New Vector4(Position.X, Position.Y, Size.X, Size.Y), ForeColor, 0)
                ' Rendering is called with Image right after Draw, so the picture is drawn before
                ' the children.
                Windows.mSprite.Rendering(Image)
            End If

            Render_Children()
        End Sub
    End Class
End Namespace
