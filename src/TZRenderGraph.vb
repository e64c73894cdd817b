' Singleton that composes each window's frame on top of the light engine's output. A caller
' brackets work with Render_Begin(ID) and Render_End. Begin opens the light engine's final pass
' for that window, and Rendering draws the grid, cloud points, lines, optional scene sprites,
' text, sprites and windows. End closes the pass, optionally runs bloom, draws the window's final
' texture to the viewport with alpha blending, then renders text and sprites again. Init must run
' before Render_End or Dispose, because it creates the sprite and bloom objects.
#Region "IMPORTS"

Imports ValdeNor.Manager

#End Region

Public Class TZRenderGraph
 Implements IDisposable

#Region "FIELDS"
 'FIELDS
 Private Shared _Instance As TZRenderGraph
 ''' <summary>
 ''' Manager
 ''' </summary>
 Private Manager As TZManager
 Private mCurrentWindowID As Integer = -1
 Private mhasBegun As Boolean = False
 Private mSprite As Graphics.TZSprite
 Friend Bloom As Graphics.TZBloom
 Private mTextData_Color As Struct_TextData_Color
#End Region

#Region "CONSTRUCTORS"
 'CONSTRUCTORS
 Private Shared ReadOnly mylock As New Object
 ''' <summary>
 ''' The lock makes concurrent first calls build a single instance. After Dispose clears _Instance,
 ''' the next call builds a new one, which needs Init again.
 ''' </summary>
 Friend Shared Function Instance() As TZRenderGraph
  SyncLock mylock
   If _Instance Is Nothing Then
    _Instance = New TZRenderGraph
   End If
   Return _Instance
  End SyncLock
 End Function
 Friend Shared Function IsInstanced() As Boolean
  If (_Instance Is Nothing) Then Return False
  Return True
 End Function
 Private Sub New()
  Manager = TZManager.Instance
 End Sub
#End Region

#Region "INIT"
 'INIT___________________________________________________________________________________________
 Friend Sub Init()
  mSprite = New Graphics.TZSprite(1)
  mSprite.Filter(eFilter.Bilinear)
  With mTextData_Color
   .Data = TZGlobal.Colors.ColorString(Color.Yellow)
   .Label = TZGlobal.Colors.ColorString(Color.White)
   .Text_T = TZGlobal.Colors.ColorString(Color.FromArgb(255, 85, 85))
   .Text_Z = TZGlobal.Colors.ColorString(Color.FromArgb(212, 255, 42))
   .Text_U = TZGlobal.Colors.ColorString(Color.FromArgb(85, 153, 255))
   .Text_3D = TZGlobal.Colors.ColorString(Color.White)
   .Version = TZGlobal.Colors.ColorString(Color.Red)
   ' Alpha 180 and 215 out of 255 make the background about 71% opaque and the border about 84%
   ' opaque.
   .BackGround_Color = Color.FromArgb(180, 31, 31, 31)
   .Border_Color = Color.FromArgb(215, 16, 16, 16)
  End With
  Bloom = New Graphics.TZBloom
 End Sub
#End Region

#Region "Render Functions"
 Friend Sub Render_Begin(ID As Integer)
  ' A second Begin before End is ignored and keeps the first window ID. An End without a Begin
  ' likewise returns at once.
  If mhasBegun Then Exit Sub
  mhasBegun = True

  mCurrentWindowID = ID

  Manager.LightEngine.Render_Final_Begin(ID)
 End Sub
 Friend Sub Render_End()
  If (mhasBegun = False) Then Exit Sub
  Manager.LightEngine.Render_Final_End(mCurrentWindowID)
  mhasBegun = False

  If Bloom_Enable Then Bloom.Process()

  ' The Vector4 is 0, 0, width, height of this window's final texture, e.g. 0, 0, 1280, 720 for a
  ' 1280×720 texture. mCurrentWindowID still holds the ID given to Render_Begin.
  mSprite.Draw(New Vector4(0, 0, Manager.LightEngine.mWindows(mCurrentWindowID).Texture_Final.Width, Manager.LightEngine.mWindows(mCurrentWindowID).Texture_Final.Height), Manager.mEngine.Viewport, Color.White)
  ' Standard alpha blending: result = source·srcAlpha + destination·(1−srcAlpha), so a source
  ' alpha of 0.25 keeps 75% of what is already drawn.
  mSprite.AlphaBlend(True, eBlendOperation.Add, eBlendOption.SourceAlpha, eBlendOption.InverseSourceAlpha)
  mSprite.Rendering(Manager.LightEngine.mWindows(mCurrentWindowID).Texture_Final, True, False, False, 0)

  If Bloom_Enable Then Bloom.Render()

  Manager.mEngine.mText.RenderText(True, False)
  Manager.mSprites.Render()
 End Sub
#End Region

 Friend Property Bloom_Enable As Boolean

 Friend Sub Rendering(ID As Integer)
  Manager.mEngine.Grid_Render()
  Manager.mCloudPoints.Render()
  Manager.mLines.Render()
  ' AndAlso skips Current_Scene when the flag is off, and the Nothing check avoids calling
  ' Render_Sprite when no scene is set.
  If (Manager.mEngine.mRenderSceneSprite) AndAlso (Manager.mEngine.Current_Scene IsNot Nothing) Then Manager.mEngine.Current_Scene.Render_Sprite()
  Manager.mEngine.mText.RenderText()
  Manager.mSprites.Render()
  Manager.mWindows.Render()
 End Sub

#Region "IDisposable Support"
 'IDISPOSABLE__________________________________________________________________________________
 Protected Overridable Sub Dispose(ByVal disposing As Boolean)
  ' Only the disposing path releases anything; Dispose(False) leaves the resources and _Instance
  ' untouched.
  If disposing Then
   Bloom.Dispose()
   mSprite.Dispose()

   _Instance = Nothing
  End If
 End Sub
 Public Sub Dispose() Implements IDisposable.Dispose
  Dispose(True)
  GC.SuppressFinalize(Me)
 End Sub
#End Region

 Private Structure Struct_TextData_Color
  ''' <summary>
  ''' Color of Data
  ''' </summary>
  Friend Data As String
  ''' <summary>
  ''' Color of Label
  ''' </summary>
  Friend Label As String
  ''' <summary>
  ''' Text's Color
  ''' </summary>
  Friend Text_T As String
  ''' <summary>
  ''' Text's Color
  ''' </summary>
  Friend Text_Z As String
  ''' <summary>
  ''' Text's Color
  ''' </summary>
  Friend Text_U As String
  ''' <summary>
  ''' Text's Color
  ''' </summary>
  Friend Text_3D As String
  ''' <summary>
  ''' Color of version
  ''' </summary>
  Friend Version As String
  ''' <summary>
  ''' Background color
  ''' </summary>
  Friend BackGround_Color As Color
  ''' <summary>
  ''' Color of the border
  ''' </summary>
  Friend Border_Color As Color
 End Structure
End Class
