' Stand-in for SlimDX's renderer: a DXGI factory and swap chain that keep their descriptions; nothing is shown.
Namespace SlimDX.DXGI
    Public Class Factory
        Inherits ComObject

        ''' <summary>
        ''' This stub does nothing, unlike DXGI, where the call makes the factory watch the window
        ''' and, with IgnoreAltEnter, stop Alt+Enter from switching to full screen.
        ''' </summary>
        Public Sub SetWindowAssociation(handle As IntPtr, flags As WindowAssociationFlags)
        End Sub

        Public Function GetAdapter(index As Integer) As Adapter
            If index <> 0 Then Throw New SlimDXException("DXGI_ERROR_NOT_FOUND: the stand-in has one adapter.")
            Return New Adapter()
        End Function
    End Class

    ''' <summary>The stand-in's one adapter; it owns no video memory.</summary>
    Public Class Adapter
        Inherits ComObject

        Public ReadOnly Property Description As AdapterDescription
            Get
                ' Unlike a real adapter, which reports its name and memory sizes, the description
                ' here is always empty, so DedicatedVideoMemory is 0.
                Return New AdapterDescription()
            End Get
        End Property
    End Class

    Public Structure AdapterDescription
        Public DedicatedVideoMemory As Long
    End Structure

    Public Class SwapChain
        Inherits ComObject

        Friend mDescription As SwapChainDescription
        Private mIsFullScreen As Boolean

        Public Sub New(factory As Factory, device As ComObject, description As SwapChainDescription)
            mDescription = description
            mIsFullScreen = Not description.IsWindowed
        End Sub

        Public Property IsFullScreen As Boolean
            Get
                Return mIsFullScreen
            End Get
            Set(value As Boolean)
                mIsFullScreen = value
            End Set
        End Property

        ''' <summary>Later back buffers (Resource.FromSwapChain) get the new size and format.</summary>
        Public Function ResizeBuffers(count As Integer, width As Integer, height As Integer, format As Format, flags As SwapChainFlags) As Result
            mDescription.BufferCount = count
            mDescription.ModeDescription.Width = width
            mDescription.ModeDescription.Height = height
            mDescription.ModeDescription.Format = format
            mDescription.Flags = flags
            Return New Result(0)
        End Function

        Public Function Present(syncInterval As Integer, flags As PresentFlags) As Result
            ' This stub shows nothing and always succeeds, unlike DXGI, whose Present puts the
            ' back buffer on the window.
            Return New Result(0)
        End Function
    End Class

    Public Structure SwapChainDescription
        Public BufferCount As Integer
        Public Usage As Usage
        Public OutputHandle As IntPtr
        Public IsWindowed As Boolean
        Public ModeDescription As ModeDescription
        Public SampleDescription As SampleDescription
        Public Flags As SwapChainFlags
        Public SwapEffect As SwapEffect
    End Structure

    Public Structure ModeDescription
        Public Width, Height As Integer
        Public RefreshRate As Rational
        Public Format As Format

        Public Sub New(width As Integer, height As Integer, refreshRate As Rational, format As Format)
            Me.Width = width
            Me.Height = height
            Me.RefreshRate = refreshRate
            Me.Format = format
        End Sub
    End Structure

    Public Structure Rational
        Public Numerator, Denominator As Integer

        Public Sub New(numerator As Integer, denominator As Integer)
            Me.Numerator = numerator
            Me.Denominator = denominator
        End Sub
    End Structure

    Public Structure SampleDescription
        Public Count, Quality As Integer

        Public Sub New(count As Integer, quality As Integer)
            Me.Count = count
            Me.Quality = quality
        End Sub
    End Structure

    <Flags>
    Public Enum Usage
        RenderTargetOutput = &H20
    End Enum

    <Flags>
    Public Enum SwapChainFlags
        None = 0
        AllowModeSwitch = 2
    End Enum

    Public Enum SwapEffect
        Discard = 0
    End Enum

    <Flags>
    Public Enum PresentFlags
        None = 0
    End Enum

    <Flags>
    Public Enum WindowAssociationFlags
        IgnoreAltEnter = 2
    End Enum
End Namespace
