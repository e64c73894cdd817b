' Holds one scene's top-level actors, its physics world, and its ambient, fog and SSAO settings,
' and drives each frame. Load starts actor loading on a manager thread. Each Process call does
' nothing until every actor reports Loaded. On the first call after that it sorts the actors,
' builds the visible-index list, makes itself the engine's current scene, registers physics bodies
' and starts physics. From then on each frame steps physics, resolves the camera, checks actor
' visibility in parallel, renders visible actors (with optional picking), and runs the mesh,
' shadow and light passes; Render then composites lighting. BEPU collision callbacks are turned
' into scene events carrying the actors stored in each collidable's Tag.
Imports BEPUphysics.CollisionTests
Imports BEPUphysics.NarrowPhaseSystems.Pairs
Imports BEPUutilities
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports ValdeNor.Physic
Imports ValdeNor.Tool

Namespace Scene
    <System.Diagnostics.DebuggerDisplay("Name: {Name} , Started: {Started} ,Camera: {mCameraActor_Main.Name}")>
    Public Class TZScene
        Implements IDisposable

#Region "Event"

        ''' <summary>
        ''' Each collision event is raised by the matching BEPU_* handler below, with both actors
        ''' taken from the collidables' Tag values.
        ''' </summary>
        Public Event OnInitialCollisionDetected(ByVal Sender As TZActor, ByVal Other As TZActor)
        Public Event CollisionEnded(ByVal Sender As TZActor, ByVal Other As TZActor)
        Public Event CollisionEnding(ByVal Sender As TZActor, ByVal Other As TZActor)
        ''' <summary>
        ''' The contact arrives already converted to Struct_ContactData by FromBEPU.
        ''' </summary>
        Public Event ContactCreated(ByVal Sender As TZActor, ByVal Other As TZActor, ByVal Contact As TZPhysic.Struct_ContactData)
        Public Event ContactRemoved(ByVal Sender As TZActor, ByVal Other As TZActor, ByVal Contact As TZPhysic.Struct_ContactData)
        Public Event DetectingInitialCollision(ByVal Sender As TZActor, ByVal Other As TZActor)
        Public Event PairTouched(ByVal Sender As TZActor, ByVal Other As TZActor)
        Public Event PairTouching(ByVal Sender As TZActor, ByVal Other As TZActor)

#End Region

#Region "Declarations"

        ''' <summary>
        ''' The manager singleton is captured once and gives access to the log, the light and shadow
        ''' engines, batches, sprites and the list of scenes.
        ''' </summary>
        Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance()

        Private mName As String
        ''' <summary>
        ''' Top-level actors only; children are reached by recursing through each actor. Guarded by
        ''' mLockActors. Positions in this list are stored in mList_VisibleActor and mCamera_ID, so
        ''' its order must stay fixed within a frame.
        ''' </summary>
        Private mList_Actor As List(Of TZActor)
        ''' <summary>
        ''' Indices into mList_Actor of the actors that pass the visibility check this frame, filled
        ''' from parallel workers with Add_Threaded. It stays Nothing until the scene first starts
        ''' in Process.
        ''' </summary>
        Private mList_VisibleActor As TZArraySafe(Of Integer)
        ''' <summary>
        ''' Fixed table of 1024 light slots; mVisibleLightCount says how many are in use. Both are
        ''' reset each Process and passed to every actor's visibility check, then to the shadow and
        ''' light engines.
        ''' </summary>
        Friend mList_VisibleLight(1023) As Component.TZLight
        Friend mVisibleLightCount As Integer = 0
        Private mVisibleActorCount As Integer = 0
        Private mPhysic As TZPhysic
        Private mStarted As Boolean = False
        ''' <summary>
        ''' Loop counters are kept as fields and several methods share the same one, so a method
        ''' must not call another that uses the same counter while its own loop is running.
        ''' </summary>
        Private mInc_I As Integer
        Private mInc_J As Integer
        Private mInc_K As Integer
        Private mInc_L As Integer
        ''' <summary>
        ''' Update_Light_Property reads slot 0 as Up, 1 as Middle and 2 as Down; the default indexer
        ''' uses the eAmbient value itself as the slot.
        ''' </summary>
        Private mAmbientColor(2) As Color
        Private mfogEnable As Boolean
        ''' <summary>
        ''' Fog range vectors, defaulting to (0,0,0) through (0,0,100); they are only pushed to the
        ''' light engine while fog is enabled.
        ''' </summary>
        Private mFogStart As Vector3
        Private mFogEnd As Vector3
        Private mFogColor As Color

        Private mThreadusingResource As Integer

        ''' <summary>
        ''' Set by Process when a mesh pass ran this frame. Render composites lighting only when it
        ''' is True, so Render reflects the most recent Process call.
        ''' </summary>
        Private mRenderMeshs As Boolean = False

        Private mSkyBox As Graphics.TZSkyBox

        Private mLockActors As New Object
        Private mLockVisible As New Object
        ''' <summary>
        ''' One-frame request set by Shadows_ForceUpdate; Process forces the moving detector only
        ''' around the visibility pass, then clears this flag.
        ''' </summary>
        Private mShadowsForceUpdate As Boolean

        Private mIsRendering As Boolean = False

        ''' <summary>
        ''' Camera resolution state: while mCameraFound is False, Search_Camera scans the actors;
        ''' once it is True and mCamera_ID is -1, Search_CameraID looks up the index by name.
        ''' mCamera_ID is a position in mList_Actor.
        ''' </summary>
        Private mCameraFound As Boolean

        Private mCamera_ID As Integer = -1
        ''' <summary>
        ''' Camera handed to every actor's visibility check. It is assigned only when the camera
        ''' actor is visible in Update_Camera, so it stays Nothing until then.
        ''' </summary>
        Private mCamera_Checking As Component.TZCamera

        ''' <summary>
        ''' Cached range partitioner over actor indices, rebuilt whenever mPartitionerRange differs
        ''' from the actor count.
        ''' </summary>
        Private mRangePartitioner As OrderablePartitioner(Of Tuple(Of Integer, Integer))
        Private mPartitionerRange As Integer = -1


        Private mCurrentActorID As Integer
        ''' <summary>
        ''' Main camera component; Search_CameraID matches components against its Name.
        ''' </summary>
        Friend mCameraActor_Main As Component.TZCamera

