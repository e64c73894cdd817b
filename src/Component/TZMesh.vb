Imports SlimDX
Imports ValdeNor.Component.Type
Imports ValdeNor.MathsF

Namespace Component

#Region "TZMesh"

    ''' <summary>
    ''' _Define_Sync_Thread__
    ''' Instancing...?
    ''' exemple ground Mesh, maze Mesh,..
    ''' TZMesh store a MeshData and share it...
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TZMesh
        Inherits TZComponent

        ''' <summary>
        ''' Internal value... but pub 4 ?
        ''' </summary>
        ''' <type>ValdeNor.Component.Type.MeshData</type>
        ''' <remarks></remarks>
        Friend mMeshData As MeshData

        ''' <summary>
        ''' The path or resources file of the mesh
        ''' May be a File on a Disk, memory...
        ''' May include : file://...
        '''               resource://...
        '''               memory://...
        ''' </summary>
        Friend mPath As String

        ''' <summary>
        ''' Internal list of submesh (quick cracking before drawing)
        ''' </summary>
        ''' <remarks></remarks>
        Friend mList_SubMesh As List(Of TZSubMesh)

        ''' <summary>
        ''' Material submesh pool
        ''' Pool the values before quick creating submesh component
        ''' and apply the material ... => Index : Material
        ''' </summary>
        ''' <remarks></remarks>
        Private mPool_Material As Dictionary(Of Integer, Texture.TZMaterial)

        ''' <summary>
        ''' Per-index shape overrides, applied in Complete after the mesh-wide shape.
        ''' </summary>
        Private mPool_Physic_ShapeDescription As Dictionary(Of Integer, ValdeNor.Physic.TZPhysic.Struct_ShapeDescription)

        ''' <summary>
        ''' A single value, not per index, applied to every submesh once the game sets it; reads
        ''' Front while unset.
        ''' </summary>
        Private mPool_CullMode As eCullMode?

        ''' <summary>
        ''' Visible submesh pool
        ''' Pool the values before quick creatingsubmesh component
        ''' and apply the visibility ... => Index : Visibility
        ''' </summary>
        ''' <remarks></remarks>
        Private mPool_Visible As Dictionary(Of Integer, Boolean)

        ''' <summary>
        ''' Shadow cast of submesh component
        ''' </summary>
        ''' <remarks></remarks>
        Private mPool_ShadowCast As Dictionary(Of Integer, Boolean)

        ''' <summary>
        ''' A temporary copy of the AssimpFlag (it can change during MeshImporting)
        ''' </summary>
        Private mTempFlag As Assimp.PostProcessSteps

        ''' <summary>
        ''' Internal Physic shape value
        ''' </summary>
        Private mPhysic_ShapeDescription As ValdeNor.Physic.TZPhysic.Struct_ShapeDescription

        ''' <summary>
        ''' The mass of the Mesh & SubMesh
        ''' </summary>
        Private mPhysicMass As Single

        ''' <summary>
        ''' Count of references added through Add_Ref, applied to mMeshData in Complete and removed
        ''' in Unload.
        ''' </summary>
        Private mRef_Count As Integer = 0

        ''' <summary>
        ''' Create a MESH WITH File...
        ''' </summary>
        ''' <param name="Path"></param>
        ''' <param name="Name"></param>
        ''' <remarks></remarks>
        Sub New(ByVal Path As String, ByVal Name As String)
            MyBase.New(Name, eComponentType.Mesh)

            ';Logging
            mManager.mLog.Write("NEW CLASS: MESH (" & Name & ")", eLogState.Creation)

            '; Careful the File already load is not reload.... ( filename and index mesh submesh )

            mPath = Path
            ' The flag is copied at construction, so later changes to the manager flag do not
            ' affect this mesh.
            mTempFlag = mManager.mMeshs.AssimpFlag
        End Sub

        ''' <summary>
        ''' Create a MESH WITH File...
        ''' </summary>
        ''' <param name="Path"></param>
        ''' <param name="Name"></param>
        ''' <remarks></remarks>
        Sub New(ByVal Path As String, ByVal Name As String, ByVal Optimize As Boolean)
            MyBase.New(Name, eComponentType.Mesh)

            ';Logging
            mManager.mLog.Write("NEW CLASS: MESH (" & Name & ")", eLogState.Creation)

            '; Careful the File already load is not reload.... ( filename and index mesh submesh )

            mPath = Path
            mTempFlag = mManager.mMeshs.AssimpFlag

            If Optimize Then
                ' PreTransformVertices makes Assimp bake node transforms into the vertices and
                ' flatten the hierarchy.
                mTempFlag = mTempFlag Or Assimp.PostProcessSteps.PreTransformVertices
            End If
        End Sub

        ''' <summary>
        ''' Create an EMPTY MESH 
        ''' </summary>
        ''' <param name="Name"></param>
        ''' <remarks></remarks>
        Sub New(ByVal Name As String)
            MyBase.New(Name, eComponentType.Mesh)

            ';Logging
            mManager.mLog.Write("NEW CLASS: MESH (" & Name & ")", eLogState.Creation)

            '; TempFlag
            mTempFlag = mManager.mMeshs.AssimpFlag

            'Self Generating Mesh Components...

        End Sub

        ''' <summary>
        ''' Create a cube with width/height/depth
        ''' </summary>
        ''' <param name="Width"></param>
        ''' <param name="Height"></param>
        ''' <param name="Depth"></param>
        ''' <remarks></remarks>
        Public Sub Create_Cube(ByVal Width As Single, ByVal Height As Single, ByVal Depth As Single)
            mPath = "primitive://cube|" & Width & "|" & Height & "|" & Depth
        End Sub

        ''' <summary>
        ''' When a Mesh Component was attacked to an Actor is clonable with this... inherits or override... and don't forget SHARED it !
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function Clone() As TZComponent
            ' The new mesh shares the pools and the MeshData with this one, and gets copies of
            ' the submeshes, which its Unload disposes; mStarted is False so the clone goes
            ' through Starting again.
            Dim NewMesh As New TZMesh(mPath, Name) With { _
            .mActor = mActor, _
            .mList_SubMesh = mList_SubMesh?.ConvertAll(Function(s) CType(s.Clone, TZSubMesh)), _
            .mLoaded = mLoaded, _
            .mMeshData = mMeshData, _
            .mPath = mPath, _
            .mPhysicMass = mPhysicMass, _
            .mPhysic_ShapeDescription = mPhysic_ShapeDescription, _
            .mPool_Material = mPool_Material, _
            .mPool_Physic_ShapeDescription = mPool_Physic_ShapeDescription, _
            .mPool_ShadowCast = mPool_ShadowCast, _
            .mStarted = False, _
            .mTempFlag = mTempFlag, _
            .mPool_CullMode = mPool_CullMode _
            }

            ' The shared MeshData gains one reference for the clone.
            NewMesh.mMeshData.Add_Ref()

            Return NewMesh
        End Function

        ''' <summary>
        ''' Load the mesh (MeshData Push in Thread... if don't already load... Try To Load Submesh...
        ''' </summary>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
        Public Overrides Sub Load()
            ' A mesh that is already loaded but whose actor has no submeshes yet is completed
            ' right away on the calling thread.
            If Waiting_For_Load() Then
                '; Use the Multithreading Systeme
                mQueryLoad = True
                mManager.Threads.Add(AddressOf Create, mActor, False, False)
            Else
                'Try to Load Non loaded Mesh... no multithreading caus complete is fast
                If mLoaded Then
                    If Not mActor.mSubMeshAdded Then
                        Complete(mActor)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Load The mesh (via MeshData in Thread No MultiThreading.
        ''' </summary>
        ''' <param name="arg">The Actor (for complete the loading)</param>
        ''' <remarks></remarks>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
        Private Sub Create(ByVal arg As Object)
            '; For display Ressource loading... Thread Info (later...)

            mManager.Threads.OnLoadMesh += 1

            ' Fills mMeshData from mPath with the flag captured at construction.
            mManager.Resources.Load(mPath, mMeshData, mTempFlag)

            '; And go to complete the creation
            Complete(arg)
        End Sub

        ''' <summary>
        ''' Here... Create Get All the SubMesh... I think
        ''' </summary>
        ''' <remarks>
        ''' Here.... Créer les SubMesh Component Avec les VBuffer, IBuffer
        ''' </remarks>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
        Friend Sub Complete(ByVal Actor As Object)
            ' ***** MULTITHREAD WITH THE LOADER *****
            ' ***** MULTITHREAD WITH THE LOADER *****

            '; if the loading is not complete and ... Start the thread and exit the loading protocol
            '; The same thread will restart...

            If Not mMeshData.Loaded And Not mMeshData.Load_Failed Then
                ' MeshData is still loading, so this call is queued again and the method returns;
                ' it keeps polling through the thread manager until Loaded or Load_Failed becomes
                ' true.
                mManager.Threads.Add(AddressOf Complete, Actor, False, False)
                Exit Sub
            End If

            '; if the Loading has failed... Exit the Loading protocol..
            If mMeshData.Load_Failed Then
                ' A failed load still counts as loaded, so Starting will not retry it; Load_Done
                ' is not called on this path.
                mOnLoad = False
                mLoaded = True

                'Mesh Loading finished  
                mManager.Threads.OnLoadMesh -= 1

                Exit Sub
            End If

            '; Load was completed... 
            ' ***** Manage the SubMeshed to setup the loaded Mesh *****
            ' ***** Manage the SubMeshed to setup the loaded Mesh *****
            ' ***** Manage the SubMeshed to setup the loaded Mesh *****

            '; Create the SubMesh to attach to the Actor

            mList_SubMesh = New List(Of TZSubMesh)(mMeshData.mMeshCount - 1)

            ' Clears the mesh geometry box before the loop adds each submesh box to it.
            Geometry_Reset()
            '; SHOULD CONTROLLE THE NUMBER OF SUBMESH WITH FILE... QUERY SUBMESH earlier...

            '; Build the list of SubMesh and store them in the List of SubMesh
            For Index As Integer = 0 To mMeshData.mMeshCount - 1
                '; Create the Actor for instanciation of SubMesh
                Dim ActorName As String = mMeshData.mData(Index).Name
                ' Unnamed parts get the mesh name and their index, for example "Tree~2".
                If ActorName = "" Then
                    ActorName = Name & "~" & Index.ToString
                End If
                Dim NewActor As New Scene.TZActor(ActorName) With {.Inherit_Parent_Scaling = True}

                '; Create de SubMesh Component
                Dim NewSubMesh As New TZSubMesh(Name & "~" & Index.ToString) With {.mIndex = Index}

                '; Bind Mesh to Actor (Provisorily here)
                '; attention cast drop the TZMesh...
                NewActor.mCurrentScene = CType(Actor, Scene.TZActor).mCurrentScene

                '; Add Component to the Actor
                NewActor.Add_Component(NewSubMesh)

                '; Geerate the Material for the submesh
                '; CHECK WITH THE POOL AND FILE TZMATERIAL...
                Dim SubMesh As TZSubMesh = NewSubMesh
                ' A pooled material for this index takes the place of the file material.
                If mPool_Material IsNot Nothing Then
                    If mPool_Material.ContainsKey(Index) Then
                        SubMesh.Material = mPool_Material(Index)
                    Else
                        SubMesh.Material = mMeshData.mMaterialData(mMeshData.mData(Index).MaterialIndex)
                    End If
                Else
                    SubMesh.Material = mMeshData.mMaterialData(mMeshData.mData(Index).MaterialIndex)
                End If

                '; Test the PhysicShape affectation...
                '; the shape is used by the bind physic in Actor in this case ... => don't use SubMesh.ShapeDescription
                If Not mPhysic_ShapeDescription.PhysicShape = 0 Then
                    SubMesh.Physic_Shape = mPhysic_ShapeDescription
                End If
                '; here submesh shape could be overright by physic
                If mPool_Physic_ShapeDescription IsNot Nothing Then
                    ' A pooled shape for this index overrides the mesh-wide shape.
                    If mPool_Physic_ShapeDescription.ContainsKey(Index) Then
                        SubMesh.Physic_Shape = mPool_Physic_ShapeDescription(Index)
                    End If
                End If

                '; Physic Bind for a Non Hull shape for the Submesh...
                If Not SubMesh.Physic_Shape.PhysicShape = 0 Then
                    Dim NewBody As New TZPhysicBody(Name & "~Body~" & Index.ToString, SubMesh.Physic_Shape)
                    NewActor.Add_Component(NewBody)
                End If

                '; CHECK WITH THE POOL AND FILE...
                If mPool_Visible IsNot Nothing Then
                    If mPool_Visible.ContainsKey(Index) Then
                        SubMesh.Visible = mPool_Visible(Index)
                    End If
                End If
                If mPool_ShadowCast IsNot Nothing Then
                    If mPool_ShadowCast.ContainsKey(Index) Then
                        SubMesh.Shadow_Cast = mPool_ShadowCast(Index)
                    End If
                End If

                '; Set CullMode (only when the game set one; otherwise the file's culling stays)
                If mPool_CullMode.HasValue Then SubMesh.Material.CullMode = mPool_CullMode.Value

                ' *** SET THE SUBMESH PARAMETERS from the LOADED MESH ***
                ' *** SET THE SUBMESH PARAMETERS from the LOADED MESH ***
                ' *** SET THE SUBMESH PARAMETERS from the LOADED MESH ***
                SubMesh.mVertexBuffer = mMeshData.mData(Index).mVertexBuffer
                SubMesh.mIndexBuffer = mMeshData.mData(Index).mIndexBuffer
                SubMesh.mVertexCount = mMeshData.mData(Index).mVertexCount
                SubMesh.mIndexCount = mMeshData.mData(Index).mIndexCount
                SubMesh.mIndexMesh = mMeshData.mData(Index).mIndexMesh

                '; Copy of Vertices/Indices Array reference... I think..
                SubMesh.mBEPU_Vertices = mMeshData.mData(Index).mBEPU_Vertices
                SubMesh.mBEPU_Indices = mMeshData.mData(Index).mBEPU_Indices

                '; Submesh Import/Export Geometry etc...
                SubMesh.Geometry_Reset()
                SubMesh.Geometry_Analyze(mMeshData.mData(Index).mBoundingBox) '; The Submesh Box

                ' Clears only the local alias; NewSubMesh still holds the component.
                SubMesh = Nothing

                ' *** SET THE SUBMESH ACTOR PARAMETERS from the LOADED MESH ***
                ' *** SET THE SUBMESH ACTOR PARAMETERS from the LOADED MESH ***
                ' *** SET THE SUBMESH ACTOR PARAMETERS from the LOADED MESH ***
                NewActor.Position = Part_Position(Index)
                NewActor.Pivot = mMeshData.mData(Index).mPivot
                NewActor.Scale = mMeshData.Transform(Index).Scale
                NewActor.RotationQ = mMeshData.Transform(Index).Rot

                With NewActor
                    '; Transform to build the GeometryBox (for Mouse Selection AutoBox)
                    Dim Matrix As Matrix = Matrix.Translation(.Position)
                    ' Only the actor position is applied to the box corners, not its rotation or
                    ' scale. Example: box Min (-1,-1,-1) at position (5,0,0) gives (4,-1,-1).
                    Dim Min As Vector3 = Vector3.TransformCoordinate(mMeshData.mData(Index).mBoundingBox.Min, Matrix)
                    Dim Max As Vector3 = Vector3.TransformCoordinate(mMeshData.mData(Index).mBoundingBox.Max, Matrix)

                    '; Build the GeometryBox (for Mouse Selection AutoBox)
                    Geometry_Analyze(Min)
                    Geometry_Analyze(Max)

                    ' Attach comes before Compute_Transform so the transform is computed under the
                    ' parent actor, and the new actor is loaded last, with its position already
                    ' set.
                    .Attach(Actor)
                    .Compute_Transform(True, True, False)
                    NewActor.Load()
                End With

                '; Add the SubMesh Component in the list of SubMesh Components for fastest drawing...
                mList_SubMesh.Add(NewSubMesh)
            Next

            ' Marks the parent so Load does not call Complete a second time and add the submeshes
            ' again.
            CType(Actor, Scene.TZActor).mSubMeshAdded = True
            CType(Actor, Scene.TZActor).Compute_Transform(True, True, False)

            ' Add Ref mesh add 1 to mesh count
            For Index As Integer = 0 To mRef_Count - 1
                mMeshData.Add_Ref()
            Next

            mManager.Threads.OnLoadMesh -= 1
            Load_Done()
        End Sub

        ''' <summary>Where part Index sits: its node's position plus its centre turned and scaled by the node.</summary>
        Friend Function Part_Position(Index As Integer) As Vector3
            With mMeshData.Transform(Index)
                Return .Pos + Vector3.TransformCoordinate(mMeshData.mData(Index).mCenter, Matrix.Scaling(.Scale) * Matrix.RotationQuaternion(.Rot))
            End With
        End Function

#Region "mMesh Ref count"

        ''' <summary>
        ''' Add the reference count of the mesh
        ''' Helps for the shared
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Add_Ref()
            mRef_Count += 1
        End Sub

        ''' <summary>
        ''' Remove the reference count of the mesh
        ''' Helps for the shared
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Sub_Ref()
            mRef_Count -= 1
        End Sub

#End Region

        Public ReadOnly Property Load_Failed() As Boolean
            Get
                ' Also true while mMeshData is Nothing, that is before loading, after Unload, or
                ' for an empty mesh.
                If mMeshData Is Nothing OrElse mMeshData.Load_Failed Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Start the Mesh... to Add Submesh into list of Actor
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub Starting()
            ' While a load is running nothing is queued again; mStarted is set even when loading
            ' failed.
            If mLoaded = False Then
                If mOnLoad Then
                    Exit Sub
                End If
                Load()
            End If

            'Trouver l'info qui va bien de l'échec de chargement du Mesh
            If mStarted = False Then
                mStarted = True
            End If
        End Sub

        ''' <summary>
        ''' Update
        ''' Mise à jour des animations et des physiques
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub Updating()
            'Animation...

            'Physic Body wait to load...
        End Sub

        Friend Overrides Sub Updating_Render()
            'NOTHING TO UPDATE....
        End Sub

        Friend Overrides Sub Clean()
            ' Pools are dropped; a setter used after this creates a new dictionary.
            If mPool_Material IsNot Nothing Then
                mPool_Material.Clear()
                mPool_Material = Nothing
            End If
            If mPool_Physic_ShapeDescription IsNot Nothing Then
                mPool_Physic_ShapeDescription.Clear()
                mPool_Physic_ShapeDescription = Nothing
            End If
            If mPool_Visible IsNot Nothing Then
                mPool_Visible.Clear()
                mPool_Visible = Nothing
            End If
            If mPool_ShadowCast IsNot Nothing Then
                mPool_ShadowCast.Clear()
                mPool_ShadowCast = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Render
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub Rendering()
            ' Nothing is drawn for a mesh that is loading or failed to load.
            If Loaded = False Then Exit Sub

            If Load_Failed Then
                'Draw The Default SpinMesh
                'Need for bulk loading...
                Exit Sub
            End If

            '; Get Visibility from the Parent Actor
            If mActor.Visible = False Then Exit Sub

            ' The shadow pass uses visibility from the light, and other passes use visibility from
            ' the camera.
            If mManager.mEngine.mShadowPass Then
                If mActor.mIsVisibleByLight = False Then Exit Sub
            Else
                If mActor.IsVisible = False Then Exit Sub
            End If

            '; Check Pass (ShadowPassDrawing...) ??? => Mapping parameters ???
            '; Depth Pass ?
            If mManager.mEngine.mDepthPass Then Exit Sub

            'SHOW THE BOUNDINGVOLUME OF THE CONTAIR OBJECT (EMPTY or Mesh)
            '; le Parent Actor se rend ou fait le rendu de ces propres composant. Mais sont parent ne dessine pas ses enfant.
            '; le parent a comme charge de dessiner ces propres infos ou sont composant...

            '; Rendering BoundingBox/Sphere should be managed here... with the Parent too...
            '; SHOW THE BOUNDINGBOX OTHERWISE THE BOUNDING SPHERE
            If mManager.mEngine.Show_BoundingSphere OrElse mActor.Show_BoundingSphere Then
                If mManager.mEngine.Show_Pivot Then
                    ' Pivot arms scale with the sphere. Example: radius 50 gives 2, so each axis
                    ' line is 4 long, centered on the pivot.
                    Dim PivotSize As Single = mActor.Bounding_Sphere.Radius / 25
                    mManager.mLines.Draw_Line(mActor.Pivot - New Vector3(-PivotSize, 0.0, 0.0), mActor.Pivot - New Vector3(PivotSize, 0.0, 0.0), System.Drawing.Color.Red, Matrix.Identity, 0.1F, True)
                    mManager.mLines.Draw_Line(mActor.Pivot - New Vector3(0.0, -PivotSize, 0.0), mActor.Pivot - New Vector3(0.0, PivotSize, 0.0), System.Drawing.Color.Green, Matrix.Identity, 0.1F, True)
                    mManager.mLines.Draw_Line(mActor.Pivot - New Vector3(0.0, 0.0, -PivotSize), mActor.Pivot - New Vector3(0.0, 0.0, PivotSize), System.Drawing.Color.Blue, Matrix.Identity, 0.1F, True)
                End If

                If mManager.mEngine.Show_BoundingVolume Then
                    '; un BoundindBox awec une valeur en Y d'up a Up
                    '' Draw the NAME 2...
                    mActor.RenderName(mActor.Bounding_Sphere.Center + New Vector3(0.0F, mActor.Bounding_Box.Height * 0.5F, 0.0F))
                End If

                '; Draw The BOUNDING BOX OTHERWISE THE BOUNDING SPHERE
            ElseIf mManager.mEngine.Show_BoundingBox OrElse mActor.Show_BoundingBox Then
                If mManager.mEngine.Show_BoundingVolume Then
                    '; J'utilise le OBB de l'Acteur... qui n'est pas transformé
                    '; Draw the OBB
                    mManager.mLines.Draw_Cube(mActor.mGeometry_BoundingBox.Min, mActor.mGeometry_BoundingBox.Max, System.Drawing.Color.Red, True)

                    '; Draw The NAME  11
                    mActor.RenderName(mActor.Bounding_Sphere.Center + New Vector3(0.0F, mActor.Bounding_Box.Height * 0.5F, 0.0F))
                End If
            End If
        End Sub
        '; END OF BOUNDING VOLUME DRAWING    

        ''' <summary>
        ''' Get the submesh component of Index
        ''' </summary>
        ''' <param name="Index">The Index of submesh (Integer)</param>
        ''' <returns>The submesh (TZSubMesh) or Nothing</returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property SubMeshs(ByVal Index As Integer) As TZSubMesh
            Get
                ' Returns Nothing when the list does not exist yet or Index is past the last
                ' submesh.
                If mList_SubMesh Is Nothing OrElse Index >= mList_SubMesh.Count Then
                    Return Nothing
                Else
                    Return mList_SubMesh(Index)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The number of submesh in mesh
        ''' </summary>
        ''' <value>Integer</value>
        ''' <remarks></remarks>
        Public ReadOnly Property SubMesh_Count() As Integer
            Get
                If mList_SubMesh Is Nothing Then
                    Return 0
                Else
                    Return mList_SubMesh.Count
                End If
            End Get
        End Property

        ''' <summary>
        ''' Get/Set the the Visible Boolean value of submesh Index
        ''' </summary>
        ''' <value>The Index of submesh (Integer), The value (Boolean)</value>
        ''' <remarks></remarks>
        Public Property Visible(ByVal Index As Integer) As Boolean
            Get
                ' Reads give False until loading ends, even if a value is pooled for this index.
                If mLoaded = False Or Load_Failed Then
                    Return False
                Else
                    If Index >= SubMesh_Count Then
                        Return False
                    End If
                End If
                Return mList_SubMesh(Index).Visible
            End Get
            Set(ByVal value As Boolean)
                '; in Pool or Class...
                '; Chech if Mesh Component is Load...if not Pool the value...
                '; Check if file is Read/Write (save the Pool ...)
                '; if pooled... apply without creating the component...

                If mLoaded = False Or Load_Failed Then
                    'File not readed and mesh not loaded !!!
                    If mPool_Visible Is Nothing Then
                        mPool_Visible = New Dictionary(Of Integer, Boolean)
                    End If

                    If mPool_Visible.ContainsKey(Index) Then
                        mPool_Visible(Index) = value
                    Else
                        mPool_Visible.Add(Index, value)
                    End If
                Else
                    'Already load...
                    If Index >= SubMesh_Count Then
                        Exit Property
                    End If
                    mList_SubMesh(Index).Visible = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Get/Set the Shadown Cast Boolean value for submesh Index
        ''' </summary>
        ''' <value>submesh Index(Integer), the ShadowCast Boolean value (Boolean)</value>
        ''' <remarks></remarks>
        Public Property Shadow_Cast(ByVal Index As Integer) As Boolean
            Get
                If mLoaded = False Or Load_Failed Then
                    Return False
                Else
                    If Index >= SubMesh_Count Then
                        Return False
                    End If
                End If
                Return mList_SubMesh(Index).Shadow_Cast
            End Get
            Set(ByVal value As Boolean)
                '; in Pool or Class...
                '; Chech if Mesh Component is Load...if not Pool the value...
                '; Check if file is Read/Write (save the Pool ...)
                '; if pooled... apply without creating the component...

                If mLoaded = False Or Load_Failed Then
                    'Mesh File not readed !!!
                    If mPool_ShadowCast Is Nothing Then
                        mPool_ShadowCast = New Dictionary(Of Integer, Boolean)
                    End If

                    If mPool_ShadowCast.ContainsKey(Index) Then
                        mPool_ShadowCast(Index) = value
                    Else
                        mPool_ShadowCast.Add(Index, value)
                    End If
                Else
                    If Index >= SubMesh_Count Then
                        Exit Property
                    End If
                    mList_SubMesh(Index).Shadow_Cast = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The number of submesh in mesh (Same as Submeshcount)
        ''' </summary>
        ''' <value>Integer</value>
        ''' <remarks></remarks>
        Public ReadOnly Property Material_Count() As Integer
            Get
                Return SubMesh_Count
            End Get
        End Property

        ''' <summary>
        ''' Get/Set the Material of submesh Index
        ''' </summary>
        ''' <value>index of submesh (Integer), The TZMaterial</value>
        ''' <remarks></remarks>
        Public Property Material(ByVal Index As Integer) As Texture.TZMaterial
            Get
                ' Gives Material_Empty until loading ends or when the index is past the last
                ' submesh.
                If mLoaded = False Or Load_Failed Then
                    Return mManager.mTextures.Material_Empty
                Else
                    If Index >= SubMesh_Count Then
                        Return mManager.mTextures.Material_Empty
                    End If
                End If
                Return mList_SubMesh(Index).Material
            End Get
            Set(ByVal value As Texture.TZMaterial)
                '; in Pool or Class...
                '; Check if Mesh Component is Load...if not Pool the value...
                '; Check if file is Read/Write (save the Pool ...)
                '; if pooled... apply without creating the component...

                If mLoaded = False Or Load_Failed Then
                    'Mesh File not readed !!!
                    If mPool_Material Is Nothing Then
                        mPool_Material = New Dictionary(Of Integer, Texture.TZMaterial)
                    End If

                    If mPool_Material.ContainsKey(Index) Then
                        mPool_Material(Index) = value
                    Else
                        mPool_Material.Add(Index, value)
                    End If
                Else
                    If Index >= SubMesh_Count Then
                        Exit Property
                    End If
                    mList_SubMesh(Index).Material = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Modify the Material of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Normal">Enable/Disable Normal (Boolean)</param>
        ''' <param name="Parallax">Enable/Disable Parallax (Boolean)</param>
        ''' <param name="Reflection">Enable/Disable Reflection (Boolean)</param>
        ''' <param name="Specular">Enable/Disable Specular (Boolean)</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Enable(ByVal Index As Integer, ByVal Normal As Boolean _
            , ByVal Parallax As Boolean _
            , ByVal Reflection As Boolean _
            , ByVal Specular As Boolean _
            )
            ' Before loading the getter yields Material_Empty, so the value written back is built
            ' from it and, once pooled, replaces the file material for this submesh in Complete.
            ' The same holds for every Material_ helper below.
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Enable_NormalMap = Normal
            TempMat.Enable_Parallax = Parallax
            TempMat.Enable_Reflection = Reflection
            TempMat.Enable_Specular = Specular
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Material Normal of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Normal">Enable/Disable Normal (Boolean)</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Enable_Normal(ByVal Index As Integer, ByVal Normal As Boolean)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Enable_NormalMap = Normal
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Material Parallax of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Parallax">Enable/Disable Parallax (Boolean)</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Enable_Parallax(ByVal Index As Integer, ByVal Parallax As Boolean)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Enable_Parallax = Parallax
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Material Reflection of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Reflection">Enable/Disable Reflection (Boolean)</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Enable_Reflection(ByVal Index As Integer, ByVal Reflection As Boolean)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Enable_Reflection = Reflection
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Material Specular of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Specular">Enable/Disable Specular (Boolean)</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Enable_Specular(ByVal Index As Integer, ByVal Specular As Boolean)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Enable_Specular = Specular
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Material of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Diffuse">The Diffuse Texture</param>
        ''' <param name="Height">The Height Texture</param>
        ''' <param name="Normals">The Normals Texture</param>
        ''' <param name="Reflection">The Reflection Texture</param>
        ''' <param name="Specular">The Specular Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture(ByVal Index As Integer, ByVal Diffuse As Texture.TZTexture _
            , ByVal Height As Texture.TZTexture _
            , ByVal Normals As Texture.TZTexture _
            , ByVal Reflection As Texture.TZTexture _
            , ByVal Specular As Texture.TZTexture _
            )
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Diffuse = Diffuse
            TempMat.Texture_Height = Height
            TempMat.Texture_Normals = Normals
            TempMat.Texture_Reflection = Reflection
            TempMat.Texture_Specular = Specular
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Diffuse Texture of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Diffuse">The Diffuse Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture_Diffuse(ByVal Index As Integer, ByVal Diffuse As Texture.TZTexture)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Diffuse = Diffuse
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Height Texture of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Height">The Height Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture_Height(ByVal Index As Integer, ByVal Height As Texture.TZTexture)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Height = Height
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Normals Texture of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Normals">The Normals Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture_Normals(ByVal Index As Integer, ByVal Normals As Texture.TZTexture)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Normals = Normals
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Reflection Texture of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Reflection">The Reflection Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture_Reflection(ByVal Index As Integer, ByVal Reflection As Texture.TZTexture)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Reflection = Reflection
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Modify the Specular Texture of submesh Index
        ''' </summary>
        ''' <param name="Index">Submesh index(Integer)</param>
        ''' <param name="Specular">The Specular Texture</param>
        ''' <remarks>Accessing mMesh.Material(i).Enable_Parallax=True for exemple load and copy the TZMaterial...</remarks>
        Public Sub Material_Texture_Specular(ByVal Index As Integer, ByVal Specular As Texture.TZTexture)
            Dim TempMat As Texture.TZMaterial = Material(Index)
            TempMat.Texture_Specular = Specular
            Material(Index) = TempMat
        End Sub

        ''' <summary>
        ''' Get the Material data from the Internal MeshData
        ''' </summary>
        ''' <param name="index">The index of the submesh</param>
        ''' <value>The file Material of the submesh</value>
        ''' <returns>The Material data of the submesh from the File</returns>
        ''' <remarks>Read Only Property to reset the Material</remarks>
        Public ReadOnly Property Material_FromData(ByVal index As Integer) As Texture.TZMaterial_Data
            Get
                ' Reads the material as stored in the file, through the material index of the
                ' submesh; there is no loaded check.
                Return mMeshData.mMaterialDataFile(mMeshData.mData(index).MaterialIndex)
            End Get
        End Property

        ''' <summary>
        ''' Reset the Color from the Parent Material from the file...
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Material_FromData_Reset_Color()
            ' Only the diffuse color goes back to the file value; with no submeshes loaded the
            ' loop does nothing.
            For Index As Integer = 0 To SubMesh_Count - 1
                Dim TempMat As Texture.TZMaterial = Material(Index)
                TempMat.ColorDiffuse = Material_FromData(Index).ColorDiffuse
                Material(Index) = TempMat
            Next
        End Sub

        ''' <summary>
        ''' Get/Set the Physic_Shape for submesh Index
        ''' </summary>
        ''' <param name="Index">The Index of SubMesh (Integer)</param>
        ''' <returns>The submesh PhysicShape(TZPhysic.Struct_ShapeDescription)</returns>
        ''' <remarks></remarks>
        Public Property Physic_Shape_SubMesh(ByVal Index As Integer) As Physic.TZPhysic.Struct_ShapeDescription
            Get
                ' Before loading, or after a failed load, this returns the default shape value.
                If mLoaded And Not Load_Failed Then
                    Return mList_SubMesh(Index).Physic_Shape
                End If
            End Get
            Set(ByVal value As Physic.TZPhysic.Struct_ShapeDescription)
                If mLoaded = False Or Load_Failed Then
                    If mPool_Physic_ShapeDescription Is Nothing Then
                        mPool_Physic_ShapeDescription = New Dictionary(Of Integer, Physic.TZPhysic.Struct_ShapeDescription)
                    End If

                    If mPool_Physic_ShapeDescription.ContainsKey(Index) Then
                        mPool_Physic_ShapeDescription(Index) = value
                    Else
                        mPool_Physic_ShapeDescription.Add(Index, value)
                    End If
                Else
                    'Already load...
                    mList_SubMesh(Index).Physic_Shape = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Get/Set the mesh physicshape
        ''' </summary>
        Public Property Physic_Shape() As ValdeNor.Physic.TZPhysic.Struct_ShapeDescription
            Get
                Return mPhysic_ShapeDescription
            End Get
            Set(ByVal value As ValdeNor.Physic.TZPhysic.Struct_ShapeDescription)
                ' Read only in Complete, so setting it after loading does not change existing
                ' submeshes.
                mPhysic_ShapeDescription = value
            End Set
        End Property

        ''' <summary>
        ''' Get/Set the mesh mass
        ''' </summary>
        Public Property Physic_Mass() As Single
            Get
                Return mPhysicMass
            End Get
            Set(ByVal Value As Single)
                mPhysicMass = Value
            End Set
        End Property

        ''' <summary>
        ''' Get the Mesh Resources from the Disk/Memory
        ''' </summary>
        ''' <value>String</value>
        ''' <remarks></remarks>
        Public ReadOnly Property Filename() As String
            Get
                Return mPath
            End Get
        End Property

        ''' <summary>
        ''' Get or set the CullMode for mesh and submesh
        ''' </summary>
        ''' <value></value>
        Public Property CullMode() As eCullMode
            Get
                Return If(mPool_CullMode, eCullMode.Front)
            End Get
            Set(ByVal value As eCullMode)
                ' if its a Direct3D Engine DirectX
                If Loaded Then
                    For Index As Integer = 0 To SubMesh_Count - 1
                        mList_SubMesh(Index).Material.CullMode = value
                    Next

                End If
                mPool_CullMode = value
            End Set
        End Property

        Public Function Get_Points() As Vector3()
            Dim mPoints() As Vector3
            Dim mCount As Integer

            ' Example: submeshes with 3 and 5 vertices give an array of 8, the second copied from
            ' offset 3. With no submeshes ReDim to -1 gives an empty array.
            For i As Integer = 0 To SubMesh_Count - 1
                mCount += mList_SubMesh(i).Get_Vertices_Count
            Next

            ReDim mPoints(mCount - 1)

            Dim o = 0
            For i As Integer = 0 To SubMesh_Count - 1
                ' BEPU vectors are converted to engine vectors component by component.
                Dim mTempPoints = Array.ConvertAll(Of BEPUutilities.Vector3, Vector3)(mList_SubMesh(i).mBEPU_Vertices.ToArray, _
                                                                                             Function(vec As BEPUutilities.Vector3) New Vector3(vec.X, vec.Y, vec.Z))
                Array.Copy(mTempPoints, 0, mPoints, o, mTempPoints.Length)
                o += mTempPoints.Length
            Next

            Return mPoints
        End Function

        ''' <summary>
        ''' _DESTROY_FILE_... _SUB_REFERENCE_POINTERS_
        ''' </summary>
        Public Overrides Sub Unload()
            If Waiting_For_UnLoad() Then
                '; Use the Multithreading Systeme
                mQueryLoad = False
                mManager.mLog.Write("UNLOAD CLASS Mesh (" & Name & ")", eLogState.Destruction)

                ' Submeshes are disposed before the MeshData references are removed and it is
                ' released.
                If mList_SubMesh IsNot Nothing Then
                    For Index As Integer = 0 To mList_SubMesh.Count - 1
                        ' The sub-mesh actor leaves the tree; a reload builds a new one.
                        mActor.Remove_Child(mList_SubMesh(Index).Actor)
                        mList_SubMesh(Index).Dispose()
                        mList_SubMesh(Index) = Nothing
                    Next
                    mList_SubMesh.Clear()
                    mList_SubMesh = Nothing
                End If

                ' Removes the references that Complete added from mRef_Count.
                For Index As Integer = 0 To mRef_Count - 1
                    mMeshData.Sub_Ref()
                Next

                ';Destroy the Reference to the Data (Handled by the HardWareAbstraction)
                mMeshData.Release()
                mMeshData = Nothing

                Unload_Done()
            End If
        End Sub

        ''' <summary>
        ''' Destroy The Object and its handled object like physic body, materials by notify the user ???
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If (disposing) Then
                ' Free Other State

                If mLoaded Then

                    ';Logging
                    mManager.mLog.Write("DISPOSE CLASS Mesh (" & Name & ")", eLogState.Destruction)

                    '; CHAIN REAGENT.. UNLOADING EVERYTHING WORKING NEEDED...
                    Unload()
                End If

            End If

            ' Free Unmanaged Resources
        End Sub

    End Class

#End Region

End Namespace
