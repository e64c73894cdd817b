' Runs tiled light culling and a deferred lighting pass for one or more viewports, through a
' lazily created singleton. Each slot in mWindows owns a three-target G-buffer, a final render
' target, a per-tile grid buffer and a full-resolution tile data texture. Within a frame,
' Render_Begin and Render_End bracket filling the G-buffer. Process then uploads the light list
' and dispatches a compute shader with one thread group per tile, and must run before Lighting,
' which draws a quad reading the grid, lights and G-buffer. The lighting shader gets two constant
' buffers: the immediate one is rewritten on every Lighting call, the context one only when
' mConstant_Context_Modified or the shader's resend flag is set.
Imports SlimDX.Direct3D11


Namespace Graphics


    Friend Class TZTiledLight
        Implements IDisposable

        ''' <summary>
        ''' Holds the single instance; Dispose clears it, so a later Instance call builds a fresh
        ''' object that needs Init again.
        ''' </summary>
        Private Shared _TZTiledLight As TZTiledLight

        Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance

        ''' <summary>
        ''' Slots indexed by viewport ID. Struct_ViewportTile is a structure, so reading
        ''' mWindows(ID) yields a copy, and any change must be written back with mWindows(ID) =
        ''' value, as Unload and Resize do.
        ''' </summary>
        Friend mWindows As List(Of Struct_ViewportTile)


        ''' <summary>
        ''' Staging stream and structured buffer for the compact light records (range, type,
        ''' position) that the tile compute shader reads through mSRV_GlobalLight.
        ''' </summary>
        Private mDS_GIntroLight As SlimDX.DataStream
        Private mSB_GIntroLight As SlimDX.Direct3D11.Buffer

        ''' <summary>
        ''' Staging stream and structured buffer for each light's full DataLight record, which the
        ''' lighting shader reads as GlobalLights through mSRV_GLight.
        ''' </summary>
        Private mDS_GLight As SlimDX.DataStream
        Private mSB_GLight As SlimDX.Direct3D11.Buffer
        Friend mSRV_GLight As ShaderResourceView


        ''' <summary>
        ''' Hold the last mapping of the light buffers and of the global constant buffer; they are
        ''' only valid between MapSubresource and UnmapSubresource.
        ''' </summary>
        Private dataB As DataBox
        Private dataCB As DataBox

        Private mCompute As ValdeNor.Shader.TZComputeShader
        Private mSRV_GlobalLight As ShaderResourceView
        Private mCB_GlobalBuffer As Buffer

        Private tpsBuff As Struct_GlobalBuffer
        Private tpsLight As Struct_Light

        Private mLighting_Shader As ValdeNor.Shader.TZShader
   
        Private mQuad As TZQuad

        Private mVIEWPROJ As Matrix
        Private rendertarget As SlimDX.Direct3D11.RenderTargetView


        ''' <summary>
        ''' Ambient gradient colors. Fill_ConstantBuffer_Context reads index 0 as up, 1 as middle
        ''' and 2 as down.
        ''' </summary>
        Private mAmbientColor(0 To 2) As Color
        Private mLighting As Boolean = True


        Private mFogEnable As Boolean = False
        Private mFogStart As Vector4
        Private mFogEnd As Vector4
        Private mFogColor As Color

        Friend SSAO As TZSSAO
        Private mSSAO_ENABLE As Boolean

        ''' <summary>
        ''' Starts True, so the first Lighting call always fills the context constant buffer.
        ''' </summary>
        Private mConstant_Context_Modified As Boolean = True
        Private mConstantBuffer_Imediat As Buffer
        Private mConstantBuffer_Context As Buffer
        Private mByteArraySize_Imediat As Integer
        Private mByteArraySize_Context As Integer
        Private dataS_Constant As SlimDX.DataStream
        Private dataB_Constant As DataBox
        Private tpsConstantBuffer_Imediat As Struct_ConstantBuffer_Imediat
        Private tpsConstantBuffer_Context As Struct_ConstantBuffer_Context
        Private mByteArray_Imediat As Byte()
        Private mByteArray_Context As Byte()

        ''' <summary>
        ''' Four zero components, used by Process to reset the tile data texture and the grid buffer
        ''' before each dispatch.
        ''' </summary>
        Private ReadOnly valueclearTex As Integer() = {0, 0, 0, 0}
        Private ReadOnly valueclearGrid As Integer() = {0, 0, 0, 0}

        Private Shared ReadOnly mylock As New Object
        ''' <summary>
        ''' The lock ensures concurrent first callers get the same object. The returned instance has
        ''' no GPU resources until Init runs.
        ''' </summary>
        Public Shared Function Instance() As TZTiledLight

            SyncLock (TZTiledLight.mylock)

                If _TZTiledLight Is Nothing Then
                    _TZTiledLight = New TZTiledLight

                End If
                Return _TZTiledLight

            End SyncLock
        End Function


        ''' <summary>
        ''' Reads the field without the lock. It reports whether an instance exists since the last
        ''' Dispose, not whether Init has run.
        ''' </summary>
        Public Shared Function IsInstanced() As Boolean
            If _TZTiledLight Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Does nothing; every resource is created in Init and Create_Window.
        ''' </summary>
        Private Sub New()

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Init()

            ' Each light stream and buffer holds 1024 records, so the LightCount passed to Process
            ' must not exceed 1024. The buffers are dynamic with CPU write access so they can be
            ' refilled every frame with WriteDiscard. The last argument sets the structured stride
            ' to one record.
            mDS_GIntroLight = New SlimDX.DataStream(Struct_Light.mySize * 1024, False, True)
            mSB_GIntroLight = New Buffer(Manager.mEngine.mDev, Struct_Light.mySize * 1024, ResourceUsage.Dynamic, BindFlags.ShaderResource, CpuAccessFlags.Write, ResourceOptionFlags.StructuredBuffer, Struct_Light.mySize)
            mSRV_GlobalLight = New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, mSB_GIntroLight)


            ' Same layout as the compact buffer, but with the full per-light record size as the
            ' stride.
            mDS_GLight = New SlimDX.DataStream(Component.TZLight.Struct_datalight.mySize * 1024, False, True)
            mSB_GLight = New Buffer(Manager.mEngine.mDev, Component.TZLight.Struct_datalight.mySize * 1024, ResourceUsage.Dynamic, BindFlags.ShaderResource, CpuAccessFlags.Write, ResourceOptionFlags.StructuredBuffer, Component.TZLight.Struct_datalight.mySize)
            mSRV_GLight = New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, mSB_GLight)


            '----------------

            mCB_GlobalBuffer = New Buffer(Manager.mEngine.mDev, Struct_GlobalBuffer.mySize, ResourceUsage.Dynamic, BindFlags.ConstantBuffer, CpuAccessFlags.Write, ResourceOptionFlags.None, Struct_GlobalBuffer.mySize)

            ' Each constant buffer is created together with the byte array of its struct size,
            ' which ConstantBuffer_Write later reuses to upload that struct.
            mByteArraySize_Imediat = Struct_ConstantBuffer_Imediat.mySize
            ValdeNor.Graphics.TZDirectX.ConstantBuffer_Create(Manager.mEngine.mDev, mConstantBuffer_Imediat, dataS_Constant, dataB_Constant, mByteArray_Imediat, mByteArraySize_Imediat)

            mByteArraySize_Context = Struct_ConstantBuffer_Context.mySize
            ValdeNor.Graphics.TZDirectX.ConstantBuffer_Create(Manager.mEngine.mDev, mConstantBuffer_Context, dataS_Constant, dataB_Constant, mByteArray_Context, mByteArraySize_Context)


            mLighting_Shader = Manager.mShaders.Get_Tiled_Lighting
            mCompute = Manager.mShaders.Get_Compute_FillGrid

            mQuad = New TZQuad


            ' Default ambient gradient: white from above, gray at the sides, black from below.
            ' Each assignment also raises the context flag.
            Ambient(eAmbient.Up) = Color.White
            Ambient(eAmbient.Middle) = Color.Gray
            Ambient(eAmbient.Down) = Color.Black

            mWindows = New List(Of Struct_ViewportTile)

            SSAO = New TZSSAO

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Create_Window(ByVal Viewport_Width As Integer, ByVal Viewport_Height As Integer, ByVal TileSize As Integer, ByVal ID As Integer)

            ' An existing initialized slot is left untouched. Reload calls Unload first, which
            ' clears Inited, so this check lets it rebuild the slot.
            If ID > -1 AndAlso ID < mWindows.Count Then
                If mWindows(ID).Inited Then
                    Exit Sub
                End If
            End If


            ' The thread limit and task-list wait are switched off while GPU resources are
            ' created, then restored at the end. When called from Reload, this saves the
            ' already-zeroed values, and Reload afterwards restores the originals.
            Dim mThreadMax As Integer = Manager.Threads.MaxThread
            Manager.Threads.MaxThread = 0
            Dim mWait As Boolean = Manager.mEngine.Thread_WaitTaskList
            Manager.mEngine.Thread_WaitTaskList = False


            Dim mWindow As New Struct_ViewportTile

            mWindow.mTileSize = TileSize
            ' Integer division drops partial tiles. For example, 1000 pixels with a tile size of
            ' 16 gives 62 tiles, and the last 8 pixel columns lie outside any whole tile.
            mWindow.mTileCount_X = Viewport_Width \ TileSize
            mWindow.mTileCount_Y = Viewport_Height \ TileSize

            ' One 4-byte element per tile. For 1280x720 with 16-pixel tiles: 80 x 45 = 3600 tiles,
            ' so the buffer is 14400 bytes. It is bound both as a shader resource and for
            ' unordered access.
            mWindow.mSB_Grid = New Buffer(Manager.mEngine.mDev, 4 * (mWindow.mTileCount_X * mWindow.mTileCount_Y), ResourceUsage.Default, BindFlags.ShaderResource Or BindFlags.UnorderedAccess, CpuAccessFlags.None, ResourceOptionFlags.StructuredBuffer, 4)


            ' ID -1 appends and names the textures after the current slot count. Any other ID is
            ' used as the name suffix. For example, ID 5 with two slots names the textures with 5
            ' but appends the window at index 2.
            Dim IDMap As Integer = If(ID = -1, mWindows.Count, ID)
            mWindow.mTileDataTex = Manager.mTextures.Create_UnorderedAccess(Viewport_Width, Viewport_Height, "solrorix_texture_tiledata_" & IDMap, eTexFormat.R16_UInt, False)

            mWindow.TextureG = New Texture.TZTexture(2) {}

            ' G-buffer targets in fixed order: 0 color, 1 normal, 2 depth (32-bit float).
            ' ColorMap, NormalMap, DepthMap and the lighting shader rely on these indices.
            mWindow.TextureG(0) = Manager.mTextures.Create_TextureTarget(Viewport_Width, Viewport_Height, "solrorix_ColorRT_" & IDMap, eTexFormat.R8G8B8A8_UNorm, False)
            mWindow.TextureG(1) = Manager.mTextures.Create_TextureTarget(Viewport_Width, Viewport_Height, "solrorix_NormalRT_" & IDMap, eTexFormat.R8G8B8A8_UNorm, False)
            mWindow.TextureG(2) = Manager.mTextures.Create_TextureTarget(Viewport_Width, Viewport_Height, "solrorix_depthRT_" & IDMap, eTexFormat.R32_Float, False)

            mWindow.mRt = New TZRenderToTexture(mWindow.TextureG)
            mWindow.mRt.Init()

            mWindow.Texture_Final = Manager.mTextures.Create_TextureTarget(Viewport_Width, Viewport_Height, "solrorix_FinalDF_" & IDMap, eTexFormat.R8G8B8A8_UNorm, False)

            mWindow.mRT_Final = New TZRenderToTexture(mWindow.Texture_Final)
            mWindow.mRT_Final.Init()

            ' An unordered-access view over the tile data texture's resource, so the compute
            ' shader can write it. The same texture is passed to the lighting shader as DataTex.
            mWindow.mUV_TileDataTex = New SlimDX.Direct3D11.UnorderedAccessView(Manager.mEngine.mDev, mWindow.mTileDataTex.Texture.ShaderResource.Resource)

            ' The grid buffer gets both views: the UAV is written by the compute dispatch in
            ' Process, and the SRV is read in Lighting.
            mWindow.mSRV_Grid = New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, mWindow.mSB_Grid)
            mWindow.mUV_Grid = New SlimDX.Direct3D11.UnorderedAccessView(Manager.mEngine.mDev, mWindow.mSB_Grid)
            mWindow.Inited = True

            ' Replaces the slot when ID is within range; otherwise appends, as with ID -1.
            If ID > -1 AndAlso ID < mWindows.Count Then
                mWindows(ID) = mWindow
            Else
                mWindows.Add(mWindow)
            End If

            Manager.Threads.MaxThread = mThreadMax
            Manager.mEngine.Thread_WaitTaskList = mWait
        End Sub
        Friend Property SSAO_Enable As Boolean
            <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
            Get
                Return mSSAO_ENABLE
            End Get
            <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
            Set(ByVal value As Boolean)
                ' Only a real change raises the context flag, so the context buffer is not
                ' rewritten needlessly.
                If Not value = mSSAO_ENABLE Then
                    mConstant_Context_Modified = True
                    mSSAO_ENABLE = value
                End If
            End Set
        End Property

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Unload(ByVal ID As Integer)

            ' ID must be an existing index or the list throws. Every per-window resource is
            ' disposed. Inited is cleared so Create_Window can rebuild the slot and Dispose skips
            ' it, and the copy is written back because the slot is a structure.
            If mWindows(ID).Inited Then
                Dim Value As Struct_ViewportTile = mWindows(ID)

                Value.mRt.Dispose()
                Value.mRT_Final.Dispose()

                Value.mSB_Grid.Dispose()
                Value.mSRV_Grid.Dispose()
                Value.mTileDataTex.Dispose()
                Value.mUV_Grid.Dispose()
                Value.mUV_TileDataTex.Dispose()
                Value.TextureG(0).Dispose()
                Value.TextureG(1).Dispose()
                Value.TextureG(2).Dispose()
                Value.Texture_Final.Dispose()

                Value.Inited = False
                mConstant_Context_Modified = True
                mWindows(ID) = Value
                
            End If

        End Sub
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Reload(ByVal ID As Integer, ByVal Viewport_Width As Integer, ByVal Viewport_Height As Integer)

            ' No rebuild happens while the engine is quitting, and the slot is left as it was.
            If Manager.mEngine.mOnQuit Then
                Exit Sub
            End If

            Dim mThreadMax As Integer = Manager.Threads.MaxThread
            Manager.Threads.MaxThread = 0
            Dim mWait As Boolean = Manager.mEngine.Thread_WaitTaskList
            Manager.mEngine.Thread_WaitTaskList = False

            mConstant_Context_Modified = True
            Unload(ID)
            ' The rebuilt window uses the engine's TILE_SIZE, not the tile size the slot had
            ' before.
            Create_Window(Viewport_Width, Viewport_Height, Manager.mEngine.TILE_SIZE, ID)

            Manager.Threads.MaxThread = mThreadMax
            Manager.mEngine.Thread_WaitTaskList = mWait
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Resize(ByVal ID As Integer, ByVal Viewport_Width As Integer, ByVal Viewport_Height As Integer)

            ' Turns off multithreading as a whole, rather than changing the thread limit and task
            ' wait as Create_Window and Reload do.
            Dim mMultiThread As Boolean = Manager.Threads.MultiThread_Enable
            Manager.Threads.MultiThread_Enable = False

            Dim Window As Struct_ViewportTile = mWindows(ID)

            ' Keeps the slot's tile size. For example, 1920x1080 at 16 gives 120 x 67 tiles, since
            ' 1080 \ 16 = 67.
            Window.mTileCount_X = Viewport_Width \ Window.mTileSize
            Window.mTileCount_Y = Viewport_Height \ Window.mTileSize


            Window.mSB_Grid.Dispose()
            Window.mSB_Grid = Nothing
            Window.mSB_Grid = New Buffer(Manager.mEngine.mDev, 4 * (Window.mTileCount_X * Window.mTileCount_Y), ResourceUsage.Default, BindFlags.ShaderResource Or BindFlags.UnorderedAccess, CpuAccessFlags.None, ResourceOptionFlags.StructuredBuffer, 4)

            ' Only this view is recreated, over the same texture. The G-buffer, the final target
            ' and the tile data texture keep the size they were created with; only the grid buffer
            ' and its views follow the new tile counts.
            Window.mUV_TileDataTex.Dispose()

            Window.mUV_TileDataTex = Nothing
            Window.mUV_TileDataTex = New UnorderedAccessView(Manager.mEngine.mDev, Window.mTileDataTex.Texture.ShaderResource.Resource)
            Window.mSRV_Grid.Dispose()
            Window.mUV_Grid.Dispose()
            Window.mSRV_Grid = New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, Window.mSB_Grid)
            Window.mUV_Grid = New SlimDX.Direct3D11.UnorderedAccessView(Manager.mEngine.mDev, Window.mSB_Grid)


            Window.Inited = True

            mWindows(ID) = Window

            mConstant_Context_Modified = True


            Manager.Threads.MultiThread_Enable = mMultiThread

        End Sub
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Fill_GlobalBuffer(ByVal Max_Light As Integer, ByVal ID As Integer)

            With tpsBuff

                ' Camera values for the compute shader. IPROJ is the inverted projection, computed
                ' here on each call.
                .PROJ = Manager.mEngine.mCamera_Active.Matrix_Projection
                .VIEW = Manager.mEngine.mCamera_Active.Matrix_View
                .IPROJ = Matrix.Invert(Manager.mEngine.mCamera_Active.Matrix_Projection)

                .VIEWPORT_WIDTH = Manager.mEngine.Viewport_Width(ID)
                .VIEWPORT_HEIGHT = Manager.mEngine.Viewport_Height(ID)

                .TILE_COUNTX = mWindows(ID).mTileCount_X
                .TILE_SIZE = mWindows(ID).mTileSize
                .LIGHT_MAX = Max_Light
                ' The tile data texture's width, which is the viewport width given when the slot
                ' was created or reloaded.
                .TEX_SIZE = mWindows(ID).mTileDataTex.Width

                .ZNEAR = Manager.mEngine.mCamera_Active.ZNear
                .ZFAR = Manager.mEngine.mCamera_Active.ZFar

            End With

            ' WriteDiscard hands back fresh memory, so the whole struct is written from offset 0
            ' and unmapped before the buffer is bound for the dispatch.
            dataCB = Manager.mEngine.mImmediateContext.MapSubresource(mCB_GlobalBuffer, MapMode.WriteDiscard, MapFlags.None)
            dataCB.Data.Position = 0
            dataCB.Data.Write(tpsBuff)
            Manager.mEngine.mImmediateContext.UnmapSubresource(mCB_GlobalBuffer, 0)

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Fill_GlobalLight(ByRef List_Light() As Component.TZLight, ByVal LightCount As Integer)

            ' Both streams are rewound so each frame's lights start at record 0 and overwrite the
            ' previous frame's.
            mDS_GIntroLight.Position = 0
            mDS_GLight.Position = 0

            ' With LightCount 0 the loop is skipped and the maps below copy zero bytes.
            For I As Integer = 0 To LightCount - 1
                Dim L As Component.TZLight

                L = List_Light(I)

                tpsLight.Range = L.Range
                tpsLight.type = L.Type

                ' The position is sampled from the light's actor at the time of this call.
                tpsLight.Position = L.mActor.Position

                mDS_GIntroLight.Write(tpsLight)
                mDS_GLight.Write(L.DataLight)

                L = Nothing
            Next

            dataB = Manager.mEngine.mImmediateContext.MapSubresource(mSB_GIntroLight, MapMode.WriteDiscard, MapFlags.None)
            ' Copies only the written records, for example 10 lights x Struct_Light.mySize bytes.
            ' LIGHT_MAX in the global buffer carries the same count.
            dataB.Data.WriteRange(mDS_GIntroLight.DataPointer, Struct_Light.mySize * LightCount)
            Manager.mEngine.mImmediateContext.UnmapSubresource(mSB_GIntroLight, 0)

            dataB = Manager.mEngine.mImmediateContext.MapSubresource(mSB_GLight, MapMode.WriteDiscard, MapFlags.None)
            dataB.Data.WriteRange(mDS_GLight.DataPointer, Component.TZLight.Struct_datalight.mySize * LightCount)
            Manager.mEngine.mImmediateContext.UnmapSubresource(mSB_GLight, 0)

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Process(ByVal List_Light() As Component.TZLight, ByVal LightCount As Integer, ByVal ID As Integer)


            ' Without a light array or active camera nothing runs, and mVIEWPROJ keeps the value
            ' from the last successful call.
            If List_Light Is Nothing Then Exit Sub
            If Manager.mEngine.mCamera_Active Is Nothing Then Exit Sub

            ' Cached for Fill_ConstantBuffer_Imediat, so Process must run before Lighting in the
            ' same frame.
            mVIEWPROJ = Manager.mEngine.mCamera_Active.mVIEWPROJ

            Manager.mEngine.LightCount_Add(LightCount)

            ' Resets the tile data texture and the grid to zero before the compute shader fills
            ' them.
            Manager.mEngine.mImmediateContext.ClearUnorderedAccessView(mWindows(ID).mUV_TileDataTex, valueclearGrid)
            Manager.mEngine.mImmediateContext.ClearUnorderedAccessView(mWindows(ID).mUV_Grid, valueclearTex)


            ' Both uploads finish before the compute shader is bound, because the dispatch reads
            ' the light records and the global constants.
            Fill_GlobalLight(List_Light, LightCount)

            Fill_GlobalBuffer(LightCount, ID)


            mCompute.Shader.SetConstantBuffer(mCB_GlobalBuffer, 0)

            mCompute.Shader.SetUnorderedAccessView(mWindows(ID).mUV_TileDataTex, 0)
            mCompute.Shader.SetUnorderedAccessView(mWindows(ID).mUV_Grid, 1)

            mCompute.Shader.SetShaderResource(mSRV_GlobalLight, 0)

            ' Dispatches one thread group per tile, for example 80 x 45 x 1 groups for a 1280x720
            ' viewport with 16-pixel tiles.
            mCompute.Process(mWindows(ID).mTileCount_X, mWindows(ID).mTileCount_Y, 1)

            ' Unbinds every slot the dispatch used, so the grid and tile data texture can be bound
            ' as shader resources in the lighting pass.
            mCompute.Shader.SetConstantBuffer(Nothing, 0)
            mCompute.Shader.SetUnorderedAccessView(Nothing, 0)
            mCompute.Shader.SetUnorderedAccessView(Nothing, 1)
            mCompute.Shader.SetShaderResource(Nothing, 0)
            mCompute.Shader.Set(Nothing)

            ' Passes the current SSAO setting on each frame before running the SSAO pass.
            SSAO.Enable = mSSAO_ENABLE
            SSAO.Process()

        End Sub
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_Begin(ByVal ID As Integer, ByVal Device_Stencil As Boolean)

            ' Starts rendering into the slot's three G-buffer targets.
            mWindows(ID).mRt.Device_Stencil = Device_Stencil
            mWindows(ID).mRt.Render_Begin()

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_End(ByVal ID As Integer)

            mWindows(ID).mRt.Render_End()
        End Sub

        Friend Sub Render_Final_Begin(ByVal ID As Integer)
            mWindows(ID).mRT_Final.Device_Stencil = False

            ' Clears the final target to the engine's clear color with alpha forced to 0.
            mWindows(ID).mRT_Final.Render_Begin(True, Color.FromArgb(0, Manager.mEngine.Clear_Color), False)

        End Sub
        Friend Sub Render_Final_End(ByVal ID As Integer)

            mWindows(ID).mRT_Final.Render_End()

        End Sub
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Lighting(ByVal ID As Integer, ByRef Shadow_Texture As Texture.TZTexture, ByRef LightMatrix As ShaderResourceView, ByVal Shadow_Tile_Max As Vector2, ByVal Shadow_Texture_Factor As Vector2)

            ' When the engine cannot render, no camera is active or the shader is not loaded,
            ' nothing is drawn and the render graph is not entered.
            If Manager.mEngine.CanRender AndAlso Manager.mEngine.mCamera_Active IsNot Nothing AndAlso mLighting_Shader.Loaded Then

                Manager.mRenderGraph.Render_Begin(ID)

                With mLighting_Shader

                    .InputLayout(Nothing)
                    .Begin()
                    ' Binds the per-window grid, tile data and G-buffer, the global light data,
                    ' the samplers, the caller's shadow resources and the SSAO result.
                    .SendValue("Grid", mWindows(ID).mSRV_Grid)
                    .SendValue("GlobalLights", mSRV_GLight)
                    .SendValue("DataTex", mWindows(ID).mTileDataTex)
                    .SendValue("COLOR_MAP", mWindows(ID).TextureG(0))
                    .SendValue("NORMAL_MAP", mWindows(ID).TextureG(1))
                    .SendValue("DEPTH_MAP", mWindows(ID).TextureG(2))
                    .SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)
                    .SendValue("SAMPLER_POINT_WRAP", 0, Manager.mStates.Filter.Filter_Point_Wrap)
                    .SendValue("SAMPLER_LINEAR_BORDER_WHITE", 0, Manager.mStates.Filter.Filter_Bilinear_Border_White)
                    .SendValue("SHADOW_TEXTURE", Shadow_Texture)
                    .SendValue("LightsMatrix", LightMatrix)
                    .SendValue("SSAO_TEXTURE", SSAO.Texture)
                    ' Rewritten on every call, since the inverse view-projection and camera
                    ' position change each frame.
                    Fill_ConstantBuffer_Imediat(ID, Shadow_Tile_Max, Shadow_Texture_Factor)
                    mLighting_Shader.SendValue("GlbBuffer_Imediat", mConstantBuffer_Imediat)

                    ' Rewritten only when a setting or a window changed, or the shader asks for a
                    ' resend. Changing only Shadow_Tile_Max, Shadow_Texture_Factor or ID does not
                    ' trigger a rewrite on its own.
                    If mConstant_Context_Modified OrElse mLighting_Shader.mNeedResendValue Then

                        Fill_ConstantBuffer_Context(ID, Shadow_Tile_Max, Shadow_Texture_Factor)
                        mLighting_Shader.SendValue("GlbBuffer_Context", mConstantBuffer_Context)

                        mConstant_Context_Modified = False
                        mLighting_Shader.mNeedResendValue = False
                    End If


                    mLighting_Shader.ApplyPass(CType(0, Byte))

                    ' Depth and blending are off, so the quad's output replaces every covered
                    ' pixel regardless of stored depth.
                    Manager.mStates.Depth_Disable_Stencil_Disable()
                    Manager.mStates.Blend_Disable()

                    mQuad.Render()

                    mLighting_Shader.Shader_End()

                End With

                Manager.mRenderGraph.Render_End()
            End If
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Fill_ConstantBuffer_Imediat(ByVal ID As Integer, ByVal Shadow_Tile_Max As Vector2, ByVal Shadow_Texture_Factor As Vector2)

            With tpsConstantBuffer_Imediat

                ' Inverts the view-projection cached by the latest Process call.
                .IVIEWPROJ = Matrix.Invert(mVIEWPROJ)
                .CAMERA_POSITION = Manager.mEngine.mCamera_Active.mActor.Position

                .FOG_START = mFogStart
                .FOG_END = mFogEnd

            End With

            TZDirectX.ConstantBuffer_Write(Manager.mEngine.mImmediateContext, mConstantBuffer_Imediat, dataS_Constant, dataB_Constant, tpsConstantBuffer_Imediat, mByteArraySize_Imediat, mByteArray_Imediat)

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Fill_ConstantBuffer_Context(ByVal ID As Integer, ByVal Shadow_Tile_Max As Vector2, ByVal Shadow_Texture_Factor As Vector2)

            With tpsConstantBuffer_Context

                .TILE_SIZE = mWindows(ID).mTileSize
                ' Packs the window's tile counts with the shadow tile maximum. For example, 80x45
                ' tiles and a shadow maximum of (4, 2) give (80, 45, 4, 2).
                .TILE_COUNT = New Vector4(mWindows(ID).mTileCount_X, mWindows(ID).mTileCount_Y, Shadow_Tile_Max.X, Shadow_Tile_Max.Y)

                ' Array index 0 is up, 2 is down and 1 is middle, written in the struct's field
                ' order.
                .COLOR_AMBIENT_UP = TZGlobal.Colors.Get_ColorValue(mAmbientColor(0))
                .COLOR_AMBIENT_DOWN = TZGlobal.Colors.Get_ColorValue(mAmbientColor(2))
                .COLOR_AMBIENT_MIDDLE = TZGlobal.Colors.Get_ColorValue(mAmbientColor(1))
                .Lighting = mLighting
                .FOG_ENABLE = mFogEnable
                .SSAO_ENABLE = mSSAO_ENABLE

                .FOG_COLOR = TZGlobal.Colors.Get_ColorValue(mFogColor)
                ' Stores reciprocals of the shadow tile maximum: (4, 2) gives 0.25 and 0.5. A zero
                ' component yields Single infinity rather than an exception.
                .TEXTURE_FACTOR = New Vector4(Shadow_Texture_Factor.X, Shadow_Texture_Factor.Y, 1 / Shadow_Tile_Max.X, 1 / Shadow_Tile_Max.Y)

                ' A tile size of 16 gives 0.0625.
                .TILE_SIZE_FACTOR = 1 / mWindows(ID).mTileSize
            End With

            TZDirectX.ConstantBuffer_Write(Manager.mEngine.mImmediateContext, mConstantBuffer_Context, dataS_Constant, dataB_Constant, tpsConstantBuffer_Context, mByteArraySize_Context, mByteArray_Context)


        End Sub

        ''' <summary>
        ''' The default property, so Instance()(ID) returns the slot's depth target.
        ''' </summary>
        Friend Default ReadOnly Property DepthMap(ByVal ID As Integer) As Texture.TZTexture
            Get
                Return mWindows(ID).TextureG(2)
            End Get
        End Property
        Friend ReadOnly Property ColorMap(ByVal ID As Integer) As Texture.TZTexture
            Get
                Return mWindows(ID).TextureG(0)
            End Get
        End Property
        Friend ReadOnly Property NormalMap(ByVal ID As Integer) As Texture.TZTexture
            Get
                Return mWindows(ID).TextureG(1)
            End Get
        End Property
        Friend ReadOnly Property DeferredMap(ByVal ID As Integer) As Texture.TZTexture
            Get
                Return mWindows(ID).Texture_Final
            End Get
        End Property

        ''' <summary>
        ''' Indexes the three-color array by the enum value. The setter raises the context flag only
        ''' when the color really changes.
        ''' </summary>
        Friend Property Ambient(ByVal AmbientDirection As ValdeNor.eAmbient) As Color
            Get
                Return mAmbientColor(AmbientDirection)
            End Get
            Set(ByVal value As Color)
                If Not mAmbientColor(AmbientDirection) = value Then
                    mAmbientColor(AmbientDirection) = value
                    mConstant_Context_Modified = True
                End If
            End Set
        End Property

        Friend ReadOnly Property Tile_Count_X(ByVal ID As Integer) As Integer
            Get
                Return mWindows(ID).mTileCount_X
            End Get

        End Property

        Friend ReadOnly Property Tile_Count_Y(ByVal ID As Integer) As Integer
            Get
                Return mWindows(ID).mTileCount_Y
            End Get

        End Property
        Friend Property Fog_Enable As Boolean
            Get
                Return mFogEnable
            End Get
            Set(ByVal value As Boolean)
                If mFogEnable <> value Then
                    mFogEnable = value
                    mConstant_Context_Modified = True
                End If
            End Set
        End Property

        Friend Property Lightning_Enable As Boolean
            Get
                Return mLighting
            End Get
            Set(ByVal value As Boolean)
                If mLighting <> value Then
                    mLighting = value
                    mConstant_Context_Modified = True
                End If
            End Set
        End Property

        Friend Property Fog_Color As Color
            Get
                Return mFogColor
            End Get
            Set(ByVal value As Color)
                If mFogColor <> value Then
                    mFogColor = value
                    mConstant_Context_Modified = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Fog start and end go into the immediate buffer, which is rewritten on every Lighting
        ''' call, so these setters need no flag.
        ''' </summary>
        Friend Property Fog_Start() As Vector3
            Get
                Return mFogStart.XYZ
            End Get
            Set(ByVal value As Vector3)
                mFogStart = value.XYZW
            End Set
        End Property

        Friend Property Fog_End() As Vector3
            Get
                Return mFogEnd.XYZ
            End Get
            Set(ByVal value As Vector3)
                mFogEnd = value.XYZW
            End Set
        End Property

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Protected Overridable Sub Dispose(disposing As Boolean)

            ' With disposing False, only the singleton reference is cleared.
            If disposing Then

                mLighting_Shader.Dispose()

                mQuad.Dispose()


                ' Skips slots that Unload already released, so their resources are not disposed
                ' twice.
                For Each Window As Struct_ViewportTile In mWindows
                    If Not Window.Inited Then Continue For

                    Window.mRt.Dispose()
                    Window.mRT_Final.Dispose()

                    Window.mSB_Grid.Dispose()

                    Window.mSRV_Grid.Dispose()
                    Window.mTileDataTex.Dispose()
                    Window.mUV_Grid.Dispose()
                    Window.mUV_TileDataTex.Dispose()
                    Window.TextureG(0).Dispose()
                    Window.TextureG(1).Dispose()
                    Window.TextureG(2).Dispose()
                    Window.Texture_Final.Dispose()

                Next

                mConstantBuffer_Imediat.Dispose()
                mConstantBuffer_Context.Dispose()

                dataS_Constant.Dispose()
                dataB_Constant = Nothing

                tpsConstantBuffer_Imediat = Nothing
                tpsConstantBuffer_Context = Nothing

                mByteArray_Imediat = Nothing
                mByteArray_Context = Nothing


                mSRV_GlobalLight.Dispose()

                mCB_GlobalBuffer.Dispose()

                mSRV_GLight.Dispose()
                mSB_GLight.Dispose()
                mDS_GLight.Dispose()
                mDS_GIntroLight.Dispose()
                mSB_GIntroLight.Dispose()

                dataB = Nothing

                mCompute.Dispose()

            End If
            ' Cleared on both paths, so the next Instance call creates a new, uninitialized
            ' object.
            _TZTiledLight = Nothing
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose

            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#Region "Structure"

        ''' <summary>
        ''' Field order and sizes define the bytes copied into the compute shader's constant buffer.
        ''' By Marshal.SizeOf this is 3 x 64 + 6 x 4 + 2 x 4 = 224 bytes, a multiple of 16.
        ''' </summary>
        Private Structure Struct_GlobalBuffer
            Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_GlobalBuffer))

            Friend PROJ As Matrix
            Friend VIEW As Matrix

            Friend IPROJ As Matrix

            Friend VIEWPORT_WIDTH As Integer
            Friend VIEWPORT_HEIGHT As Integer
            Friend TILE_COUNTX As Integer
            Friend TILE_SIZE As Integer

            Friend LIGHT_MAX As Integer
            Friend TEX_SIZE As Integer

            Friend ZNEAR As Single
            Friend ZFAR As Single

        End Structure


        ''' <summary>
        ''' One compact record per light, uploaded in this field order as a structured-buffer
        ''' element whose stride is mySize.
        ''' </summary>
        Private Structure Struct_Light
            Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_Light))
            Friend Range As Single
            Friend type As eLight_Type

            Friend Position As Vector3

        End Structure
        Private Structure Struct_ConstantBuffer_Imediat
            ''' <summary>
            ''' 64 + 16 + 16 + 12 + 4 = 112 bytes, keeping the constant buffer a multiple of 16.
            ''' </summary>
            Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_ConstantBuffer_Imediat))
            Friend IVIEWPROJ As Matrix

            Friend FOG_START As Vector4
            Friend FOG_END As Vector4


            Friend CAMERA_POSITION As Vector3
            ''' <summary>
            ''' Pads CAMERA_POSITION out to a full 16-byte register.
            ''' </summary>
            Friend UNUSED As Single

        End Structure

        Private Structure Struct_ConstantBuffer_Context
            ''' <summary>
            ''' Marshal.SizeOf counts each Boolean as four bytes: 64 + 32 + 4 + 12 + 4 + 12 = 128
            ''' bytes.
            ''' </summary>
            Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_ConstantBuffer_Context))
            Friend COLOR_AMBIENT_UP As SlimDX.Color4
            Friend COLOR_AMBIENT_DOWN As SlimDX.Color4
            Friend COLOR_AMBIENT_MIDDLE As SlimDX.Color4

            Friend FOG_COLOR As SlimDX.Color4

            Friend TILE_COUNT As Vector4
            Friend TEXTURE_FACTOR As Vector4


            Friend TILE_SIZE_FACTOR As Single

            Friend Lighting As Boolean
            Friend FOG_ENABLE As Boolean
            Friend SSAO_ENABLE As Boolean
            Friend TILE_SIZE As Integer

            Friend UNUSED2 As Vector3

        End Structure
        ''' <summary>
        ''' A structure, so every read from mWindows is a copy. Inited tells Create_Window, Unload
        ''' and Dispose whether the GPU resources exist.
        ''' </summary>
        Friend Structure Struct_ViewportTile

            Friend Inited As Boolean
            Friend mTileSize As Integer

            Friend mTileCount_X As Integer
            Friend mTileCount_Y As Integer

            Friend mSB_Grid As Buffer

            Friend mTileDataTex As Texture.TZTexture

            Friend TextureG() As Texture.TZTexture
            Friend mRt As TZRenderToTexture


            Friend mUV_TileDataTex As UnorderedAccessView
            Friend mSRV_Grid As ShaderResourceView
            Friend mUV_Grid As UnorderedAccessView

            Friend mRT_Final As TZRenderToTexture
            Friend Texture_Final As Texture.TZTexture
        End Structure
#End Region


    End Class

End Namespace
