' Redirects rendering into one or more textures and restores the window's targets afterwards. Init
' runs lazily on the first Render_Begin: it waits for every texture to load, creates a render
' target view for each, a depth stencil texture, a depth stencil view and a viewport sized from
' the first texture, plus a colored quad and clear shader layout. A pass runs as Render_Begin, the
' caller's draws, then Render_End, which rebinds the current window's viewport and targets. Clear
' either wipes the views directly or draws the quad with the clear shader.
Imports ValdeNor.Texture
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI

Imports ValdeNor.Manager
Imports ValdeNor.Graphics


Namespace Graphics
    ''' <summary>Wird benötigt um die Ausgabe auf eine oder mehrere Texturen zu rendern</summary>
    Public Class TZRenderToTexture
        Implements IDisposable

        ''' <summary>
        ''' Singleton manager giving access to the device, immediate context, window list, shaders,
        ''' states and registry.
        ''' </summary>
        Private ReadOnly Manager As TZManager = TZManager.Instance()

        Private mViewport As Viewport
        Private mInited As Boolean

        ''' <summary>
        ''' Target textures; they are bound and cleared here but never disposed by this class.
        ''' </summary>
        Private mTex() As TZTexture
        ''' <summary>
        ''' Stays 0 until Init, so Clear and Dispose loops run zero times on an object never
        ''' started.
        ''' </summary>
        Private mTex_Count As Integer 'benötigt um die Render2T wieder zurück zu stetzen
        Private mDepthStencil As Texture2D
        Private mRenderTargetView() As RenderTargetView
        Private mDepthStencilView As DepthStencilView

        Private DepthStenViewDesc As DepthStencilViewDescription
        Private mStencilDescription As Texture2DDescription

        ''' <summary>
        ''' Loop counter held as a field for the loop in Clear.
        ''' </summary>
        Private mInc_I As Integer

        ''' <summary>Soll das Device das Stencil Objekt nutzen? True...Device nutzt das Stencil Objekt welches mit dem Device erstellt wird. Flase... RenderToTexture nutzt selbst eins</summary>
        Public Property Device_Stencil As Boolean = True

