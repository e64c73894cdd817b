'------------------------------------------------------------------------
'GENERAL
Imports SlimDX
Imports SlimDX.D3DCompiler
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI

Imports ValdeNor.Texture
Imports ValdeNor.Geometry
Imports ValdeNor.Input
Imports ValdeNor.Shader
Imports ValdeNor.Component

Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.Text.RegularExpressions
Imports System.Management
Imports ValdeNor.Animation
Imports ValdeNor.Physics
Imports ValdeNor.Scene
Imports ValdeNor.Graphics

''' <summary>
''' ValdeNor Engine Main Class. Manage all engine resources.
''' Handle windows/devices instance, cameras, states, and create the Manager.
''' Use Instance() to get the Singleton unique instance of the class.
''' <example>
''' <code>
''' TZEngine.Instance().Function_Class()
''' </code>
''' </example>
''' </summary>
Public Class TZEngine
    Implements IDisposable

    ''' <summary>
    ''' Created lazily under mylock, and the constructor is private, so Instance is the only way
    ''' to get the engine. Creating it does no setup; Init must follow.
    ''' </summary>
    Private Shared _Instance As TZEngine
    Private Shared ReadOnly mylock As Object = New Object
    '''<summary>Return an instance of the class. Singleton</summary>
    Public Shared Function Instance() As TZEngine
        SyncLock (mylock)
            If _Instance Is Nothing Then
                _Instance = New TZEngine
            End If
            Return _Instance
        End SyncLock
    End Function
    '''<summary>Return if engine is instanced</summary>
    Public Shared Function IsInstanced() As Boolean
        ' Reads without the lock. It becomes True after the first Instance call and False
        ' again once Dispose clears _Instance.
        If _Instance Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

#Region "Null Private and internal variable"

    ''' <summary>
    ''' Scale of billboard text per unit of camera distance; see Text_Billboard_Write.
    ''' </summary>
    Private Const Text_Billboard_Scale As Single = 0.0005
    ''' <summary>
    ''' The placeholders index the argument list built in Render_End: {0} is the value colour,
    ''' {1} the label colour, {2} the frame rate, and {17}/{18} min and max. Any change here
    ''' must follow the argument order there.
    ''' </summary>
    Private Const Fps_String_0 As String = "{0}{2} ({17}/{18}){1} fps(min/max)"
    ''' <summary>
    ''' {13} ms per frame; {3} draw, {4} texture, {5} shader, {6} shader-variable and {9} state
    ''' calls; {7} tasks; {14} loading percent; {8} resources; {10} lights; {15}/{16} shadow
    ''' updates and shadows; {11}x{12} light tiles.
    ''' </summary>
    Private Const Fps_String_1 As String = " | {0}{13}{1} ms/f | {0}{3}{1} dc/f | {0}{4}{1} tc/f | {0}{5}{1} sc/f | {0}{6}{1} sv/f | {0}{9}{1} st/f" & vbCrLf &
                                           "{0}{7}{1} tasks ({14}%) | {0}{8}{1} Res | {0}{10}{1} lights | {0}{15}/{16}{1} Update/Shadows | {0}{11}x{12}{1} tiles"
    ''' <summary>
    ''' {0} to {3} colour the letter groups of the engine name, {4} and {5} colour the words
    ''' that follow, and {6} is the product version.
    ''' </summary>
    Private Const Fps_String_2 As String = "{0}T{1}z{2}u{3}3D {4}Alpha {5}{6}"

    Friend TILE_SIZE As Integer = 32 ' MUST match HLSL
    Friend mDev As Direct3D11.Device ' d3d11 device use to create resource
    Friend mWindows As List(Of Struct_Window)
    Friend mWindowChanged As Boolean ' if the window changed.
    ''' <summary>
    ''' -1 until the first window is created; Resize treats -1 as no window.
    ''' </summary>
    Friend mCurrentWindowID As Integer = -1 ' the focus windows ID.
    Friend mStencilDescription As Texture2DDescription
    Friend mImmediateContext As DeviceContext
    Friend mDeferredContext() As DeviceContext
    Friend mDeferredCommandList() As CommandList
    Friend mViewport_Current As Direct3D11.Viewport
    Friend mViewportFactor As Vector2
    Friend mDoRender As Boolean
    Friend mCamera_Active As TZCamera ' current camera processed
    Friend mCamera_Debug As TZCamera ' camera debug
    Private mCameraActor_Debug As Scene.TZActor
    Friend mCamera_Debug_Enable As Boolean = False ' if debug camera is displayed
    Friend camera_Forced As Boolean = False
    Friend mDepthStencilFormat As Format
    ''' <summary>
    ''' Passed to Present as the sync interval.
    ''' </summary>
    Friend mVSync As Integer = 0 'synchro 0 = no, 1 = yes.
    Friend mFilter_Current As SamplerState
    Friend mCurrent_Scene As Scene.TZScene
    Friend mParallelOption As ParallelOptions
    Friend mResolution_Width As Integer = 1280
    Friend mResolution_Height As Integer = 720
    Friend mLockAssimp As New Object
    Friend mLockLights As New Object
    Friend mEnable_Behavior As Boolean = True
    Friend mThreadusingResource As Integer = 0
    Friend mDepthPass As Boolean = False
    Friend mShadowPass As Boolean = False 'for culling renderqueue
    Private mSolrorixVersion As String
    Private mMedia_Path As List(Of String)
    Friend TimeWatch As Stopwatch

    Private WaitKeyPress As Boolean
    Private mResult_Present As Result
    Private mPresentFlag As PresentFlags

    Friend mText As TZFont
    Private mSprite As TZSprite
    Private mDrawCall As Integer
    Private mTexCall As Integer
    Private mShaderCall As Integer
    Private mStateCall As Integer
    Private mShaderVarCall As Integer
    Private mLightCount As Integer
    Private mShadowsCount As Integer
    Private mShadowsUpdate As Integer
    Private mDoScreenShot As Boolean = False
    Private mScreenShotPath As String = ""
    Private mIsRendering As Boolean = False

    Private mRenderTargetView_Null(0) As RenderTargetView
    ''' <summary>
    ''' One-element array of Nothing, used to clear pixel shader slots in Render_Begin.
    ''' </summary>
    Private mClearShaderRessources(0) As ShaderResourceView
    Friend mRenderSceneSprite As Boolean = False
#End Region

#Region "private variables"
    Private TextData_Position As Vector2 = New Vector2(8, 8)
    Private TextData_Margin As Vector2 = New Vector2(4, 4)
    Private mTextData_Color As Struct_TextData_Color

    Private Const Default_Depth_ClearValue As Single = 1.0F
    Private Const Default_Stencil_ClearValue As Byte = 0

    Private mQuad As TZQuad
    Private mShaderClear As TZShader
    Private mQuadInputElement As InputLayout
    Private mClearColor As Color
    Private Manager As ValdeNor.Manager.TZManager
    Private mQuerySwitch As Boolean
    Friend CanUpdatePhysics As Boolean = True
    Private mTextFps As String
    ''' <summary>
    ''' A reused one-element array, so the single-target SetTargets overloads do not allocate
    ''' per call. It keeps a reference to the last target set.
    ''' </summary>
    Private mTempTarget(0) As RenderTargetView


#End Region

#Region "internal structs"
    ''' <summary>
    ''' Colour codes produced by ColorString and embedded in the overlay text, plus the overlay
    ''' box colours.
    ''' </summary>
    Private Structure Struct_TextData_Color
        Friend Data As String
        Friend Label As String
        Friend Text_T As String
        Friend Text_Z As String
        Friend Text_U As String
        Friend Text_3D As String
        Friend Version As String
        Friend BackGround_Color As Color
        Friend Border_Color As Color
    End Structure
    ''' <summary>
    ''' Struct_Window is a value type, so mWindows(i) returns a copy, and VB does not allow
    ''' assigning a field through the list indexer. To change a field, copy it, change it and
    ''' write it back, as Resize, Remove_Window and Camera_Update do. FrameRate is a class, so
    ''' its fields can be changed in place through any copy.
    ''' </summary>
    Friend Structure Struct_Window
        Friend Swap As SwapChain
        Friend SwapDescription As SwapChainDescription
        Friend RenderTargetView As Direct3D11.RenderTargetView
        Friend Factory As SlimDX.DXGI.Factory
        Friend BackBuffer As Texture2D
        Friend Control As Control
        Friend Form As Form
        Friend Viewport As Direct3D11.Viewport
        Friend DepthStencilView As Direct3D11.DepthStencilView
        Friend DepthStencil As Texture2D
        Friend FrameRate As TZFrameRate
        Friend Actif As Boolean
        Friend Resized As Boolean
    End Structure
    ''' <summary>
    ''' Because this is a class, every copy of a Struct_Window shares one instance. Writes made
    ''' through With mWindows(id).FrameRate therefore reach the stored window.
    ''' </summary>
    Friend Class TZFrameRate
        Friend mFrameRate As Integer
        Friend FrameRate_Draw As Integer
        Friend mFrameMin As Integer
        Friend mFrameMax As Integer
        Friend mElapsedTime As Double
        Friend mElapsedTime_Previous As Double
        Friend mElapsedTime_Transfere As Double
        Friend mElapsedTimeTotal_Start As Double
        Friend FrameRate_LastTick As Double
        Friend mElapsedTimeCumuled As Double
        Friend mElapsedTimeCumuled_Draw As Double

        Friend mTickBySecond As Long
        Friend mTickTimer_Start As Long
        Friend mTickTimer_Last As Long
        Friend mTickCount As Integer
        Friend mTick As Boolean
        Friend mTickSecond As Boolean
    End Class
#End Region

