Imports SlimDX
Imports SlimDX.Multimedia
Imports SlimDX.XAudio2

Namespace Audio

    ''' <summary>
    ''' Son: Lecteur de Bruitage Pool XAudio
    ''' </summary>
    Public Class TZSound
        Implements IDisposable

        ''' <summary>
        ''' Index is the voice's slot in mVoice and the value kept in FreeVoice, so the event
        ''' handlers can return the voice to the pool.
        ''' </summary>
        Private Class Voice2D
            Inherits SourceVoice

            Public Index As Integer
            Public IsLoop As Boolean        'playing is looping
            Public Occuped As Boolean       'en cours de lecture
            Public Finished As Boolean      'vocie terminée
            Public Buffer As AudioBuffer    'buffer source

            Public Sub New(Index As Integer, Device As XAudio2, SourceFormat As WaveFormat)
                MyBase.New(Device, SourceFormat)
                Me.Index = Index
            End Sub

        End Class

        ''' <summary>
        ''' This is a value type. Every change must be written back into Sounds, as Play and Volume
        ''' do.
        ''' </summary>
        Private Structure Struct_Sound
            Public Stream As WaveStream     'stream source wave
            Public filename As String       'chemin d'acces fichier sources
            Public Duration As Long         'duration audio (en ms)
            Public Time_Last As Long        'Moment du dernier audio tiré
            Public Delay_Factor As Single   'Temps Acceptable Pour Un Meme Son (Evite d'avoir des sons en chevauchement)
            Public Volume As Single         'Volume sonore
            Public IdVoice As Integer       'Id Voice Utilisée
            Public Spatial As Boolean       'Mono ou Stéréo
        End Structure

#Region "Private & internal variables"

        Private ReadOnly Engine As TZEngine     'donnees acces moteur
        Private Sounds As Dictionary(Of String, Struct_Sound)

        Private Device_Audio As SlimDX.XAudio2.XAudio2
        Private ReadOnly MasterVoice As MasteringVoice

        Private mVoice() As Voice2D
        Private ReadOnly FreeVoice As Queue(Of Integer)

        Private ReadOnly mWaveformat As New WaveFormat
        Private ReadOnly mMaxSound As Integer

        Private mListener_Position As Vector2
        Private mListener_Direction As Vector2

#End Region

#Region "CONSTRUCTOR"

        ''' <summary>
        ''' CONSTRUCTEUR: Créer un nouveau Player de bruitage
        ''' </summary>
        ''' <param name="MaxSound">Nombre de Bruitage en Simultanés Max</param>
        Public Sub New(MaxSound As Integer)
            Me.New(MaxSound, eSamplesPerSecond.s44100, eAudioChannel.Stereo)
        End Sub

        ''' <summary>
        ''' CONSTRUCTEUR: Créer un nouveau Player de bruitage
        ''' </summary>
        ''' <param name="MaxSound">Nombre de Bruitage en Simultanés Max</param>
        ''' <param name="SamplePerSecond">Sample Per Seconde Par Défaut = 44100</param>
        ''' <param name="Channel">Nombre de Channel Par Défaut = Stéreo</param>
        Public Sub New(MaxSound As Integer, SamplePerSecond As eSamplesPerSecond, Channel As eAudioChannel)
            Engine = TZEngine.Instance
            mMaxSound = MaxSound


            Sounds = New Dictionary(Of String, Struct_Sound)

            Device_Audio = New SlimDX.XAudio2.XAudio2
            MasterVoice = New MasteringVoice(Device_Audio)

            With mWaveformat
                .BitsPerSample = 16 'tjs ca pour compatibilite wave
                .BlockAlignment = CShort(CInt(Channel) * 2)
                .Channels = CType(Channel, Short)
                .FormatTag = WaveFormatTag.Pcm
                .SamplesPerSecond = CType(SamplePerSecond, Integer)
                ' BlockAlignment is channels × 2 bytes, and bytes per second is rate × BlockAlignment.
                ' At 44100 Hz stereo that gives 176400 bytes per second.
                .AverageBytesPerSecond = CInt(SamplePerSecond) * .BlockAlignment
            End With

            'etablit liste ordre sources sons joues
            FreeVoice = New Queue(Of Integer)

            ' With MaxSound 0 the array is empty, and every Play returns at the FreeVoice check.
            ReDim mVoice(0 To MaxSound - 1)
            For IdVoice As Integer = 0 To mVoice.Count - 1
                mVoice(IdVoice) = New Voice2D(IdVoice, Device_Audio, mWaveformat)
                mVoice(IdVoice).Buffer = New AudioBuffer
                ' Every voice starts finished and enqueued, so the whole pool is free at start.
                mVoice(IdVoice).Finished = True 'au demarrage
                ' All voices share these handlers. Sender identifies which voice raised the event.
                AddHandler mVoice(IdVoice).BufferStart, AddressOf BufferStart
                AddHandler mVoice(IdVoice).BufferEnd, AddressOf BufferEnd
                AddHandler mVoice(IdVoice).LoopEnd, AddressOf LoopEnd
                AddHandler mVoice(IdVoice).StreamEnd, AddressOf StreamEnd
                AddHandler mVoice(IdVoice).VoiceError, AddressOf VoiceError
                AddHandler mVoice(IdVoice).VoiceProcessingPassEnd, AddressOf VoiceProcessingPassEnd
                AddHandler mVoice(IdVoice).VoiceProcessingPassStart, AddressOf VoiceProcessingPassStart
                FreeVoice.Enqueue(IdVoice)
            Next

            ValdeNor.Debug.ClassCollector.Instance.Add(Me)
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Donne la Position du Listener en X/Y
        ''' </summary>
        Public Property Listener_Position As Vector2
            Get
                Return mListener_Position
            End Get
            Set(Value As Vector2)
                mListener_Position = Value
            End Set
        End Property

        ''' <summary>
        ''' Donne la Direction du Listener en X/Y
        ''' </summary>
        Public Property Listener_Direction As Vector2
            Get
                Return mListener_Direction
            End Get
            Set(Value As Vector2)
                mListener_Direction = Value
            End Set
        End Property

        ''' <summary>
        ''' Configure le Listener (Joueur)
        ''' </summary>
        ''' <param name="Position">Position du Listener</param>
        ''' <param name="Direction">Direction du Listener</param>
        Public Sub Set_Listener(Position As Vector2, Direction As Vector2)
            mListener_Position = Position
            mListener_Direction = Direction
        End Sub
