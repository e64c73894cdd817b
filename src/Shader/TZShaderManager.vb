' Keeps one process-wide registry of named TZShader objects, created lazily under a lock by
' Instance, and builds the engine's built-in shaders on demand. Shaders enter the registry only
' through Add, keyed by their Name, and leave through Remove, which disposes a loaded shader
' first, or RemoveOnly, which leaves disposal to the caller. The Get_ factory methods do not
' register what they build; each appends a number from Manager.mIndex.Get_Index() to a fixed
' prefix so repeated calls give distinct names. Dispose removes every registered shader and clears
' the singleton reference, so a later Instance call builds a fresh manager.
Namespace Shader

    Friend Class TZShaderManager
        Implements IDisposable

        Friend mShader_Current As TZShader
        Friend mGlobalShaderMaterial As Boolean
        Private ReadOnly Manager As Manager.TZManager = ValdeNor.Manager.TZManager.Instance()

        Private Shared _TZShaderManager As TZShaderManager
        Private Shared ReadOnly mylock As New Object

        ''' <summary>
        ''' The lock makes sure only one manager is built even when threads race on the first call;
        ''' the same object is returned until Dispose clears the reference.
        ''' </summary>
        Public Shared Function Instance() As TZShaderManager
            SyncLock mylock
                If _TZShaderManager Is Nothing Then
                    _TZShaderManager = New TZShaderManager
                End If
                Return _TZShaderManager
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns whether an instance has been created
        ''' </summary>
        Public Shared Function IsInstanced() As Boolean
            ' Unlike Instance, this never creates the manager.
            If (_TZShaderManager Is Nothing) Then
                Return False
            Else
                Return True
            End If
        End Function

        Private Sub New()
            ' The dictionary exists from construction, so registry calls work until Dispose sets
            ' it to Nothing.
            List_Shader = New Dictionary(Of String, TZShader)()
        End Sub

        Friend List_Shader As Dictionary(Of String, TZShader)
        ''' <summary>
        ''' Compile flags for row-major matrix packing, strict syntax and the highest optimization
        ''' level; adding distinct flag values combines them as Or would.
        ''' </summary>
        Friend myShaderFlag As SlimDX.D3DCompiler.ShaderFlags = SlimDX.D3DCompiler.ShaderFlags.PackMatrixRowMajor + SlimDX.D3DCompiler.ShaderFlags.EnableStrictness + SlimDX.D3DCompiler.ShaderFlags.OptimizationLevel3


        ''' <summary>
        '''  Add shader to the shader manager
        ''' </summary>
        Friend Sub Add(ByVal Shader As TZShader)
            ' A duplicate name is ignored without error: the first shader registered under that
            ' name keeps the key, and the new one stays unregistered.
            If Not List_Shader.ContainsKey(Shader.Name) Then
                List_Shader.Add(Shader.Name, Shader)
            End If
        End Sub

        ''' <summary>
        '''  Remove Shader from the shader manager
        ''' </summary>
        Friend Sub Remove(ByVal Name As String)
            ' A Nothing name, a disposed manager whose dictionary is Nothing, or an unknown name
            ' makes this a no-op.
            If Not ((Name = Nothing) OrElse (List_Shader Is Nothing)) AndAlso List_Shader.ContainsKey(Name) Then
                ' Only shaders marked loaded are disposed; unloaded ones are just dropped from the
                ' registry.
                If List_Shader(Name).mLoaded Then List_Shader(Name).Dispose()
                If List_Shader.ContainsKey(Name) Then List_Shader.Remove(Name)
            End If
        End Sub

        ''' <summary>
        ''' Unregisters without disposing, so the caller keeps ownership of the shader; an unknown
        ''' name leaves the dictionary unchanged.
        ''' </summary>
        Friend Sub RemoveOnly(ByVal Name As String)
            List_Shader.Remove(Name)
        End Sub

        ''' <summary>
        '''  Get Shader By Name
        ''' </summary>
        Friend Function GetShader(ByVal Name As String) As TZShader
            ' Returns Nothing for an unknown name instead of throwing, so callers must check the
            ' result.
            If Not List_Shader.ContainsKey(Name) Then
                Return Nothing
            Else
                Return List_Shader.Item(Name)
            End If
        End Function

        ''' <summary>
        '''  Get Shader By Index
        ''' </summary>
        Friend Function GetShader(ByVal Index As Integer) As TZShader
            ' Index is a position in the dictionary's key enumeration order, not a stable handle;
            ' removing entries can change which shader an index yields.
            Return List_Shader.Item(List_Shader.Keys(Index))
        End Function


#Region "System Shader"

        Friend Function Get_ClearQuad() As TZShader
            ' Each call draws a fresh index, so two calls give two differently numbered shaders;
            ' the result is not added to the registry, so GetShader finds it only after the caller
            ' passes it to Add.
            Dim myShader = New TZShader("compiledressource://solrorix_clear_quad_compiled", "solrorix_Clear_Quad_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_SSAO() As TZShader
            ' SSAO passes True as the third argument, as the blur and threshold shaders do; the
            ' other shaders in this region pass False.
            Dim myShader = New TZShader("compiledressource://solrorix_ssao_compiled", "solrorix_SSAO_" & Manager.mIndex.Get_Index(), True, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_Blur_H() As TZShader
            ' The blur shaders leave Technique unset, unlike the other shaders in this region.
            Return New TZShader("compiledressource://solrorix_blur_h_compiled", "solrorix_Blur_H_" & Manager.mIndex.Get_Index(), True, False)
        End Function

        Friend Function Get_Blur_V() As TZShader
            Return New TZShader("compiledressource://solrorix_blur_v_compiled", "solrorix_Blur_V_" & Manager.mIndex.Get_Index(), True, False)
        End Function

        Friend Function Get_Tiled_Lighting() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_tiled_lightning_compiled", "solrorix_Tiled_Lighting_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_CloudPoints() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_cloudpoints_compiled", "solrorix_CloudPoints_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_Lines() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_lines_compiled", "solrorix_Lines_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_Sprites() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_sprites_compiled", "solrorix_Sprites_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_GBuffer_Instancing() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_gbuffer_mesh_inst_compiled", "solrorix_Gbuffer_Instancing_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_GBuffer_Instancing_Depth() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_gbuffer_mesh_inst_depth_compiled", "solrorix_Gbuffer_Instancing_Depth_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_GBuffer_Skinned() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_gbuffer_skin_compiled", "solrorix_GBuffer_Skinned_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_GBuffer_Skinned_Depth() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_gbuffer_skin_depth_compiled", "solrorix_GBuffer_Skinned_Depth_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_Skybox() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_skybox_compiled", "solrorix_SkyBox_" & Manager.mIndex.Get_Index(), False, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

        Friend Function Get_Threshold() As TZShader
            Dim myShader = New TZShader("compiledressource://solrorix_threshold_compiled", "solrorix_Threshold_" & Manager.mIndex.Get_Index(), True, False)
            myShader.Technique = "Render"
            Return myShader
        End Function

#End Region

#Region "Compute Shader"

        Friend Function Get_Compute_FillGrid() As TZComputeShader
            Return New TZComputeShader("ressource://compute_shader_fillgrid", "solrorix_FillGrid_" & Manager.mIndex.Get_Index(), Nothing)
        End Function

#End Region

        ''' <summary>
        ''' Returns the number of Shader
        ''' </summary>       
        Friend ReadOnly Property Shader_Count As Integer
            Get
                ' Counts registered shaders only; shaders built by the factories and never added
                ' are not included.
                Return List_Shader.Count()
            End Get
        End Property

#Region "IDisposable Support"

        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Walking from the last index down means each removal leaves the positions still
                ' to be visited unchanged, and every loaded shader is disposed through Remove.
                Dim state = List_Shader.Count - 1
                For i = state To 0 Step -1
                    Dim myName = List_Shader.Keys(i)
                    Remove(myName)
                Next
                List_Shader.Clear()
                List_Shader = Nothing
            End If
            ' Cleared even when disposing is False, so the next Instance call creates a new
            ' manager.
            _TZShaderManager = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
