' A bordered container control that, when visible, draws its own background and border through the
' base control and then its children. Add puts a control in the base class's child list. The
' window manager keeps one viewport-sized panel as the root that every control added through it
' joins.
Imports ValdeNor.Manager
Imports ValdeNor.Engine
Imports SlimDX

Namespace GUI
    Public Class TZPanel
        Inherits TZControl

#Region "Constructors"
        Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
            Me.New(New Vector2(X, Y), New Vector2(Width, Height))
        End Sub
        Public Sub New(ByVal Position As Vector2, ByVal Size As Vector2)
            MyBase.New()
            Me.ForeColor = Drawing.Color.White
            Me.BackColor = Drawing.Color.FromArgb(240, 240, 240)

            Me.Position = Position
            Me.Size = Size
            Me.Texture_Source = Vector4.Zero
            Me.BorderStyle = eBorderStyle.Flat
            Me.BorderSize = 1
            Me.BorderColor = System.Drawing.Color.Black
            Me.CanRaiseEvents = True
        End Sub
#End Region

#Region "Render"
        Protected Overrides Sub Render()
            If Not Visible Then Exit Sub
            MyBase.Render()
            Render_Children()
        End Sub
#End Region

        Public Sub Add(ByVal Control As TZControl)
            Add_Child(Control)
        End Sub
    End Class
End Namespace
