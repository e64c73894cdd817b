' Stand-in for SlimDX's Direct3D 11 renderer: an effect accepts any bytecode, has a one-pass technique for any
' name and a variable for any name; variables store what is set on them. An effect built from source lists as its
' global variables the names the source declares, found by a deliberately small reader of the
' source, not a compiler; compiled bytes declare none.
Imports SlimDX.D3DCompiler

Namespace SlimDX.Direct3D11
    Public Class Effect
        Inherits ComObject

        Private ReadOnly mVariables As New Dictionary(Of String, EffectVariable.Storage)
        Private ReadOnly mOrder As New List(Of String)
        Private ReadOnly mConstantBuffers As New Dictionary(Of String, EffectVariable.Storage)
        Private ReadOnly mTechniques As New Dictionary(Of String, EffectTechnique)

        Public Sub New(device As Device, data As ShaderBytecode)
            If data.Source Is Nothing Then Exit Sub
            For Each name In Declared(data.Source)
                If mVariables.ContainsKey(name) Then Continue For
                mVariables.Add(name, New EffectVariable.Storage With {.Name = name})
                mOrder.Add(name)
            Next
        End Sub

        ''' <summary>
        ''' The names of the global variables a source declares, in order: declarations at file level or in a
        ''' cbuffer/tbuffer, skipping comments, preprocessor lines, functions, structs, techniques, typedefs and
        ''' static variables. There is no preprocessing.
        ''' </summary>
        Private Shared Function Declared(source As String) As List(Of String)
            Dim list As New List(Of String)
            Dim code As String = Text.RegularExpressions.Regex.Replace(source, "//[^\n]*|/\*.*?\*/|^[ \t]*#[^\n]*", " ", Text.RegularExpressions.RegexOptions.Singleline Or Text.RegularExpressions.RegexOptions.Multiline)
            Dim statement As New System.Text.StringBuilder
            Dim angle, depth As Integer
            Dim i As Integer = 0
            While i < code.Length
                Dim c As Char = code(i)
                If c = "<"c Then angle += 1
                If c = ">"c AndAlso angle > 0 Then angle -= 1
                If c = "{"c AndAlso angle = 0 Then
                    Dim head As String = statement.ToString().Trim()
                    If Text.RegularExpressions.Regex.IsMatch(head, "^[ct]buffer\b") Then
                        statement.Clear() ' the buffer's declarations are globals
                    Else
                        ' a body, a state block or an initializer list is skipped whole
                        depth = 0
                        Do
                            If code(i) = "{"c Then depth += 1
                            If code(i) = "}"c Then depth -= 1
                            i += 1
                        Loop Until depth = 0 OrElse i = code.Length
                        i -= 1
                        If head.Contains("(") OrElse Text.RegularExpressions.Regex.IsMatch(head, "^(struct|class|interface|technique\w*|fxgroup)\b") Then statement.Clear()
                    End If
                ElseIf c = "}"c AndAlso angle = 0 Then
                    statement.Clear() ' the end of a cbuffer
                ElseIf c = ";"c AndAlso angle = 0 Then
                    AddDeclared(statement.ToString(), list)
                    statement.Clear()
                Else
                    statement.Append(c)
                End If
                i += 1
            End While
            Return list
        End Function

        ''' <summary>Adds the names one declaration statement declares: modifiers, a type, then names.</summary>
        Private Shared Sub AddDeclared(statement As String, list As List(Of String))
            Dim m = Text.RegularExpressions.Regex.Match(statement, "^\s*((?:(?:static|const|uniform|shared|extern|volatile|row_major|column_major|precise|groupshared|typedef)\s+)*)\w+(?:\s*<[^>]*>)?\s+(\w+)")
            If Not m.Success OrElse Text.RegularExpressions.Regex.IsMatch(m.Groups(1).Value, "static|typedef") Then Exit Sub
            list.Add(m.Groups(2).Value)
            ' further names after commas, once calls, annotations and strings are taken out
            Dim rest As String = Text.RegularExpressions.Regex.Replace(statement.Substring(m.Length), "\([^()]*\)|<[^<>]*>|""[^""]*""", "")
            For Each more As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(rest, ",\s*([A-Za-z_]\w*)")
                list.Add(more.Groups(1).Value)
            Next
        End Sub

        ''' <summary>Counts the declared global variables and the constant buffers asked for so far, and the one technique.</summary>
        Public ReadOnly Property Description As EffectDescription
            Get
                Return New EffectDescription With {.GlobalVariableCount = mOrder.Count, .ConstantBufferCount = mConstantBuffers.Count, .TechniqueCount = 1}
            End Get
        End Property

        ''' <summary>
        ''' Effects in Direct3D 11 give an invalid variable for a name the effect lacks, while this
        ''' stub adds the name. A name added here is not added to mOrder, so GlobalVariableCount and
        ''' GetVariableByIndex never see it.
        ''' </summary>
        Public Function GetVariableByName(name As String) As EffectVariable
            SyncLock mVariables
                If Not mVariables.ContainsKey(name) Then mVariables.Add(name, New EffectVariable.Storage With {.Name = name})
                Return New EffectVariable(mVariables(name))
            End SyncLock
        End Function

        Public Function GetVariableByIndex(index As Integer) As EffectVariable
            Return GetVariableByName(mOrder(index))
        End Function

        Public Function GetConstantBufferByName(name As String) As EffectConstantBuffer
            SyncLock mConstantBuffers
                If Not mConstantBuffers.ContainsKey(name) Then mConstantBuffers.Add(name, New EffectVariable.Storage With {.Name = name})
                Return New EffectConstantBuffer(mConstantBuffers(name))
            End SyncLock
        End Function

        Public Function GetTechniqueByName(name As String) As EffectTechnique
            SyncLock mTechniques
                If Not mTechniques.ContainsKey(name) Then mTechniques.Add(name, New EffectTechnique(name))
                Return mTechniques(name)
            End SyncLock
        End Function

        Public Function GetTechniqueByIndex(index As Integer) As EffectTechnique
            ' Real effects return the technique at that position with its declared name, while
            ' this stub builds a name from the index, so index 0 gives the technique named
            ' "Technique0".
            Return GetTechniqueByName("Technique" & index)
        End Function
    End Class

    Public Structure EffectDescription
        Public GlobalVariableCount, ConstantBufferCount, InterfaceVariableCount, GroupCount, TechniqueCount As Integer
    End Structure

    Public Class EffectTechnique
        Private ReadOnly mName As String
        Private ReadOnly mPass As New EffectPass()

        Friend Sub New(name As String)
            mName = name
        End Sub

        Public ReadOnly Property Description As EffectTechniqueDescription
            Get
                Return New EffectTechniqueDescription With {.Name = mName, .PassCount = 1}
            End Get
        End Property

        ''' <summary>
        ''' The index is ignored and the one pass is returned, while a real technique gives the pass
        ''' at that index or an invalid pass.
        ''' </summary>
        Public Function GetPassByIndex(index As Integer) As EffectPass
            Return mPass
        End Function
    End Class

    Public Structure EffectTechniqueDescription
        Public Name As String
        Public PassCount As Integer
    End Structure

    Public Class EffectPass
        Private ReadOnly mSignature As New ShaderSignature()

        Public ReadOnly Property Description As EffectPassDescription
            Get
                Return New EffectPassDescription With {.Signature = mSignature}
            End Get
        End Property

        ''' <summary>
        ''' This stub binds nothing, unlike Direct3D 11 effects, where Apply sets the pass's
        ''' shaders, states and variable values on the context.
        ''' </summary>
        Public Sub Apply(context As DeviceContext)
        End Sub
    End Class

    Public Structure EffectPassDescription
        Public Signature As ShaderSignature
    End Structure

    ''' <summary>A view on one named variable of an effect; every As... view shares its stored value.</summary>
    Public Class EffectVariable
        Friend Class Storage
            Friend Name As String
            Friend Value As Object
        End Class

        Friend ReadOnly mStorage As Storage

        Friend Sub New(storage As Storage)
            mStorage = storage
        End Sub

        Public ReadOnly Property Description As EffectVariableDescription
            Get
                Return New EffectVariableDescription With {.Name = mStorage.Name}
            End Get
        End Property

        Public Function AsScalar() As EffectScalarVariable
            Return New EffectScalarVariable(mStorage)
        End Function

        Public Function AsVector() As EffectVectorVariable
            Return New EffectVectorVariable(mStorage)
        End Function

        Public Function AsMatrix() As EffectMatrixVariable
            Return New EffectMatrixVariable(mStorage)
        End Function

        Public Function AsResource() As EffectResourceVariable
            Return New EffectResourceVariable(mStorage)
        End Function

        Public Function AsSampler() As EffectSamplerVariable
            Return New EffectSamplerVariable(mStorage)
        End Function

        Public Function AsUnorderedAccessView() As EffectUnorderedAccessViewVariable
            Return New EffectUnorderedAccessViewVariable(mStorage)
        End Function

        Public Function AsConstantBuffer() As EffectConstantBuffer
            Return New EffectConstantBuffer(mStorage)
        End Function
    End Class

    Public Structure EffectVariableDescription
        Public Name As String
    End Structure

    Public Class EffectScalarVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public Sub [Set](value As Integer)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Integer())
            mStorage.Value = value.Clone()
        End Sub

        Public Sub [Set](value As Single)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Single())
            mStorage.Value = value.Clone()
        End Sub

        Public Sub [Set](value As Boolean)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Boolean())
            mStorage.Value = value.Clone()
        End Sub
    End Class

    Public Class EffectVectorVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public Sub [Set](value As Color4)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Color4())
            mStorage.Value = value.Clone()
        End Sub

        Public Sub [Set](value As Vector2)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Vector3)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Vector4)
            mStorage.Value = value
        End Sub

        Public Sub [Set](value As Vector4())
            mStorage.Value = value.Clone()
        End Sub
    End Class

    Public Class EffectMatrixVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public Sub SetMatrix(value As Matrix)
            mStorage.Value = value
        End Sub

        Public Sub SetMatrixArray(values As Matrix())
            mStorage.Value = values.Clone()
        End Sub
    End Class

    Public Class EffectResourceVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public Sub SetResource(view As ShaderResourceView)
            mStorage.Value = view
        End Sub
    End Class

    Public Class EffectSamplerVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        ''' <summary>Stores the sampler of one element of a sampler array.</summary>
        Public Sub SetSamplerState(index As Integer, sampler As SamplerState)
            Dim samplers As SamplerState() = TryCast(mStorage.Value, SamplerState())
            If samplers Is Nothing OrElse samplers.Length <= index Then
                Array.Resize(samplers, index + 1)
                mStorage.Value = samplers
            End If
            samplers(index) = sampler
        End Sub
    End Class

    Public Class EffectUnorderedAccessViewVariable
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public Sub SetView(view As UnorderedAccessView)
            mStorage.Value = view
        End Sub
    End Class

    Public Class EffectConstantBuffer
        Inherits EffectVariable

        Friend Sub New(storage As Storage)
            MyBase.New(storage)
        End Sub

        Public WriteOnly Property ConstantBuffer As Buffer
            Set(value As Buffer)
                mStorage.Value = value
            End Set
        End Property
    End Class

    ''' <summary>A compute shader built from any bytecode.</summary>
    Public Class ComputeShader
        Inherits ComObject

        ''' <summary>
        ''' The device and bytecode are ignored here, while Direct3D 11 creates the shader from the
        ''' bytecode and fails on bytecode that is not a valid compute shader.
        ''' </summary>
        Public Sub New(device As Device, data As ShaderBytecode)
        End Sub
    End Class
End Namespace