#End Region

#Region "Add/Ajouter Sounds"

        ''' <summary>
        ''' Ajoute un Son dans le Manager
        ''' </summary>
        ''' <param name="FileName">Chemin</param>
        ''' <param name="Name">Nom du Son</param>
        Public Function Add(ByVal FileName As String, ByVal Name As String) As Integer
            Return Add(FileName, 1.0F, Name, False)
        End Function

        ''' <summary>
        ''' Ajoute un Son dans le Manager
        ''' </summary>
        ''' <param name="FileName">Chemin</param>
        ''' <param name="DelayFactor">Temps Acceptable pour Rejouer ou Plusieur Fois le Même Son en même Temps</param>
        ''' <param name="Name">Nom du Son</param>
        Public Function Add(ByVal FileName As String, DelayFactor As Single, ByVal Name As String) As Integer
            Return Add(FileName, DelayFactor, Name, False)
        End Function

        ''' <summary>
        ''' Ajoute un Son dans le Manager
        ''' </summary>
        ''' <param name="FileName">Chemin</param>
        ''' <param name="Name">Nom du Son</param>
        ''' <param name="DelayFactor">Temps Acceptable pour Rejouer ou Plusieur Fois le Même Son en même Temps</param>
        ''' <param name="Spacial">Option Sonie pour Son Spatialisé Uniquement pour les Sons Monaural</param>
        Public Function Add(ByVal FileName As String, DelayFactor As Single, ByVal Name As String, ByVal Spacial As Boolean) As Integer
            ' A missing file returns -1 and adds nothing.
            If Engine.File_Exist(FileName) = False Then Return -1

            ' Spatial sounds need two output channels, because Spatial_Location returns a
            ' left/right pair.
            If Spacial = True Then
                'si audio stereo, choix mono ou stereo
                If mWaveformat.Channels <> 2 Then Spacial = False
            End If

            Dim St As New Struct_Sound
            St.Stream = New WaveStream(FileName)
            'trouve longueur son ecouté en millisecondes
            St.Duration = St.Stream.Length / mWaveformat.AverageBytesPerSecond * 1000
            St.Delay_Factor = DelayFactor
            St.Volume = 1.0F
            St.filename = FileName
            St.IdVoice = -1
            St.Spatial = Spacial
            ' Dictionary.Add throws on a duplicate Name, after the stream has already been opened,
            ' so the stream is closed before the error is passed on.
            Try
                Sounds.Add(Name, St)
            Catch
                St.Stream.Dispose()
                Throw
            End Try

            ' This is a count-based position, not a key. Play and Volume look sounds up by Name.
            Return Sounds.Count - 1
        End Function
