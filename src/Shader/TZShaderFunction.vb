' Fills an effect's known global variables from engine state without code written for each
' variable, by matching variable names to methods here. Auto_Search walks the effect's globals
' once and keeps a delegate for each one whose name matches a parameterless method of this class;
' Auto_Send then calls those delegates in the same order. The methods read the shader, material
' and world matrix stored by Set_Need or the Set_ properties, plus camera, light engine, filter
' and viewport state from the manager. Those must therefore be in place before each Auto_Send.
Imports System.Runtime.CompilerServices

Imports ValdeNor.Manager
Imports ValdeNor.Texture

Namespace Shader
Friend Class TZShaderFunction
	Implements IDisposable

	''' <summary>
	''' Every bound method must have this shape, with no parameters and no result; a method with the
	''' same name but another signature does not bind.
	''' </summary>
	Delegate Sub Shader_function()

	''' <summary>
	''' Delegates kept in effect variable order. Auto_Search only appends, so a second search on the
	''' same instance adds every entry again, and each value is then sent twice per Auto_Send.
	''' </summary>
	Friend list_Function As List(Of Shader_function)
	Private Manager As TZManager
	Private mShader As TZShader
	Private mMaterial As TZMaterial
	''' <summary>
	''' World matrix that WORLD sends; Set_Need is what stores it.
	''' </summary>
	Private mWorld As Matrix
	Private mInc As Integer
	Private mName As String
	''' <summary>
	''' When False, variables with no matching method are skipped without writing a log line.
	''' </summary>
	Private mDebugSearch as boolean = true

	<MethodImpl(MethodImplOptions.AggressiveInlining)>
	Friend Sub New(Name As String, DebugSearch as boolean)
		Manager = TZManager.Instance
		list_Function = New List(Of Shader_function)
		mName = Name
		mDebugSearch = DebugSearch
	End Sub

	<MethodImpl(MethodImplOptions.AggressiveInlining)>
	Friend Sub Auto_Search(myEffect As SlimDX.Direct3D11.Effect)
		' Recherche automatique de toutes les variables connu dans le shader. A ne pas utiliser pendant la boucle principale.
		Dim del As [Delegate]

		For i As Integer = 0 To myEffect.Description.GlobalVariableCount - 1
			' The two False arguments make the name match case-sensitive and make a failed bind
			' return Nothing instead of throwing. Example: a global named WORLD binds to the WORLD
			' method below, while one named World, or one with no method here, yields Nothing.
			del = [Delegate].CreateDelegate(GetType(Shader_function), Me, myEffect.GetVariableByIndex(i).Description.Name, False, False)
			If del Is Nothing Then
				If mDebugSearch = True Then Manager.mLog.Write("SHADER: SEARCH: " & mName & ": Unknown variable: " & myEffect.GetVariableByIndex(i).Description.Name, eLogState.Information)
			Else
				list_Function.Add(DirectCast(del, Shader_function))
			End If
		Next
	End Sub

	<MethodImpl(MethodImplOptions.AggressiveInlining)>
	Friend Sub Auto_Send()
		' Envoi automatique vers le shader de toutes les variables connu dans le shader (prédéfinie).
		For mInc = 0 To list_Function.Count - 1
			' Each delegate reads the fields as they stand at call time, so values come from the
			' most recent Set_Need; the counter is the mInc field of this instance.
			Execute(list_Function(mInc))
		Next
	End Sub

	Private Sub Execute(fonction As Shader_function)
		fonction()
	End Sub

	Friend WriteOnly Property Set_Shader() As TZShader
		Set
			mShader = Value
		End Set
	End Property

	Friend WriteOnly Property Set_Material() As TZMaterial
		Set
			mMaterial = Value
		End Set
	End Property

	Friend WriteOnly Property Set_World() As Matrix
		Set
		End Set
	End Property

	<MethodImpl(MethodImplOptions.AggressiveInlining)>
	Friend Sub Set_Need(World As Matrix, Shader As TZShader, Material As TZMaterial)
		' Stores the inputs read by the material, texture, shader and WORLD methods; nothing is
		' sent until Auto_Send.
		mWorld = World
		mShader = Shader
		mMaterial = Material
	End Sub

	Private Sub TEXTURE_DIFFUSE()
		' Textures go through the TZTexture overload of TZShader.SendValue, so a Nothing or
		' unloaded material texture leaves the previous binding in place.
		mShader.SendValue("TEXTURE_DIFFUSE", mMaterial.Texture_Diffuse)
	End Sub

	Private Sub TEXTURE_HEIGHT()
		mShader.SendValue("TEXTURE_HEIGHT", mMaterial.Texture_Height)
	End Sub

	Private Sub TEXTURE_NORMAL()
		mShader.SendValue("TEXTURE_NORMAL", mMaterial.Texture_Normals)
	End Sub

	Private Sub TEXTURE_SPECULAR()
		mShader.SendValue("TEXTURE_SPECULAR", mMaterial.Texture_Specular)
	End Sub

	Private Sub TEXTURE_REFLECTION()
		mShader.SendValue("TEXTURE_REFLECTION", mMaterial.Texture_Reflection)
	End Sub

	Private Sub MATERIAL_NORMALMAP_ENABLE()
		' Material flags are sent through the Boolean scalar overload.
		mShader.SendValue("MATERIAL_NORMALMAP_ENABLE", mMaterial.Enable_NormalMap)
	End Sub

	Private Sub MATERIAL_SPECULAR_ENABLE()
		mShader.SendValue("MATERIAL_SPECULAR_ENABLE", mMaterial.Enable_Specular)
	End Sub

	Private Sub MATERIAL_REFLECTION_ENABLE()
		mShader.SendValue("MATERIAL_REFLECTION_ENABLE", mMaterial.Enable_Reflection)
	End Sub

	Private Sub MATERIAL_PARALLAX_ENABLE()
		mShader.SendValue("MATERIAL_PARALLAX_ENABLE", mMaterial.Enable_Parallax)
	End Sub

	Private Sub MATERIAL_SPECULARPOWER()
		mShader.SendValue("MATERIAL_SPECULARPOWER", mMaterial.Shininess)
	End Sub

	Private Sub MATERIAL_PARALLAX_STEP_MIN()
		mShader.SendValue("MATERIAL_PARALLAX_STEP_MIN", mMaterial.Parallax_Step_Min)
	End Sub

	Private Sub MATERIAL_PARALLAX_STEP_MAX()
		mShader.SendValue("MATERIAL_PARALLAX_STEP_MAX", mMaterial.Parallax_Step_Max)
	End Sub

	Private Sub MATERIAL_PARALLAX_SCALE()
		mShader.SendValue("MATERIAL_PARALLAX_SCALE", mMaterial.Parallax_Scale)
	End Sub

	Private Sub MATERIAL_REFLECTIVITY()
		mShader.SendValue("MATERIAL_REFLECTIVITY", mMaterial.Reflectivity)
	End Sub

	Private Sub COLOR_MAP()
		' The map is indexed by mCurrentWindowID, so the window that is current when Auto_Send
		' runs decides which map is sent.
		mShader.SendValue("COLOR_MAP", Manager.LightEngine.ColorMap(Manager.mEngine.mCurrentWindowID))
	End Sub

	Private Sub NORMAL_MAP()
		mShader.SendValue("NORMAL_MAP", Manager.LightEngine.NormalMap(Manager.mEngine.mCurrentWindowID))
	End Sub

	Private Sub DEPTH_MAP()
		mShader.SendValue("DEPTH_MAP", Manager.LightEngine.DepthMap(Manager.mEngine.mCurrentWindowID))
	End Sub

	Private Sub DEFERRED_MAP()
		mShader.SendValue("DEFERRED_MAP", Manager.LightEngine.DeferredMap(Manager.mEngine.mCurrentWindowID))
	End Sub

	Private Sub SAMPLER_DEFAULT()
		' Every sampler method writes slot 0; this one sends the engine's current filter, and the
		' others send fixed states from mStates.Filter.
		mShader.SendValue("SAMPLER_DEFAULT", 0, Manager.mEngine.mFilter_Current)
	End Sub

	Private Sub SAMPLER_POINT_WRAP()
		mShader.SendValue("SAMPLER_POINT_WRAP", 0, Manager.mStates.Filter.Filter_Point_Wrap())
	End Sub

	Private Sub SAMPLER_POINT_BORDER()
		mShader.SendValue("SAMPLER_POINT_BORDER", 0, Manager.mStates.Filter.Filter_Point_Border())
	End Sub

	Private Sub SAMPLER_POINT_CLAMP()
		mShader.SendValue("SAMPLER_POINT_CLAMP", 0, Manager.mStates.Filter.Filter_Point_Clamp())
	End Sub

	Private Sub SAMPLER_POINT_BORDER_WHITE()
		mShader.SendValue("SAMPLER_POINT_BORDER_WHITE", 0, Manager.mStates.Filter.Filter_Point_Border_White())
	End Sub

	Private Sub SAMPLER_LINEAR_BORDER_WHITE()
		mShader.SendValue("SAMPLER_LINEAR_BORDER_WHITE", 0, Manager.mStates.Filter.Filter_Bilinear_Border_White())
	End Sub

	Private Sub SAMPLER_POINT_MIRROR()
		mShader.SendValue("SAMPLER_POINT_MIRROR", 0, Manager.mStates.Filter.Filter_Point_Mirror())
	End Sub

	Private Sub SAMPLER_ANISOTROPICX16_WRAP()
		mShader.SendValue("SAMPLER_ANISOTROPICX16_WRAP", 0, Manager.mStates.Filter.Filter_AnisotropicX16_Wrap())
	End Sub

	Private Sub SAMPLER_ANISOTROPICX8_WRAP()
		mShader.SendValue("SAMPLER_ANISOTROPICX8_WRAP", 0, Manager.mStates.Filter.Filter_AnisotropicX8_Wrap())
	End Sub

	Private Sub SAMPLER_ANISOTROPICX4_WRAP()
		mShader.SendValue("SAMPLER_ANISOTROPICX4_WRAP", 0, Manager.mStates.Filter.Filter_AnisotropicX4_Wrap())
	End Sub

	Private Sub SAMPLER_ANISOTROPICX2_WRAP()
		mShader.SendValue("SAMPLER_ANISOTROPICX2_WRAP", 0, Manager.mStates.Filter.Filter_AnisotropicX2_Wrap())
	End Sub

	Private Sub SAMPLER_ANISOTROPICX1_WRAP()
		mShader.SendValue("SAMPLER_ANISOTROPICX1_WRAP", 0, Manager.mStates.Filter.Filter_AnisotropicX1_Wrap())
	End Sub

	Private Sub SAMPLER_BILINEAR_BORDER()
		mShader.SendValue("SAMPLER_BILINEAR_BORDER", 0, Manager.mStates.Filter.Filter_Bilinear_Border())
	End Sub

	Private Sub SAMPLER_BILINEAR_CLAMP()
		mShader.SendValue("SAMPLER_BILINEAR_CLAMP", 0, Manager.mStates.Filter.Filter_Bilinear_Clamp())
	End Sub

	Private Sub SAMPLER_BILINEAR_WRAP()
		mShader.SendValue("SAMPLER_BILINEAR_WRAP", 0, Manager.mStates.Filter.Filter_Bilinear_Wrap())
	End Sub

	Private Sub SAMPLER_BILINEAR_MIRROR()
		mShader.SendValue("SAMPLER_BILINEAR_MIRROR", 0, Manager.mStates.Filter.Filter_Bilinear_Mirror())
	End Sub

	Private Sub SAMPLER_TRILINEAR_WRAP()
		mShader.SendValue("SAMPLER_TRILINEAR_WRAP", 0, Manager.mStates.Filter.Filter_Trilinear_Wrap())
	End Sub

	Private Sub SAMPLER_TRILINEAR_BORDER()
		mShader.SendValue("SAMPLER_TRILINEAR_BORDER", 0, Manager.mStates.Filter.Filter_Trilinear_Border())
	End Sub

	Private Sub SAMPLER_TRILINEAR_CLAMP()
		mShader.SendValue("SAMPLER_TRILINEAR_CLAMP", 0, Manager.mStates.Filter.Filter_Trilinear_Clamp())
	End Sub

	Private Sub [VIEW]()
		mShader.SendValue("VIEW", Manager.mEngine.mCamera_Active.Matrix_View)
	End Sub

	Private Sub PROJECTION()
		mShader.SendValue("PROJECTION", Manager.mEngine.mCamera_Active.Matrix_Projection)
	End Sub

	Private Sub WORLD()
		mShader.SendValue("WORLD", mWorld)
	End Sub

	Private Sub IVIEWPROJ()
		' Inverses are computed again from the active camera on every send, and nothing is cached
		' between sends.
		mShader.SendValue("IVIEWPROJ", Matrix.Invert(Manager.mEngine.mCamera_Active.mVIEWPROJ))
	End Sub

	Private Sub IVIEW()
		mShader.SendValue("IVIEW", Matrix.Invert(Manager.mEngine.mCamera_Active.Matrix_View))
	End Sub

	Private Sub IPROJ()
		mShader.SendValue("IPROJ", Matrix.Invert(Manager.mEngine.mCamera_Active.Matrix_Projection))
	End Sub

	Private Sub DELTATIME()
		' CSng turns the engine's elapsed milliseconds into a Single for the scalar overload.
		mShader.SendValue("DELTATIME", CSng(Manager.mEngine.ElapsedMilliseconds))
	End Sub

	Private Sub CAMERA_POSITION()
		' Camera values come from whichever camera is active when the send runs.
		mShader.SendValue("CAMERA_POSITION", Manager.mEngine.mCamera_Active.mActor.Position)
	End Sub

	Private Sub CAMERA_DIRECTION()
		mShader.SendValue("CAMERA_DIRECTION", Manager.mEngine.mCamera_Active.mActor.Direction)
	End Sub

	Private Sub VIEWPORT_SIZE()
		mShader.SendValue("VIEWPORT_SIZE", Manager.mEngine.Viewport)
	End Sub

	Private Sub VIEWPORT_FACTOR()
		mShader.SendValue("VIEWPORT_FACTOR", Manager.mEngine.mViewportFactor)
	End Sub

	Private Sub CAMERA_FARPLANE()
		mShader.SendValue("CAMERA_FARPLANE", Manager.mEngine.mCamera_Active.ZFar)
	End Sub

	Private Sub CAMERA_NEARPLANE()
		mShader.SendValue("CAMERA_NEARPLANE", Manager.mEngine.mCamera_Active.ZNear)
	End Sub

#Region "IDisposable Support"
	''' <summary>
	''' Afterwards list_Function and Manager are Nothing, so Auto_Send and Auto_Search fail as soon
	''' as they touch either field.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If disposing Then
			list_Function.Clear()
			list_Function = Nothing
			Manager = Nothing
			mShader = Nothing
			mWorld = Nothing
			mMaterial = Nothing
		End If

	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
		Dispose(True)
	End Sub
#End Region

End Class
End Namespace
