Namespace Texture
    ''' <summary>
    ''' Registry of the engine's texture handles by name, the default textures and material, and
    ''' the factory that turns sizes, bitmaps, TGA files and embedded model images into Direct3D
    ''' textures for Type.Texture.Load.
    ''' </summary>
    Public Class TZTextureManager
        Implements IDisposable

        Private Shared mInstance As TZTextureManager
        Private Shared ReadOnly mLock As New Object

        Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance
        Private ReadOnly mTextures As New Dictionary(Of String, TZTexture)

        Private mTexture_White As TZTexture
        Private mTexture_Normal As TZTexture
        Private mTexture_RedGreenBlue As TZTexture
        Private mTexture_Entities As TZTexture
        Private mMaterial_Empty As TZMaterial

        ''' <summary>Size in pixels of one icon of the entities atlas (one row, eEntitiesSource order).</summary>
        Private Const ENTITIES_ICON As Integer = 32

        Public Shared Function Instance() As TZTextureManager
            SyncLock mLock
                If mInstance Is Nothing Then mInstance = New TZTextureManager
                Return mInstance
            End SyncLock
        End Function

        Private Sub New()
        End Sub

#Region "Defaults"
        ''' <summary>
        ''' Creates the default textures (white, flat normal, red-green-blue, entities icons) and
        ''' the empty material, which uses them.
        ''' </summary>
        Public Sub Init()
            mTexture_White = New TZTexture("engine_texture_white", Solid(Color.White))
            mTexture_Normal = New TZTexture("engine_texture_normal", Solid(Color.FromArgb(255, 128, 128, 255)))
            mTexture_RedGreenBlue = New TZTexture("engine_texture_redgreenblue", Solid(Color.Red, Color.Lime, Color.Blue))
            mTexture_Entities = New TZTexture("engine_texture_entities", Entities_Atlas())

            mMaterial_Empty = New TZMaterial
            With mMaterial_Empty
                .ColorDiffuse = Color.White
                .ColorSpecular = Color.Gray
                .CullMode = eCullMode.Front
                .Shininess = 45
                .Depth_Offset = 10.0F
                .Parallax_Scale = 0.04F
                .Parallax_Step_Min = 8
                .Parallax_Step_Max = 100
                For Each t As eTextureType In [Enum].GetValues(GetType(eTextureType))
                    .Texture(t) = If(t = eTextureType.Normals, mTexture_Normal, mTexture_White)
                Next
                .Create_Guid(False)
                .Name = .mGUID_Data
            End With
        End Sub

        ''' <summary>A one-row bitmap with one pixel per colour.</summary>
        Private Shared Function Solid(ByVal ParamArray Colors() As Color) As Bitmap
            Dim bmp As New Bitmap(Colors.Length, 1, Imaging.PixelFormat.Format32bppArgb)
            For i As Integer = 0 To Colors.Length - 1
                bmp.SetPixel(i, 0, Colors(i))
            Next
            Return bmp
        End Function

        ''' <summary>
        ''' White icons on transparent ground, drawn tinted: point light (disc), directional light
        ''' (sun with rays), spot light (cone), camera (body and lens).
        ''' </summary>
        Private Shared Function Entities_Atlas() As Bitmap
            Const S As Integer = ENTITIES_ICON
            Dim bmp As New Bitmap(S * 4, S, Imaging.PixelFormat.Format32bppArgb)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp), p As New Pen(Color.White, 3)
                g.Clear(Color.Transparent)
                g.FillEllipse(Brushes.White, 6, 6, S - 12, S - 12)
                g.FillEllipse(Brushes.White, S + 10, 10, S - 20, S - 20)
                For a As Integer = 0 To 7
                    Dim r As Double = a * Math.PI / 4
                    g.DrawLine(p, CSng(S * 1.5 + Math.Cos(r) * 9), CSng(S / 2 + Math.Sin(r) * 9), CSng(S * 1.5 + Math.Cos(r) * 15), CSng(S / 2 + Math.Sin(r) * 15))
                Next
                g.FillPolygon(Brushes.White, {New Point(S * 2 + S \ 2, 3), New Point(S * 2 + 4, S - 4), New Point(S * 3 - 4, S - 4)})
                g.FillRectangle(Brushes.White, S * 3 + 3, 9, 18, 14)
                g.FillPolygon(Brushes.White, {New Point(S * 3 + 21, 16), New Point(S * 4 - 3, 9), New Point(S * 4 - 3, 23)})
            End Using
            Return bmp
        End Function

        Public ReadOnly Property Texture_White As TZTexture
            Get
                Return mTexture_White
            End Get
        End Property

        Public ReadOnly Property Texture_Normal As TZTexture
            Get
                Return mTexture_Normal
            End Get
        End Property

        Public ReadOnly Property Texture_RedGreenBlue As TZTexture
            Get
                Return mTexture_RedGreenBlue
            End Get
        End Property

        Public ReadOnly Property Texture_Entities As TZTexture
            Get
                Return mTexture_Entities
            End Get
        End Property

        ''' <summary>Source rectangle (X, Y, Width, Height in pixels) of an icon in Texture_Entities.</summary>
        Friend Function Entities_Source(ByVal Source As eEntitiesSource) As Vector4
            Return New Vector4(CInt(Source) * ENTITIES_ICON, 0, ENTITIES_ICON, ENTITIES_ICON)
        End Function

        ''' <summary>Default material: white colour, default textures in every slot.</summary>
        Public ReadOnly Property Material_Empty As TZMaterial
            Get
                Return mMaterial_Empty
            End Get
        End Property
#End Region

#Region "Registry"
        ''' <summary>
        ''' Registers a handle and returns its name, made unique with a "_n" suffix when the name
        ''' is taken (a clone has the name of its source).
        ''' </summary>
        Friend Function Add(ByVal Tex As TZTexture) As String
            SyncLock mTextures
                Dim name As String = Tex.Name
                Dim n As Integer = 1
                While mTextures.ContainsKey(name)
                    name = Tex.Name & "_" & n
                    n += 1
                End While
                mTextures.Add(name, Tex)
                Return name
            End SyncLock
        End Function

        ''' <summary>Unregisters a name without disposing its texture.</summary>
        Friend Sub RemoveOnly(ByVal Name As String)
            SyncLock mTextures
                mTextures.Remove(Name)
            End SyncLock
        End Sub
