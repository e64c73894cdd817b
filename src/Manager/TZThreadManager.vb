Namespace Manager
    ''' <summary>
    ''' The engine's task queue (Manager.Threads). Add queues a Sub(Object) task; tasks run in order on
    ''' up to MaxThread background worker threads. While Process_StartWait is set, queued tasks wait
    ''' until StartProcess releases them; the release holds until the queue is empty again. With
    ''' MaxThread = 0 or MultiThread_Enable off, Add runs the task at once on the calling thread.
    ''' A task that throws is logged as an error; the others go on.
    ''' </summary>
    Friend Class TZThreadManager

        Private Structure Struct_Task
            Friend Task As Action(Of Object)
            Friend Arg As Object
        End Structure

        ''' <summary>
        ''' A counter that callers change with "+= 1" / "-= 1" from several threads. Such a statement
        ''' reads the property, then writes it on the same thread; the write adds the difference from
        ''' that thread's last read atomically, so concurrent changes are not lost.
        ''' </summary>
        Private Class Counter
            Private mValue As Integer
            Private ReadOnly mLastRead As New System.Threading.ThreadLocal(Of Integer)
            Friend Function Read() As Integer
                Dim Value As Integer = System.Threading.Interlocked.CompareExchange(mValue, 0, 0)
                mLastRead.Value = Value
                Return Value
            End Function
            Friend Sub Write(Value As Integer)
                System.Threading.Interlocked.Add(mValue, Value - mLastRead.Value)
                mLastRead.Value = Value
            End Sub
        End Class

        Private Shared _Instance As TZThreadManager
        Private Shared ReadOnly mylock As New Object

        ''' <summary>True on the worker threads of this manager.</summary>
        <ThreadStatic> Private Shared tIsWorker As Boolean
        ''' <summary>Depth of tasks running inline on this thread; an Add from inside one is queued.</summary>
        <ThreadStatic> Private Shared tInlineDepth As Integer

        Private ReadOnly mLock As New Object
        Private ReadOnly mQueue As New Queue(Of Struct_Task)
        Private mActive As Integer      ' tasks running now (worker or inline)
        Private mWorkers As Integer     ' worker threads alive
        Private mMaxTask As Integer
        Private mMaxThread As Integer = Environment.ProcessorCount
        Private mMultiThread As Boolean = True
        Private mStartWait As Boolean
        Private mReleased As Boolean
        Private mDisposed As Boolean

        Private ReadOnly mOnLoadMesh As New Counter
        Private ReadOnly mOnLoadRessource As New Counter
        Private ReadOnly mOnLoadSound As New Counter

        Friend Shared Function Instance() As TZThreadManager
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New TZThreadManager
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub New()
        End Sub

#Region "Tasks"
        ''' <summary>
        ''' Queues Task(Arg). Every caller passes False, False for the two flags; they have no
        ''' effect. Callable from any thread, including from a running task (tasks re-queue
        ''' themselves to poll a load).
        ''' </summary>
        Friend Sub Add(Task As Action(Of Object), Arg As Object, Flag1 As Boolean, Flag2 As Boolean)
            Dim Item As New Struct_Task With {.Task = Task, .Arg = Arg}
            Dim RunHere As Boolean
            SyncLock mLock
                If mDisposed Then Exit Sub
                RunHere = (mMaxThread <= 0 OrElse Not mMultiThread) AndAlso Not tIsWorker AndAlso tInlineDepth = 0
                If RunHere Then
                    mActive += 1
                Else
                    mQueue.Enqueue(Item)
                End If
                mMaxTask = Math.Max(mMaxTask, mQueue.Count + mActive)
                If Not RunHere Then Dispatch()
            End SyncLock
            If RunHere Then Run_Inline(Item)
        End Sub

        ''' <summary>
        ''' Releases the queued tasks even while Process_StartWait is set, until the queue is empty.
        ''' When no worker may run (MaxThread = 0, multithreading off), runs one task here instead.
        ''' </summary>
        Friend Sub StartProcess()
            Dim Item As Struct_Task = Nothing
            Dim RunHere As Boolean
            SyncLock mLock
                mReleased = True
                Dispatch()
                If mQueue.Count > 0 AndAlso (mMaxThread <= 0 OrElse Not mMultiThread) AndAlso Not tIsWorker Then
                    Item = mQueue.Dequeue()
                    mActive += 1
                    RunHere = True
                End If
                Check_Empty()
            End SyncLock
            If RunHere Then Run_Inline(Item)
        End Sub

        ''' <summary>Drops the queued tasks; running ones finish.</summary>
        Friend Sub Clear_Task()
            SyncLock mLock
                mQueue.Clear()
                Check_Empty()
            End SyncLock
        End Sub

        ' Called under mLock: starts workers for the queued tasks that may run now.
        Private Sub Dispatch()
            While Can_Dispatch() AndAlso mWorkers < mMaxThread
                Dim Item As Struct_Task = mQueue.Dequeue()
                mActive += 1
                mWorkers += 1
                Dim Worker As New System.Threading.Thread(AddressOf Worker_Loop)
                Worker.IsBackground = True
                Worker.Name = "ValdeNor task"
                Worker.Start(Item)
            End While
        End Sub

        Private Function Can_Dispatch() As Boolean
            Return mQueue.Count > 0 AndAlso Not mDisposed AndAlso mMultiThread AndAlso (Not mStartWait OrElse mReleased)
        End Function

        ' Called under mLock: once nothing is queued or running, the release ends and the peak resets.
        Private Sub Check_Empty()
            If mQueue.Count = 0 AndAlso mActive = 0 Then
                mReleased = False
                mMaxTask = 0
            End If
        End Sub

        Private Sub Worker_Loop(State As Object)
            tIsWorker = True
            Dim Item As Struct_Task = DirectCast(State, Struct_Task)
            Do
                Run(Item)
                SyncLock mLock
                    mActive -= 1
                    If Can_Dispatch() AndAlso mWorkers <= mMaxThread Then
                        Item = mQueue.Dequeue()
                        mActive += 1
                    Else
                        mWorkers -= 1
                        Check_Empty()
                        Exit Do
                    End If
                End SyncLock
            Loop
        End Sub

        Private Sub Run_Inline(Item As Struct_Task)
            tInlineDepth += 1
            Run(Item)
            tInlineDepth -= 1
            SyncLock mLock
                mActive -= 1
                Check_Empty()
            End SyncLock
        End Sub

        Private Sub Run(Item As Struct_Task)
            Try
                Item.Task(Item.Arg)
            Catch ex As Exception
                Debug.Log.Instance.Write("THREAD: Task failed: " & ex.GetType().Name & ": " & ex.Message, eLogState.Error)
            End Try
        End Sub
