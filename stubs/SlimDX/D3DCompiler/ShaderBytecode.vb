' Stand-in for SlimDX's renderer: "compiling" accepts any source and keeps its bytes as the bytecode; nothing is checked.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SlimDX.D3DCompiler
    Public Class ShaderBytecode
        Inherits ComObject

        Private ReadOnly mBytes As Byte()
        ''' <summary>The source text it was compiled from; Nothing for compiled bytes.</summary>
        Friend Source As String

        Private Sub New(bytes As Byte())
            mBytes = bytes
        End Sub

        ''' <summary>Takes the bytes from the stream's position to its end.</summary>
        Public Sub New(data As DataStream)
            mBytes = New Byte(CInt(data.Length - data.Position) - 1) {}
            data.Read(mBytes, 0, mBytes.Length)
        End Sub

        Public ReadOnly Property Data As DataStream
            Get
                Return New DataStream(mBytes, True, False)
            End Get
        End Property

        Public Shared Function Compile(source As String, profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags, defines As ShaderMacro(), include As Include, ByRef compilationErrors As String) As ShaderBytecode
            Return Compile(System.Text.Encoding.UTF8.GetBytes(source), profile, shaderFlags, effectFlags, defines, include, compilationErrors)
        End Function

        Public Shared Function Compile(source As Byte(), profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags, defines As ShaderMacro(), include As Include, ByRef compilationErrors As String) As ShaderBytecode
            compilationErrors = ""
            Return New ShaderBytecode(CType(source.Clone(), Byte())) With {.Source = System.Text.Encoding.UTF8.GetString(source)}
        End Function

        ''' <summary>
        ''' The entry point is dropped here, and Compile ignores the profile, flags, defines and
        ''' include, while the real D3DCompiler compiles just that entry point for that profile and
        ''' fails on invalid source.
        ''' </summary>
        Public Shared Function Compile(source As String, entryPoint As String, profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags, defines As ShaderMacro(), include As Include, ByRef compilationErrors As String) As ShaderBytecode
            Return Compile(source, profile, shaderFlags, effectFlags, defines, include, compilationErrors)
        End Function

        ''' <summary>An unreadable file fails as a compilation does.</summary>
        Public Shared Function CompileFromFile(fileName As String, profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags, defines As ShaderMacro(), include As Include, ByRef compilationErrors As String) As ShaderBytecode
            Dim source As Byte()
            Try
                source = File.ReadAllBytes(fileName)
            Catch ex As IOException
                Throw New CompilationException(ex.Message, ex)
            End Try
            Return Compile(source, profile, shaderFlags, effectFlags, defines, include, compilationErrors)
        End Function

        Public Shared Function CompileFromFile(fileName As String, entryPoint As String, profile As String, shaderFlags As ShaderFlags, effectFlags As EffectFlags, defines As ShaderMacro(), include As Include, ByRef compilationErrors As String) As ShaderBytecode
            Return CompileFromFile(fileName, profile, shaderFlags, effectFlags, defines, include, compilationErrors)
        End Function

        ''' <summary>Reads a DXBC blob (its size is in its header); other memory gives empty bytecode.</summary>
        Public Shared Function FromPointer(pointer As IntPtr) As ShaderBytecode
            Dim size As Integer = 0
            If Marshal.ReadInt32(pointer) = &H43425844 Then size = Marshal.ReadInt32(pointer, 24) ' "DXBC"
            Dim bytes(size - 1) As Byte
            Marshal.Copy(pointer, bytes, 0, size)
            Return New ShaderBytecode(bytes)
        End Function
    End Class

    ''' <summary>Input signature of a pass; the stand-in accepts any layout against it.</summary>
    Public Class ShaderSignature
        Inherits ComObject
    End Class

    <Flags>
    Public Enum ShaderFlags
        PackMatrixRowMajor = 8
        EnableStrictness = 2048
        OptimizationLevel3 = 32768
    End Enum

    <Flags>
    Public Enum EffectFlags
        None = 0
    End Enum

    Public Structure ShaderMacro
        Public Name, Value As String

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Structure

    Public Interface Include
    End Interface
End Namespace
