' Draws a textured cube around the active camera as a sky background. Load builds the GPU buffers,
' input layout and constant buffer lazily on the first Render, and Unload releases them; both run
' under mLoadLock, so a Render after Unload rebuilds everything. Each Render writes the camera
' view-projection, offset by the camera position, into the constant buffer and issues one indexed
' draw with depth disabled. Dispose unloads and also disposes the held texture.
Imports System.Drawing
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI

Imports System.Runtime.InteropServices
Imports ValdeNor.Shader
Imports ValdeNor.Texture

Namespace Graphics
Public Class TZSkyBox
    Implements IDisposable

    Private mVertexBuffer As Buffer
    Private VerticesData As DataStream
    Private mVertexBufferBinding As VertexBufferBinding
    Private mIndexBuffer As Buffer
    Private mShader As TZShader
    Private mInputLayout As InputLayout
    Private mTexture As TZTexture
    Private mIndexCount As Integer

    ''' <summary>
    ''' CPU copy of the per-draw constants; mByteArray, dataS_Constant and dataB_Constant are the
    ''' staging objects TZDirectX uses to write it.
    ''' </summary>
    Private mConstantBufferData As Struct_ConstantBuffer
    Private mByteArray() As Byte
    Private mByteArraySize As Integer
    Private mConstantBuffer As Buffer
    Private dataS_Constant As DataStream
    Private dataB_Constant As DataBox
    Private mManager As Manager.TZManager

    ''' <summary>
    ''' Layout of the shader constant buffer: one 4x4 float matrix, so mySize is 64 bytes.
    ''' </summary>
    Friend Structure Struct_ConstantBuffer
        Public VIEWPROJ As Matrix
        Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_ConstantBuffer))
    End Structure

    Private mLoaded As Boolean
    ''' <summary>
    ''' True while a Load or Unload is running inside mLoadLock.
    ''' </summary>
    Private mOnLoad As Boolean
    Private ReadOnly mLoadLock As New Object
    ''' <summary>
    ''' Only stores the texture; nothing is built until the first Render, and the texture is
    ''' disposed with this instance.
    ''' </summary>
    Public Sub New(ByVal Texture3D As Texture.TZTexture)
        mTexture = Texture3D
        mManager = Manager.TZManager.Instance
    End Sub

    Public Property Texture As TZTexture
        Get
            Return mTexture
        End Get
        Set(value As TZTexture)
            mTexture = value
        End Set
    End Property

    ''' <summary>
    ''' Enable or disable this instance
    ''' </summary>
    Public Property Enable As Boolean = True

    Private Sub Load()
        ' Waits while another Load or Unload holds mLoadLock, then re-checks mLoaded so the GPU
        ' resources are built only once.
        SyncLock mLoadLock
            If mLoaded Then Exit Sub
            mOnLoad = True

            'Create vertices
            Dim V(23) As TZGlobal.Vertices.VertexPos
            ' The buffer size below is VertexPos.mySize times these same 24 vertices; an immutable
            ' buffer needs its data at creation, hence the stream.
            mManager.mMeshs.Construct_CubeVertex(V, 0.5F, 0.5F, 0.5F)
            Using Stream As DataStream = New DataStream(TZGlobal.Vertices.VertexPos.mySize * 24, True, True)
                Stream.WriteRange(V)
                V = Nothing
                Stream.Position = 0
                mVertexBuffer = New Buffer(mManager.mEngine.mDev, Stream, TZGlobal.Vertices.VertexPos.mySize * 24, ResourceUsage.Immutable, BindFlags.VertexBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, TZGlobal.Vertices.VertexPos.mySize)
            End Using
            ' Stride is the size of a Vector3, matching the single POSITION float3 element of the
            ' input layout.
            mVertexBufferBinding = New VertexBufferBinding(mVertexBuffer, Vector3.mySize, 0)
            ' The count comes from the shared index table, so that table must fit the vertex order
            ' written by Construct_CubeVertex.
            mIndexCount = TZGlobal.Useful.indices.Length

            'Create a DataStream for a native memory
            Using List_I As DataStream = New DataStream(TZGlobal.Useful.indices, True, True)
                ' Each index takes 4 bytes, matching R32_UInt in Render; n indices give a buffer
                ' of n*4 bytes.
                List_I.Position = 0
                'New Buffer
                mIndexBuffer = New Buffer(mManager.mEngine.mDev, List_I, mIndexCount * 4, ResourceUsage.Immutable, BindFlags.IndexBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, 4)
            End Using
            'Shader
            mShader = mManager.Shaders.Get_Skybox
            'Input layout
            Dim ELEM_V() As InputElement = New InputElement() {New InputElement("POSITION", 0, Format.R32G32B32_Float, 0, 0, InputClassification.PerVertexData, 0)}
            ' The layout is checked against the skybox shader's signature, so the shader must be
            ' fetched first.
            mInputLayout = New InputLayout(mManager.mEngine.mDev, mShader.Signature, ELEM_V)
            'ConstantBuffer
            mByteArraySize = Struct_ConstantBuffer.mySize
            ' Allocates the GPU constant buffer and its staging objects at the size of
            ' Struct_ConstantBuffer.
            TZDirectX.ConstantBuffer_Create(mManager.mEngine.mDev, mConstantBuffer, dataS_Constant, dataB_Constant, mByteArray, mByteArraySize)
            ' mLoaded is set inside mLoadLock so a caller waiting in Load or Unload sees the
            ' finished state.
            mLoaded = True
            mOnLoad = False
        End SyncLock
    End Sub


    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Render()
        ' A Render after Unload comes here again and rebuilds every GPU object.
        If Not mLoaded Then Load()
        ' Nothing is drawn while the shader is missing or not loaded, without an active camera, or
        ' when Enable is False.
        If mShader Is Nothing OrElse Not mShader.Loaded Then Exit Sub
        If mManager.mEngine.mCamera_Active Is Nothing OrElse Not Enable Then Exit Sub
        mManager.mStates.CullMode = eCullMode.Back
        mManager.mStates.Blend_Disable()
        ' Depth is disabled, so whether the sky covers other geometry depends on when Render is
        ' called relative to it.
        mManager.mStates.Depth_Disable_Stencil_Enable()
        mShader.Begin()
        mShader.InputLayout(mInputLayout)
        'Perform for MVP
        mConstantBufferData.VIEWPROJ = Matrix.Translation(mManager.mEngine.mCamera_Active.Position) * mManager.mEngine.mCamera_Active.mVIEWPROJ
        ' Copies mConstantBufferData through the byte array into the GPU buffer before the shader
        ' reads it as GlbBuffer.
        TZDirectX.ConstantBuffer_Write(mManager.mEngine.mImmediateContext, mConstantBuffer, dataS_Constant, dataB_Constant, mConstantBufferData, mByteArraySize, mByteArray)
        'Send all datas
        mShader.SendValue("GlbBuffer", mConstantBuffer)
        mShader.SendValue("TEXTURE_DIFFUSE", mTexture)
        ' The sampler uses the engine's current filter setting.
        mShader.SendValue("SAMPLER_DEFAULT", 0, mManager.mEngine.mFilter_Current)
        mShader.ApplyPass(0)
        'Render now
        With mManager.mEngine.mImmediateContext
            .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
            .InputAssembler.SetVertexBuffers(0, mVertexBufferBinding)
            .InputAssembler.SetIndexBuffer(mIndexBuffer, Format.R32_UInt, 0)
        End With
        ' One indexed draw of mIndexCount indices covers the whole cube.
        mManager.mEngine.DrawIndexed(mIndexCount, 0, 0)
        mShader.Shader_End()
    End Sub
    ''' <summary>
    ''' Releases the GPU objects made by Load and clears mLoaded, so the next Render calls Load
    ''' again.
    ''' </summary>
    Public Sub Unload()
        SyncLock mLoadLock
            ' Before any Load nothing is released. The texture stays for a later Load and is
            ' released by Dispose.
            If Not mLoaded Then Exit Sub
            mOnLoad = True
            If mVertexBuffer IsNot Nothing Then mVertexBuffer.Dispose()
            If mIndexBuffer IsNot Nothing Then mIndexBuffer.Dispose()
            If mConstantBuffer IsNot Nothing Then mConstantBuffer.Dispose()
            If dataS_Constant IsNot Nothing Then dataS_Constant.Dispose()
            If mInputLayout IsNot Nothing Then mInputLayout.Dispose()
            mLoaded = False
            mOnLoad = False
        End SyncLock
    End Sub

    Private disposedValue As Boolean ' Pour détecter les appels redondants

    ''' <summary>
    ''' disposedValue makes repeated calls do nothing, and only the disposing path releases
    ''' anything; the held texture is disposed here, so a texture given to the constructor or setter
    ''' belongs to this skybox afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Unload()
                If mTexture IsNot Nothing Then mTexture.Dispose()
            End If
            Me.disposedValue = True
        End If
    End Sub

    ' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle Eletable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Mettez le code de nettoyage ci-dessus, dans la routine Dispose(disposing As Boolean).
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
