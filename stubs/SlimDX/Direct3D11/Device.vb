' Stand-in for SlimDX's Direct3D 11 renderer: the device creates objects that keep their descriptions; nothing is drawn.
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11
    Public Class Device
        Inherits ComObject

        Private ReadOnly mImmediateContext As DeviceContext

        Public Sub New(driverType As DriverType, flags As DeviceCreationFlags, featureLevels As FeatureLevel())
            ' The driver type, flags and feature levels are ignored, and creation never fails,
            ' unlike Direct3D 11, which fails without a suitable driver or feature level.
            mImmediateContext = New DeviceContext()
        End Sub

        Public ReadOnly Property ImmediateContext As DeviceContext
            Get
                Return mImmediateContext
            End Get
        End Property

        ''' <summary>Depth formats can be depth-stencil targets; the others can be render targets.</summary>
        Public Function CheckFormatSupport(value As Format) As FormatSupport
            Select Case value
                Case Format.D16_UNorm, Format.D24_UNorm_S8_UInt, Format.D32_Float, Format.D32_Float_S8X24_UInt
                    Return FormatSupport.Texture2D Or FormatSupport.DepthStencil
                Case Format.Unknown
                    Return FormatSupport.None
                Case Else
                    Return FormatSupport.Texture2D Or FormatSupport.RenderTarget
            End Select
        End Function
    End Class

    Public Enum DriverType
        Hardware = 1
    End Enum

    <Flags>
    Public Enum DeviceCreationFlags
        None = 0
    End Enum

    Public Enum FeatureLevel
        Level_11_0 = &HB000
    End Enum

    <Flags>
    Public Enum FormatSupport
        None = 0
        Texture2D = &H20
        RenderTarget = &H4000
        DepthStencil = &H10000
    End Enum
End Namespace