#Region "NEW"
        ''' <summary>Erstellt eine neue Klasse. TextureTarget ist das Ziel der Ausgabe </summary>
        Public Sub New(ByVal TextureTarget() As TZTexture)
            ' The caller's array is kept as is; its length becomes the number of render targets at
            ' Init.
            Me.mTex = TextureTarget
            Me.Manager.mLog.Write("NEW CLASS: RENDERTOTEXTURE (COUNT=" & Me.mTex.Length & ")", eLogState.Creation)
            Me.Manager.ClassCollector.Add(Me)
        End Sub

        ''' <summary>Erstellt eine neue Klasse. TextureTarget ist das Ziel der Ausgabe </summary>
        Public Sub New(ByVal TextureTarget As TZTexture)
            ' Wraps a single texture in a one-element array so both constructors share the same
            ' code paths.
            ReDim Me.mTex(0)
            Me.mTex(0) = TextureTarget
            Me.Manager.mLog.Write("NEW CLASS:  RENDERTOTEXTURE (COUNT=" & Me.mTex.Length & ")", eLogState.Creation)
            Me.Manager.ClassCollector.Add(Me)
        End Sub

        ''' <summary>Muss aufgerufen werden nach dem die Texture vollständig geladen wurde!</summary>
        Friend Sub Init()
            ' Called from Render_Begin while mInited is False; each call rebuilds every view and
            ' object below.
            Me.mTex_Count = Me.mTex.Length
            ' A colored quad is needed because its three-element layout (POSITION, TEXCOORD,
            ' COLOR) is what mInputLayout is built from below.
            Me.mQuad = New Graphics.TZQuad(True, Drawing.Color.White)

            '=Render View===========================================================
            ReDim Me.mRenderTargetView(Me.mTex_Count - 1)
            With Me
                Dim iTex As Integer
                For iTex = 0 To .mTex_Count - 1

                    ' Blocks until the texture reports Loaded; Load is only started while OnLoad
                    ' is False, so a load in progress is not started twice.
                    Do Until .mTex(iTex).Loaded
                        If Me.mTex(iTex).OnLoad = False Then .mTex(iTex).Load()
                    Loop
                    ' The view is made on the resource behind the texture's shader resource, so
                    ' the same texture can be drawn into and later sampled.
                    .mRenderTargetView(iTex) = New RenderTargetView(.Manager.mEngine.mDev, .mTex(iTex).Texture.ShaderResource.Resource)
                Next
            End With
            ' ===========================================================================================================================================================
            '=DepthStencil============================================================================================================================================
            With Me.mStencilDescription
                ' One mip level, no multisampling (one sample, quality 0) and default usage (0);
                ' size comes from texture 0 only, so several targets are all used at that size.
                .ArraySize = 1
                .BindFlags = BindFlags.DepthStencil
                .CpuAccessFlags = 0
                .Format = Manager.mEngine.mDepthStencilFormat
                .Height = Me.mTex(0).Height
                .Width = Me.mTex(0).Width
                .MipLevels = 1
                .OptionFlags = 0
                .SampleDescription = New SampleDescription(1, 0)
                .Usage = 0

            End With
            Me.mDepthStencil = New Texture2D(Me.Manager.mEngine.mDev, Me.mStencilDescription)
            '=Viewport===============================================================================================================================================
            With Me.mViewport
                .X = 0.0F
                .Y = 0.0F
                ' Covers the whole first texture, e.g. a 512 by 256 texture gives a 512 by 256
                ' viewport with depth range 0 to 1.
                .Width = Me.mTex(0).Width
                .Height = Me.mTex(0).Height
                .MinZ = 0.0F
                .MaxZ = 1.0F
            End With
            '=DepthStencilView========================================================================================================================================
            With Me.DepthStenViewDesc
                ' Uses the engine's depth stencil format so the view matches the texture created
                ' above; it covers mip 0 and a single slice.
                .Format = Manager.mEngine.mDepthStencilFormat
                .ArraySize = 1
                .Dimension = Direct3D11.DepthStencilViewDimension.Texture2D
                .MipSlice = 0
                .FirstArraySlice = 0
                .Flags = 0
            End With
            Me.mDepthStencilView = New DepthStencilView(Me.Manager.mEngine.mDev, Me.mDepthStencil, Me.DepthStenViewDesc)
            Me.mShaderClear = Me.Manager.mShaders.Get_ClearQuad
            ' Joins the clear shader's input signature with the quad's element array; Clear needs
            ' it for the quad path.
            Me.mInputLayout = New InputLayout(Me.Manager.mEngine.mDev, Me.mShaderClear.Signature, Me.mQuad.Get_InputElement)


            ' Set last, so a failure earlier in Init leaves it False and the next Render_Begin
            ' tries again.
            Me.mInited = True
        End Sub
#End Region

#Region "Operation"
        ''' <summary>Buffer leeren und setzen</summary>
        Public Sub Render_Begin()
            ' Defaults across the overloads: clear to transparent, without the quad.
            Render_Begin(True, Drawing.Color.Transparent, False)
        End Sub
        ''' <summary>Buffer setzen und ggf leeren</summary>
        Public Sub Render_Begin(ByVal Clear As Boolean)
            Render_Begin(Clear, Drawing.Color.Transparent, False)
        End Sub

        ''' <summary>Buffer leeren und setzen</summary>
        Public Sub Render_Begin(ByVal Color As Drawing.Color)
            Render_Begin(True, Color, False)
        End Sub

        ''' <summary> Buffer setzen und ggf. mit Farbe leeren</summary>
        Public Sub Render_Begin(ByVal Clear As Boolean, ByVal Color As Drawing.Color)
            Render_Begin(Clear, Color, False)
        End Sub

        ''' <summary> Buffer setzen und ggf. mit Farbe leeren</summary>
        Public Sub Render_Begin(ByVal Clear As Boolean, ByVal Color As Drawing.Color, ByVal UseQuad As Boolean)
            'Hier die Texture setzen!
            'Start-Prozess=======================================================
            If Me.mInited = False Then Me.Init()
            ' Applies this object's viewport, either the texture-sized one from Init or one set
            ' with Set_ViewPort.
            Me.Manager.mEngine.Set_Viewport(Me.mViewport)

            ' With the default True, the current window's depth stencil view is bound next to
            ' these targets, and the depth stencil built in Init stays unused.
            If Me.Device_Stencil = True Then
                Me.Manager.mEngine.SetTargets(Me.Manager.mEngine.mWindows(Me.Manager.mEngine.mCurrentWindowID).DepthStencilView, Me.mRenderTargetView)
            Else
                Me.Manager.mEngine.SetTargets(Me.mDepthStencilView, Me.mRenderTargetView)
            End If
            '====================================================================
            '===================================================================
            If Clear Then Me.Clear(Color, UseQuad)
        End Sub

        ''' <summary>Buffer leeren</summary>
        Public Sub Clear()
            Me.Clear(Drawing.Color.Transparent, False)
        End Sub

        Private mQuad As Graphics.TZQuad
        Private mShaderClear As Shader.TZShader
        Private mInputLayout As InputLayout
        ''' <summary>
        ''' With UseQuad the clear is a drawn quad, so shader, states and input layout are set
        ''' around it; otherwise each target view is filled with Color directly.
        ''' </summary>
        Public Sub Clear(ByVal Color As Drawing.Color, ByVal UseQuad As Boolean)
            If UseQuad Then
                With Me.mShaderClear
                    .Begin()
                    .InputLayout(Me.mInputLayout)
                    Me.mShaderClear.SendValue("Color", Color)
                    Me.mShaderClear.ApplyPass(0)
                    ' Stencil state is switched before the quad draw and changed again after it,
                    ' so drawing after Clear runs with the second state.
                    Me.Manager.mStates.Stencil_Clear()
                    Me.mQuad.Render()
                    Me.Manager.mStates.Depth_Disable_Stencil_Enable()
                    Me.mShaderClear.Shader_End()
                End With
            Else
                For Me.mInc_I = 0 To Me.mTex_Count - 1
                    Me.Manager.mEngine.mImmediateContext.ClearRenderTargetView(Me.mRenderTargetView(Me.mInc_I), ValdeNor.TZGlobal.Colors.Get_ColorValue(Color))
                Next

                ' Only the depth stencil owned by this class is cleared; with Device_Stencil True
                ' the window's depth is left alone.
                If Me.Device_Stencil = False Then
                    ' Depth goes to 1.0, the same as the viewport's MaxZ; only the Depth flag is
                    ' given, so stencil values are unchanged.
                    Me.Manager.mEngine.mImmediateContext.ClearDepthStencilView(Me.mDepthStencilView, Direct3D11.DepthStencilClearFlags.Depth, 1.0, 0)
                End If
            End If

        End Sub

        ''' <summary>Welder Buffer soll als Hauptbuffer gesetzt werden?</summary>
        Public Sub Render_End()
            ' Rebinds the viewport, depth stencil and render target of window mCurrentWindowID;
            ' without this call, later draws keep going into the textures.
            Me.Manager.mEngine.Set_Viewport(Me.Manager.mEngine.mWindows(Me.Manager.mEngine.mCurrentWindowID).Viewport)
            With Me.Manager.mEngine.mWindows(Me.Manager.mEngine.mCurrentWindowID)
                Me.Manager.mEngine.mImmediateContext.OutputMerger.SetTargets(.DepthStencilView, .RenderTargetView)
            End With

        End Sub

        ''' <summary>Legt die Koordinaten für den ViewPort fest</summary>
        Public Sub Set_ViewPort(ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal MinZ As Single, ByVal MaxZ As Single)
            ' Changes the stored viewport and applies it at once; Init overwrites all six values,
            ' so a viewport set before the first Render_Begin is replaced by the texture size.
            Me.mViewport.X = X
            Me.mViewport.Y = Y
            Me.mViewport.Width = Width
            Me.mViewport.Height = Height
            Me.mViewport.MinZ = MinZ
            Me.mViewport.MaxZ = MaxZ
            Manager.mEngine.Set_Viewport(Me.mViewport)
        End Sub
#End Region

#Region "Dispose"
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Dim i As Integer
                ' Runs zero times when Init never ran, so the unallocated view array is not
                ' touched.
                For i = 0 To Me.mTex_Count - 1
                    If Me.mRenderTargetView(i) IsNot Nothing Then
                        Me.mRenderTargetView(i).Dispose()
                        Me.mRenderTargetView(i) = Nothing
                    End If
                Next
                If Me.mDepthStencilView IsNot Nothing Then
                    Me.mDepthStencilView.Dispose()
                    Me.mDepthStencilView = Nothing
                End If
                If Me.mDepthStencil IsNot Nothing Then
                    Me.mDepthStencil.Dispose()
                    Me.mDepthStencil = Nothing
                End If
                If Me.mQuad IsNot Nothing Then
                    Me.mQuad.Dispose()
                    Me.mQuad = Nothing
                End If
                ' The clear shader obtained from the shader manager is disposed here as well.
                If Me.mShaderClear IsNot Nothing Then
                    Me.mShaderClear.Dispose()
                    Me.mShaderClear = Nothing
                End If
                If Me.mInputLayout IsNot Nothing Then
                    Me.mInputLayout.Dispose()
                    Me.mInputLayout = Nothing
                End If
            End If
            ' Removed from the collector on both paths, undoing the registration in the
            ' constructors.
            Me.Manager.ClassCollector.Remove(Me)
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
