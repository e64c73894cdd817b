' Stand-in for SlimDX's audio (XAudio2): a plain audio device whose voices keep their settings and play time; no sound comes out.
Imports System.Threading

Namespace SlimDX.XAudio2

    Public Enum BufferFlags As Integer
        None = 0
        EndOfStream = &H40
    End Enum

    Public Enum PlayFlags As Integer
        None = 0
        Tails = &H20000
    End Enum

    Public Class ContextEventArgs
        Inherits EventArgs
    End Class

    Public Class ErrorEventArgs
        Inherits EventArgs
    End Class

    Public Class StartProcessingEventArgs
        Inherits EventArgs
    End Class

    Public Structure VoiceDetails
        Public Property InputChannels As Integer
    End Structure

    ''' <summary>
    ''' The audio device. Every 10 ms its clock moves the play position of the started source voices
    ''' and raises their events, on a thread of its own as the real device does.
    ''' </summary>
    Public Class XAudio2
        Implements IDisposable

        Private Const Period As Integer = 10
        Private ReadOnly mVoices As New List(Of SourceVoice)
        Private ReadOnly mTimer As Timer
        Private mDisposed As Boolean

        Public Sub New()
            mTimer = New Timer(AddressOf Tick, Nothing, Period, Timeout.Infinite)
        End Sub

        Friend Sub Add(voice As SourceVoice)
            SyncLock mVoices
                mVoices.Add(voice)
            End SyncLock
        End Sub

        Friend Sub Remove(voice As SourceVoice)
            SyncLock mVoices
                mVoices.Remove(voice)
            End SyncLock
        End Sub

        Private Sub Tick(state As Object)
            Dim voices() As SourceVoice
            SyncLock mVoices
                voices = mVoices.ToArray()
            End SyncLock
            For Each voice As SourceVoice In voices
                voice.Update(True)
            Next
            SyncLock mVoices
                If Not mDisposed Then mTimer.Change(Period, Timeout.Infinite)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock mVoices
                mDisposed = True
                mVoices.Clear()
                mTimer.Dispose()
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' What every voice keeps: its volume. Channel volumes and the output matrix are taken and
    ''' dropped, since no sound comes out.
    ''' </summary>
    Public MustInherit Class Voice
        Implements IDisposable

        Private ReadOnly mInputChannels As Integer

        Protected Sub New(inputChannels As Integer)
            mInputChannels = inputChannels
        End Sub

        Public Property Volume As Single = 1.0F

        Public ReadOnly Property VoiceDetails As VoiceDetails
            Get
                Return New VoiceDetails With {.InputChannels = mInputChannels}
            End Get
        End Property

        Public Sub SetChannelVolumes(channels As Integer, volumes() As Single)
        End Sub

        Public Sub SetOutputMatrix(sourceChannels As Integer, destinationChannels As Integer, matrix() As Single)
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' The device's output: two channels (front left, front right).
    ''' </summary>
    Public Class MasteringVoice
        Inherits Voice

        Public Sub New(device As XAudio2)
            MyBase.New(2)
        End Sub

    End Class

    ''' <summary>
    ''' Sample data to play: AudioBytes bytes from AudioData are one buffer.
    ''' </summary>
    Public Class AudioBuffer
        Implements IDisposable

        Public Property AudioData As IO.Stream
        Public Property AudioBytes As Integer
        Public Property Flags As BufferFlags

        ''' <summary>
        ''' Holds nothing to release; the stream stays open for its owner.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
