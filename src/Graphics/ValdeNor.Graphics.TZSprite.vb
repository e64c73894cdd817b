' Batches textured quads as GPU instances: each Draw call appends one instance record (color,
' source rectangle, destination rectangle, depth, transform) to a CPU-side staging stream. Render
' does not draw. It hands the sprite, texture and flags to the manager's sprite list. The Friend
' Rendering method later copies the staged records into a dynamic vertex buffer, binds a shared
' four-vertex unit quad in slot 0 and the instance buffer in slot 1, sets shader values and render
' states, and issues one instanced draw. The instance count and stream position are the state
' shared by the Draw and Rendering paths, and only Clear or Rendering with Clear set resets them.
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports SlimDX
Imports SlimDX.D3DCompiler
Imports SlimDX.DXGI
Imports SlimDX.Direct3D11
Imports ValdeNor.Debug
Imports ValdeNor.Manager
Imports ValdeNor.Scene
Imports ValdeNor.Shader
Imports ValdeNor.Texture

Namespace Graphics
''' <summary>
''' Owns a vertex buffer, an instance buffer, a staging stream and an input layout, which Dispose
''' releases along with the shader it holds.
''' </summary>
Public Class TZSprite
    Implements IDisposable

    Private ReadOnly Manager As TZManager

    ''' <summary>
    ''' Field order and types must stay in step with the slot 1 input elements declared in the
    ''' constructor: one color vector, two TEXCOORD vectors, a one-float TEXCOORD and four MATRIX
    ''' rows.
    ''' </summary>
    Private Structure Struct_InstanceData
        Dim Color As Vector4
        Dim Source As Vector4
        Dim Destination As Vector4
        Dim Depth As Single
        Dim Mat As Matrix
        ''' <summary>
        ''' Byte size of one record, used as the instance binding stride, to size the staging stream
        ''' and instance buffer, and as the per-instance byte count copied on upload.
        ''' </summary>
        Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_InstanceData))
    End Structure

    Private mShader As TZShader
    Private mInputLayout As InputLayout
    Private mVertexBuffer, mInstanceBuffer As Buffer
    Private InstanceData As DataStream
    ''' <summary>
    ''' Capacity, in records, of both the staging stream and the GPU instance buffer; they are
    ''' always rebuilt together.
    ''' </summary>
    Private MaxInstanceCount As Integer
    ''' <summary>
    ''' Records queued since the last reset; it is both the instance count drawn and the number of
    ''' records uploaded.
    ''' </summary>
    Private mInstanceFrameCount As Integer
    Private mVertexBufferBinding, mVertexBufferBindingInstance As VertexBufferBinding
    Private mFilter_Current As SamplerState
    Private mDataInst As Struct_InstanceData
    Private dataB As DataBox
    Private mAlphaBlend_Enable As Boolean
    Private mAlphaBlend_Op As eBlendOperation
    Private mAlphaBlend_Source As eBlendOption
    Private mAlphaBlend_Destination As eBlendOption
    ''' <summary>
    ''' Applied to the manager's state on every Rendering, so a change takes effect at the next
    ''' draw.
    ''' </summary>
    Private mCullMode As eCullMode = eCullMode.Front
    Private mTempMatrix As Matrix

    Private mHalfPixel As Vector4

    Public Sub New(ByVal SpriteMaxInstance As Integer)
        Manager = TZManager.Instance
        Manager.mLog.Write("NEW CLASS: SPRITE", eLogState.Creation)

        mShader = Manager.Shaders.Get_Sprites

        ' Four Vector2 corners of 8 bytes each, 32 bytes in all. Drawn as a triangle strip, they
        ' form the two triangles of the unit square from (0,0) to (1,1).
        Dim xds = New DataStream(4 * 8, False, True)
        xds.Write(New Vector2(0, 0))
        xds.Write(New Vector2(0, 1))
        xds.Write(New Vector2(1, 0))
        xds.Write(New Vector2(1, 1))
        xds.Position = 0
        mVertexBuffer = New Buffer(Manager.mEngine.mDev, xds, 4 * 8, ResourceUsage.Default, BindFlags.VertexBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, 8)
        xds.Dispose()

        ' Stride 8 matches one Vector2 corner.
        mVertexBufferBinding = New VertexBufferBinding(mVertexBuffer, 8, 0)

        ' The staging stream must exist before any Draw call writes to it.
        Create_InstanceDada(SpriteMaxInstance)

        Filter(eFilter.Point)

        ' Standard alpha blending: result = src*a + dst*(1-a). For example, a source alpha of 0.25
        ' keeps 75% of the destination color.
        AlphaBlend(True, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.InverseSourceAlpha)

        Manager.ClassCollector.Add(Me)

        ' Layout and HalfPixel are created only when the shader's HLSL has loaded. Otherwise
        ' mInputLayout stays Nothing and mHalfPixel stays zero.
        If mShader.HLSL.Loaded Then

            ' Slot 0 carries the per-vertex corner. Slot 1 carries one record per instance, with
            ' step rate 1 so each quad advances one record. COLOR sits at offset 0 and the rest
            ' use AppendAligned, following the structure's field order.
            Dim LayoutElements As InputElement() = New InputElement(8) {}
            LayoutElements(0) = New InputElement("POSITION", 0, Format.R32G32_Float, 0, 0, InputClassification.PerVertexData, 0)
            LayoutElements(1) = New InputElement("COLOR", 0, Format.R32G32B32A32_Float, 0, 1, InputClassification.PerInstanceData, 1)
            LayoutElements(2) = New InputElement("TEXCOORD", 0, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            LayoutElements(3) = New InputElement("TEXCOORD", 1, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            ' The single Depth float of each record.
            LayoutElements(4) = New InputElement("TEXCOORD", 2, Format.R32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            ' The transform matrix is fed as four consecutive float4 rows.
            LayoutElements(5) = New InputElement("MATRIX", 0, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            LayoutElements(6) = New InputElement("MATRIX", 1, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            LayoutElements(7) = New InputElement("MATRIX", 2, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            LayoutElements(8) = New InputElement("MATRIX", 3, Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)

            mHalfPixel = New Vector4(0.5F, 0.5F, -0.5F, -0.5F)

            mInputLayout = New InputLayout(Manager.mEngine.mDev, mShader.Signature, LayoutElements)
        End If
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Create_InstanceDada(ByVal Instance_Count As Integer)
        ' Capacity becomes exactly Instance_Count records, with no extra headroom.
        MaxInstanceCount = Instance_Count

        ' What is already queued is copied into the new stream, so growing mid-frame keeps it.
        Dim myQueued As DataStream = InstanceData

        InstanceData = New DataStream(Struct_InstanceData.mySize * MaxInstanceCount, False, True)

        If Not myQueued Is Nothing Then
            ' WriteRange copies the old bytes up to its Position and leaves the new stream
            ' positioned right after them, so later Draw calls append to the queued records.
            InstanceData.WriteRange(myQueued.DataPointer, myQueued.Position)
            myQueued.Close()
            myQueued.Dispose()
        End If

        ' The old GPU contents are not carried over, because Rendering rewrites the used range
        ' with WriteDiscard on every draw.
        If Not mInstanceBuffer Is Nothing Then
            mInstanceBuffer.Dispose()
            mInstanceBuffer = Nothing
        End If

        ' Dynamic usage with CPU write access is what lets Rendering map it with WriteDiscard.
        mInstanceBuffer = New Buffer(Manager.mEngine.mDev, Struct_InstanceData.mySize * MaxInstanceCount, ResourceUsage.Dynamic, BindFlags.VertexBuffer, CpuAccessFlags.Write, ResourceOptionFlags.None, 3 * 16)
        If mVertexBufferBindingInstance <> Nothing Then
            mVertexBufferBindingInstance = Nothing
        End If
        ' The binding holds the buffer object, so it is rebuilt to point at the new buffer.
        mVertexBufferBindingInstance = New VertexBufferBinding(mInstanceBuffer, Struct_InstanceData.mySize, 0)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal pt1 As Vector2, ByVal pt2 As Vector2, pt3 As Vector2, pt4 As Vector2, Color As Color)
        Draw(Source, pt1, pt2, pt3, pt4, Color, 1)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Draw(ByVal Source As Vector4, ByVal pt1 As Vector2, ByVal pt2 As Vector2, pt3 As Vector2, pt4 As Vector2, Color As Color, ByVal Depth As Single)
        Dim h As Single = Vector2.Distance(pt1, pt4)
        Dim w As Single = Vector2.Distance(pt1, pt2)
        Dim Dir2 As Vector2 = Vector2.Normalize(pt2 - pt1)
        Dim angle As Single = CType(Math.Atan2(Dir2.Y, Dir2.X), Single)
        ' Scaling is (1,1), so the scaling centre has no effect; only the rotation about (0,
        ' h*0.5) matters.
        Dim Matrix As Matrix = Matrix.Transformation2D(New Vector2(w * 0.5F, h * 0.5F), 0, New Vector2(1, 1), New Vector2(0, h * 0.5F), angle, New Vector2(0, 0))
        Draw(Source, New Vector4(pt1.X, pt1.Y, w, h), Color, Matrix, Depth)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub DrawLine(ByVal Source As Vector4, ByVal Origin As Vector2, ByVal Target As Vector2, ByVal Thickness As Single, ByVal Color As Color, ByVal Depth As Single)
        ' Shifts both endpoints back by half the thickness along the perpendicular, so the band is
        ' centred on the line. For example, Origin (0,0), Target (10,0) and thickness 2 give base
        ' (0,1), endpoints (0,-1) and (10,-1), angle 0, translation (0,1) and Destination
        ' (0,0,10,2).
        Dim mNormal As Vector2 = Vector2.Normalize(Target - Origin)
        Dim mNormalBase As New Vector2(-mNormal.Y, mNormal.X)
        Origin -= mNormalBase * (Thickness * 0.5F)
        Target -= mNormalBase * (Thickness * 0.5F)
        Dim angle As Single = CType(Math.Atan2(mNormal.Y, mNormal.X), Single)
        ' Y is negated in the translation and the angle is negated, matching the 2D view in
        ' Rendering, where screen rows lie along negative Y.
        mTempMatrix = Matrix.Transformation2D(Vector2.Zero, 0, New Vector2(1, 1), Vector2.Zero, -angle, New Vector2(Origin.X, -Origin.Y))
        Draw(Source, New Vector4(0, 0, Vector2.Distance(Origin, Target), Thickness), Color, mTempMatrix, Depth)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Color)
        ' System.Drawing colors are converted to a Vector4 and forwarded with the identity
        ' transform and depth 1.
        Draw(Source, Destination, TZGlobal.Colors.Get_ColorVector4(Color), Matrix.Identity, 1)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Color, ByVal Depth As Single)
        Draw(Source, Destination, TZGlobal.Colors.Get_ColorVector4(Color), Matrix.Identity, Depth)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Color, ByVal Transform As Matrix)
        Draw(Source, Destination, TZGlobal.Colors.Get_ColorVector4(Color), Transform, 1)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Color, ByVal Transform As Matrix, ByVal Depth As Single)
        Draw(Source, Destination, TZGlobal.Colors.Get_ColorVector4(Color), Transform, Depth)
    End Sub

    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Vector4, ByVal Transform As Matrix)
        Draw(Source, Destination, Color, Transform, 1)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Draw(ByVal Source As Vector4, ByVal Destination As Vector4, ByVal Color As Vector4, ByVal Transform As Matrix, ByVal Depth As Single)
        ' When the shader is not loaded, the call queues nothing and the count is unchanged.
        If mShader.Loaded = True Then

            ' Grows by exactly one record per overflowing call. For example, with capacity 100 and
            ' 100 queued, the 101st Draw rebuilds both the stream and the buffer at 101, and the
            ' 102nd rebuilds them again at 102. The log shows the capacity before growth.
            If mInstanceFrameCount + 1 > MaxInstanceCount Then
                Manager.mLog.Write("Resize Sprite Instance buffer: " & MaxInstanceCount, eLogState.Warning)
                Create_InstanceDada(mInstanceFrameCount + 1)
            End If
            With mData
                .Color = Color
                .Source = Source
                .Destination = Destination
                .Depth = Depth
                .Mat = Transform
            End With

            ' Writing the structure advances the stream position by one record, keeping the
            ' position equal to count times mySize.
            InstanceData.Write(mData)
            mInstanceFrameCount += 1
        End If
    End Sub

    Public Sub AlphaBlend(ByVal Enable As Boolean, ByVal Op As eBlendOperation, ByVal Source As eBlendOption, ByVal Destination As eBlendOption)
        mAlphaBlend_Enable = Enable
        mAlphaBlend_Op = Op
        mAlphaBlend_Source = Source
        mAlphaBlend_Destination = Destination
    End Sub

    Public Sub CullMode(ByVal Cull As eCullMode)
        mCullMode = Cull
    End Sub

    Public Sub Filter(ByVal TextureFilter As eFilter)
        ' An enum value not listed here leaves the previous sampler in place; the constructor
        ' starts with point filtering.
        Select Case TextureFilter
            Case eFilter.Point
                mFilter_Current = Manager.mStates.Filter.Filter_Point_Clamp

            Case eFilter.Bilinear
                mFilter_Current = Manager.mStates.Filter.Filter_Bilinear_Clamp

            Case eFilter.Trilinear
                mFilter_Current = Manager.mStates.Filter.Filter_Trilinear_Clamp

            Case eFilter.AnisotropicX1
                mFilter_Current = Manager.mStates.Filter.Filter_AnisotropicX1_Clamp

            Case eFilter.AnisotropicX2
                mFilter_Current = Manager.mStates.Filter.Filter_AnisotropicX2_Clamp

            Case eFilter.AnisotropicX4
                mFilter_Current = Manager.mStates.Filter.Filter_AnisotropicX4_Clamp

            Case eFilter.AnisotropicX8
                mFilter_Current = Manager.mStates.Filter.Filter_AnisotropicX8_Clamp

            Case eFilter.AnisotropicX16
                mFilter_Current = Manager.mStates.Filter.Filter_AnisotropicX16_Clamp
        End Select
    End Sub

    Private mScissorRectangle As Rectangle

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Area_Begin(ByVal Area As Vector4)
        With mScissorRectangle
            .X = CType(Area.X, Int32)
            .Y = CType(Area.Y, Int32)
            .Width = CType(Area.Z, Int32)
            .Height = CType(Area.W, Int32)
        End With

        Manager.mStates.ScissorRectangle(0) = mScissorRectangle
        Manager.mStates.ScissorEnable = True
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Area_End()
        Manager.mStates.ScissorReset(0)
        Manager.mStates.ScissorEnable = False
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render()
        Render(Manager.mTextures.Texture_White, True, False, False, 0)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture)
        Render(Texture, True, False, False, 0)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture, ByVal AlphaTest As Single)
        Render(Texture, True, False, False, AlphaTest)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture, ByVal Clear As Boolean)
        Render(Texture, Clear, False, False, 0)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture, ByVal Clear As Boolean, ByVal AlphaTest As Single)
        Render(Texture, Clear, False, False, AlphaTest)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture, ByVal Clear As Boolean, ByVal Is3D As Boolean, ByVal DepthTest As Boolean, ByVal AlphaTest As Single)
        ' Only queues the work with no Actor; drawing happens when the manager calls Rendering.
        Manager.mSprites.Add(Me, Nothing, Texture, Clear, Is3D, DepthTest, AlphaTest)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Render(ByVal Texture As TZTexture, ByVal Actor As TZActor, ByVal Clear As Boolean, ByVal Is3D As Boolean, ByVal DepthTest As Boolean, ByVal AlphaTest As Single)
        Manager.mSprites.Add(Me, Actor, Texture, Clear, Is3D, DepthTest, AlphaTest)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Rendering(ByVal Texture As TZTexture)
        Rendering(Texture, True, False, False, 0)
    End Sub

    Private VIEWPROJ As Matrix

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Rendering(ByVal Texture As TZTexture, ByVal Clear As Boolean, ByVal Is3D As Boolean, ByVal DepthTest As Boolean, ByVal AlphaTest As Single)

        ' These early exits leave the count and stream untouched, so the queued records survive
        ' until a later successful Rendering or Clear.
        If mInstanceFrameCount = 0 Then Exit Sub

        If Not Texture Is Nothing Then

            If Not Texture.Loaded Then
                Exit Sub
            End If
        Else
            Exit Sub
        End If

        If mShader.Loaded Then
            With mShader
                .Begin()

                .InputLayout(mInputLayout)

                .SendValue("TextureFactor", Texture.TextureFactor.XY)
                .SendValue("SpriteSampler", 0, mFilter_Current)

                .SendValue("ALPHATEST", AlphaTest)

                If Not Is3D Then
                    Dim wHalf As Single = CType(Manager.mEngine.Viewport_Width * 0.5F, Single)
                    Dim hHalf As Single = CType(Manager.mEngine.Viewport_Height * 0.5F, Single)
                    ' The eye sits at the viewport centre with Y negated, and the orthographic box
                    ' spans the viewport. For example, with an 800x600 viewport the eye is at
                    ' (400,-300,0), so world (0,0) lands at the top-left corner and (800,-600) at
                    ' the bottom-right.
                    VIEWPROJ = Matrix.LookAtLH(New Vector3(wHalf, -hHalf, 0),
                                               New Vector3(wHalf, -hHalf, 1), Vector3.Up) * Matrix.OrthoLH(CType(Manager.mEngine.Viewport_Width, Single), CType(Manager.mEngine.Viewport_Height, Single), 0.0F, 1.0F)
                    .SendValue("VIEWPROJ", VIEWPROJ)
                Else
                    ' In 3D, the active camera's combined view-projection is used instead.
                    .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)
                End If

                ' Both cube texture kinds bind the cube sampler slot and send the chosen face.
                ' Other textures bind the 2D sheet.
                If Texture.Texture.TextureType = eTextureLoadType.CubeTexture OrElse Texture.Texture.TextureType = eTextureLoadType.CubeTextureTarget Then
                    .SendValue("ISCUBETEXTURE", True)
                    .SendValue("SpriteSheetCube", Texture)
                    .SendValue("CubeFace", Cube_Face)
                Else
                    .SendValue("ISCUBETEXTURE", False)
                    .SendValue("SpriteSheet", Texture)
                End If

                .SendValue("HalfPixel", mHalfPixel)

                .SendValue("DistanceField_Enable", DistantField_Enable)
                .SendValue("DistanceField_Threshold", DistantField_Threshold)
                .SendValue("DistanceField_Offset", DistantField_Offset)
            End With

            ' WriteDiscard hands back fresh memory, so every record in use must be copied each
            ' time, which the next line does from the start of the staging stream.
            dataB = Manager.mEngine.mImmediateContext.MapSubresource(mInstanceBuffer, MapMode.WriteDiscard, MapFlags.None)
            dataB.Data.WriteRange(InstanceData.DataPointer, (Struct_InstanceData.mySize * mInstanceFrameCount))
            Manager.mEngine.mImmediateContext.UnmapSubresource(mInstanceBuffer, 0)

            With Manager.mEngine.mImmediateContext
                ' Four strip vertices give the two triangles of the quad. Slots 0 and 1 here match
                ' the slot numbers in the input layout.
                .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleStrip
                .InputAssembler.SetVertexBuffers(0, mVertexBufferBinding)
                .InputAssembler.SetVertexBuffers(1, mVertexBufferBindingInstance)
            End With

            Manager.mStates.CullMode = mCullMode

            ' Depth and blend states are set after the pass is applied, so they are the last state
            ' changes before the draw.
            mShader.ApplyPass(0)

            If DepthTest = False Then
                Manager.mStates.Depth_Disable_Stencil_Disable()
            Else
                Manager.mStates.Depth_Enable_Stencil_Disable()
            End If

            Manager.mStates.Blend(mAlphaBlend_Enable, mAlphaBlend_Op, mAlphaBlend_Source, mAlphaBlend_Destination)

            ' Draws four vertices per instance, once for each queued record.
            Manager.mEngine.DrawInstanced(4, mInstanceFrameCount, 0, 0)

            mShader.Shader_End()

            ' With Clear False the count and the stream position are kept. A later Rendering with
            ' no new Draw calls copies the same staging bytes and draws them again, and new Draw
            ' calls add after them.
            If Clear = True Then
                mInstanceFrameCount = 0
                InstanceData.Position = 0
            End If
        End If
    End Sub

    Public Property DistantField_Enable As Boolean

    Public Property DistantField_Threshold As Single

    Public Property DistantField_Offset As Single

    Public Property Cube_Face As Integer

    Private mData As Struct_InstanceData

    ''' <summary>
    ''' Drops all queued records. The bytes stay in the stream but are overwritten by the next Draw
    ''' calls.
    ''' </summary>
    Public Sub Clear()
        mInstanceFrameCount = 0
        InstanceData.Position = 0
    End Sub

    Public Property HalfPixel As Vector4
        Get
            Return mHalfPixel
        End Get
        Set(ByVal value As Vector4)
            mHalfPixel = value
        End Set
    End Property

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Managed resources are released only on an explicit Dispose. A call with False does
        ' nothing.
        If Not disposing Then Return

        Manager.mLog.Write("DISPOSE CLASS: TZFont", eLogState.Destruction)

        If Not mShader Is Nothing Then
            mShader.Dispose()
        End If

        If Not mVertexBuffer Is Nothing Then
            mVertexBuffer.Dispose()
        End If

        If Not mInstanceBuffer Is Nothing Then
            mInstanceBuffer.Dispose()
        End If

        If Not InstanceData Is Nothing Then
            InstanceData.Dispose()
        End If

        If Not mInputLayout Is Nothing Then
            mInputLayout.Dispose()
        End If

        mFilter_Current = Nothing
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Runs the full release and suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
