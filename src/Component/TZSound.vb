' Plays a sound file through XAudio2 as 3D audio placed at its actor. Load queues Create on the
' engine's worker threads, and Create asks the resource manager for the file. Complete then
' requeues itself until that data has loaded or failed, and on success builds the buffer, the
' source voice and the emitter. Updating copies the actor's pose into the emitter and runs the 3D
' calculation at a throttled rate. Play, Stop and the BufferEnd handler move mState between
' Playing and Stopped, and the thread manager's OnLoadSound counter is raised in Create and
' lowered once the load resolves either way.
Imports SlimDX
Imports SlimDX.Multimedia
Imports SlimDX.XAudio2
Imports SlimDX.X3DAudio

Imports ValdeNor.Component.Type
Imports ValdeNor.Thread
Imports ValdeNor.Scene

Namespace Component
    Public Class TZSound
        Inherits TZComponent

        Private mPath As String
        Private mSoundData As AudioData

        Private mAudioBuffer As AudioBuffer
        Private mSourceVoice As SourceVoice
        Private mEmitter As Emitter

        Private mVolume As Single = 1
        Private mLoop As Boolean = False
        ''' <summary>
        ''' Engine time in milliseconds of the last 3D calculation; Updating uses it to throttle
        ''' that work.
        ''' </summary>
        Private mSaved_Time As Long

        ''' <summary>
        ''' Play sets this to Playing; Stop, or BufferEnd when a non-looping buffer finishes, sets
        ''' it to Stopped.
        ''' </summary>
        Private mState As eSoundSate = eSoundSate.Stopped

        Sub New(Name As String, Path As String)
            MyBase.New(Name, eComponentType.Sound)

            mManager.mLog.Write("NEW CLASS: SOUND (" & Name & ")", eLogState.Creation)
            mPath = Path

        End Sub

        Public Overrides Sub Load()
            If Not Waiting_For_Load() Then
                ' When the sound is already loaded, Complete runs again at once with the actor
                ' instead of queuing another load.
                If mLoaded Then Complete(mActor) : Exit Sub
                Exit Sub
            End If

            mQueryLoad = True
            mManager.Threads.Add(AddressOf Create, mActor, False, False)
        End Sub

        Private Sub Create(arg As Object)
            With mManager.Threads : .OnLoadSound += 1 : End With

            'Load the sound
            mManager.Resources.Load(mPath, mSoundData)

            Complete(arg)
        End Sub

        Friend Sub Complete(Actor As Object)
            ' Polls rather than waits: while the resource is neither loaded nor failed, the method
            ' queues itself again on the worker threads and returns, so it keeps running until one
            ' of the two flags is set.
            If (Not mSoundData.Loaded And Not mSoundData.Load_Failed) Then
                mManager.Threads.Add(AddressOf Complete, Actor, False, False)
                Exit Sub
            ElseIf mSoundData.Load_Failed Then
                ' A failed file still ends the load as loaded but leaves voice, buffer and emitter
                ' unset; Updating, Play, Stop and Unload each check Load_Failed before touching
                ' them.
                mOnLoad = False
                mLoaded = True
                With mManager.Threads : .OnLoadSound -= 1 : End With
                Exit Sub
            End If

            Dim mWave As WaveFormat = Nothing

            ' Fills both the buffer and the wave format from the loaded data, and the voice below
            ' is created with that format, so this call must come first.
            mSoundData.Create_Buffer(mAudioBuffer, mWave)

            mSourceVoice = New SourceVoice(mManager.mSounds.mSoundDevice, mWave)
            With mSourceVoice
                AddHandler .BufferStart, AddressOf BufferStart
                AddHandler .BufferEnd, AddressOf BufferEnd
                AddHandler .LoopEnd, AddressOf LoopEnd
                AddHandler .StreamEnd, AddressOf StreamEnd
                AddHandler .VoiceError, AddressOf VoiceError
                AddHandler .VoiceProcessingPassEnd, AddressOf VoiceProcessingPassEnd
                AddHandler .VoiceProcessingPassStart, AddressOf VoiceProcessingPassStart
            End With

            ' The emitter starts at the actor's current pose as a single-channel source, so the
            ' first Calculate in Updating has a valid position.
            mEmitter = New Emitter() With {
                .Position = mActor.Position.mVector3,
                .OrientFront = mActor.Direction.mVector3,
                .OrientTop = mActor.Up.mVector3,
                .ChannelCount = 1,
                .CurveDistance = 1,
                .Velocity = mActor.Velocity.mVector3
            }
            mEmitter.Position = mActor.Position.mVector3

            ' The reference the resource manager's Load took is paired with the Release in Unload.
            With mManager.Threads : .OnLoadSound -= 1 : End With
            Load_Done()
        End Sub

        Public Overrides Function Clone() As TZComponent
            Throw New NotSupportedException()
        End Function

        Friend Overrides Sub Starting()

        End Sub

        Friend Overrides Sub Rendering()

        End Sub

        Friend Overrides Sub Updating()
            ' A sound whose file failed to load counts as loaded but has no voice or emitter.
            If mSoundData.Load_Failed Then Exit Sub
            With mEmitter
                ' An actor that has not moved since the last update is still, whatever its last move was.
                .Velocity = If(.Position.Equals(mActor.Position.mVector3), New SlimDX.Vector3, mActor.Velocity.mVector3)
                .Position = mActor.Position.mVector3
                .OrientFront = mActor.Direction.mVector3
                .OrientTop = mActor.Up.mVector3
                .ChannelCount = 1
                .CurveDistance = 1
            End With

            ' Throttles the 3D calculation: with Update_Time 50 and the last run at 1000 ms, a
            ' frame at 1049 ms skips it, while one at 1050 ms runs it and stores 1050.
            If (mManager.mEngine.ElapsedMilliseconds - mSaved_Time) >= mManager.mSounds.Update_Time Then
                mSaved_Time = mManager.mEngine.ElapsedMilliseconds
                mManager.mSounds.Calculate(mEmitter, mSourceVoice, CalculateFlags.Matrix Or CalculateFlags.Doppler)
            End If
        End Sub

        Friend Overrides Sub Updating_Render()

        End Sub

        ''' <summary>
        ''' With WaitStopped, a call while playing does nothing. A sound whose file failed to load
        ''' does not play. Every other call submits the whole buffer again and starts the voice.
        ''' </summary>
        Public Sub Play([Loop] As Boolean, WaitStopped As Boolean)
            If mSoundData.Load_Failed Then Exit Sub
            If WaitStopped AndAlso mState = eSoundSate.Playing Then Exit Sub
            ' From Stopped, stale queued buffers are flushed so playback begins at the start; from
            ' Playing without WaitStopped, the buffer is queued again behind the one already
            ' playing.
            If mState = eSoundSate.Stopped Then
                mSourceVoice.Stop(PlayFlags.None)
                mSourceVoice.FlushSourceBuffers()
            End If

            mLoop = [Loop]
            mState = eSoundSate.Playing

            mSourceVoice.SubmitSourceBuffer(mAudioBuffer)
            mSourceVoice.Start(PlayFlags.None)
        End Sub

        Public Sub [Stop]()
            If Not mSoundData.Load_Failed Then mSourceVoice.Stop()
            mState = eSoundSate.Stopped
        End Sub

        Private Sub BufferStart(Sender As Object, e As ContextEventArgs)

        End Sub

        Private Sub BufferEnd(Sender As Object, e As ContextEventArgs)
            If mOnLoad Then Exit Sub
            ' Rewinds the shared audio stream so the next submission, whether from here or from
            ' Play, reads the data from its start.
            mAudioBuffer.AudioData.Position = 0

            ' When looping, the same buffer is submitted again at the end of each pass; otherwise
            ' the voice's queue is flushed and the sound counts as stopped.
            If mLoop Then
                mSourceVoice.SubmitSourceBuffer(mAudioBuffer)
                mSourceVoice.Start()
                mState = eSoundSate.Playing
            Else
                mState = eSoundSate.Stopped
                mSourceVoice.FlushSourceBuffers()
            End If
        End Sub

        Private Sub LoopEnd(sender As Object, e As ContextEventArgs)

        End Sub

        Private Sub StreamEnd(sender As Object, e As EventArgs)

        End Sub

        Private Sub VoiceError(sender As Object, e As ErrorEventArgs)

        End Sub

        Private Sub VoiceProcessingPassEnd(sender As Object, e As EventArgs)

        End Sub

        Private Sub VoiceProcessingPassStart(sender As Object, e As StartProcessingEventArgs)

        End Sub

        Public ReadOnly Property State As eSoundSate
            Get
                State = mState
            End Get
        End Property

        Public Overrides Sub Unload()
            If Not Waiting_For_UnLoad() Then Exit Sub

            mQueryLoad = False
            ' A failed load never created a voice or buffer, so only the unload bookkeeping runs.
            If mSoundData.Load_Failed Then Unload_Done() : Exit Sub

            ' The voice is stopped and disposed before the buffer it reads from.
            mSourceVoice.Stop()
            mSourceVoice.Dispose()
            mAudioBuffer.Dispose()
            mEmitter = Nothing

            mSoundData.Release()
            Unload_Done()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Unloads for both values of disposing.
            Unload()
        End Sub
    End Class
End Namespace
