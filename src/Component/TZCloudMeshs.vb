' Draws one mesh many times, with one indexed-instanced draw per sub-mesh and a per-instance
' colour and world matrix held in a dynamic GPU buffer. Init builds that buffer, the material
' constant buffer and a two-slot input layout. Load calls Init and sets the bounds to the origin.
' Either Set_Meshs overload then fills the first instances, grows the component bounds and bakes
' the actor's current absolute matrix into each instance. Rendering walks the base mesh's
' sub-meshes: it uploads each material's constants and textures, swaps in that sub-mesh's vertex
' and index buffers, and draws mInstanceCount copies.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports ValdeNor.Shader
Imports ValdeNor.Texture


Namespace Component

    ''' <summary>
    ''' Render: A same mesh 1000x times. (Instancing)
    ''' </summary>
    Public Class TZCloudMeshs
        Inherits TZComponent

#Region "Structures"

        ''' <summary>
        ''' Per-instance record read through slot 1 of the input layout. The field order must stay
        ''' Color then Mat, because the layout reads COLOR at byte offset 0 and appends the four
        ''' MATRIX rows after it.
        ''' </summary>
        Public Structure Struct_Instance

            Dim Color As Vector3

            Dim Mat As Matrix

            ''' <summary>
            ''' Marshalled byte size of one instance. It is the stride of the instance buffer and of
            ''' binding slot 1, and times MaxInstanceCount it gives the buffer's total size.
            ''' </summary>
            Friend Shared mySize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_Instance))

        End Structure

#End Region

#Region "Attributes, Properties"

