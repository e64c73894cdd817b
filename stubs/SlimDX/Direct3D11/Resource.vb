' Stand-in for SlimDX's Direct3D 11 renderer: resources keep their descriptions; a buffer's or texture's memory (4 bytes a texel) is allocated when it is first mapped or filled.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11
    Public MustInherit Class Resource
        Inherits ComObject

        ''' <summary>ARGB of the last ClearRenderTargetView on a view of this resource.</summary>
        Friend mClearArgb As Integer
        Private mMemory As DataStream

        Public Property DebugName As String

        Friend Overridable ReadOnly Property SizeInBytes As Integer
            Get
                Return 0
            End Get
        End Property

        Friend Function Memory() As DataStream
            If mMemory Is Nothing Then mMemory = New DataStream(SizeInBytes, True, True)
            Return mMemory
        End Function

        Public Overrides Sub Dispose()
            If mMemory IsNot Nothing Then mMemory.Dispose()
            mMemory = Nothing
            MyBase.Dispose()
        End Sub

        ''' <summary>The back buffer: a texture of the swap chain's current size and format.</summary>
        Public Shared Function FromSwapChain(Of T As Resource)(swapChain As SwapChain, index As Integer) As T
            Dim description As New Texture2DDescription With {
                .Width = swapChain.mDescription.ModeDescription.Width,
                .Height = swapChain.mDescription.ModeDescription.Height,
                .Format = swapChain.mDescription.ModeDescription.Format,
                .ArraySize = 1,
                .MipLevels = 1,
                .BindFlags = BindFlags.RenderTarget,
                .SampleDescription = swapChain.mDescription.SampleDescription,
                .Usage = ResourceUsage.Default}
            ' Each call makes a new texture with no device and ignores index, whereas SlimDX
            ' returns the swap chain's own buffer.
            Return CType(CObj(New Texture2D(Nothing, description)), T)
        End Function

        ''' <summary>Writes an image of the texture's size, filled with the colour it was last cleared to.</summary>
        Public Shared Sub SaveTextureToFile(context As DeviceContext, resource As Resource, destinationFormat As ImageFileFormat, destinationFile As String)
            Dim description As Texture2DDescription = CType(resource, Texture2D).Description
            Using image As New Bitmap(description.Width, description.Height, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(image)
                    ' The context is unused and no texels are read, unlike D3DX, which saves the
                    ' texture's contents. A resource that is not a Texture2D fails the cast with
                    ' an InvalidCastException.
                    g.Clear(Color.FromArgb(resource.mClearArgb))
                End Using
                Select Case destinationFormat
                    Case ImageFileFormat.Bmp
                        image.Save(destinationFile, ImageFormat.Bmp)
                    Case ImageFileFormat.Jpg
                        image.Save(destinationFile, ImageFormat.Jpeg)
                    Case Else
                        image.Save(destinationFile, ImageFormat.Png)
                End Select
            End Using
        End Sub
    End Class

    Public Class Buffer
        Inherits Resource

        Private ReadOnly mSizeInBytes As Integer

        Public Sub New(device As Device, sizeInBytes As Integer, usage As ResourceUsage, bindFlags As BindFlags, accessFlags As CpuAccessFlags, optionFlags As ResourceOptionFlags, structureByteStride As Integer)
            mSizeInBytes = sizeInBytes
        End Sub

        ''' <summary>The buffer starts with the first sizeInBytes bytes of the stream.</summary>
        Public Sub New(device As Device, data As DataStream, sizeInBytes As Integer, usage As ResourceUsage, bindFlags As BindFlags, accessFlags As CpuAccessFlags, optionFlags As ResourceOptionFlags, structureByteStride As Integer)
            Me.New(device, sizeInBytes, usage, bindFlags, accessFlags, optionFlags, structureByteStride)
            Memory().WriteRange(data.DataPointer, Math.Min(data.Length, sizeInBytes))
        End Sub

        Friend Overrides ReadOnly Property SizeInBytes As Integer
            Get
                Return mSizeInBytes
            End Get
        End Property
    End Class

    Public Class Texture2D
        Inherits Resource

        Private ReadOnly mDescription As Texture2DDescription

        Public Sub New(device As Device, description As Texture2DDescription)
            mDescription = description
        End Sub

        Public ReadOnly Property Description As Texture2DDescription
            Get
                Return mDescription
            End Get
        End Property

        Friend Overrides ReadOnly Property SizeInBytes As Integer
            Get
                ' Format and mip levels are ignored. A 256 by 256 texture with ArraySize 6 gives
                ' 256*256*4*6 = 1,572,864 bytes whatever its MipLevels.
                Return mDescription.Width * mDescription.Height * 4 * Math.Max(1, mDescription.ArraySize)
            End Get
        End Property
    End Class

    ''' <summary>Volume and line textures: the stand-in loads none; the engine reads their sizes.</summary>
    Public Class Texture3D
        Inherits Resource

        ''' <summary>
        ''' This is never set here, so Width and Height always read 0, where SlimDX reports the
        ''' texture's real size.
        ''' </summary>
        Public ReadOnly Property Description As Texture3DDescription
    End Class

    Public Structure Texture3DDescription
        Public Width, Height As Integer
    End Structure

    Public Class Texture1D
        Inherits Resource

        ''' <summary>
        ''' This is likewise never set, so Width reads 0.
        ''' </summary>
        Public ReadOnly Property Description As Texture1DDescription
    End Class

    Public Structure Texture1DDescription
        Public Width As Integer
    End Structure

    Public Structure Texture2DDescription
        Public Width, Height, MipLevels, ArraySize As Integer
        Public Format As Format
        Public SampleDescription As SampleDescription
        Public Usage As ResourceUsage
        Public BindFlags As BindFlags
        Public CpuAccessFlags As CpuAccessFlags
        Public OptionFlags As ResourceOptionFlags
    End Structure

    Public Enum ResourceUsage
        [Default] = 0
        Immutable = 1
        Dynamic = 2
    End Enum

    <Flags>
    Public Enum BindFlags
        VertexBuffer = &H1
        IndexBuffer = &H2
        ConstantBuffer = &H4
        ShaderResource = &H8
        RenderTarget = &H20
        DepthStencil = &H40
        UnorderedAccess = &H80
    End Enum

    <Flags>
    Public Enum CpuAccessFlags
        None = 0
        Write = &H10000
    End Enum

    <Flags>
    Public Enum ResourceOptionFlags
        None = 0
        TextureCube = &H4
        StructuredBuffer = &H40
    End Enum

    Public Enum ImageFileFormat
        Bmp = 0
        Jpg = 1
        Png = 3
    End Enum
End Namespace
