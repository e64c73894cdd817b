' Queues instanced draws of indexed meshes and submits them to Direct3D 11 through SlimDX,
' grouping instances first by mesh slot and then by material key. Callers get the singleton
' through Instance, call Init once to create the shaders, instance buffer, material constant
' buffer and input layouts, then call Add for each object every frame. Render or Render_Depth
' walks slots 0 up to the highest index added. For each material it uploads constants and
' textures, streams instance matrices and colors in batches of at most 1024, and issues one
' indexed instanced draw per batch. Both render methods reset instance counts and the slot range
' when they finish, so whichever runs first consumes the queue and the other finds nothing until
' Add is called again.
Imports SlimDX
Imports SlimDX.D3DCompiler
Imports SlimDX.Direct3D11
Imports SlimDX.Windows
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports TzEngine
Imports ValdeNor.Manager
Imports ValdeNor.Shader
Imports ValdeNor.Texture

Namespace Component
Friend Class TZMeshBatch
    Implements IDisposable

#Region " PRIVATE STRUCTURE "
    ''' <summary>
    ''' Per-instance data streamed into input slot 1; the field order, a Vector3 color then a
    ''' matrix, must match the COLOR and four MATRIX elements declared in Init, which read them at
    ''' consecutive offsets.
    ''' </summary>
    Private Structure Struct_Instance
        Public Color As Vector3
        Public Mat As Matrix

        ''' <summary>
        ''' Byte size of one instance, used both as the instance buffer stride and to size that
        ''' buffer for 1024 instances.
        ''' </summary>
        Friend Shared mySize As Int32 = Marshal.SizeOf(GetType(Struct_Instance))
    End Structure
    ''' <summary>
    ''' One slot per mesh index; holds the caller's vertex and index buffers, taken from the first
    ''' Add for that slot, plus the queued instances per material key. Dispose does not release
    ''' these buffers.
    ''' </summary>
    Private Structure Struct_Batch
        Public IB As Buffer
        Public VB As Buffer '// VertexBuffer
        Public IndicesCount As Integer
        Public Materials As Dictionary(Of Integer, Struct_Materials)
    End Structure
    ''' <summary>
    ''' InstanceArray_Count is the growth threshold and stays one less than the Instance array
    ''' length, e.g. 9 for the first 10-element array; Count is the number of queued instances and
    ''' is reset to zero after each render.
    ''' </summary>
    Private Structure Struct_Materials
        Public Instance() As Struct_Instance
        Public Material As TZMaterial
        Public Count As Integer
        Public InstanceArray_Count As Integer
    End Structure
#End Region

    Private Shared _TZMeshBatch As TZMeshBatch

    Private mInputLayout As InputLayout
    Private mInputLayout_Depth As InputLayout

    Private ReadOnly Manager As TZManager = TZManager.Instance
    Private mShaderInstancing As TZShader
    Private mShaderDepthInstancing As TZShader

    '// INSTANCE
    Private mInstanceBuffer As Buffer
    Private MaxInstanceCount As Integer
    Private mVertexInstanceBufferBinding(1) As VertexBufferBinding

    Private dataB As DataBox
    Private dataS_Constant As DataStream
    Private dataB_Constant As DataBox
    Private mMaterialBuffer As Buffer
    Private mDataBuffer As DataBox
    Private mByteArray() As Byte
    Private mByteArraySize As Integer


    '// MESH
    Private Meshs() As Struct_Batch

    ''' <summary>
    ''' Highest mesh slot queued since the last render, or -1 when nothing is queued; it bounds the
    ''' render loops.
    ''' </summary>
    Private mMeshCount As Integer = -1

    ''' <summary>
    ''' Keys of materials found with no queued instances, collected during a render and removed only
    ''' after that slot's key loop ends.
    ''' </summary>
    Private mRemoveKey As List(Of Integer)

    '// OPTI
    Private mMat As Struct_Materials
    ''' <summary>
    ''' Empty template stored for a new material key; since Struct_Materials is a structure,
    ''' assigning it to mMat copies it, so the arrays allocated later never land in newMat.
    ''' </summary>
    Private newMat As New Struct_Materials

    ''' <summary>
    ''' Loop counters and scratch values kept as fields and shared by Render and Render_Depth, so
    ''' neither method can run while the other is in progress.
    ''' </summary>
    Private mInc_I As Integer
    Private mInc_J As Integer
    Private mInc_K As Integer
    Private MinRange As Integer
    Private MaxRange As Integer
    Private CountRange As Integer
    Private LoopInst As Integer

    Private mKey As Integer
    Private mMaterials As Struct_Materials

    Private Shared ReadOnly mylock As Object = New Object


    '// CONSTRUCTOR
    Friend Shared Function Instance() As TZMeshBatch
        SyncLock mylock
            If _TZMeshBatch Is Nothing Then _TZMeshBatch = New TZMeshBatch
            Return _TZMeshBatch
        End SyncLock
    End Function
    Friend Shared Function IsInstanced() As Boolean
        If _TZMeshBatch Is Nothing Then Return False Else Return True
    End Function

    Private Sub New()
        ' 1000 slots, indices 0 through 999; Add does not grow this array, so larger indices need
        ' Redim_MeshStructure first.
        Meshs = New Struct_Batch(999) {}
    End Sub

    ''' <summary>
    ''' Must run once after Instance and before Add or Render, since it assigns the shaders and
    ''' creates mRemoveKey and the GPU buffers those methods use.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Init()
        mShaderInstancing = Manager.Shaders.Get_GBuffer_Instancing
        mShaderDepthInstancing = Manager.Shaders.Get_GBuffer_Instancing_Depth

        MaxInstanceCount = 1024
        ' Dynamic, CPU-writable vertex buffer reused for every batch; it holds at most 1024
        ' instances, which is why the render loops split larger groups.
        mInstanceBuffer = New Buffer(Manager.mEngine.mDev, Struct_Instance.mySize * MaxInstanceCount, ResourceUsage.Dynamic, BindFlags.VertexBuffer, CpuAccessFlags.Write, ResourceOptionFlags.None, Struct_Instance.mySize)
        ' Slot 0's buffer stays Nothing here and is replaced by each mesh's vertex buffer just
        ' before its draw.
        mVertexInstanceBufferBinding(0) = New VertexBufferBinding(Nothing, TZGlobal.Vertices.Vertex.mySize, 0)
        mVertexInstanceBufferBinding(1) = New VertexBufferBinding(mInstanceBuffer, Struct_Instance.mySize, 0)

        mByteArraySize = TZMaterial.Struct_MaterialValue.mySize

        ' Material values are staged in this stream and copied by Material_Fill into the
        ' default-usage constant buffer, which has no CPU access.
        dataS_Constant = New DataStream(mByteArraySize, True, True)
        dataB_Constant = New DataBox(0, 0, dataS_Constant)
        mMaterialBuffer = New Buffer(Manager.mEngine.mDev, dataS_Constant, mByteArraySize, ResourceUsage.Default, BindFlags.ConstantBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, mByteArraySize)
        ReDim mByteArray(mByteArraySize - 1)
        mRemoveKey = New List(Of Integer)

        ' The input layouts are built only when both shaders' HLSL loaded; otherwise they remain
        ' Nothing.
        If mShaderInstancing.HLSL.Loaded AndAlso mShaderDepthInstancing.HLSL.Loaded Then
            Dim MyIE_Struct(8) As InputElement
            MyIE_Struct(0) = New InputElement("POSITION", 0, SlimDX.DXGI.Format.R32G32B32_Float, 0, 0, InputClassification.PerVertexData, 0)
            MyIE_Struct(1) = New InputElement("TEXCOORD", 0, SlimDX.DXGI.Format.R32G32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
            MyIE_Struct(2) = New InputElement("NORMAL", 0, SlimDX.DXGI.Format.R32G32B32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)
            MyIE_Struct(3) = New InputElement("TANGENT", 0, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0)


            ' Instance elements read from slot 1 and advance once per instance (step rate 1);
            ' COLOR starts at offset 0 and the four MATRIX rows follow it, mirroring
            ' Struct_Instance.
            MyIE_Struct(4) = New InputElement("COLOR", 0, SlimDX.DXGI.Format.R32G32B32_Float, 0, 1, InputClassification.PerInstanceData, 1)

            MyIE_Struct(5) = New InputElement("MATRIX", 0, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            MyIE_Struct(6) = New InputElement("MATRIX", 1, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            MyIE_Struct(7) = New InputElement("MATRIX", 2, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)
            MyIE_Struct(8) = New InputElement("MATRIX", 3, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)

            mInputLayout = New InputLayout(Manager.mEngine.mDev, mShaderInstancing.Signature, MyIE_Struct)
            mInputLayout_Depth = New InputLayout(Manager.mEngine.mDev, mShaderDepthInstancing.Signature, MyIE_Struct)
        End If

    End Sub
    ''' <summary>
    ''' Queues one instance of mesh IndexMesh with the given world matrix and the material's diffuse
    ''' color, under the material's key; IndexMesh must already be within Meshs, see
    ''' Redim_MeshStructure.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Add(ByVal World As Matrix, ByRef Material As TZMaterial, ByRef IndexBuffer As Buffer, ByRef VertexBuffer As Buffer, ByVal IndicesCount As Integer, ByVal IndexMesh As Integer)
        ' Ensures the material has a key before mGUID is read below.
        Material.Create_Guid(False)
        ' While the engine is in its depth pass, materials whose Shininess is exactly 255 are not
        ' queued at all.
        If Manager.mEngine.mDepthPass = True AndAlso Material.Shininess = 255 Then Exit Sub
        With Meshs(IndexMesh)
            If .Materials Is Nothing Then .Materials = New Dictionary(Of Integer, Struct_Materials)

            ' The first use of this key in this slot starts a 10-element instance array with a
            ' threshold of 9.
            If .Materials.ContainsKey(Material.mGUID) = False Then
                .Materials.Add(Material.mGUID, newMat)
                mMat = newMat
                mMat.Material = Material
                ReDim mMat.Instance(9)
                mMat.InstanceArray_Count = 9
            Else
                mMat = .Materials.Item(Material.mGUID)
            End If

            With mMat
                ' Grows before writing: when Count reaches the threshold the array is resized to
                ' Count + 11 elements, e.g. at Count 9 it goes from 10 to 20 elements and the
                ' threshold becomes 19, so Instance(Count) below is always in range.
                If .Count >= .InstanceArray_Count Then
                    ReDim Preserve .Instance(.Count + 10)
                    .InstanceArray_Count = .Count + 10
                End If

                ' The vertex buffer, index buffer and index count come only from the first Add to
                ' an empty slot; later calls passing other buffers for the same slot do not change
                ' them.
                If Meshs(IndexMesh).VB Is Nothing Then
                    .Material = Material
                    With Meshs(IndexMesh)
                        .VB = VertexBuffer
                        .IB = IndexBuffer
                        .IndicesCount = IndicesCount
                    End With
                End If

                With .Instance(.Count)
                    .Mat.mMatrix = World.mMatrix
                    .Color = TZGlobal.Colors.Get_ColorVector3(Material.ColorDiffuse)
                End With
                .Count += 1
            End With

            ' mMat is a copy of the dictionary value, so it must be written back or the new
            ' instance and count are lost.
            .Materials(Material.mGUID) = mMat
        End With

        ' Raising the upper bound lets the render loops reach this slot; lower slots that were
        ' never added have IndicesCount 0 and are skipped.
        mMeshCount = Math.Max(mMeshCount, IndexMesh)
    End Sub
    ''' <summary>
    ''' Draws every queued instance with the G-buffer instancing shader, then empties the queue.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Render()
        ' Either nothing was queued since the last render or the instancing shader failed to load.
        If mMeshCount < 0 Then Exit Sub
        If mShaderInstancing.Loaded = False Then Exit Sub


        Manager.mStates.Blend_Disable()


        With mShaderInstancing
            .InputLayout(mInputLayout)
            .Begin()

            .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)
            .SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)
            .SendValue("CAMERA_POSITION", Manager.mEngine.mCamera_Active.mActor.Position)
            .SendValue("NEAR_FAR", New Vector2(Manager.mEngine.mCamera_Active.ZNear, Manager.mEngine.mCamera_Active.ZFar))
        End With

        For mInc_I = 0 To mMeshCount
            With Meshs(mInc_I)
                ' Slot never filled by Add.
                If .IndicesCount = 0 Then Continue For

                For mInc_J = 0 To .Materials.Count - 1
                    mKey = .Materials.Keys(mInc_J)
                    mMaterials = .Materials(mKey)
                    ' A key with no instances was drawn in an earlier render and not re-added
                    ' since; it is dropped here, one render after its last draw.
                    If mMaterials.Count = 0 Then
                        mRemoveKey.Add(mKey)
                        Continue For
                    End If

                    With mShaderInstancing
                        ' Optional textures are sent only when the material enables them.
                        .SendValue("TEXTURE_DIFFUSE", mMaterials.Material.Texture_Diffuse)

                        If mMaterials.Material.Enable_NormalMap Then .SendValue("TEXTURE_NORMAL", mMaterials.Material.Texture_Normals)
                        If mMaterials.Material.Enable_Parallax Then .SendValue("TEXTURE_HEIGHT", mMaterials.Material.Texture_Height)
                        If mMaterials.Material.Enable_Specular Then .SendValue("TEXTURE_SPECULAR", mMaterials.Material.Texture_Specular)
                        If mMaterials.Material.Enable_Reflection Then .SendValue("TEXTURE_REFLECTION", mMaterials.Material.Texture_Reflection)
                        If mMaterials.Material.Enable_Detail Then
                            .SendValue("TEXTURE_DETAIL_NORMAL", mMaterials.Material.Texture_Detail_Normal)
                            .SendValue("TEXTURE_DETAIL", mMaterials.Material.Texture_Detail)
                        End If
                    End With
                    '// MAJ
                    Material_Fill(mMaterials.Material)

                    ' The constant buffer has just been refilled with this material's values by
                    ' Material_Fill, so it is bound before the pass is applied.
                    mShaderInstancing.SendValue("MatBuffer", mMaterialBuffer)
                    mShaderInstancing.ApplyPass(0)

                    ' Slot 0 takes this mesh's vertices; slot 1 keeps the shared instance buffer.
                    mVertexInstanceBufferBinding(0).Buffer = .VB

                    With Manager.mEngine.mImmediateContext
                        .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
                        .InputAssembler.SetVertexBuffers(0, mVertexInstanceBufferBinding)
                    End With
                    ' Indices are read as 32-bit unsigned integers.
                    Manager.mEngine.mImmediateContext.InputAssembler.SetIndexBuffer(.IB, SlimDX.DXGI.Format.R32_UInt, 0)
                    Manager.mStates.CullMode = mMaterials.Material.CullMode


                    ' Number of batches, e.g. 2500 instances give Ceiling(2500 / 1024) = 3.
                    LoopInst = Math.Ceiling(CInt(mMaterials.Count) / MaxInstanceCount)

                    For mInc_K = 0 To LoopInst - 1

                        ' Batch bounds for 2500 instances: 0 to 1024, 1024 to 2048, then 2048 to
                        ' 2500 with CountRange 452.
                        MinRange = mInc_K * MaxInstanceCount
                        MaxRange = Math.Min((MinRange) + MaxInstanceCount, mMaterials.Count)
                        CountRange = MaxRange - MinRange

                        ' WriteDiscard drops the previous contents, so each batch is written from
                        ' the start of the buffer.
                        dataB = Manager.mEngine.mImmediateContext.MapSubresource(mInstanceBuffer, MapMode.WriteDiscard, MapFlags.None)

                        dataB.Data.WriteRange(mMaterials.Instance, MinRange, CountRange)
                        dataB.Data.Position = 0


                        Manager.mEngine.mImmediateContext.UnmapSubresource(mInstanceBuffer, 0)
                        ' Draws CountRange instances over the full index range, starting at index
                        ' 0 and base vertex 0.
                        Manager.mEngine.DrawIndexedInstanced(.IndicesCount, CountRange, 0, 0, 0)

                    Next

                    ' Resetting Count keeps the key and its array for reuse next frame; the write
                    ' back is needed because mMaterials is a copy.
                    mMaterials.Count = 0

                    .Materials(mKey) = mMaterials
                Next

                ' Removal waits until the key loop ends because that loop reads keys by position.
                If mRemoveKey.Count > 0 Then
                    For mInc_J = 0 To (mRemoveKey.Count - 1)
                        .Materials.Remove(mRemoveKey.Item(mInc_J))
                    Next
                    mRemoveKey.Clear()
                End If
            End With
        Next


        mShaderInstancing.Shader_End()

        ' Empties the queue; Render_Depth will exit early unless Add is called again.
        mMeshCount = -1
    End Sub
    ''' <summary>
    ''' Same batching as Render, but with the depth instancing shader, only the diffuse texture and
    ''' no material constants.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Render_Depth()
        If mMeshCount < 0 Then Exit Sub
        If mShaderDepthInstancing.Loaded = False Then Exit Sub

        Manager.mStates.Blend_Disable()
        ' Depth testing on, stencil off for this pass.
        Manager.mStates.Depth_Enable_Stencil_Disable()

        With mShaderDepthInstancing
            .InputLayout(mInputLayout_Depth)
            .Begin()
            .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)
            .SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)
        End With

        For mInc_I = 0 To mMeshCount
            With Meshs(mInc_I)
                If .IndicesCount = 0 Then Continue For

                For mInc_J = 0 To .Materials.Count - 1
                    mKey = .Materials.Keys(mInc_J)
                    mMaterials = .Materials(mKey)

                    If mMaterials.Count = 0 Then
                        mRemoveKey.Add(mKey)
                        Continue For
                    End If

                    mShaderDepthInstancing.SendValue("TEXTURE_DIFFUSE", mMaterials.Material.Texture_Diffuse)
                    mShaderDepthInstancing.ApplyPass(0)
                    mVertexInstanceBufferBinding(0).Buffer = .VB


                    With Manager.mEngine.mImmediateContext
                        .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
                        .InputAssembler.SetVertexBuffers(0, mVertexInstanceBufferBinding)
                    End With
                    Manager.mEngine.mImmediateContext.InputAssembler.SetIndexBuffer(.IB, SlimDX.DXGI.Format.R32_UInt, 0)
                    ' Uses the inverse of the material's cull mode, obtained from Invert_Cull.
                    Manager.mStates.CullMode = TZGlobal.Useful.Invert_Cull(mMaterials.Material.CullMode)


                    LoopInst = Math.Ceiling(CInt(mMaterials.Count) / MaxInstanceCount)

                    For mInc_K = 0 To LoopInst - 1

                        MinRange = mInc_K * MaxInstanceCount
                        MaxRange = Math.Min((MinRange) + MaxInstanceCount, mMaterials.Count)
                        CountRange = MaxRange - MinRange

                        dataB = Manager.mEngine.mImmediateContext.MapSubresource(mInstanceBuffer, MapMode.WriteDiscard, MapFlags.None)

                        dataB.Data.WriteRange(mMaterials.Instance, MinRange, CountRange)
                        dataB.Data.Position = 0


                        Manager.mEngine.mImmediateContext.UnmapSubresource(mInstanceBuffer, 0)
                        Manager.mEngine.DrawIndexedInstanced(.IndicesCount, CountRange, 0, 0, 0)

                    Next

                    mMaterials.Count = 0

                    .Materials(mKey) = mMaterials
                Next

                If mRemoveKey.Count > 0 Then
                    For mInc_J = 0 To (mRemoveKey.Count - 1)
                        .Materials.Remove(mRemoveKey.Item(mInc_J))
                    Next
                    mRemoveKey.Clear()
                End If
            End With
        Next

        mShaderDepthInstancing.Shader_End()

        ' Empties the queue, as Render does.
        mMeshCount = -1
    End Sub

    ''' <summary>
    ''' Copies the material's value structure into the constant buffer: serialize to bytes, write
    ''' into the staging stream from position 0, rewind, then UpdateSubresource.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Material_Fill(ByRef Material As TZMaterial)
        TZGlobal.Datas.StructureToByte(Material.mMaterial_Value, mByteArraySize, mByteArray)
        dataS_Constant.Position = 0
        dataS_Constant.Write(mByteArray, 0, mByteArraySize)
        ' Rewound so the DataBox passed to UpdateSubresource reads the stream from its first byte.
        dataS_Constant.Position = 0

        Manager.mEngine.mImmediateContext.UpdateSubresource(dataB_Constant, mMaterialBuffer, 0)
    End Sub

    ''' <summary>
    ''' Grows Meshs so MaxIndexMesh is a valid slot, keeping existing slots; e.g. 1200 gives 1201
    ''' slots. The test compares against Length - 1, so 999 on the initial 1000 slots also logs the
    ''' warning while the size stays the same.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Redim_MeshStructure(ByVal MaxIndexMesh As Integer)
        If MaxIndexMesh >= Meshs.Length - 1 Then
            Manager.mLog.Write("BATCH MESH REDIM, loading may be slow", eLogState.Warning)
            ReDim Preserve Meshs(MaxIndexMesh)
        End If
    End Sub

#Region " ACCESSOR "
    Friend ReadOnly Property HaveMeshToRender As Boolean
        Get
            Return mMeshCount > -1
        End Get
    End Property
    Friend ReadOnly Property MeshCount As Integer
        Get
            ' Highest queued slot index plus one, not the number of non-empty slots; 0 when
            ' nothing is queued.
            Return mMeshCount + 1
        End Get
    End Property
#End Region


#Region " IDisposable Support "
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            Meshs = Nothing
            Erase Meshs
            If mShaderInstancing IsNot Nothing Then mShaderInstancing.Dispose()

            If mInputLayout IsNot Nothing Then mInputLayout.Dispose()
            If mInputLayout_Depth IsNot Nothing Then mInputLayout_Depth.Dispose()
            If mMaterialBuffer IsNot Nothing Then mMaterialBuffer.Dispose()
            If mInstanceBuffer IsNot Nothing Then mInstanceBuffer.Dispose()
            If dataS_Constant IsNot Nothing Then dataS_Constant.Dispose()

            mRemoveKey.Clear()
            dataB = Nothing
        End If
        ' Clearing the singleton lets Instance create a fresh object afterwards, which then needs
        ' Init again.
        _TZMeshBatch = Nothing
    End Sub

    ' Ce code a été ajouté pour implémenter correctement le modèle supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
