' Collects skinned mesh draws queued during a frame and issues them as a batch, either with the
' full G-buffer shader or with the depth shader. One shared instance is created lazily by
' Instance. Init must run once the manager's shaders and device exist, since it builds the
' material constant buffer and the two input layouts. Callers queue draws with Add, and each entry
' takes a snapshot of the mesh's bone pose at that moment. Render or Render_Depth then walks the
' queue, sends each entry's world matrix, textures, bones and cull mode, draws it with 32-bit
' indices and empties the queue.
Imports SlimDX.D3DCompiler
Imports SlimDX.Direct3D11
Imports BEPUutilities
Imports Buffer = SlimDX.Direct3D11.Buffer
Imports ValdeNor.Component.Type.SkinnedData

Namespace Component
    Friend Class TZSkinMeshBatch
        Implements IDisposable

#Region "Singleton"
        ''' <summary>
        ''' Lazily created shared instance; Dispose sets it back to Nothing so the next Instance
        ''' call builds a fresh one.
        ''' </summary>
        Private Shared _TZSkinMeshBatch As TZSkinMeshBatch
        Private Shared ReadOnly mylock As New Object
        ''' <summary>
        ''' The lock stops two threads calling at the same moment from each creating their own
        ''' instance.
        ''' </summary>
        Friend Shared Function Instance() As TZSkinMeshBatch
            SyncLock mylock
                If _TZSkinMeshBatch Is Nothing Then
                    _TZSkinMeshBatch = New TZSkinMeshBatch
                End If
                Return _TZSkinMeshBatch
            End SyncLock
        End Function
        ''' <summary>
        ''' Reads the field without taking the lock, so it only reports whether an instance exists
        ''' right now.
        ''' </summary>
        Friend Shared Function IsInstanced() As Boolean
            If _TZSkinMeshBatch Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function
#End Region