#End Region

#Region "Targets"
        ' Targets start loading at once whatever Load says: TZTiledLight reads its unordered-access
        ' texture's resource right after creating it.

        ''' <summary>A render target texture (internal path "texturetarget_" and the name).</summary>
        Public Function Create_TextureTarget(ByVal Width As Integer, ByVal Height As Integer, ByVal Name As String, ByVal Format As eTexFormat, ByVal Load As Boolean) As TZTexture
            Return New TZTexture(New TZGlobal.Textures.TextureLoadInfo("texturetarget_" & Name, Name, eTextureLoadType.TextureTarget, Width, Height, 0, Format), Nothing, True)
        End Function

        ''' <summary>Count render targets named Name_0, Name_1 ... so each has its own resource.</summary>
        Public Function Create_TextureTarget(ByVal Width As Integer, ByVal Height As Integer, ByVal Name As String, ByVal Format As eTexFormat, ByVal Count As Integer, ByVal Load As Boolean) As TZTexture()
            Dim result(Count - 1) As TZTexture
            For i As Integer = 0 To Count - 1
                result(i) = Create_TextureTarget(Width, Height, Name & "_" & i, Format, Load)
            Next
            Return result
        End Function

        ''' <summary>A texture for compute shaders to write (internal path "unorderedaccess_" and the name).</summary>
        Public Function Create_UnorderedAccess(ByVal Width As Integer, ByVal Height As Integer, ByVal Name As String, ByVal Format As eTexFormat, ByVal Load As Boolean) As TZTexture
            Return New TZTexture(New TZGlobal.Textures.TextureLoadInfo("unorderedaccess_" & Name, Name, eTextureLoadType.UnorderedAccess, Width, Height, 0, Format), Nothing, True)
        End Function
#End Region

#Region "Direct3D textures"
        Private Shared Function Description(ByVal Width As Integer, ByVal Height As Integer, ByVal Format As SlimDX.DXGI.Format, ByVal Bind As SlimDX.Direct3D11.BindFlags) As SlimDX.Direct3D11.Texture2DDescription
            Dim desc As New SlimDX.Direct3D11.Texture2DDescription
            With desc
                .Width = Math.Max(Width, 1)
                .Height = Math.Max(Height, 1)
                .MipLevels = 1
                .ArraySize = 1
                .Format = Format
                .SampleDescription = New SlimDX.DXGI.SampleDescription(1, 0)
                .Usage = SlimDX.Direct3D11.ResourceUsage.Default
                .BindFlags = Bind Or SlimDX.Direct3D11.BindFlags.ShaderResource
                .CpuAccessFlags = SlimDX.Direct3D11.CpuAccessFlags.None
                .OptionFlags = SlimDX.Direct3D11.ResourceOptionFlags.None
            End With
            Return desc
        End Function

        ''' <summary>A Texture2D with the given binding (always readable by shaders) and its view.</summary>
        Friend Function Create(ByVal Width As Integer, ByVal Height As Integer, ByVal Format As SlimDX.DXGI.Format, ByVal Bind As SlimDX.Direct3D11.BindFlags) As SlimDX.Direct3D11.ShaderResourceView
            Dim tex As New SlimDX.Direct3D11.Texture2D(Manager.mEngine.mDev, Description(Width, Height, Format, Bind))
            Return New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, tex)
        End Function

        ''' <summary>A six-face cube texture and its view.</summary>
        Friend Function Create_CubeTexture(ByVal Width As Integer, ByVal Height As Integer, ByVal Format As SlimDX.DXGI.Format, ByVal Bind As SlimDX.Direct3D11.BindFlags) As SlimDX.Direct3D11.ShaderResourceView
            Dim desc As SlimDX.Direct3D11.Texture2DDescription = Description(Width, Height, Format, Bind)
            desc.ArraySize = 6
            desc.OptionFlags = SlimDX.Direct3D11.ResourceOptionFlags.TextureCube
            Dim tex As New SlimDX.Direct3D11.Texture2D(Manager.mEngine.mDev, desc)
            Return New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, tex)
        End Function

        ''' <summary>An R8G8B8A8 texture filled with the given pixels (4 bytes R, G, B, A each, rows top down).</summary>
        Private Function PixelsToTexture(ByVal Rgba() As Byte, ByVal Width As Integer, ByVal Height As Integer) As SlimDX.Direct3D11.ShaderResourceView
            Dim tex As New SlimDX.Direct3D11.Texture2D(Manager.mEngine.mDev, Description(Width, Height, SlimDX.DXGI.Format.R8G8B8A8_UNorm, SlimDX.Direct3D11.BindFlags.ShaderResource))
            Using ds As New SlimDX.DataStream(Rgba.Length, True, True)
                ds.Write(Rgba, 0, Rgba.Length)
                ds.Position = 0
                Manager.mEngine.mImmediateContext.UpdateSubresource(New SlimDX.DataBox(Width * 4, Width * 4 * Height, ds), tex, 0)
            End Using
            Return New SlimDX.Direct3D11.ShaderResourceView(Manager.mEngine.mDev, tex)
        End Function

        ''' <summary>Uploads a bitmap's pixels; the bitmap stays the caller's.</summary>
        Friend Function BitmapToTexture(ByVal Bmp As Bitmap) As SlimDX.Direct3D11.ShaderResourceView
            Dim w As Integer = Bmp.Width, h As Integer = Bmp.Height
            Dim pixels(w * h * 4 - 1) As Byte
            Dim bmData As Imaging.BitmapData = Bmp.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(bmData.Scan0, pixels, 0, pixels.Length)
            Bmp.UnlockBits(bmData)
            ' Memory order of 32bpp ARGB is B, G, R, A: swap to R, G, B, A.
            For i As Integer = 0 To pixels.Length - 1 Step 4
                Dim b As Byte = pixels(i)
                pixels(i) = pixels(i + 2)
                pixels(i + 2) = b
            Next
            Return PixelsToTexture(pixels, w, h)
        End Function

        ''' <summary>
        ''' An image of My.Resources; the name is the path without any "scheme://", lower-cased.
        ''' A missing resource gives the empty texture.
        ''' </summary>
        Friend Function Create_From_Ressource(ByVal Path As String) As SlimDX.Direct3D11.ShaderResourceView
            Dim name As String = Path.ToLower
            If name.Contains("://") Then name = name.Substring(name.IndexOf("://") + 3)
            Dim img As Image = TZGlobal.Resources.ReadImageFromResourcesStream(name)
            If img Is Nothing Then Return Create_EmptyTexture(Path)
            Using bmp As New Bitmap(img)
                Return BitmapToTexture(bmp)
            End Using
        End Function

        ''' <summary>Placeholder for "empty" paths and missing files: one white pixel.</summary>
        Friend Function Create_EmptyTexture(ByVal Path As String) As SlimDX.Direct3D11.ShaderResourceView
            Return PixelsToTexture(New Byte() {255, 255, 255, 255}, 1, 1)
        End Function

        ''' <summary>Decodes a TGA file (Tga.TgaReader) and uploads it; an unreadable type gives the empty texture.</summary>
        Friend Function Loadtga(ByVal Path As String) As SlimDX.Direct3D11.ShaderResourceView
            Using bmp As Bitmap = Tga.TgaReader.Decode(IO.File.ReadAllBytes(Path))
                If bmp Is Nothing Then
                    Manager.mLog.Write("TEXTURE: TGA " & Path & " has no readable image.", eLogState.Error)
                    Return Create_EmptyTexture(Path)
                End If
                Return BitmapToTexture(bmp)
            End Using
        End Function

        ''' <summary>Uploads uncompressed embedded model pixels (rows top down).</summary>
        Friend Function TexelToTexture(ByVal Texels() As Assimp.Texel, ByVal Width As Integer, ByVal Height As Integer) As SlimDX.Direct3D11.ShaderResourceView
            Dim pixels(Width * Height * 4 - 1) As Byte
            For i As Integer = 0 To Width * Height - 1
                pixels(i * 4) = Texels(i).R
                pixels(i * 4 + 1) = Texels(i).G
                pixels(i * 4 + 2) = Texels(i).B
                pixels(i * 4 + 3) = Texels(i).A
            Next
            Return PixelsToTexture(pixels, Width, Height)
        End Function

        ''' <summary>Decodes an embedded compressed image: TGA by the format hint, others (png, jpg, bmp...) by System.Drawing.</summary>
        Friend Function CompressedDataToTexture(ByVal Data() As Byte, ByVal FormatHint As String) As SlimDX.Direct3D11.ShaderResourceView
            Dim bmp As Bitmap
            If FormatHint IsNot Nothing AndAlso FormatHint.ToLower.Contains("tga") Then
                bmp = Tga.TgaReader.Decode(Data)
                If bmp Is Nothing Then Return Create_EmptyTexture("empty")
            Else
                Using ms As New IO.MemoryStream(Data), img As Image = Image.FromStream(ms)
                    bmp = New Bitmap(img)
                End Using
            End If
            Using bmp
                Return BitmapToTexture(bmp)
            End Using
        End Function
#End Region

#Region "Model textures"
        ''' <summary>
        ''' Loads the material's texture of that type into Tex: a file relative to the model's
        ''' folder or an image embedded in the scene ("*n"). Without one (or when the engine's
        ''' Mesh_Load_Texture is off) an empty slot gets the white texture, or the flat normal
        ''' texture for Normals.
        ''' </summary>
        Friend Sub Load_Texture(ByVal Path As String, ByVal Scene As Assimp.Scene, ByVal Mat As Assimp.Material, ByVal TexType As eTextureType, ByRef Tex As TZTexture)
            Dim name As String = Nothing
            Dim file As String = Nothing
            If Manager.mEngine.Mesh_Load_Texture Then file = Get_Texture_Filename(Path, Mat, TexType, name, Scene)
            If String.IsNullOrEmpty(file) Then
                If Tex Is Nothing Then Tex = If(TexType = eTextureType.Normals, mTexture_Normal, mTexture_White)
            ElseIf file.StartsWith("*") Then
                Dim embedded As Assimp.EmbeddedTexture = Scene.Textures(CInt(file.Substring(1)))
                If embedded.IsCompressed Then
                    Tex = New TZTexture(name, embedded.CompressedData, embedded.CompressedFormatHint, 0, 0, True)
                Else
                    Tex = New TZTexture(name, embedded.NonCompressedData, embedded.Width, embedded.Height, True)
                End If
            Else
                Tex = New TZTexture(file, name)
            End If
        End Sub

        ''' <summary>
        ''' The file of the material's texture of that type (slot 0), made absolute against the
        ''' model's folder, or "*n" for an embedded image; Nothing without one. Name receives the
        ''' file name (model file name and "*n" for an embedded image). Detail types have no slot.
        ''' </summary>
        Friend Function Get_Texture_Filename(ByVal Path As String, ByVal Mat As Assimp.Material, ByVal TexType As eTextureType, ByRef Name As String, ByVal Scene As Assimp.Scene) As String
            Dim slot As Assimp.TextureSlot = Nothing
            If TexType > eTextureType.Reflection Then Return Nothing
            If Not Mat.GetMaterialTexture(CType(TexType, Assimp.TextureType), 0, slot) Then Return Nothing
            Dim file As String = slot.FilePath
            If String.IsNullOrEmpty(file) Then Return Nothing
            If file.StartsWith("*") Then
                Name = IO.Path.GetFileName(Path) & file
                Return file
            End If
            If Not IO.Path.IsPathRooted(file) AndAlso Not Path.Contains("://") Then
                file = IO.Path.Combine(IO.Path.GetDirectoryName(Path), file)
            End If
            Name = IO.Path.GetFileName(file)
            Return file
        End Function
#End Region

#Region "IDisposable Support"
        ''' <summary>Disposes the default textures and empties the registry.</summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                For Each t As TZTexture In {mTexture_White, mTexture_Normal, mTexture_RedGreenBlue, mTexture_Entities}
                    If t IsNot Nothing Then t.Dispose()
                Next
                mMaterial_Empty = Nothing
                SyncLock mTextures
                    mTextures.Clear()
                End SyncLock
                SyncLock mLock
                    mInstance = Nothing
                End SyncLock
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
