Namespace Graphics
    ''' <summary>
    ''' Direct3D helpers shared by the renderers. A constant buffer here is a Default-usage buffer
    ''' filled from a CPU staging stream with UpdateSubresource.
    ''' </summary>
    Friend NotInheritable Class TZDirectX

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the staging stream, the box around it, the constant buffer and the byte array,
        ''' all SizeInBytes long. SizeInBytes must be a multiple of 16 for Direct3D 11.
        ''' </summary>
        Friend Shared Sub ConstantBuffer_Create(ByVal Device As SlimDX.Direct3D11.Device, ByRef Buffer As SlimDX.Direct3D11.Buffer, ByRef Stream As SlimDX.DataStream, ByRef Box As SlimDX.DataBox, ByRef Bytes() As Byte, ByVal SizeInBytes As Integer)
            ReDim Bytes(SizeInBytes - 1)
            Stream = New SlimDX.DataStream(SizeInBytes, True, True)
            Box = New SlimDX.DataBox(0, 0, Stream)
            Buffer = New SlimDX.Direct3D11.Buffer(Device, Stream, SizeInBytes, SlimDX.Direct3D11.ResourceUsage.Default, SlimDX.Direct3D11.BindFlags.ConstantBuffer, SlimDX.Direct3D11.CpuAccessFlags.None, SlimDX.Direct3D11.ResourceOptionFlags.None, SizeInBytes)
        End Sub

        ''' <summary>
        ''' Copies the structure Data (marshalled, so a Boolean takes 4 bytes) into Bytes, writes
        ''' them at the start of the stream and uploads the box into the buffer.
        ''' </summary>
        Friend Shared Sub ConstantBuffer_Write(ByVal Context As SlimDX.Direct3D11.DeviceContext, ByVal Buffer As SlimDX.Direct3D11.Buffer, ByVal Stream As SlimDX.DataStream, ByVal Box As SlimDX.DataBox, ByVal Data As Object, ByVal SizeInBytes As Integer, ByRef Bytes() As Byte)
            TZGlobal.Datas.StructureToByte(Data, SizeInBytes, Bytes)
            Stream.Position = 0
            Stream.Write(Bytes, 0, SizeInBytes)
            Stream.Position = 0
            Context.UpdateSubresource(Box, Buffer, 0)
        End Sub

    End Class
End Namespace