#Region "Constructor"
        Private ReadOnly Manager As Manager.TZManager
        ''' <summary>
        ''' Private, so instances come only through Instance. Init is not called here, so every GPU
        ''' resource stays Nothing until Init runs.
        ''' </summary>
        Private Sub New()
            Manager = ValdeNor.Manager.TZManager.Instance
            mSkinnedCount = 0
            mSkinModel_List = New Generic.List(Of Struct_SkinModels)
        End Sub

        ''' <summary>
        ''' Must run once the manager's shaders and device exist and before any Render or
        ''' Render_Depth call, which read the shaders, buffer and layouts built here.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        friend Sub Init()
            mShaderSkinnedMesh = Manager.Shaders.Get_GBuffer_Skinned
            mShaderSkinnedMeshDepth = Manager.Shaders.Get_GBuffer_Skinned_Depth

            'MATERIAL
            mByteArraySize = Texture.TZMaterial.Struct_MaterialValue.mySize
            ' The stream, the box and the GPU buffer are all sized to one material value
            ' structure, and Material_Fill copies exactly that many bytes for each draw.
            dataS_Constant = New SlimDX.DataStream(mByteArraySize, True, True)
            dataB_Constant = New SlimDX.DataBox(0, 0, dataS_Constant)
            ' Default usage with no CPU access means the buffer changes only through
            ' UpdateSubresource, which is what Material_Fill uses.
            mMaterialBuffer = New Buffer(Manager.mEngine.mDev, dataS_Constant, mByteArraySize, ResourceUsage.Default, BindFlags.ConstantBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, mByteArraySize)
            ' ReDim with an upper bound of size minus one gives an array of exactly mByteArraySize
            ' bytes.
            ReDim mByteArray(mByteArraySize - 1)

            ' If either shader's HLSL did not load, both input layouts stay Nothing.
            If mShaderSkinnedMesh.HLSL.Loaded AndAlso mShaderSkinnedMeshDepth.HLSL.Loaded Then
                ' Six elements (indices 0 to 5) describe one interleaved vertex in buffer slot 0,
                ' and AppendAligned packs each right after the previous one: POSITION at byte 0
                ' (12 bytes), TEXCOORD at 12 (8), NORMAL at 20 (12), TANGENT at 32 (12),
                ' BLENDINDICES at 44 (16) and BLENDWEIGHT at 60 (16). That makes a 76-byte vertex,
                ' and the mesh vertex buffers must match this order and size.
                Dim MyElements(5) As InputElement
                MyElements(0) = New InputElement("POSITION", 0, SlimDX.DXGI.Format.R32G32B32_Float, 0, 0, InputClassification.PerVertexData, 0)
                MyElements(1) = New InputElement("TEXCOORD", 0, SlimDX.DXGI.Format.R32G32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
                MyElements(2) = New InputElement("NORMAL", 0, SlimDX.DXGI.Format.R32G32B32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
                MyElements(3) = New InputElement("TANGENT", 0, SlimDX.DXGI.Format.R32G32B32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
                ' Four unsigned bone indices per vertex, paired with the four float weights in the
                ' next element.
                MyElements(4) = New InputElement("BLENDINDICES", 0, SlimDX.DXGI.Format.R32G32B32A32_UInt, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
                MyElements(5) = New InputElement("BLENDWEIGHT", 0, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
                ' The same element list is checked against each shader's input signature, so both
                ' shaders must accept these semantics and formats.
                mInputLayout = New InputLayout(Manager.mEngine.mDev, mShaderSkinnedMesh.Signature, MyElements)
                mInputLayoutDepth = New InputLayout(Manager.mEngine.mDev, mShaderSkinnedMeshDepth.Signature, MyElements)
            End If
        End Sub
#End Region

#Region "Component global"
        Friend mShaderSkinnedMesh As Shader.TZShader
        Friend mShaderSkinnedMeshDepth As Shader.TZShader
        Friend mInputLayout As InputLayout
        Friend mInputLayoutDepth As InputLayout
#End Region

#Region "MATERIAL Variables"
        ''' <summary>
        ''' One queued draw. It holds the mesh, the actor's world matrix and bone matrices as they
        ''' were when queued, and the material to use.
        ''' </summary>
        Private Structure Struct_SkinModels
            Public Skin As Type.SkinnedData.SkinMesh
            Public World As Matrix
            Public Material As Texture.TZMaterial
            Public Bones As Matrix()
            Public Sub New(ByRef SkinMesh As SkinMesh, World As Matrix, Material As Texture.TZMaterial)
                Me.Skin = SkinMesh
                Me.World = World
                Me.Material = Material
                ' Actors sharing a model share its mesh, so the pose is copied when queued.
                Me.Bones = SkinMesh.Shader_Matrices.Clone()
            End Sub
        End Structure
        ''' <summary>
        ''' Draw queue filled by Add and emptied at the end of Render and of Render_Depth.
        ''' </summary>
        Private mSkinModel_List As Generic.List(Of Struct_SkinModels)
        ''' <summary>
        ''' Loop variable shared by the For Each loops in both render methods.
        ''' </summary>
        Private mySkinMesh As Struct_SkinModels

#End Region

#Region "MATERIAL Constant"
        Private mMaterialBuffer As Buffer
        Private mDataBuffer As SlimDX.DataBox
        Private dataB As SlimDX.DataBox

        'CONSTANT
        Private dataS_Constant As SlimDX.DataStream
        Private dataB_Constant As SlimDX.DataBox
        Private mByteArray() As Byte, mByteArraySize As Integer
        ''' <summary>
        ''' Counts Add calls since Render last reset it; Render and the read-only properties test
        ''' this counter, while Render_Depth tests the list itself.
        ''' </summary>
        Private mSkinnedCount As Integer

#End Region

#Region "RENDER skinned instance"
        ''' <summary>
        ''' Draws every queued entry with the G-buffer shader, then clears the queue and the
        ''' counter, so each draw must be queued again for the next frame. Frame-wide values
        ''' (view-projection, sampler, camera position) are sent once before the loop, and
        ''' everything specific to an entry is sent inside it.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Render()
            ' When the shader is not loaded, nothing is drawn and the queue is kept.
            If Not mShaderSkinnedMesh.Loaded OrElse mSkinnedCount = 0 Then Return

            Manager.mStates.Blend_Disable()
            With Manager.mSkinMeshs.mShaderSkinnedMesh
                .InputLayout(Manager.mSkinMeshs.mInputLayout)
                .Begin()

                'CONSTANT
                .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)
                .SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)
                .SendValue("CAMERA_POSITION", Manager.mEngine.mCamera_Active.mActor.Position)

                'SKINNED MESH
                For Each mySkinMesh In mSkinModel_List
                    Dim SkinnedM As SkinMesh = mySkinMesh.Skin
                    Dim Texture As Texture.TZMaterial = mySkinMesh.Material
                    With mShaderSkinnedMesh
                        'SEND Matrix
                        .SendValue("WORLD", mySkinMesh.World * SkinnedM.Node_With_Anim_Trans.Combined_mtx)
                        .SendValue("TEXTURE_DIFFUSE", Texture.Texture_Diffuse)
                        ' Each map texture is sent only when the material enables that feature.
                        If Texture.Enable_NormalMap Then .SendValue("TEXTURE_NORMAL", Texture.Texture_Normals)
                        If Texture.Enable_Parallax Then .SendValue("TEXTURE_HEIGHT", Texture.Texture_Height)
                        If Texture.Enable_Specular Then .SendValue("TEXTURE_SPECULAR", Texture.Texture_Specular)
                        If Texture.Enable_Reflection Then .SendValue("TEXTURE_REFLECTION", Texture.Texture_Reflection)
                        If Texture.Enable_Detail Then
                            .SendValue("TEXTURE_DETAIL_NORMAL", Texture.Texture_Detail_Normal)
                            .SendValue("TEXTURE_DETAIL", Texture.Texture_Detail)
                        End If
                        ' Sends the snapshot taken in Add rather than the mesh's live matrices.
                        .SendValue("Bones", mySkinMesh.Bones)
                    End With

                    ' The material bytes are uploaded and the buffer bound before ApplyPass, so
                    ' the applied pass state for this draw includes them.
                    Material_Fill(Texture)
                    mShaderSkinnedMesh.SendValue("MatBuffer", mMaterialBuffer)
                    mShaderSkinnedMesh.ApplyPass(0)

                    With Manager.mEngine.mImmediateContext
                        .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
                        .InputAssembler.SetVertexBuffers(0, SkinnedM.VertexBufferBinding)
                        ' R32_UInt means each index buffer must hold 32-bit indices; IndicesCount
                        ' indices are drawn from index 0 with no base vertex offset.
                        .InputAssembler.SetIndexBuffer(SkinnedM.IndexBuffer, SlimDX.DXGI.Format.R32_UInt, 0)
                        ' The cull mode comes from the material queued with the entry, so the same
                        ' mesh can cull differently for each actor.
                        Manager.mStates.CullMode = Texture.CullMode
                        Manager.mEngine.DrawIndexed(SkinnedM.IndicesCount, 0, 0)
                    End With

                Next
                ' Clearing after the loop, not inside it, keeps the list unchanged while For Each
                ' walks it.
                mSkinModel_List.Clear()

                With Manager.mSkinMeshs.mShaderSkinnedMesh
                    .Shader_End()
                End With

                mSkinnedCount = 0
            End With
        End Sub

        ''' <summary>
        ''' Depth-only variant: it disables blending, switches to the depth-disabled,
        ''' stencil-enabled state, and sends only the world matrix, diffuse texture and bones for
        ''' each entry. It empties the queue when done.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_Depth()
            If Not mShaderSkinnedMeshDepth.Loaded OrElse mSkinModel_List.Count = 0 Then Return
            Manager.mStates.Blend_Disable()
            Manager.mStates.Depth_Disable_Stencil_Enable()
            With Manager.mSkinMeshs.mShaderSkinnedMeshDepth
                .InputLayout(Manager.mSkinMeshs.mInputLayoutDepth)
                .Begin()
                'CONSTANT
                .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)
                .SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)

                'SKINNED MESH
                For Each mySkinMesh In mSkinModel_List
                    Dim SkinnedM As SkinMesh = mySkinMesh.Skin
                    Dim Texture As Texture.TZMaterial = mySkinMesh.Material
                    With mShaderSkinnedMeshDepth
                        'SEND Matrix
                        .SendValue("WORLD", mySkinMesh.World * SkinnedM.Node_With_Anim_Trans.Combined_mtx)
                        .SendValue("TEXTURE_DIFFUSE", Texture.Texture_Diffuse)
                        .SendValue("Bones", mySkinMesh.Bones)
                    End With

                    mShaderSkinnedMeshDepth.ApplyPass(0)

                    With Manager.mEngine.mImmediateContext
                        .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
                        .InputAssembler.SetVertexBuffers(0, SkinnedM.VertexBufferBinding)
                        .InputAssembler.SetIndexBuffer(SkinnedM.IndexBuffer, SlimDX.DXGI.Format.R32_UInt, 0)
                        ' Takes the cull mode of the mesh's own material, not of the material
                        ' queued with the entry, and passes it through Invert_Cull.
                        Manager.mStates.CullMode = TZGlobal.Useful.Invert_Cull(SkinnedM.Material.CullMode)
                        Manager.mEngine.DrawIndexed(SkinnedM.IndicesCount, 0, 0)
                    End With
                Next
                mSkinModel_List.Clear()
            End With
            Manager.mSkinMeshs.mShaderSkinnedMeshDepth.Shader_End()
        End Sub

