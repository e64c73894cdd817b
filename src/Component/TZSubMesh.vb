' Represents one drawable part of a mesh: its GPU vertex and index buffers, its material, and a
' copy of its geometry as physics-library vectors. Load binds the vertex buffer once the base
' class allows it. Updating runs Starting on its first call after loading, and Update on later
' calls. Rendering adds the part as a draw batch to the manager and may draw bounding and pivot
' helpers. Clean can drop the physics geometry lists, while Unload and Dispose release the
' binding, some of the material's textures and the references.
Imports System.Runtime.CompilerServices
Imports ValdeNor.Physic
Imports ValdeNor.Texture

Namespace Component
    Public Class TZSubMesh
        Inherits TZComponent

#Region "Member's declaration"
        ' ===============================================================================
        '  TZSubMesh's Member(s)
        ' ===============================================================================
        Friend mVertexBuffer As SlimDX.Direct3D11.Buffer
        ''' <summary>
        ''' The index buffer, vertex buffer, mIndexCount and mIndexMesh are passed together to the
        ''' manager's batch list on each Rendering call.
        ''' </summary>
        Friend mIndexBuffer As SlimDX.Direct3D11.Buffer
        ''' <summary>
        ''' Built in Load from mVertexBuffer with a stride of Vertex.mySize and offset 0, and reset
        ''' in Unload.
        ''' </summary>
        Friend mVertexBufferBinding As SlimDX.Direct3D11.VertexBufferBinding
        Friend mVertexCount, mIndexCount, mIndexMesh As Integer
        Public Material As TZMaterial
        ''' <summary>
        ''' These geometry lists use the physics library's vector type and are read by Get_Points
        ''' and Get_Vertices_Count. Once Clean runs with the engine's Clean_MeshGeometry flag set,
        ''' those members no longer have data to read, so call them before Clean.
        ''' </summary>
        Friend mBEPU_Vertices As List(Of BEPUutilities.Vector3)
        Friend mBEPU_Indices As List(Of Integer)
        Private mPhysic_Shape As TZPhysic.Struct_ShapeDescription
        ''' <summary>
        ''' Stays -1 until another part of the engine assigns it, and is exposed read-only through
        ''' Index.
        ''' </summary>
        Friend mIndex As Integer = -1
        ''' <summary>
        ''' These per-part switches are checked in Rendering on top of the actor's own visibility,
        ''' so either switch can hide this part alone.
        ''' </summary>
        Friend mVisible As Boolean = True
        Friend mShadowCast As Boolean = True
#End Region

#Region "Constructor"
        ' ===============================================================================
        ' TZSubMesh's Constructor(s)
        ' ===============================================================================
        Public Sub New(Name As String)
            MyBase.New(Name, eComponentType.SubMesh)
        End Sub
        ''' <summary>
        ''' The clone is given the same buffer, list and material references, so it shares GPU and
        ''' geometry data with the original. mStarted is reset so the clone runs Starting on its
        ''' first Updating.
        ''' </summary>
        Public Overrides Function Clone() As TZComponent
            Return New TZSubMesh(Name) With
                {
                .mActor = mActor,
                .Material = Material,
                .mBEPU_Indices = mBEPU_Indices,
                .mBEPU_Vertices = mBEPU_Vertices,
                .mIndexBuffer = mIndexBuffer,
                .mIndexCount = mIndexCount,
                .mIndexMesh = mIndexMesh,
                .mLoaded = mLoaded,
                .mPhysic_Shape = mPhysic_Shape,
                .mStarted = False,
                .mVertexBuffer = mVertexBuffer,
                .mVertexBufferBinding = mVertexBufferBinding,
                .mVertexCount = mVertexCount,
                .mIndex = mIndex,
                .mVisible = mVisible,
                .mShadowCast = mShadowCast
                }
        End Function
#End Region

