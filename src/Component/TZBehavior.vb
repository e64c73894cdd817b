' Defines an abstract component base and a behavior subclass that run per-frame logic for scene
' actors. TZComponent holds the name, type, owning actor, manager reference, load and started
' flags, and a geometry box. It guards load and unload with a lock so only one thread performs
' each transition: the caller claims it with Waiting_For_Load or Waiting_For_UnLoad, then releases
' it with Load_Done or Unload_Done. TZBehavior hooks into the loop. The first enabled Updating
' call loads the behavior if needed and calls Start once, and later calls run Update. Disposing
' calls Destroy and then Unload.
Imports System.Runtime.CompilerServices
Imports ValdeNor.Manager

Namespace Component

	Public MustInherit Class TZBehavior
		Inherits TZComponent

#Region "CONSTRUCTEUR"

		Sub New(Name As String)

			MyBase.New(Name, eComponentType.Behavior)

			Manager.mLog.Write("NEW CLASS: BEHAVIOR: " & Name, eLogState.Creation)

		End Sub
		Public Overrides Function Clone() As TZComponent

			' MemberwiseClone is shallow, so the copy shares the actor, manager and tag with the
			' source. Clearing mStarted makes the copy run Start on its own first Updating, while
			' mLoaded is copied unchanged.
			Dim comp As TZBehavior = DirectCast(Me.MemberwiseClone, TZBehavior)

			comp.mStarted = False
			Return comp

		End Function

#End Region

#Region "CONTROLE DE LA BOUCLE"
		Public Overrides Sub Load()
			' Waiting_For_Load returns False once loaded, so the geometry is reset and seeded with
			' the origin only on the first load.
			If Waiting_For_Load() Then
				Geometry_Reset()
				Geometry_Analyze(Vector3.Zero)
				Load_Done()
			End If
		End Sub
		Public Overrides Sub Unload()
			If Waiting_For_UnLoad() Then

				' Destroy runs before Unload_Done, so subclass cleanup still sees Loaded as True.
				Destroy()
				Manager.mLog.Write("UNLOAD BEHAVIOR: " & Name, eLogState.Destruction)
				Unload_Done()

			End If
		End Sub
		Public Overridable Sub Start()

		End Sub
		Public Overridable Sub Update()

		End Sub
		Public Overridable Sub Update_Render()

		End Sub
		Friend Overrides Sub Rendering()

			If mEnable = False Then Return
			Return

		End Sub
		Friend Overrides Sub Starting()

			If mEnable = False Then Return
			' Load has no effect if the component is already loaded, because Waiting_For_Load then
			' returns False.
			If Loaded = False Then Load()
			' mStarted limits Start to one call until Unload_Done or Clone clears it.
			If mStarted = False Then

				Start()
				mStarted = True
			End If

		End Sub
		Friend Overrides Sub Updating()

			If mEnable = False OrElse mManager.mEngine.Behavior_Enable = False Then Return
			' The first enabled call only starts the behavior, and Update first runs on the
			' following call. For example, on frame 1 Start runs and on frame 2 Update runs.
			If mStarted = False Then
				Starting()
				Return
			End If

			Update()

		End Sub
		Friend Overrides Sub Updating_Render()

			' Update_Render does not check mStarted, so it can run before Start has been called.
			If mEnable = False OrElse mManager.mEngine.Behavior_Enable = False Then Return

			Update_Render()

		End Sub

#End Region

#Region "PROPRIETES"
		''' <summary>
		''' Behaviors are enabled from construction, and disabling one skips Starting, Updating and
		''' Updating_Render.
		''' </summary>
		Private mEnable As Boolean = True
		Public Property Enable As Boolean
			Get
				Return mEnable
			End Get
			Set(ByVal value As Boolean)
				mEnable = value
			End Set
		End Property


		Public ReadOnly Property Manager As ValdeNor.Manager.TZManager
			Get
				Return mManager
			End Get
		End Property
		Public ReadOnly Property Engine As TZEngine
			Get
				Return mManager.mEngine
			End Get
		End Property
		Public ReadOnly Property Input As TZInput
			Get
				Return mManager.mInput
			End Get
		End Property
		Public ReadOnly Property Lines As ValdeNor.Line.TZLineRender
			Get
				Return mManager.mLines
			End Get
		End Property
		Public ReadOnly Property Scenes As ValdeNor.Scene.TZSceneManager
			Get
				Return mManager.mScenes
			End Get
		End Property
		Public ReadOnly Property Scene As ValdeNor.Scene.TZScene
			Get
				' Scene is read through the owning actor, and mActor stays Nothing until NewActor
				' sets it.
				Return mActor.mCurrentScene
			End Get
		End Property
		Public ReadOnly Property Log As ValdeNor.Debug.Log
			Get
				Return mManager.mLog
			End Get
		End Property
		Public ReadOnly Property Textures As ValdeNor.Texture.TZTextureManager
			Get
				Return mManager.mTextures
			End Get
		End Property
#End Region


#Region "DIPOSE"
		' IDisposable
		Protected Overrides Sub Dispose(disposing As Boolean)
			' With disposing False nothing is released.
			If disposing Then
				Destroy()
				Unload()
			End If

		End Sub

		Public MustOverride Sub Destroy()
