' Computes screen-space ambient occlusion into a single-channel 32-bit float target using a
' three-pass post-render chain: the SSAO shader, then a horizontal blur, then a vertical blur. The
' constructor builds the chain and sets default parameters. Each frame, Process pushes the current
' parameters into whichever shaders are loaded and runs the chain, and Render draws the result.
' Both per-frame calls do nothing while Enable is False, and the result is read through Texture.
Imports ValdeNor.Manager

Namespace Graphics
    Friend Class TZSSAO
        Implements IDisposable

        ''' <summary>
        ''' Post-render chain that receives the three shaders and exposes the final result through
        ''' Texture.
        ''' </summary>
        Private PostR As TZPostRender
        Private Shader_SSAO As Shader.TZShader
        Private Shader_Blur_H As Shader.TZShader
        Private Shader_Blur_V As Shader.TZShader

        Private ReadOnly Manager As TZManager = TZManager.Instance()
        Private mTexture_Factor As Single = 1.0F

        ''' <summary>
        ''' Uniform names passed to SendValue; each must match the variable name in its shader for
        ''' the value to reach it.
        ''' </summary>
        Private Const msBLURFACTOR As String = "BlurFactor"
        Private Const msCOLORFACTOR As String = "ColorFactor"
        Private Const msRADIUS As String = "mRadius"
        Private Const msSCALE As String = "mScale"
        Private Const msINTENSITY As String = "mIntensity"
        Private Const msBIAS As String = "mBias"
        Private Const msDISTANCE As String = "mDistance"

        Friend Sub New()

            PostR = New TZPostRender(eTexFormat.R32_Float, mTexture_Factor)

            Shader_SSAO = Manager.mShaders.Get_SSAO()
            ' Defaults used until a caller changes them; like any later change, they reach the GPU
            ' only on the next Process.
            Radius = 0.025
            Scale = 0.5
            Bias = 0.3
            Intensity = 2
            Distance = 300
            Strength = 1.0F

            PostR.Add_Shader(Shader_SSAO, False)

            Shader_Blur_H = Manager.mShaders.Get_Blur_H()
            PostR.Add_Shader(Shader_Blur_H, True)

            Shader_Blur_V = Manager.mShaders.Get_Blur_V()
            PostR.Add_Shader(Shader_Blur_V, True)

            PostR.Filter(eFilter.Bilinear)
            ' Enabled from the start, so Process and Render work with no further setup.
            Enable = True

            Manager.ClassCollector.Add(Me)
        End Sub

        <Runtime.CompilerServices.MethodImplAttribute(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Sub Process()
            If Not Enable Then Exit Sub

            ' Parameters are resent on every call, so property changes take effect the next frame;
            ' a shader that is not Loaded gets no values, but the chain still runs.
            If Shader_Blur_H.Loaded Then
                ' The horizontal blur gets the X viewport factor and the vertical blur the Y one,
                ' while Strength goes to both as ColorFactor.
                Shader_Blur_H.SendValue(msBLURFACTOR, Manager.mEngine.mViewportFactor.X)
                Shader_Blur_H.SendValue(msCOLORFACTOR, mStrength)
            End If

            If Shader_Blur_V.Loaded Then
                Shader_Blur_V.SendValue(msBLURFACTOR, Manager.mEngine.mViewportFactor.Y)
                Shader_Blur_V.SendValue(msCOLORFACTOR, mStrength)
            End If

            If Shader_SSAO.Loaded Then
                Shader_SSAO.SendValue(msRADIUS, mRadius)
                Shader_SSAO.SendValue(msSCALE, mScale)
                Shader_SSAO.SendValue(msINTENSITY, mIntensity)
                Shader_SSAO.SendValue(msBIAS, mBias)
                Shader_SSAO.SendValue(msDISTANCE, mDistance)
            End If

            ' Runs only after every value above is sent, so this frame's parameters are the ones
            ' used.
            PostR.Process()
        End Sub

        Friend Sub Render()
            If Not Enable Then Exit Sub
            PostR.Render()
        End Sub


#Region " Properties  "
        Private mRadius As Single
        Private mScale As Single
        Private mIntensity As Single
        Private mBias As Single
        Private mDistance As Single
        Private mStrength As Single

        ''' <summary>
        ''' The occlusion result left by the last pass of the chain.
        ''' </summary>
        Friend ReadOnly Property Texture As Texture.TZTexture
            Get
                Return PostR.Texture
            End Get
        End Property


        Friend Property Enable As Boolean

        Friend Property Radius As Single
            Get
                Return mRadius
            End Get
            Set(value As Single)
                mRadius = value
            End Set
        End Property

        Friend Property Scale As Single
            Get
                Return mScale
            End Get
            Set(value As Single)
                mScale = value
            End Set
        End Property

        Friend Property Intensity As Single
            Get
                Return mIntensity
            End Get
            Set(value As Single)
                mIntensity = value
            End Set
        End Property

        Friend Property Strength As Single
            Get
                Return mStrength
            End Get
            Set(value As Single)
                mStrength = value
            End Set
        End Property

        Friend Property Bias As Single
            Get
                Return mBias
            End Get
            Set(value As Single)
                mBias = value
            End Set
        End Property

        Friend Property Distance As Single
            Get
                Return mDistance
            End Get
            Set(value As Single)
                mDistance = value
            End Set
        End Property
#End Region

#Region "IDisposable Support"

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Releases the chain and the SSAO shader and drops the references, so Process must not
            ' be called after disposal.
            If disposing Then
                PostR.Dispose()
                PostR = Nothing

                Shader_SSAO.Dispose()
                Shader_SSAO = Nothing
            End If

        End Sub

        ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ne changez pas ce code. Mettez le code de nettoyage ci-dessus dans Dispose(disposing As Boolean).
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
