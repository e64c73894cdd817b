' Base class for cached resources that tracks loading state, counts references and watches its
' source file for edits. A loader calls Loading_Start and proceeds only if it returns True, then
' calls exactly one of Loading_Success, Loading_Error or Loading_Failed, because the start and
' finish calls raise and lower a global counter of loads in progress. Setting Path points a
' FileSystemWatcher at the file, and every watcher event funnels into ChangeDetected, which calls
' the subclass's FileChanged. Release lowers the reference count and, at zero, removes the entry
' from TZResourceManager and disposes it.
Namespace Resource
Friend MustInherit Class IResource
    Implements IDisposable
    Friend Loaded As Boolean
    Friend OnLoad As Boolean
    Friend Load_Failed As Boolean
    Private ReadOnly ResManag As TZResourceManager = TZResourceManager.Instance
    Private ReadOnly mLoadLock As New Object
''' <summary>
''' The spin runs while holding mLoadLock, so other callers block on the lock until the running load
''' clears OnLoad. It returns False when the resource is already loaded or the engine is quitting,
''' and the caller must then skip loading and must not call a finisher.
''' </summary>
Friend Function Loading_Start() As Boolean
        SyncLock mLoadLock
            Do While OnLoad = True
            Loop
            If Loaded = True Then Return False
            If Manager.TZManager.Instance.mEngine.mOnQuit = True Then Return False
            OnLoad = True
            Load_Failed = False
            Manager.TZManager.Instance.Threads.OnLoadRessource += 1
            Return True
        End SyncLock
    End Function
    ''' <summary>
    ''' Loaded is set to True even on failure, so a later Loading_Start returns False instead of
    ''' retrying, and Load_Failed is what tells a failed resource apart from a loaded one.
    ''' </summary>
    Friend Sub Loading_Error()
        Loaded = True
        OnLoad = False
        Load_Failed = True
        Manager.TZManager.Instance.Threads.OnLoadRessource -= 1
    End Sub
    Friend Sub Loading_Failed()
        Loaded = True
        OnLoad = False
        Load_Failed = True
        Manager.TZManager.Instance.Threads.OnLoadRessource -= 1
    End Sub

    Friend Sub Loading_Success()
        Loaded = True
        OnLoad = False
        Load_Failed = False
        Manager.TZManager.Instance.Threads.OnLoadRessource -= 1
    End Sub
    Protected Friend MustOverride Sub FileChanged()
    Protected Friend MustOverride Sub Dispose(disposing As Boolean)
    Private mPath As String
    ''' <summary>
    ''' Add_Ref raises this count once per manager Load, and Release lowers it again.
    ''' </summary>
    Friend m_refCount As Integer
    Friend Sub Add_Ref()
        m_refCount += 1
    End Sub
    Friend Sub Sub_Ref()
        m_refCount -= 1
    End Sub
    Friend Property Path As String
        Get
            Return mPath
        End Get
        Set(value As String)
            mPath = value
            ' Internal resources have no file on disk, so no watcher is set up for them.
            If TZGlobal.Resources.IsInternalRessources(value) Then Return

            ' A path may carry extra fields after '|', and only the first part names the file, so
            ' "C:\m\a.x|2" is watched as "C:\m\a.x".
            Dim s() As String = Strings.Split(mPath, Chr(124))
            Dim spath As String = mPath
            If s.Count > 1 Then spath = s(0)
            If System.IO.File.Exists(spath) = True Then
                ' The file as it is now is no change: reading it raises watcher events too.
                lastRead = System.IO.File.GetLastWriteTime(spath)
                If mFileWatcher Is Nothing Then mFileWatcher = New Global.System.IO.FileSystemWatcher
                With mFileWatcher
                    .NotifyFilter =
                        Global.System.IO.NotifyFilters.LastAccess _
                                            Or Global.System.IO.NotifyFilters.LastWrite _
                                            Or Global.System.IO.NotifyFilters.FileName _
                                            Or Global.System.IO.NotifyFilters.CreationTime
                    ' Path and Filter together limit the watcher to this one file in its
                    ' directory.
                    .Path = IO.Path.GetDirectoryName(spath)
                    .EnableRaisingEvents = True
                    .Filter = IO.Path.GetFileName(spath)
                    .IncludeSubdirectories = False
                    AddEvent()
                End With
            End If
        End Set
    End Property
    Friend mFileWatcher As IO.FileSystemWatcher
    Private lastRead As DateTime = DateTime.MinValue
    Private Sub OnRenamed(ByVal sender As Object, ByVal e As IO.RenamedEventArgs)
        ChangeDetected(e)
    End Sub
    Private Sub Ondeleted(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        ChangeDetected(e)
    End Sub

    Private Sub OnCreated(ByVal sender As Object, ByVal e As IO.FileSystemEventArgs)
        ChangeDetected(e)
    End Sub
    ''' <summary>
    ''' After a watcher error, the handlers are detached and attached again, and raising events is
    ''' switched back on.
    ''' </summary>
    Private Sub OnError(sender As Object, e As IO.ErrorEventArgs)
        System.Threading.Thread.Sleep(1000) 'avoid another exception thrown to arrive.
        RemoveEvent()
        AddEvent()
        mFileWatcher.EnableRaisingEvents = True
    End Sub
    Private Sub OnChanged(ByVal source As Object, ByVal e As IO.FileSystemEventArgs)
        ChangeDetected(e)
    End Sub
    ''' <summary>
    ''' Events are ignored while a load is running, because the resource's own reads can raise them.
    ''' </summary>
    Private Sub ChangeDetected(ByVal e As IO.FileSystemEventArgs)
        If OnLoad = True Then Return
        Dim s() As String = Strings.Split(mPath, Chr(124))
        Dim spath As String = mPath
        If s.Count > 1 Then spath = s(0)
        If e.Name = Global.System.IO.Path.GetFileName(spath) Then
            Dim ct As DateTime = System.IO.File.GetLastWriteTime(spath)
            ' Ticks are 100 ns, so the threshold is 0.05 ms. Repeated events for one write report
            ' the same write time (difference 0) and are dropped, while a later write passes the
            ' check.
            If (ct.Ticks - lastRead.Ticks) > 500 Then

                If e.Name = Global.System.IO.Path.GetFileName(spath) Then
                    Debug.Log.Instance.Write("File " & e.Name & " Changed", eLogState.Warning)
                    'if Effekt is open ,file is locked for write, so, we wait here for it's close
                    Do While TZGlobal.Files.FileIsOpen(spath)
                    Loop
                    FileChanged()
                End If

                ' The time is recorded even when the name check fails, so the same write does not
                ' fire again.
                lastRead = ct
            End If
        End If

    End Sub
    Private Sub AddEvent()
        AddHandler mFileWatcher.Changed, AddressOf OnChanged
        AddHandler mFileWatcher.Error, AddressOf OnError
        AddHandler mFileWatcher.Created, AddressOf OnCreated
        AddHandler mFileWatcher.Deleted, AddressOf Ondeleted
        AddHandler mFileWatcher.Renamed, AddressOf OnRenamed
    End Sub
    Private Sub RemoveEvent()
        RemoveHandler mFileWatcher.Changed, AddressOf OnChanged
        RemoveHandler mFileWatcher.Error, AddressOf OnError
        RemoveHandler mFileWatcher.Created, AddressOf OnCreated
        RemoveHandler mFileWatcher.Deleted, AddressOf Ondeleted
        RemoveHandler mFileWatcher.Renamed, AddressOf OnRenamed
    End Sub
    ''' <summary>
    ''' Returns the count that remains. At zero, the entry is removed from the manager by path
    ''' before it is disposed.
    ''' </summary>
    Friend Function Release() As Integer
        m_refCount -= 1
        If m_refCount = 0 Then
            ResManag.Remove(mPath)
            Dispose()
        End If
        Return m_refCount
    End Function

    ''' <summary>
    ''' Removes and disposes regardless of the reference count.
    ''' </summary>
    Friend Sub Release_Force()
        ResManag.Remove(mPath)
        Dispose()
    End Sub
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