#End Region

#Region "Play Sound"

        ''' <summary>
        ''' These are shared scratch fields, so Play and Volume must not run concurrently.
        ''' </summary>
        Private mIndexVoice As Integer
        Private mCurrentSound As Struct_Sound

        ''' <summary>
        ''' Joue un Son
        ''' </summary>
        ''' <param name="Name">Nom du Son à Jouer</param>
        Public Sub Play(ByVal Name As String)
            Play(Name, False, Vector2.Zero)
        End Sub


        ''' <summary>
        ''' Jouer un Son
        ''' </summary>
        ''' <param name="Name">Nom du Son à Jouer</param>
        ''' <param name="Boucle">Le Son doit il être Bouclé</param>
        Public Sub Play(ByVal Name As String, Boucle As Boolean)
            Play(Name, Boucle, Vector2.Zero)
        End Sub

        ''' <summary>
        ''' Jouer un Son
        ''' </summary>
        ''' <param name="Name">Nom du Son à Jouer</param>
        ''' <param name="Boucle">Le Son doit il être Bouclée</param>
        ''' <param name="Position">Position Relative pour Effet Spatiaux en X/Y</param>
        Public Sub Play(ByVal Name As String, Boucle As Boolean, Position As Vector2)
            If String.IsNullOrEmpty(Name) Then Exit Sub
            If Sounds.ContainsKey(Name) = False Then Exit Sub

            ' When every voice is busy, the request is dropped rather than queued, and Time_Last
            ' is left unchanged.
            If FreeVoice.Count = 0 Then Exit Sub    'plus aucunes voix disponibles

            'recupere son a jouer
            mCurrentSound = Sounds(Name)

            'verifie temps entre 2 memes son joues
            If Engine.ElapsedMilliseconds - mCurrentSound.Time_Last < (mCurrentSound.Duration * mCurrentSound.Delay_Factor) Then Exit Sub

            ' The check above blocks a replay within Duration × Delay_Factor ms of the last start.
            ' For example, 2000 ms × 0.5 = 1000 ms. Time_Last starts at 0, so the first play also
            ' waits until the engine clock passes that span.
            mCurrentSound.Time_Last = Engine.ElapsedMilliseconds

            'recupere prochain index voice dispo
            SyncLock FreeVoice
                mIndexVoice = FreeVoice.Dequeue
            End SyncLock
            ' Only the latest voice is remembered for this name. Volume(Name, Value) adjusts that
            ' voice alone.
            mCurrentSound.IdVoice = mIndexVoice

            With mVoice(mIndexVoice)
                ' Voices playing the same sound share one WaveStream, and its position is rewound
                ' before each submit.
                .Buffer.AudioData = mCurrentSound.Stream 'stream assigne buffer actuel son
                ' The whole stream is submitted as one buffer. Its Long length is narrowed to
                ' Integer.
                .Buffer.AudioBytes = mCurrentSound.Stream.Length 'taille flux audio en octets
                .Buffer.Flags = BufferFlags.EndOfStream
                .Buffer.AudioData.Position = 0 'revient debut son de la premiere seconde audio
                .SubmitSourceBuffer(mVoice(mIndexVoice).Buffer) 'voice applique source buffer donnees son
                .IsLoop = Boucle
                ' Spatial sounds get per-channel volumes. Others get a single voice volume.
                If mCurrentSound.Spatial = True Then
                    .SetChannelVolumes(2, Spatial_Location(mListener_Position, mListener_Direction, Position, mCurrentSound.Volume))
                Else
                    .Volume = mCurrentSound.Volume
                End If
                .Start(PlayFlags.None) 'start output voice audio
            End With

            Sounds(Name) = mCurrentSound 'restocke avec temps actualisé
        End Sub

