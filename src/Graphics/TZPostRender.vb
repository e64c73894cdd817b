' Renders a scene into an offscreen source target, then runs a chain of full-screen shaders over
' it and draws the result to the screen. Callers wrap scene drawing in Render_Begin and
' Render_End, and Render_End copies the source into the first of two scaled textures. Process then
' alternates between the two textures: each loaded shader draws a quad into one of them and can
' read the other as SOURCE_MAP. mFirst_Pass tracks which texture holds the latest result, and
' Render, Render_Combine and the Texture property all read that one. GPU targets are made lazily
' on first use and rebuilt whenever the engine viewport size changes.
Imports ValdeNor.Shader
Imports ValdeNor.Texture

Namespace Graphics
''' <summary>
''' TYDE class represent a Render to texture and postrender
''' Allow ShaderView and combine.
''' </summary>
Public Class TZPostRender
    Implements IDisposable

    Private ReadOnly Manager As ValdeNor.Manager.TZManager

    ''' <summary>
    ''' Full-viewport target that scene drawing between Render_Begin and Render_End goes into;
    ''' Render_End copies its texture into mTexture(0).
    ''' </summary>
    Private Rtt_Source As TZRenderToTexture
    Private Rtt_Texture_Source As TZTexture
    ''' <summary>
    ''' Two textures sized to the viewport times mTexture_Factor that shader passes alternate
    ''' between; Init replaces this preallocated array with the one returned by
    ''' Create_TextureTarget.
    ''' </summary>
    Friend mTexture() As TZTexture = New TZTexture(1) {}
    ''' <summary>
    ''' Render targets over mTexture(0) and mTexture(1), kept index for index with them and rebuilt
    ''' together on resize.
    ''' </summary>
    Private mRt() As TZRenderToTexture = New TZRenderToTexture(1) {}

    Private mQuad As TZQuad

    ''' <summary>
    ''' Pairs a shader with whether it wants the texture opposite its target bound as SOURCE_MAP.
    ''' </summary>
    Private Structure Struct_Shader
        Dim Shader As TZShader
        Dim WithSource As Boolean
        Public Sub New(Shader As TZShader, WithSource As Boolean)
            Me.Shader = Shader
            Me.WithSource = WithSource
        End Sub
    End Structure
    Private mShader_List As List(Of Struct_Shader)
    ''' <summary>
    ''' k is the pass loop counter of Process, and mPassCount is the pass count returned by the
    ''' current shader's Begin.
    ''' </summary>
    Private k, mPassCount As Integer
    ''' <summary>
    ''' True when the next loaded shader draws into mRt(0); the latest result is read from
    ''' mTexture(1) when True and from mTexture(0) when False.
    ''' </summary>
    Private mFirst_Pass As Boolean
    Private mSprite As TZSprite

    ''' <summary>
    ''' Blend settings used by Render and Render_Combine; the defaults add source alpha over inverse
    ''' source alpha.
    ''' </summary>
    Private mBlendEnable As Boolean = True
    Private meBlendOp As eBlendOperation = eBlendOperation.Add
    Private meBlendSrc As eBlendOption = eBlendOption.SourceAlpha
    Private meBlendDest As eBlendOption = eBlendOption.InverseSourceAlpha

    Private mInited As Boolean = False
    ''' <summary>
    ''' Viewport size the source target was last built for; Render_Begin compares it to trigger
    ''' Resize_Source.
    ''' </summary>
    Private mCurrentViewport As Vector2
    ''' <summary>
    ''' Viewport size the two pass targets were last built for; Process compares it to trigger
    ''' Resize_Destination.
    ''' </summary>
    Private mCurrentViewport_Effect As Vector2
    Private mTextureFormat As eTexFormat
    ''' <summary>
    ''' Scale of the pass textures against the viewport, e.g. 0.5 on a 1920x1080 viewport gives
    ''' 960x540 textures.
    ''' </summary>
    Private mTexture_Factor As Single

    ''' <summary>
    ''' Only records settings; no GPU resource is made until the first Render_Begin or Process calls
    ''' Init.
    ''' </summary>
    Public Sub New(ByVal TextureFormat As eTexFormat, ByVal Texture_Factor As Single)
        Manager = ValdeNor.Manager.TZManager.Instance

        Manager.mLog.Write("NEW CLASS: POSTRENDER", eLogState.Creation)
        mShader_List = New List(Of Struct_Shader)()
        mTextureFormat = TextureFormat
        mSprite = New TZSprite(1)
        mTexture_Factor = Texture_Factor
        Manager.ClassCollector.Add(Me)
    End Sub
    ''' <summary>
    ''' Builds every target at the current viewport size: the source texture stays at full size,
    ''' while both pass textures use the scaled size and the format given to the constructor.
    ''' </summary>
    Private Sub Init()
        mInited = True
        mCurrentViewport.X = Manager.mEngine.Viewport_Width
        mCurrentViewport.Y = Manager.mEngine.Viewport_Height
        mCurrentViewport_Effect = mCurrentViewport
        Rtt_Texture_Source = Manager.mTextures.Create_TextureTarget(Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height, "PostRender_Source" & Manager.mIndex.Get_Index, eTexFormat.D32F_Lockable, True)
        Rtt_Source = New TZRenderToTexture(Rtt_Texture_Source)
        Rtt_Source.Device_Stencil = False
        mTexture = Manager.mTextures.Create_TextureTarget(Manager.mEngine.Viewport_Width * mTexture_Factor, Manager.mEngine.Viewport_Height * mTexture_Factor, "PostRender" & Manager.mIndex.Get_Index, mTextureFormat, 2, True)
        mRt(0) = New TZRenderToTexture(mTexture(0))
        mRt(0).Device_Stencil = False
        mRt(1) = New TZRenderToTexture(mTexture(1))
        mRt(1).Device_Stencil = False
        mQuad = New TZQuad()
        mSprite.Filter(eFilter.Bilinear)
        Manager.ClassCollector.Add(Me)
    End Sub
    ''' <summary>
    ''' Only the source side is resized here; the pass textures follow their own recorded size,
    ''' checked in Process.
    ''' </summary>
    Private Sub Resize_Source()
        mCurrentViewport.X = Manager.mEngine.Viewport_Width
        mCurrentViewport.Y = Manager.mEngine.Viewport_Height
        Rtt_Texture_Source.Texture.Resize(Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height)
        ' The target is rebuilt because it was made over the texture before the resize.
        Rtt_Source.Dispose()
        Manager.mLog.MuteOne()
        Rtt_Source = New TZRenderToTexture(Rtt_Texture_Source)
        Rtt_Source.Device_Stencil = False
    End Sub
    Private Sub Resize_Destination()
        mCurrentViewport_Effect.X = Manager.mEngine.Viewport_Width
        mCurrentViewport_Effect.Y = Manager.mEngine.Viewport_Height
        Dim i As Integer
        ' Each texture takes the scaled size, e.g. factor 0.5 halves both sides, and its render
        ' target is rebuilt over it as in Resize_Source.
        For i = 0 To mTexture.Count - 1
            mTexture(i).Texture.Resize(Manager.mEngine.Viewport_Width * mTexture_Factor, Manager.mEngine.Viewport_Height * mTexture_Factor)
            mRt(i).Dispose()
            Manager.mLog.MuteOne()
            mRt(i) = New TZRenderToTexture(mTexture(i))
            mRt(i).Device_Stencil = False
        Next
    End Sub

    ''' <summary>
    ''' Must be paired with Render_End, which ends the source target begun here.
    ''' </summary>
    Public Sub Render_Begin()
        If Not mInited Then Init()
        If mCurrentViewport <> New Vector2(Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height) Then Resize_Source()
        Rtt_Source.Render_Begin()
    End Sub
    ''' <summary>
    ''' Sets mFirst_Pass False, so without a later Process the Texture property and Render show this
    ''' plain copy in mTexture(0).
    ''' </summary>
    Public Sub Render_End()
        Rtt_Source.Render_End()
        mRt(0).Render_Begin()
        ' The sprite source rectangle comes from the light engine colour map of the current
        ' window, not from the source texture.
        mSprite.Draw(New Vector4(0, 0, Manager.LightEngine.ColorMap(Manager.mEngine.mCurrentWindowID).Width, Manager.LightEngine.ColorMap(Manager.mEngine.mCurrentWindowID).Height), Manager.mEngine.Viewport, Color.White)
        mSprite.Rendering(Rtt_Texture_Source)
        mRt(0).Render_End()
        mFirst_Pass = False
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Process()
        If Not mInited Then Init()
        If Manager.mEngine.CanRender = False Then Exit Sub
        If mCurrentViewport_Effect <> New Vector2(Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height) Then Resize_Destination()
        Manager.mStates.Blend_Disable()
        ' Each Process restarts the alternation at mRt(0).
        mFirst_Pass = True
        For Each v In mShader_List
            ' Unloaded shaders are skipped without toggling mFirst_Pass, so they do not change
            ' which texture holds the result.
            If Not v.Shader.Loaded Then Continue For
            ' Counting only loaded shaders, pass n draws into mRt(n mod 2).
            mRt(If(mFirst_Pass, 0, 1)).Render_Begin()
            v.Shader.InputLayout(Nothing)
            mPassCount = v.Shader.Begin()
            ' The quad has no object transform or material, so identity and the empty material are
            ' sent.
            ' Only a shader made with AutoSearch has a Sender.
            If v.Shader.HLSL.AutoSearch Then
                v.Shader.HLSL.Sender.Set_Need(Matrix.Identity, v.Shader, Manager.mTextures.Material_Empty)
                v.Shader.ApplyAuto()
            End If
            ' SOURCE_MAP is always the texture opposite the one being drawn into.
            If v.WithSource = True Then v.Shader.SendValue("SOURCE_MAP", mTexture(If(mFirst_Pass, 1, 0)))
            ' Every pass of the shader redraws the full-screen quad into the same target.
            For k = 0 To mPassCount - 1
                v.Shader.ApplyPass(k)
                mQuad.Render()
            Next
            v.Shader.Shader_End()
            ' Trace with two loaded shaders: the first draws into mRt(0), the second into mRt(1),
            ' and mFirst_Pass ends True, so the result is read from mTexture(1).
            mFirst_Pass = Not mFirst_Pass
        Next
        mRt(If(mFirst_Pass, 0, 1)).Render_End()
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render()
        If Manager.mEngine.CanRender = False Then Exit Sub
        mSprite.Draw(New Vector4(0, 0, mTexture(0).Width, mTexture(0).Height), Manager.mEngine.Viewport, Color.White)
        mSprite.AlphaBlend(mBlendEnable, meBlendOp, meBlendSrc, meBlendDest)
        mSprite.Rendering(mTexture(If(mFirst_Pass, 1, 0)), True, False, False, 0.0F)
    End Sub
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Public Sub Render_Combine(ByVal Texture As TZTexture)
        mSprite.AlphaBlend(mBlendEnable, meBlendOp, meBlendSrc, meBlendDest)
        mSprite.Draw(New Vector4(0, 0, Texture.Width, Texture.Height), Manager.mEngine.Viewport, Color.White)
        mSprite.Rendering(Texture, True, False, False, 0.0F)

        mSprite.Draw(New Vector4(0, 0, mTexture(0).Width, mTexture(0).Height), Manager.mEngine.Viewport, Color.White)
        mSprite.Rendering(mTexture(If(mFirst_Pass, 1, 0)), True, False, False, 0.0F)
    End Sub

    ''' <summary>
    ''' Stored only; it takes effect on the next Render or Render_Combine.
    ''' </summary>
    Public Sub AlphaBlend(ByVal Enable As Boolean, ByVal Op As eBlendOperation, ByVal Source As eBlendOption, ByVal Destination As eBlendOption)
        mBlendEnable = Enable
        meBlendOp = Op
        meBlendSrc = Source
        meBlendDest = Destination
    End Sub
    ''' <summary>
    ''' Appends to the end of the chain, so order of calls is order of passes, and the same shader
    ''' added twice runs twice; Dispose later disposes it, so its lifetime passes to this instance.
    ''' </summary>
    Public Sub Add_Shader(ByVal Shader As TZShader, ByVal WithSource As Boolean)
        mShader_List.Add(New Struct_Shader(Shader, WithSource))
    End Sub
    ''' <summary>
    ''' Same index rule as Render, so reading this after Render_End and before any Process gives the
    ''' plain source copy.
    ''' </summary>
    Public ReadOnly Property Texture As TZTexture
        Get
            Return mTexture(If(mFirst_Pass, 1, 0))
        End Get
    End Property
    Public Sub Filter(ByVal TextureFilter As eFilter)
        mSprite.Filter(TextureFilter)
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Resources are released only after Init has run; before that it returns without disposing the
    ''' sprite or the added shaders. Each render target is disposed before the texture it was made
    ''' over.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposing Then Exit Sub
        If Not mInited Then Exit Sub
        If mQuad IsNot Nothing Then
            mQuad.Dispose()
            mQuad = Nothing
        End If
        If mSprite IsNot Nothing Then
            mSprite.Dispose()
            mSprite = Nothing
        End If
        If Rtt_Source IsNot Nothing Then
            Rtt_Source.Dispose()
            Rtt_Source = Nothing
        End If
        If Rtt_Texture_Source IsNot Nothing Then
            Rtt_Texture_Source.Dispose()
            Rtt_Texture_Source = Nothing
        End If
        Dim i As Integer
        For i = 0 To mRt.Length - 1
            If mRt(i) IsNot Nothing Then
                mRt(i).Dispose()
                mRt(i) = Nothing
            End If
        Next
        For i = 0 To mTexture.Length - 1
            If mTexture(i) IsNot Nothing Then
                mTexture(i).Dispose()
                mTexture(i) = Nothing
            End If
        Next
        If mShader_List IsNot Nothing Then
            For i = 0 To mShader_List.Count - 1
                If mShader_List(i).Shader IsNot Nothing Then
                    mShader_List(i).Shader.Dispose()
                    ' Resets the entry to its default value once its shader is disposed.
                    mShader_List(i) = Nothing
                End If
            Next
            mShader_List.Clear()
            mShader_List = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Mettez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
    End Sub
#End Region

End Class
End Namespace
