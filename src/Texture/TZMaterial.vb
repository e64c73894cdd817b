Namespace Texture
    ''' <summary>
    ''' Material of a submesh: colours, switches, numbers and seven texture slots. A structure, so
    ''' every assignment copies it; change a copy and write it back. The numbers the shaders read
    ''' live in mMaterial_Value (the "MatBuffer" constant buffer), which every setter keeps in step.
    ''' </summary>
    Public Structure TZMaterial

        ''' <summary>
        ''' Layout of the shaders' MatBuffer: the members in the order of the MATERIAL_ names in
        ''' TZGlobal.ShaderSemantics, booleans as 4-byte integers, padded to 64 bytes.
        ''' </summary>
        <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
        Friend Structure Struct_MaterialValue
            ''' <summary>
            ''' The order of these fields is the buffer layout the shaders read: four colour floats
            ''' take 16 bytes, the four switches 16, the two Singles 8, the two step counts 8,
            ''' Parallax_Scale 4 and the padding 12, so 64 in all. Inserting or reordering a field
            ''' shifts every offset after it.
            ''' </summary>
            Friend Diffuse_R, Diffuse_G, Diffuse_B, Diffuse_A As Single
            ''' <summary>
            ''' Switches are stored as 0 or 1 by the Enable_ setters, and the getters treat any
            ''' non-zero value as True.
            ''' </summary>
            Friend NormalMap_Enable As Integer
            Friend Parallax_Enable As Integer
            Friend Specular_Enable As Integer
            Friend Reflection_Enable As Integer
            Friend SpecularPower As Single
            Friend Reflectivity As Single
            ''' <summary>
            ''' The step counts are plain Integers. Nothing in this structure checks that Min is not
            ''' above Max.
            ''' </summary>
            Friend Parallax_Step_Min As Integer
            Friend Parallax_Step_Max As Integer
            Friend Parallax_Scale As Single
            ''' <summary>
            ''' The padding lifts the 52 bytes of data to 64. Direct3D 11 requires constant buffer
            ''' sizes to be a multiple of 16 bytes.
            ''' </summary>
            Friend Padding_0, Padding_1, Padding_2 As Single

            ''' <summary>Byte size (64) of the constant buffer that receives this structure.</summary>
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(Struct_MaterialValue))
        End Structure

        ''' <summary>
        ''' The material's values live here and not in separate fields, so getters such as
        ''' Reflectivity read straight from the buffer copy. Copying a TZMaterial copies this nested
        ''' structure too.
        ''' </summary>
        Friend mMaterial_Value As Struct_MaterialValue
        ''' <summary>Key of this material's content (see Create_Guid); mGUID_Data is Nothing while it is not computed.</summary>
        Friend mGUID As Integer
        ''' <summary>
        ''' Setters only clear this string and do not recompute it. Until Create_Guid runs again,
        ''' mGUID keeps the number of the material's previous content.
        ''' </summary>
        Friend mGUID_Data As String

        ''' <summary>
        ''' These fields and those below are not part of mMaterial_Value. Specular colour, cull
        ''' mode, depth offset, detail tile, texture move and the textures reach the shaders' buffer
        ''' by no path in this structure; they only feed the key.
        ''' </summary>
        Private mColorDiffuse As Color
        Private mColorSpecular As Color
        Private mCullMode As eCullMode
        Private mName As String
        Private mDepth_Offset As Single
        Private mDetail_Tile As Single
        Private mTexture_Move As Vector2
        ''' <summary>
        ''' TZTexture is held by reference, so copies of a material share the same texture objects.
        ''' </summary>
        Private mTexture_Diffuse, mTexture_Specular, mTexture_Height, mTexture_Normals,
                mTexture_Reflection, mTexture_Detail, mTexture_Detail_Normal As TZTexture

        ''' <summary>Content key -> number; equal materials share one number (one batch key).</summary>
        Private Shared ReadOnly mGuids As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' Gives the material its key: materials with equal colours, switches, numbers and
        ''' textures get the same mGUID, and mGUID_Data ("Material_" and the number) as a name.
        ''' Without Force the key is only computed when absent; every setter clears it.
        ''' </summary>
        Public Sub Create_Guid(ByVal Force As Boolean)
            ' Without Force, a key that has not been cleared by a setter is reused as it stands.
            If mGUID_Data IsNot Nothing AndAlso Not Force Then Exit Sub
            ' Values are joined with "|" through their ToString forms, so Singles appear in the
            ' current culture's format. Textures enter by path only, so two distinct TZTexture
            ' objects with the same mPath give equal keys. Name is left out, so materials
            ' differing only in label share a number.
            Dim key As String = String.Join("|", mColorDiffuse.ToArgb, mColorSpecular.ToArgb, mCullMode,
                mMaterial_Value.NormalMap_Enable, mMaterial_Value.Parallax_Enable, mMaterial_Value.Specular_Enable,
                mMaterial_Value.Reflection_Enable, mMaterial_Value.SpecularPower, mMaterial_Value.Reflectivity,
                mMaterial_Value.Parallax_Step_Min, mMaterial_Value.Parallax_Step_Max, mMaterial_Value.Parallax_Scale,
                mDepth_Offset, mDetail_Tile, mTexture_Move.X, mTexture_Move.Y,
                TextureKey(mTexture_Diffuse), TextureKey(mTexture_Specular), TextureKey(mTexture_Height),
                TextureKey(mTexture_Normals), TextureKey(mTexture_Reflection), TextureKey(mTexture_Detail),
                TextureKey(mTexture_Detail_Normal))
            ' mGuids is shared by every material. The lookup and the add must happen as one step,
            ' so two threads cannot give one key two numbers.
            SyncLock mGuids
                ' TryGetValue writes straight into mGUID. On a miss it leaves the default 0, which
                ' is replaced just below.
                If Not mGuids.TryGetValue(key, mGUID) Then
                    ' Nothing in this structure removes entries, so Count + 1 is always unused.
                    ' The first distinct key gets 1, the second gets 2, and so on.
                    mGUID = mGuids.Count + 1
                    mGuids.Add(key, mGUID)
                End If
            End SyncLock
            ' For example, mGUID 3 gives the name "Material_3", and equal content always yields
            ' the same name.
            mGUID_Data = "Material_" & mGUID
        End Sub

        Private Shared Function TextureKey(ByVal Tex As TZTexture) As String
            ' An empty slot contributes an empty part to the key, so it still keeps its position
            ' among the seven texture parts.
            If Tex Is Nothing Then Return ""
            Return Tex.mPath
        End Function