#End Region

#Region "Picking"

        ''' <summary>
        ''' Picking handshake: mPicking_done is True while no request is pending. Picking sets it
        ''' False and raises mDoPicking; the next Process fills and sorts the results and sets it
        ''' True again. The caller then sets Picking_Treated to clear the results.
        ''' </summary>
        Private mPicking_done As Boolean = True
        Private mPicking_treated As Boolean = False

        Private mMouseX As Integer
        Private mMouseY As Integer
        Private mDoPicking As Boolean = False
        Private mPickingMode As ePickingMode = ePickingMode.SubMesh
        Private mPicking_Result As List(Of TZGlobal.Vertices.PickingResult)

#End Region

#Region "Option scene"

        ''' <summary>
        ''' True runs the visibility pass as Parallel.ForEach over index ranges; False runs
        ''' Parallel.For with one call per index.
        ''' </summary>
        Public Property Use_Partitioner As Boolean = False
        Public Property Bloom_Enable As Boolean
        ''' <summary>
        ''' Depth_Enable selects the depth-stencil state for the mesh pass; Depth_Enable_GBuffer is
        ''' passed to LightEngine.Render_Begin.
        ''' </summary>
        Public Property Depth_Enable As Boolean = True
        Public Property Depth_Enable_GBuffer As Boolean = True
        ''' <summary>
        ''' SSAO values start as copies of the light engine's current settings and are written back
        ''' each frame, so every scene keeps its own SSAO values in the shared engine.
        ''' </summary>
        Public Property SSAO_Radius As Single
        Public Property SSAO_Scale As Single
        Public Property SSAO_Bias As Single
        Public Property SSAO_Intensity As Single
        Public Property SSAO_Distance As Single
        Public Property SSAO_Enable As Boolean

        Public Property Lighting As Boolean = True

#End Region

#Region "Construct"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub New(ByVal Name As String)
            mName = Name

            Manager.mLog.Write("NEW CLASS: SCENE (" & Name & ")", eLogState.Creation)

            mList_Actor = New List(Of TZActor)()

            mPhysic = New TZPhysic("PHYSIC_" & Name)

            mAmbientColor(0) = Color.Black
            mAmbientColor(1) = Color.Black
            mAmbientColor(2) = Color.Black

            mfogEnable = False

            mFogColor = Color.White
            mFogStart = New Vector3(0, 0, 0)
            mFogEnd = New Vector3(0, 0, 100)

            SSAO_Bias = Manager.LightEngine.SSAO.Bias
            SSAO_Distance = Manager.LightEngine.SSAO.Distance
            SSAO_Intensity = Manager.LightEngine.SSAO.Intensity
            SSAO_Radius = Manager.LightEngine.SSAO.Radius
            SSAO_Scale = Manager.LightEngine.SSAO.Scale

            ' The scene registers itself with the manager; Dispose removes it.
            Manager.mScenes.Add(Me)

        End Sub

#End Region

#Region "Add\Remove"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Add(ByVal Actor As TZActor)

            SyncLock mLockActors

                If mList_Actor.Contains(Actor) = False Then
                    mList_Actor.Add(Actor)

                    ' Before the start, Process sorts once; after it, each insertion re-sorts so
                    ' the indices used by visibility and camera lookup follow the same order.
                    If mStarted Then

                        mList_Actor.Sort()

                    End If

                End If

            End SyncLock

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Remove(ByVal Actor As TZActor)

            SyncLock mLockActors

                If mList_Actor.Contains(Actor) Then
                    mList_Actor.Remove(Actor)

                    Remove_Physic_Body(Actor)

                    ' An actor that is also a child is detached from its parent.
                    If Actor.Parent IsNot Nothing Then

                        Actor.Parent.Remove_Child(Actor)

                    End If

                End If

            End SyncLock

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Restart()

            mPhysic.Dispose()
            mPhysic = Nothing
            mPhysic = New TZPhysic("PHYSIC_" & Name)

            ' The visible list is Nothing when the scene has never started, so it is guarded here.
            If mList_VisibleActor IsNot Nothing Then mList_VisibleActor.Clear()
            ' ReDim drops every stored light reference and allocates a fresh table of 1024 slots.
            ReDim mList_VisibleLight(1023)
            mVisibleLightCount = 0
            mVisibleActorCount = 0
            mStarted = False

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Remove_All()

            SyncLock mLockActors
                For mInc_K = 0 To mList_Actor.Count - 1
                    mList_Actor.Item(mInc_K).Clear()
                Next

                mPhysic.Dispose()
                mPhysic = Nothing
                mPhysic = New TZPhysic("PHYSIC_" & Name)

                mList_Actor.Clear()

            End SyncLock

            If mList_VisibleActor IsNot Nothing Then mList_VisibleActor.Clear()
            ReDim mList_VisibleLight(1023)
            mVisibleLightCount = 0
            mVisibleActorCount = 0
            mStarted = False

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Free_Shadow()

            SyncLock mLockActors
                For mInc_K = 0 To mList_Actor.Count - 1
                    mList_Actor.Item(mInc_K).Free_Shadow()
                Next
            End SyncLock

        End Sub

        ''' <summary>
        ''' Takes effect on the next Process call only, for a single frame.
        ''' </summary>
        Public Sub Shadows_ForceUpdate()
            mShadowsForceUpdate = True
        End Sub