#Region "Init"
    '''<summary>Private instance constructor</summary>
    Private Sub New()
    End Sub

    Private Sub Init_Solrorix()
        Dim myVersion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(
        System.Reflection.Assembly.GetExecutingAssembly().Location)
        Debug.Log.Instance.Write(String.Format("INITIALIZE ValdeNor Engine Version: {0}", myVersion.ProductVersion), eLogState.Information)
        mSolrorixVersion = myVersion.ProductVersion
    End Sub
    Private Sub Add_Assimp()
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\Assimp64.dll") Then
            Debug.Log.Instance.Write("Remove old Assimp64.dll...", eLogState.Information)
            IO.File.Delete(My.Application.Info.DirectoryPath & "\Assimp64.dll")
        End If
        If IO.File.Exists(My.Application.Info.DirectoryPath & "\assimp.dll") Then
            Dim myVersion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\assimp.dll")
            If myVersion.ProductVersion = "" OrElse Not myVersion.ProductVersion.StartsWith("5.0.0.0") Then
                Debug.Log.Instance.Write("Remove old Assimp.dll...", eLogState.Information)
                IO.File.Delete(My.Application.Info.DirectoryPath & "\assimp.dll")
                Debug.Log.Instance.Write("... Add assimp.dll", eLogState.Information)
                IO.File.WriteAllBytes(My.Application.Info.DirectoryPath & "\assimp.dll", My.Resources.assimp)
            Else
                Debug.Log.Instance.Write("... File assimp.dll already present", eLogState.Information)
            End If
        Else
            Debug.Log.Instance.Write("Add assimp.dll", eLogState.Information)
            IO.File.WriteAllBytes(My.Application.Info.DirectoryPath & "\assimp.dll", My.Resources.assimp)
        End If
    End Sub
    ''' <summary>
    ''' Needs mImmediateContext, which TZState is built on. mMedia_Path is created here, so
    ''' Add_MediaPath and File_Exist can only be used after Init.
    ''' </summary>
    Private Sub Init_Manager()
        Manager = ValdeNor.Manager.TZManager.Instance()
        Manager.Init_Internal()

        'INIT MANAGER AFTER ASSIMP
        Manager.mLog.Write("----------------------------------------------------", eLogState.Separator)
        Manager.mLog.Write("ENGINE: Initialize Manager...", eLogState.Information)
        mMedia_Path = New List(Of String)
        Manager.mTextures.Init()
        Manager.mStates = New State.TZState(mImmediateContext)
        Manager.mStates.Init()

        Manager.Batchs.Init()
        Manager.LightEngine.Init()
        Manager.ShadowEngine.Init()
        Manager.mSkinMeshs.Init()
        Manager.mLines.Init()
        Manager.mWindows.Init()
        Manager.mCloudPoints.Init()
        Manager.mRenderGraph.Init()
        Manager.mSounds.Init()

        Manager.mLog.Manager_Instance(Manager)
        Manager.mLog.Write("ENGINE: ...Manager Initialized", eLogState.Success)
        Manager.mLog.Write("----------------------------------------------------", eLogState.Separator)
    End Sub
    ''' <summary>
    ''' Needs the Manager and a created window. It shows that window's form, stamps the window's
    ''' start time, and sizes the debug camera from the current viewport.
    ''' </summary>
    Private Sub Init_Engine()
        'INIT Engine
        Manager.mLog.Write("ENGINE: Internal Initialize..", eLogState.Information)
        Manager.mStates.Filtering(eFilter.AnisotropicX8)

        mText = New TZFont("Courier New", 20, FontStyle.Bold, 2)
        mText.Filter(eFilter.Bilinear)
        mText.Kerning = -1
        mSprite = New TZSprite(50)

        ' Busy-waits until the task list is empty. It then sets Process_StartWait, so tasks
        ' queued from here on wait for Load, WaitLoad or MainThread_Start.
        While Manager.Threads.HaveTask
        End While
        Manager.Threads.Process_StartWait = True

        mParallelOption = New ParallelOptions
        ' -1 leaves the degree of parallelism unlimited.
        mParallelOption.MaxDegreeOfParallelism = -1

        Mesh_Load_Texture = True


        mDoRender = True
        ' TimeWatch starts here, and every elapsed-time value in the engine counts from this
        ' point.
        TimeWatch = Stopwatch.StartNew()
        ' Only the first window gets a start stamp. Windows created later keep 0, so for them
        ' TotalTimeMilliseconds equals ElapsedMilliseconds.
        mWindows(mCurrentWindowID).FrameRate.mElapsedTimeTotal_Start = TimeWatch.ElapsedMilliseconds
        mWindows(mCurrentWindowID).Form.Show()
        mWindows(mCurrentWindowID).Form.Focus()

        mQuad = New TZQuad(True, Color.White)
        mShaderClear = Manager.Shaders.Get_ClearQuad()
        mQuadInputElement = New InputLayout(Manager.mEngine.mDev, mShaderClear.Signature, mQuad.Get_InputElement)


        ' One frame is rendered and presented so the window shows text during the rest of
        ' startup.
        Render_Begin(Color.Black)
        Text_Write("Initialising...", New Vector2(10, 10), Color.White, 0.5)
        Application.DoEvents()
        Render_End()

        Manager.mLog.Write("ENGINE: ...Internal Initialized", eLogState.Success)
        Manager.mLog.Write("----------------------------------------------------", eLogState.Separator)

        mCameraActor_Debug = New Scene.TZActor("solrorix_Camera_Debug")
        mCamera_Debug = New TZCamera("solrorix_CameraActor_Debug")
        mCamera_Debug.Set_Mode(eCameraMode.First_Person)
        ' The aspect comes from the viewport set in Init_Device; for example, 1280/720 ≈ 1.78.
        ' Near plane 0.1, far plane 10000.
        mCamera_Debug.Perspective(75, CSng(Viewport_Width() / Viewport_Height()), 0.1, 10000)
        mCameraActor_Debug.Position = New Vector3(0, 0, 0)
        mCameraActor_Debug.Add_Component(mCamera_Debug)
        mTextData_Color = New Struct_TextData_Color
        With mTextData_Color
            .Data = TZGlobal.Colors.ColorString(Color.Yellow)
            .Label = TZGlobal.Colors.ColorString(Color.White)
            .Text_T = TZGlobal.Colors.ColorString(Color.FromArgb(255, 85, 85))
            .Text_Z = TZGlobal.Colors.ColorString(Color.FromArgb(212, 255, 42))
            .Text_U = TZGlobal.Colors.ColorString(Color.FromArgb(85, 153, 255))
            .Text_3D = TZGlobal.Colors.ColorString(Color.White)
            .Version = TZGlobal.Colors.ColorString(Color.Red)
            .BackGround_Color = Color.FromArgb(180, 31, 31, 31)
            .Border_Color = Color.FromArgb(215, 16, 16, 16)
        End With

        ' One thread per logical processor by default.
        Me.Thread_Max = Environment.ProcessorCount
        ' Clears the min/max left by the startup frame.
        FramePerSecond_Reset_Stats()
    End Sub

    '''<summary>Initialize engine resources/devices/inputs and Manager.</summary>
    '''<param name="Handle">Handle of the control where rendering will be performed.</param>
    Public Sub Init(Handle As IntPtr)
        ' Windowed: the size comes from the control's client area.
        Init_Device(Handle, True)
    End Sub

    '''<summary>Initialize engine resources/devices/inputs and Manager. In fullscreen</summary>
    '''<param name="Handle">Handle of the control where rendering will be performed.</param>
    '''<param name="Width">Width of the viewport</param>
    '''<param name="Height">Height of the viewport</param>
    Public Sub Init(Handle As IntPtr, Width As Integer, Height As Integer)
        ' Fullscreen at Width x Height.
        Init_Device(Handle, False, Width, Height)
    End Sub

    'Init the device, manger, and engine.
    Private Sub Init_Device(Handle As IntPtr, Windowed As Boolean, Optional Width As Integer = -1, Optional Height As Integer = -1)

        ' Version logging and the assimp.dll check run before any device or Manager work.
        ' Init_Manager needs the Manager to start after assimp.dll is in place.
        Init_Solrorix()
        ' prevent multiples loading if assimd64.dll
        Add_Assimp()

        Dim myLog As Debug.Log = Debug.Log.Instance()
        myLog.Write("Dll Initialized.", eLogState.Information)
        myLog.Write("----------------------------------------------------", eLogState.Separator)

        mWindows = New List(Of Struct_Window)
        ' -1 means use Default_Resolution, which is 1280x720 unless changed before Init.
        If Width = -1 Then Width = mResolution_Width
        If Height = -1 Then Height = mResolution_Height
        If Windowed Then
            myLog.Write("DEVICE INIT: Window mode.", eLogState.Information)
        Else
            myLog.Write("DEVICE INIT: Fullscreen mode. " & Width & "x" & Height & "x", eLogState.Information)
        End If


        ' Only feature level 11_0 is requested, with no creation flags.
        Dim Levels() As FeatureLevel = {FeatureLevel.Level_11_0}
        Dim myCreationFlag As DeviceCreationFlags = 0

        'Create Device
        mDev = New Device(DriverType.Hardware, myCreationFlag, Levels)

        'Fonctionne sur certaine CG
        If Format_Supported(Format.D16_UNorm, FormatSupport.DepthStencil) Then mDepthStencilFormat = Format.D16_UNorm
        ' Each supported format overwrites the choice before it, so D32_Float wins over
        ' D24_UNorm_S8_UInt, which wins over the D16_UNorm check above.
        If Format_Supported(Format.D24_UNorm_S8_UInt, FormatSupport.DepthStencil) Then mDepthStencilFormat = Format.D24_UNorm_S8_UInt
        If Format_Supported(Format.D32_Float, FormatSupport.DepthStencil) Then mDepthStencilFormat = Format.D32_Float
        myLog.Write("DEVICE INIT: Stencil Format supported: " & [Enum].GetName(GetType(Format), mDepthStencilFormat), eLogState.Information)

        ' Format.Unknown is the enum's zero value, so the format stays Unknown when none of
        ' the three checks passes. Init then stops here, before the Manager and any window
        ' exist. DoRender stays False, because mDoRender is only set in Init_Engine.
        If mDepthStencilFormat = Format.Unknown Then
            MsgBox("format stencil vide: anormal!")
            Exit Sub
        End If

        ' The immediate context must exist before Init_Manager, which builds TZState on it.
        ' Init_Manager in turn must run before Create_New_Window, which logs through the
        ' Manager and registers the window with the light engine.
        mImmediateContext = mDev.ImmediateContext
        Init_DeferredContext(4)

        'Init Manager
        Init_Manager()

        Try
            mCurrentWindowID = Create_New_Window(Handle, Windowed, Width, Height)
            ' DedicatedVideoMemory is in bytes, and the two divisions by 1024 give megabytes;
            ' 4294967296 gives 4096 Mb.
            myLog.Write("DEVICE INIT: Video Memory: " & CInt(mWindows(mCurrentWindowID).Factory.GetAdapter(0).Description.DedicatedVideoMemory / 1024 / 1024).ToString & " Mb", eLogState.Information)

            mViewport_Current = mWindows(mCurrentWindowID).Viewport
            Set_Viewport(mWindows(mCurrentWindowID).Viewport)
        Catch DXE As SlimDX.SlimDXException
            myLog.Write("DEVICE INIT: Failed! Message: " & DXE.Message, eLogState.Error)
            MsgBox(DXE.Message)
        End Try
        myLog.Write("DEVICE INIT: Successful!", eLogState.Success)
        myLog.Write("----------------------------------------------------", eLogState.Separator)

        'RUN
        Init_Engine()

        myLog.Write("VALDENOR Engine Ready !", eLogState.Information)
        myLog.Write("----------------------------------------------------", eLogState.Separator)

        If Debug_LogOutput Then mWindows(mCurrentWindowID).Form.Focus()
    End Sub

    Private Sub Init_DeferredContext(Count As Integer)
    End Sub

    'Create new window/viewport self.
    '''<summary>Create a new window.</summary>
    '''<param name="Handle">Handle of the control where rendering will be performed.</param>
    '''<param name="Windowed">Define if the new window is windowed.</param>
    '''<param name="Width">Width of the viewport</param>
    '''<param name="Height">Height of the viewport</param>
    Public Function Create_New_Window(Handle As IntPtr, Windowed As Boolean, Width As Integer, Height As Integer) As Integer
        Dim myW As New Struct_Window
        myW.Control = Control.FromHandle(Handle)
        myW.Form = myW.Control.FindForm
        Dim myRefreshRate As Integer

        ' For a windowed swap chain, the control's client size replaces the Width and Height
        ' arguments, so those arguments only take effect in fullscreen.
        If myW.Control IsNot Nothing Then
            If Windowed Then
                Width = myW.Control.ClientSize.Width
                Height = myW.Control.ClientSize.Height
            End If
        End If

        'Get refresh rate 
        Dim query1 As New SelectQuery("Win32_VideoController")
        ' Every video controller WMI reports is visited, and the last one with a value wins.
        ' One is added to it, and the result is floored at 60. Examples: 59 Hz gives 60, 60 Hz
        ' gives 61, 144 Hz gives 145, and no value at all gives 60.
        Dim search1 As New ManagementObjectSearcher(query1)
        Dim info1 As ManagementObject
        For Each info1 In search1.Get()
            Dim value1 = info1("CurrentRefreshRate")
            If Not value1 Is Nothing Then
                myRefreshRate = CInt(value1) + 1
            End If
        Next
        myRefreshRate = Math.Max(myRefreshRate, 60)


        myW.SwapDescription = New SwapChainDescription
        With myW.SwapDescription
            ' One buffer with Discard. Resize passes the same buffer count and the format
            ' given here to ResizeBuffers.
            .BufferCount = 1
            .Usage = Usage.RenderTargetOutput
            .OutputHandle = Handle
            .IsWindowed = Windowed

            .ModeDescription = New ModeDescription(Width, Height, New Rational(myRefreshRate, 1), Format.R8G8B8A8_UNorm)
            .SampleDescription = New SampleDescription(1, 0)
            .Flags = SwapChainFlags.AllowModeSwitch
            .SwapEffect = SwapEffect.Discard
        End With

        myW.Factory = New SlimDX.DXGI.Factory
        myW.Swap = New SlimDX.DXGI.SwapChain(myW.Factory, mDev, myW.SwapDescription)
        myW.BackBuffer = Direct3D11.Resource.FromSwapChain(Of Texture2D)(myW.Swap, 0)
        myW.RenderTargetView = New RenderTargetView(mDev, myW.BackBuffer)


        ' IgnoreAltEnter stops DXGI from toggling fullscreen on Alt+Enter by itself.
        ' FullScreen_Switch is then the only path that changes the mode, and it keeps the
        ' buffers and the control size in step.
        myW.Factory.SetWindowAssociation(Handle, WindowAssociationFlags.IgnoreAltEnter)

        myW.Viewport = New Direct3D11.Viewport(0, 0, Width, Height)

        ' mStencilDescription is one shared field. Every new window and every resize overwrite
        ' its Width and Height, so it holds the size of the last window built or resized, not
        ' necessarily the current one. Its format is the mDepthStencilFormat chosen in
        ' Init_Device.
        With mStencilDescription
            .ArraySize = 1
            .BindFlags = BindFlags.DepthStencil
            .CpuAccessFlags = CpuAccessFlags.None
            .Format = mDepthStencilFormat
            .Height = Height
            .Width = Width
            .MipLevels = 1
            .OptionFlags = ResourceOptionFlags.None
            .SampleDescription = New SampleDescription(1, 0)
            .Usage = ResourceUsage.Default
        End With
        myW.DepthStencil = New Texture2D(mDev, mStencilDescription)
        myW.DepthStencilView = New DepthStencilView(mDev, myW.DepthStencil)

        myW.FrameRate = New TZFrameRate
        ' These sentinels make the first measured frame rate replace both min and max in
        ' FrameRate_Calculate.
        myW.FrameRate.mFrameMin = 9999
        myW.FrameRate.mFrameMax = -9999
        myW.Actif = True

        ' A slot freed by Remove_Window is reused before the list grows, so IDs handed out
        ' earlier stay valid. The light engine receives -1 when the window is appended and the
        ' slot index when a slot is reused. Example: windows 0, 1 and 2 exist and 1 was
        ' removed; the next call fills slot 1 and returns 1.
        Dim Add As Boolean = True
        Dim Index As Integer = -1
        For o As Integer = 0 To mWindows.Count - 1
            If mWindows(o).Actif = False Then
                Index = o
                Add = False
                Exit For
            End If
        Next
        If Add Then
            mWindows.Add(myW)
            Manager.LightEngine.Create_Window(Width, Height, TILE_SIZE, -1)
            Index = mWindows.Count - 1
        Else
            mWindows(Index) = myW
            Manager.LightEngine.Create_Window(Width, Height, TILE_SIZE, Index)
        End If

        Manager.mLog.Write("DEVICE Create Window: " & Width & "x" & Height, eLogState.Creation)

        Return Index
    End Function

    '''<summary>Remove a window.</summary>
    '''<param name="Index">Dispose the window from the given index.</param>
    Public Sub Remove_Window(Index As Integer)
        ' The slot stays in mWindows, marked inactive, so other window IDs do not shift.
        ' Resize skips inactive slots, and the next Create_New_Window reuses this one. The
        ' copy is written back so the Actif flag sticks. An index past the end of the list
        ' throws.
        Dim myW As Struct_Window
        myW = mWindows(Index)
        myW.BackBuffer.Dispose()
        myW.DepthStencil.Dispose()
        myW.DepthStencilView.Dispose()
        myW.Factory.Dispose()
        myW.RenderTargetView.Dispose()
        myW.Swap.Dispose()
        myW.Actif = False
        mWindows(Index) = myW

        Manager.LightEngine.Unload(Index)
    End Sub


    '''<summary>Must be call before Init.</summary>
    '''<param name="Width">Width of the viewport</param>
    '''<param name="Height">Height of the viewport</param>
    Public Sub Default_Resolution(Width As Integer, Height As Integer)
        mResolution_Width = Width
        mResolution_Height = Height
    End Sub
    '''<summary>Handle of the device was created for the given windows id.</summary>
    '''<param name="WIndowID">WindowID.</param>
    Default Public ReadOnly Property Window_Handle(WIndowID As Integer) As IntPtr
        Get
            ' Default property: engine(id) returns the output handle the window's swap chain
            ' was created with.
            Dim myW As Struct_Window = mWindows(WIndowID)
            Return myW.SwapDescription.OutputHandle
        End Get
    End Property
#End Region

#Region "resize/FullScreen window"


    '''<summary>Set the current window mode to fullscreen or windowed.</summary>
    '''<param name="Window_Width">Width of the windowed viewport.</param>
    '''<param name="Window_Height">Height of the windowed viewport.</param>
    '''<param name="FullScreen_Width">Width of the fullscreen viewport.</param>
    '''<param name="FullScreen_Height">Height of the fullscreen viewport.</param>
    Public Sub FullScreen_Switch(Window_Width As Integer, Window_Height As Integer, FullScreen_Width As Integer, FullScreen_Height As Integer)
        FullScreen_Switch(Window_Width, Window_Height, FullScreen_Width, FullScreen_Height, mCurrentWindowID)
    End Sub

    '''<summary>Set the window mode to fullscreen or windowed.</summary>
    '''<param name="Window_Width">Width of the windowed viewport.</param>
    '''<param name="Window_Height">Height of the windowed viewport.</param>
    '''<param name="FullScreen_Width">Width of the fullscreen viewport.</param>
    '''<param name="FullScreen_Height">Height of the fullscreen viewport.</param>
    ''' <param name="WindowID">Window ID of the concerned window.</param>
    Public Sub FullScreen_Switch(Window_Width As Integer, Window_Height As Integer, FullScreen_Width As Integer, FullScreen_Height As Integer, WindowID As Integer)
        ' While mQuerySwitch is set, Resize(WindowID) ignores control resize events raised
        ' during the mode change. Leaving fullscreen takes the swap chain out of fullscreen
        ' first and then resizes the buffers. Entering fullscreen resizes the buffers first
        ' and then switches.
        mQuerySwitch = True
        If mWindows(WindowID).Swap.IsFullScreen Then
            mWindows(WindowID).Swap.IsFullScreen = False
            Resize(Window_Width, Window_Height, WindowID)
            ' The control ends up 16 wider and 38 taller than the requested size; for example,
            ' 1280x720 gives 1296x758.
            mWindows(WindowID).Control.Width = Window_Width + 16
            mWindows(WindowID).Control.Height = Window_Height + 38
        Else
            Resize(FullScreen_Width, FullScreen_Height, WindowID)
            mWindows(WindowID).Swap.IsFullScreen = True
        End If
        mQuerySwitch = False
    End Sub

    '''<summary>Call to resize the current window after resize the control.</summary>
    Public Sub Resize_CurrentWindow()
        Resize(mCurrentWindowID)
    End Sub
    '''<summary>Call to resize the concerned after resize the control.</summary>
    ''' <param name="WindowID">Window ID of the concerned window.</param>
    Public Sub Resize(WindowID As Integer)
        ' -1 means no window has been created yet; it is the initial value of
        ' mCurrentWindowID.
        If WindowID <> -1 Then
            ' Fullscreen windows are not resized from the control size; FullScreen_Switch sets
            ' their size itself.
            If mWindows(WindowID).Swap.IsFullScreen = False AndAlso Not mQuerySwitch Then
                Resize(mWindows(WindowID).Control.ClientSize.Width, mWindows(WindowID).Control.ClientSize.Height, WindowID)
            End If
        End If
    End Sub
    '''<summary>Call to resize all created windows</summary>
    Public Sub Resize_Windows()
        ' Inactive slots are passed along too, but Resize ignores them.
        For w As Integer = 0 To mWindows.Count - 1
            Resize(mWindows(w).Control.ClientSize.Width, mWindows(w).Control.ClientSize.Height, w)
        Next
    End Sub

    ''' <summary>
    ''' Copies the viewport into mViewport_Current field by field and binds it on the immediate
    ''' context.
    ''' </summary>
    Friend Sub Set_Viewport(Vp As Direct3D11.Viewport)
        With mViewport_Current
            .X = Vp.X
            .Y = Vp.Y
            .Width = Vp.Width
            .Height = Vp.Height
            .MinZ = Vp.MinZ
            .MaxZ = Vp.MaxZ
        End With
        ' Reciprocal of the viewport size; 1280 wide gives 0.00078125.
        mViewportFactor = New Vector2(1 / mViewport_Current.Width, 1 / mViewport_Current.Height)
        mImmediateContext.Rasterizer.SetViewports(Vp)
    End Sub

    'Resize current window
    Private Sub Resize(Width As Integer, Height As Integer)
        Resize(Width, Height, mCurrentWindowID)
    End Sub
    Private Sub Resize(Width As Integer, Height As Integer, WindowID As Integer)
        ' A zero width or height leaves the old buffers and viewport as they are. This also
        ' keeps the 1/Width and 1/Height factors in Set_Viewport finite.
        If Not Width = 0 And Not Height = 0 Then
            Dim myW As Struct_Window = mWindows(WindowID)
            If myW.Actif Then
                ' Buffers are rebuilt only when the size really changes. Every view on the
                ' back buffer is unbound from the context and released before ResizeBuffers,
                ' because DXGI refuses to resize while references to the buffers are still held.
                If Not Width = myW.Viewport.Width OrElse Not Height = myW.Viewport.Height Then

                    'Release the resources
                    mImmediateContext.OutputMerger.SetTargets(CType(Nothing, DepthStencilView), CType(Nothing, RenderTargetView))
                    myW.RenderTargetView.Dispose()
                    myW.DepthStencilView.Dispose()
                    myW.DepthStencil.Dispose()
                    myW.BackBuffer.Dispose()


                    myW.Viewport.Width = Width
                    myW.Viewport.Height = Height

                    mStencilDescription.Height = Height
                    mStencilDescription.Width = Width

                    Dim myFormat As Format = mWindows(WindowID).SwapDescription.ModeDescription.Format
                    mWindows(WindowID).Swap.ResizeBuffers(1, Width, Height, myFormat, SlimDX.DXGI.SwapChainFlags.None)

                    myW.BackBuffer = Direct3D11.Resource.FromSwapChain(Of Texture2D)(myW.Swap, 0)
                    myW.RenderTargetView = New RenderTargetView(mDev, myW.BackBuffer)
                    myW.DepthStencil = New Texture2D(mDev, mStencilDescription)
                    myW.DepthStencilView = New DepthStencilView(mDev, myW.DepthStencil)
                    ' Camera_Update reads Resized once and rebuilds the active camera's
                    ' projection for the new aspect. mViewport_Current is not updated here. It
                    ' follows on the next CurrentTargetID assignment, which Render_Begin makes
                    ' every frame.
                    myW.Resized = True
                    mWindows(WindowID) = myW

                    ' The light engine gets the new size for this window ID, just as
                    ' Create_New_Window gave it the first size.
                    Manager.LightEngine.Reload(WindowID, Width, Height)
                End If
            End If
        End If
    End Sub