#Region "Colours and names"
        Public Property ColorDiffuse As Color
            Get
                Return mColorDiffuse
            End Get
            Set(ByVal value As Color)
                mColorDiffuse = value
                ' Channels are scaled from byte to 0..1 for the shaders. For example, R = 128
                ' gives 128 / 255 ≈ 0.502, and 255 gives 1.0.
                mMaterial_Value.Diffuse_R = value.R / 255.0F
                mMaterial_Value.Diffuse_G = value.G / 255.0F
                mMaterial_Value.Diffuse_B = value.B / 255.0F
                mMaterial_Value.Diffuse_A = value.A / 255.0F
                ' Any change to key content clears mGUID_Data. The next Create_Guid(False) then
                ' recomputes the key instead of reusing the stale one.
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property ColorSpecular As Color
            Get
                Return mColorSpecular
            End Get
            Set(ByVal value As Color)
                ' The specular colour is kept only here for the key; no buffer field receives it.
                mColorSpecular = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property CullMode As eCullMode
            Get
                Return mCullMode
            End Get
            Set(ByVal value As eCullMode)
                mCullMode = value
                mGUID_Data = Nothing
            End Set
        End Property

        ''' <summary>Only a label: it is not part of the key.</summary>
        Public Property Name As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property
#End Region

#Region "Numbers"
        Public Property Reflectivity As Single
            Get
                ' The buffer is the only store for this value, so the getter and the shaders
                ' cannot disagree.
                Return mMaterial_Value.Reflectivity
            End Get
            Set(ByVal value As Single)
                mMaterial_Value.Reflectivity = value
                mGUID_Data = Nothing
            End Set
        End Property

        ''' <summary>Specular power 0..255; 255 marks an emissive material (no depth pass).</summary>
        Public Property Shininess As Single
            Get
                Return mMaterial_Value.SpecularPower
            End Get
            Set(ByVal value As Single)
                ' No clamp is applied, so values outside 0..255 are stored as given.
                mMaterial_Value.SpecularPower = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Parallax_Step_Min As Integer
            Get
                Return mMaterial_Value.Parallax_Step_Min
            End Get
            Set(ByVal value As Integer)
                mMaterial_Value.Parallax_Step_Min = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Parallax_Step_Max As Integer
            Get
                Return mMaterial_Value.Parallax_Step_Max
            End Get
            Set(ByVal value As Integer)
                mMaterial_Value.Parallax_Step_Max = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Parallax_Scale As Single
            Get
                Return mMaterial_Value.Parallax_Scale
            End Get
            Set(ByVal value As Single)
                mMaterial_Value.Parallax_Scale = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Depth_Offset As Single
            Get
                Return mDepth_Offset
            End Get
            Set(ByVal value As Single)
                mDepth_Offset = value
                mGUID_Data = Nothing
            End Set
        End Property

        ''' <summary>Tiling of the detail textures; 0 switches the detail pass off.</summary>
        Public Property Detail_Tile As Single
            Get
                Return mDetail_Tile
            End Get
            Set(ByVal value As Single)
                mDetail_Tile = value
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Texture_Move As Vector2
            Get
                Return mTexture_Move
            End Get
            Set(ByVal value As Vector2)
                mTexture_Move = value
                mGUID_Data = Nothing
            End Set
        End Property
#End Region

#Region "Switches"
        Public Property Enable_NormalMap As Boolean
            Get
                ' Reads the Integer switch back as a Boolean.
                Return mMaterial_Value.NormalMap_Enable <> 0
            End Get
            Set(ByVal value As Boolean)
                ' Stored as 1 or 0 because the buffer has no Boolean field.
                mMaterial_Value.NormalMap_Enable = If(value, 1, 0)
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Enable_Parallax As Boolean
            Get
                Return mMaterial_Value.Parallax_Enable <> 0
            End Get
            Set(ByVal value As Boolean)
                mMaterial_Value.Parallax_Enable = If(value, 1, 0)
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Enable_Specular As Boolean
            Get
                Return mMaterial_Value.Specular_Enable <> 0
            End Get
            Set(ByVal value As Boolean)
                mMaterial_Value.Specular_Enable = If(value, 1, 0)
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Enable_Reflection As Boolean
            Get
                Return mMaterial_Value.Reflection_Enable <> 0
            End Get
            Set(ByVal value As Boolean)
                mMaterial_Value.Reflection_Enable = If(value, 1, 0)
                mGUID_Data = Nothing
            End Set
        End Property

        ''' <summary>True when a detail texture is set and Detail_Tile is above 0.</summary>
        Public ReadOnly Property Enable_Detail As Boolean
            Get
                ' This value is computed on each read and stored nowhere. It only changes through
                ' its two inputs, which both clear the key.
                Return mTexture_Detail IsNot Nothing AndAlso mDetail_Tile > 0.0F
            End Get
        End Property
