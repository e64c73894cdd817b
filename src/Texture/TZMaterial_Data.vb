' Holds one material's settings as a value type: diffuse and specular colors, cull mode,
' reflectivity and shininess, feature switches, parallax and depth values, a texture movement
' vector, detail tiling, and seven texture slots that each have a file name and a name. Code
' inside the assembly fills the Friend fields directly. Outside callers see only read-only
' properties, which return those fields unchanged. The two parameterized properties at the end map
' an eTextureType value to the matching slot, so callers can loop over texture kinds instead of
' naming each property.
Namespace Texture
#Region "Material"

    ''' <summary>
    ''' Because this is a Structure, assigning or passing it copies every field. Editing the Friend
    ''' fields of a copy leaves the original untouched, and a holder of a copy does not see later
    ''' changes made to the source.
    ''' </summary>
    Public Structure TZMaterial_Data
        Friend mColorDiffuse As Color
        Friend mColorSpecular As Color
        Friend mCullMode As eCullMode

        ''' <summary>
        ''' If mName is never assigned it stays Nothing, because a new structure's String fields
        ''' start as Nothing rather than as empty text.
        ''' </summary>
        Friend mName As String

        Friend mReflectivity As Single
        Friend mShininess As Single

        ''' <summary>
        ''' Each switch is stored on its own, and nothing here ties a switch to its texture slot. A
        ''' flag can therefore be True while the matching filename is still Nothing.
        ''' </summary>
        Friend mEnable_NormalMap As Boolean
        Friend mEnable_Parallax As Boolean
        Friend mEnable_Specular As Boolean
        Friend mEnable_Reflection As Boolean
        Friend mEnable_Detail As Boolean
        Friend mEnable_Detail_Normal As Boolean

        ''' <summary>
        ''' The integer step bounds and the Single scale and offset are kept exactly as written.
        ''' This type does not require Min to be at most Max.
        ''' </summary>
        Friend mParallax_Step_Min As Integer
        Friend mParallax_Step_Max As Integer
        Friend mParallax_Scale As Single
        Friend mDepth_Offset As Single

        ''' <summary>
        ''' Vector2 is held by value, so the Texture_Move property hands back a copy. Changing the
        ''' movement means writing the Friend field itself.
        ''' </summary>
        Friend mTexture_Move As Vector2

        Friend mDetail_Tile As Single

        ''' <summary>
        ''' The filename slots here and the name slots below run in parallel, one of each for the
        ''' seven kinds. The two indexers at the end pick the same kind from each set.
        ''' </summary>
        Friend mTexture_Diffuse_Filename As String
        Friend mTexture_Normals_Filename As String
        Friend mTexture_Height_Filename As String
        Friend mTexture_Reflection_Filename As String
        Friend mTexture_Specular_Filename As String
        Friend mTexture_Detail_Filename As String
        Friend mTexture_Detail_Normal_Filename As String

        ''' <summary>
        ''' Names are kept apart from filenames, so a slot can hold a file path and a different
        ''' identifying name.
        ''' </summary>
        Friend mTexture_Diffuse_Name As String
        Friend mTexture_Normals_Name As String
        Friend mTexture_Height_Name As String
        Friend mTexture_Reflection_Name As String
        Friend mTexture_Specular_Name As String
        Friend mTexture_Detail_Name As String
        Friend mTexture_Detail_Normal_Name As String

        ''' <summary>
        ''' Every property in this region is a plain getter with no side effects. Reading one
        ''' returns the value as last written to its field.
        ''' </summary>
        Public ReadOnly Property ColorDiffuse() As Color
            Get
                Return mColorDiffuse
            End Get
        End Property
        Public ReadOnly Property ColorSpecular() As Color
            Get
                Return mColorSpecular
            End Get
        End Property
        Public ReadOnly Property CullMode() As eCullMode
            Get
                Return mCullMode
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Reflectivity() As Single
            Get
                Return mReflectivity
            End Get
        End Property
        Public ReadOnly Property Shininess() As Single
            Get
                Return mShininess
            End Get
        End Property

        Public ReadOnly Property Enable_NormalMap() As Boolean
            Get
                Return mEnable_NormalMap
            End Get
        End Property
        Public ReadOnly Property Enable_Parallax() As Boolean
            Get
                Return mEnable_Parallax
            End Get
        End Property
        Public ReadOnly Property Enable_Specular() As Boolean
            Get
                Return mEnable_Specular
            End Get
        End Property
        Public ReadOnly Property Enable_Reflection() As Boolean
            Get
                Return mEnable_Reflection
            End Get
        End Property
        Public ReadOnly Property Enable_Detail() As Boolean
            Get
                Return mEnable_Detail
            End Get
        End Property
        Public ReadOnly Property Enable_Detail_Normal() As Boolean
            Get
                Return mEnable_Detail_Normal
            End Get
        End Property

        Public ReadOnly Property Parallax_Step_Min() As Integer
            Get
                Return mParallax_Step_Min
            End Get
        End Property
        Public ReadOnly Property Parallax_Step_Max() As Integer
            Get
                Return mParallax_Step_Max
            End Get
        End Property
        Public ReadOnly Property Parallax_Scale() As Single
            Get
                Return mParallax_Scale
            End Get
        End Property
        Public ReadOnly Property Depth_Offset() As Single
            Get
                Return mDepth_Offset
            End Get
        End Property

        Public ReadOnly Property Texture_Move() As Vector2
            Get
                Return mTexture_Move
            End Get
        End Property

        Public ReadOnly Property Detail_Tile() As Single
            Get
                Return mDetail_Tile
            End Get
        End Property

#Region "Texture"
        Public ReadOnly Property Texture_Diffuse_Filename() As String
            Get
                Return mTexture_Diffuse_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Normals_Filename() As String
            Get
                Return mTexture_Normals_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Height_Filename() As String
            Get
                Return mTexture_Height_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Reflection_Filename() As String
            Get
                Return mTexture_Reflection_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Specular_Filename() As String
            Get
                Return mTexture_Specular_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Detail_Filename() As String
            Get
                Return mTexture_Detail_Filename
            End Get
        End Property
        Public ReadOnly Property Texture_Detail_Normal_Filename() As String
            Get
                Return mTexture_Detail_Normal_Filename
            End Get
        End Property

        Public ReadOnly Property Texture_Diffuse_Name() As String
            Get
                Return mTexture_Diffuse_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Normals_Name() As String
            Get
                Return mTexture_Normals_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Height_Name() As String
            Get
                Return mTexture_Height_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Reflection_Name() As String
            Get
                Return mTexture_Reflection_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Specular_Name() As String
            Get
                Return mTexture_Specular_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Detail_Name() As String
            Get
                Return mTexture_Detail_Name
            End Get
        End Property
        Public ReadOnly Property Texture_Detail_Normal_Name() As String
            Get
                Return mTexture_Detail_Normal_Name
            End Get
        End Property


        ''' <summary>
        ''' Because this property is marked Default, material(eTextureType.Normals) is shorthand for
        ''' material.Texture_Filename(eTextureType.Normals) and returns mTexture_Normals_Filename.
        ''' </summary>
        Default Public ReadOnly Property Texture_Filename(ByVal TexType As eTextureType) As String
            Get
                ' The cases run Diffuse, Height, Normals rather than in field order. The order has
                ' no effect, because each case matches one distinct value.
                Select Case TexType
                    Case eTextureType.Diffuse
                        Return mTexture_Diffuse_Filename
                    Case eTextureType.Height
                        Return mTexture_Height_Filename
                    Case eTextureType.Normals
                        Return mTexture_Normals_Filename
                    Case eTextureType.Reflection
                        Return mTexture_Reflection_Filename
                    Case eTextureType.Specular
                        Return mTexture_Specular_Filename
                    Case eTextureType.Detail
                        Return mTexture_Detail_Filename
                    Case eTextureType.Detail_Normal
                        Return mTexture_Detail_Normal_Filename
                    ' Any eTextureType value other than the seven handled, such as an integer cast
                    ' into the enum, returns an empty string. A handled slot that was never
                    ' assigned returns Nothing instead, so callers testing for a missing file must
                    ' check for both.
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' This is the same mapping as the default indexer, but over the Name fields. Adding a
        ''' texture kind means adding a field, a property and a case here and in Texture_Filename
        ''' together.
        ''' </summary>
        Public ReadOnly Property Texture_Name(ByVal TexType As eTextureType) As String
            Get
                Select Case TexType
                    Case eTextureType.Diffuse
                        Return mTexture_Diffuse_Name
                    Case eTextureType.Height
                        Return mTexture_Height_Name
                    Case eTextureType.Normals
                        Return mTexture_Normals_Name
                    Case eTextureType.Reflection
                        Return mTexture_Reflection_Name
                    Case eTextureType.Specular
                        Return mTexture_Specular_Name
                    Case eTextureType.Detail
                        Return mTexture_Detail_Name
                    Case eTextureType.Detail_Normal
                        Return mTexture_Detail_Normal_Name
                    ' Kinds that are not handled return an empty string, the same as in
                    ' Texture_Filename.
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

#End Region

    End Structure

#End Region
End Namespace
