' Stand-in for SlimDX's Direct3D 11 renderer: the context keeps what is bound to it; draw calls only return.
Imports System.Drawing
Imports SlimDX.DXGI

Namespace SlimDX.Direct3D11
    Public Class DeviceContext
        Inherits ComObject

        Private ReadOnly mInputAssembler As New InputAssemblerWrapper()
        Private ReadOnly mOutputMerger As New OutputMergerWrapper()
        Private ReadOnly mRasterizer As New RasterizerWrapper()
        Private ReadOnly mPixelShader As New PixelShaderWrapper()
        Private ReadOnly mComputeShader As New ComputeShaderWrapper()

        Friend Sub New()
        End Sub

        Public ReadOnly Property InputAssembler As InputAssemblerWrapper
            Get
                Return mInputAssembler
            End Get
        End Property

        Public ReadOnly Property OutputMerger As OutputMergerWrapper
            Get
                Return mOutputMerger
            End Get
        End Property

        Public ReadOnly Property Rasterizer As RasterizerWrapper
            Get
                Return mRasterizer
            End Get
        End Property

        Public ReadOnly Property PixelShader As PixelShaderWrapper
            Get
                Return mPixelShader
            End Get
        End Property

        Public ReadOnly Property ComputeShader As ComputeShaderWrapper
            Get
                Return mComputeShader
            End Get
        End Property

        ''' <summary>Remembers the colour on the target's resource (a saved texture is filled with it).</summary>
        Public Sub ClearRenderTargetView(view As RenderTargetView, color As Color4)
            view.mResource.mClearArgb = color.ToArgb()
        End Sub

        ''' <summary>
        ''' This stub clears nothing, while Direct3D 11 resets the view's depth and/or stencil
        ''' values.
        ''' </summary>
        Public Sub ClearDepthStencilView(view As DepthStencilView, flags As DepthStencilClearFlags, depth As Single, stencil As Byte)
        End Sub

        Public Sub ClearUnorderedAccessView(view As UnorderedAccessView, values As Integer())
        End Sub

        ''' <summary>Gives the resource's memory (allocated on the first map), positioned at its start.</summary>
        Public Function MapSubresource(resource As Resource, mode As MapMode, flags As MapFlags) As DataBox
            Dim memory As DataStream = resource.Memory()
            memory.Position = 0
            ' Both pitches are the whole resource's length here, while Direct3D 11 gives the byte
            ' width of one row as the row pitch and one depth slice as the slice pitch.
            Return New DataBox(CInt(memory.Length), CInt(memory.Length), memory)
        End Function

        Public Sub UnmapSubresource(resource As Resource, subresource As Integer)
        End Sub

        ''' <summary>Copies the box's bytes (as many as fit) into the resource's memory.</summary>
        Public Sub UpdateSubresource(source As DataBox, resource As Resource, subresource As Integer)
            Dim memory As DataStream = resource.Memory()
            memory.Position = 0
            memory.WriteRange(source.Data.DataPointer, Math.Min(source.Data.Length, memory.Length))
        End Sub

        ''' <summary>
        ''' This and the other draw calls and Dispatch below only return in this stub, while
        ''' Direct3D 11 runs the bound shaders on the pipeline.
        ''' </summary>
        Public Sub Draw(vertexCount As Integer, startVertexLocation As Integer)
        End Sub

        Public Sub DrawAuto()
        End Sub

        Public Sub DrawIndexed(indexCount As Integer, startIndexLocation As Integer, baseVertexLocation As Integer)
        End Sub

        Public Sub DrawIndexedInstanced(indexCountPerInstance As Integer, instanceCount As Integer, startIndexLocation As Integer, baseVertexLocation As Integer, startInstanceLocation As Integer)
        End Sub

        Public Sub DrawIndexedInstancedIndirect(arguments As Buffer, alignedOffset As Integer)
        End Sub

        Public Sub DrawInstanced(vertexCountPerInstance As Integer, instanceCount As Integer, startVertexLocation As Integer, startInstanceLocation As Integer)
        End Sub

        Public Sub DrawInstancedIndirect(arguments As Buffer, alignedOffset As Integer)
        End Sub

        Public Sub Dispatch(threadGroupCountX As Integer, threadGroupCountY As Integer, threadGroupCountZ As Integer)
        End Sub
    End Class

    Public Class InputAssemblerWrapper
        ''' <summary>
        ''' This stub has 16 vertex-buffer slots, so a slot from 16 up throws
        ''' IndexOutOfRangeException here, while Direct3D 11 has 32 input slots.
        ''' </summary>
        Private ReadOnly mVertexBuffers(15) As VertexBufferBinding
        Private mIndexBuffer As Buffer
        Private mIndexFormat As Format
        Private mIndexOffset As Integer

        Public Property PrimitiveTopology As PrimitiveTopology
        Public Property InputLayout As InputLayout

        Public Sub SetVertexBuffers(slot As Integer, vertexBufferBinding As VertexBufferBinding)
            mVertexBuffers(slot) = vertexBufferBinding
        End Sub

        Public Sub SetVertexBuffers(firstSlot As Integer, ParamArray vertexBufferBindings As VertexBufferBinding())
            Array.Copy(vertexBufferBindings, 0, mVertexBuffers, firstSlot, vertexBufferBindings.Length)
        End Sub

        Public Sub SetIndexBuffer(indexBuffer As Buffer, format As Format, offset As Integer)
            mIndexBuffer = indexBuffer
            mIndexFormat = format
            mIndexOffset = offset
        End Sub
    End Class

    Public Class OutputMergerWrapper
        Private mDepthStencilView As DepthStencilView
        Private mRenderTargets As RenderTargetView()

        Public Property BlendState As BlendState
        Public Property DepthStencilState As DepthStencilState

        Public Sub SetTargets(depthStencilView As DepthStencilView, renderTargetView As RenderTargetView)
            SetTargets(depthStencilView, New RenderTargetView() {renderTargetView})
        End Sub

        Public Sub SetTargets(depthStencilView As DepthStencilView, ParamArray renderTargetViews As RenderTargetView())
            mDepthStencilView = depthStencilView
            mRenderTargets = CType(renderTargetViews.Clone(), RenderTargetView())
        End Sub
    End Class

    Public Class RasterizerWrapper
        Private mViewports As Viewport()
        Private mScissorRectangles As Rectangle()

        Public Property State As RasterizerState

        Public Sub SetViewports(ParamArray viewports As Viewport())
            mViewports = CType(viewports.Clone(), Viewport())
        End Sub

        Public Sub SetScissorRectangles(ParamArray rectangles As Rectangle())
            mScissorRectangles = CType(rectangles.Clone(), Rectangle())
        End Sub
    End Class

    Public Class PixelShaderWrapper
        Private ReadOnly mResources(127) As ShaderResourceView

        Public Sub SetShaderResources(resourceViews As ShaderResourceView(), startSlot As Integer, count As Integer)
            Array.Copy(resourceViews, 0, mResources, startSlot, count)
        End Sub
    End Class

    Public Class ComputeShaderWrapper
        Private mShader As ComputeShader
        Private ReadOnly mConstantBuffers(13) As Buffer
        Private ReadOnly mUnorderedAccessViews(7) As UnorderedAccessView
        Private ReadOnly mResources(127) As ShaderResourceView

        Public Sub [Set](shader As ComputeShader)
            mShader = shader
        End Sub

        Public Sub SetConstantBuffer(constantBuffer As Buffer, slot As Integer)
            mConstantBuffers(slot) = constantBuffer
        End Sub

        Public Sub SetUnorderedAccessView(unorderedAccessView As UnorderedAccessView, slot As Integer)
            mUnorderedAccessViews(slot) = unorderedAccessView
        End Sub

        Public Sub SetShaderResource(resourceView As ShaderResourceView, slot As Integer)
            mResources(slot) = resourceView
        End Sub
    End Class

    ''' <summary>Recorded commands of a deferred context (the stand-in records none).</summary>
    Public Class CommandList
        Inherits ComObject
    End Class

    Public Structure Viewport
        Public X, Y, Width, Height, MinZ, MaxZ As Single

        Public Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
            Me.MinZ = 0
            Me.MaxZ = 1
        End Sub
    End Structure

    Public Enum MapMode
        WriteDiscard = 4
    End Enum

    <Flags>
    Public Enum MapFlags
        None = 0
    End Enum

    <Flags>
    Public Enum DepthStencilClearFlags
        Depth = 1
        Stencil = 2
    End Enum

    Public Enum PrimitiveTopology
        PointList = 1
        LineList = 2
        TriangleList = 4
        TriangleStrip = 5
    End Enum
End Namespace