#Region "Private"

        Private mBaseMesh As TZMesh

        Private mInited As Boolean

        Private mShaderInstancing As TZShader

        ''' <summary>
        ''' Capacity fixed at construction. Both Set_Meshs overloads clamp to it, so extra instances
        ''' are dropped and never written past the end of mInstanceBuffer.
        ''' </summary>
        Private MaxInstanceCount As Integer

        Private mInstanceBuffer As Buffer

        ''' <summary>
        ''' Both bindings are set together at each draw. Element 0 holds the current sub-mesh's
        ''' vertices and is repointed per sub-mesh in Rendering; element 1 holds the instance
        ''' buffer.
        ''' </summary>
        Private mVertexInstanceBufferBinding(1) As VertexBufferBinding

        ''' <summary>
        ''' Scratch bytes holding one serialized material value, reused for every sub-mesh on every
        ''' frame.
        ''' </summary>
        Private mByteArray() As Byte

        Private mByteArraySize As Integer

        Private dataB As DataBox

        ''' <summary>
        ''' CPU-side staging stream for the material constants. dataB_Constant wraps it so that
        ''' UpdateSubresource can copy it into mMaterialBuffer.
        ''' </summary>
        Private dataS_Constant As DataStream

        Private dataB_Constant As DataBox

        Private mMaterialBuffer As Buffer

        Private mInputLayout As InputLayout

#End Region

        ''' <summary>
        ''' Number of instances drawn; after a Set_Meshs call it lies between 0 and
        ''' MaxInstanceCount.
        ''' </summary>
        Private mInstanceCount As Integer

#End Region

        Public Sub New(ByVal Name As String, ByVal Mesh As TZMesh, ByVal MaxInstance As Integer)

            MyBase.New(Name, eComponentType.CloudMeshs)

            mBaseMesh = Mesh

            MaxInstanceCount = MaxInstance

            mManager.mLog.Write("NEW CLASS: CLOUDMESHS (Name=" & Name & "MaxInstance=" & MaxInstance & ")", eLogState.Creation)

        End Sub

        Public Overrides Sub Load()

            If Waiting_For_Load() Then

                'Init local attributes:
                Init()

                Geometry_Reset()

                ' The bounds are a single point at the origin until Set_Meshs supplies instances.
                Geometry_Analyze(Vector3.Zero)

                mActor.Compute_Transform(False, True, False)

                Load_Done()

            End If

        End Sub

        ''' <summary>
        ''' Runs once, guarded by mInited, because Load and Set_Meshs can each be the first to reach
        ''' it. The instance buffer is Dynamic with CPU write access so Set_Meshs can map it with
        ''' WriteDiscard.
        ''' </summary>
        Private Sub Init()

            If (mInited = False) Then

                mInited = True

                mShaderInstancing = mManager.Shaders.Get_GBuffer_Instancing()

                mInstanceBuffer = New Buffer( _
                    mManager.mEngine.mDev, _
                    Struct_Instance.mySize * MaxInstanceCount, _
                    ResourceUsage.Dynamic, _
                    BindFlags.VertexBuffer, _
                    CpuAccessFlags.Write, _
                    ResourceOptionFlags.None, _
                    Struct_Instance.mySize)



                ' No buffer is set here; Rendering puts each sub-mesh's vertex buffer into element
                ' 0 before binding.
                mVertexInstanceBufferBinding(0) = New VertexBufferBinding(Nothing, Vertices.Vertex.mySize, 0)

                mVertexInstanceBufferBinding(1) = New VertexBufferBinding(mInstanceBuffer, Struct_Instance.mySize, 0)

                ' Init Shader Constant: Material
                mByteArraySize = TZMaterial.Struct_MaterialValue.mySize
                dataS_Constant = New DataStream(mByteArraySize, True, True)
                dataB_Constant = New DataBox(0, 0, dataS_Constant)
                ' Default usage with no CPU access, so its content arrives only through
                ' UpdateSubresource in Rendering. It is sized for exactly one material value.
                mMaterialBuffer = New Buffer(mManager.mEngine.mDev, dataS_Constant, mByteArraySize, ResourceUsage.Default, BindFlags.ConstantBuffer, CpuAccessFlags.None, ResourceOptionFlags.None, mByteArraySize)
                ReDim mByteArray(mByteArraySize - 1)

                'Init Shaders:
                If (mShaderInstancing.HLSL.Loaded = True) Then

                    ' Slot 0 carries per-vertex data packed with AppendAligned offsets; slot 1
                    ' carries per-instance data that steps once per instance. When the shader's
                    ' HLSL is not loaded, no layout is created and mInputLayout stays Nothing.
                    Dim mInputElement() As InputElement = {New InputElement("POSITION", 0, SlimDX.DXGI.Format.R32G32B32_Float, 0, 0, InputClassification.PerVertexData, 0), _
                                                           New InputElement("TEXCOORD", 0, SlimDX.DXGI.Format.R32G32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0), _
                                                           New InputElement("NORMAL", 0, SlimDX.DXGI.Format.R32G32B32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0), _
                                                           New InputElement("TANGENT", 0, SlimDX.DXGI.Format.R32G32B32_Float, InputElement.AppendAligned, 0, InputClassification.PerVertexData, 0), _
                                                           New InputElement("COLOR", 0, SlimDX.DXGI.Format.R32G32B32_Float, 0, 1, InputClassification.PerInstanceData, 1), _
                                                           New InputElement("MATRIX", 0, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1), _
                                                           New InputElement("MATRIX", 1, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1), _
                                                           New InputElement("MATRIX", 2, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1), _
                                                           New InputElement("MATRIX", 3, SlimDX.DXGI.Format.R32G32B32A32_Float, InputElement.AppendAligned, 1, InputClassification.PerInstanceData, 1)}

                    mInputLayout = New InputLayout(mManager.mEngine.mDev, mShaderInstancing.Signature, mInputElement)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Set render meshs. The max meshs = Define when component is created.
        ''' </summary>
        Public Overloads Sub Set_Meshs(ByVal Position() As Vector3, ByVal Scale As Vector3)

            'Bounding Init
            If (mInited = False) Then Init()

            ' Example: with MaxInstanceCount 1000 and 1500 positions, 1000 instances are used and
            ' positions 1000 onward are ignored.
            mInstanceCount = Math.Min(MaxInstanceCount, Position.Count)

            Geometry_Reset()

            Dim mMatrix As Matrix

            ' Sized to the whole input, although only the first mInstanceCount entries are filled
            ' and uploaded.
            Dim mDatas(Position.Count - 1) As Struct_Instance

            For i As Integer = 0 To mInstanceCount - 1

                mMatrix = Matrix.Set_World(Position(i), Scale, Vector3.Zero)

                ' Each instance widens the bounds by the mesh extents scaled and placed at its
                ' position, in the component's local space.
                Geometry_Analyze(Position(i) + mBaseMesh.Geometry_Min * Scale)

                Geometry_Analyze(Position(i) + mBaseMesh.Geometry_Max * Scale)

                ' The actor's absolute matrix is baked in here, and Rendering sends only VIEWPROJ.
                ' Moving the actor afterwards therefore leaves the instances in place until
                ' Set_Meshs is called again.
                mDatas(i).Mat = mActor.Matrix_Absolut * mMatrix

                ' Every instance is white in this overload.
                mDatas(i).Color = New Vector3(1, 1, 1)

            Next

            ' WriteDiscard drops the buffer's previous contents, so each call replaces all
            ' instances; only mInstanceCount records are written.
            dataB = mManager.mEngine.mImmediateContext.MapSubresource(mInstanceBuffer, MapMode.WriteDiscard, MapFlags.None)

            dataB.Data.WriteRange(Of Struct_Instance)(mDatas, 0, mInstanceCount)

            dataB.Data.Position = 0

            mManager.mEngine.mImmediateContext.UnmapSubresource(mInstanceBuffer, 0)

            mActor.Compute_Transform(False, True, False)

            mDatas = Nothing

        End Sub

        ''' <summary>
        ''' Set render meshs. The max meshs = Define when component is created.
        ''' </summary>
        Public Overloads Sub Set_Meshs(ByVal Meshs() As Struct_Instance)

            ' Same flow as the position overload, but the caller supplies colours and matrices.
            ' The caller's array is changed in place: each Mat becomes the actor's absolute matrix
            ' times the given one, so passing the same array again applies the actor matrix twice.
            If (mInited = False) Then Init()

            mInstanceCount = Math.Min(MaxInstanceCount, Meshs.Count)

            Geometry_Reset()

            For i As Integer = 0 To mInstanceCount - 1

                ' The bounds use each matrix's translation plus the unscaled base mesh extents;
                ' scale or rotation inside Mat does not enter them.
                Geometry_Analyze(Meshs(i).Mat.Position + mBaseMesh.Geometry_Min)

                Geometry_Analyze(Meshs(i).Mat.Position + mBaseMesh.Geometry_Max)

                Meshs(i).Mat = mActor.Matrix_Absolut * Meshs(i).Mat

            Next

            dataB = mManager.mEngine.mImmediateContext.MapSubresource(mInstanceBuffer, MapMode.WriteDiscard, MapFlags.None)

            dataB.Data.WriteRange(Of Struct_Instance)(Meshs, 0, mInstanceCount)

            dataB.Data.Position = 0

            mManager.mEngine.mImmediateContext.UnmapSubresource(mInstanceBuffer, 0)

            mActor.Compute_Transform(False, True, False)

        End Sub

        ''' <summary>
        ''' GPU resources are disposed and Unload_Done is reached only when Init has run.
        ''' </summary>
        Public Overrides Sub Unload()

            If Waiting_For_UnLoad() Then

                'DISPOSE
                mManager.mLog.Write("DISPOSE CLASS: TZCloudMeshs", eLogState.Destruction)

                If (mInited = True) Then

                    'Shaders
                    If (Not (mInputLayout Is Nothing)) Then mInputLayout.Dispose()
                    If (Not (mMaterialBuffer Is Nothing)) Then mMaterialBuffer.Dispose()
                    If (Not (mInstanceBuffer Is Nothing)) Then mInstanceBuffer.Dispose()

                    dataB = Nothing
                    mInstanceCount = 0

                    Unload_Done()

                End If
            End If

        End Sub

        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)

            Unload()

        End Sub

        Friend Overrides Sub Rendering()

            ' The count test is true for any count Set_Meshs produces, so drawing depends on the
            ' base mesh and the shader being loaded.
            If (mBaseMesh.Loaded And mInstanceCount >= 0 = True And mShaderInstancing.Loaded = True) Then

                ' Instances are drawn with blending off.
                mManager.mStates.Blend_Disable()

                With mShaderInstancing

                    .InputLayout(mInputLayout)
                    .Begin()

                    .SendValue("VIEWPROJ", mManager.mEngine.mCamera_Active.mVIEWPROJ)
                    .SendValue("SAMPLER_DEFAULT", 0, mManager.mEngine.mFilter_Current)
                    .SendValue("CAMERA_POSITION", mManager.mEngine.mCamera_Active.mActor.Position)
                    .SendValue("NEAR_FAR", New Vector2(mManager.mEngine.mCamera_Active.ZNear, mManager.mEngine.mCamera_Active.ZFar))

                    Dim mMaterial As TZMaterial

                    ' One draw per sub-mesh of the base mesh. Each sub-mesh has its own material,
                    ' vertex buffer and index buffer, and all of them share the instance buffer.
                    For i As Integer = 0 To mBaseMesh.mMeshData.mMeshCount - 1

                        'Set Material:
                        mMaterial = mBaseMesh.Material(i)

                        With mShaderInstancing

                            ' Optional maps are sent only when the material enables them.
                            .SendValue("TEXTURE_DIFFUSE", mMaterial.Texture_Diffuse)
                            If (mMaterial.Enable_NormalMap = True) Then .SendValue("TEXTURE_NORMAL", mMaterial.Texture_Normals)
                            If (mMaterial.Enable_Parallax = True) Then .SendValue("TEXTURE_HEIGHT", mMaterial.Texture_Height)
                            If (mMaterial.Enable_Specular = True) Then .SendValue("TEXTURE_SPECULAR", mMaterial.Texture_Specular)
                            If (mMaterial.Enable_Reflection = True) Then .SendValue("TEXTURE_REFLECTION", mMaterial.Texture_Reflection)

                            If (mMaterial.Enable_Detail = True) Then

                                .SendValue("TEXTURE_DETAIL_NORMAL", mMaterial.Texture_Detail_Normal)
                                .SendValue("TEXTURE_DETAIL", mMaterial.Texture_Detail)

                            End If

                            'Apply New Constant Datas:
                            Datas.StructureToByte(mMaterial.mMaterial_Value, mByteArraySize, mByteArray)
                            ' The stream is rewound before the write and again before
                            ' UpdateSubresource, which copies the DataBox into mMaterialBuffer.
                            dataS_Constant.Position = 0
                            dataS_Constant.Write(mByteArray, 0, mByteArraySize)
                            dataS_Constant.Position = 0
                            mManager.mEngine.mImmediateContext.UpdateSubresource(dataB_Constant, mMaterialBuffer, 0)
                            mShaderInstancing.SendValue("MatBuffer", mMaterialBuffer)
                            mShaderInstancing.ApplyPass(0)

                        End With

                        'Set Vertex / Index Buffer:
                        mVertexInstanceBufferBinding(0).Buffer = mBaseMesh.mMeshData.mData(i).mVertexBuffer

                        'Input Assembler:
                        mManager.mEngine.mImmediateContext.InputAssembler.SetIndexBuffer(mBaseMesh.mMeshData.mData(i).mIndexBuffer, SlimDX.DXGI.Format.R32_UInt, 0)

                        'States: Culling / Depth
                        mManager.mStates.CullMode = mMaterial.CullMode

                        'Render
                        With mManager.mEngine.mImmediateContext

                            .InputAssembler.PrimitiveTopology = PrimitiveTopology.TriangleList
                            ' Both slots are bound at once. Element 0 was repointed to this
                            ' sub-mesh's vertex buffer just above, which works because an element
                            ' of a structure array is changed in place.
                            .InputAssembler.SetVertexBuffers(0, mVertexInstanceBufferBinding)
                            ' Draws this sub-mesh's indices once per instance, mInstanceCount
                            ' times, starting at index, vertex and instance 0.
                            mManager.mEngine.DrawIndexedInstanced(mBaseMesh.mMeshData.mData(i).mIndexCount, mInstanceCount, 0, 0, 0)

                        End With

                    Next

                End With

                ' Ends the shader once, after all sub-meshes are drawn.
                mShaderInstancing.Shader_End()

            End If

        End Sub

        ''' <summary>
        ''' If a load is already in progress, this returns before mStarted is set, so Updating calls
        ''' it again on the next update.
        ''' </summary>
        Friend Overrides Sub Starting()

            If (Loaded = False) Then

                'Wait Loading
                If (mOnLoad = True) Then Exit Sub

                Load()

            End If

            If (mStarted = False) Then mStarted = True

        End Sub

        Friend Overrides Sub Updating()

            If (mStarted = False) Then

                Starting()

            End If

        End Sub

        Friend Overrides Sub Updating_Render()
            'Do nothing
        End Sub

        ''' <summary>
        ''' Cloning is not supported: it logs an error and returns Nothing, so callers must check
        ''' the result.
        ''' </summary>
        Public Overrides Function Clone() As TZComponent
            mManager.mLog.Write("CLOUDMESHS: Clone not implemented, return nothing", eLogState.Error)
            Return Nothing
        End Function

    End Class

End Namespace
