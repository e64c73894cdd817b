' A single shared cache that maps path strings to IResource objects, so one path is loaded once
' and shared. Each Load overload holds the mutex, then either returns the cached entry with one
' more reference or creates an object of the requested type, stores it, adds a reference and
' starts its load. Textures load through Manager.Threads, and the other types load before the
' mutex is released. Resources call Remove when released, and Dispose force-releases everything
' and clears the singleton so that Instance builds a new one.
Imports System.Threading
Imports System.Drawing
Imports Assimp
Imports ValdeNor.Component.Type


Namespace Resource
Friend Class TZResourceManager
    Implements IDisposable
    Private Shared _TZResourceManager As TZResourceManager
    Private Shared ReadOnly mylock As New Object
    ''' <summary>
    ''' A VisualBasic Collection is 1-based and its string keys are case-insensitive, so "A.x" and
    ''' "a.x" share one entry.
    ''' </summary>
    Private m_ressources As Collection
    ''' <summary>
    ''' The mutex is named, so any process opening "ResMutex" shares it. A thread that owns it may
    ''' wait on it again, so a Load that nests another Load on the same thread does not block.
    ''' </summary>
    Private mMutexRes As Mutex
    Friend Log_Ressource As Boolean
    Private Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance
    Friend Shared Function Instance() As TZResourceManager
        SyncLock mylock
            If _TZResourceManager Is Nothing Then
                _TZResourceManager = New TZResourceManager
            End If
            Return _TZResourceManager
        End SyncLock
    End Function
    ''' <summary>
    ''' Lets code check for the cache without creating it as a side effect of Instance.
    ''' </summary>
    Public Shared Function IsInstanced() As Boolean
        If _TZResourceManager Is Nothing Then
            Return False
        End If
        Return True
    End Function
    Private Sub New()
        m_ressources = New Collection
        mMutexRes = New Mutex(False, "ResMutex")
    End Sub
    ''' <summary>
    ''' The result comes back through ByRef Res. A null or empty path maps to a placeholder key, so
    ''' callers always get a mesh object.
    ''' </summary>
    Friend Sub Load(ByVal Path As String, ByRef Res As MeshData, ByVal flag As PostProcessSteps)
        mMutexRes.WaitOne()
        If String.IsNullOrEmpty(Path) Then Path = "primitive://missing|1|1|1"

        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            ' A cached entry whose Loaded flag is False (released by its last user) loads again.
            If Res.Loaded = False Then Res.Load()
            Res.Add_Ref()
        Else
            Res = New MeshData With {.Path = Path, .LoadingFlag = flag}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()
            Res.Load()
        End If
        mMutexRes.ReleaseMutex()
    End Sub
    Friend Sub Load(ByVal Path As String, ByRef Res As SkinnedData, ByVal flag As PostProcessSteps)
        mMutexRes.WaitOne()
        ' A key of its own, apart from the mesh placeholder, which is another type in the cache.
        If String.IsNullOrEmpty(Path) Then Path = "primitive://missing_skinned"
        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            If Res.Loaded = False Then Res.Load()
            Res.Add_Ref()
        Else
            Res = New SkinnedData With {.Path = Path, .LoadingFlag = flag}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()
            Res.Load()
        End If
        mMutexRes.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Unlike the mesh overloads, a cached shader is returned as it is and is not loaded again when
    ''' its Loaded flag is False.
    ''' </summary>
    Friend Sub Load(ByVal Path As String, ByRef Res As Shader.Type.HLSL, ByVal Parent As Shader.TZShader, ByVal AutoSearch As Boolean, ByVal DebugSearch As Boolean)
        mMutexRes.WaitOne()
        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            Res.Add_Ref()
        Else
            Res = New Shader.Type.HLSL With {.Path = Path, .Parent = Parent, .AutoSearch = AutoSearch}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()
            Res.mDebugSearh = DebugSearch
            Res.Load()
        End If
        mMutexRes.ReleaseMutex()
    End Sub
    Friend Sub Load(ByVal Path As String, ByRef Res As Texture.Type.Texture)
        mMutexRes.WaitOne()
        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            Res.Add_Ref()
        Else
            Res = New Texture.Type.Texture With {.Path = Path}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()

            ' Loading is queued on a worker thread, so this returns before the texture is ready
            ' and callers must check Loaded.
            Manager.Threads.Add(AddressOf Res.Load, Nothing, False, False)
        End If
        mMutexRes.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' The bitmap and data arguments are used only when the path is new. A cached entry keeps the
    ''' data it was created with.
    ''' </summary>
    Friend Sub Load(ByVal Path As String, ByRef Res As ValdeNor.Texture.Type.Texture, ByRef mybitmap As Bitmap, ByRef myData As Byte(), ByRef myTexelData As Texel(), ByVal myDataFormat As String)
        mMutexRes.WaitOne()
        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            Res.Add_Ref()
        Else
            Res = New Texture.Type.Texture With {.Path = Path, .mbitmap = mybitmap, .mData = myData, .mTexelData = myTexelData, .mDataFormat = myDataFormat}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()

            Manager.Threads.Add(AddressOf Res.Load, Nothing, False, False)
        End If
        mMutexRes.ReleaseMutex()
    End Sub


    Friend Sub Load(ByVal Path As String, ByRef Res As AudioData)
        mMutexRes.WaitOne()
        If m_ressources.Contains(Path) Then
            Res = m_ressources(Path)
            Res.Add_Ref()
        Else
            Res = New AudioData With {.Path = Path}
            m_ressources.Add(Res, Path)
            Res.Add_Ref()
            Res.Load()
        End If
        mMutexRes.ReleaseMutex()
    End Sub
    ''' <summary>
    ''' Removing a path that is not cached does nothing, and the mutex is released on both paths.
    ''' </summary>
    Friend Sub Remove(ByVal Path As String)
        mMutexRes.WaitOne()
        If m_ressources.Contains(Path) = False Then mMutexRes.ReleaseMutex() : Return
        m_ressources.Remove(Path)
        mMutexRes.ReleaseMutex()
    End Sub
    Friend ReadOnly Property Count As Integer
        Get
            Return m_ressources.Count
        End Get
    End Property
    ''' <summary>
    ''' Runs even when the cache is empty, so the mutex and the singleton are always cleared.
    ''' </summary>
    Protected Friend Overridable Sub Dispose(disposing As Boolean)
        If m_ressources.Count > 0 Then
            Dim c As Integer = m_ressources.Count
            For i As Integer = c To 1 Step -1
                ' Release_Force calls Remove, which shrinks this 1-based collection during the
                ' loop; walking from the end, the items not yet released keep their indexes.
                If i <= m_ressources.Count Then
                    With CType(m_ressources(i), IResource)
                        .Release_Force()
                    End With
                End If
            Next
            ' Clearing after the loop drops anything that Release_Force did not remove.
            m_ressources.Clear()
            m_ressources = Nothing
        End If
        mMutexRes.Dispose()
        mMutexRes = Nothing
        _TZResourceManager = Nothing
    End Sub
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
