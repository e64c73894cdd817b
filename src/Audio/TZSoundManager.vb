Imports SlimDX.X3DAudio
Imports SlimDX.XAudio2

Namespace Audio

    ''' <summary>
    ''' Son: Gestion Son
    ''' </summary>
    Public Class TZSoundManager
        Implements IDisposable

#Region "Private & Internal Variables"

        ''' <summary>
        ''' Commande Principale Xaudio2
        ''' </summary>
        Friend mSoundDevice As XAudio2

        ''' <summary>
        ''' Voix de sortie principale requise pour la spatialisation audio.
        ''' </summary>
        Private mMasteringVoice As MasteringVoice

        ''' <summary>
        ''' Object Principal X3DAudio
        ''' </summary>
        Private mX3daudio As X3DAudio

        ''' <summary>
        ''' Vitesse Du Son Par Defaut Pour X3DAudio
        ''' </summary>
        Private mSpeedOfSound As Single = 340.29

        ''' <summary>
        ''' Listener Object X3DAudio
        ''' </summary>
        Private mListener As Listener
#End Region

#Region "Singleton"
        ''' <summary>
        ''' Variable Privée Instance
        ''' </summary>
        Private Shared _Instance As TZSoundManager

        ''' <summary>
        ''' Variable Privée de Verrouilage
        ''' </summary>
        Private Shared ReadOnly mylock As New Object

        ''' <summary>
        ''' Accès à l'Instance 
        ''' </summary>
        Public Shared Function Instance() As TZSoundManager
            ' The lock makes the lazy creation run once even with concurrent callers. The instance
            ' has no device until Init runs, because the constructor is empty.
            SyncLock mylock
                If _Instance Is Nothing Then _Instance = New TZSoundManager
                Return _Instance
            End SyncLock
        End Function

        ''' <summary>
        ''' Verifie si l'Instance existe déja
        ''' </summary>
        Public Shared Function IsInstanced() As Boolean
            ' This reads the field without the lock. It only tells whether Instance has been
            ' called, not whether Init has run.
            If (_Instance Is Nothing) Then Return False
            Return True
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' Intervalle de Temps entre les Updates du Moteur de Son (En Millisecondes)
        ''' </summary>
        Public Property Update_Time As Single = 50.0F

#End Region

#Region "Constructor"
        ''' <summary>
        ''' CONSTRUCTEUR: Créer un Nouveau Moteur de Son
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Init"

        ''' <summary>
        ''' Initialisation du Moteur de Son 
        ''' </summary>
        Friend Sub Init()
            ' Init must run before Volume, Calculate or Dispose, because those use the mastering
            ' voice and X3DAudio objects directly.
            mSoundDevice = New XAudio2()
            mMasteringVoice = New MasteringVoice(mSoundDevice)
            mMasteringVoice.Volume = 1.0F
            ' X3DAudio is set up for a front-left/front-right speaker pair. Doppler is computed
            ' against mSpeedOfSound, so listener and emitter velocities must use the same
            ' distance-per-second units.
            mX3daudio = New X3DAudio(SlimDX.Multimedia.Speakers.FrontLeft Or SlimDX.Multimedia.Speakers.FrontRight, mSpeedOfSound)
            ' The default listener sits at the origin, facing +Z with +Y up. X3DAudio expects the
            ' front and top vectors to be unit length and perpendicular.
            mListener = New Listener() With {.Position = New SlimDX.Vector3(0.0F, 0.0F, 0.0F), .Velocity = New SlimDX.Vector3(0.0F, 0.0F, 0.0F), .OrientFront = New SlimDX.Vector3(0.0F, 0.0F, 1.0F), .OrientTop = New SlimDX.Vector3(0.0F, 1.0F, 0.0F)}
        End Sub

#End Region