#Region "Overrides"

        ' ===============================================================================
        ' TZSubMesh's Overrides(s)
        ' ===============================================================================
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Overrides Sub Load()
            If Waiting_For_Load() Then
                ' The binding takes mVertexBuffer as it is at this moment, so the buffer must be
                ' assigned before Load. Load_Done is called only after the binding exists.
                mVertexBufferBinding = New SlimDX.Direct3D11.VertexBufferBinding(mVertexBuffer, TZGlobal.Vertices.Vertex.mySize, 0)
                Load_Done()
            End If
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Starting()
            If Loaded AndAlso mStarted = False Then

                mStarted = True
            End If
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Updating()
            If Loaded Then
                ' On the first call after loading only Starting runs, and Update begins on the
                ' next call, one update later.
                If mStarted = False Then
                    Starting()
                Else
                    Update()
                End If
            End If
        End Sub

        Friend Overrides Sub Updating_Render()

        End Sub

        Private Sub Update()

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Rendering()
            ' In the shadow pass a part is skipped when its actor is not lit or the part does not
            ' cast shadows. In other passes it is skipped when the actor is not visible.
            If mManager.mEngine.mShadowPass Then
                If mActor.mIsVisibleByLight = False OrElse mShadowCast = False Then GoTo Fin
            Else
                If mActor.IsVisible = False Then Exit Sub
            End If
            If mVisible = False OrElse mActor.Visible = False Then GoTo Fin

            ' The part is queued with the actor's absolute matrix, so the manager draws it later.
            mManager.Batchs.Add(mActor.Matrix_Absolut, Material, mIndexBuffer, mVertexBuffer, mIndexCount, mIndexMesh)
            ' A depth pass needs only the batch, so no debug geometry is drawn.
            If mManager.mEngine.mDepthPass Then Exit Sub

            ' The box branch wins over the sphere branch, so when both are enabled only the box
            ' and pivot helpers are drawn.
            If mManager.mEngine.Show_BoundingBox OrElse mActor.Show_BoundingBox Then
                If mManager.mEngine.Show_Pivot Then
                    ' The pivot cross is scaled by the sphere radius. For a radius of 50, v is 2,
                    ' and each coloured axis runs from the pivot plus 2 to the pivot minus 2, four
                    ' units in all.
                    Dim v As Single = mActor.Bounding_Sphere.Radius / 25.0F
                    mManager.Lines.Draw_Line(mActor.Pivot - New Vector3(-v, 0.0F, 0.0F), mActor.Pivot - New Vector3(+v, 0.0F, 0.0F), Drawing.Color.Red, mActor.Matrix_Absolut, 0.1F, True)
                    mManager.Lines.Draw_Line(mActor.Pivot - New Vector3(0.0F, -v, 0.0F), mActor.Pivot - New Vector3(0.0F, +v, 0.0F), Drawing.Color.Green, mActor.Matrix_Absolut, 0.1F, True)
                    mManager.Lines.Draw_Line(mActor.Pivot - New Vector3(0.0F, 0.0F, -v), mActor.Pivot - New Vector3(0.0F, 0.0F, +v), Drawing.Color.Blue, mActor.Matrix_Absolut, 0.1F, True)
                End If
                If mManager.mEngine.Show_BoundingVolume Then
                    mManager.mLines.Draw_Cube(mActor.mGeometry_BoundingBox.Min, mActor.mGeometry_BoundingBox.Max, Drawing.Color.Yellow, True)
                    ' The label sits at the sphere centre raised by half the box height.
                    mActor.RenderName(mActor.Bounding_Sphere.Center + New Vector3(0.0F, mActor.Bounding_Box.Height * 0.5F, 0.0F))
                End If
            ElseIf mManager.mEngine.Show_BoundingSphere OrElse mActor.Show_BoundingSphere Then
                If mManager.mEngine.Show_BoundingVolume Then
                    mManager.mLines.Draw_Sphere(mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, 20, Drawing.Color.Green, True)
                    mActor.RenderName(mActor.Bounding_Sphere.Center + New Vector3(0.0F, mActor.Bounding_Box.Height * 0.5F, 0.0F))
                End If
            End If

Fin:

        End Sub

        Friend Overrides Sub Clean()
            If mManager.mEngine.Clean_MeshGeometry Then
                mBEPU_Indices.Clear() : mBEPU_Indices = Nothing
                mBEPU_Vertices.Clear() : mBEPU_Vertices = Nothing
            End If
        End Sub

#End Region

#Region "Properties"

        Public Property Physic_Shape As TZPhysic.Struct_ShapeDescription
            Set(Value As TZPhysic.Struct_ShapeDescription)
                mPhysic_Shape = Value
            End Set
            Get
                Return mPhysic_Shape
            End Get
        End Property
        ReadOnly Property Index As Integer
            Get
                Return mIndex
            End Get
        End Property
        Property Visible As Boolean
            Set(value As Boolean)
                mVisible = value
            End Set
            Get
                Return mVisible
            End Get
        End Property
        Property Shadow_Cast As Boolean
            Set(value As Boolean)
                mShadowCast = value
            End Set
            Get
                Return mShadowCast
            End Get
        End Property
        ReadOnly Property Get_Vertices_Count As Integer
            Get
                Return mBEPU_Vertices.Count
            End Get
        End Property
#End Region

#Region "Methods"

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Get_Points(ByRef Points() As Vector3)
            ' A new array is built and assigned to Points, replacing whatever array the caller
            ' passed in.
            Points = Array.ConvertAll(Of BEPUutilities.Vector3, Vector3)(mBEPU_Vertices.ToArray, Function(vec As BEPUutilities.Vector3) New Vector3(vec.X, vec.Y, vec.Z))
        End Sub

#End Region

#Region "Dispose & Unload"

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Unload()
                mVertexBuffer = Nothing

                ' Each texture slot is visited by turning every eTextureType name back into its
                ' enum value and indexing Material with it.
                For Each et As String In System.Enum.GetNames(GetType(eTextureType))
                    Dim e As eTextureType = TZGlobal.Useful.TextToEnum(Of eTextureType)(et)
                    Dim t As TZTexture = Material(e)
                    ' A texture is disposed only if it exists, reports Loaded as False, and has a
                    ' name that does not start with "empty".
                    If t IsNot Nothing AndAlso t.Loaded = False AndAlso t.Name.StartsWith("empty") = False Then
                        Material(e).Dispose()
                    End If
                Next
                Material = Nothing
                mBEPU_Indices = Nothing
                mBEPU_Vertices = Nothing
                mIndexBuffer = Nothing
            End If
        End Sub

        Public Overrides Sub Unload()
            ' Waiting_For_UnLoad gates the work, so the binding is cleared and Unload_Done called
            ' only when the base class allows it.
            If Waiting_For_UnLoad() Then
                mVertexBufferBinding = Nothing

                Unload_Done()
            End If
        End Sub

#End Region


    End Class
End Namespace
