' A texture resource that builds a Direct3D 11 shader resource view according to a load type
' parsed from its Path, then records the texture's size and the reciprocal size in TextureFactor.
' Load runs between Loading_Start and Loading_Success. Dispose shares the Loaded and OnLoad flags
' with it to avoid releasing a view while it is being built. Resize rebuilds only render-target
' and unordered-access textures when the viewport changes. FileChanged disposes the texture and
' loads it again.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports ValdeNor.Texture.Tga
Imports Assimp
Imports System.IO

Namespace Texture.Type
Friend Class Texture
    Inherits Resource.IResource

    Friend ColorKey As Integer
    Friend mType As String
    ''' <summary>
    ''' Input for the Bitmap load type. Load spins until this is set, then clears it after upload.
    ''' </summary>
    Friend mbitmap As Bitmap
    ''' <summary>
    ''' Compressed bytes and their format name for the FromByte load type; cleared after upload.
    ''' </summary>
    Friend mData() As Byte
    Friend mDataFormat As String
    Friend mTexelData() As Texel
    Friend ShaderResource As ShaderResourceView
    Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance()
    Friend mLoadInfo As ImageLoadInformation
    ''' <summary>
    ''' Holds (1 / Width, 1 / Height, 1); a 256 x 128 texture gives (0.00390625, 0.0078125, 1).
    ''' </summary>
    Friend TextureFactor As Vector3
    Friend Width, Height As Integer

    'for resize
    Friend TextureType As eTextureLoadType
    Friend LoadArgument As TZGlobal.Textures.TextureLoadInfo

    ''' <summary>
    ''' Each load type selects a factory call. Afterwards, the created resource's runtime type
    ''' supplies Width and Height, and TextureFactor is computed from them. Load returns at once
    ''' when Loading_Start returns False.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Load(ByVal Arg As Object)

        If Loading_Start() = False Then Exit Sub

        LoadArgument = TZGlobal.Textures.TextureLoadInfo_From_String(Me.Path)

        ' Any path starting with "empty" forces a placeholder texture, whatever load type the
        ' string specified.
        If LoadArgument.Path.StartsWith("empty") Then LoadArgument.LoadType = eTextureLoadType.Empty
        Me.TextureType = LoadArgument.LoadType

        Select Case LoadArgument.LoadType
            Case eTextureLoadType.DepthStencilTexture
                Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.DepthStencil)
            Case eTextureLoadType.TextureTarget
                Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.RenderTarget Or BindFlags.ShaderResource)
            Case eTextureLoadType.None
                Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.ShaderResource)
            Case eTextureLoadType.UnorderedAccess
                Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.UnorderedAccess Or BindFlags.ShaderResource)
            Case eTextureLoadType.CubeTextureTarget
                Me.ShaderResource = Manager.mTextures.Create_CubeTexture(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.RenderTarget Or BindFlags.ShaderResource)
            Case eTextureLoadType.CubeTexture
                Me.ShaderResource = Manager.mTextures.Create_CubeTexture(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.ShaderResource)
            Case eTextureLoadType.Bitmap
                ' Blocks the calling thread until another thread assigns mbitmap.
                While Me.mbitmap Is Nothing
                End While
                Me.ShaderResource = Manager.mTextures.BitmapToTexture(Me.mbitmap)
                mbitmap = Nothing
            Case eTextureLoadType.Backbuffer
                Me.ShaderResource = New ShaderResourceView(Manager.mEngine.mDev, Manager.mEngine.mWindows(Manager.mEngine.CurrentTargetID).BackBuffer)
            Case eTextureLoadType.Internal
                Me.ShaderResource = Manager.mTextures.Create_From_Ressource(LoadArgument.Path)
            Case eTextureLoadType.Empty
                Me.ShaderResource = Manager.mTextures.Create_EmptyTexture(LoadArgument.Path)
            Case eTextureLoadType.FromFile
                ' A missing file still ends in a successful load with an "empty" placeholder. It
                ' returns before the size block, so Width, Height and TextureFactor keep their
                ' earlier values.
                If Manager.mEngine.File_Exist(LoadArgument.Path) = False Then
                    Manager.mLog.Write("TEXTURE: LOAD: " & LoadArgument.Path & " FAILED! File not found.", eLogState.Error)
                    Me.ShaderResource = Manager.mTextures.Create_EmptyTexture("empty")
                    Me.Loading_Success()
                    Exit Sub
                End If
                ' The extension test uses Contains, so any extension holding "tga" goes to the TGA
                ' loader.
                If IO.Path.GetExtension(LoadArgument.Path).ToLower().Contains("tga") = True Then
                    Me.ShaderResource = Manager.mTextures.Loadtga(LoadArgument.Path)
                Else
                    Dim loadInfo As ImageLoadInformation = Nothing
                    With loadInfo
                        .BindFlags = BindFlags.ShaderResource
                        .CpuAccessFlags = Nothing
                        .Usage = Nothing '<-- Texture, no usage needed
                        ' A format value of zero falls back to R8G8B8A8_UNorm; any nonzero format
                        ' is passed through.
                        If LoadArgument.Format Then
                            .Format = LoadArgument.Format
                        Else
                            .Format = Dxgi.Format.R8G8B8A8_UNorm
                        End If
                        .Width = LoadArgument.Width
                        .Height = LoadArgument.Height
                        .Depth = LoadArgument.Depth
                    End With
                    Me.ShaderResource = ShaderResourceView.FromFile(Manager.mEngine.mDev, LoadArgument.Path, loadInfo)
                    loadInfo = Nothing
                End If
            Case eTextureLoadType.FromTexel
                Me.ShaderResource = Manager.mTextures.TexelToTexture(Me.mTexelData, LoadArgument.Width, LoadArgument.Height)
                mTexelData = Nothing
            Case eTextureLoadType.FromByte
                Me.ShaderResource = Manager.mTextures.CompressedDataToTexture(Me.mData, Me.mDataFormat)
                mData = Nothing
        End Select

        Dim tex As SlimDX.Direct3D11.Resource = Me.ShaderResource.Resource
        Dim type As System.Type = tex.GetType()

        ' The dispatch goes by the runtime type name. An unrecognised type shows its name in a
        ' message box and leaves Width and Height as they were.
        Select Case type.Name
            Case "Texture2D"
                Dim desc As Texture2D = tex
                Me.Width = desc.Description.Width
                Me.Height = desc.Description.Height
                If desc.Description.ArraySize = 6 Then Me.TextureType = eTextureLoadType.CubeTexture
            Case "Texture3D"
                Dim desc As Texture3D = tex
                Me.Width = desc.Description.Width
                Me.Height = desc.Description.Height
            Case "Texture1D"
                Dim desc As Texture1D = tex
                Me.Width = desc.Description.Width
                Me.Height = 1
            Case Else
                MsgBox(type.Name)
        End Select

        Me.TextureFactor = New Vector3(1.0F / Me.Width, 1.0F / Me.Height, 1.0F)
        Manager.mLog.Write("TEXTURE: " & LoadArgument.Name & " LOAD: " & IO.Path.GetFileName(LoadArgument.Path) & " Success! (Width=" & Me.Width & " Height=" & Me.Height & ")", eLogState.Success)
        Me.Loading_Success()

    End Sub

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Friend Sub Resize(ByVal Vp_Width As Integer, ByVal Vp_Height As Integer)
        'check size
        If LoadArgument.Width <> Vp_Width OrElse LoadArgument.Height <> Vp_Height Then
            Select Case Me.TextureType
                Case eTextureLoadType.TextureTarget
                    If Me.ShaderResource IsNot Nothing Then
                        ' The underlying texture is released before its view, and both before the
                        ' replacement is created, so the old GPU memory is not held while the new
                        ' texture is allocated.
                        Me.ShaderResource.Resource.Dispose()
                        Me.ShaderResource.Dispose()
                    End If
                    LoadArgument.Width = Vp_Width
                    LoadArgument.Height = Vp_Height
                    Me.Width = LoadArgument.Width
                    Me.Height = LoadArgument.Height
                    Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.RenderTarget Or BindFlags.ShaderResource)
                Case eTextureLoadType.UnorderedAccess
                    If Me.ShaderResource IsNot Nothing Then
                        Me.ShaderResource.Resource.Dispose()
                        Me.ShaderResource.Dispose()
                    End If
                    LoadArgument.Width = Vp_Width
                    LoadArgument.Height = Vp_Height
                    Me.Width = LoadArgument.Width
                    Me.Height = LoadArgument.Height
                    Me.ShaderResource = Manager.mTextures.Create(LoadArgument.Width, LoadArgument.Height, LoadArgument.Format, BindFlags.UnorderedAccess Or BindFlags.ShaderResource)

            End Select

            Me.TextureFactor = New Vector3(1.0F / Me.Width, 1.0F / Me.Height, 1.0F)
            Manager.mLog.Write("TEXTURE: " & LoadArgument.Name & " RESIZE: " & IO.Path.GetFileName(LoadArgument.Path) & " Success! (Width=" & Me.Width & " Height=" & Me.Height & ")", eLogState.Success)
        End If
    End Sub

    Protected Friend Overrides Sub FileChanged()
        ' Disposing first clears Loaded, so the following Load can pass Loading_Start and rebuild
        ' from the current Path.
        Dispose(True)
        Load(Nothing)
    End Sub


    Protected Friend Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing = True Then
            ' Only a loaded texture is released. It busy-waits at most 100 iterations for a
            ' running load to finish, then sets OnLoad itself while releasing so a concurrent load
            ' sees the texture as busy.
            If Me.Loaded = False Then Exit Sub
            Dim waitCount As Integer
            While Me.OnLoad
                waitCount += 1
                If waitCount > 100 Then Exit While
            End While
            Me.OnLoad = True
            If ShaderResource IsNot Nothing Then
                Me.ShaderResource.Resource.Dispose()
                Me.ShaderResource.Dispose()
            End If
            Me.Loaded = False
            Me.OnLoad = False
        End If
    End Sub

End Class
End Namespace
