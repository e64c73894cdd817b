' Gathers the engine's subsystem singletons into one lazily created shared hub and exposes them as
' fields and read-only properties. The first Instance call constructs the hub and runs Init under
' the lock, which fetches the general subsystems. Shaders, the tiled light engine, shadows and
' input are filled only when Init_Internal is called separately, so those members are Nothing
' until then. Dispose drops the shared reference, so a later Instance call builds and initializes
' a fresh hub.
Imports ValdeNor.Component
Imports ValdeNor.GUI
Imports ValdeNor.Resource
Imports ValdeNor.Scene
Imports ValdeNor.Shader
Imports ValdeNor.State
Imports ValdeNor.Texture
Imports ValdeNor.Thread
Imports ValdeNor.Tool

Namespace Manager
Public Class TZManager
    Implements IDisposable


    ''' <summary>
    ''' This is the shared single instance, set before Init runs and cleared by Dispose.
    ''' </summary>
    Private Shared _TZManager As TZManager
    Friend mShaders As TZShaderManager
    Friend mTextures As TZTextureManager
    Friend mStates As TZState
    Friend Resources As TZResourceManager
    Friend mMeshs As TZMeshManager
    Friend Batchs As TZMeshBatch
    Friend Threads As TZThreadManager
    Friend mLog As Debug.Log
    Friend mEngine As TZEngine
    Friend mScenes As TZSceneManager
    Friend ClassCollector As Debug.ClassCollector
    Friend mIndex As IndexManager
    Friend mInput As TZInput

    Friend mLines As Line.TZLineRender
    Friend LightEngine As Graphics.TZTiledLight

    Friend mWindows As GUI.TZWindowManager

    Friend mSprites As Graphics.TZSpriteBatch



    Friend mSkinMeshs As TZSkinMeshBatch
    Friend ShadowEngine As Graphics.TZShadows
    Friend mCloudPoints As TZCloudPointsManager

    Friend mMovingDetector As TZMovingDetector
    Friend mRenderGraph As TZRenderGraph
    Friend mSounds As Audio.TZSoundManager

    Private Shared ReadOnly mylock As New Object()


    ''' <summary>
    ''' _TZManager is assigned before Init runs. A subsystem that calls Instance again during Init
    ''' on the same thread passes the reentrant SyncLock and receives this hub with its later fields
    ''' still Nothing.
    ''' </summary>
    Public Shared Function Instance() As TZManager
        SyncLock (mylock)
            If _TZManager Is Nothing Then
                _TZManager = New TZManager
                _TZManager.Init()
            End If
            Return _TZManager
        End SyncLock
    End Function

    ''' <summary>
    ''' This reads the shared field without taking the lock, and returns True as soon as
    ''' construction is assigned, even while Init is still running.
    ''' </summary>
    Public Shared Function IsInstanced() As Boolean
        If _TZManager Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Instance calls this once, and it fetches the general subsystems in the order listed.
    ''' IndexManager.Instance creates the index manager here if none exists yet.
    ''' </summary>
    Friend Sub Init()

        mLog = Debug.Log.Instance
        Threads = TZThreadManager.Instance
        mEngine = TZEngine.Instance
        Resources = TZResourceManager.Instance
        mTextures = TZTextureManager.Instance
        mMeshs = TZMeshManager.Instance
        mScenes = TZSceneManager.Instance
        ClassCollector = Debug.ClassCollector.Instance

        mIndex = IndexManager.Instance
        Batchs = TZMeshBatch.Instance
        mLines = Line.TZLineRender.Instance
        mWindows = TZWindowManager.Instance
        mSprites = Graphics.TZSpriteBatch.Instance
        mSkinMeshs = TZSkinMeshBatch.Instance
        mCloudPoints = Component.TZCloudPointsManager.Instance
        mMovingDetector = Tool.TZMovingDetector.Instance
        mRenderGraph = TZRenderGraph.Instance()
        mSounds = Audio.TZSoundManager.Instance
    End Sub

    ''' <summary>
    ''' Instance does not call this, so whoever needs shaders, light, shadows or input must call it.
    ''' Until then, Shaders and Input return Nothing.
    ''' </summary>
    Friend Sub Init_Internal()
        mShaders = Shader.TZShaderManager.Instance
        LightEngine = Graphics.TZTiledLight.Instance
        ShadowEngine = Graphics.TZShadows.Instance
        mInput = TZInput.Instance

    End Sub

    ''' <summary>
    ''' The properties return the stored references without creating anything, so their values
    ''' depend on which of Init and Init_Internal has run.
    ''' </summary>
    Friend ReadOnly Property Shaders As TZShaderManager
        Get
            Return mShaders
        End Get
    End Property

    Public ReadOnly Property Textures As TZTextureManager
        Get
            Return mTextures
        End Get
    End Property

    Friend ReadOnly Property States As TZState
        Get
            Return mStates
        End Get
    End Property

    Friend ReadOnly Property Meshs As TZMeshManager
        Get
            Return mMeshs
        End Get
    End Property

    Public ReadOnly Property Engine As TZEngine
        Get
            Return mEngine
        End Get
    End Property

    Public ReadOnly Property Index As IndexManager
        Get
            Return mIndex
        End Get
    End Property

    Public ReadOnly Property Input As TZInput
        Get
            Return mInput
        End Get
    End Property

    Public ReadOnly Property Lines As Line.TZLineRender
        Get
            Return mLines
        End Get
    End Property

    Public ReadOnly Property Windows As TZWindowManager
        Get
            Return mWindows
        End Get
    End Property

    Public ReadOnly Property Scenes As TZSceneManager
        Get
            Return mScenes
        End Get
    End Property

    Public ReadOnly Property Log As Debug.Log
        Get
            Return mLog
        End Get
    End Property
    Public ReadOnly Property RenderGraph As TZRenderGraph
        Get
            Return mRenderGraph
        End Get
    End Property

    Public ReadOnly Property Sounds As Audio.TZSoundManager
        Get
            Return mSounds
        End Get
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' This only clears the shared reference and does not dispose the subsystems held in the
    ''' fields. The next Instance call builds a new hub and reruns Init.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)

        _TZManager = Nothing
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
End Namespace