#End Region

    '####################################################################
    '' ##### Scene manager ############################################
    '####################################################################
#Region "Scene"
    ''' <summary>Load a scene for process and render</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Load_Scene(Scene_Name As String)
        ' Unknown scene names are ignored without a log entry.
        Dim mys As TZScene = Manager.mScenes.Get_Scene(Scene_Name)
        If Not mys Is Nothing Then Load_Scene(mys)
    End Sub
    ''' <summary>Load a scene for process and render</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Load_Scene(Scene As TZScene)
        Load_Scene(Scene, False)
    End Sub
    ''' <summary>Load a scene for process and render</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Load_Scene(Scene As TZScene, Unload As Boolean)
        ' The current scene is unloaded only when asked; otherwise it stays loaded alongside
        ' the new one. mCurrent_Scene changes before Load runs.
        If Not mCurrent_Scene Is Nothing And Unload Then mCurrent_Scene.Unload()
        mCurrent_Scene = Scene
        Scene.Load()
    End Sub
    ''' <summary>Process and render loaded scene</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render()
        ' Nothing happens until a scene is loaded. Process runs before Render on every call.
        If Not mCurrent_Scene Is Nothing Then
            mCurrent_Scene.Process()
            mCurrent_Scene.Render()
        End If
    End Sub

    ''' <summary>Get current running scene</summary>
    Public ReadOnly Property Current_Scene As TZScene
        Get
            Return mCurrent_Scene
        End Get
    End Property

#End Region


    '####################################################################
    '' ##### Render Begin/End #########################################
    '####################################################################
#Region "Render Begin/End"

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_Begin(Color As Color)
        Render_Begin(Color, mCurrentWindowID)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_Begin(Color As Color, WindowID As Integer)
        mIsRendering = True
        ' Assigning CurrentTargetID binds the window's targets and viewport, and flags a
        ' window change when the ID differs. It must come before Clear, which clears the
        ' current window.
        CurrentTargetID = WindowID
        Clear(Color, False)

        With mWindows(mCurrentWindowID).FrameRate
            .mElapsedTime_Transfere = TimeWatch.Elapsed.TotalSeconds
            ' mElapsedTime is the delta in seconds since the previous Render_Begin. On the
            ' first frame Previous is 0, so the delta is the time since TimeWatch started.
            .mElapsedTime = .mElapsedTime_Transfere - .mElapsedTime_Previous
            ' This is a running average with weight 0.5: a previous value of 0.016 and a delta
            ' of 0.020 give 0.018.
            .mElapsedTimeCumuled = (.mElapsedTimeCumuled + .mElapsedTime) * 0.5
            .mElapsedTime_Previous = .mElapsedTime_Transfere
        End With

        ' Pixel shader slots 0 to 2 are set to Nothing through the one-element array, so no
        ' texture from the previous frame stays bound as input.
        mImmediateContext.PixelShader.SetShaderResources(mClearShaderRessources, 0, 1)
        mImmediateContext.PixelShader.SetShaderResources(mClearShaderRessources, 1, 1)
        mImmediateContext.PixelShader.SetShaderResources(mClearShaderRessources, 2, 1)

        ' Frames are counted per Render_Begin, so one frame is one Begin/End pair.
        FrameRate_Calculate()
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Clear(Color As Color, UseQuad As Boolean)
        mClearColor = Color
        ' With UseQuad, a full-screen quad is drawn through the clear shader instead of
        ' clearing the views. The colour is sent with alpha 0, the quad is drawn under
        ' Stencil_Clear, and the state is left at Depth_Disable_Stencil_Enable.
        If UseQuad Then
            With mShaderClear
                .Begin()
                .InputLayout(mQuadInputElement)
                .SendValue("Color", Color.FromArgb(0, Color))
                mShaderClear.ApplyPass(0)
                Manager.States.Stencil_Clear()
                mQuad.Render()
                Manager.States.Depth_Disable_Stencil_Enable()
                mShaderClear.Shader_End()
            End With
        Else
            Dim Win As Struct_Window = mWindows(mCurrentWindowID)
            mImmediateContext.ClearRenderTargetView(Win.RenderTargetView, TZGlobal.Colors.Get_ColorValue(Color))
            ' Only the Depth flag is passed, so the stencil value given here is not applied.
            mImmediateContext.ClearDepthStencilView(Win.DepthStencilView, DepthStencilClearFlags.Depth, Default_Depth_ClearValue, Default_Stencil_ClearValue)
            Win = Nothing
        End If
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Text_Billboard_Write(Text As String, Position As Vector3)
        Text_Billboard_Write(Text, Position, Color.Red, 1.0F)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Text_Billboard_Write(Text As String, Position As Vector3, Color As Color, Scale As Single)
        ' Labels are drawn only when Show_ComponentName is on. "~" separates the colour runs
        ' built by ColorizerString.
        If Manager.mEngine.Show_ComponentName Then
            mText.Color_Separator = "~"
            Dim myT As String = TZGlobal.Colors.ColorizerString(Text, "~", " ", {Color, Color.LimeGreen})
            ' Half the text size is subtracted from the origin, so the label is centred on
            ' Position.
            Dim mySize As Vector2 = mText.Text_Size(myT, 0.5 * Scale, "~")
            ' The scale grows with distance, so the label keeps a near-constant size on
            ' screen: zoom = 0.0005 × distance / tan(Fov/2). With a distance of 10 and
            ' tan(Fov/2) = 1, zoom is 0.005. This needs mCamera_Active, so it only works
            ' between Camera_Update and Render_End.
            Dim myZoom As Single = CSng(Math.Abs(Text_Billboard_Scale * ((Manager.mEngine.mCamera_Active.Position - Position).Length / Math.Tan(Manager.mEngine.mCamera_Active.Fov / 2))))
            Manager.mEngine.Text_Write(myT, New Vector2(-mySize.X / 2, -mySize.Y / 2), Color.White, 0.5 * Scale, Matrix.Scaling(myZoom) * Matrix.CreateBillboard(Manager.mEngine.mCamera_Active.Matrix_View, Position))
        End If
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Sprite_Billboard_Draw(Texture As TZTexture, Sources As Vector4, Position As Vector3, Color As Color)
        Dim myPosition As Vector3 = Vector3.Project(Position, Manager.mEngine.Viewport, Manager.mEngine.mCamera_Active.ZNear, Manager.mEngine.mCamera_Active.ZFar, Manager.mEngine.mCamera_Active.VIEWPROJECTION)
        ' A point that projects to Z below 0 is not drawn.
        If Not myPosition.Z < 0 Then
            ' EntitiesIcons_Size / 8: the default of 0.4 gives 0.05, which turns the 32-unit
            ' quad into 1.6 units.
            Dim myScale As Single = Manager.mEngine.EntitiesIcons_Size / 8
            mSprite.Draw(Sources, New Vector4(-16, -16, 32, 32), Color, Matrix.Scaling(myScale, myScale, myScale) * Matrix.CreateBillboard(Manager.mEngine.mCamera_Active.Matrix_View, Position), 0)
            mSprite.Render(Texture, True, True, True, 0.5)
        End If
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Text_Write(Text As String, Position As Vector2, Color As Color, Scale As Single)
        mText.Write_Text(Text, Position, Color, Scale)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Text_Write(Text As String, Position As Vector2, Color As Color, Scale As Single, World As Matrix)
        mText.Write_Text(Text, Position, Color, Scale, 0, World)
    End Sub


    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_End(ClearMouseState As Boolean)
        Render_End(mCurrentWindowID, ClearMouseState)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_End()
        Render_End(mCurrentWindowID, True)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_End(WindowID As Integer, Clear_MouseState As Boolean)
        ' Order: render graph, overlay, queued text, sprites, then Present. The counters are
        ' read for the overlay before ResetCall zeroes them, so the figures shown are this
        ' frame's.
        Manager.mRenderGraph.Rendering(WindowID)
        If Show_Fps Then
            ' Argument positions must match the placeholders in Fps_String_0 and Fps_String_1.
            ' {0} and {1} are the data and label colour codes wrapped around each value. State
            ' calls are shown plus one.
            mTextFps = String.Format(Fps_String_0 & If(Show_Data, Fps_String_1, ""), mTextData_Color.Data, mTextData_Color.Label,
                                     mWindows(WindowID).FrameRate.mFrameRate, mDrawCall, mTexCall, mShaderCall, mShaderVarCall, Manager.Threads.TaskCounts, Manager.Resources.Count, mStateCall + 1, mLightCount, Manager.LightEngine.Tile_Count_X(WindowID), Manager.LightEngine.Tile_Count_Y(WindowID), String.Format("{0:f0}", mWindows(WindowID).FrameRate.mElapsedTimeCumuled_Draw), OnPercentLoading, mShadowsUpdate, mShadowsCount, mWindows(WindowID).FrameRate.mFrameMin, mWindows(WindowID).FrameRate.mFrameMax)
            mTextFps += vbCrLf & String.Format(Fps_String_2, mTextData_Color.Text_T, mTextData_Color.Text_Z, mTextData_Color.Text_U, mTextData_Color.Text_3D, mTextData_Color.Version, mTextData_Color.Data, mSolrorixVersion)
            mText.Write_Text(mTextFps, TextData_Position, Color.White, 0.5)
            ' The box's origin is TextData_Position minus the margin, and its size is the text
            ' size plus twice the margin. With the defaults it starts at (4,4) and is 8 larger
            ' than the text each way.
            Dim myRect As Vector4 = New Vector4(TextData_Position - TextData_Margin, mText.Text_Size(mTextFps, 0.5, "~") + TextData_Margin * 2)
            ' The background is drawn at depth 0.99 and the four border lines at 0.98: bottom,
            ' right, top, then left.
            mSprite.Draw(Vector4.Zero, myRect, mTextData_Color.BackGround_Color, 0.99)
            mSprite.DrawLine(Vector4.Zero, myRect.XY + New Vector2(0, myRect.W), myRect.XY + New Vector2(myRect.Z, myRect.W), 1, mTextData_Color.Border_Color, 0.98)
            mSprite.DrawLine(Vector4.Zero, myRect.XY + New Vector2(myRect.Z, 0), myRect.XY + New Vector2(myRect.Z, myRect.W), 1, mTextData_Color.Border_Color, 0.98)
            mSprite.DrawLine(Vector4.Zero, myRect.XY, myRect.XY + New Vector2(myRect.Z, 0), 1, mTextData_Color.Border_Color, 0.98)
            mSprite.DrawLine(Vector4.Zero, myRect.XY, myRect.XY + New Vector2(0, myRect.W), 1, mTextData_Color.Border_Color, 0.98)
            mSprite.Rendering(Manager.Textures.Texture_White, True, False, False, 0.2)
        End If

        mText.RenderText()
        Manager.mSprites.Render()
        ' mVSync is the sync interval: 0 presents at once, 1 waits for one vertical blank.
        mWindows(WindowID).Swap.Present(mVSync, PresentFlags.None)

        ' The flag is cleared before saving, so a save that throws is not retried on later
        ' frames. The image is read from this window's back buffer after Present.
        If mDoScreenShot Then
            mDoScreenShot = False
            Direct3D11.Resource.SaveTextureToFile(mImmediateContext, mWindows(WindowID).BackBuffer, ImageFileFormat.Png, mScreenShotPath)
        End If
        ' Per-frame counters and tick flags reset here. Mouse state is cleared too, unless the
        ' caller passed False.
        ResetCall(Clear_MouseState)
        ' The active camera lives for one frame only. Camera_Update must run again before
        ' anything reads mCamera_Active, such as billboard text or icons.
        mCamera_Active = Nothing
        camera_Forced = False
        mIsRendering = False
    End Sub

    ''' <summary>Get if we can render the current scene. Verify the engin and the current scene state</summary>
    Public ReadOnly Property DoRender As Boolean
        Get
            ' False before Init, when the current ID is past the end of the window list, and
            ' after Quit clears mDoRender.
            If mWindows Is Nothing OrElse mCurrentWindowID > mWindows.Count - 1 Then
                Return False
            Else
                Return mDoRender
            End If
        End Get
    End Property
    Public ReadOnly Property IsRendering As Boolean
        Get
            Return mIsRendering
        End Get
    End Property
