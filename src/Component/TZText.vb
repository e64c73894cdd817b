' Draws a string through a TZFont at an offset in its actor's space, with inline colour codes
' marked by a separator that each component holds for itself. Load and the Text setter measure the
' string and build a bounding cube around it, so a font must be set before Load. Rendering
' measures and writes the text again on every frame. During the write it lends the component's
' separator to the font and restores the font's own afterwards.
Imports System.Drawing

Imports ValdeNor.Scene
Imports ValdeNor.Geometry
Imports ValdeNor.Graphics
Imports ValdeNor.Texture

Namespace Component
    Public Class TZText
        Inherits TZComponent

        Private _Font As TZFont
        Private mText As String
        ''' <summary>
        ''' Marker the font uses to find colour codes in the text; it belongs to this component, so
        ''' it can differ from the font's own.
        ''' </summary>
        Private _ColorSeparator As String = "#"
        Private _DepthTest As Boolean = True
        Private _Text_Position As Vector2 = Vector2.Zero
        Private _Text_Color As Color = Drawing.Color.White
        Private _Text_Scale As Single = 1
        Private _Depth As Single = 0

        Sub New(Name As String)
            MyBase.New(Name, eComponentType.Text)

            mManager.mLog.Write("NEW CLASS: TEXT (" & Name & ")", eLogState.Creation)
        End Sub
        Public Overrides Function Clone() As TZComponent
            ' Text is set after Font and mActor in this initializer, so its setter rebuilds the
            ' clone's bounding cube.
            Return New TZText(Name) With {
                .DepthTest = DepthTest,
                .Depth = Depth,
                .Font = Font,
                .mActor = mActor,
                .mLoaded = mLoaded,
                .mStarted = False,
                .ColorSeparator = ColorSeparator,
                .Text_Position = Text_Position,
                .Text = Text,
                .Text_Color = Text_Color,
                .Text_Scale = Text_Scale
            }
        End Function

        Public Property Font As TZFont
            Get
                Return _Font
            End Get
            Set(value As TZFont)
                _Font = value
            End Set
        End Property
        Public Property ColorSeparator As String
            Get
                Return _ColorSeparator
            End Get
            Set(value As String)
                _ColorSeparator = value
            End Set
        End Property
        Public Property Text As String
            Get
                Text = mText
            End Get
            Set(value As String)
                mText = value

                ' Until both an actor and a font are present only the string is stored, and Load
                ' builds the cube later.
                If mActor Is Nothing OrElse Font Is Nothing Then Exit Property

                'Have to reload the text :)
                Dim mSize As Vector2 = Font.Text_Size(mText, 0.5, ColorSeparator)
                Geometry_Reset()
                ' The cube runs from Text_Position minus the measured size to Text_Position plus
                ' it, matching the offset Rendering draws at; changing Text_Position alone does
                ' not rebuild it.
                Geometry_Analyze(New Cube(Vector3.Vector2(Text_Position - mSize, 0.5), (Text_Position + mSize).XYZ))
            End Set
        End Property
        Public Property DepthTest As Boolean
            Get
                Return _DepthTest
            End Get
            Set(value As Boolean)
                _DepthTest = value
            End Set
        End Property
        Public Property Text_Position As Vector2
            Get
                Return _Text_Position
            End Get
            Set(value As Vector2)
                _Text_Position = value
            End Set
        End Property

        Public Property Text_Color As System.Drawing.Color
            Get
                Return _Text_Color
            End Get
            Set(value As System.Drawing.Color)
                _Text_Color = value
            End Set
        End Property
        Public Property Text_Scale As Single
            Get
                Return _Text_Scale
            End Get
            Set(value As Single)
                _Text_Scale = value
            End Set
        End Property

        Friend Property Depth As Single
            Get
                Return _Depth
            End Get
            Set(value As Single)
                _Depth = value
            End Set
        End Property
        Public Overrides Sub Load()
            If Not Waiting_For_Load() Then Exit Sub

            ' Font must be set by now, because the text is measured through it.
            Dim mSize As Vector2 = Font.Text_Size(mText, 0.5, ColorSeparator)
            Geometry_Reset()
            Geometry_Analyze(New Cube(Vector3.Vector2(Text_Position - mSize, 0.5), (Text_Position + mSize).XYZ))

            Load_Done()
        End Sub

        Public Overrides Sub Unload()
            If Not Waiting_For_UnLoad() Then Exit Sub


            Unload_Done()
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Rendering()
            If Font Is Nothing OrElse mManager.mEngine.mDepthPass Then Exit Sub

            ' The text is measured again every frame, so a changed string or separator shows
            ' without a reload.
            ' The font reads the colour codes with this component's separator, then gets its own back.
            Dim mySeparator As String = Font.Color_Separator
            Font.Color_Separator = ColorSeparator
            ' The text is drawn at Text_Position shifted back by its measured size, under the
            ' actor's absolute transform.
            Font.Write_Text(mText, (Text_Position - Font.Text_Size(mText, 0.5, ColorSeparator)), Text_Color, Text_Scale, Depth, mActor.Matrix_Absolut)
            Font.Color_Separator = mySeparator
            Font.RenderText(Actor, True, DepthTest)

            ' The bounding cube is drawn only when bounding volumes are enabled and either the
            ' engine or this actor shows bounding boxes.
            If Not mManager.mEngine.Show_BoundingBox AndAlso Not mActor.Show_BoundingBox Then Exit Sub
            If Not mManager.mEngine.Show_BoundingVolume Then Exit Sub

            mManager.mLines.Draw_Cube(Geometry_Min, Geometry_Max, Drawing.Color.Yellow, mActor.Matrix_Absolut, True)
            mActor.RenderName()
        End Sub

        Friend Overrides Sub Starting()
            If Not Loaded OrElse mStarted Then Exit Sub
            mStarted = True
        End Sub
        Friend Overrides Sub Updating()
            ' Only the first update after loading does anything: it marks the component as
            ' started.
            If Not Loaded OrElse mStarted Then Exit Sub
            Starting()
        End Sub

        Friend Overrides Sub Updating_Render()

        End Sub
        Friend Overrides Sub Clean()

        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Unloads only on explicit disposal.
            If Not disposing Then Exit Sub
            Unload()
        End Sub
    End Class
End Namespace
