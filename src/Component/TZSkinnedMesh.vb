' A scene component that loads an animated, skinned model from a file, keeps its own animation
' state and materials, and queues its meshes through mSkinnedMeshs each time it renders. Load
' queues Create through mManager.Threads; Create loads the model data and hands over to Complete,
' which re-queues itself until the data reports Loaded and then builds bounds, animation clips and
' materials. Material and cull mode settings made before loading are held in pools, and Complete
' applies them. Both the successful and the failed completion decrement the OnLoadMesh counter
' that Create incremented. Unload releases the model data and disposes only the clips this
' component added.
Imports Assimp
Imports BEPUutilities
Imports ValdeNor.Component.Type.SkinnedData
Imports ValdeNor.Texture
Imports System.Drawing

Namespace Component
    Public Class TZSkinnedMesh
        Inherits TZComponent

        '===========
        ' VARIABLES
        '===========
#Region "Constructor and dispose"
        ''' <summary>
        ''' Only stores the path; nothing is read until Load. The import uses the skinned
        ''' post-process flags from the mesh manager.
        ''' </summary>
        Public Sub New(Path As String, Name As String)
            MyBase.New(Name, eComponentType.SkinnedMesh)
            mManager.mLog.Write("NEW CLASS: SKINNEDMESH (" & Name & ")", eLogState.Creation)
            mPath = Path
            mTempFlag = mManager.mMeshs.AssimpFlagSkinned
            mAnimation_Added = New Generic.List(Of String)
        End Sub

        ''' <summary>
        ''' Builds an unloaded copy that shares this component's model data reference and actor and
        ''' copies its settings, animation paths and materials. The copy must be loaded itself
        ''' before it draws.
        ''' </summary>
        Public Overrides Function Clone() As TZComponent
            Dim Final As New TZSkinnedMesh(mPath, Me.Name)
            ' The CullMode setter on the unloaded copy stores Front when the source had no value;
            ' the mPool_CullMode copy below restores the unset state.
            Final.CullMode = Me.CullMode
            ' The per-axis locks are copied last because the stay-in-place setters overwrite all
            ' three axes. For example, a source with X, Y and Z locked reads StayInPlaceXZ as
            ' False, whose setter clears all three, and the X, Y and Z copies that follow restore
            ' them.
            Final.Lock_Animation_StayInPlace = Me.Lock_Animation_StayInPlace
            Final.Lock_Animation_StayInPlaceXZ = Me.Lock_Animation_StayInPlaceXZ
            Final.Lock_Animation_X = Me.Lock_Animation_X
            Final.Lock_Animation_Y = Me.Lock_Animation_Y
            Final.Lock_Animation_Z = Me.Lock_Animation_Z
            Final.mActor = mActor
            Final.mComponentType = mComponentType
            Final.mLoaded = False
            Final.mPool_CullMode = mPool_CullMode
            Final.mPool_Material = mPool_Material
            Final.mSkinnedMeshData = Me.mSkinnedMeshData
            Final.Tag = Me.Tag
            Final.mStarted = False

            Final.mAnimation_Added = New Generic.List(Of String)
            ' A new list, so Add_Animation on the copy does not change this component's list.
            Final.mAnimation_Added.AddRange(mAnimation_Added)

            ' An element-by-element copy into a new array, skipped when this component has no
            ' material array yet, that is before Complete.
            If mMaterial IsNot Nothing Then
                ReDim Final.mMaterial(mMaterial.Count - 1)
                For i = 0 To mMaterial.Count - 1
                    Final.mMaterial(i) = mMaterial(i)
                Next
            End If

            Return Final
        End Function

#End Region

#Region "Model"
        Friend mPath As String
        ''' <summary>
        ''' Filled by Resources.Load in Create; Nothing before that and again after Unload.
        ''' </summary>
        Friend mSkinnedMeshData As Type.SkinnedData
        ''' <summary>
        ''' Extra animation file paths from Add_Animation, merged into the clip list during
        ''' Complete.
        ''' </summary>
        Private mAnimation_Added As Generic.List(Of String)
        Private mTempFlag As PostProcessSteps
        ''' <summary>
        ''' Holds the clip list, current index, start time and running flag; Nothing until Complete
        ''' succeeds.
        ''' </summary>
        Private mLogic As AnimationLogic
        Private mMaterial() As Texture.TZMaterial
        ''' <summary>
        ''' Materials set before loading, keyed by mesh index; Complete applies them and then
        ''' discards the dictionary.
        ''' </summary>
        Private mPool_Material As Generic.Dictionary(Of Integer, TZMaterial)
        ''' <summary>
        ''' Nothing means CullMode was never set. The value is kept after loading, so Complete and
        ''' the getter both use it.
        ''' </summary>
        Private mPool_CullMode As eCullMode?