#End Region

#Region "ADD skinned instance"
        ''' <summary>
        ''' Queues one draw for the next Render or Render_Depth. The bone matrices are copied now,
        ''' so pose changes made to the mesh after this call do not reach this entry, and World is
        ''' held as a structure copy.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Add(ByRef SkinMesh As SkinMesh, World As Matrix, Material As Texture.TZMaterial)
            mSkinModel_List.Add(New Struct_SkinModels(SkinMesh, World, Material))
            mSkinnedCount += 1
        End Sub
#End Region

#Region "MATERIAL Function"
        ''' <summary>
        ''' Converts the material's value structure to bytes, writes them at the start of the
        ''' staging stream and copies the stream into the GPU constant buffer with
        ''' UpdateSubresource. The buffer holds only one material at a time, so this must be called
        ''' right before the draw that uses it.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Material_Fill(ByRef Material As Texture.TZMaterial)
            TZGlobal.Datas.StructureToByte(Material.mMaterial_Value, mByteArraySize, mByteArray)
            ' Writing from position 0 keeps each upload inside the stream, which is exactly
            ' mByteArraySize bytes long.
            dataS_Constant.Position = 0
            dataS_Constant.Write(mByteArray, 0, mByteArraySize)
            dataS_Constant.Position = 0
            Manager.mEngine.mImmediateContext.UpdateSubresource(dataB_Constant, mMaterialBuffer, 0)
        End Sub
#End Region

        '============
        ' PROPERTIES
        '============
#Region "Read only properties"
        ''' <summary>
        ''' True when at least one Add has happened since Render last reset the counter.
        ''' </summary>
        Friend ReadOnly Property HaveMeshToRender As Boolean
            Get
                Return mSkinnedCount > 0
            End Get
        End Property

        Friend ReadOnly Property MeshCount As Integer
            Get
                Return mSkinnedCount
            End Get
        End Property
#End Region

#Region "IDisposable"
        ''' <summary>
        ''' Disposes the GPU objects this batch holds, including the two shaders taken from
        ''' Manager.Shaders, then clears the shared instance even when disposing is False.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                If mShaderSkinnedMesh IsNot Nothing Then mShaderSkinnedMesh.Dispose()
                If mShaderSkinnedMeshDepth IsNot Nothing Then mShaderSkinnedMeshDepth.Dispose()
                If mInputLayout IsNot Nothing Then mInputLayout.Dispose()
                If mInputLayoutDepth IsNot Nothing Then mInputLayoutDepth.Dispose()
                If mMaterialBuffer IsNot Nothing Then mMaterialBuffer.Dispose()
                If dataS_Constant IsNot Nothing Then dataS_Constant.Dispose()
            End If
            ' After this, Instance builds a new batch, which needs Init again before it can
            ' render.
            _TZSkinMeshBatch = Nothing
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
#End Region


    End Class
End Namespace
