' Stand-in for SlimDX's Direct3D 11 renderer: views remember the resource they look at; loading a texture file reads only the image's size.
Imports System.Drawing
Imports System.IO
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11
    Public Class ShaderResourceView
        Inherits ComObject

        Private ReadOnly mResource As Resource

        Public Sub New(device As Device, resource As Resource)
            mResource = resource
        End Sub

        Public ReadOnly Property Resource As Resource
            Get
                Return mResource
            End Get
        End Property

        ''' <summary>The texture's format; Unknown for a buffer.</summary>
        Public ReadOnly Property Description As ShaderResourceViewDescription
            Get
                Dim texture As Texture2D = TryCast(mResource, Texture2D)
                ' Only Format is filled in, and a view of a Texture3D or Texture1D also reports
                ' Unknown. SlimDX reports the format and dimension the view was created with.
                Return New ShaderResourceViewDescription With {.Format = If(texture Is Nothing, Format.Unknown, texture.Description.Format)}
            End Get
        End Property

        ''' <summary>
        ''' A Texture2D with the file's size (a DDS by its header, other images through System.Drawing); a
        ''' non-zero Width/Height in the load information replaces it. A DDS cube map gets six array slices.
        ''' A missing or unreadable file throws a SlimDXException.
        ''' </summary>
        Public Shared Function FromFile(device As Device, fileName As String, loadInformation As ImageLoadInformation) As ShaderResourceView
            Dim description As New Texture2DDescription With {.ArraySize = 1, .MipLevels = 1,
                .Format = If(loadInformation.Format = Format.Unknown, Format.R8G8B8A8_UNorm, loadInformation.Format),
                .SampleDescription = New SampleDescription(1, 0), .Usage = loadInformation.Usage,
                .BindFlags = loadInformation.BindFlags, .CpuAccessFlags = loadInformation.CpuAccessFlags}
            Try
                Using file As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                    Dim header(147) As Byte
                    Dim count As Integer = file.Read(header, 0, header.Length)
                    If count >= 128 AndAlso BitConverter.ToInt32(header, 0) = &H20534444 Then ' "DDS "
                        description.Height = BitConverter.ToInt32(header, 12)
                        description.Width = BitConverter.ToInt32(header, 16)
                        description.MipLevels = Math.Max(1, BitConverter.ToInt32(header, 28))
                        If (BitConverter.ToInt32(header, 112) And &H200) <> 0 Then description.ArraySize = 6 ' DDSCAPS2_CUBEMAP
                        If count = 148 AndAlso BitConverter.ToInt32(header, 84) = &H30315844 Then ' "DX10" header
                            description.ArraySize = Math.Max(1, BitConverter.ToInt32(header, 140)) * If((BitConverter.ToInt32(header, 136) And 4) <> 0, 6, 1)
                        End If
                    Else
                        file.Position = 0
                        Using image As Image = Image.FromStream(file)
                            description.Width = image.Width
                            description.Height = image.Height
                        End Using
                    End If
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                       TypeOf ex Is ArgumentException OrElse TypeOf ex Is OutOfMemoryException
                Throw New SlimDXException("D3DX11 cannot load the image file '" & fileName & "': " & ex.Message, ex)
            End Try
            ' Only the recorded size changes and no pixels are loaded or resampled, while D3DX
            ' scales the image to the requested size.
            If loadInformation.Width > 0 Then description.Width = loadInformation.Width
            If loadInformation.Height > 0 Then description.Height = loadInformation.Height
            Return New ShaderResourceView(device, New Texture2D(device, description))
        End Function
    End Class

    Public Structure ShaderResourceViewDescription
        Public Format As Format
    End Structure

    Public Structure ImageLoadInformation
        Public Width, Height, Depth As Integer
        Public Format As Format
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
    End Structure

    Public Class RenderTargetView
        Inherits ComObject

        Friend ReadOnly mResource As Resource
        Private ReadOnly mDescription As RenderTargetViewDescription

        Public Sub New(device As Device, resource As Resource)
            ' The resource's bind flags are not checked here. Direct3D fails to create a render
            ' target view of a resource made without BindFlags.RenderTarget.
            mResource = resource
        End Sub

        Public Sub New(device As Device, resource As Resource, description As RenderTargetViewDescription)
            mResource = resource
            mDescription = description
        End Sub
    End Class

    Public Structure RenderTargetViewDescription
        Public Format As Format
        Public Dimension As RenderTargetViewDimension
        Public MipSlice, FirstArraySlice, ArraySize, ElementOffset, ElementWidth, DepthSliceCount As Integer
    End Structure

    Public Enum RenderTargetViewDimension
        Texture2DArray = 5
    End Enum

    Public Class DepthStencilView
        Inherits ComObject

        Private ReadOnly mResource As Resource
        Private ReadOnly mDescription As DepthStencilViewDescription

        Public Sub New(device As Device, resource As Resource)
            ' The same holds for depth-stencil views, which Direct3D only creates on a resource
            ' bound with BindFlags.DepthStencil.
            mResource = resource
        End Sub

        Public Sub New(device As Device, resource As Resource, description As DepthStencilViewDescription)
            mResource = resource
            mDescription = description
        End Sub
    End Class

    Public Structure DepthStencilViewDescription
        Public Format As Format
        Public Dimension As DepthStencilViewDimension
        Public Flags As DepthStencilViewFlags
        Public MipSlice, FirstArraySlice, ArraySize As Integer
    End Structure

    Public Enum DepthStencilViewDimension
        Texture2D = 3
    End Enum

    <Flags>
    Public Enum DepthStencilViewFlags
        None = 0
    End Enum

    Public Class UnorderedAccessView
        Inherits ComObject

        Private ReadOnly mResource As Resource

        Public Sub New(device As Device, resource As Resource)
            mResource = resource
        End Sub
    End Class
End Namespace
