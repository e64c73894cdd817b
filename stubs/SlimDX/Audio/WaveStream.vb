' Stand-in for SlimDX's audio (Multimedia): WaveStream reads a RIFF WAV file; the stream is its sample data.
Imports System.IO
Imports System.Text

Namespace SlimDX.Multimedia

    ''' <summary>
    ''' The sample data of a WAV file, with the format read from its "fmt " chunk.
    ''' Position 0 is the first byte of the "data" chunk.
    ''' </summary>
    Public Class WaveStream
        Inherits Stream

        Private ReadOnly mSource As Stream
        Private ReadOnly mDataStart As Long
        Private ReadOnly mDataLength As Long
        Private mPosition As Long

        ''' <summary>
        ''' Opens a WAV file. A missing file throws FileNotFoundException.
        ''' </summary>
        Public Sub New(path As String)
            Me.New(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
        End Sub

        ''' <summary>
        ''' Reads a WAV file from a seekable stream, which this object then owns.
        ''' </summary>
        Public Sub New(source As Stream)
            mSource = source
            Dim reader As New BinaryReader(source, Encoding.ASCII)
            Try
                If ReadId(reader) <> "RIFF" Then Throw New InvalidDataException("Not a RIFF file.")
                reader.ReadInt32()
                If ReadId(reader) <> "WAVE" Then Throw New InvalidDataException("Not a WAVE file.")
                Do
                    If source.Length - source.Position < 8 Then Throw New InvalidDataException("WAVE file without format or data chunk.")
                    Dim id As String = ReadId(reader)
                    Dim size As Long = reader.ReadUInt32()
                    Dim chunkEnd As Long = source.Position + size + (size And 1)
                    If id = "fmt " Then
                        Format = New WaveFormat With {
                            .FormatTag = CType(reader.ReadInt16(), WaveFormatTag),
                            .Channels = reader.ReadInt16(),
                            .SamplesPerSecond = reader.ReadInt32(),
                            .AverageBytesPerSecond = reader.ReadInt32(),
                            .BlockAlignment = reader.ReadInt16(),
                            .BitsPerSample = reader.ReadInt16()}
                    ElseIf id = "data" Then
                        If Format Is Nothing Then Throw New InvalidDataException("WAVE data chunk before its format chunk.")
                        mDataStart = source.Position
                        mDataLength = Math.Min(size, source.Length - mDataStart)
                        Exit Do
                    End If
                    source.Position = chunkEnd
                Loop
            Catch ex As EndOfStreamException
                source.Dispose()
                Throw New InvalidDataException("Truncated WAVE file.", ex)
            Catch
                source.Dispose()
                Throw
            End Try
        End Sub

        Private Shared Function ReadId(reader As BinaryReader) As String
            Return Encoding.ASCII.GetString(reader.ReadBytes(4))
        End Function

        ''' <summary>
        ''' Format of the samples.
        ''' </summary>
        Public ReadOnly Property Format As WaveFormat

        ''' <summary>
        ''' Bytes of sample data.
        ''' </summary>
        Public Overrides ReadOnly Property Length As Long
            Get
                Return mDataLength
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return mPosition
            End Get
            Set(value As Long)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                mPosition = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Dim n As Integer = CInt(Math.Max(0, Math.Min(count, mDataLength - mPosition)))
            If n = 0 Then Return 0
            mSource.Position = mDataStart + mPosition
            n = mSource.Read(buffer, offset, n)
            mPosition += n
            Return n
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Select Case origin
                Case SeekOrigin.Begin : Position = offset
                Case SeekOrigin.Current : Position = mPosition + offset
                Case Else : Position = mDataLength + offset
            End Select
            Return mPosition
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then mSource.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