#End Region

#Region "Textures"
        ''' <summary>
        ''' Texture slot by type. A type without a slot gives Nothing and ignores a set.
        ''' </summary>
        Default Public Property Texture(ByVal TexType As eTextureType) As TZTexture
            Get
                ' There is no Case Else, so types outside these seven fall through to Return
                ' Nothing.
                Select Case TexType
                    Case eTextureType.Diffuse : Return mTexture_Diffuse
                    Case eTextureType.Specular : Return mTexture_Specular
                    Case eTextureType.Height : Return mTexture_Height
                    Case eTextureType.Normals : Return mTexture_Normals
                    Case eTextureType.Reflection : Return mTexture_Reflection
                    Case eTextureType.Detail : Return mTexture_Detail
                    Case eTextureType.Detail_Normal : Return mTexture_Detail_Normal
                End Select
                Return Nothing
            End Get
            Set(ByVal value As TZTexture)
                ' The same seven types as the getter. For any other type, no field changes.
                Select Case TexType
                    Case eTextureType.Diffuse : mTexture_Diffuse = value
                    Case eTextureType.Specular : mTexture_Specular = value
                    Case eTextureType.Height : mTexture_Height = value
                    Case eTextureType.Normals : mTexture_Normals = value
                    Case eTextureType.Reflection : mTexture_Reflection = value
                    Case eTextureType.Detail : mTexture_Detail = value
                    Case eTextureType.Detail_Normal : mTexture_Detail_Normal = value
                End Select
                ' The key is cleared even when TexType matches no slot and nothing changed, which
                ' only costs a recomputation.
                mGUID_Data = Nothing
            End Set
        End Property

        Public Property Texture_Diffuse As TZTexture
            Get
                Return mTexture_Diffuse
            End Get
            Set(ByVal value As TZTexture)
                ' Each texture setter goes through the indexer, so clearing the key happens in one
                ' place. The getters read the fields directly.
                Texture(eTextureType.Diffuse) = value
            End Set
        End Property

        Public Property Texture_Specular As TZTexture
            Get
                Return mTexture_Specular
            End Get
            Set(ByVal value As TZTexture)
                Texture(eTextureType.Specular) = value
            End Set
        End Property

        Public Property Texture_Height As TZTexture
            Get
                Return mTexture_Height
            End Get
            Set(ByVal value As TZTexture)
                Texture(eTextureType.Height) = value
            End Set
        End Property

        Public Property Texture_Normals As TZTexture
            Get
                Return mTexture_Normals
            End Get
            Set(ByVal value As TZTexture)
                Texture(eTextureType.Normals) = value
            End Set
        End Property

        Public Property Texture_Reflection As TZTexture
            Get
                Return mTexture_Reflection
            End Get
            Set(ByVal value As TZTexture)
                Texture(eTextureType.Reflection) = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only here. The detail slots can only be set through the indexer with
        ''' eTextureType.Detail or Detail_Normal.
        ''' </summary>
        Public ReadOnly Property Texture_Detail As TZTexture
            Get
                Return mTexture_Detail
            End Get
        End Property

        Public ReadOnly Property Texture_Detail_Normal As TZTexture
            Get
                Return mTexture_Detail_Normal
            End Get
        End Property
#End Region

    End Structure
End Namespace