#End Region

#Region "Camera"
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Camera_Update(Camera As TZCamera)
        ' When the debug camera is on, it replaces whatever camera is passed. The
        ' view-projection and frustum are rebuilt on every call.
        If mCamera_Debug_Enable Then
            mCamera_Debug.mVIEWPROJ = mCamera_Debug.Matrix_View * mCamera_Debug.Matrix_Projection
            mCamera_Debug.Frustrum.Build()
            mCamera_Active = mCamera_Debug
        Else
            Camera.mVIEWPROJ = Camera.Matrix_View * Camera.Matrix_Projection
            Camera.Frustrum.Build()
            mCamera_Active = Camera
        End If
        ' A resize is consumed once here, and the projection is rebuilt for the new aspect. A
        ' window change is consumed only when no resize is pending in the same call; otherwise
        ' it stays set and triggers a rebuild on the next call.
        If mWindows(mCurrentWindowID).Resized Then
            mCamera_Active.Rebuild_Projection()
            Dim myW As Struct_Window = mWindows(mCurrentWindowID)
            myW.Resized = False
            mWindows(mCurrentWindowID) = myW
        Else
            If mWindowChanged Then
                mWindowChanged = False
                mCamera_Active.Rebuild_Projection()
            End If
        End If
    End Sub

    Public Property Camera_Debug_Enable(Source_Camera As TZCamera) As Boolean
        Get
            Return mCamera_Debug_Enable
        End Get
        Set(value As Boolean)
            ' Turning the debug camera on moves its actor to the source camera's position and
            ' rotation. Turning it off leaves the debug actor where it is, and Source_Camera
            ' is not read.
            If value Then
                mCameraActor_Debug.Position = Source_Camera.mActor.Position
                mCameraActor_Debug.Rotation = Source_Camera.mActor.Rotation
            End If
            mCamera_Debug_Enable = value
        End Set
    End Property  ' used camera debug.

    ''' <summary>Get if we can use debug camera.</summary>
    Public ReadOnly Property Camera_Debug As TZCamera
        Get
            Return mCamera_Debug
        End Get
    End Property

    '''<summary>Force the engine to use current camera for process and render, Engine Update the camera frustrum.
    ''' Use to display something in a other camera view during render process</summary>
    '''<param name="Camera">Searched object type TZComponent_Camera using the component name.</param>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Camera_Update_Forced(Camera As TZCamera)
        ' camera_Forced stays set until Render_End clears it.
        camera_Forced = True
        Camera_Update(Camera)
    End Sub
