Namespace Component.Type
    ''' <summary>
    ''' A WAV sound shared by every TZSound with the same path. Load reads the whole sample data
    ''' and its format once; Create_Buffer gives each caller its own stream over those bytes, so
    ''' voices playing the same sound keep separate positions.
    ''' </summary>
    Friend Class AudioData
        Inherits Resource.IResource

        Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance
        Private mData() As Byte
        Private mFormat As SlimDX.Multimedia.WaveFormat

        ''' <summary>
        ''' Reads the file named by Path (searched in the media paths too). A missing or unreadable
        ''' file ends with Load_Failed set.
        ''' </summary>
        Friend Sub Load()
            If Not Loading_Start() Then Exit Sub

            ' File_Exist rewrites its argument to the full path; Path stays the manager's key.
            Dim myPath As String = Path
            If Not Manager.mEngine.File_Exist(myPath) Then
                Manager.mLog.Write("AUDIODATA: LOAD: " & Path & " FAILED! File not found.", eLogState.Error)
                Loading_Failed()
                Exit Sub
            End If

            Try
                Using myStream As New SlimDX.Multimedia.WaveStream(myPath)
                    Dim myData(CInt(myStream.Length) - 1) As Byte
                    Dim myRead As Integer
                    Do While myRead < myData.Length
                        Dim n As Integer = myStream.Read(myData, myRead, myData.Length - myRead)
                        If n = 0 Then Exit Do
                        myRead += n
                    Loop
                    If myRead < myData.Length Then ReDim Preserve myData(myRead - 1)
                    mFormat = myStream.Format
                    mData = myData
                End Using
            Catch ex As Exception
                Manager.mLog.Write("AUDIODATA: LOAD: " & Path & " FAILED! " & ex.Message, eLogState.Error)
                Loading_Failed()
                Exit Sub
            End Try

            Manager.mLog.Write("AUDIODATA: LOAD: " & System.IO.Path.GetFileName(myPath) & " Success! (" & mData.Length & " bytes, " & mFormat.Channels & " channel(s), " & mFormat.SamplesPerSecond & " Hz)", eLogState.Success)
            Loading_Success()
        End Sub

        ''' <summary>
        ''' A new buffer holding the whole sound as one end-of-stream block, read from its own
        ''' stream at position 0, and the sound's format for the source voice.
        ''' </summary>
        Friend Sub Create_Buffer(ByRef Buffer As SlimDX.XAudio2.AudioBuffer, ByRef Format As SlimDX.Multimedia.WaveFormat)
            Buffer = New SlimDX.XAudio2.AudioBuffer With {
                .AudioData = New System.IO.MemoryStream(mData, False),
                .AudioBytes = mData.Length,
                .Flags = SlimDX.XAudio2.BufferFlags.EndOfStream
            }
            Format = mFormat
        End Sub

        Protected Friend Overrides Sub FileChanged()
            Dispose(True)
            Load()
        End Sub

        Protected Friend Overrides Sub Dispose(disposing As Boolean)
            If Not disposing Then Exit Sub
            Manager.mLog.Write("AUDIODATA: Unload : '" & System.IO.Path.GetFileName(Path) & "'", eLogState.Destruction)
            mData = Nothing
            mFormat = Nothing
            Loaded = False
            Load_Failed = False
        End Sub
    End Class
End Namespace