#End Region

#Region "Load/unload model"
        ''' <summary>
        ''' Returns without queuing when Waiting_For_Load says so; otherwise marks the load as
        ''' requested and runs Create through mManager.Threads, passing the actor as argument.
        ''' </summary>
        Public Overrides Sub Load()
            If Not Waiting_For_Load() Then Return
            mQueryLoad = True
            mManager.Threads.Add(AddressOf Create, mActor, False, False)
        End Sub
        Private Sub Create(Actor As Object)
            ' Incremented here and decremented by Complete on success and on failure, but not on
            ' its retry path, so each Create is counted exactly once.
            mManager.Threads.OnLoadMesh += 1
            mManager.Resources.Load(mPath, mSkinnedMeshData, mTempFlag)
            Complete(Actor)
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Complete(Actor As Object)
            ' Polls by re-queuing itself through the thread system until the data reports Loaded.
            If Not mSkinnedMeshData.Loaded Then
                mManager.Threads.Add(AddressOf Complete, Actor, False, False)
                Return
            End If
            ' A failed load still ends as loaded, so Loaded is True while Load_Failed is also
            ' True, and both Rendering and Starting then skip this component.
            If mSkinnedMeshData.Load_Failed Then
                mOnLoad = False
                mLoaded = True
                mManager.Threads.OnLoadMesh -= 1
                Return
            End If

            ' Each component gets its own copy of the default instance data, so lock flags set on
            ' it do not reach other components.
            mInstanceData = mSkinnedMeshData.Default_InstanceData.Clone

            'ANALYZE FOR COLLISION
            Geometry_Reset()
            ' Geometry_Reset followed by Geometry_Analyze over every mesh's box builds the
            ' Geometry_Min and Geometry_Max that Rendering draws as the bounding box.
            For i As Integer = 0 To mSkinnedMeshData.Meshs.Count - 1
                Geometry_Analyze(mSkinnedMeshData.Meshs(i).mBoundingBox)
            Next

            'ANIMATION
            mLogic = New AnimationLogic
            ' The model's own clips come first in the list; Unload relies on this order and
            ' disposes only the entries from the model's clip count onward.
            mLogic.Animations.AddRange(mSkinnedMeshData.mAnimations)

            'INSTANCES
            mSkinnedMeshData.Add_Animations(mAnimation_Added, mInstanceData, mLogic.Animations)

            ' One material per mesh, and a pooled value for that index wins over the mesh's own
            ' material. A pooled index with no matching mesh is ignored.
            ReDim mMaterial(mSkinnedMeshData.Meshs.Count - 1)
            For i = 0 To mMaterial.Count - 1
                If mPool_Material IsNot Nothing AndAlso mPool_Material.ContainsKey(i) Then
                    mMaterial(i) = mPool_Material(i)
                Else
                    mMaterial(i) = mSkinnedMeshData.Meshs(i).Material
                End If
                ' A cull mode set before loading overrides every material, including those taken
                ' from the mesh data.
                If mPool_CullMode.HasValue Then mMaterial(i).CullMode = mPool_CullMode.Value
            Next

            ' Lock flags set before loading reach the instance data only now, because
            ' Send_AnimationLock does nothing while the instance data is Nothing.
            Send_AnimationLock()

            If mPool_Material IsNot Nothing Then
                mPool_Material.Clear()
                mPool_Material = Nothing
            End If

            ' The actor argument must be a TZActor, or DirectCast throws InvalidCastException.
            DirectCast(Actor, ValdeNor.Scene.TZActor).Compute_Transform(True, True, False)

            Load_Done()

            mManager.Threads.OnLoadMesh -= 1
        End Sub