#End Region

#Region "Setting Properties"
    ''' <summary>Get if we can render the current scene. Verify the engin and the current scene state</summary>
    Public ReadOnly Property CanRender() As Boolean
        Get
            If mCurrent_Scene Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>Get current clear color.</summary>
    Public ReadOnly Property Clear_Color() As Color
        Get
            Return mClearColor
        End Get
    End Property

#Region "Rendering"
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Draw(Vertexcount As Integer, StartVertexLocation As Integer)
        mImmediateContext.Draw(Vertexcount, StartVertexLocation)
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawAuto()
        mImmediateContext.DrawAuto()
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawIndexed(IndexCount As Integer, startIndexLocation As Integer, baseVertexLocation As Integer)
        mImmediateContext.DrawIndexed(IndexCount, startIndexLocation, baseVertexLocation)
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawIndexedInstanced(indexCountPerInstance As Integer, instanceCount As Integer, startIndexLocation As Integer, baseVertexLocation As Integer, startInstanceLocation As Integer)
        mImmediateContext.DrawIndexedInstanced(indexCountPerInstance, instanceCount, startIndexLocation, baseVertexLocation, startInstanceLocation)
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawIndexedInstancedIndirect(ByRef arguments As Direct3D11.Buffer, alignedOffset As Integer)
        mImmediateContext.DrawIndexedInstancedIndirect(arguments, alignedOffset)
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawInstanced(vertexCountPerInstance As Integer, instanceCount As Integer, startVertexLocation As Integer, startInstanceLocation As Integer)
        mImmediateContext.DrawInstanced(vertexCountPerInstance, instanceCount, startVertexLocation, startInstanceLocation)
        DrawCall_Add()
    End Sub
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub DrawInstancedIndirect(ByRef arguments As Direct3D11.Buffer, alignedOffset As Integer)
        mImmediateContext.DrawInstancedIndirect(arguments, alignedOffset)
    End Sub


    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub SetTargets(DepthStencil As DepthStencilView, RenderTarget As RenderTargetView())
        Manager.mEngine.mImmediateContext.OutputMerger.SetTargets(DepthStencil, RenderTarget)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub SetTargets(DepthStencil As DepthStencilView, RenderTarget As RenderTargetView)
        mTempTarget(0) = RenderTarget
        SetTargets(DepthStencil, mTempTarget)
    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub SetTargets(RenderTarget As RenderTargetView)
        mTempTarget(0) = RenderTarget
        ' Pairs the target with the current window's depth buffer.
        SetTargets(mWindows(mCurrentWindowID).DepthStencilView, mTempTarget)
    End Sub


#End Region
#End Region

#Region "Manager Function"
    '#########################################################################
    '### Manager Proprties
    '######################################################################### 
    '''<summary>Get/Set if the engine must clean vertex/indices when creating a mesh.</summary>
    Private _Clean_MeshGeometry As Boolean = False
    Property Clean_MeshGeometry As Boolean
        Get
            Return _Clean_MeshGeometry
        End Get
        Set(value As Boolean)
            _Clean_MeshGeometry = value
        End Set
    End Property
    '''<summary>see TZOptimisation_Parallel_Update_Child</summary>
    Private _Optimize_Parallel_Update_Child As Boolean = False
    Public Property Optimize_Parallel_Update_Child As Boolean
        Get
            Return _Optimize_Parallel_Update_Child
        End Get
        Set(value As Boolean)
            _Optimize_Parallel_Update_Child = value
        End Set
    End Property
    '''<summary>see TZOptimisation_Parallel_Update_Component</summary>
    Private _Optimize_Parallel_Update_Component As Boolean = False
    Public Property Optimize_Parallel_Update_Component As Boolean
        Get
            Return _Optimize_Parallel_Update_Component
        End Get
        Set(value As Boolean)
            _Optimize_Parallel_Update_Component = value
        End Set
    End Property

    ''' <summary>Get Set Shadow Distance culling for shadows render. Default = 50.0</summary>
    ''' <returns>Distance in unit of Z depth</returns>
    Private _Shadow_Distance_Max As Single = 50
    Public Property Shadow_Distance_Max As Single
        Get
            Return _Shadow_Distance_Max
        End Get
        Set(value As Single)
            _Shadow_Distance_Max = value
        End Set
    End Property
    ''' <summary>Get Set the resolution for shadow render. Default = 512</summary>
    ''' <returns>Resolution</returns>
    Private _Shadow_Resolution As Integer = 512
    Public Property Shadow_Resolution As Integer
        Get
            Return _Shadow_Resolution
        End Get
        Set(value As Integer)
            _Shadow_Resolution = value
        End Set
    End Property

    ''' <summary>Set filtre to use for all entity during render process.</summary>
    ''' <returns>For Set an eFilter parameter. See list</returns>
    Public WriteOnly Property Filter() As eFilter
        Set(value As eFilter)
            Manager.mStates.Filtering(value)
        End Set
    End Property

    ''' <summary>Free shadow stock. Can be used when new scene is loaded.</summary>
    Public Sub Free_Shadow()
        Manager.Scenes.Free_Shadow()
        Manager.ShadowEngine.Free_Shadow()
    End Sub
    ''' <summary>Get Set the render mode FPS.</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Render_Scene_Sprite As Boolean
        Get
            Return mRenderSceneSprite
        End Get
        Set(value As Boolean)
            mRenderSceneSprite = value
        End Set
    End Property
    ''' <summary>Return the manager sprite component. Use to draw sprite/line/circle</summary>
    ''' <returns>Manager.Sprites</returns>
    Public ReadOnly Property Sprite As TZSprite
        Get
            Return mSprite
        End Get
    End Property
    ''' <summary>Get the current active camera for scene process</summary>
    ''' <returns>current Camera Active</returns>
    Public ReadOnly Property Camera_Active As TZCamera
        Get
            Return mCamera_Active
        End Get
    End Property

    ''' <summary>Define if the engine process Actor Update Behavior. Default = All Actor can update.</summary>
    ''' <returns>True for Actor can update Behavior, False for no</returns>
    Public Property Behavior_Enable As Boolean
        Get
            Return mEnable_Behavior
        End Get
        Set(value As Boolean)
            mEnable_Behavior = value
        End Set
    End Property

    ''' <summary>Get/Set the Current/Focus window.</summary>
    ''' <returns>The current windowID</returns>
    Public Property CurrentTargetID As Integer
        Get
            Return mCurrentWindowID
        End Get
        Set(value As Integer)
            ' The change flag is set from the requested value before any clamping.
            If Not value = mCurrentWindowID Then mWindowChanged = True
            mCurrentWindowID = value
            ' Out-of-range IDs fall back to window 0, so at least one window must exist.
            ' Whether the slot is active is not checked.
            If mCurrentWindowID < 0 OrElse mCurrentWindowID > mWindows.Count - 1 Then mCurrentWindowID = 0
            With mWindows(mCurrentWindowID)
                mImmediateContext.OutputMerger.SetTargets(.DepthStencilView, .RenderTargetView)
                Set_Viewport(.Viewport)
            End With
        End Set
    End Property

    ''' <summary>Get/Set if vsync is Enable.</summary>
    ''' <returns>True or False</returns>
    Public Property VSync_Enable As Boolean
        Get
            If mVSync = 0 Then Return False
            Return True
        End Get
        Set(value As Boolean)
            If value Then
                mVSync = 1
            Else
                mVSync = 0
            End If
        End Set
    End Property
    ''' <summary>Get/Set if the meshmaterial can load the textures that the mesh use. Activated by default</summary>
    ''' <returns>True for load material textures</returns>
    Public Property Mesh_Load_Texture As Boolean

    Private Function Format_Supported(myFormat As Format, myUsage As FormatSupport) As Boolean
        ' The support bits are masked with the requested usage, so every requested bit must be
        ' present.
        Return (mDev.CheckFormatSupport(myFormat) And myUsage) = myUsage
    End Function

    ''' <summary>Get current viewport width.</summary>
    ''' <returns>The current viewport width</returns>
    Public Function Viewport_Width() As Integer
        Return CInt(mViewport_Current.Width)
    End Function
    ''' <summary>Get the viewport width for the concerned window.</summary>
    ''' <returns>The viewport width of the given Window ID.</returns>
    Public Function Viewport_Width(WindowID As Integer) As Integer
        Dim myW As Struct_Window = mWindows(WindowID)
        Return CInt(myW.Viewport.Width)
    End Function
    ''' <summary>Get current viewport height.</summary>
    ''' <returns>The current viewport height</returns>
    Public Function Viewport_Height() As Integer
        Return CInt(mViewport_Current.Height)
    End Function
    ''' <summary>Get the viewport height for the concerned window.</summary>
    ''' <returns>The viewport height of the given Window ID.</returns>
    Public Function Viewport_Height(WindowID As Integer) As Integer
        Dim myW As Struct_Window = mWindows(WindowID)
        Return CInt(myW.Viewport.Height)
    End Function
    ''' <summary>Get current viewport rect(for line crossing for selection i.e.).</summary>
    ''' <returns>The current viewport</returns>
    Public ReadOnly Property Viewport As Vector4
        Get
            Return New Vector4(mViewport_Current.X, mViewport_Current.Y, mViewport_Current.Width, mViewport_Current.Height)
        End Get
    End Property

    ''' <summary>Define if the Log class messages will be push in the console window/ stdout.</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Debug_LogOutput As Boolean
        Get
            Return Manager.mLog.mOutPutLog
        End Get
        Set(value As Boolean)
            If value Then
                Debug.Log.Instance.OpenConsole()
            Else
                Debug.Log.Instance.CloseConsole()
            End If
            Debug.Log.Instance.mOutPutLog = value
        End Set
    End Property
#End Region


#Region "DEBUG FUNCTION"
    ''' <summary>Set the characteristic of the lines for fading.</summary>
    ''' <param name="Enable">Activated or not the fade</param>
    ''' <param name="Start">Distance to the camera the fade will start.</param>
    ''' <param name="End">Distance to the camera the fade will end.</param>
    ''' <param name="Mode">The effect used for the fade.</param>
    Public Sub Lines_Fade(Enable As Boolean, Start As Single, [End] As Single, Mode As eFade_Mode)
        Manager.Lines.Fade_Enable = Enable
        Manager.Lines.Fade_Start = Start
        Manager.Lines.Fade_End = [End]
        Manager.Lines.Fade_Mode = Mode
    End Sub


    ''' <summary>Get/Set if the lines has a soft effect</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Lines_Soft As Boolean
        Get
            Return Manager.Lines.SoftLine
        End Get
        Set(value As Boolean)
            Manager.Lines.SoftLine = value
        End Set
    End Property

    ''' <summary>Get/Set if the Engine Debug state is Enable .</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Debug_Enable As Boolean
        Get
            Return Debug.Log.Instance.mDebugLog
        End Get
        Set(value As Boolean)
            Debug.Log.Instance.mDebugLog = value
        End Set
    End Property

    ''' <summary>Get/Set if the Engine Assimp log  Enable/Disable .</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Debug_Assimp As Boolean
        Get
            Return Debug.Log.Instance.mAssimpLog
        End Get
        Set(value As Boolean)
            Debug.Log.Instance.mAssimpLog = value
        End Set
    End Property
    ''' <summary>Get Set if new class log is enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Public Property Debug_Class_Log As Boolean
        Get
            Return Debug.Log.Instance.mNewClassLog
        End Get
        Set(value As Boolean)
            Debug.Log.Instance.mNewClassLog = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the engine information(Fps) Enable or not.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_Fps As Boolean
    Public Property Show_Fps As Boolean
        Get
            Return _Show_Fps
        End Get
        Set(value As Boolean)
            _Show_Fps = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the engine information Data. Active if Show_Fps is True.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_Data As Boolean
    Public Property Show_Data As Boolean
        Get
            Return _Show_Data
        End Get
        Set(value As Boolean)
            _Show_Data = value
        End Set
    End Property
    ''' <summary>Get/Set the display of boundingbox Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_BoundingBox As Boolean
    Public Property Show_BoundingBox As Boolean
        Get
            Return _Show_BoundingBox
        End Get
        Set(value As Boolean)
            _Show_BoundingBox = value
        End Set
    End Property
    ''' <summary>Get/Set the display of Physic boundingbox Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_Physic_BoundingBox As Boolean
    Public Property Show_Physic_BoundingBox As Boolean
        Get
            Return _Show_Physic_BoundingBox
        End Get
        Set(value As Boolean)
            _Show_Physic_BoundingBox = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the boundingsphere Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_BoundingSphere As Boolean
    Public Property Show_BoundingSphere As Boolean
        Get
            Return _Show_BoundingSphere
        End Get
        Set(value As Boolean)
            _Show_BoundingSphere = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the general boundingvolume Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_BoundingVolume As Boolean = True
    Public Property Show_BoundingVolume As Boolean
        Get
            Return _Show_BoundingVolume
        End Get
        Set(value As Boolean)
            _Show_BoundingVolume = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the pivot Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_Pivot As Boolean = True
    Public Property Show_Pivot As Boolean
        Get
            Return _Show_Pivot
        End Get
        Set(value As Boolean)
            _Show_Pivot = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the Component Name Enable.</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_ComponentName As Boolean
    Public Property Show_ComponentName As Boolean
        Get
            Return _Show_ComponentName
        End Get
        Set(value As Boolean)
            _Show_ComponentName = value
        End Set
    End Property
    ''' <summary>Get/Set the display of the Entities Icons .</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Show_EntitiesIcons As Boolean
    Public Property Show_EntitiesIcons As Boolean
        Get
            Return _Show_EntitiesIcons
        End Get
        Set(value As Boolean)
            _Show_EntitiesIcons = value
        End Set
    End Property
    ''' <summary>Get/Set the size in meter of the billboard sprite for the Entities Icons (.1 -> .9)</summary>
    ''' <returns>The size of the billboard sprite for the Entities Icons</returns>
    Private _EntitiesIcons_Size As Single = 0.4
    Public Property EntitiesIcons_Size As Single
        Get
            Return _EntitiesIcons_Size
        End Get
        Set(value As Single)
            _EntitiesIcons_Size = value
        End Set
    End Property
    Friend ReadOnly Property EntitiesIcons_Box As Cube
        Get
            ' A cube with half-extent EntitiesIcons_Size; 0.4 gives edges of 0.8.
            Return New Cube(New Vector3(-EntitiesIcons_Size, -EntitiesIcons_Size, -EntitiesIcons_Size), New Vector3(EntitiesIcons_Size, EntitiesIcons_Size, EntitiesIcons_Size))
        End Get
    End Property


    ''' <summary>Active or not render all entities geometry with a wiremesh state(line geometry filling)</summary>
    ''' <returns>The wiremesh rendering state</returns>
    Private _Render_Wireframe As Boolean
    Public Property Render_Wireframe As Boolean
        Get
            Return _Render_Wireframe
        End Get
        Set(value As Boolean)
            _Render_Wireframe = value
        End Set
    End Property

#End Region

#Region "Quit/Tick"

    ''' <summary>Say to the engine to quit</summary>
    Public Sub Quit()
        ' With Quit_Disable set, the request is only recorded with the focused window ID, for
        ' the host to read through Quit_Requested, and nothing stops. Otherwise rendering
        ' stops and key states are cleared. The null-conditional lets Quit run even when the
        ' Manager was never created.
        If Quit_Disable Then
            mQuit_Requested = True
            mQuit_WindowID_Requested = mCurrentWindowID
        Else
            mDoRender = False
            Manager?.mInput.Clear_KeysStates()
        End If
    End Sub
    ''' <summary>Get/Set if Quit can work. NOT USE</summary>
    ''' <returns>True for yes, False for no</returns>
    Private _Quit_Disable As Boolean
    Public Property Quit_Disable As Boolean
        Get
            Return _Quit_Disable
        End Get
        Set(value As Boolean)
            _Quit_Disable = value
        End Set
    End Property
    Private mQuit_Requested As Boolean
    Public ReadOnly Property Quit_Requested As Boolean
        Get
            Return mQuit_Requested
        End Get
    End Property
    Private mQuit_WindowID_Requested As Integer = -1
    Public ReadOnly Property Quit_WindowID_Requested As Integer
        Get
            Return mQuit_WindowID_Requested
        End Get
    End Property

    ''' <summary>
    ''' Also re-enables Quit.
    ''' </summary>
    Public Sub Quit_Reset()
        mQuit_Requested = False
        mQuit_WindowID_Requested = -1
        Quit_Disable = False
    End Sub

    ''' <summary>Every millisecond pulse. Dedicate to console app</summary>
    Public ReadOnly Property Tick As Boolean
        Get
            Return mWindows(mCurrentWindowID).FrameRate.mTick
        End Get
    End Property
    ''' <summary>Set the number of tick generated every seconde. default = 0</summary>
    ''' <returns>Set the number of tick generated every seconde. default = 0</returns>
    Public Property TickBySecond As Long
        Get
            Return mWindows(mCurrentWindowID).FrameRate.mTickBySecond
        End Get
        Set(value As Long)
            mWindows(mCurrentWindowID).FrameRate.mTickBySecond = value
        End Set
    End Property

    Public ReadOnly Property TickCount As Integer
        Get
            Return mWindows(mCurrentWindowID).FrameRate.mTickCount
        End Get
    End Property

    Public ReadOnly Property TickSecond As Boolean
        Get
            Return mWindows(mCurrentWindowID).FrameRate.mTickSecond
        End Get
    End Property

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Tick_Update()
        With mWindows(mCurrentWindowID).FrameRate
            ' TickBySecond is compared with milliseconds, so it acts as the interval in ms
            ' between ticks: 0 ticks on every call, 250 four times a second. mTick stays true
            ' until ResetCall in Render_End.
            If TimeWatch.ElapsedMilliseconds - .mTickTimer_Start >= TickBySecond Then
                .mTick = True
                .mTickTimer_Start = TimeWatch.ElapsedMilliseconds
                .mTickCount += 1
            End If
        End With


    End Sub


