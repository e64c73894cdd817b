' Renders a scene into the six faces of a cube texture, one face at a time. The render target
' views and a shared depth buffer are built lazily by Init on first use. A caller runs
' Render_Begin, which sets the viewport to the cube size, then Set_Face for each face it draws,
' which binds that face and optionally clears it, and finally Render_End, which restores the
' current window's viewport and targets.
Imports System.Drawing
Imports ValdeNor.Texture
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI

Namespace Graphics

    Public Class TZRenderToCube
        Implements IDisposable

        Private ReadOnly Manager As ValdeNor.Manager.TZManager
        Private mViewport As Viewport
        Private mInited As Boolean

        Private mCubeTexture As TZTexture
        Private mDepthStencil As SlimDX.Direct3D11.Texture2D
        Private mRenderTargetView(5) As RenderTargetView
        Private mDepthStencilView As SlimDX.Direct3D11.DepthStencilView
        Private DepthStenViewDesc As Direct3D11.DepthStencilViewDescription
        Private mStencilDescription As Direct3D11.Texture2DDescription

        Public Sub New(ByVal CubeTexture As TZTexture)
            Manager = ValdeNor.Manager.TZManager.Instance

            mCubeTexture = CubeTexture

            Manager.mLog.Write("NEW CLASS: RENDERTOCUBE", eLogState.Creation)

            Manager.ClassCollector.Add(Me)
        End Sub

        ''' <summary>
        ''' Init runs on the first Render_Begin or Set_Face call.
        ''' </summary>
        Friend Sub Init()

            ' Blocks until the cube texture is loaded, and starts a load only when none is already
            ' in progress. The views below read the texture's format and resource, so they cannot
            ' be built earlier.
            While mCubeTexture.Loaded = False
                If mCubeTexture.OnLoad = False Then mCubeTexture.Load()
            End While

            'configuration du buffer D3D11
            Dim renderTargetViewDesc = New RenderTargetViewDescription()
            renderTargetViewDesc.ArraySize = 1
            renderTargetViewDesc.DepthSliceCount = 0
            renderTargetViewDesc.Dimension = RenderTargetViewDimension.Texture2DArray
            renderTargetViewDesc.ElementOffset = 0
            renderTargetViewDesc.ElementWidth = 0
            renderTargetViewDesc.Format = mCubeTexture.Texture.ShaderResource.Description.Format
            renderTargetViewDesc.MipSlice = 0

            ' Each view covers exactly one array slice (ArraySize 1, FirstArraySlice = face), so
            ' index 0 to 5 selects a cube face. The Face passed to Set_Face and Clear indexes this
            ' array directly, so it must stay in that range.
            Dim face As Integer : For face = 0 To 5
                renderTargetViewDesc.FirstArraySlice = face
                mRenderTargetView(face) = New RenderTargetView(Manager.mEngine.mDev, mCubeTexture.Texture.ShaderResource.Resource, renderTargetViewDesc)
            Next

            'les params differents texture cube doivent etres uniques
            mStencilDescription.ArraySize = 1
            ' The depth buffer matches the face width and height and is shared by all six faces.
            ' Its contents carry over from one face to the next unless Set_Face clears them.
            mStencilDescription.BindFlags = BindFlags.DepthStencil
            mStencilDescription.CpuAccessFlags = CpuAccessFlags.None
            mStencilDescription.Format = Manager.mEngine.mDepthStencilFormat
            mStencilDescription.Height = mCubeTexture.Height
            mStencilDescription.Width = mCubeTexture.Width
            mStencilDescription.MipLevels = 1
            mStencilDescription.OptionFlags = ResourceOptionFlags.None
            mStencilDescription.SampleDescription = New SampleDescription(1, 0)
            mStencilDescription.Usage = ResourceUsage.Default

            mDepthStencil = New SlimDX.Direct3D11.Texture2D(Manager.mEngine.mDev, mStencilDescription)

            ' The viewport covers the whole face, for example 256×256 for a 256-pixel cube, with
            ' the full 0 to 1 depth range.
            mViewport.X = 0
            mViewport.Y = 0
            mViewport.Width = mCubeTexture.Width
            mViewport.Height = mCubeTexture.Height
            mViewport.MinZ = 0.0
            mViewport.MaxZ = 1.0

            With DepthStenViewDesc
                .Format = Format.D32_Float
                .ArraySize = 0
                .Dimension = DepthStencilViewDimension.Texture2D
                .MipSlice = 0
                .FirstArraySlice = 0
                .Flags = DepthStencilViewFlags.None
            End With


            '.. and the Render View
            mDepthStencilView = New SlimDX.Direct3D11.DepthStencilView(Manager.mEngine.mDev, mDepthStencil, DepthStenViewDesc)
            mInited = True
        End Sub

        ''' <summary>
        ''' Sets only the viewport. The render targets stay as they were until Set_Face binds a
        ''' face.
        ''' </summary>
        Public Sub Render_Begin()
            If mInited = False Then Init()
            Manager.mEngine.Set_Viewport(mViewport)
        End Sub

        Public Sub Set_Face(ByVal Face As Integer)
            Set_Face(Face, True, Color.Transparent)
        End Sub

        Public Sub Set_Face(ByVal Face As Integer, ByVal Clear As Boolean)
            Set_Face(Face, Clear, Color.Transparent)
        End Sub

        Public Sub Set_Face(ByVal Face As Integer, ByVal Color As Color)
            Set_Face(Face, True, Color)
        End Sub

        ''' <summary>
        ''' The shorter overloads default to clearing, and to a transparent clear color.
        ''' </summary>
        Public Sub Set_Face(ByVal Face As Integer, ByVal Clear As Boolean, ByVal Color As Color)
            If mInited = False Then Init()

            ' The shared depth view is bound together with the chosen face's color view, replacing
            ' whatever targets were bound before.
            Manager.mEngine.SetTargets(mDepthStencilView, mRenderTargetView(Face))
            If Clear Then Me.Clear(Face, Color)
        End Sub

        Public Sub Render_End()
            ' Reads the engine's current window entry to restore both its viewport and its own
            ' depth and color targets. Any drawing after Render_End therefore goes back to that
            ' window.
            Manager.mEngine.Set_Viewport(Manager.mEngine.mWindows.Item(Manager.mEngine.mCurrentWindowID).Viewport)
            Dim rt As TZEngine.Struct_Window = Manager.mEngine.mWindows.Item(Manager.mEngine.mCurrentWindowID)
            Manager.mEngine.SetTargets(rt.DepthStencilView, rt.RenderTargetView)
            rt = Nothing
        End Sub

        Private Sub Clear(ByVal Face As Integer, ByVal Color As Color)
            ' Fills the face with the given color and resets depth to 1 and stencil to 0. The
            ' depth reset lets every face start its depth test fresh.
            Manager.mEngine.mImmediateContext.ClearRenderTargetView(mRenderTargetView(Face), TZGlobal.Colors.Get_ColorValue(Color))
            Manager.mEngine.mImmediateContext.ClearDepthStencilView(mDepthStencilView, DepthStencilClearFlags.Depth Or DepthStencilClearFlags.Stencil, 1, 0)
        End Sub

        'Releases all allocated ressources
#Region "Interface IDisposable"

        ''' <summary>
        ''' Dispose les Composants de la Render To Cube Texture
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' The views and depth buffer exist only after Init, so nothing is released before
                ' then. Once Init has run, the cube texture handed to the constructor is disposed
                ' here as well.
                If mInited Then
                    mCubeTexture.Dispose()
                    mDepthStencil.Dispose()

                    Dim nr As Integer
                    For nr = 0 To 5
                        mRenderTargetView(nr).Dispose()
                    Next

                    mDepthStencilView.Dispose()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle supprimable.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
