' Strongly typed access to My Project/Resources.resx, in the usual shape of a resource designer
' file. Keep the property list in step with the resx entries.

Namespace My.Resources

    ''' <summary>
    ''' Looks up the engine's embedded resources by name (compiled effects, shader source, native
    ''' library), all byte arrays.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>
        ''' The cached ResourceManager instance used by this module.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ValdeNor.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' Overrides the current thread's CurrentUICulture for lookups through this module.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property assimp() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("assimp", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property compute_shader_fillgrid() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("compute_shader_fillgrid", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_blur_h_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_blur_h_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_blur_v_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_blur_v_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_clear_quad_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_clear_quad_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_cloudpoints_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_cloudpoints_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_gbuffer_mesh_inst_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_gbuffer_mesh_inst_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_gbuffer_mesh_inst_depth_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_gbuffer_mesh_inst_depth_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_gbuffer_skin_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_gbuffer_skin_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_gbuffer_skin_depth_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_gbuffer_skin_depth_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_lines_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_lines_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_skybox_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_skybox_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_sprites_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_sprites_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_ssao_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_ssao_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_threshold_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_threshold_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property solrorix_tiled_lightning_compiled() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("solrorix_tiled_lightning_compiled", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property
    End Module
End Namespace