#End Region

#Region "State"
        ''' <summary>Something queued or running.</summary>
        Friend ReadOnly Property HaveTask As Boolean
            Get
                Return TaskCounts > 0
            End Get
        End Property

        ''' <summary>Tasks queued plus tasks running.</summary>
        Friend ReadOnly Property TaskCounts As Integer
            Get
                SyncLock mLock
                    Return mQueue.Count + mActive
                End SyncLock
            End Get
        End Property

        ''' <summary>Peak of TaskCounts since the queue was last empty (0 when empty).</summary>
        Friend ReadOnly Property MaxTask As Integer
            Get
                SyncLock mLock
                    Return mMaxTask
                End SyncLock
            End Get
        End Property

        ''' <summary>A task is running.</summary>
        Friend ReadOnly Property Process_Alive As Boolean
            Get
                SyncLock mLock
                    Return mActive > 0
                End SyncLock
            End Get
        End Property

        ''' <summary>Worker threads alive.</summary>
        Friend ReadOnly Property ThreadRun As Integer
            Get
                SyncLock mLock
                    Return mWorkers
                End SyncLock
            End Get
        End Property

        ''' <summary>While set, queued tasks wait for StartProcess.</summary>
        Friend Property Process_StartWait As Boolean
            Get
                Return mStartWait
            End Get
            Set(value As Boolean)
                SyncLock mLock
                    mStartWait = value
                    Dispatch()
                End SyncLock
            End Set
        End Property

        ''' <summary>Most worker threads at once; 0 runs tasks on the adding thread.</summary>
        Friend Property MaxThread As Integer
            Get
                Return mMaxThread
            End Get
            Set(value As Integer)
                SyncLock mLock
                    mMaxThread = value
                    Dispatch()
                End SyncLock
            End Set
        End Property

        ''' <summary>When off, tasks run on the adding thread.</summary>
        Friend Property MultiThread_Enable As Boolean
            Get
                Return mMultiThread
            End Get
            Set(value As Boolean)
                SyncLock mLock
                    mMultiThread = value
                    Dispatch()
                End SyncLock
            End Set
        End Property

        ''' <summary>Meshes loading (changed by the mesh tasks).</summary>
        Friend Property OnLoadMesh As Integer
            Get
                Return mOnLoadMesh.Read()
            End Get
            Set(value As Integer)
                mOnLoadMesh.Write(value)
            End Set
        End Property

        ''' <summary>Resources loading (changed by IResource).</summary>
        Friend Property OnLoadRessource As Integer
            Get
                Return mOnLoadRessource.Read()
            End Get
            Set(value As Integer)
                mOnLoadRessource.Write(value)
            End Set
        End Property

        ''' <summary>Sounds loading (changed by the sound component).</summary>
        Friend Property OnLoadSound As Integer
            Get
                Return mOnLoadSound.Read()
            End Get
            Set(value As Integer)
                mOnLoadSound.Write(value)
            End Set
        End Property
#End Region

        ''' <summary>Drops the queue, lets running tasks end, and clears the singleton.</summary>
        Friend Sub Dispose()
            SyncLock mLock
                mDisposed = True
                mQueue.Clear()
                Check_Empty()
            End SyncLock
            SyncLock mylock
                If _Instance Is Me Then _Instance = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