#End Region

#Region "FrameRate"
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Sub FrameRate_Calculate()
        ' Every Render_Begin counts one frame. Once 1000 ms have passed since the last sample,
        ' the count becomes the frame rate and restarts; 60 calls in that second give 60 fps.
        ' mTickSecond is raised for that frame only, and ResetCall lowers it in Render_End.
        With mWindows(mCurrentWindowID).FrameRate
            If TimeWatch.ElapsedMilliseconds - .FrameRate_LastTick >= 1000 Then
                .mFrameRate = .FrameRate_Draw
                .mFrameMin = Math.Min(.mFrameRate, .mFrameMin)
                .mFrameMax = Math.Max(.mFrameRate, .mFrameMax)
                .FrameRate_Draw = 0
                .FrameRate_LastTick = TimeWatch.ElapsedMilliseconds
                .mTickSecond = True
                ' The averaged delta in seconds becomes milliseconds for the overlay; 0.0166
                ' gives 16.6, shown as 17 by {0:f0}.
                .mElapsedTimeCumuled_Draw = .mElapsedTimeCumuled * 1000
                .mElapsedTimeCumuled = 0
            End If
            .FrameRate_Draw += 1
        End With
    End Sub

    ''' <summary>Get DeltaTime between frame.</summary>
    ''' <returns>DeltaTime</returns>
    Public ReadOnly Property DeltaTime As Single
        Get
            Return CSng(mWindows(mCurrentWindowID).FrameRate.mElapsedTime)
        End Get
    End Property
    ''' <summary>
    ''' Seconds since this frame's Render_Begin, not since the previous frame.
    ''' </summary>
    Friend ReadOnly Property PhysicDeltaTime As Single
        Get
            'seconds
            Return CSng(TimeWatch.Elapsed.TotalSeconds - mWindows(mCurrentWindowID).FrameRate.mElapsedTime_Transfere)
        End Get
    End Property

    ''' <summary>Get current frame per second in fps</summary>
    ''' <returns>Frame per second</returns>
    Public ReadOnly Property FramePerSecond As Integer
        Get
            Return mWindows(mCurrentWindowID).FrameRate.mFrameRate
        End Get
    End Property
    ''' <summary>Reset Min and Max Frame per second. Activate when all scene is loaded to avoid big value are set at start.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub FramePerSecond_Reset_Stats()
        Dim myW As Struct_Window = mWindows(mCurrentWindowID)
        myW.FrameRate.mFrameMin = 9999
        myW.FrameRate.mFrameMax = -9999
        mWindows(mCurrentWindowID) = myW
    End Sub
#End Region

#Region "Time"
    ''' <summary>Get elapsed millisecond from engine initialized (solrorix.Init).</summary>
    ''' <returns>Elapsed ms</returns>
    Public ReadOnly Property ElapsedMilliseconds As Long
        Get
            Return TimeWatch.ElapsedMilliseconds
        End Get
    End Property
    ''' <summary>Get elapsed millisecond for current window.</summary>
    ''' <returns>Elapsed ms</returns>
    Public ReadOnly Property TotalTimeMilliseconds As Double
        Get
            Return TimeWatch.ElapsedMilliseconds - mWindows(mCurrentWindowID).FrameRate.mElapsedTimeTotal_Start
        End Get
    End Property
#End Region

    '#########################################################################
    '### Threading/LoadWait
    '#########################################################################