#End Region

	End Class

	<DebuggerDisplay("Name: {Name} , Actor: {Actor.Name} , Loaded: {Loaded}")>
	Public MustInherit Class TZComponent
		Implements IDisposable

		Friend mLoaded As Boolean
		Friend mOnLoad As Boolean
		Private ReadOnly mLoadLock As New Object
		Friend mQueryLoad As Boolean
		Friend mActor As ValdeNor.Scene.TZActor 'Acteur associé au composant
		Friend mComponentType As eComponentType
#Region "CONSTRUCTEUR"

		Public Sub New(name As String, NodeType As eComponentType)

			mName = name
			mComponentType = NodeType

		End Sub
		Friend Sub NewActor(ParentActor As ValdeNor.Scene.TZActor)

			mActor = ParentActor

		End Sub
		Public ReadOnly Property ComponentType As eComponentType
			Get
				Return mComponentType
			End Get
		End Property

#End Region
#Region "CONTROLE DE BOUCLE"
		Private mName As String
		''' <summary>
		''' The field initializer captures the manager singleton when each component is constructed.
		''' </summary>
		Friend mManager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance 'gestionnaire parent auquel appartient le composant


		Public MustOverride Sub Load()
		Friend MustOverride Sub Rendering()
		Friend MustOverride Sub Starting()
		Friend MustOverride Sub Updating()
		Friend MustOverride Sub Updating_Render()

		Public MustOverride Function Clone() As TZComponent
		Public MustOverride Sub Unload()

#End Region

#Region "PROPRIETES"
		Public ReadOnly Property Loaded As Boolean
			Get
				Return mLoaded
			End Get
		End Property
		Public ReadOnly Property OnLoad As Boolean
			Get
				Return mOnLoad
			End Get
		End Property
		Public ReadOnly Property Name As String
			Get
				Return mName
			End Get
		End Property

		Public Sub Rename(NewName As String)

			mName = NewName

		End Sub
		Friend mStarted As Boolean = False 'Le composant a été lancé

		Public ReadOnly Property Actor As ValdeNor.Scene.TZActor
			Get
				Return mActor
			End Get
		End Property
#End Region

#Region "Load/Unload Synchronisation"

		''' <summary>
		''' Check if we can load. Change loading state to avoid other thread to load
		''' </summary>
		''' <returns></returns>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Friend Function Waiting_For_Load() As Boolean

			'wait until other thread job is complete
			Do
				' While another thread holds the load or unload state, this loop yields and
				' retries. Once the state is free, it claims it by setting mOnLoad, so the caller
				' must finish with Load_Done or Unload_Done or every other caller keeps spinning.
				SyncLock mLoadLock
					If mOnLoad = False Then
						'return false if is the current object is already loaded
						If mLoaded Then Return False

						'Set loading mode
						mOnLoad = True

						'return true
						Return True
					End If
				End SyncLock
				Threading.Thread.Yield()
			Loop
		End Function

		''' <summary>
		''' Check if we can Unload. Change loading state to avoid other thread to load
		''' </summary>
		''' <returns></returns>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Friend Function Waiting_For_UnLoad() As Boolean

			'wait until other thread job is complete
			Do
				' The rule is the same as for loading, except that a component that is not loaded
				' returns False, so unloading twice runs the unload work only once.
				SyncLock mLoadLock
					If mOnLoad = False Then
						'return false if is the current object is not loaded
						If mLoaded = False Then Return False

						'Set loading mode
						mOnLoad = True

						'return true
						Return True
					End If
				End SyncLock
				Threading.Thread.Yield()
			Loop
		End Function
		''' <summary>
		''' Set loading mode to false and loaded state to true
		''' </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Friend Sub Load_Done()
			mOnLoad = False
			mLoaded = True
		End Sub
		''' <summary>
		''' Set loading mode to false and loaded state to false
		''' </summary>
		<MethodImpl(MethodImplOptions.AggressiveInlining)>
		Friend Sub Unload_Done()
			' mStarted is cleared as well, so a behavior that is loaded again runs Start again.
			mOnLoad = False
			mLoaded = False
			mStarted = False
		End Sub
#End Region

#Region "GEOMETRY"
		Friend mGeometry_Cube As ValdeNor.Geometry.Cube
		Friend Sub Geometry_Reset()

			mGeometry_Cube.Reset()

		End Sub
		Friend Sub Geometry_Analyze(Position As Vector3)

			mGeometry_Cube.Analyze(Position)
		End Sub
		Friend Sub Geometry_Analyze(Box As ValdeNor.Geometry.Cube)

			mGeometry_Cube.Analyze(Box)
		End Sub
		Friend ReadOnly Property Geometry_Min As Vector3
			Get
				Return mGeometry_Cube.Min
			End Get
		End Property
		Friend ReadOnly Property Geometry_Max As Vector3
			Get
				Return mGeometry_Cube.Max
			End Get
		End Property


#End Region

#Region "INTERFACE"

		Friend Overridable Sub ComputeBounding()
		End Sub
		Friend Overridable Sub Clean()
		End Sub

		Private _Tag As Object
		Public Property Tag As Object
			Get
				Return _Tag
			End Get
			Set(ByVal value As Object)
				_Tag = value
			End Set
		End Property

#End Region


#Region "DIPOSE"

		' IDisposable
		Protected MustOverride Sub Dispose(disposing As Boolean)

		''' <summary>
		''' The public Dispose forwards to the overridable Dispose(Boolean) with disposing True,
		''' which is the only path that releases anything here.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
		End Sub
#End Region


	End Class

End Namespace