#Region "Settings Listener Properties"
        ''' <summary>
        ''' Configure l'Orientation du Listener (Joueur) dans le Monde
        ''' </summary>
        ''' <param name="Front">Orientation Devant</param>
        ''' <param name="Top">Orientation Au Dessus</param>
        Public Sub Set_Orientation(Front As Vector3, Top As Vector3)
            ' The vectors are passed through without normalising, so callers must keep them
            ' orthonormal.
            mListener.OrientFront = Front.mVector3
            mListener.OrientTop = Top.mVector3
        End Sub

        ''' <summary>
        ''' Configure la Vitesse de Deplacement du Listener (Joueur) dans le Monde
        ''' </summary>
        ''' <param name="Velocity">Vitesse de Déplacement</param>
        Public Sub Set_Velocity(Velocity As Vector3)
            mListener.Velocity = Velocity.mVector3
        End Sub

        ''' <summary>
        ''' Configure le Position du Listener (Joueur) dans le Monde
        ''' </summary>
        ''' <param name="Position">Position du Listener</param>
        Public Sub Set_Position(Position As Vector3)
            mListener.Position = Position.mVector3
        End Sub

        ''' <summary>
        ''' Initalise la Position du Listener Depuis un Objet Actor. (Par Exemple la Caméra)
        ''' </summary>
        Public Sub From_CameraActor(CameraActor As ValdeNor.Scene.TZActor)
            ' The camera velocity set here feeds the Doppler shift in Calculate.
            mListener.OrientFront = CameraActor.Direction.mVector3
            mListener.OrientTop = CameraActor.Up.mVector3
            mListener.Velocity = CameraActor.Velocity.mVector3
            mListener.Position = CameraActor.Position.mVector3
        End Sub
#End Region

#Region "Properties Options"
        ''' <summary>
        ''' Intensité du Volume Général
        ''' </summary>
        Public Property Volume As Single
            Get
                Return mMasteringVoice.Volume
            End Get
            Set(Value As Single)
                mMasteringVoice.Volume = Value
            End Set
        End Property
#End Region

#Region "Calculation"
        ''' <summary>
        ''' Calcule le Son 3D par Rapport au Listener (Via le Source & Destination)
        ''' </summary>
        Friend Sub Calculate(ByRef Emitter As Emitter, ByRef Voice As SourceVoice,
              flags As CalculateFlags)

            ' The source channel count comes from the voice and the destination count from the
            ' mastering voice. A mono source into a stereo master gives 2 matrix coefficients.
            Dim details = Voice.VoiceDetails
            Dim dspSettings As DspSettings = mX3daudio.Calculate(mListener, Emitter,
                                                               flags, details.InputChannels,
                                                               mMasteringVoice.VoiceDetails.InputChannels)

            Apply3D(Voice, dspSettings,
                   mMasteringVoice.VoiceDetails.InputChannels, flags)

        End Sub

        ''' <summary>
        ''' Applique le Son 3D au Listener Via X3DAudio
        ''' </summary>
        ''' <param name="Voice">Voice Source</param>
        ''' <param name="Settings">Settings Depuis x3DAudio</param>
        ''' <param name="DestinationChannels">Channel de Sortie</param>
        ''' <param name="Flags">Paramètre du Calcule X3D</param>
        Private Sub Apply3D(ByRef Voice As SourceVoice,
                ByRef Settings As DspSettings,
                ByRef DestinationChannels As Integer,
                ByRef Flags As CalculateFlags)

            ' The same channel counts used in Calculate are used here, so the coefficient array
            ' length matches the matrix.
            Voice.SetOutputMatrix(Voice.VoiceDetails.InputChannels, DestinationChannels, Settings.MatrixCoefficients)

            Dim test = Flags And SlimDX.X3DAudio.CalculateFlags.Doppler
            If test = SlimDX.X3DAudio.CalculateFlags.Doppler Then

                ' The Doppler factor is the whole pitch ratio for the current velocities.
                Voice.FrequencyRatio = Settings.DopplerFactor

            End If

        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Variable Pvt dispose detection
        ''' </summary>
        Private disposedValue As Boolean

        ''' <summary>
        ''' Dispose le Moteur 
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If (disposing) Then

                    mListener = Nothing

                    ' The mastering voice is released before the XAudio2 device that created it.
                    mMasteringVoice.Dispose()
                    mX3daudio.Dispose()

                    mSoundDevice.Dispose()

                End If

                ' The flag is set even when disposing is False, so a later Dispose(True) releases
                ' nothing.
                Me.disposedValue = True
            End If

        End Sub

        ''' <summary>
        ''' Dispose Le Moteur Sound
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
