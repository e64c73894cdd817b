Imports System.Runtime.CompilerServices
Imports ValdeNor.Engine
Imports ValdeNor.Manager
Imports ValdeNor.Graphics
Imports ValdeNor.Paradigm
Imports ValdeNor.Texture
Imports SlimDX

Namespace GUI
    ''' <summary>
    ''' Singleton. Init must run once before Add, Render or Dispose, because it creates the root
    ''' container, sprite batch, font and texture.
    ''' </summary>
    Public Class TZWindowManager
        Implements IDisposable

#Region "Singleton"
        Private Shared _Instance As TZWindowManager
        Shared ReadOnly mylock As New Object
        Public Shared Function Instance() As TZWindowManager
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New TZWindowManager
                End If

                Return _Instance
            End SyncLock
        End Function
        Public Shared Function IsInstanced() As Boolean
            If _Instance Is Nothing Then Return False
            Return True
        End Function
        ''' <summary>
        ''' Private, so Instance is the only way to obtain the manager.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Declaration"

        '*********
        'manager
        '*********
        Private Manager As TZManager

        '*********
        'Render classes
        '*********
        Friend mSprite As TZSprite
        Friend mText As TZFont

        '*********
        'Event
        '*********
        Private Input As TZInput

        '*********
        'Protected variables
        '*********
        Protected mFocusedControl As TZControl = Nothing

        '*********
        'Container
        '*********
        Private mContainer As TZPanel

        '*********
        'Texture
        '*********
        Private mTexture As TZTexture
        Private mDefaultTexture As TZTexture

        '*********
        ' Disposable
        '*********
        Public Enable As Boolean = True
#End Region

        Friend Sub Init()
            '*********
            'Creates
            '*********
            Manager = TZManager.Instance

            Input = TZInput.Instance

            mSprite = New TZSprite(200)
            mSprite.Filter(eFilter.Bilinear)
            mSprite.HalfPixel = New Vector4(0, 0, 0, 0)

            mText = New TZFont("Verdana", 11, FontStyle.Regular, eTextEffect.None)
            mText.Kerning = -3
            mText.Color_Separator = "#"

            '*********
            'Init containers
            '*********
            mContainer = New TZPanel(0, 0, Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height) With {
                .ID = -1,
                .mLevel = -1
            }
            ' Focus starts on the root panel, which covers the viewport and holds every control
            ' passed to Add.
            Me.FocusedControl = mContainer

            '*********
            'Init textures
            '*********
            mDefaultTexture = New TZTexture("empty", "solrorix_interface")
            mTexture = mDefaultTexture
        End Sub

        Public ReadOnly Property MouseIsInside As Boolean
            Get
                Return mContainer.MouseIsInsideChild
            End Get
        End Property

        Public Sub Add(ByVal Control As TZControl)
            mContainer.Add(Control)
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Render()
            ' The keys typed since the last frame are read every frame, so none wait for a later focus.
            Dim Typed As String = Input.Key_Read_Gui()
            ' Nothing is processed or drawn while disabled or before any control has been added.
            If Enable = False OrElse mContainer.HasChildren = False Then Exit Sub

            'Process controls
            CanCheckMouse = True
            ' A frame with no button held ends the press, so the next press can move focus again
            ' (after BringToFront, or a release outside the pressed control).
            If Not (Input.Mouse_Buttons(eMouseButton.Button_1) OrElse Input.Mouse_Buttons(eMouseButton.Button_2)) Then FocusTaken = False

            'Process container
            mContainer.Size = Manager.mEngine.Viewport.ZW
            ' CanCheckMouse is reset and the root is resized to the viewport every frame. Both
            ' happen before input is processed, and input is processed before drawing, so a frame
            ' already shows the result of its own input.
            mContainer.Process_Children(Input)
            ' The keys typed since the last frame go to the control holding focus, if it isn't the
            ' root; the game still reads them all with Key_Read_Pressed.
            If FocusedControl IsNot Nothing AndAlso FocusedControl IsNot mContainer Then FocusedControl.Process_Keys(Typed)

            'Render container
            mContainer.Render_Children()
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_Text(ByVal Area As Vector4)
            ' Area_Begin and Area_End must stay paired around Rendering.
            mText.Area_Begin(Area)
            mText.Rendering()
            mText.Area_End()
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_Sprite()
            mSprite.Rendering(mTexture, True, False, True, 0)

        End Sub

        Public Property FocusedControl As TZControl
            Set(ByVal value As TZControl)
                mFocusedControl = value
            End Set
            Get
                Return mFocusedControl
            End Get
        End Property
        Public Property Texture As TZTexture
            Set(ByVal value As TZTexture)
                ' The previous texture is not disposed here. Dispose frees whichever texture is
                ' assigned at that time, and the one Init created.
                mTexture = value
            End Set
            Get
                Return mTexture
            End Get
        End Property

        Friend Property FocusTaken As Boolean

        Friend Property CanCheckMouse As Boolean

        Friend Property ControlMoving As Boolean

        Friend Property EventLevel As Integer

        Friend Property ControlEnter As TZControl

        ''' <summary>
        ''' Only the focused control's moving flag is cleared, so the control being moved is
        ''' expected to be the focused one.
        ''' </summary>
        Friend Sub StopMoving()
            If ControlMoving Then
                FocusedControl.mIsMoving = False
                ControlMoving = False
            End If
        End Sub

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            ' The fields are used without null checks, so Init must have run first.
            If disposing Then
                '*********
                'Free structure
                '*********
                mContainer.Dispose()

                '*********
                'Free render objects
                '*********
                mSprite.Dispose()
                mText.Dispose()

                '*********
                'Textures
                '*********
                mTexture.Dispose()
                If mDefaultTexture IsNot mTexture Then mDefaultTexture.Dispose()
            End If

            ' This is cleared even when disposing is False. The next Instance call then builds a
            ' new manager, which needs Init again.
            _Instance = Nothing
        End Sub

        Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
