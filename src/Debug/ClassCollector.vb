Namespace Debug
    ''' <summary>
    ''' Registry of the engine objects built on the device (shaders, sprites, quads, render targets,
    ''' post effects, sound devices). They register themselves when created; a render target removes
    ''' itself when disposed. At engine shutdown Dispose releases whatever is still registered.
    ''' </summary>
    Friend Class ClassCollector

        Private Shared _Instance As ClassCollector
        Private Shared ReadOnly mylock As New Object
        Private ReadOnly mList As New List(Of Object)

        Friend Shared Function Instance() As ClassCollector
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New ClassCollector
                End If
                Return _Instance
            End SyncLock
        End Function

        Private Sub New()
        End Sub

        ''' <summary>Registers an object once (TZPostRender adds itself in New and again in Init).</summary>
        Friend Sub Add(Obj As Object)
            SyncLock mList
                If Not mList.Contains(Obj) Then mList.Add(Obj)
            End SyncLock
        End Sub

        Friend Sub Remove(Obj As Object)
            SyncLock mList
                mList.Remove(Obj)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disposes the objects left, newest first, and clears the singleton. Objects that were
        ''' already disposed without removing themselves are disposed again; a failure is logged as
        ''' a warning and does not stop the others.
        ''' </summary>
        Friend Sub Dispose()
            Dim Left() As Object
            SyncLock mList
                Left = mList.ToArray()
                mList.Clear()
            End SyncLock
            For i As Integer = Left.Length - 1 To 0 Step -1
                Dim Item As IDisposable = TryCast(Left(i), IDisposable)
                If Item Is Nothing Then Continue For
                Try
                    Item.Dispose()
                Catch ex As Exception
                    Log.Instance.Write("CLASS COLLECTOR: Dispose of " & Left(i).GetType().Name & " failed: " & ex.Message, eLogState.Warning)
                End Try
            Next
            SyncLock mylock
                If _Instance Is Me Then _Instance = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
