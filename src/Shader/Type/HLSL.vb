' Builds a Direct3D 11 effect for a shader resource from the source chosen by the prefix of Path:
' embedded HLSL, inline HLSL text, precompiled bytecode on disk or embedded, or otherwise an HLSL
' file. Text sources are compiled with the fx_5_0 profile and the manager's shader flags. The
' bytecode then becomes an Effect on the engine device, and the outcome is reported through
' Loading_Success, Loading_Failed or Loading_Error. Save writes bytecode that the compiled
' prefixes can load back, and FileChanged waits for mOnUse to clear before disposing and reloading
' in place.
Namespace Shader.Type
Partial Friend Class HLSL
    Inherits Resource.IResource

#Region "DECLARATION"
    ''' <summary>
    ''' Created from mShaderBytecode in Load and left Nothing if no bytecode was produced. Dispose
    ''' frees and clears both.
    ''' </summary>
    Friend mEffect As SlimDX.Direct3D11.Effect
    Friend mShaderBytecode As SlimDX.D3DCompiler.ShaderBytecode
    ''' <summary>
    ''' Built by Auto_Search only when AutoSearch is set, and disposed together with the effect.
    ''' </summary>
    Friend Sender As Shader.TZShaderFunction
    Friend Parent As Shader.TZShader
    Friend AutoSearch As Boolean
    Private Manager As Manager.TZManager
    ''' <summary>
    ''' Passed to TZShaderFunction as its debug-search flag.
    ''' </summary>
    Friend mDebugSearh As Boolean = True
    ''' <summary>
    ''' While this is False, Load first runs Loading_Start and fetches the manager.
    ''' </summary>
    Private mOnReload As Boolean = False
    ''' <summary>
    ''' FileChanged polls this with a volatile read, and the reload waits as long as it is True.
    ''' </summary>
    Friend mOnUse As Boolean
#End Region