#End Region

#Region "Material"
        ''' <summary>
        ''' Before a successful load, setting a material stores it in the pool, replacing any
        ''' earlier value for the same index, and getting one returns the empty material. After the
        ''' load, an index at or beyond the mesh count is ignored on set and returns the empty
        ''' material on get, while a negative index throws from the array access.
        ''' </summary>
        Default Public Property Material(Index As Integer) As TZMaterial
            Set(value As TZMaterial)
                If Not mLoaded Or Load_Failed Then
                    If mPool_Material Is Nothing Then mPool_Material = New Generic.Dictionary(Of Integer, TZMaterial)
                    If mPool_Material.ContainsKey(Index) Then
                        mPool_Material(Index) = value
                    Else
                        mPool_Material.Add(Index, value)
                    End If
                    Return
                End If
                If Index < mMaterial.Count Then mMaterial(Index) = value
            End Set
            Get
                If Not mLoaded Or Load_Failed Then
                    Return mManager.mTextures.Material_Empty
                End If
                If Index >= mMaterial.Count Then
                    Return mManager.mTextures.Material_Empty
                End If
                Return mMaterial(Index)
            End Get
        End Property
        ''' <summary>
        ''' Maps a mesh index to that mesh's entry in the model's material data file. It needs
        ''' loaded data, because mSkinnedMeshData is Nothing otherwise.
        ''' </summary>
        Public ReadOnly Property Material_FromData(index As Integer) As TZMaterial_Data
            Get
                Return mSkinnedMeshData.mMaterialDataFile(mSkinnedMeshData.Meshs(index).Material_Index)
            End Get
        End Property

        ''' <summary>
        ''' Zero until Complete builds the material array.
        ''' </summary>
        ReadOnly Property Material_Count As Integer
            Get
                If mMaterial Is Nothing Then Return 0
                Return mMaterial.Count
            End Get
        End Property

        ''' <summary>
        ''' Reads the pooled value, or Front when none was set, rather than the materials' own
        ''' modes. Setting it after a successful load also changes every material, and the value is
        ''' always pooled so that a later Complete applies it too.
        ''' </summary>
        Public Property CullMode As eCullMode
            Get
                Return If(mPool_CullMode, eCullMode.Front)
            End Get
            Set(value As eCullMode)
                If Loaded And Not Load_Failed Then
                    For i As Integer = 0 To mMaterial.Count - 1
                        mMaterial(i).CullMode = value
                    Next
                End If
                mPool_CullMode = value
            End Set
        End Property

        ReadOnly Property Filename As String
            Get
                Return mPath
            End Get
        End Property
#End Region

