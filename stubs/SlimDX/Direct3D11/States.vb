' Stand-in for SlimDX's Direct3D 11 renderer: state objects keep (a copy of) their descriptions and answer them back.
Namespace SlimDX.Direct3D11
    Public Class BlendState
        Inherits ComObject

        Private ReadOnly mDescription As BlendStateDescription

        Private Sub New(description As BlendStateDescription)
            mDescription = description.Copy()
        End Sub

        Public Shared Function FromDescription(device As Device, description As BlendStateDescription) As BlendState
            ' The device is ignored and a new object is made on every call. Direct3D 11 instead
            ' hands back its existing state object when one with an identical description already
            ' exists.
            Return New BlendState(description)
        End Function

        Public ReadOnly Property Description As BlendStateDescription
            Get
                Return mDescription.Copy()
            End Get
        End Property
    End Class

    Public Structure BlendStateDescription
        Public AlphaToCoverageEnable As Boolean
        Private mRenderTargets As RenderTargetBlendDescription()

        ''' <summary>The eight render target blends; their elements are changed in place.</summary>
        Public ReadOnly Property RenderTargets As RenderTargetBlendDescription()
            Get
                If mRenderTargets Is Nothing Then mRenderTargets = New RenderTargetBlendDescription(7) {}
                Return mRenderTargets
            End Get
        End Property

        Friend Function Copy() As BlendStateDescription
            Dim result As BlendStateDescription = Me
            result.mRenderTargets = CType(RenderTargets.Clone(), RenderTargetBlendDescription())
            Return result
        End Function
    End Structure

    Public Structure RenderTargetBlendDescription
        Public BlendEnable As Boolean
        Public SourceBlend, DestinationBlend, SourceBlendAlpha, DestinationBlendAlpha As BlendOption
        Public BlendOperation, BlendOperationAlpha As BlendOperation
        Public RenderTargetWriteMask As ColorWriteMaskFlags
    End Structure

    Public Enum BlendOption
        Zero = 1
        One = 2
        SourceColor = 3
        InverseSourceColor = 4
        SourceAlpha = 5
        InverseSourceAlpha = 6
        DestinationAlpha = 7
        InverseDestinationAlpha = 8
        DestinationColor = 9
        InverseDestinationColor = 10
        SourceAlphaSaturate = 11
        BlendFactor = 14
        InverseBlendFactor = 15
        SecondarySourceColor = 16
        InverseSecondarySourceColor = 17
        SecondarySourceAlpha = 18
        InverseSecondarySourceAlpha = 19
    End Enum

    Public Enum BlendOperation
        Add = 1
        Subtract = 2
        ReverseSubtract = 3
        Minimum = 4
        Maximum = 5
    End Enum

    <Flags>
    Public Enum ColorWriteMaskFlags
        None = 0
        Red = 1
        Green = 2
        Blue = 4
        Alpha = 8
        All = 15
    End Enum

    Public Class DepthStencilState
        Inherits ComObject

        Private ReadOnly mDescription As DepthStencilStateDescription

        Private Sub New(description As DepthStencilStateDescription)
            mDescription = description
        End Sub

        ''' <summary>
        ''' Nothing is validated here. Direct3D rejects a description with out-of-range values, such
        ''' as a default one whose DepthComparison is 0, and SlimDX then raises an exception by
        ''' default.
        ''' </summary>
        Public Shared Function FromDescription(device As Device, description As DepthStencilStateDescription) As DepthStencilState
            Return New DepthStencilState(description)
        End Function
    End Class

    Public Structure DepthStencilStateDescription
        Public IsDepthEnabled, IsStencilEnabled As Boolean
        Public DepthWriteMask As DepthWriteMask
        Public DepthComparison As Comparison
        Public StencilReadMask, StencilWriteMask As Byte
        Public FrontFace, BackFace As DepthStencilOperationDescription
    End Structure

    Public Structure DepthStencilOperationDescription
        Public FailOperation, DepthFailOperation, PassOperation As StencilOperation
        Public Comparison As Comparison
    End Structure

    Public Enum DepthWriteMask
        Zero = 0
        All = 1
    End Enum

    Public Enum Comparison
        Never = 1
        LessEqual = 4
        Greater = 5
        Always = 8
    End Enum

    Public Enum StencilOperation
        Keep = 1
        Replace = 3
        Increment = 7
        Decrement = 8
    End Enum

    Public Class RasterizerState
        Inherits ComObject

        Private ReadOnly mDescription As RasterizerStateDescription

        Private Sub New(description As RasterizerStateDescription)
            mDescription = description
        End Sub

        ''' <summary>
        ''' There is likewise no check here. A default description, whose FillMode and CullMode are
        ''' 0, is accepted although Direct3D refuses it.
        ''' </summary>
        Public Shared Function FromDescription(device As Device, description As RasterizerStateDescription) As RasterizerState
            Return New RasterizerState(description)
        End Function

        Public ReadOnly Property Description As RasterizerStateDescription
            Get
                Return mDescription
            End Get
        End Property
    End Class

    Public Structure RasterizerStateDescription
        Public FillMode As FillMode
        Public CullMode As CullMode
        Public IsFrontCounterclockwise As Boolean
        Public DepthBias As Integer
        Public DepthBiasClamp, SlopeScaledDepthBias As Single
        Public IsDepthClipEnabled, IsScissorEnabled, IsMultisampleEnabled, IsAntialiasedLineEnabled As Boolean

        Public Shared Operator =(left As RasterizerStateDescription, right As RasterizerStateDescription) As Boolean
            Return left.FillMode = right.FillMode AndAlso left.CullMode = right.CullMode AndAlso
                   left.IsFrontCounterclockwise = right.IsFrontCounterclockwise AndAlso left.DepthBias = right.DepthBias AndAlso
                   left.DepthBiasClamp = right.DepthBiasClamp AndAlso left.SlopeScaledDepthBias = right.SlopeScaledDepthBias AndAlso
                   left.IsDepthClipEnabled = right.IsDepthClipEnabled AndAlso left.IsScissorEnabled = right.IsScissorEnabled AndAlso
                   left.IsMultisampleEnabled = right.IsMultisampleEnabled AndAlso left.IsAntialiasedLineEnabled = right.IsAntialiasedLineEnabled
        End Operator

        Public Shared Operator <>(left As RasterizerStateDescription, right As RasterizerStateDescription) As Boolean
            Return Not left = right
        End Operator
    End Structure

    Public Enum FillMode
        Wireframe = 2
        Solid = 3
    End Enum

    Public Enum CullMode
        None = 1
        Front = 2
        Back = 3
    End Enum

    Public Class SamplerState
        Inherits ComObject

        Private ReadOnly mDescription As SamplerDescription

        Private Sub New(description As SamplerDescription)
            mDescription = description
        End Sub

        Public Shared Function FromDescription(device As Device, description As SamplerDescription) As SamplerState
            Return New SamplerState(description)
        End Function
    End Class

    Public Structure SamplerDescription
        Public Filter As Filter
        Public AddressU, AddressV, AddressW As TextureAddressMode
        Public MipLodBias As Single
        Public MaximumAnisotropy As Integer
        Public ComparisonFunction As Comparison
        Public BorderColor As Color4
        Public MinimumLod, MaximumLod As Single
    End Structure

    Public Enum Filter
        MinMagMipPoint = 0
        MinMagLinearMipPoint = &H14
        MinMagMipLinear = &H15
        Anisotropic = &H55
        ComparisonMinMagLinearMipPoint = &H94
    End Enum

    Public Enum TextureAddressMode
        Wrap = 1
        Mirror = 2
        Clamp = 3
        Border = 4
    End Enum
End Namespace
