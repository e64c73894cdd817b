Namespace Shader
''' <summary>
''' Compiles entry point "main" as cs_5_0 with row-major matrix packing.
''' </summary>
Friend Class TZComputeShader
    Implements IDisposable

#Region "DECLARATION"
    ''' <summary>
    ''' Taken from the TZManager singleton in the constructor, it supplies the device, the immediate
    ''' context and the log.
    ''' </summary>
    Private ReadOnly Manager As Manager.TZManager
    Private mComputeShader As SlimDX.Direct3D11.ComputeShader
    Friend Shader As SlimDX.Direct3D11.ComputeShaderWrapper
    ''' <summary>
    ''' Filled by the compile call with the compiler's messages; a non-empty value is shown and
    ''' logged in the constructor.
    ''' </summary>
    Private strError As String
    Private mShaderBytecode As SlimDX.D3DCompiler.ShaderBytecode
#End Region

    ''' <summary>
    ''' Each Hashtable entry becomes a macro, with key and value taken through ToString. Nothing
    ''' means no macros.
    ''' </summary>
    Friend Sub New(ByVal filename As String, ByVal Name As String, Optional ByVal Macro As Hashtable = Nothing)
        Manager = ValdeNor.Manager.TZManager.Instance()
        Dim ShaderMacroDic() As SlimDX.D3DCompiler.ShaderMacro = Nothing
        If Macro IsNot Nothing Then
            ' The array has one slot per Hashtable entry, so three entries give indexes 0 to 2.
            ReDim ShaderMacroDic(Macro.Count - 1)
            For i As Integer = 0 To Macro.Count - 1
                ShaderMacroDic(i) = New SlimDX.D3DCompiler.ShaderMacro(Macro.Keys(i).ToString, Macro(Macro.Keys(i).ToString).ToString)
            Next
        End If

        If filename.ToLower.StartsWith("ressource://") Then
            Dim shaderCode As String = TZGlobal.Resources.ReadFileFromResources(filename.ToLower.Replace("ressource://", ""))
            mShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.Compile(shaderCode, "main", "cs_5_0", SlimDX.D3DCompiler.ShaderFlags.PackMatrixRowMajor, SlimDX.D3DCompiler.EffectFlags.None, ShaderMacroDic, Nothing, strError)
        Else
            ' Without the prefix, filename is passed unchanged as a file path.
            mShaderBytecode = SlimDX.D3DCompiler.ShaderBytecode.CompileFromFile(filename, "main", "cs_5_0", SlimDX.D3DCompiler.ShaderFlags.PackMatrixRowMajor, SlimDX.D3DCompiler.EffectFlags.None, ShaderMacroDic, Nothing, strError)
        End If

        ' Compiler messages are shown and logged, but construction continues.
        If strError <> "" Then
            MsgBox(strError)
            Manager.mLog.Write("COMPUTE SHADER: " & strError, eLogState.Error)
        End If

        mComputeShader = New SlimDX.Direct3D11.ComputeShader(Manager.mEngine.mDev, mShaderBytecode)
        ' This is the immediate context's shared compute stage, not an object specific to this
        ' shader.
        Shader = Manager.mEngine.mImmediateContext.ComputeShader
    End Sub

	<Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
	Friend Sub Process(ByVal ThreadGroupCountX As Integer, ByVal ThreadGroupCountY As Integer, ByVal ThreadGroupCountZ As Integer)
		' Every call binds this shader to the shared compute stage before dispatching, so several
		' instances can take turns on one context; resources bound through Shader are left as they
		' are.
		Manager.mEngine.mImmediateContext.ComputeShader.Set(mComputeShader)
		' The group total is the product of the three counts, so 8, 8, 1 launches 64 groups.
		Manager.mEngine.mImmediateContext.Dispatch(ThreadGroupCountX, ThreadGroupCountY, ThreadGroupCountZ)
    End Sub

#Region "DISPOSE"
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Both objects are released only when disposing is True.
        If disposing Then
            mComputeShader.Dispose()
            mComputeShader = Nothing
            mShaderBytecode.Dispose()
            mShaderBytecode = Nothing
        End If
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Releases the objects, then stops the garbage collector from finalizing this instance.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
