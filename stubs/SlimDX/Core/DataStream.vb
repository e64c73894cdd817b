' Stand-in for SlimDX's renderer: DataStream is real memory (a managed byte array kept pinned so DataPointer works).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SlimDX
    Public Class DataStream
        Inherits Stream

        Private mBytes As Byte()
        Private mHandle As GCHandle
        Private mPosition As Long
        Private ReadOnly mCanRead, mCanWrite As Boolean

        Public Sub New(sizeInBytes As Long, canRead As Boolean, canWrite As Boolean)
            mBytes = New Byte(CInt(sizeInBytes) - 1) {}
            mHandle = GCHandle.Alloc(mBytes, GCHandleType.Pinned)
            mCanRead = canRead
            mCanWrite = canWrite
        End Sub

        ''' <summary>Copies the bytes of an array of numbers or plain structures.</summary>
        Public Sub New(userBuffer As Array, canRead As Boolean, canWrite As Boolean)
            ' Unlike SlimDX, which pins the caller's array and uses it as the stream's own memory,
            ' this copies the array, so writes to the stream never reach the caller's array.
            Me.New(CLng(userBuffer.Length) * Marshal.SizeOf(userBuffer.GetType().GetElementType()), canRead, canWrite)
            Dim source As GCHandle = GCHandle.Alloc(userBuffer, GCHandleType.Pinned)
            Try
                Marshal.Copy(source.AddrOfPinnedObject(), mBytes, 0, mBytes.Length)
            Finally
                source.Free()
            End Try
        End Sub

        ''' <summary>Address of the first byte (not of the current position).</summary>
        Public ReadOnly Property DataPointer As IntPtr
            Get
                Return mHandle.AddrOfPinnedObject()
            End Get
        End Property

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return mCanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return mCanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return mBytes.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return mPosition
            End Get
            Set(value As Long)
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim target As Long = offset
            If origin = SeekOrigin.Current Then target += mPosition
            If origin = SeekOrigin.End Then target += mBytes.Length
            If target < 0 OrElse target > mBytes.Length Then Throw New ArgumentOutOfRangeException(NameOf(offset))
            mPosition = target
            Return mPosition
        End Function

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException("A DataStream has a fixed size.")
        End Sub

        ''' <summary>
        ''' The canRead and canWrite flags are only reported by this stub: Read and Write never
        ''' check them, while SlimDX's DataStream throws NotSupportedException on a stream opened
        ''' without that access.
        ''' </summary>
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim n As Integer = CInt(Math.Min(count, mBytes.Length - mPosition))
            Array.Copy(mBytes, mPosition, buffer, offset, n)
            mPosition += n
            Return n
        End Function

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            Reserve(count)
            Array.Copy(buffer, offset, mBytes, mPosition, count)
            mPosition += count
        End Sub

        ''' <summary>Writes one structure at the current position, in its marshalled layout.</summary>
        Public Overloads Sub Write(Of T As Structure)(value As T)
            Dim size As Integer = Marshal.SizeOf(GetType(T))
            Reserve(size)
            Marshal.StructureToPtr(Of T)(value, New IntPtr(DataPointer.ToInt64() + mPosition), False)
            mPosition += size
        End Sub

        Public Sub WriteRange(Of T As Structure)(data As T())
            WriteRange(data, 0, data.Length)
        End Sub

        ''' <summary>Writes count elements from offset; a count of 0 writes the rest of the array.</summary>
        Public Sub WriteRange(Of T As Structure)(data As T(), offset As Integer, count As Integer)
            If count = 0 Then count = data.Length - offset
            Reserve(CLng(count) * Marshal.SizeOf(GetType(T)))
            For i As Integer = offset To offset + count - 1
                Write(data(i))
            Next
        End Sub

        ''' <summary>Copies count bytes from unmanaged memory at the current position.</summary>
        Public Sub WriteRange(source As IntPtr, count As Long)
            Reserve(count)
            Marshal.Copy(source, mBytes, CInt(mPosition), CInt(count))
            mPosition += count
        End Sub

        Private Sub Reserve(count As Long)
            If mPosition + count > mBytes.Length Then Throw New EndOfStreamException("Write past the end of the DataStream.")
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If mHandle.IsAllocated Then mHandle.Free()
            MyBase.Dispose(disposing)
        End Sub

        ' The pinned handle must be freed even when a caller forgets Dispose.
        Protected Overrides Sub Finalize()
            Dispose(False)
        End Sub
    End Class
End Namespace
