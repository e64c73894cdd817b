' Stand-in for SlimDX's audio (XAudio2): a source voice that counts play time from its format and the wall clock; no sound comes out.
Imports SlimDX.Multimedia

Namespace SlimDX.XAudio2

    ''' <summary>
    ''' Plays its queued buffers one after another while started. The samples played are the
    ''' elapsed time × sample rate × frequency ratio; a buffer ends once all its samples have
    ''' played, raising BufferEnd (and StreamEnd if it is flagged EndOfStream).
    ''' Events come from the device's clock thread, with the voice as sender.
    ''' </summary>
    Public Class SourceVoice
        Inherits Voice

        Private Class QueuedBuffer
            Public Buffer As AudioBuffer
            Public Length As Long
            Public Position As Long
            Public Started As Boolean
        End Class

        Private Const MinFrequencyRatio As Single = 1.0F / 1024.0F
        Private Const MaxFrequencyRatio As Single = 2.0F

        Private ReadOnly mDevice As XAudio2
        Private ReadOnly mSampleRate As Integer
        Private ReadOnly mBlockAlignment As Integer
        Private ReadOnly mQueue As New Queue(Of QueuedBuffer)
        Private mStarted As Boolean
        Private mFrequencyRatio As Single = 1.0F
        Private mLastTick As Long
        Private mPending As Double

        Public Event BufferStart As EventHandler(Of ContextEventArgs)
        Public Event BufferEnd As EventHandler(Of ContextEventArgs)
        Public Event LoopEnd As EventHandler(Of ContextEventArgs)
        Public Event StreamEnd As EventHandler
        Public Event VoiceError As EventHandler(Of ErrorEventArgs)
        Public Event VoiceProcessingPassStart As EventHandler(Of StartProcessingEventArgs)
        Public Event VoiceProcessingPassEnd As EventHandler

        Public Sub New(device As XAudio2, sourceFormat As WaveFormat)
            MyBase.New(sourceFormat.Channels)
            mDevice = device
            mSampleRate = sourceFormat.SamplesPerSecond
            mBlockAlignment = Math.Max(1, CInt(sourceFormat.BlockAlignment))
            device.Add(Me)
        End Sub

        Public Sub Start()
            Start(PlayFlags.None)
        End Sub

        Public Sub Start(flags As PlayFlags)
            SyncLock mQueue
                If mStarted Then Exit Sub
                mStarted = True
                mLastTick = Stopwatch.GetTimestamp()
            End SyncLock
        End Sub

        Public Sub [Stop]()
            [Stop](PlayFlags.None)
        End Sub

        Public Sub [Stop](flags As PlayFlags)
            Update(False)
            SyncLock mQueue
                mStarted = False
            End SyncLock
        End Sub

        Public Sub SubmitSourceBuffer(buffer As AudioBuffer)
            Update(False)
            Dim q As New QueuedBuffer With {.Buffer = buffer, .Length = buffer.AudioBytes \ mBlockAlignment}
            SyncLock mQueue
                mQueue.Enqueue(q)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops the queued buffers, except the one playing while the voice is started. No events.
        ''' </summary>
        Public Sub FlushSourceBuffers()
            Update(False)
            SyncLock mQueue
                Dim playing As QueuedBuffer = Nothing
                If mStarted AndAlso mQueue.Count > 0 AndAlso mQueue.Peek().Started Then playing = mQueue.Peek()
                mQueue.Clear()
                If playing IsNot Nothing Then mQueue.Enqueue(playing)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Playback speed; clamped to [1/1024, 2] as the real voice's default maximum.
        ''' </summary>
        Public Property FrequencyRatio As Single
            Get
                Return mFrequencyRatio
            End Get
            Set(value As Single)
                Update(False)
                SyncLock mQueue
                    mFrequencyRatio = Math.Max(MinFrequencyRatio, Math.Min(MaxFrequencyRatio, value))
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Moves the play position to now and raises the events of what happened since the last call.
        ''' </summary>
        Friend Sub Update(processingPass As Boolean)
            Dim raised As New List(Of Action)
            Dim started As Boolean
            SyncLock mQueue
                Dim now As Long = Stopwatch.GetTimestamp()
                If mStarted AndAlso mQueue.Count > 0 Then
                    mPending += (now - mLastTick) / Stopwatch.Frequency * mSampleRate * mFrequencyRatio
                End If
                mLastTick = now
                started = mStarted
                Do While mStarted AndAlso mQueue.Count > 0
                    Dim q As QueuedBuffer = mQueue.Peek()
                    If Not q.Started Then
                        q.Started = True
                        raised.Add(Sub() RaiseEvent BufferStart(Me, New ContextEventArgs()))
                    End If
                    Dim take As Long = CLng(Math.Min(Math.Floor(mPending), q.Length - q.Position))
                    q.Position += take
                    mPending -= take
                    If q.Position < q.Length Then Exit Do
                    mQueue.Dequeue()
                    raised.Add(Sub() RaiseEvent BufferEnd(Me, New ContextEventArgs()))
                    If (q.Buffer.Flags And BufferFlags.EndOfStream) <> 0 Then raised.Add(Sub() RaiseEvent StreamEnd(Me, EventArgs.Empty))
                Loop
                If mQueue.Count = 0 Then mPending = 0
            End SyncLock

            If processingPass AndAlso started Then RaiseEvent VoiceProcessingPassStart(Me, New StartProcessingEventArgs())
            For Each raise As Action In raised
                raise()
            Next
            If processingPass AndAlso started Then RaiseEvent VoiceProcessingPassEnd(Me, EventArgs.Empty)
        End Sub

        Public Overrides Sub Dispose()
            [Stop]()
            mDevice.Remove(Me)
        End Sub

    End Class

End Namespace