#Region "MultiThreading"

    ''' <summary>Start process loading</summary>
    Public Sub Load()
        ' Starts the queued tasks and releases the wait set at the end of Init_Engine.
        Manager.Threads.StartProcess()
        Manager.Threads.Process_StartWait = False
    End Sub
    ''' <summary>Get the number of task currently in task list.</summary>
    ''' <returns>Number of task</returns>
    Public ReadOnly Property OnLoadTask As Integer
        Get
            Return Manager.Threads.TaskCounts
        End Get
    End Property
    ''' <summary>Get the percent of tasks process.</summary>
    ''' <returns>Min:0 Max:100</returns>
    Public ReadOnly Property OnPercentLoading As Integer
        Get
            Dim myMax As Integer = Manager.Threads.MaxTask
            If myMax = 0 Then Return 100
            ' Remaining tasks are divided by one percent of the maximum: 50 left of 200 gives
            ' 100 − 50/2 = 75. An empty maximum counts as done. CInt rounds halves to even.
            Return CInt(100 - (OnLoadTask / (myMax / 100)))
        End Get
    End Property
    ''' <summary>Get if there is task availlable in the list.</summary>
    ''' <returns>True or False</returns>
    Public ReadOnly Property OnLoad As Boolean
        Get
            Return Manager.Threads.HaveTask
        End Get
    End Property
    ''' <summary>Get if there is mesh task availlable in the list.</summary>
    ''' <returns>True or False</returns>
    Public ReadOnly Property OnLoadMesh As Boolean
        Get
            Return Manager.Threads.OnLoadMesh > 0
        End Get
    End Property
    ''' <summary>Get if there is resource task availlable in the list.</summary>
    ''' <returns>True or False</returns>
    Public ReadOnly Property OnLoadRessource As Boolean
        Get
            Return Manager.Threads.OnLoadRessource > 0
        End Get
    End Property


    '''<summary>Generate a screen with <paramref name="Load_Info"/> the info load text of a progress bar.</summary>
    '''<param name="Load_Info">Display a sentence of loading.</param>
    '''<param name="ProgressBar">Display a progress bar. If False display : "loading " & percent % </param>
    '''<param name="ShowFps">Display Fps.</param>
    ''' <param name="NeedKeyPress">Force to press a key to continue.</param>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub WaitLoad(Load_Info As Boolean, ProgressBar As Boolean, ShowFps As Boolean, NeedKeyPress As Boolean)

        Manager.Threads.StartProcess()
        ' Without NeedKeyPress the flag starts true, so the loop ends as soon as no task is
        ' left. With it, the loop also waits for a key, mouse button or joypad press, and a
        ' press made while loading already counts.
        WaitKeyPress = Not NeedKeyPress
        Dim currentPercent As Single
        Dim myLastLogText As String
        Dim WaitVSync As Boolean = VSync_Enable
        Dim myShowFps As Boolean = Show_Fps
        ' VSync and the overlay setting are forced for the loading loop and restored
        ' afterwards.
        VSync_Enable = True
        Show_Fps = ShowFps

        While OnLoad OrElse Not WaitKeyPress
            Render_Begin(Color.Black)
            currentPercent = OnPercentLoading

            If ProgressBar Then
                ' The bar track starts 18 px from the left, is 24 px high and is centred
                ' vertically. The fill starts 2 px inside, and its width is (Width − 40) ×
                ' percent / 100 − 8; a 1280-wide viewport at 50 % gives 612.
                mSprite.Draw(New Vector4(0, 0, 1, 1), New Vector4(18, Viewport_Height() * 0.5 - 12, Viewport_Width() - 44, 24), Color.FromArgb(18, 23, 30))
                mSprite.Draw(New Vector4(0, 0, 1, 1), New Vector4(20, Viewport_Height() * 0.5 - 10, (Viewport_Width() - 40) * currentPercent / 100 - 8, 20), Color.FromArgb(58, 65, 73))
            End If
            mSprite.Rendering(Manager.mTextures.Texture_White, True, False, False, 0)
            If Load_Info Then
                myLastLogText = Manager.mLog.GetLog.message
                ' The last log line is cut with "..." when, at half scale, it would pass Width
                ' − 330 pixels. With CharSize.X of 20 and a 1280 viewport, 950 / 0.5 / 20 = 95
                ' characters fit.
                Dim myMaxWidth As Integer = Viewport_Width() - 330
                Dim myWidth As Single = myLastLogText.Length * mText.CharSize.X * 0.5
                Dim myLenght As Integer = myMaxWidth / 0.5 / mText.CharSize.X
                Text_Write(If(myWidth > myMaxWidth, myLastLogText.Substring(0, myLenght) & "...", myLastLogText), New Vector2(30, Viewport_Height() * 0.5 - 5), Color.White, 0.5)
            End If


            If ProgressBar Then
                ' The percent text colour is blended between red and green, with percent / 100
                ' as the factor.
                Text_Write(currentPercent & "%", New Vector2(Viewport_Width() - 80, Viewport_Height() * 0.5 - 5), TZGlobal.Colors.Color_Fusion(TZGlobal.Colors.Get_Color(255, 0, 0, 255), TZGlobal.Colors.Get_Color(0, 255, 0, 255), currentPercent / 100), 0.5)
            Else
                Text_Write("Loading", New Vector2(Viewport_Width() - 180, Viewport_Height() - 50), Color.White, 0.5)
                Text_Write(currentPercent & "%", New Vector2(Viewport_Width() - 80, Viewport_Height() - 50), TZGlobal.Colors.Color_Fusion(TZGlobal.Colors.Get_Color(255, 0, 0, 255), TZGlobal.Colors.Get_Color(0, 255, 0, 255), currentPercent / 100), 0.5)
            End If
            If NeedKeyPress And Not OnLoad Then
                Text_Write("(Press any keys)", New Vector2(Viewport_Width() * 0.5 - 128, Viewport_Height() - 50), Color.White, 0.5)
            End If
            Render_End()

            ' DoEvents keeps window messages and input flowing while this loop holds the
            ' thread.
            Application.DoEvents()
            Manager.mInput.Joypad_Polls()

            If Not Manager.mInput.Key_Read_Pressed() = "" OrElse Manager.mInput.Mouse_Buttons_Pressed OrElse Manager.mInput.Joypad_KeyPressed Then
                WaitKeyPress = True
            End If
        End While


        Show_Fps = myShowFps
        Manager.Threads.Process_StartWait = False
        WaitKeyPress = False
        VSync_Enable = WaitVSync
        ' Loading frames are dropped from the min/max.
        FramePerSecond_Reset_Stats()
    End Sub

    ''' <summary>Put the main Solrorix Thread in working/waiting process to load.</summary>
    Public Sub MainThread_Start()
        Manager.Threads.StartProcess()
    End Sub
    Public ReadOnly Property MainThread_Runing As Boolean
        Get
            Return Manager.Threads.Process_Alive
        End Get
    End Property
    ''' <summary>Get how many thread Runing</summary>
    ''' <returns>The number of Runing Thread</returns>
    Public ReadOnly Property Thread_Runing As Integer
        Get
            Return Manager.Threads.ThreadRun
        End Get
    End Property
    ''' <summary>Get/Set the number of thread can be used</summary>
    ''' <returns>The number of theread can be created</returns>
    Public Property Thread_Max As Integer
        Get
            Return Manager.Threads.MaxThread
        End Get
        Set(value As Integer)
            Manager.Threads.MaxThread = value
            Manager.mLog.Write("MAX THREAD : " & value, eLogState.Information)
        End Set
    End Property
    ''' <summary>Get/Set if the threads wait to be manually launched (thread_start = true).</summary>
    ''' <returns>True or False</returns>
    Public Property Thread_WaitTaskList As Boolean
        Get
            Return Manager.Threads.Process_StartWait
        End Get
        Set(value As Boolean)
            Manager.Threads.Process_StartWait = value
        End Set
    End Property
#End Region

#Region "ScreenShot"
    Public Sub Screenshot(Filename As String)
        ' The extension is forced to .png, and the file is written at the next Render_End.
        mScreenShotPath = System.IO.Path.ChangeExtension(Filename, "png")
        mDoScreenShot = True
    End Sub

#End Region

#Region "File Access Function"
    ''' <summary>add path in first or last location</summary>
    ''' <returns>Media path</returns>
    Public Sub Add_MediaPath(Path As String)
        Add_MediaPath(Path, False)
    End Sub
    ''' <summary>Add media path in last location</summary>
    ''' <returns>Media path</returns>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Add_MediaPath(Path As String, SubFolder As Boolean)
        ' Only a non-empty, rooted path of an existing directory is taken, and the literal
        ' "empty" is refused. Relative paths are ignored without a log entry.
        If Not String.IsNullOrEmpty(Path) AndAlso Not Path = "empty" AndAlso IO.Path.IsPathRooted(Path) Then
            'and is rooted
            If IO.Directory.Exists(Path) Then
                ' The trailing separator makes GetDirectoryName return the folder itself:
                ' "C:\Media" becomes "C:\Media\", which yields "C:\Media".
                Path += "\"
                'is a directory
                If Not mMedia_Path.Contains(System.IO.Path.GetDirectoryName(Path)) Then
                    'Add folder
                    mMedia_Path.Add(System.IO.Path.GetDirectoryName(Path))
                    ' Only the top folder is checked for duplicates; subfolders are appended
                    ' as enumerated. If enumeration fails, the top folder stays in the list
                    ' without its subfolders. List order is the search order used by
                    ' File_Exist.
                    If SubFolder Then
                        'Scan all subdirectory and add
                        Dim mySubDirectory As ReadOnlyCollection(Of String) = Nothing
                        Try
                            mySubDirectory = My.Computer.FileSystem.GetDirectories(System.IO.Path.GetDirectoryName(Path), FileIO.SearchOption.SearchAllSubDirectories)
                        Catch ex As Exception
                            Manager.mLog.Write("ADD Media Path Error: " & ex.Message, eLogState.Error)
                            Exit Sub
                        End Try

                        Dim myPath As String = Nothing
                        For Each Folder As String In mySubDirectory
                            myPath = Folder
                            mMedia_Path.Add(myPath)
                        Next
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>Check if the file path exist. If not, try paths in media path list.</summary>
    ''' <returns>a full path if exist, else a null string</returns>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Function File_Exist(ByRef Path As String) As Boolean
        'if path is null or space, return nothing
        If String.IsNullOrEmpty(Path) Then Return False
        ' Resource-scheme paths are never treated as files.
        If Path.Contains("ressource://") Then Return False
        If Path.Contains("compiledressource://") Then Return False

        ' A path that exists as given, absolute or relative to the current directory, is kept
        ' unchanged.
        If IO.File.Exists(Path) Then Return True
        ' Each media folder is tried first with the bare file name, then with the path as
        ' given, and the first hit rewrites Path to a full path. For "textures\wood.png" and
        ' the folder "C:\Media", this tries "C:\Media\wood.png" and then
        ' "C:\Media\textures\wood.png".
        For Each SubPath As String In mMedia_Path
            If IO.File.Exists(IO.Path.Combine(SubPath, IO.Path.GetFileName(Path))) Then
                Path = IO.Path.Combine(SubPath, IO.Path.GetFileName(Path))
                Path = IO.Path.GetFullPath(Path)
                Return True
            ElseIf IO.File.Exists(IO.Path.Combine(SubPath, Path)) Then
                Path = IO.Path.Combine(SubPath, Path)
                Path = IO.Path.GetFullPath(Path)
                Return True
            End If
        Next
        Return False
    End Function
#End Region

#Region "Render Call"
    ''' <summary>Add 1 draw call</summary>
    Friend Sub DrawCall_Add()
        mDrawCall += 1
    End Sub
    ''' <summary>Add 1 shader call</summary>
    Friend Sub ShaderCall_Add()
        mShaderCall += 1
    End Sub
    ''' <summary>Add 1 texture set call</summary>
    Friend Sub TexCall_Add()
        mTexCall += 1
    End Sub
    ''' <summary>Add 1 State set call</summary>
    Friend Sub StateCall_Add()
        mStateCall += 1
    End Sub
    ''' <summary>Add 1 Shader var set call</summary>
    Friend Sub ShaderVarCall_Add()
        mShaderVarCall += 1
    End Sub

    Friend Sub LightCount_Add()
        mLightCount += 1
    End Sub
    Friend Sub LightCount_Add(Count As Integer)
        mLightCount += Count
    End Sub
    Friend Sub ShadowCount_Add()
        mShadowsCount += 1
    End Sub
    Friend Sub ShadowCount_Add(Count As Integer)
        mShadowsCount += Count
    End Sub
    Friend Sub ShadowUpdate_Add()
        mShadowsUpdate += 1
    End Sub
    Friend Sub ShadowUpdate_Add(Count As Integer)
        mShadowsUpdate += Count
    End Sub
    Private Sub ResetCall(Clear_Mouse As Boolean)
        mShaderVarCall = 0
        mStateCall = 0
        mTexCall = 0
        mShaderCall = 0
        mDrawCall = 0
        mLightCount = 0
        mShadowsCount = 0
        mShadowsUpdate = 0
        ' The tick flags hold for one frame only.
        mWindows(mCurrentWindowID).FrameRate.mTick = False
        mWindows(mCurrentWindowID).FrameRate.mTickSecond = False

        If Clear_Mouse Then Manager.mInput.Clear_MouseState()
    End Sub
#End Region

#Region "Cloud"

    ''' <summary>Return a copy of all cloud points vectors array</summary>
    '''<returns>Vector3 Array of points</returns>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Function Get_CloudPoints() As Vector3()
        Return Manager.mCloudPoints.mArrayPoints
    End Function
    ''' <summary>Clear all points created. Use to clear the cloud points, in a case with a lot of points created and destroyed every frames</summary>
    Public Sub CloudsPoints_Clear_All_Old()
        Manager.mCloudPoints.Clear_All_Old()
    End Sub
    Public Sub CloudsPoints_Clear_All_New_1()
        Manager.mCloudPoints.Clear_All_New_1()
    End Sub
    Public Sub CloudsPoints_Clear_All_New_2()
        Manager.mCloudPoints.Clear_All_New_2()
    End Sub

    ''' <summary>Force to clear the cloud point, doest wait process of the brut force(pass 2) </summary>
    ''' <remarks>Use only if you see that you not clear the point anymores and the web is crowded.</remarks>
    Public Sub CloudsPoint_Clear_BrutForce()
        Manager.mCloudPoints.Clear_All_Brutforce()
    End Sub

#End Region