#End Region

#Region "Options"

        ''' <summary>
        ''' Donne l'Intensité du Volume d'un Son
        ''' </summary>
        ''' <param name="Name">Nom du Son à Jouer</param>
        ''' <param name="Value">Pourcentage du Volume en Pourcentage [0.0F - 1.0F]</param>
        Public Sub Volume(ByVal Name As String, ByVal Value As Single)
            If Sounds.ContainsKey(Name) = False Then Exit Sub

            mCurrentSound = Sounds(Name)
            mCurrentSound.Volume = Value
            ' Voice volume multiplies with any channel volumes set in Play for spatial sounds.
            If mCurrentSound.IdVoice <> -1 AndAlso mVoice(mCurrentSound.IdVoice).Buffer.AudioData Is mCurrentSound.Stream Then mVoice(mCurrentSound.IdVoice).Volume = Value 'reajuste en cours
            Sounds(Name) = mCurrentSound
        End Sub

        ''' <summary>
        ''' Donne l'Intensité du Volume d'un Son
        ''' </summary>
        ''' <param name="Value">Pourcentage du Volume en Pourcentage [0.0F - 1.0F]</param>
        Public Sub Volume(ByVal Value As Single)
            ' This acts as a cap and never raises a volume. Sounds at 1.0 and 0.3 become 0.5 and
            ' 0.3 after Volume(0.5).
            For i As Integer = 0 To mVoice.Count - 1
                If mVoice(i).Volume > Value Then mVoice(i).Volume = Value
            Next
            For Each s As String In New List(Of String)(Sounds.Keys)
                If Sounds(s).Volume > Value Then
                    mCurrentSound = Sounds(s)
                    mCurrentSound.Volume = Value
                    Sounds(s) = mCurrentSound
                End If
            Next
        End Sub

#End Region

#Region "Properties Return Infos Sounds"

        ''' <summary>
        ''' Donne la Duration d' un Son (En Millisecondes)
        ''' </summary>
        ''' <param name="Name">Nom du Son</param>
        Default Public ReadOnly Property Duration(ByVal Name As String) As Integer
            Get
                ' An unknown name returns 0. The Long duration is narrowed to Integer.
                If Sounds.ContainsKey(Name) = False Then Return 0

                Return Sounds(Name).Duration
            End Get
        End Property

#End Region

#Region "Voices Events"

        Private Sub BufferStart(Sender As Object, e As ContextEventArgs)

        End Sub

        Private Sub BufferEnd(Sender As Object, e As ContextEventArgs)
            Dim Voc As Voice2D = CType(Sender, Voice2D)

            ' Looping resubmits the whole buffer from position 0 each time it ends, instead of
            ' using an XAudio2 loop count.
            If Voc.IsLoop Then
                Voc.Buffer.AudioData.Position = 0
                Voc.SubmitSourceBuffer(Voc.Buffer)
                Voc.Start()
            Else
                ' Only a non-looping voice with Occuped False returns to FreeVoice. A looping
                ' voice stays out of the pool.
                If Voc.Occuped = False Then
                    'voice terminée lecture
                    'liberation
                    SyncLock FreeVoice
                        FreeVoice.Enqueue(Voc.Index)
                    End SyncLock
                    Voc.Finished = True
                End If
            End If
        End Sub

        Private Sub LoopEnd(sender As Object, e As SlimDX.XAudio2.ContextEventArgs)

        End Sub

        Private Sub StreamEnd(sender As Object, e As EventArgs)

        End Sub

        Private Sub VoiceError(sender As Object, e As SlimDX.XAudio2.ErrorEventArgs)

        End Sub

        Private Sub VoiceProcessingPassEnd(sender As Object, e As EventArgs)

        End Sub

        Private Sub VoiceProcessingPassStart(sender As Object, e As SlimDX.XAudio2.StartProcessingEventArgs)

        End Sub

#End Region

#Region "Effect 3D Spacial Panning"

        Private Function Spatial_Location(Listener_Position As Vector2, Listener_Direction As Vector2, Sound_Position As Vector2, Volume As Single) As Single()
            Dim ToSound As Vector2
            Dim AngleL As Single
            Dim VolumeL As Vector2

            ToSound = Vector2.Normalize(Sound_Position - Listener_Position)
            ' The angle is the bearing to the sound minus the facing, in degrees, wrapped into
            ' [-180, 180]. Facing 170° with the sound at -170° gives 20.
            AngleL = TZGlobal.Maths.RadtoDeg(Math.Atan2(ToSound.Y, ToSound.X) - Math.Atan2(Listener_Direction.Y, Listener_Direction.X))
            If AngleL > 180.0F Then AngleL -= 360.0F
            If AngleL < -180.0F Then AngleL += 360.0F

            ' An exact 0 or 180 keeps both channels at full volume.
            If AngleL = 0.0F OrElse AngleL = 180.0F Then
                Return {1.0F * Volume, 1.0F * Volume}
            End If

            ' For a negative angle, left stays at 1 and right drops. At -45 right is 0.75, at -90
            ' it is 0.5, and at -135 it is 1 + (90 / -135) × 0.5 ≈ 0.667.
            If AngleL < 0 Then
                'volume L reste a 100% et volume R evolue de 50% a 0% quand AngleL 0°->180°
                '0°->90° va de 50% a 100% | 90°->180° va evolue 100% a 0%
                VolumeL.X = 1.0F
                If AngleL = -90 Then
                    VolumeL.Y = 0.5F
                ElseIf AngleL > -90 Then
                    VolumeL.Y = 1.0F + (AngleL / 90) * 0.5F
                Else
                    VolumeL.Y = 1.0F + (90 / AngleL) * 0.5F
                End If
            Else
                'volume R reste a 100% et volume L evolue de 50% a 0% quand AngleL 0°->180°
                '0°->90° va de 50% a 100% | 90°->180° va evolue 100% a 0%
                VolumeL.Y = 1.0F
                If AngleL = 90 Then
                    VolumeL.X = 0.5F
                ElseIf AngleL > 90 Then
                    VolumeL.X = 1.0F - (90 / AngleL) * 0.5F
                Else
                    VolumeL.X = 1.0F - (AngleL / 90) * 0.5F
                End If
            End If

            ' Both channels are scaled by the sound's own volume.
            Return {VolumeL.X * Volume, VolumeL.Y * Volume}
        End Function

#End Region

#Region "Interface IDisposable"

        ''' <summary>
        ''' Dispose l'Objet Sound
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                Dim stri As String
                For Each stri In Sounds.Keys
                    Sounds(stri).Stream.Dispose()
                Next
                Sounds.Clear()
                Sounds = Nothing

                ' Buffers and voices are released before the mastering voice and the device they
                ' depend on.
                For i As Integer = 0 To mVoice.Count - 1
                    mVoice(i).Buffer.Dispose()
                    mVoice(i).Dispose()
                    mVoice(i) = Nothing
                Next
                mVoice = Nothing

                MasterVoice.Dispose()
                Device_Audio.Dispose()
                Device_Audio = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Dispose l'Objet Sound
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