#Region "LOAD/SAVE"
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
    Friend Sub Load()
        If mOnReload = False Then
            ' If Loading_Start returns False, Load stops before reading any source.
            If Loading_Start() = False Then Exit Sub

            Manager = ValdeNor.Manager.TZManager.Instance()
        End If
        ' Starts as Nothing. VB compares Nothing as equal to "", so a clean compile that never
        ' sets Errors skips the error block below.
        Dim Errors As String = Nothing

        ' Only this prefix test lowers Path first. The other prefixes must match in lower case,
        ' and the name after any prefix but string:// is lower-cased before use.
        If Path.ToLower.StartsWith("ressource://") Then
            Dim newfile As String = Path.ToLower.Replace("ressource://", "")
            Dim shaderCode As String = TZGlobal.Resources.ReadFileFromResources(newfile)

            Try
                ' The compiler writes its diagnostics into Errors. The exception message is used
                ' only when the compiler left Errors empty.
                mShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.Compile(shaderCode, "fx_5_0", Manager.mShaders.myShaderFlag, SlimDX.D3DCompiler.EffectFlags.None, Nothing, Nothing, Errors)
            Catch err As SlimDX.CompilationException
                If Errors = "" Then Errors = err.Message
            End Try

        ElseIf Path.StartsWith("string://") Then
            Dim String_ As String = Path.Substring("string://".Length)
            Try
                Dim StringEncoded As Byte() = (New System.Text.UTF8Encoding).GetBytes(String_)
                mShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.Compile(StringEncoded, "fx_5_0", Manager.mShaders.myShaderFlag, SlimDX.D3DCompiler.EffectFlags.None, Nothing, Nothing, Errors)
            Catch err As SlimDX.CompilationException
                If Errors = "" Then Errors = err.Message
            End Try

        ElseIf Path.StartsWith("compiled://") Then
            Dim newfile As String = Path.ToLower.Replace("compiled://", "")
            mShaderBytecode = LoadCompiled(newfile, Errors)
        ElseIf Path.StartsWith("compiledressource://") Then
            Dim BytesArray As Byte() = TZGlobal.Resources.ReadFileFromResourcesByte(Path.ToLower.Replace("compiledressource://", ""))
            mShaderBytecode = LoadCompiledFromBytes(BytesArray, Errors)
        Else
            ' Only the plain-path branch checks that the file exists. A missing file goes to
            ' Loading_Error rather than Loading_Failed and skips effect creation.
            If Manager.mEngine.File_Exist(Path) Then
                Try
                    mShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.CompileFromFile(Path, "fx_5_0", Manager.mShaders.myShaderFlag, SlimDX.D3DCompiler.EffectFlags.None, Nothing, Nothing, Errors)
                Catch err As SlimDX.CompilationException
                    If Errors = "" Then Errors = err.Message
                End Try
            Else
                Manager.mLog.Write("SHADER: LOAD: " & Path & " FAILED! File not found.", eLogState.Error)
                Loading_Error()
                Exit Sub
            End If
        End If
        If mShaderBytecode IsNot Nothing Then
            mEffect = New SlimDX.Direct3D11.Effect(Manager.mEngine.mDev, mShaderBytecode)
        End If
        ' Bytecode that comes with diagnostics is logged as a Warning, and loading goes on to
        ' success. No bytecode is logged as an Error. For example, a compile that returns bytecode
        ' plus warning text in Errors still ends in Loading_Success.
        If Errors <> "" OrElse mShaderBytecode Is Nothing Then
            Dim Message_State As eLogState
            If mShaderBytecode IsNot Nothing Then
                Message_State = eLogState.Warning
            Else
                Message_State = eLogState.Error
            End If
            Manager.mLog.Write("SHADER: '" & IO.Path.GetFileName(Path) & "' ERROR: " & Errors, Message_State)
            ' Loading_Failed is reached only when no effect was built.
            If mEffect Is Nothing Then
                Loading_Failed()
                Exit Sub
            End If
        End If
        ' Runs before Loading_Success, so Sender is already filled in when success is reported.
        If AutoSearch Then Auto_Search(mDebugSearh)
        Manager.mLog.Write("SHADER: LOAD: " & IO.Path.GetFileName(Path) & " Success! (GlobalVariableCount=" & mEffect.Description.GlobalVariableCount.ToString & " ConstantBufferCount=" & mEffect.Description.ConstantBufferCount.ToString & " InterfaceVariableCount=" & mEffect.Description.InterfaceVariableCount.ToString & " GroupCount=" & mEffect.Description.GroupCount.ToString & " TechniqueCount=" & mEffect.Description.TechniqueCount.ToString & ")", eLogState.Success)
        Loading_Success()
	End Sub
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
	Private Sub Auto_Search(ByVal DebugSearch As Boolean)
		Sender = New TZShaderFunction(System.IO.Path.GetFileName(Path), DebugSearch)
		Sender.Auto_Search(mEffect)
    End Sub
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
	Friend Sub Save(ByVal Filename As String)
        Dim File As New System.IO.FileStream(Filename, IO.FileMode.Create, System.IO.FileAccess.Write)
        mShaderBytecode.Data.CopyTo(File)
        File.Close()
        Manager.mLog.Write("SHADER : Saved shader '" & IO.Path.GetFileName(Filename) & "'", eLogState.Success)
    End Sub

	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
    Friend Function LoadCompiled(ByVal filename As String, ByRef Errors As String) As SlimDX.D3DCompiler.ShaderBytecode
        Try
            Dim BytesArray As Byte() = System.IO.File.ReadAllBytes(filename)
            Return LoadCompiledFromBytes(BytesArray, Errors)
        Catch ex As Exception
            Errors = ex.Message
            Return Nothing
        End Try
    End Function
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
    Friend Function LoadCompiledFromStream(ByVal data As System.IO.Stream, ByRef Errors As String) As SlimDX.D3DCompiler.ShaderBytecode
        Try
            Dim Stream As New System.IO.MemoryStream()
            data.CopyTo(Stream)
            Dim byteArray As Byte() = Stream.ToArray()
            Dim Result As SlimDX.D3DCompiler.ShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.FromPointer(Runtime.InteropServices.GCHandle.Alloc(byteArray, Runtime.InteropServices.GCHandleType.Pinned).AddrOfPinnedObject)
            Stream.Dispose()
            Return Result
        Catch ex As Exception
            Errors = ex.Message
            Return Nothing
        End Try
    End Function
	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
	Friend Function LoadCompiledFromBytes(ByVal BytesArray() As Byte, ByRef Errors As String) As SlimDX.D3DCompiler.ShaderBytecode
		If BytesArray Is Nothing Then
			Errors = "Byte array is null"
			Return Nothing
		End If
		Try
			Dim DataStream As New SlimDX.DataStream(BytesArray, True, False)
			Dim ShaderBytecode As New SlimDX.D3DCompiler.ShaderBytecode(DataStream)
			DataStream.Dispose()
			Return ShaderBytecode
		Catch ex As Exception
			Errors = ex.Message
			Return Nothing
		End Try
	End Function
#End Region

	''' <summary>
	''' Waits until mOnUse is cleared so the effect is not disposed while in use. The parent is
	''' marked unloaded until it is reset after the reload.
	''' </summary>
	Protected Friend Overrides Sub FileChanged()
        Do While Threading.Volatile.Read(mOnUse)
            Threading.Thread.Sleep(1)
        Loop
        ' mLoaded stays False from here until the effect has been rebuilt and the parent reset.
        Parent.mLoaded = False
        ' Sets Loaded to False and frees the bytecode, effect and Sender before Load creates new
        ' ones.
        Dispose(True)
        Load()
        Parent.Reset()
        Parent.mLoaded = True
    End Sub

#Region "DISPOSE"
    ''' <summary>
    ''' OnLoad is True for the whole teardown and is cleared at the end even when disposing is
    ''' False. Exceptions while freeing are shown in a message box instead of propagating, so OnLoad
    ''' is still reset.
    ''' </summary>
    Protected Friend Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            OnLoad = True
            Loaded = False
            Manager.mLog.Write("SHADER: UNLOAD: " & IO.Path.GetFileName(Path), eLogState.Destruction)
            Try
                If mShaderBytecode IsNot Nothing Then
                    mShaderBytecode.Dispose()
                End If
                mShaderBytecode = Nothing

                If mEffect IsNot Nothing Then
                    mEffect.Dispose()
                End If
                mEffect = Nothing

                ' Sender exists only after Auto_Search has run.
                If Sender IsNot Nothing Then
                    Sender.Dispose()
                    Sender = Nothing
                End If
            Catch ex As Exception
                MsgBox("Shader Error: " & ex.Message)
            End Try
        End If
        OnLoad = False
    End Sub
#End Region

End Class
End Namespace