#End Region

#Region "Rename"

        ''' <summary>
        ''' Only the stored name changes; the physics world keeps the name it was created with.
        ''' </summary>
        Friend Sub Rename(ByVal NewName As String)

            mName = NewName

        End Sub

#End Region

#Region "Find Actor"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Function Actors_Have_Component(ByVal Component_Name As String) As List(Of TZActor)
            Dim pTmp As List(Of TZActor) = New List(Of TZActor)

            SyncLock mLockActors
                For mInc_L = 0 To mList_Actor.Count - 1

                    Get_HaveComponent(Component_Name, mList_Actor(mInc_L), pTmp)

                Next
            End SyncLock

            Return pTmp

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Get_HaveComponent(ByVal Component_Name As String, ByVal Actor As TZActor, ByRef Result As List(Of TZActor))
            Dim pChilds As List(Of TZActor)

            If Actor.HaveComponent(Component_Name) Then

                Result.Add(Actor)

            End If

            pChilds = Actor.Get_Childs()

            For J = 0 To Actor.Child_Count - 1

                Get_HaveComponent(Component_Name, pChilds(J), Result)

            Next

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Function Get_Actor(ByVal Name As String) As TZActor
            SyncLock mLockActors
                Dim pR As List(Of TZActor)

                pR = mList_Actor.FindAll(Function(p) p.Name = Name)

                If pR IsNot Nothing AndAlso pR.Count > 0 Then

                    Return pR(0)

                Else
                    Dim pResult As TZActor = Nothing

                    For I = 0 To mList_Actor.Count - 1

                        If mList_Actor(I).Child_Count > 0 Then
                            pResult = Search_Actor(Name, mList_Actor(I))

                            If pResult IsNot Nothing Then

                                Exit For

                            End If
                        End If

                    Next

                    Return pResult

                End If
            End SyncLock
        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Function Search_Actor(ByVal Name As String, ByVal Actor As TZActor) As TZActor
            Dim pResult As TZActor

            If Actor.Name = Name Then

                Return Actor

            Else
                pResult = Nothing

                For I = 0 To Actor.Child_Count - 1

                    pResult = Search_Actor(Name, Actor.Get_Child(I))

                    If pResult IsNot Nothing Then

                        Return pResult

                    End If

                Next

                Return pResult
            End If

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Function Get_Actors() As List(Of TZActor)

            SyncLock mLockActors

                Return mList_Actor

            End SyncLock

        End Function

#End Region

#Region "SkyBox"

        ''' <summary>
        ''' Nothing is accepted here; SkyBox_Enable then reads False and ignores writes.
        ''' </summary>
        Public Sub Set_SkyBox(ByVal Sky As Graphics.TZSkyBox)

            mSkyBox = Sky

        End Sub

        Public Property SkyBox_Enable As Boolean
            Get
                If mSkyBox Is Nothing Then

                    Return False

                Else

                    Return mSkyBox.Enable

                End If


            End Get

            Set(value As Boolean)

                If mSkyBox IsNot Nothing Then

                    mSkyBox.Enable = value

                End If

            End Set

        End Property

