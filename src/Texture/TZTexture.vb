Namespace Texture
    ''' <summary>
    ''' Handle around an engine texture. Every constructor registers the instance with the shared
    ''' TZManager, so each handle must be disposed to drop that entry.
    ''' </summary>
    Public Class TZTexture : Implements IDisposable

#Region "Texture Interface"

#Region "Debug"

        Friend mLoaded As Boolean = False
        Friend mOnLoad As Boolean = False

        Friend mQueryLoad As Boolean = False

        ''' <summary>
        ''' True only when Create has run, the inner texture exists, is not still loading, has a
        ''' shader resource and reports itself loaded. Any missing step gives False rather than an
        ''' error.
        ''' </summary>
        Public ReadOnly Property Loaded() As Boolean
            Get

                If mLoaded = False Then Return False
                If mOnLoad = True Then Return False

                If Texture Is Nothing Then Return False

                If Texture.OnLoad = True Then Return False
                If Texture.ShaderResource Is Nothing Then Return False

                If Texture.Loaded = True Then Return True


                Return False

            End Get
        End Property

        ''' <summary>
        ''' Reports the inner texture's loading state, not mOnLoad. Before a texture object exists
        ''' it is False.
        ''' </summary>
        Public ReadOnly Property OnLoad() As Boolean
            Get
                If (Texture Is Nothing) Then Return False

                Return Texture.OnLoad
            End Get

        End Property

#End Region

        Friend Texture As ValdeNor.Texture.Type.Texture
        Private m_Name As String
        Private mKey As String
        Friend myIndex As Integer

        Friend mybitmapRef As Drawing.Bitmap
        Friend myData As Byte()
        Friend myDataFormat As String
        Friend myTexelData() As Assimp.Texel

        Friend mPath As String

        Private ReadOnly Manager As ValdeNor.Manager.TZManager = ValdeNor.Manager.TZManager.Instance
        Private mLoadInfo As TZGlobal.Textures.TextureLoadInfo

#Region "Constructor"
        ''' <summary>
        ''' Manages an Texture
        ''' </summary>
        ''' <param name="Path">Path to file</param>
        ''' <param name="Name">Name of texture</param>
        ''' <remarks>Will load the texture now</remarks>
        Public Sub New(ByVal Path As String, ByVal Name As String)
            Me.New(New TZGlobal.Textures.TextureLoadInfo(Path, Name, eTextureLoadType.FromFile, 0, 0, 0, eTexFormat.Unknown), Nothing, True)
        End Sub
        ''' <summary>
        ''' Manages an Texture
        ''' </summary>
        ''' <param name="Path">Path to file</param>
        ''' <param name="Name">Name of texture</param>
        ''' <param name="format">Texture Format</param>
        ''' <remarks>Will load the texture now</remarks>
        Public Sub New(ByVal Path As String, ByVal Name As String, ByVal format As eTexFormat)
            Me.New(New TZGlobal.Textures.TextureLoadInfo(Path, Name, eTextureLoadType.FromFile, 0, 0, 0, format), Nothing, True)
        End Sub
        ''' <summary>
        ''' Manages an Texture
        ''' </summary>
        ''' <param name="Path">Path to file</param>
        ''' <param name="Name">Name of texture</param>
        ''' <param name="Load">True=Will load the texture now; false will load it at the first call on Load</param>
        Public Sub New(ByVal Path As String, ByVal Name As String, ByVal Load As Boolean)
            Me.New(New TZGlobal.Textures.TextureLoadInfo(Path, Name, eTextureLoadType.FromFile, 0, 0, 0, eTexFormat.Unknown), Nothing, Load)
        End Sub
        ''' <summary>
        ''' Manages an Texture from Bitmap
        ''' </summary>
        ''' <param name="LoadInfo">Load Information to save internaly</param>
        Friend Sub New(ByVal LoadInfo As TZGlobal.Textures.TextureLoadInfo, ByVal mybitmap As Bitmap, ByVal Load As Boolean)

            ' m_Name is provisional: the name returned by mTextures.Add replaces it, so Name can
            ' differ from LoadInfo.Name.
            m_Name = LoadInfo.Name
            mPath = TZGlobal.Textures.TextureLoadInfo_To_String(LoadInfo)
            ' Index, load info and path are set before Add, so the manager receives a filled-in
            ' handle.
            myIndex = Manager.mIndex.Get_Index
            mLoadInfo = LoadInfo

            m_Name = Manager.mTextures.Add(Me)
            mKey = m_Name
            ' The bitmap must be stored before Load, because Create passes mybitmapRef to the
            ' resource loader.
            mybitmapRef = mybitmap

            If Load = True Then Me.Load()
        End Sub
        ''' <summary>
        ''' Manages an Texture from Bitmap
        ''' </summary>
        ''' <param name="Name">Name of the Texture</param>
        ''' <param name="mybitmap">Bitmap</param>
        Friend Sub New(ByVal Name As String, ByVal mybitmap As Bitmap)
            Me.New(New TZGlobal.Textures.TextureLoadInfo("Bitmap", Name, eTextureLoadType.Bitmap, 0, 0, 0, eTexFormat.Unknown), mybitmap, True)
        End Sub
        ''' <summary>
        ''' Manages an Texture from Byte[]
        ''' </summary>
        ''' <param name="Name">Name of the Texture</param>
        ''' <param name="CompressedData">Byte[] to Load from</param>
        Friend Sub New(ByVal Name As String, ByVal CompressedData() As Byte, ByVal Compressedformat As String, ByVal Width As Integer, ByVal Height As Integer, ByVal Load As Boolean)


            m_Name = Name
            ' Embedded sources get the pseudo-path "Embeded\" plus the name, which is what Path
            ' and Filename then return.
            Dim LoadInfo As New TZGlobal.Textures.TextureLoadInfo("Embeded\" & Name, Name, eTextureLoadType.FromByte, Width, Height, 0, eTexFormat.Unknown)
            mPath = TZGlobal.Textures.TextureLoadInfo_To_String(LoadInfo)
            myIndex = Manager.mIndex.Get_Index
            mLoadInfo = LoadInfo
            m_Name = Manager.mTextures.Add(Me)
            mKey = m_Name
            Me.myData = CompressedData
            Me.myDataFormat = Compressedformat
            Me.mIsEmbeded = True

            ' Load runs last so myData, myDataFormat and mIsEmbeded are already set when Create
            ' passes them on.
            If Load = True Then Me.Load()
        End Sub
        ''' <summary>
        ''' Manages an Texture from Texel[]
        ''' </summary>
        ''' <param name="Name">Name of the Texture</param>
        ''' <param name="NonCompressedData">Texel[] to Load from</param>
        Friend Sub New(ByVal Name As String, ByVal NonCompressedData() As Assimp.Texel, ByVal Width As Integer, ByVal Height As Integer, ByVal Load As Boolean)

            m_Name = Name
            Dim LoadInfo As New TZGlobal.Textures.TextureLoadInfo("Embeded\" & Name, Name, eTextureLoadType.FromTexel, Width, Height, 0, eTexFormat.Unknown)
            mPath = TZGlobal.Textures.TextureLoadInfo_To_String(LoadInfo)
            myIndex = Manager.mIndex.Get_Index
            mLoadInfo = LoadInfo
            m_Name = Manager.mTextures.Add(Me)
            mKey = m_Name
            Me.myTexelData = NonCompressedData
            Me.mIsEmbeded = True

            ' Load runs after myTexelData is stored, since Create passes it to the resource
            ' loader.
            If Load = True Then Me.Load()
        End Sub
#End Region

#Region "Load"

        ''' <summary>
        ''' Loads the Texture
        ''' </summary>
        Public Sub Load()
            ' Repeated calls are ignored once loaded or while loading.
            If mLoaded = True Then Exit Sub
            If mOnLoad = True Then Exit Sub


            mLoaded = False
            mOnLoad = True
            ' mQueryLoad is set only here, so Create does nothing unless Load was called first.
            mQueryLoad = True
            Create()


        End Sub

        Private Sub Create()
            If mLoaded Then Exit Sub
            If Not mQueryLoad Then Exit Sub

            ' The flags switch to loaded before the resource call, so the resource call runs at
            ' most once per handle, whatever its outcome.
            mOnLoad = False
            mLoaded = True

            Manager.Resources.Load(TZGlobal.Textures.TextureLoadInfo_To_String(mLoadInfo), Texture, mybitmapRef, myData, myTexelData, myDataFormat)
        End Sub

#End Region

#Region "Clone"
        ''' <summary>
        ''' Clone this Texture (creates a new texture from the same path)
        ''' </summary>
        Public Function Clone() As TZTexture
            ' Uses the file constructor, so the copy always loads from Path as a file, loads at
            ' once and registers as a separate manager entry. Bitmap, byte or texel data is not
            ' carried over.
            Return New TZTexture(Path, Name)
        End Function
#End Region

#Region "Color Key"
        ''' <summary>
        ''' Color Key
        ''' </summary>
        Public Property ColorKey() As Drawing.Color
            Get
                ' Reads through the inner texture, so Texture must exist; before creation this
                ' throws NullReferenceException. The key is stored as a packed ARGB integer.
                Return Color.FromArgb(Texture.ColorKey)
            End Get
            Set(ByVal value As Drawing.Color)
                Texture.ColorKey = value.ToArgb
            End Set
        End Property

#End Region

#Region "Name"

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                ' Changes only this handle's name. Dispose removes the manager entry by the
                ' key it was registered under.
                m_Name = value
            End Set
        End Property

        Friend Sub Rename(ByVal NewName As String)
            m_Name = NewName

        End Sub
#End Region

#Region "Path/File"
        ''' <summary>
        ''' Path to the texture
        ''' </summary>
        Public ReadOnly Property Path() As String
            Get
                Return mLoadInfo.Path
            End Get
        End Property

        ''' <summary>
        ''' Filename only
        ''' </summary>
        Public ReadOnly Property Filename() As String
            Get
                ' Example: "textures\rock.png" gives "rock.png", and "Embeded\Rock" gives "Rock".
                Return IO.Path.GetFileName(mLoadInfo.Path)
            End Get
        End Property

#End Region


#Region "Texture Factor"
        Public ReadOnly Property TextureFactor() As Vector3
            Get
                ' Like ColorKey, this needs Texture to exist.
                Return Texture.TextureFactor
            End Get
        End Property

#End Region


#Region "Width/Height"

        Public ReadOnly Property Width() As Integer
            Get
                ' Returns 0 until Loaded is True, so the inner texture is not touched before then.
                If Not Loaded Then Return 0
                Return Texture.Width
            End Get
        End Property

        Public ReadOnly Property Height() As Integer
            Get
                If Not Loaded Then Return 0
                Return Texture.Height
            End Get
        End Property


#End Region

#End Region

#Region "IDisposable Support"

#Region "IsEmbeded"
        Private mIsEmbeded As Boolean

        Public ReadOnly Property IsEmbeded As Boolean
            Get
                Return mIsEmbeded
            End Get
        End Property
#End Region

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' There is no finalizer, so the disposing = False path does nothing.
            If disposing Then
                ' Dispose managed resources
                If Not IsNothing(Texture) Then
                    Texture.Release()
                    ' Cleared after Release so that a second Dispose does not release the texture
                    ' again.
                    Texture = Nothing
                End If

                ' The entry is removed by the key that Add returned.
                If Not Manager.mTextures Is Nothing Then
                    Manager.mTextures.RemoveOnly(mKey)
                End If
            End If

        End Sub

        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class
End Namespace