#Region "Grid"
    Private mGrid_Added As Boolean
    Private mGrid_Index As Integer = -1
    Private mGrid_Count As Integer = -1
    Private mGrid_LinesCount As Integer = 50
    Private mGrid_LineSize As Single = 0.004
    Private mGrid_BigLineSize As Single = 0.008
    Private mGrid_Size As Integer = 16
    Private mGridBig_Size As Integer = 4
    Private mGrid_ColorX As Color = Color.Gray
    Private mGrid_ColorZ As Color = Color.Gray
    Private mGridBig_ColorX As Color = Color.LightGray
    Private mGridBig_ColorZ As Color = Color.LightGray
    Private mGrid_Position As Vector3 = New Vector3(0, 0, 0)
    Private mSetup_Changed As Boolean = True

    ''' <summary>Get/Set if the grid Active.</summary>
    ''' <returns>True or False</returns>    
    Private _Grid_Enable As Boolean
    Public Property Grid_Enable As Boolean
        Get
            Return _Grid_Enable
        End Get
        Set(value As Boolean)
            _Grid_Enable = value
        End Set
    End Property

    ''' <summary>Set the grid XZ Size and Line Count. (40m,50 lines by default)</summary>
    ''' <returns>The global GridSize in meter an the number of Line for X and Z</returns>
    Public Sub Grid_Setup(GridSize As Integer, LineCount As Integer)
        mGrid_Size = GridSize
        mGrid_LinesCount = LineCount
        mSetup_Changed = True
    End Sub

    ''' <summary>Get/Set the center position of the grid. (Vector3:0)</summary>
    ''' <returns>The center of the grid</returns>
    Public Property Grid_Position As Vector3
        Get
            Return mGrid_Position
        End Get
        Set(value As Vector3)
            mGrid_Position = value
            mSetup_Changed = True
        End Set
    End Property

    ''' <summary>Get/Set the size of the lines grid. (0.004)</summary>
    ''' <returns>The size of the lines</returns>
    Public Property Grid_Line_Size As Single
        Get
            Return mGrid_LineSize
        End Get
        Set(value As Single)
            mGrid_LineSize = value
            mSetup_Changed = True
        End Set
    End Property
    ''' <summary>Get/Set the size of the big lines grid. (0.008)</summary>
    ''' <returns>The size of the big lines</returns>
    Public Property Grid_BigLine_Size As Single
        Get
            Return mGrid_BigLineSize
        End Get
        Set(value As Single)
            mGrid_BigLineSize = value
            mSetup_Changed = True
        End Set
    End Property

    ''' <summary>Get/Set the color of X side lines.</summary>
    ''' <returns>The color of X side lines.</returns>
    Public Property Grid_Color_X As Color
        Get
            Return mGrid_ColorX
        End Get
        Set(value As Color)
            mGrid_ColorX = value
            mSetup_Changed = True
        End Set
    End Property

    ''' <summary>Get/Set the color of Z side lines.</summary>
    ''' <returns>The color of Z side lines.</returns>
    Public Property Grid_Color_Z As Color
        Get
            Return mGrid_ColorZ
        End Get
        Set(value As Color)
            mGrid_ColorZ = value
            mSetup_Changed = True
        End Set
    End Property

    ''' <summary>Get/Set the color of X side big lines.</summary>
    ''' <returns>The color of X side big lines.</returns>
    Public Property Grid_Color_Big_X As Color
        Get
            Return mGridBig_ColorX
        End Get
        Set(value As Color)
            mGridBig_ColorX = value
            mSetup_Changed = True
        End Set
    End Property
    ''' <summary>Get/Set the color of Z side big lines.</summary>
    ''' <returns>The color of Z side big lines.</returns>
    Public Property Grid_Color_Big_Z As Color
        Get
            Return mGridBig_ColorZ
        End Get
        Set(value As Color)
            mGridBig_ColorZ = value
            mSetup_Changed = True
        End Set
    End Property
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Grid_Render()
        If Not Grid_Enable Then
            Remove_Grid()
            Exit Sub
        End If
        Create_Grid()
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Sub Create_Grid()
        ' Lines are rebuilt only after a setting changed. Remove_Grid sets the flag again, so
        ' switching the grid back on redraws it.
        If mSetup_Changed Then
            mSetup_Changed = False
            Remove_Grid()
            ' The line count read before and after drawing brackets the lines this grid adds,
            ' and Remove_Grid removes that range.
            mGrid_Index = Manager.mLines(True, False)

            Dim mySize As Single
            Dim myColor1 As Color
            Dim myColor2 As Color
            For Z As Integer = 0 To mGrid_LinesCount - 1

                If Z Mod mGridBig_Size = 0 Then
                    mySize = mGrid_BigLineSize
                    myColor1 = mGridBig_ColorX
                    myColor2 = mGridBig_ColorZ
                Else
                    mySize = mGrid_LineSize
                    myColor1 = mGrid_ColorX
                    myColor2 = mGrid_ColorZ
                End If

                ' Each step draws one line along Forward and one along Right, so N lines per
                ' axis give 2N lines. All of them start from Grid_Position and run size × (N −
                ' 1); the defaults give 16 × 49 = 784 units.
                Manager.mLines.Draw_Line(mGrid_Position + Vector3.Right * mGrid_Size * Z, mGrid_Position + Vector3.Right * mGrid_Size * Z + Vector3.Forward * mGrid_Size * (mGrid_LinesCount - 1), myColor2, mySize, True, False)
                Manager.mLines.Draw_Line(mGrid_Position + Vector3.Forward * mGrid_Size * Z, mGrid_Position + Vector3.Forward * mGrid_Size * Z + Vector3.Right * mGrid_Size * (mGrid_LinesCount - 1), myColor1, mySize, True, False)
            Next
            mGrid_Count = Manager.mLines(True, False) - mGrid_Index

            mGrid_Added = True
        End If
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Sub Remove_Grid()
        If mGrid_Added Then
            Manager.mLines.Remove_Point(mGrid_Index, mGrid_Count, True)
            mGrid_Added = False
            mSetup_Changed = True
        End If
    End Sub
#End Region

#Region "Dispose"
    Friend mOnQuit As Boolean = False
    Private mIsDisposed As Boolean = False
    '''<summary>Dispose the engine</summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' mOnQuit is raised before anything is released.
        mOnQuit = True
        mQuad.Dispose()

        mQuadInputElement.Dispose()
        mText.Dispose()
        'Delete all devices/resources/


        For w As Integer = 0 To mWindows.Count - 1
            ' Fullscreen swap chains are switched back to windowed before any is released,
            ' since DXGI does not allow releasing a swap chain while it is fullscreen.
            If Not mWindows(w).BackBuffer Is Nothing AndAlso Not mWindows(w).BackBuffer.Disposed Then
                If mWindows(w).Swap.IsFullScreen Then
                    FullScreen_Switch(640, 480, 640, 480, w)
                End If
            End If
        Next


        Manager.mLog.Write("--------------------------------------------------", eLogState.Separator)
        Manager.mLog.Write("", eLogState.Information)
        Manager.mLog.Write("Solrorix Engine disposing:", eLogState.Destruction)
        'Dispose Manager

        Manager.mLog.Write("---Clear Task---", eLogState.Information)
        ' Pending tasks are cleared, and any still present are driven to completion by calling
        ' StartProcess until none is left.
        Manager.Threads.Clear_Task()
        If Manager.Threads.HaveTask Then
            Manager.mLog.Write("--finish last task thread---", eLogState.Information)
            While Manager.Threads.HaveTask
                Manager.Threads.StartProcess()
            End While
        End If

        ' Scene and mesh owners go first, then the sub-systems, then window buffers, textures,
        ' states and shaders. The context and device are released only after every resource
        ' built on them.
        Manager.mLog.Write("--Dispose Scenes---", eLogState.Information)
        Manager.mScenes.Dispose()
        Manager.mScenes = Nothing

        Manager.mLog.Write("--Dispose Meshs---", eLogState.Information)
        Manager.mMeshs.Dispose()
        Manager.mMeshs = Nothing
        Manager.mLog.Write("--Dispose Sounds---", eLogState.Information)
        Manager.mSounds.Dispose()
        Manager.mSounds = Nothing
        Manager.mLog.Write("--Dispose Batchs---", eLogState.Information)
        Manager.Batchs.Dispose()
        Manager.Batchs = Nothing
        Manager.mLog.Write("--Dispose SkinnedMeshs---", eLogState.Information)
        Manager.mSkinMeshs.Dispose()
        Manager.mSkinMeshs = Nothing
        Manager.mLog.Write("--Dispose Lines---", eLogState.Information)
        Manager.mLines.Dispose()
        Manager.mLines = Nothing
        Manager.mLog.Write("--Dispose GUI---", eLogState.Information)
        Manager.mWindows.Dispose()
        Manager.mWindows = Nothing
        Manager.mLog.Write("--Dispose LightEngine---", eLogState.Information)
        Manager.LightEngine.Dispose()
        Manager.mLog.Write("--Dispose ShadowEngine---", eLogState.Information)
        Manager.ShadowEngine.Dispose()
        Manager.mLog.Write("--Dispose RenderGraph---", eLogState.Information)
        Manager.mRenderGraph.Dispose()

        Manager.mLog.Write("--Dispose Windows ---", eLogState.Information)
        For w As Integer = 0 To mWindows.Count - 1
            mWindows(w).RenderTargetView.Dispose()
            mWindows(w).BackBuffer.Dispose()
            mWindows(w).Swap.Dispose()
            mWindows(w).Factory.Dispose()
            mWindows(w).DepthStencil.Dispose()
            mWindows(w).DepthStencilView.Dispose()
        Next
        mWindows.Clear()
        mWindows = Nothing
        mSprite.Dispose()
        mSprite = Nothing

        Manager.mLog.Write("--Dispose Textures---", eLogState.Information)
        Manager.mTextures.Dispose()
        Manager.mTextures = Nothing

        Manager.mLog.Write("--Dispose States---", eLogState.Information)
        Manager.mStates.Dispose()
        Manager.mStates = Nothing
        Manager.mLog.Write("--Dispose Class Collector---", eLogState.Information)
        Manager.ClassCollector.Dispose()
        Manager.ClassCollector = Nothing
        Manager.mLog.Write("--Dispose Shaders---", eLogState.Information)
        Manager.mShaders.Dispose()
        Manager.mShaders = Nothing

        Manager.mLog.Write("--Dispose CloudPoints Manager---", eLogState.Information)
        Manager.mCloudPoints.Dispose()
        Manager.mCloudPoints = Nothing

        Manager.mLog.Write("--Dispose MovingDetector Manager---", eLogState.Information)
        Manager.mMovingDetector.Dispose()
        Manager.mMovingDetector = Nothing

        Manager.mLog.Write("--Dispose Ressources---", eLogState.Information)
        Manager.Resources.Dispose()
        Manager.Resources = Nothing

        Manager.mLog.Write("--Dispose Thread---", eLogState.Information)
        Manager.Threads.Dispose()
        Manager.Threads = Nothing
        Manager.mLog.Write("--Dispose Context ---", eLogState.Information)
        mImmediateContext.Dispose()
        mImmediateContext = Nothing
        Manager.mLog.Write("--Dispose Device ---", eLogState.Information)
        mDev.Dispose()
        mDev = Nothing
        Manager.mLog.Write("--Dispose Input ---", eLogState.Information)
        Manager.mInput.Dispose()
        Manager.mInput = Nothing


        Manager.mLog.Write("--------------------------------------------------", eLogState.Separator)
        Manager.mLog.Write("", eLogState.Information)
        Manager.mLog.Write("Solrorix Engine DISPOSED. bye :)", eLogState.Destruction)

        ' The log goes last so every step above can still write to it.
        Manager.mLog.Dispose()
        Manager.mLog = Nothing
        Manager.Dispose()
        Manager = Nothing

        ' Clearing _Instance lets Instance() build a fresh engine afterwards. The disposing
        ' argument is not read, so both paths release everything.
        _Instance = Nothing
        GC.Collect()
        mIsDisposed = True
    End Sub

    '''<summary>Dispose the engine</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>Verify if the engine is actually in memory.</summary>
    ''' <returns>True if the engine is disposed</returns>
    Public ReadOnly Property Disposed As Boolean
        Get
            Return mIsDisposed
        End Get
    End Property
#End Region

End Class