#End Region

#Region "Load"

        ''' <summary>
        ''' Queues Load_Actor on a manager thread and returns at once; Process polls each actor's
        ''' Loaded flag every frame until all are True.
        ''' </summary>
        Public Sub Load()

            Manager.mLog.Write("SCENE: Loading...", eLogState.Information)

            Manager.Threads.Add(AddressOf Load_Actor, Nothing, False, False)

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Load_Actor(ByVal Arg As Object)

            SyncLock mLockActors

                For mInc_I = 0 To mList_Actor.Count - 1

                    mList_Actor.Item(mInc_I).mCurrentScene = Me

                    mList_Actor.Item(mInc_I).Load()

                Next

            End SyncLock

        End Sub

#End Region

#Region "BEPU Collisions"

        ''' <summary>
        ''' Tag values are converted to TZActor, so collidables wired to these handlers must carry
        ''' their owning actor in Tag.
        ''' </summary>
        Friend Sub BEPU_OnInitialCollisionDetected(ByVal sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, ByVal other As BEPUphysics.BroadPhaseEntries.Collidable, ByVal pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent OnInitialCollisionDetected(sender.Tag, other.Tag)
        End Sub

        Friend Sub BEPU_CollisionEnded(ByVal sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, ByVal other As BEPUphysics.BroadPhaseEntries.Collidable, ByVal pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent CollisionEnded(sender.Tag, other.Tag)
        End Sub

        Friend Sub BEPU_CollisionEnding(ByVal sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, ByVal other As BEPUphysics.BroadPhaseEntries.Collidable, ByVal pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent CollisionEnding(sender.Tag, other.Tag)
        End Sub

        ''' <summary>
        ''' The BEPU contact is copied into the scene's own contact structure before the event is
        ''' raised.
        ''' </summary>
        Friend Sub BEPU_ContactCreated(ByVal sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, ByVal other As BEPUphysics.BroadPhaseEntries.Collidable, ByVal pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler, ByVal contact As BEPUphysics.CollisionTests.ContactData)
            Dim pContact As TZPhysic.Struct_ContactData

            pContact.FromBEPU(contact)
            RaiseEvent ContactCreated(sender.Tag, other.Tag, pContact)
        End Sub

        Friend Sub BEPU_ContactRemoved(ByVal sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, ByVal other As BEPUphysics.BroadPhaseEntries.Collidable, ByVal pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler, ByVal contact As BEPUphysics.CollisionTests.ContactData)
            Dim pContact As TZPhysic.Struct_ContactData

            pContact.FromBEPU(contact)
            RaiseEvent ContactRemoved(sender.Tag, other.Tag, pContact)
        End Sub

        Friend Sub BEPU_DetectingInitialCollision(sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, other As BEPUphysics.BroadPhaseEntries.Collidable, pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent DetectingInitialCollision(sender.Tag, other.Tag)
        End Sub

        Friend Sub BEPU_PairTouched(sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, other As BEPUphysics.BroadPhaseEntries.Collidable, pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent PairTouched(sender.Tag, other.Tag)
        End Sub

        Friend Sub BEPU_PairTouching(sender As BEPUphysics.BroadPhaseEntries.MobileCollidables.EntityCollidable, other As BEPUphysics.BroadPhaseEntries.Collidable, pair As BEPUphysics.NarrowPhaseSystems.Pairs.CollidablePairHandler)
            RaiseEvent PairTouching(sender.Tag, other.Tag)
        End Sub

#End Region

#Region "Physic"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Load_Physic()

            Manager.mLog.Write("SCENE: Loading Physics...", eLogState.Information)

            SyncLock mLockActors
                For mInc_K = 0 To mList_Actor.Count - 1

                    Add_Physic_Body(mList_Actor.Item(mInc_K))

                Next
            End SyncLock

            If mPhysic.mBodyCount > 0 Then

                Manager.mLog.Write("SCENE: ...Physics loaded ! (" & mPhysic.mBodyCount & "  bodies)", eLogState.Success)

            Else
                Manager.mLog.Write("SCENE: ...Physics: nothing to load.", eLogState.Information)
            End If

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Unload_Physic()

            SyncLock mLockActors
                For mInc_K = 0 To mList_Actor.Count - 1

                    Remove_Physic_Body(mList_Actor.Item(mInc_K))

                Next
            End SyncLock

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Remove_Physic_Body(ByRef Actor As TZActor)

            With Actor

                For Each Body As Component.TZPhysicBody In .Get_Components(Of Component.TZPhysicBody)()
                    mPhysic.Remove(Body)
                Next

            End With

            For J = 0 To Actor.Child_Count - 1

                Remove_Physic_Body(Actor.Get_Child(J))

            Next

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Add_Physic_Body(ByRef Actor As TZActor)

            With Actor

                For Each Body As Component.TZPhysicBody In .Get_Components(Of Component.TZPhysicBody)()
                    mPhysic.Add(Body)
                Next

            End With

            For J = 0 To Actor.Child_Count - 1

                Add_Physic_Body(Actor.Get_Child(J))

            Next

        End Sub

#End Region

#Region "Process"

        ''' <summary>
        ''' Busy-waits with Thread.Yield while mIsRendering is True; it returns at once when it is
        ''' False.
        ''' </summary>
        Private Sub WaitRendering()

            While mIsRendering
                Threading.Thread.Yield()
            End While

        End Sub

        ''' <summary>
        ''' Returns True at once after the start; before it, returns True only when every top-level
        ''' actor reports Loaded, which includes an empty list.
        ''' </summary>
        Public Function Actor_Loaded() As Boolean

            If mStarted = True Then Return True

            SyncLock mLockActors
                For mInc_I = 0 To mList_Actor.Count - 1

                    If mList_Actor.Item(mInc_I).Loaded = False Then

                        Return False

                    End If

                Next
            End SyncLock

            Return True

        End Function

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Process()

            ' Startup block. Each frame, a single unloaded actor ends the whole call, so nothing
            ' updates or renders until every actor is loaded.
            If mStarted = False Then

                SyncLock mLockActors
                    For mInc_I = 0 To mList_Actor.Count - 1

                        'Wait until all are loaded:
                        If mList_Actor.Item(mInc_I).Loaded = False Then

                            Exit Sub

                        End If

                    Next

                    ' mStarted is set and the list sorted inside the lock, so the indices stored
                    ' from here on match the sorted order.
                    mStarted = True

                    mList_Actor.Sort()
                    mList_VisibleActor = New TZArraySafe(Of Integer)(100, 8)
                End SyncLock

                ' The engine now treats this scene as current.
                Manager.mEngine.mCurrent_Scene = Me

                Unload_Physic()
                Load_Physic()

                SyncLock mLockActors
                    For mInc_I = 0 To mList_Actor.Count - 1
                        ' Clean_Component runs on each actor after its bodies are registered.
                        mList_Actor.Item(mInc_I).Clean_Component()
                    Next
                End SyncLock

                ' Physics is started once, before the first per-frame Update below.
                mPhysic.Start()

                Manager.mLog.Write("SCENE: '" & Name & "' Loaded!", eLogState.Success)

            End If

            ' Per-frame work begins here: physics is stepped before the visibility pass, and light
            ' and actor counts are reset so the actor checks refill them.
            mPhysic.Update()

            mVisibleLightCount = 0
            mVisibleActorCount = 0
            mList_VisibleActor.Clear()

            ' The scan runs only until a camera is found. After Set_Camera, only the index lookup
            ' runs, and it repeats every frame until it succeeds.
            If Not mCameraFound Then

                Search_Camera()

            ElseIf mCamera_ID = -1 Then

                Search_CameraID()

            End If

            ' The camera actor is handled first and on this thread, so mCamera_Checking is set
            ' before the parallel checks read it.
            Update_Camera()

            If mShadowsForceUpdate Then
                Manager.mMovingDetector.Update_Force = True
            End If

            If Use_Partitioner = True Then

                ' Example: with 250 actors, Partitioner.Create(0, 250) yields ranges such as (0,
                ' 63), each covering Item1 through Item2 - 1.
                If mPartitionerRange <> mList_Actor.Count Then
                    mRangePartitioner = Nothing
                    mRangePartitioner = Partitioner.Create(0, mList_Actor.Count)
                End If

                Parallel.ForEach(mRangePartitioner, Manager.mEngine.mParallelOption,
                    Sub(range As Tuple(Of Integer, Integer), loopState As ParallelLoopState)
                        For index As Integer = range.Item1 To range.Item2 - 1

                            Visibility_Actor(index)

                        Next

                    End Sub)
            Else

                ' Visibility_Actor is called for every index from 0 to Count - 1; it skips the
                ' camera index, which was already handled.
                Parallel.For(0, mList_Actor.Count, Manager.mEngine.mParallelOption, AddressOf Visibility_Actor)

            End If

            If mShadowsForceUpdate Then
                Manager.mMovingDetector.Update_Force = False
                mShadowsForceUpdate = False
            End If

            ' The sky box is drawn before any actor renders.
            If mSkyBox IsNot Nothing Then mSkyBox.Render()

            ' The count is read once after all parallel workers have finished.
            mVisibleActorCount = mList_VisibleActor.Count

            SyncLock mLockActors
                For mInc_I = 0 To mVisibleActorCount - 1

                    mCurrentActorID = mList_VisibleActor.Item(mInc_I)

                    'mList_VisibleActor.Item(mInc_I) is the original ID of the actor

                    If mCurrentActorID < mList_Actor.Count Then

                        With mList_Actor(mCurrentActorID)

                            ' While a pick is pending, each visible actor appends its hits to
                            ' mPicking_Result before it renders.
                            If mDoPicking Then
                                .Picking(mMouseX, mMouseY, mPickingMode, mPicking_Result)
                            End If

                            .Render()

                        End With

                    End If
                Next
            End SyncLock

            If mDoPicking Then

                ' Hits are ordered nearest first; for example, distances 30 and 12.5 end up as
                ' 12.5, 30.
                mPicking_Result.Sort(Function(x, y) x.Distance.CompareTo(y.Distance))

                ' These three flags complete the handshake; Picking_Done now reports True and the
                ' caller reads Picking_Result.
                mDoPicking = False
                mPicking_done = True
                mPicking_treated = False

            End If

            mRenderMeshs = False

            ' The mesh, shadow and light passes run only when batches or skinned meshes have
            ' something to draw.
            If Manager.Batchs.HaveMeshToRender OrElse Manager.mSkinMeshs.HaveMeshToRender Then

                With Manager

                    mRenderMeshs = True

                    If Depth_Enable = False Then

                        .mStates.Depth_Disable_Stencil_Enable()

                    Else

                        .mStates.StencilDepth_Enable()

                    End If

                    .LightEngine.Render_Begin(.mEngine.mCurrentWindowID, Depth_Enable_GBuffer)

                    ' Wireframe is switched on only around the batch and skinned-mesh draws, then
                    ' switched off again.
                    If .mEngine.Render_Wireframe Then
                        .mStates.Writeframe = True
                    End If

                    .Batchs.Render()
                    .mSkinMeshs.Render()

                    If .mEngine.Render_Wireframe Then
                        .mStates.Writeframe = False
                    End If

                    .LightEngine.Render_End(.mEngine.mCurrentWindowID)

                    ' Shadows are computed after the geometry pass, from this frame's visible
                    ' lights and the whole actor list.
                    .ShadowEngine.Process(mList_VisibleLight, mVisibleLightCount, mList_Actor)

                    ' This scene's ambient, fog, SSAO and lighting settings are pushed just before
                    ' the light engine processes lights, because the engine is shared through the
                    ' manager.
                    Update_Light_Property()

                    .LightEngine.Process(mList_VisibleLight, mVisibleLightCount, .mEngine.mCurrentWindowID)

                End With

            End If

        End Sub

#End Region

#Region "Camera"

        Public ReadOnly Property Started As Boolean
            Get
                Return mStarted
            End Get
        End Property

        ''' <summary>
        ''' Picks the first top-level actor holding a camera component (searched with the True
        ''' flag), skipping the debug camera by GUID when that camera is enabled. The index is set
        ''' directly here, so Search_CameraID is not needed afterward.
        ''' </summary>
        Private Sub Search_Camera()
            SyncLock mLockActors
                For mInc_I = 0 To mList_Actor.Count - 1

                    If mList_Actor(mInc_I).HaveComponent(eComponentType.Camera, True) Then
                        If Manager.mEngine.mCamera_Debug_Enable = False OrElse mList_Actor(mInc_I).GetCamera().mGuid <> Manager.mEngine.mCamera_Debug.mGuid Then
                            mCameraActor_Main = mList_Actor(mInc_I).GetCamera(True)
                            mCameraFound = True
                            mCamera_ID = mInc_I
                            Exit Sub
                        End If
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Finds the first top-level actor holding a camera component whose Name equals the main
        ''' camera's Name. If none matches, mCamera_ID stays -1 and Update_Camera does nothing this
        ''' frame.
        ''' </summary>
        Private Sub Search_CameraID()
            Dim pArray As List(Of Component.TZComponent) = Nothing
            Dim pFound As Boolean = False

            For mInc_I = 0 To mList_Actor.Count - 1

                If mList_Actor(mInc_I).HaveComponent(eComponentType.Camera, True) Then

                    pArray = mList_Actor(mInc_I).Get_ComponentArray(eComponentType.Camera, True)

                    For J = 0 To pArray.Count - 1

                        If pArray(J).Name = mCameraActor_Main.Name Then
                            mCamera_ID = mInc_I
                            pFound = True
                            Exit For
                        End If

                    Next

                    If pFound Then

                        pArray.Clear()
                        pArray = Nothing

                        Exit Sub

                    End If

                End If

            Next
        End Sub

        ''' <summary>
        ''' If no actor with this name is in the scene, the actor must have a camera component; it
        ''' is then loaded on this thread and added. The index is reset to -1 so the next Process
        ''' resolves it by name.
        ''' </summary>
        Public Sub Set_Camera(ByVal CameraActor As TZActor)

            If Get_Actor(CameraActor.Name) Is Nothing Then
                If Not CameraActor.HaveComponent(eComponentType.Camera, True) Then
                    Manager.Log.Write("Can't add CameraActor to scene: Camera not found", eLogState.Error)

                    Exit Sub

                End If

                CameraActor.Load()
                Add(CameraActor)

            End If


            mCameraActor_Main = CameraActor.GetCamera(True)
            mCameraFound = True
            mCamera_ID = -1

        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Update_Camera()

            ' mCamera_ID stays -1 until a camera actor index has been resolved.
            If mCamera_ID < 0 Then Exit Sub

            mList_Actor(mCamera_ID).Start()

            mList_Actor(mCamera_ID).Update(Me)

            If mList_Actor(mCamera_ID).Visible Then

                mList_Actor(mCamera_ID).mIsVisible = True
                mCamera_Checking = mCameraActor_Main
                mList_VisibleActor.Add_Threaded(mCamera_ID)

            End If
        End Sub

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Visibility_Actor(ByVal Index As Integer)

            If Index <> mCamera_ID Then

                With mList_Actor(Index)

                    .Start()

                    .Update(Me)

                    If .Visible Then
                        If .Check_IsVisible_Thread(mList_VisibleLight, mVisibleLightCount, mCamera_Checking) Then

                            mList_VisibleActor.Add_Threaded(Index)

                        End If
                    End If

                End With

            End If

        End Sub

#End Region

#Region "Render"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Render()
            Render(True)
        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Render(ByVal WithSprite As Boolean)
            If mStarted Then

                If mRenderMeshs Then

                    With Manager

                        ' Bloom is set per scene just before lighting because the render graph is
                        ' shared.
                        .mRenderGraph.Bloom_Enable = Bloom_Enable

                        .LightEngine.Lighting(.mEngine.mCurrentWindowID, .ShadowEngine.Texture_Shadow, .ShadowEngine.LightsMatrix, .ShadowEngine.Shadow_Tile_Max, .ShadowEngine.Shadow_Texture_Factor)

                    End With

                End If

            End If
        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Private Sub Update_Light_Property()

            With Manager.LightEngine

                .Ambient(eAmbient.Up) = mAmbientColor(0)
                .Ambient(eAmbient.Middle) = mAmbientColor(1)
                .Ambient(eAmbient.Down) = mAmbientColor(2)

                .Fog_Enable = mfogEnable

                .SSAO_Enable = SSAO_Enable
                .SSAO.Bias = SSAO_Bias
                .SSAO.Distance = SSAO_Distance
                .SSAO.Intensity = SSAO_Intensity
                .SSAO.Radius = SSAO_Radius
                .SSAO.Scale = SSAO_Scale

                If mfogEnable Then

                    .Fog_Start = mFogStart
                    .Fog_End = mFogEnd
                    .Fog_Color = mFogColor

                End If

                .Lightning_Enable = Lighting

            End With

        End Sub

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Render_Sprite()

            Manager.mEngine.mText.RenderText(True, False)
            Manager.mSprites.Render()

        End Sub

#End Region

#Region "Pick"

        <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Picking(ByVal MouseX As Integer, ByVal MouseY As Integer, ByVal Mode As ePickingMode)

            If Manager.mWindows.MouseIsInside = False AndAlso mPicking_done = True Then

                mPicking_done = False

                If mPicking_Result Is Nothing Then
                    mPicking_Result = New List(Of TZGlobal.Vertices.PickingResult)
                End If
                mPicking_Result.Clear()

                mMouseX = MouseX
                mMouseY = MouseY
                mPickingMode = Mode
                mDoPicking = True

            End If

        End Sub

        Public ReadOnly Property Picking_Done As Boolean
            Get
                Return mPicking_done
            End Get
        End Property

        ''' <summary>
        ''' Setting True also clears the results; setting False changes only the flag.
        ''' </summary>
        Public Property Picking_Treated As Boolean
            Get
                Return mPicking_treated
            End Get
            Set(value As Boolean)

                mPicking_treated = value

                If value Then

                    Picking_ClearResult()

                End If

            End Set
        End Property

        ''' <summary>
        ''' Nothing until the first accepted Picking call; afterward it returns the live list that
        ''' Process fills.
        ''' </summary>
        ReadOnly Property Picking_Result As List(Of TZGlobal.Vertices.PickingResult)
            Get
                Return mPicking_Result
            End Get
        End Property

        Public Sub Picking_ClearResult()
            If mPicking_Result IsNot Nothing Then

                mPicking_Result.Clear()

            End If

        End Sub

#End Region

#Region "Physic" 'Public

        Public ReadOnly Property Physic As TZPhysic
            Get
                Return mPhysic
            End Get
        End Property

#End Region

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

#Region "Light"

        ''' <summary>
        ''' Default indexer: the eAmbient value is used directly as the slot in mAmbientColor.
        ''' </summary>
        Default Public Property Light_Ambient_Direction(ByVal AmbientDirection As eAmbient) As Color
            Get
                Return mAmbientColor(AmbientDirection)
            End Get
            Set(value As Color)
                mAmbientColor(AmbientDirection) = value
            End Set
        End Property

        ''' <summary>
        ''' Sets all three ambient bands to the same color.
        ''' </summary>
        Public WriteOnly Property Light_Ambient As Color
            Set
                mAmbientColor(0) = value
                mAmbientColor(1) = value
                mAmbientColor(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Fog settings are stored here and applied to the light engine during Process by
        ''' Update_Light_Property.
        ''' </summary>
        Public Property Fog_Enable As Boolean
            Get
                Return mfogEnable
            End Get
            Set(value As Boolean)
                mfogEnable = value
            End Set
        End Property

        Public Property Fog_Color As Color
            Get
                Return mFogColor
            End Get
            Set(value As Color)
                mFogColor = value
            End Set
        End Property

        Public Property Fog_Start As Vector3
            Get
                Return mFogStart
            End Get
            Set(value As Vector3)
                mFogStart = value
            End Set
        End Property

        Public Property Fog_End As Vector3
            Get
                Return mFogEnd
            End Get
            Set(value As Vector3)
                mFogEnd = value
            End Set
        End Property

#End Region

#Region "Unload"


        ''' <summary>
        ''' Unloads every actor and the sky box but keeps the actors and physics world. With
        ''' mStarted False, the next Process reruns the startup block once every actor reports
        ''' Loaded.
        ''' </summary>
        Public Sub Unload()

            SyncLock mLockActors
                For mInc_I = 0 To mList_Actor.Count - 1
                    mList_Actor(mInc_I).Unload()
                Next
            End SyncLock

            If mSkyBox IsNot Nothing Then

                mSkyBox.Unload()

            End If

            Manager.mLog.Write("SCENE: Unload : '" & Name & "'", eLogState.Information)
            mStarted = False

        End Sub

#End Region

#Region "Dispose"



        ''' <summary>
        ''' When disposing is False nothing is released. Otherwise actors, sky box and physics world
        ''' are disposed, the actor list is emptied, and the scene leaves the manager's scene list.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)

            If disposing Then

                SyncLock mLockActors
                    For mInc_I = 0 To mList_Actor.Count - 1

                        mList_Actor.Item(mInc_I).Dispose()

                    Next
                End SyncLock

                If mSkyBox IsNot Nothing Then

                    mSkyBox.Dispose()

                End If

                Manager.mLog.Write("SCENE: Dispose : '" & Name & "'", eLogState.Information)
                mStarted = False
                mList_Actor.Clear()

                mPhysic.Dispose()

                Manager.mScenes.Remove(Me)

            End If

        End Sub

        ''' <summary>
        ''' Standard IDisposable entry: disposes managed state, then suppresses finalization.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