#Region "Start/Stop Animation"
        Public Sub Add_Animation(Path As String)
            mAnimation_Added.Add(Path)
        End Sub

        ''' <summary>
        ''' Also True while the data has not been assigned, so before Create runs a component counts
        ''' as failed and any material it is given goes to the pool.
        ''' </summary>
        ReadOnly Property Load_Failed As Boolean
            Get
                If mSkinnedMeshData Is Nothing OrElse mSkinnedMeshData.Load_Failed Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' Runs only once, after a successful load: mStarted blocks repeats, and clip 0 starts
        ''' playing.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Starting()
            If Not Loaded OrElse Load_Failed OrElse mStarted Then Return
            mStarted = True
            Animation_Begin(0)
        End Sub

        ''' <summary>
        ''' Calls Starting on each update until it has run, because loading completes
        ''' asynchronously.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Updating()
            If Not Loaded OrElse mStarted Then Return
            Starting()
        End Sub
        Friend Overrides Sub Updating_Render()

        End Sub
        ''' <summary>
        ''' Advances the animation by the engine's elapsed time and queues every mesh through
        ''' mSkinMeshs.Add with the actor's absolute matrix and that mesh's material. In the shadow
        ''' pass visibility is tested against the light, and otherwise against the camera. Debug
        ''' volumes are drawn only outside the depth pass.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Rendering()
            If Not Loaded OrElse Load_Failed OrElse Not mActor.Visible Then Return

            If mManager.mEngine.mShadowPass Then
                If Not mActor.mIsVisibleByLight Then Return
            Else
                If Not mActor.IsVisible Then Return
            End If

            mSkinnedMeshData.Update(mManager.mEngine.ElapsedMilliseconds, mLogic, mInstanceData)

            ' While an animation runs and lights exist, the actor's position and bounding radius
            ' are passed to the moving detector.
            If mLogic.AnimationRunning AndAlso mManager.mMovingDetector.HaveLights Then
                mManager.mMovingDetector.Checker(mActor.Position, mActor.Bounding_Sphere.Radius)
            End If
            For i As Integer = 0 To mSkinnedMeshData.Meshs.Count - 1
                Dim SkinMesh As SkinMesh = mSkinnedMeshData.Meshs(i)

                ' Material(i) goes through the default property, so a mesh index with no material
                ' gets the empty material.
                mManager.mSkinMeshs.Add(SkinMesh, mActor.Matrix_Absolut, Material(i))
                If Not mManager.mEngine.mDepthPass Then
                    If mManager.mEngine.Show_BoundingVolume AndAlso mActor.Show_Skeletal Then mSkinnedMeshData.Render_Node(mActor.Matrix_Absolut, mInstanceData)
                End If
            Next
            If Not mManager.mEngine.mDepthPass Then
                'BOUNDING SPHERE
                If mManager.mEngine.Show_BoundingSphere OrElse mActor.Show_BoundingSphere Then
                    If mManager.mEngine.Show_BoundingVolume Then
                        mManager.mLines.Draw_Sphere(mActor.Bounding_Sphere.Center, mActor.Bounding_Sphere.Radius, 20, Drawing.Color.White, True)
                        mActor.RenderName()
                    End If

                    'BOUNDING BOX
                ElseIf mManager.mEngine.Show_BoundingBox OrElse mActor.Show_BoundingBox Then
                    If mManager.mEngine.Show_BoundingVolume Then
                        mManager.mLines.Draw_Cube(Geometry_Min, Geometry_Max, Color.Red, mActor.Matrix_Absolut, True)
                        mActor.RenderName()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does nothing when there are no clips. The index wraps with Mod, so 5 with 3 clips
        ''' selects clip 2, and the current engine time is recorded as the start time.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Animation_Begin(Anim As Integer)
            If mLogic.Animations.Count = 0 Then Return
            mLogic.TimeStart = mManager.mEngine.ElapsedMilliseconds
            mLogic.CurrentAnimation = CInt(Anim Mod mLogic.Animations.Count)
            mLogic.AnimationRunning = True
        End Sub
        ''' <summary>
        ''' This method, StartStopAnimation and StopAnimation need a completed load, because mLogic
        ''' is Nothing before that.
        ''' </summary>
        Public Sub StartAnimation()
            mLogic.AnimationRunning = True
        End Sub
        Public Sub StartStopAnimation()
            mLogic.AnimationRunning = Not mLogic.AnimationRunning
        End Sub
        ''' <summary>
        ''' Steps to the next clip and wraps to 0, so with 3 clips index 2 goes to 0; the restart
        ''' goes through Animation_Begin, which also resets the start time.
        ''' </summary>
        Public Sub Cycle_Animation()
            Dim Temp As Integer = mLogic.CurrentAnimation
            Temp += 1
            If Temp >= mLogic.Animations.Count Then Temp = 0
            Animation_Begin(Temp)
        End Sub
        ReadOnly Property Animation_Count As Integer
            Get
                Return mLogic.Animations.Count
            End Get
        End Property
        Public Sub StopAnimation()
            mLogic.AnimationRunning = False
        End Sub
        ''' <summary>
        ''' Returns 0 and ignores sets before loading. Unlike Animation_Begin, the setter changes
        ''' only the index, turning values at or past the clip count into 0, and leaves both the
        ''' start time and the running flag as they were.
        ''' </summary>
        Public Property CurrentAnimationIndex As Integer
            Get
                If mLogic Is Nothing Then Return 0
                Return mLogic.CurrentAnimation
            End Get
            Set(value As Integer)
                If mLogic Is Nothing Then Return
                If value >= mLogic.Animations.Count Then value = 0
                mLogic.CurrentAnimation = value
            End Set
        End Property
        ''' <summary>
        ''' True only when all three axes are locked; setting False unlocks all three.
        ''' </summary>
        Public Property Lock_Animation_StayInPlace As Boolean
            Get
                If mLockAnimation_X AndAlso mLockAnimation_Y AndAlso mLockAnimation_Z Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If value Then
                    mLockAnimation_X = True
                    mLockAnimation_Y = True
                    mLockAnimation_Z = True
                Else
                    mLockAnimation_X = False
                    mLockAnimation_Y = False
                    mLockAnimation_Z = False
                End If
                Send_AnimationLock()
            End Set
        End Property
        ''' <summary>
        ''' True only when X and Z are locked and Y is free; setting False unlocks all three axes,
        ''' including any that another setter had locked.
        ''' </summary>
        Public Property Lock_Animation_StayInPlaceXZ As Boolean
            Get
                If mLockAnimation_Y = False AndAlso mLockAnimation_X AndAlso mLockAnimation_Z Then
                    Return True
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)
                If value Then
                    mLockAnimation_X = True
                    mLockAnimation_Y = False
                    mLockAnimation_Z = True
                Else
                    mLockAnimation_X = False
                    mLockAnimation_Y = False
                    mLockAnimation_Z = False
                End If
                Send_AnimationLock()
            End Set
        End Property
        Public Property Lock_Animation_X As Boolean
            Get
                Return mLockAnimation_X
            End Get
            Set(value As Boolean)
                mLockAnimation_X = value
                Send_AnimationLock()
            End Set
        End Property
        Public Property Lock_Animation_Y As Boolean
            Get
                Return mLockAnimation_Y
            End Get
            Set(value As Boolean)
                mLockAnimation_Y = value
                Send_AnimationLock()
            End Set
        End Property
        Public Property Lock_Animation_Z As Boolean
            Get
                Return mLockAnimation_Z
            End Get
            Set(value As Boolean)
                mLockAnimation_Z = value
                Send_AnimationLock()
            End Set
        End Property

        ''' <summary>
        ''' The component's own lock flags; every setter mirrors them into the instance data through
        ''' Send_AnimationLock.
        ''' </summary>
        Private mLockAnimation_X, mLockAnimation_Y, mLockAnimation_Z As Boolean

        ''' <summary>
        ''' Does nothing before Complete, which calls it again once the instance data exists.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Send_AnimationLock()
            If mInstanceData Is Nothing Then Return
            mInstanceData.Lock_Animation_X = mLockAnimation_X
            mInstanceData.Lock_Animation_Y = mLockAnimation_Y
            mInstanceData.Lock_Animation_Z = mLockAnimation_Z
        End Sub

        ''' <summary>
        ''' Per-component copy of the model's default instance data, created in Complete.
        ''' </summary>
        Private mInstanceData As SkinnedInstanceData
#End Region

#Region "Unload and dispose"
        Friend Overrides Sub Clean()

        End Sub
        ''' <summary>
        ''' Returns early when Waiting_For_UnLoad says so.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Overrides Sub Unload()
            If Not Waiting_For_UnLoad() Then Return
            ' The model data and its clips are shared by every component with this path: only the
            ' last release disposes them, and this component disposes only its extra clips.
            Dim ModelClips As Integer = mSkinnedMeshData.mAnimations.Count
            mSkinnedMeshData.Release()
            mSkinnedMeshData = Nothing
            If mLogic IsNot Nothing Then
                If mLogic.Animations.Count > 0 Then
                    For i As Integer = ModelClips To mLogic.Animations.Count - 1
                        mLogic.Animations(i).Dispose()
                    Next
                    mLogic.Animations.Clear()
                End If
                mLogic = Nothing
            End If

            Unload_Done()
        End Sub

        ''' <summary>
        ''' Unloads only when the component finished loading, which includes a load that failed.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso mLoaded Then
                mManager.mLog.Write("DISPOSE CLASS SkinnedMesh (" & Name & ")", eLogState.Destruction)
                Unload()
            End If
        End Sub
#End Region


    End Class
End Namespace
