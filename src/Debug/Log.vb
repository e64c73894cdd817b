Namespace Debug
    ''' <summary>
    ''' The engine's log. A singleton usable before the Manager exists and from loader threads: every
    ''' Write is serialised by a lock. It keeps the last line written (GetLog) and echoes each line to
    ''' the console while mOutPutLog is set (TZEngine.Debug_LogOutput).
    ''' </summary>
    Public Class Log

        ''' <summary>
        ''' One log line and its state, as returned by GetLog.
        ''' </summary>
        Public Structure Struct_Log
            Public message As String
            Public State As eLogState
        End Structure

        Private Shared _Instance As Log
        Private Shared ReadOnly mylock As New Object
        Private ReadOnly mLock As New Object

        Private mLast As Struct_Log
        Private mMuteNext As Boolean
        Private mAssimpStream As Assimp.LogStream

        ''' <summary>Echo every line to the console.</summary>
        Friend mOutPutLog As Boolean
        ''' <summary>Engine debug state (TZEngine.Debug_Enable).</summary>
        Friend mDebugLog As Boolean
        ''' <summary>Forward Assimp's own messages to this log (see AddAssimpLog).</summary>
        Friend mAssimpLog As Boolean
        ''' <summary>Keep the "NEW CLASS" lines the engine classes write when they are created.</summary>
        Friend mNewClassLog As Boolean

        Public Shared Function Instance() As Log
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New Log
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub New()
            mLast.message = ""
            mLast.State = eLogState.Information
        End Sub

        ''' <summary>
        ''' Records a line. A line muted by MuteOne, and "NEW CLASS" lines while mNewClassLog is off,
        ''' are dropped: they neither become the last line nor reach the console.
        ''' </summary>
        Public Sub Write(Text As String, State As eLogState)
            SyncLock mLock
                If mMuteNext Then
                    mMuteNext = False
                    Exit Sub
                End If
                If Not mNewClassLog AndAlso Text.StartsWith("NEW CLASS", StringComparison.Ordinal) Then Exit Sub

                mLast.message = Text
                mLast.State = State
                If mOutPutLog Then
                    If State = eLogState.Separator Then
                        Console.WriteLine(Text)
                    Else
                        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & State.ToString().ToUpper() & ": " & Text)
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>The last line written ("" before any).</summary>
        Public ReadOnly Property GetLog As Struct_Log
            Get
                SyncLock mLock
                    Return mLast
                End SyncLock
            End Get
        End Property

        ''' <summary>Drops the next line written.</summary>
        Friend Sub MuteOne()
            SyncLock mLock
                mMuteNext = True
            End SyncLock
        End Sub

        ''' <summary>The process's standard output is the console here: there is no window to open.</summary>
        Friend Sub OpenConsole()
        End Sub

        Friend Sub CloseConsole()
            Console.Out.Flush()
        End Sub

        ''' <summary>Called once the Manager is built (end of Init_Manager); the log needs nothing from it.</summary>
        Friend Sub Manager_Instance(Manager As ValdeNor.Manager.TZManager)
        End Sub

        ''' <summary>
        ''' Called each time an Assimp importer is created. While mAssimpLog is set, one log stream
        ''' is attached to Assimp and its messages are written here; otherwise it is detached.
        ''' </summary>
        Friend Sub AddAssimpLog()
            SyncLock mLock
                If mAssimpLog AndAlso mAssimpStream Is Nothing Then
                    mAssimpStream = New Assimp.LogStream(Sub(Message As String, UserData As String) Write("ASSIMP: " & Message.TrimEnd(), eLogState.Information))
                    mAssimpStream.Attach()
                ElseIf Not mAssimpLog AndAlso mAssimpStream IsNot Nothing Then
                    mAssimpStream.Detach()
                    mAssimpStream = Nothing
                End If
            End SyncLock
        End Sub

        ''' <summary>Detaches the Assimp stream and clears the singleton; the next Instance builds a new log.</summary>
        Public Sub Dispose()
            SyncLock mLock
                If mAssimpStream IsNot Nothing Then
                    mAssimpStream.Detach()
                    mAssimpStream = Nothing
                End If
                Console.Out.Flush()
            End SyncLock
            SyncLock mylock
                If _Instance Is Me Then _Instance = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
