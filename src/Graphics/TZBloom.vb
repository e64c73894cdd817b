Imports System.Drawing
Imports ValdeNor.Shader
Imports ValdeNor.Texture
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI


Namespace Graphics

    ''' <summary>
    ''' GFX: POST RENDER BLOOM EFFECT (2 PASS - HDR STYLE)
    ''' </summary>
    Public Class TZBloom
        Implements IDisposable

#Region "Private Variables"

        ''' <summary>
        ''' Post Render 
        ''' </summary>
        Private PostR As TZPostRender

        ''' <summary>
        ''' Post Render Effect de Threshold (Seuillage pour Extraction Composantes Brillantes)
        ''' </summary>
        Private Shader_Threshold As TZShader    'thresholds shader color

        Private Shader_DownSample As TZShader   'N.B.: abandonne conservons texture initiale grandeur ecran (fullscreen - pas reduce)
        Private Shader_UpSample As TZShader     'No more upsample / downsample process - same thing
        Private Shader_Combine As TZShader      'Combine shader final red at buffer stream layer destination post process

        ''' <summary>
        ''' Hash Distribution Guassian Blur Horizontale et Verticale pour Flou Luminance
        ''' </summary>
        Private Shader_Blur_H As TZShader
        Private Shader_Blur_V As TZShader

        Private ReadOnly Manager As ValdeNor.Manager.TZManager
        Private mStrength As Single             'intensity bloom effect
        ''' <summary>
        ''' This factor goes to TZPostRender and also scales both blur factors, so the two uses
        ''' change together.
        ''' </summary>
        Private mTexture_Factor As Single = 0.5 'multiplicateur reactivite reduction taille texture bloom

#End Region

#Region "Constants Hash Keys Shaders"
        Private Const msTHRESHOLD As String = "THRESHOLD"
        Private Const msBLURFACTOR As String = "BlurFactor"
        Private Const msCOLORFACTOR As String = "ColorFactor"
#End Region

#Region "Constructor"

        ''' <summary>
        ''' Créer un Nouvelle Temporary Render
        ''' </summary>
        Public Sub New()
            Manager = ValdeNor.Manager.TZManager.Instance

            PostR = New TZPostRender(eTexFormat.R8G8B8A8_UNorm, mTexture_Factor)

            'Definition Blend State 1 - Etat Normal - No Alpha Transparent Used - Blending True Operation
            PostR.AlphaBlend(True, eBlendOperation.Add, eBlendOption.One, eBlendOption.One)

            'configure des ressources des shaders globaux pour le script de bloom
            Shader_Threshold = Manager.mShaders.Get_Threshold
            Shader_Blur_H = Manager.mShaders.Get_Blur_H
            Shader_Blur_V = Manager.mShaders.Get_Blur_V

            ' Threshold runs first, then two horizontal/vertical blur rounds. The same shader
            ' objects appear twice, so both rounds use the values sent in Process.
            PostR.Add_Shader(Shader_Threshold, False)
            PostR.Add_Shader(Shader_Blur_H, True)
            PostR.Add_Shader(Shader_Blur_V, True)
            PostR.Add_Shader(Shader_Blur_H, True)
            PostR.Add_Shader(Shader_Blur_V, True)

            ' The strength is sent as ColorFactor to both blur shaders.
            mStrength = 1.8

            Manager.ClassCollector.Add(Me)
        End Sub

#End Region

#Region "Math Process"

        ''' <summary>
        ''' Traite le Processus HDR BLOOM
        ''' </summary>
        Public Sub Process()

            'maintenant boucle de processus hdr bloom

            'threshold
            If Shader_Threshold.Loaded = True Then
                ' Values go only to shaders that have loaded. An unloaded shader keeps whatever it
                ' held before.
                Shader_Threshold.SendValue(msTHRESHOLD, Me.ThresHold)
            End If

            'BLUR SHADER
            If Shader_Blur_H.Loaded = True Then
                ' BlurFactor is viewport factor × 6 × texture factor. An X factor of 0.001 with
                ' 0.5 gives 0.003. The vertical pass uses Y.
                Shader_Blur_H.SendValue(msBLURFACTOR, Manager.mEngine.mViewportFactor.X * 6.0F * mTexture_Factor)
                Shader_Blur_H.SendValue(msCOLORFACTOR, Me.mStrength)
            End If

            If Shader_Blur_V.Loaded = True Then
                Shader_Blur_V.SendValue(msBLURFACTOR, Manager.mEngine.mViewportFactor.Y * 6.0F * mTexture_Factor)
                Shader_Blur_V.SendValue(msCOLORFACTOR, Me.mStrength)
            End If

            ' All shader values must be sent before this call, which runs the chain.
            PostR.Process()
        End Sub

#End Region

#Region "Rendering"

        ''' <summary>
        ''' Lance le Rendu Final
        ''' </summary>
        Public Sub Render()
            PostR.Render()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Multiplicateur Vecteur COULLEUR VERS BLACK & WHITE
        ''' </summary>
        Public Property ThresHold As Single = 0.8F

#End Region

#Region "Interface IDisposable"
        ''' <summary>
        ''' Definis si le Bloom est Dispose
        ''' </summary>
        Private disposedValue As Boolean

        ''' <summary>
        ''' Dispose le Post Render Effect
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Only PostR is released. The shaders belong to Manager.mShaders.
                If PostR Is Nothing = False Then
                    PostR.Dispose()
                    PostR = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ce code a été ajouté par Visual Basic pour bien implémenter le modèle supprimable.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class

End Namespace
