<Collection("Engine")>
Public Class SoundTests
    Private ReadOnly F As EngineFixture

    Public Sub New(Fixture As EngineFixture)
        F = Fixture
    End Sub

    ''' <summary>Writes a PCM WAV of silence into the temp folder and returns its path.</summary>
    Private Shared Function MakeWav(Name As String, Channels As Short, Bits As Short, Rate As Integer, Samples As Integer) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "valdenor_sound_" & Name)
        Dim align As Short = CShort(Channels * Bits \ 8)
        Dim data As Integer = Samples * align
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + data) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(16) : w.Write(CShort(1)) : w.Write(Channels) : w.Write(Rate) : w.Write(Rate * align) : w.Write(align) : w.Write(Bits)
            w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(data) : w.Write(New Byte(data - 1) {})
        End Using
        Return path
    End Function


    Private Shared Function WaitFor(Condition As Func(Of Boolean), Milliseconds As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If sw.ElapsedMilliseconds > Milliseconds Then Return False
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub Sound_On_Actor_Doppler_To_Camera_Listener_Throttled_Plays_Loops_Stops_And_Ends()
        Dim sounds As Audio.TZSoundManager = ValdeNor.Manager.TZManager.Instance.Sounds
        Assert.NotNull(sounds.mSoundDevice)
        Assert.Equal(1.0F, sounds.Volume)

        ' 2400 mono samples at 8000 Hz: 0.3 s.
        Dim path As String = MakeWav("actor_mono.wav", 1, 16, 8000, 2400)
        Dim scene As New TZScene("SoundScene")
        Dim camera As New TZCamera("SoundCamera")
        Dim cameraActor As New TZActor("SoundCameraActor", camera)
        scene.Add(cameraActor)
        Dim snd As New Component.TZSound("SoundFx", path)
        Dim sndActor As New TZActor("SoundFxActor", snd)
        scene.Add(sndActor)
        sndActor.Position = New Vector3(3, 0, 0)
        sndActor.Position = New Vector3(3, 0, 0) ' still: no velocity
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        Assert.True(snd.Loaded)
        Dim voice As SlimDX.XAudio2.SourceVoice = Field(Of SlimDX.XAudio2.SourceVoice)(snd, "mSourceVoice")
        Assert.Equal(1, voice.VoiceDetails.InputChannels)

        Dim updateTime As Single = sounds.Update_Time
        Try
            ' Every frame recalculates the 3D sound.
            sounds.Update_Time = 0
            Dim frame As Action = Sub()
                                      sounds.From_CameraActor(cameraActor)
                                      F.Frame()
                                  End Sub
            ' The listener (camera at the origin) hears the still sound at its own pitch.
            frame() : frame()
            Assert.Equal(1.0F, voice.FrequencyRatio, 4)

            ' A move of 1 unit toward the listener raises the pitch by c / (c - 1) in the frame it is made.
            sndActor.Position = New Vector3(2, 0, 0)
            frame()
            Assert.Equal(340.29F / 339.29F, voice.FrequencyRatio, 4)
            sndActor.Position = New Vector3(2, 0, 0)
            frame()
            Assert.Equal(1.0F, voice.FrequencyRatio, 4)

            ' The 3D calculation runs at most once per Update_Time ms: a move just after one is not heard.
            sounds.Update_Time = 400
            Threading.Thread.Sleep(450)
            frame()
            sndActor.Position = New Vector3(3, 0, 0)
            frame()
            Assert.Equal(1.0F, voice.FrequencyRatio, 4)
            Threading.Thread.Sleep(450)
            sndActor.Position = New Vector3(2, 0, 0)
            frame()
            Assert.Equal(340.29F / 339.29F, voice.FrequencyRatio, 4)
        Finally
            sounds.Update_Time = updateTime
        End Try

        ' Played once, the sound ends.
        snd.Play(False, False)
        Assert.Equal(eSoundSate.Playing, snd.State)
        Assert.True(WaitFor(Function() snd.State = eSoundSate.Stopped, 3000))

        ' Looped, it goes on past its length until stopped.
        snd.Play(True, False)
        Threading.Thread.Sleep(700)
        Assert.Equal(eSoundSate.Playing, snd.State)
        snd.Stop()
        Assert.Equal(eSoundSate.Stopped, snd.State)
    End Sub

    <Fact>
    Public Sub Sound_With_Missing_File_Fails_With_Its_Log_Line()
        Dim scene As New TZScene("SoundMissingScene")
        Dim camera As New TZCamera("SoundMissingCamera")
        scene.Add(New TZActor("SoundMissingCameraActor", camera))
        Dim snd As New Component.TZSound("SoundMissing", "valdenor_no_such_sound.wav")
        scene.Add(New TZActor("SoundMissingActor", snd))
        Dim log As String = Logged(Sub()
                                       F.Engine.Load_Scene(scene, True)
                                       F.Engine.WaitLoad(False, False, False, False)
                                   End Sub)
        Assert.Contains("AUDIODATA: LOAD: valdenor_no_such_sound.wav FAILED! File not found.", log)
        Assert.True(snd.Loaded)
        Assert.Null(Field(Of SlimDX.XAudio2.SourceVoice)(snd, "mSourceVoice"))
        ' The scene still renders and unloads.
        F.Frame()
        scene.Unload()
        Assert.False(snd.Loaded)
    End Sub

    <Fact>
    Public Sub Sound_Pool_Plays_At_Once_Up_To_Its_Size_With_Volume_And_Reuses_Ended_Voices()
        ' 8820 stereo samples at 44100 Hz: 0.2 s.
        Dim path As String = MakeWav("pool_stereo.wav", 2, 16, 44100, 8820)
        Dim pool As New Audio.TZSound(2)
        Try
            Assert.Equal(0, pool.Add(path, 0.0F, "shot", True))
            pool.Set_Listener(New Vector2(0, 0), New Vector2(1, 0))
            pool.Play("shot", False, New Vector2(1, -1))
            pool.Volume("shot", 0.5F)
            pool.Play("shot", False, New Vector2(2, 0))
            pool.Play("shot")

            Dim voices As SlimDX.XAudio2.SourceVoice() = Field(Of SlimDX.XAudio2.SourceVoice())(pool, "mVoice")
            Dim free As Queue(Of Integer) = Field(Of Queue(Of Integer))(pool, "FreeVoice")
            Assert.Equal(0, free.Count)
            ' Volume sets the playing voice to 0.5; the third play finds no voice.
            Assert.Equal(0.5F, voices(0).Volume)

            ' Both end after 0.2 s and return to the pool; the next play takes a freed voice.
            Assert.True(WaitFor(Function() free.Count = 2, 3000))
            pool.Play("shot")
            Assert.Equal(1, free.Count)

            ' The pool volume caps the voices and the sounds' own volumes.
            pool.Volume(0.25F)
            Assert.Equal(0.25F, voices(0).Volume)
        Finally
            pool.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Sound_Pool_Duration_Is_The_Play_Time_At_The_Pool_Format_And_Delay_Blocks_Replays()
        Dim pool As New Audio.TZSound(3)
        Try
            ' Each voice plays the file's bytes at the pool's 176400 bytes/s: 4000 bytes last 23 ms, 35280 bytes 200 ms.
            pool.Add(MakeWav("dur_mono8.wav", 1, 8, 8000, 4000), "mono8")
            pool.Add(MakeWav("dur_stereo16.wav", 2, 16, 44100, 8820), 1.0F, "stereo16")
            Assert.Equal(23, pool("mono8"))
            Assert.Equal(200, pool("stereo16"))
            Assert.Equal(0, pool("unknown"))
            Assert.Equal(-1, pool.Add("valdenor_no_such_pool.wav", "missing"))
            ' A mono pool plays 2 bytes a sample: 17640 bytes at 44100 Hz last 200 ms.
            Using mono As New Audio.TZSound(1, eSamplesPerSecond.s44100, eAudioChannel.Mono)
                mono.Add(MakeWav("dur_mono16.wav", 1, 16, 44100, 8820), "mono16")
                Assert.Equal(200, mono("mono16"))
            End Using

            ' Within its duration × delay factor (from the engine clock) the same sound does not start again.
            Assert.True(WaitFor(Function() F.Engine.ElapsedMilliseconds > 250, 1000))
            Dim free As Queue(Of Integer) = Field(Of Queue(Of Integer))(pool, "FreeVoice")
            pool.Play("stereo16")
            pool.Play("stereo16")
            Assert.Equal(2, free.Count)
        Finally
            pool.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Sound_Play_And_Stop_Skip_Failed_File_WaitStopped_Starts_Stopped_Sound_Still_Emitter_Keeps_Pitch()
        Dim sounds As Audio.TZSoundManager = ValdeNor.Manager.TZManager.Instance.Sounds
        Dim scene As New TZScene("SoundPlayScene")
        Dim cameraActor As New TZActor("SoundPlayCameraActor", New TZCamera("SoundPlayCamera"))
        scene.Add(cameraActor)
        Dim snd As New Component.TZSound("SoundPlay", MakeWav("play_mono.wav", 1, 16, 8000, 4000))
        Dim sndActor As New TZActor("SoundPlayActor", snd)
        scene.Add(sndActor)
        Dim missing As New Component.TZSound("SoundPlayMissing", "valdenor_no_such_play.wav")
        scene.Add(New TZActor("SoundPlayMissingActor", missing))
        sndActor.Position = New Vector3(0, 0, 300) ' placed once, never moved again
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        Dim updateTime As Single = sounds.Update_Time
        Try
            sounds.Update_Time = 0
            sounds.From_CameraActor(cameraActor)
            F.Frame()
            missing.Play(False, False)
            missing.Stop()
            Assert.Equal(eSoundSate.Stopped, missing.State)

            ' WaitStopped starts a stopped sound.
            snd.Play(False, True)
            Assert.Equal(eSoundSate.Playing, snd.State)

            ' Placed once and never moved, it keeps its own pitch; closing in, it plays faster.
            Dim voice As SlimDX.XAudio2.SourceVoice = Field(Of SlimDX.XAudio2.SourceVoice)(snd, "mSourceVoice")
            F.Frame()
            Assert.Equal(1.0F, voice.FrequencyRatio, 4)
            sndActor.Position = New Vector3(0, 0, 200)
            F.Frame()
            Assert.True(voice.FrequencyRatio > 1.0F)
        Finally
            sounds.Update_Time = updateTime
            scene.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub Sound_Data_Released_On_Unload_And_Every_Resource_At_Engine_Dispose()
        Dim res As Resource.TZResourceManager = ValdeNor.Manager.TZManager.Instance.Resources
        Dim scene As New TZScene("SoundReleaseScene")
        scene.Add(New TZActor("SoundReleaseCameraActor", New TZCamera("SoundReleaseCamera")))
        scene.Add(New TZActor("SoundReleaseActor", New Component.TZSound("SoundRelease", MakeWav("release.wav", 1, 16, 8000, 800))))
        F.Engine.Load_Scene(scene, True)
        F.Engine.WaitLoad(False, False, False, False)
        Dim loaded As Integer = res.Count
        scene.Unload()
        Assert.Equal(loaded - 1, res.Count)

        ' Sound data still held when the engine is disposed is all released.
        Dim held As New List(Of Component.Type.AudioData)
        For i As Integer = 1 To 4
            Dim data As Component.Type.AudioData = Nothing
            res.Load(MakeWav("held" & i & ".wav", 1, 16, 8000, 80), data)
            held.Add(data)
        Next
        Try
            F.Engine.Dispose()
        Finally
            F.Engine.Init(F.Form.Handle)
            F.Engine.Add_MediaPath(F.DataPath)
        End Try
        Assert.All(held, Sub(d) Assert.False(d.Loaded))
    End Sub
End Class
