' Keeps one process-wide registry of scenes keyed by the lower-cased scene name, so adding,
' looking up, removing and renaming scenes ignore letter case. The single manager is created
' lazily under a lock by Instance, and Dispose clears it after disposing every registered scene,
' so a later Instance call starts with an empty registry. It also builds Assimp import contexts
' that share one fixed set of import settings.
Imports ValdeNor.Scene

Namespace Scene
Public Class TZSceneManager
    Implements IDisposable

#Region "DECLARATION"
    ''' <summary>
    ''' Holds the singleton. It is Nothing until the first Instance call and again after Dispose.
    ''' </summary>
    Private Shared _TZSceneManager As TZSceneManager
    Private ReadOnly Manager As Manager.TZManager = ValdeNor.Manager.TZManager.Instance()
    ''' <summary>
    ''' Keys are always Scene.Name.ToLower(). For example, "Level1" and "LEVEL1" both map to
    ''' "level1", so the second one added is refused.
    ''' </summary>
    Private mList_Scene As New Dictionary(Of String, TZScene)
    Private Shared ReadOnly mylock As New Object

    ''' <summary>
    ''' The lock keeps two threads from both seeing Nothing and each creating a manager.
    ''' </summary>
    Public Shared Function Instance() As TZSceneManager
        SyncLock mylock
            If _TZSceneManager Is Nothing Then
                _TZSceneManager = New TZSceneManager()
            End If
            Return _TZSceneManager
        End SyncLock
    End Function
    ''' <summary>
    ''' Only reports whether the singleton exists. Unlike Instance, it never creates one.
    ''' </summary>
    Public Shared Function IsInstanced() As Boolean
        If _TZSceneManager Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Private, so the only way to get a manager is through Instance.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region

#Region "LOADING / SAVING"
    ''' <summary>
    ''' Each call returns a new context that the caller owns. -1 lets Assimp pick the thread count,
    ''' 66 is the smoothing angle in degrees for generated normals, lines and points are dropped by
    ''' the primitive-type sort, and each vertex keeps at most 4 bone weights.
    ''' </summary>
    Friend Function Create_AssimpImporter() As Assimp.AssimpContext
        Dim myAssimp As New Assimp.AssimpContext

        myAssimp.SetConfig(New Assimp.Configs.MultithreadingConfig(-1)) 'auto threads
        myAssimp.SetConfig(New Assimp.Configs.NormalSmoothingAngleConfig(66))
        myAssimp.SetConfig(New Assimp.Configs.SortByPrimitiveTypeConfig(Assimp.PrimitiveType.Line Or Assimp.PrimitiveType.Point))
        myAssimp.SetConfig(New Assimp.Configs.NoSkeletonMeshesConfig(True))
        myAssimp.SetConfig(New Assimp.Configs.FBXImportCamerasConfig(False))

        myAssimp.SetConfig(New Assimp.Configs.VertexBoneWeightLimitConfig(4))

        myAssimp.SetConfig(New Assimp.Configs.FBXStrictModeConfig(False))
        myAssimp.SetConfig(New Assimp.Configs.FBXPreservePivotsConfig(True))
        ' Runs on every call, once for each context created.
        Manager.mLog.AddAssimpLog()
        Return myAssimp
    End Function
#End Region

#Region "SCENE MANAGING"
    ''' <summary>
    ''' A name clash is logged as an error rather than thrown, and the scene already registered
    ''' under that name is kept.
    ''' </summary>
    Friend Sub Add(ByVal Scene As TZScene)
        If mList_Scene.ContainsKey(Scene.Name.ToLower()) Then
            Manager.mLog.Write("SCENE MANAGER: Can't create scene '" & Scene.Name & "' because a scene have already this name.", eLogState.Error)
        Else
            mList_Scene.Add(Scene.Name.ToLower(), Scene)
        End If
    End Sub
    Friend Sub Remove(ByVal Scene As TZScene)
        ' Only this scene's own entry is removed, not another scene registered under its name.
        If mList_Scene.ContainsKey(Scene.Name.ToLower()) AndAlso mList_Scene(Scene.Name.ToLower()) Is Scene Then
            mList_Scene.Remove(Scene.Name.ToLower())
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for an unknown name. Name itself must not be Nothing, because ToLower is
    ''' called on it.
    ''' </summary>
    Public Function Get_Scene(ByVal Name As String) As TZScene
        If mList_Scene.ContainsKey(Name.ToLower()) = False Then
            Return Nothing
        End If
        Return mList_Scene(Name.ToLower())
    End Function

    Friend Sub Free_Shadow()
        For Each k In mList_Scene.Keys
            mList_Scene(k).Free_Shadow()
        Next
    End Sub
    ''' <summary>
    ''' An unknown old name does nothing and logs nothing. A rename that changes only letter case
    ''' gives equal keys, so it is refused with the error below.
    ''' </summary>
    Public Sub Rename(ByVal Name As String, ByVal NewName As String)
        Dim Key As String = Name.ToLower()
        Dim NewKey As String = NewName.ToLower()
        If mList_Scene.ContainsKey(Key) Then
            If mList_Scene.ContainsKey(NewKey) Then
                Manager.mLog.Write("SCENE MANAGER: Can't rename scene '" & NewName & "' because a scene already has this name.", eLogState.Error)
            Else
                ' The old key is removed before the scene renames itself, and the scene is then
                ' stored under the new key, so it is never listed under both names.
                Dim extracted = mList_Scene(Key)
                mList_Scene.Remove(Key)
                extracted.Rename(NewName)
                mList_Scene.Add(NewKey, extracted)
            End If
        End If
    End Sub
#End Region

#Region "DISPOSE"
    ''' <summary>
    ''' Disposes each registered scene and clears its value. The singleton field is reset even when
    ''' disposing is False.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            For i As Integer = 0 To mList_Scene.Count - 1
                Dim key = mList_Scene.Keys(i)
                If String.IsNullOrEmpty(key) = False Then
                    mList_Scene(key).Dispose()
                    mList_Scene(key) = Nothing
                End If
            Next
        End If
        _TZSceneManager = Nothing
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
