' Collects helpers as nested classes: shader resource names, vertex layouts with marshalled sizes,
' a pipe-separated texture-load descriptor, vector, angle and frustum math, colour conversions
' between System.Drawing, SlimDX and Assimp, resource and file lookups, mesh generation, text
' measuring and wrapping, value noise, mouse picking and a growable array. PerlinNoise and TZArray
' are instantiated and keep settings or contents in fields; every other class holds only Shared
' members, constants or nested types. Some helpers build on others: picking culls with Get_Normal
' and fills Vertices.PickingResult, Color_Fusion goes through Get_ColorVector4 and Get_Color, and
' Text_Size strips colour codes with Clean_Text.
Imports System.IO

Public NotInheritable Class TZGlobal

#Region "Shader's Semantics"
    ''' <summary>
    ''' The string value of each constant is the text in use, and it does not always follow the
    ''' constant's name: msSAVED_DEPTH_MAP holds "SAVED_DEPTHMAP". Most values are upper case, but
    ''' some, such as "MatBuffer", "LightsMatrix" and "SpriteSheet", are mixed case.
    ''' </summary>
    Friend NotInheritable Class ShaderSemantics

#Region "Textures"
        'Material
        Friend Const msTEXTURE_DIFFUSE As String = "TEXTURE_DIFFUSE"
        Friend Const msTEXTURE_HEIGHT As String = "TEXTURE_HEIGHT"
        Friend Const msTEXTURE_NORMAL As String = "TEXTURE_NORMAL"
        Friend Const msTEXTURE_SPECULAR As String = "TEXTURE_SPECULAR"
        Friend Const msTEXTURE_REFLECTION As String = "TEXTURE_REFLECTION"
        Friend Const msTEXTURE_DETAIL As String = "TEXTURE_DETAIL"
        Friend Const msTEXTURE_DETAIL_NORMAL As String = "TEXTURE_DETAIL_NORMAL"
        Friend Const msTEXTURE_RANDOM As String = "TEXTURE_RANDOM"

#End Region

#Region "MatBuffer"
        ''' <summary>
        ''' Material parameter names, kept in one region with msMATERIAL_BUFFER, which holds the
        ''' name of the buffer they are grouped under.
        ''' </summary>
        Friend Const msMATERIAL_DIFFUSE As String = "MATERIAL_DIFFUSE"
        Friend Const msMATERIAL_NORMALMAP_ENABLE As String = "MATERIAL_NORMALMAP_ENABLE"
        Friend Const msMATERIAL_PARALLAX_ENABLE As String = "MATERIAL_PARALLAX_ENABLE"
        Friend Const msMATERIAL_SPECULAR_ENABLE As String = "MATERIAL_SPECULAR_ENABLE"
        Friend Const msMATERIAL_REFLECTION_ENABLE As String = "MATERIAL_REFLECTION_ENABLE"
        Friend Const msMATERIAL_SPECULARPOWER As String = "MATERIAL_SPECULARPOWER"
        Friend Const msMATERIAL_REFLECTIVITY As String = "MATERIAL_REFLECTIVITY"
        Friend Const msMATERIAL_PARALLAX_STEP_MIN As String = "MATERIAL_PARALLAX_STEP_MIN"
        Friend Const msMATERIAL_PARALLAX_STEP_MAX As String = "MATERIAL_PARALLAX_STEP_MAX"
        Friend Const msMATERIAL_PARALLAX_SCALE As String = "MATERIAL_PARALLAX_SCALE"
        Friend Const msMATERIAL_BUFFER As String = "MatBuffer"
#End Region

#Region "VertexShader(SingleBuffer) or ConstantBuffer(MultiBuffer)"
        'Single Intance GlbBuffer
        Friend Const msVIEW As String = "VIEW"
        Friend Const msPROJECTION As String = "PROJECTION"
        Friend Const msWORLD As String = "WORLD"
        Friend Const msCAMERA_POSITION As String = "CAMERA_POSITION"
        Friend Const msCAMERA_DIRECTION As String = "CAMERA_DIRECTION"
        Friend Const msDELTATIME As String = "DELTATIME"

#End Region

#Region "SamplerState"


        'SamplerState
        Friend Const msSAMPLER_DEFAULT As String = "SAMPLER_DEFAULT"
        ''' <summary>
        ''' Each sampler value spells out its filter (POINT, BILINEAR, TRILINEAR or ANISOTROPICX
        ''' with a number) and its address mode (WRAP, CLAMP, BORDER or MIRROR); msSAMPLER_DEFAULT
        ''' is the one entry with neither.
        ''' </summary>
        Friend Const msSAMPLER_POINT_WRAP As String = "SAMPLER_POINT_WRAP"
        Friend Const msSAMPLER_POINT_BORDER As String = "SAMPLER_POINT_BORDER"
        Friend Const msSAMPLER_POINT_CLAMP As String = "SAMPLER_POINT_CLAMP"
        Friend Const msSAMPLER_POINT_BORDER_WHITE As String = "SAMPLER_POINT_BORDER_WHITE"
        Friend Const msSAMPLER_LINEAR_BORDER_WHITE As String = "SAMPLER_LINEAR_BORDER_WHITE"
        Friend Const msSAMPLER_POINT_MIRROR As String = "SAMPLER_POINT_MIRROR"
        Friend Const msSAMPLER_ANISOTROPICX16_WRAP As String = "SAMPLER_ANISOTROPICX16_WRAP"
        Friend Const msSAMPLER_ANISOTROPICX8_WRAP As String = "SAMPLER_ANISOTROPICX8_WRAP"
        Friend Const msSAMPLER_ANISOTROPICX4_WRAP As String = "SAMPLER_ANISOTROPICX4_WRAP"
        Friend Const msSAMPLER_ANISOTROPICX2_WRAP As String = "SAMPLER_ANISOTROPICX2_WRAP"
        Friend Const msSAMPLER_ANISOTROPICX1_WRAP As String = "SAMPLER_ANISOTROPICX1_WRAP"
        Friend Const msSAMPLER_BILINEAR_BORDER As String = "SAMPLER_BILINEAR_BORDER"
        Friend Const msSAMPLER_BILINEAR_CLAMP As String = "SAMPLER_BILINEAR_CLAMP"
        Friend Const msSAMPLER_BILINEAR_WRAP As String = "SAMPLER_BILINEAR_WRAP"
        Friend Const msSAMPLER_BILINEAR_MIRROR As String = "SAMPLER_BILINEAR_MIRROR"
        Friend Const msSAMPLER_TRILINEAR_WRAP As String = "SAMPLER_TRILINEAR_WRAP"
        Friend Const msSAMPLER_TRILINEAR_BORDER As String = "SAMPLER_TRILINEAR_BORDER"
        Friend Const msSAMPLER_TRILINEAR_CLAMP As String = "SAMPLER_TRILINEAR_CLAMP"

#End Region

#Region "Sprite Shader"
        'PerObjectBuffer
        Friend Const msSpriteSheet = "SpriteSheet"
        ''' <summary>
        ''' msSpriteSheet, msSpriteSheetCube, msTextureFactor, msCubeFace, msSpriteSampler and
        ''' msGrid are declared without an As clause, unlike their neighbours, and each is
        ''' initialised from a string literal.
        ''' </summary>
        Friend Const msSpriteSheetCube = "SpriteSheetCube"
        Friend Const msTextureFactor = "TextureFactor"
        Friend Const msCubeFace = "CubeFace"

        'SpriteBuffer
        Friend Const msVIEWPORT_SIZE As String = "VIEWPORT_SIZE"
        Friend Const msVIEWPORT_FACTOR As String = "VIEWPORT_FACTOR"
        Friend Const msSpriteSampler = "SpriteSampler"
        Friend Const msISCUBETEXTURE As String = "ISCUBETEXTURE"
        Friend Const msDEPTHTEST As String = "DEPTHTEST"
        Friend Const msALPHATEST As String = "ALPHATEST"

        'GridBuffer
        Friend Const msGrid = "Grid"

#End Region

#Region "Transform Shader"
        'ViewPort
        Friend Const msIVIEWPROJ As String = "IVIEWPROJ"
        Friend Const msIVIEW As String = "IVIEW"
        Friend Const msIPROJ As String = "IPROJ"
        Friend Const msVIEWPROJ As String = "VIEWPROJ"
        Friend Const msDataTex As String = "DataTex"

#End Region

#Region "DEFERRED SHADING"
        'Deferred Shading Technique
        Friend Const msCOLOR_MAP As String = "COLOR_MAP"
        Friend Const msNORMAL_MAP As String = "NORMAL_MAP"
        Friend Const msDEPTH_MAP As String = "DEPTH_MAP"
        Friend Const msDEFERRED_MAP As String = "DEFERRED_MAP"
        Friend Const msSAVED_DEPTH_MAP As String = "SAVED_DEPTHMAP"

#End Region

#Region "LIGHTS"
        'Light_Tiled Buffer
        Friend Const msGlobalLights As String = "GlobalLights"
        Friend Const msTILE_SIZE As String = "TILE_SIZE"
        Friend Const msTILE_COUNTX As String = "TILE_COUNTX"
        Friend Const msTILE_COUNTY As String = "TILE_COUNTY"
        Friend Const msSHADOW_TEXTURE As String = "SHADOW_TEXTURE"
        Friend Const msLIGHTS_MATRIX As String = "LightsMatrix"

        'Light_Blur Buffer
        Friend Const msSOURCE_MAP As String = "SOURCE_MAP"

        'Ambient + Fog + Depth
        Friend Const msCOLOR_AMBIENT_UP As String = "COLOR_AMBIENT_UP"
        Friend Const msCOLOR_AMBIENT_MIDDLE As String = "COLOR_AMBIENT_MIDDLE"
        Friend Const msCOLOR_AMBIENT_DOWN As String = "COLOR_AMBIENT_DOWN"
        Friend Const msCAMERA_FARPLANE As String = "CAMERA_FARPLANE"
        Friend Const msCAMERA_NEARPLANE As String = "CAMERA_NEARPLANE"

#End Region

#Region "FOG"
        'Fog Buffer
        Friend Const msFOG_ENABLE As String = "FOG_ENABLE"
        Friend Const msFOG_START As String = "FOG_START"
        Friend Const msFOG_END As String = "FOG_END"
        Friend Const msFOG_COLOR As String = "FOG_COLOR"

#End Region

#Region "SSAO"
        'SSAO (Pelt Wilson) Technique
        Friend Const msSSAO_TEXTURE As String = "SSAO_TEXTURE"

#End Region

#Region "GlbBuffer"
        'Vertex Shader (Skinned Mesh) multibuffer
        Friend Const msGLBBUFFER_IMEDIAT As String = "GlbBuffer_Imediat"
        Friend Const msGLBBUFFER_CONTEXT As String = "GlbBuffer_Context"

        'Vertex Shader default singlebuffer
        Friend Const msGLBBUFFER As String = "GlbBuffer"

        'Shader Bone Matrix
        Friend Const msBONES As String = "Bones"

#End Region

    End Class
#End Region

#Region "Vertices"
    ''' <summary>
    ''' Vertex layouts and the picking result. Each vertex structure's Shared mySize comes from
    ''' Marshal.SizeOf, so it follows the declared field order and types: adding, removing or
    ''' reordering a field changes both mySize and the byte offset of every later field.
    ''' </summary>
    Public NotInheritable Class Vertices
#Region "Vertex Structure"
        Public Structure PosColVertex
            Dim Position As Vector3
            Dim Color As Vector4
            ''' <summary>
            ''' Because it is Shared, this is not an instance field and adds nothing to the size it
            ''' measures; it is computed when the structure's shared fields are first initialised.
            ''' </summary>
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(Vertices.PosColVertex))

        End Structure

        Public Structure PosColVertexSize
            Dim Position As Vector3
            Dim Color As Vector4
            Dim Size As Single
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(Vertices.PosColVertexSize))

        End Structure

        ''' <summary>
        ''' Field order in memory is Position, TexCoord, Normal, Tangent, but both constructors take
        ''' position, normal, tangent and then texture coordinates, so argument order does not
        ''' follow memory order.
        ''' </summary>
        Public Structure Vertex
            Dim Position As Vector3
            Dim TexCoord As Vector2
            Dim Normal As Vector3
            ''' <summary>
            ''' XYZ holds the orthogonalised tangent and W the handedness, +1 or -1, both written by
            ''' Meshs.Compute_Tangent.
            ''' </summary>
            Dim Tangent As Vector4
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(Vertex))

            Sub New(ByVal Pos As Vector3, ByVal Norm As Vector3, ByVal Tang As Vector4, ByVal Tex As Vector2)
                Position = Pos
                Normal = Norm
                Tangent = Tang
                TexCoord = Tex
            End Sub
            ''' <summary>
            ''' Flat-argument form of the constructor above, in the same order: three position,
            ''' three normal, four tangent (W last) and two texture values.
            ''' </summary>
            Sub New(ByVal PosX As Single, ByVal PosY As Single, ByVal PosZ As Single, ByVal NormX As Single, ByVal NormY As Single, ByVal NormZ As Single, ByVal TangX As Single, ByVal TangY As Single, ByVal TangZ As Single, ByVal TangW As Single, ByVal TexU As Single, ByVal TexV As Single)
                Position = New Vector3(PosX, PosY, PosZ)
                Normal = New Vector3(NormX, NormY, NormZ)
                Tangent = New Vector4(TangX, TangY, TangZ, TangW)
                TexCoord = New Vector2(TexU, TexV)
            End Sub
        End Structure

        Public Structure VertexSkin
            Dim Position As Vector3
            Dim TexCoord As Vector2
            Dim Normal As Vector3
            ''' <summary>
            ''' Unlike Vertex, the tangent here is a Vector3 with no handedness component, and the
            ''' blend indices are stored as floats in a Vector4 next to four blend weights.
            ''' </summary>
            Dim Tangent As Vector3
            Dim BlendIndices As Vector4
            Dim BlendWeights As Vector4
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(VertexSkin))
        End Structure

        Public Structure VertexPos
            Dim Position As Vector3
            Friend Shared mySize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(VertexPos))
        End Structure
#End Region

        ''' <summary>
        ''' One pick hit, filled differently by each Picking method. A triangle hit sets the three
        ''' world-space vertices, the barycentric pair and Indice to the triangle's first vertex
        ''' index. A box-only hit sets Indice to -1 and leaves the vertices at zero. Sprite and
        ''' light or camera hits set Indice to 0 and store three corners of the actor's bounding
        ''' box.
        ''' </summary>
        Public Structure PickingResult
            Dim Actor As Scene.TZActor
            Dim Indice As Integer
            Dim Vertex1 As Vector3
            Dim Vertex2 As Vector3
            Dim Vertex3 As Vector3

            ''' <summary>Barycentric coordinate: uvw = (1-u-v)*Vertex0 + u*Vertex1 + v*Vertex2</summary>
            Dim BarycentricU As Single

            ''' <summary>Barycentric coordinate: uvw = (1-u-v)*Vertex0 + u*Vertex1 + v*Vertex2</summary>
            Dim BarycentricV As Single
            ''' <summary>
            ''' Ray distance reported by Ray.Intersect; Picking_Mesh keeps the smallest one found
            ''' across the triangles.
            ''' </summary>
            Dim Distance As Single
        End Structure
    End Class

#End Region

#Region "Textures"
    Friend NotInheritable Class Textures
        ''' <summary>
        ''' Describes how to load or create one texture; TextureLoadInfo_To_String and
        ''' TextureLoadInfo_From_String store and rebuild the whole record as one string.
        ''' </summary>
        Friend Structure TextureLoadInfo
            Public LoadType As eTextureLoadType
            Public Width, Height, Depth As Integer
            Public Format As SlimDX.DXGI.Format
            Public Path As String
            Public Name As String
            ''' <summary>
            ''' eFormat is an eTexFormat but Format is a SlimDX.DXGI.Format; the assignment converts
            ''' by numeric value, so each eTexFormat member lands on the DXGI format with the same
            ''' number.
            ''' </summary>
            Public Sub New(ByVal sPath As String, ByVal sName As String, ByVal eType As eTextureLoadType, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iDepth As Integer, ByVal eFormat As eTexFormat)
                Me.Path = sPath
                Me.Name = sName
                Me.LoadType = eType
                Me.Width = iWidth
                Me.Height = iHeight
                Me.Depth = iDepth
                Me.Format = eFormat
            End Sub
        End Structure

        ''' <summary>
        ''' Joins the seven fields with "|" in the fixed order Path, Name, LoadType, Width, Height,
        ''' Depth, Format, writing the enums as numbers. Example: Path "a.dds", Name "a", LoadType
        ''' 1, size 256 x 256 x 1 and Format 10 give "a.dds|a|1|256|256|1|10". Path and Name must
        ''' not contain "|", or the reader below shifts every later field.
        ''' </summary>
        Friend Shared Function TextureLoadInfo_To_String(ByVal texInfo As TextureLoadInfo) As String
            Return texInfo.Path & "|" & texInfo.Name & "|" & CByte(texInfo.LoadType) & "|" & texInfo.Width & "|" & texInfo.Height & "|" & texInfo.Depth & "|" & CInt(texInfo.Format)
        End Function

        Friend Shared Function TextureLoadInfo_From_String(ByVal Path As String) As TextureLoadInfo
            ' Reads the fields back by position, so the order must match
            ' TextureLoadInfo_To_String; fewer than seven parts throw IndexOutOfRangeException and
            ' extra parts are ignored. Each number goes through Convert.ToSingle, which follows
            ' the current culture, before CByte or CInt narrows it.
            Dim Load_Datas() As String = Split(Path, "|")

            ' The object initialiser sets the fields directly and does not use the structure's
            ' constructor.
            Return New TextureLoadInfo With {
                    .Path = Load_Datas(0),
                    .Name = Load_Datas(1),
                    .LoadType = CType(CByte(Convert.ToSingle(Load_Datas(2))), eTextureLoadType),
                    .Width = CInt(Convert.ToSingle(Load_Datas(3))),
                    .Height = CInt(Convert.ToSingle(Load_Datas(4))),
                    .Depth = CInt(Convert.ToSingle(Load_Datas(5))),
                    .Format = CType(CInt(Convert.ToSingle(Load_Datas(6))), SlimDX.DXGI.Format)
                }

        End Function

    End Class
#End Region

#Region "Maths"
    ''' <summary>
    ''' Angle helpers return radians, except where a name says Deg; Round_Vector, NormalizeAngle and
    ''' the perspective frustum function take degrees.
    ''' </summary>
    Public NotInheritable Class Maths

#Region "Maths"
        ''' <summary>
        ''' Face normal from the cross product of the edges v0 to v1 and v0 to v2, so its sign
        ''' follows the winding. Example: v0 (0,0,0), v1 (1,0,0) and v2 (0,1,0) give (1,0,0) x
        ''' (0,1,0) = (0,0,1); swapping v1 and v2 gives (0,0,-1).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Normal(ByVal v0 As Vector3, ByVal v1 As Vector3, ByVal v2 As Vector3) As Vector3
            Dim vector As Vector3 = Vector3.Subtract(v1, v0)
            Dim vector2 As Vector3 = Vector3.Subtract(v2, v0)

            Return Vector3.Normalize(Vector3.Cross(vector, vector2))
        End Function

        ''' <summary>
        ''' Normal from the cross product of two spans, vMaxX - vMinX and vMaxY - vMinY; the four
        ''' points need not share a vertex, and swapping the spans flips the sign.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Normal(ByVal vMinX As Vector3, ByVal vMinY As Vector3, ByVal vMaxX As Vector3, ByVal vMaxY As Vector3) As Vector3
            Return Vector3.Normalize(Vector3.Cross(vMaxX - vMinX, vMaxY - vMinY))
        End Function

        ''' <summary>
        ''' Angle of the vector from the +X axis in radians, from -π to π; Math.Atan2 returns a
        ''' Double that is narrowed to Single on return. Example: (0, 1) gives about 1.5708.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Angle(ByVal Vector As Vector2) As Single
            Return Math.Atan2(Vector.Y, Vector.X)
        End Function

        ''' <summary>
        ''' Same as the Vector2 overload with the components passed separately; the parameters come
        ''' X first, while Atan2 takes Y first.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Angle(ByVal X As Single, ByVal Y As Single) As Single
            Return Math.Atan2(Y, X)
        End Function

        ''' <summary>
        ''' Picks two components of a 3D vector by letter, case-insensitively, and returns
        ''' Math.Atan2(first, second), so the component named by Axe1 is Atan2's first (y) argument.
        ''' Example: Vector (1,0,0) with Axe1 "x" and Axe2 "z" gives Atan2(1, 0) = π/2. A letter
        ''' other than x, y or z leaves its component at 0.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Angle(ByVal Vector As Vector3, ByVal Axe1 As String, ByVal Axe2 As String) As Single
            Dim key As New Vector2

            Select Case Axe1.ToLower
                Case "x" : key.X = Vector.X
                Case "y" : key.X = Vector.Y
                Case "z" : key.X = Vector.Z
            End Select

            Select Case Axe2.ToLower
                Case "x" : key.Y = Vector.X
                Case "y" : key.Y = Vector.Y
                Case "z" : key.Y = Vector.Z
            End Select

            Return Math.Atan2(key.X, key.Y)
        End Function

        ''' <summary>
        ''' Snaps the direction to the nearest multiple of Angle_Degree (in degrees) and returns it
        ''' with each component rounded by CInt to -1, 0 or 1. Example: a 45-degree step and (0.9,
        ''' 0.5), whose angle is about 0.507 rad; 0.507 / 0.785 ≈ 0.65 rounds to 1, so the angle
        ''' becomes π/4, and cos and sin of 0.707 round to (1, 1).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Round_Vector(ByVal Vector As Vector2, ByVal Angle_Degree As Single) As Vector2
            Angle_Degree = DegToRad(Angle_Degree)

            Dim Angle As Single = Math.Atan2(Vector.Y, Vector.X)

            ' Mod on Singles is the floating remainder, so only an angle that lands exactly on a
            ' multiple, such as 0 for any step, skips the snapping; that vector is returned
            ' unchanged, at its original length.
            If Angle Mod Angle_Degree <> 0.0F Then
                Dim newAngle As Single = CSng(Math.Round(Angle / Angle_Degree) * Angle_Degree)

                Return New Vector2(CInt(Math.Cos(newAngle)), CInt(Math.Sin(newAngle)))
            Else
                Return Vector
            End If
        End Function

        ''' <summary>
        ''' Replaces each component by its sign and leaves exact zeros alone. Example: (-0.3, 0)
        ''' becomes (-1, 0) and (2, -5) becomes (1, -1).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Saturate_Direction(ByVal Vector As Vector2) As Vector2
            If Vector.X < 0.0F Then Vector.X = -1.0F
            If Vector.X > 0.0F Then Vector.X = 1.0F
            If Vector.Y < 0 Then Vector.Y = -1.0F
            If Vector.Y > 0 Then Vector.Y = 1.0F

            Return Vector
        End Function

        ''' <summary>
        ''' Keeps only the dominant axis as a positive unit vector: (1, 0) when |X| &gt; |Y|,
        ''' otherwise (0, 1). Ties and the zero vector therefore give (0, 1), and signs are dropped.
        ''' Example: (-5, 2) gives (1, 0).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function SaturateEX_Direction(ByVal Vector As Vector2) As Vector2
            If Math.Abs(Vector.X) > Math.Abs(Vector.Y) Then
                Vector.X = 1.0F
                Vector.Y = 0.0F
            Else
                Vector.Y = 1.0F
                Vector.X = 0.0F
            End If

            Return Vector
        End Function

        ''' <summary>
        ''' Clamps to [0, 1]. NaN fails both comparisons and comes back as NaN.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Clamp(ByVal val As Single) As Single
            If val < 0 Then
                Return 0

            ElseIf val > 1 Then
                Return 1
            End If

            Return val
        End Function

        ''' <summary>
        ''' Clamps using Single.CompareTo, which orders NaN below every number, so a NaN val returns
        ''' min, unlike the one-argument Clamp. min is tested first, so if min exceeds max, a value
        ''' below min still returns min.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Clamp(ByVal val As Single, ByVal min As Single, ByVal max As Single) As Single
            If val.CompareTo(min) < 0 Then
                Return min
            ElseIf val.CompareTo(max) > 0 Then
                Return max
            Else
                Return val
            End If
        End Function

        ''' <summary>
        ''' Integer version with the same order of tests: below min gives min, above max gives max.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Clamp(ByVal val As Integer, ByVal min As Integer, ByVal max As Integer) As Integer
            If val.CompareTo(min) < 0 Then
                Return min
            ElseIf val.CompareTo(max) > 0 Then
                Return max
            Else
                Return val
            End If
        End Function

        ''' <summary>
        ''' Math.PI is a Double, so the product is computed in Double and narrowed to Single on
        ''' return. Example: 180 gives about 3.14159.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function DegToRad(ByVal Deg As Single) As Single
            Return (Math.PI * Deg / 180.0F)
        End Function

        ''' <summary>
        ''' The Integer is widened inside the Double expression, so 90 gives about 1.5708 with no
        ''' integer division.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function DegToRad(ByVal Deg As Integer) As Single
            Return CSng(Math.PI * Deg / 180.0F)
        End Function

        ''' <summary>
        ''' Example: 3.14159 gives about 180.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function RadtoDeg(ByVal Rad As Single) As Single
            Return CSng(180.0F * Rad / Math.PI)
        End Function

        ''' <summary>
        ''' Returns the number of degrees in one radian, about 57.2958, as a factor to multiply
        ''' radians by.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function RadtoDeg() As Single
            Return CSng(180.0F * 1.0F / Math.PI)
        End Function

        ''' <summary>
        ''' Computed in Double and narrowed to Single only at the end.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function RadtoDeg(ByVal Rad As Double) As Single
            Return CSng(180.0F * Rad / Math.PI)
        End Function

        ''' <summary>
        ''' Returns the number of radians in one degree, about 0.0174533, as a multiplier.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function DegToRad() As Single
            Return CSng(Math.PI * 1.0F / 180.0F)
        End Function

        ''' <summary>
        ''' Applies NormalizeAngle to each component, so all three are read as degrees.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function NormalizeAngles(ByVal angles As Vector3) As Vector3
            angles.X = NormalizeAngle(angles.X)
            angles.Y = NormalizeAngle(angles.Y)
            angles.Z = NormalizeAngle(angles.Z)

            Return angles
        End Function

        ''' <summary>
        ''' Wraps degrees into 0 to 360 by repeated steps of 360. The first loop uses &gt;, so
        ''' exactly 360 is kept rather than turned into 0. Example: 725 gives 365 and then 5, and
        ''' -30 gives 330. NaN passes both tests unchanged.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function NormalizeAngle(ByVal angle As Single) As Single
            While (angle > 360.0F)
                angle -= 360.0F
            End While

            While (angle < 0)
                angle += 360.0F
            End While

            Return angle
        End Function
        ''' <summary>
        ''' Builds the eight corners of an orthographic view box from the eye, the look direction,
        ''' the near and far distances and the view size, then enlarges the box by 10% around its
        ''' centre. vCenter is added to, not assigned, so it must arrive as zero to come back as the
        ''' mean of the eight corners. Corners 0 to 3 lie on the near plane and 4 to 7 on the far
        ''' plane, with corner i + 4 offset like corner i.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function CalculateFrustumCornerOrthographic(ByVal Position As Vector3, ByVal Look As Vector3, ByVal Znear As Single, ByVal Zfar As Single, ByVal Width As Integer, ByVal Height As Integer, ByVal UpVector As Vector3, ByRef vCenter As Vector3) As Vector3()
            Dim corner(7) As Vector3
            Dim Pnear As Vector3
            Dim Pfar As Vector3

            ' Half extents: Height is applied along ux and Width along uy in the corner formulas
            ' below.
            Dim tmp1 As Single = Height * 0.5F
            Dim tmp2 As Single = Width * 0.5F

            Dim vn As Vector3 = Vector3.Normalize(Look)
            ' uy is perpendicular to both UpVector and the look direction, and ux completes the
            ' frame. An UpVector parallel to Look makes the first cross product zero, so the two
            ' must not be parallel.
            Dim uy As Vector3 = Vector3.Normalize(Vector3.Cross(UpVector, vn))
            Dim ux As Vector3 = Vector3.Normalize(Vector3.Cross(vn, uy))

            Pnear = Position + vn * Znear
            Pfar = Position + vn * Zfar

            ' near plane
            corner(0) = Pnear - uy * tmp2 - ux * tmp1    ' right, top
            corner(1) = Pnear + uy * tmp2 - ux * tmp1    ' left, top
            corner(3) = Pnear - uy * tmp2 + ux * tmp1    ' left, bottom
            corner(2) = Pnear + uy * tmp2 + ux * tmp1    ' right, bottom

            ' far plane
            corner(4) = Pfar - uy * tmp2 - ux * tmp1
            corner(5) = Pfar + uy * tmp2 - ux * tmp1
            corner(7) = Pfar - uy * tmp2 + ux * tmp1
            corner(6) = Pfar + uy * tmp2 + ux * tmp1

            ' Each corner moves away from the centre by (factor - 1) times its offset, so a corner
            ' 10 units from the centre ends 11 units away; the centre stays put because every
            ' corner is scaled about it.
            Dim factor As Single = 1.1F
            For a = 0 To 7
                vCenter += corner(a)
            Next
            vCenter = vCenter / 8

            For a = 0 To 7
                corner(a) += (corner(a) - vCenter) * (factor - 1)
            Next

            Return corner
        End Function

        ''' <summary>
        ''' Perspective counterpart of the function above. Fov is in degrees, and the half extent at
        ''' distance d along ux is tan(Fov/2)·d; along uy it is multiplied by AspectRatio. No 10%
        ''' enlargement is applied here. vCenter follows the same accumulate rule, so pass it in as
        ''' zero.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function CalculateFrustumCorner(ByVal Position As Vector3, ByVal Look As Vector3, ByVal Znear As Single, ByVal Zfar As Single, ByVal Fov As Single, ByVal AspectRatio As Single, ByVal UpVector As Vector3, ByRef vCenter As Vector3) As Vector3()
            Dim corner(7) As Vector3
            Dim minY, maxY, minZ, maxZ As Single
            Dim Pnear As Vector3
            Dim Pfar As Vector3

            Dim vn As Vector3 = Vector3.Normalize(Look)
            Dim uy As Vector3 = Vector3.Normalize(Vector3.Cross(UpVector, vn))
            Dim ux As Vector3 = Vector3.Normalize(Vector3.Cross(vn, uy))

            ' minY and maxY are the near-plane half extents along ux and uy, and minZ and maxZ are
            ' the far-plane ones. Example: Fov 90, Znear 1, Zfar 100 and AspectRatio 2 give minY
            ' 1, maxY 2, minZ 100 and maxZ 200.
            minY = CSng(Math.Tan(DegToRad(Fov) * 0.5F) * Znear)
            maxY = minY * AspectRatio

            minZ = CSng(Math.Tan(DegToRad(Fov) * 0.5F) * Zfar)
            maxZ = minZ * AspectRatio

            Pnear = Position + vn * Znear
            Pfar = Position + vn * Zfar

            ' near plane
            corner(0) = Pnear - uy * maxY - ux * minY    ' right, top
            corner(1) = Pnear + uy * maxY - ux * minY    ' left, top
            corner(3) = Pnear - uy * maxY + ux * minY    ' left, bottom
            corner(2) = Pnear + uy * maxY + ux * minY    ' right, bottom

            ' far plane
            corner(4) = Pfar - uy * maxZ - ux * minZ
            corner(5) = Pfar + uy * maxZ - ux * minZ
            corner(7) = Pfar - uy * maxZ + ux * minZ
            corner(6) = Pfar + uy * maxZ + ux * minZ

            For a = 0 To 7
                vCenter += corner(a)
            Next
            vCenter = vCenter / 8

            Return corner
        End Function

        ''' <summary>
        ''' Axis-aligned bounds of a point set, such as the corner arrays built above. Min and Max
        ''' start at the first point and widen per axis over the rest. A single point gives Min =
        ''' Max, and an empty array throws IndexOutOfRangeException at OBB(0).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
        Public Shared Sub Calculate_OBB_to_AABB(ByVal OBB() As Vector3, ByRef Min As Vector3, ByRef Max As Vector3)
            Min = OBB(0) : Max = OBB(0)

            For a = 1 To OBB.Length - 1
                If OBB(a).X < Min.X Then Min.X = OBB(a).X
                If OBB(a).X > Max.X Then Max.X = OBB(a).X

                If OBB(a).Y < Min.Y Then Min.Y = OBB(a).Y
                If OBB(a).Y > Max.Y Then Max.Y = OBB(a).Y

                If OBB(a).Z < Min.Z Then Min.Z = OBB(a).Z
                If OBB(a).Z > Max.Z Then Max.Z = OBB(a).Z
            Next
        End Sub

        ''' <summary>
        ''' Screen-space square around a projected sphere, returned as (X - r, Y - r, 2r, 2r). The
        ''' centre and a point Radius away along the camera's side axis, Look x Up, are both
        ''' projected, and their horizontal screen distance is used as r. Example: a centre at (400,
        ''' 300) and an edge at (450, 302) give r = 50 and the result (350, 250, 100, 100).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Sphere_to_Screen(ByVal Position As Vector3, ByVal Radius As Single, ByVal Camera_Look As Vector3, ByVal Up As Vector3, ByVal Vewport As Vector4, ByVal ZPlan As Vector2, ByVal VIEWPROJ As Matrix) As Vector4
            ' Vewport, both ZPlan components and VIEWPROJ are passed straight to Vector3.Project,
            ' and only the X and Y of each projection are kept.
            Dim ScreenPos As Vector2 = Vector3.Project(Position, Vewport, ZPlan.X, ZPlan.Y, VIEWPROJ).XY
            Dim vLook As Vector3 = Vector3.Normalize(Vector3.Cross(Vector3.Normalize(Camera_Look), Up))
            Dim ScreenPos_EDGE As Vector2 = Vector3.Project(Position + vLook * Radius, Vewport, ZPlan.X, ZPlan.Y, VIEWPROJ).XY
            ' Only the horizontal distance is measured, and the same value serves as both half
            ' width and half height, which makes the result a square.
            Dim distance As Single = Math.Abs((ScreenPos.X - ScreenPos_EDGE.X))

            Return New Vector4(ScreenPos.X - distance, ScreenPos.Y - distance, distance * 2.0F, distance * 2.0F)
        End Function

        ''' <summary>
        ''' Returns the crossing point of segments p0-p1 and p2-p3, or (NaN, NaN) when the lines are
        ''' parallel or the crossing lies outside either segment; test the result with Single.IsNaN,
        ''' since NaN never equals NaN. Each line is written as A·x + B·y = C and solved by Cramer's
        ''' rule. Example: (0,0)-(2,2) and (0,2)-(2,0) give A1 2, B1 -2, C1 0, A2 -2, B2 -2, C2 -4,
        ''' denominator -8 and the point (1, 1).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
        Public Shared Function Segment_Intersection(p0 As Vector2, p1 As Vector2, p2 As Vector2, p3 As Vector2) As Vector2
            Dim A1 As Single = p1.Y - p0.Y
            Dim B1 As Single = p0.X - p1.X
            Dim C1 As Single = A1 * p0.X + B1 * p0.Y
            Dim A2 As Single = p3.Y - p2.Y
            Dim B2 As Single = p2.X - p3.X
            Dim C2 As Single = A2 * p2.X + B2 * p2.Y
            ' A zero denominator means the lines are parallel or identical, and no single crossing
            ' point exists.
            Dim denominator As Single = A1 * B2 - A2 * B1

            If denominator <> 0 Then
                Dim intersectX As Single = (B2 * C1 - B1 * C2) / denominator
                Dim intersectY As Single = (A1 * C2 - A2 * C1) / denominator
                ' Position of the crossing along each segment as a fraction, measured once per
                ' axis. For a segment parallel to an axis, one divisor is zero; Single division
                ' then yields infinity or NaN instead of throwing, the range test on that axis
                ' fails, and the other axis decides.
                Dim rx0 As Single = (intersectX - p0.X) / (p1.X - p0.X)
                Dim ry0 As Single = (intersectY - p0.Y) / (p1.Y - p0.Y)
                Dim rx1 As Single = (intersectX - p2.X) / (p3.X - p2.X)
                Dim ry1 As Single = (intersectY - p2.Y) / (p3.Y - p2.Y)

                If ((rx0 >= 0 AndAlso rx0 <= 1) OrElse (ry0 >= 0 AndAlso ry0 <= 1)) AndAlso ((rx1 >= 0 AndAlso rx1 <= 1) OrElse (ry1 >= 0 AndAlso ry1 <= 1)) Then
                    Return New Vector2(intersectX, intersectY)
                Else
                    Return New Vector2(Single.NaN, Single.NaN)
                End If
            Else
                Return New Vector2(Single.NaN, Single.NaN)
            End If
        End Function
#End Region

    End Class
#End Region

#Region "Colors"
    Public NotInheritable Class Colors
        ''' <summary>
        ''' Parses the text produced by System.Drawing.Color.ToString. "Color [Red]" becomes
        ''' Color.FromName("Red"), and "Color [A=255, R=10, G=20, B=30]" is split on commas and on
        ''' "=" to give FromArgb(255, 10, 20, 30). The four numbers are taken by position, so they
        ''' must come in A, R, G, B order; malformed text makes CInt or the indexing throw.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function ColorFromString(ByVal text As String) As Color
            text = text.Replace("Color ", "").Replace("[", "").Replace("]", "")
            Dim text_split() As String = Split(text, ",")

            ' A single part left after stripping is a colour name with no "=" fields.
            If text_split.Count = 1 Then Return Color.FromName(text_split(0))

            Return Color.FromArgb(CInt(Trim(Split(text_split(0), "=")(1))), CInt(Trim(Split(text_split(1), "=")(1))), CInt(Trim(Split(text_split(2), "=")(1))), CInt(Trim(Split(text_split(3), "=")(1))))
        End Function

        ''' <summary>
        ''' Wraps the colour's signed 32-bit ARGB value in the separator. Example: opaque red is
        ''' FFFF0000, which as an Integer is -65536, so with "~" the result is "~-65536~".
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function ColorString(ByVal Color As Color, ByVal Separator As String) As String
            Return Separator & Color.ToArgb() & Separator
        End Function

        ''' <summary>
        ''' Same as the overload above, with "~" as the separator.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function ColorString(ByVal Color As Color) As String
            Return "~" & Color.ToArgb() & "~"
        End Function

        ''' <summary>
        ''' Splits Text on Separator and puts the colour code of Color(a) in front of piece a,
        ''' joining the pieces with ReplaceSeparator. At least as many colours as pieces must be
        ''' passed, or the indexing into Color throws. Example: "a|b" with "|", " ", Red and Blue
        ''' gives "|-65536|a |-16776961|b". The codes reuse Separator, so Clean_Text with the same
        ''' separator removes them again.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function ColorizerString(ByVal Text As String, ByVal Separator As String, ByVal ReplaceSeparator As String, ByVal ParamArray Color() As Color) As String
            Dim test() As String = Split(Text, Separator)
            Dim String_OUT As String = String.Empty

            For a = 0 To test.Count - 1
                ' ReplaceSeparator goes only between pieces, never after the last one.
                String_OUT &= ColorString(Color(a), Separator) & test(a) & If(a <> test.Count - 1, ReplaceSeparator, "")
            Next

            Return String_OUT
        End Function

        ''' <summary>
        ''' Builds the colour from channels in the 0 to 1 range through SlimDX.Color4 and its packed
        ''' ARGB value.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Color(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal Alpha As Single) As Color
            Dim ColorValue As New SlimDX.Color4 With {
                .Red = Red,
                .Green = Green,
                .Blue = Blue,
                .Alpha = Alpha
            }

            Return Color.FromArgb(ColorValue.ToArgb)
        End Function

        ''' <summary>
        ''' Arguments come in R, G, B, A order and are reordered into FromArgb's A, R, G, B.
        ''' Math.Abs turns negative values positive, so -10 becomes 10, and a value above 255 makes
        ''' FromArgb throw ArgumentException.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Color(ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer, ByVal Alpha As Integer) As Color
            Return Color.FromArgb(Math.Abs(Alpha), Math.Abs(Red), Math.Abs(Green), Math.Abs(Blue))
        End Function

        ''' <summary>
        ''' Chooses the channel range from the data. If any component exceeds 1, all three are read
        ''' as 0 to 255 values; otherwise all are scaled by 255. Alpha is 255 either way. CInt
        ''' rounds half to even, so 0.5 · 255 = 127.5 gives 128, and a mixed vector such as (2, 0.5,
        ''' 0) is read as bytes and gives (2, 0, 0).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Color(ByVal Color As Vector3) As Color
            If (Color.X > 1.0F) OrElse (Color.Y > 1.0F) OrElse (Color.Z > 1.0F) Then
                Return Get_Color(CInt(Color.X), CInt(Color.Y), CInt(Color.Z), 255)
            Else
                Return Get_Color(CInt(Color.X * 255), CInt(Color.Y * 255), CInt(Color.Z * 255), 255)
            End If
        End Function

        ''' <summary>
        ''' Same rule for a Vector4, with W as alpha and W included in the range test, so a W of 255
        ''' switches all four channels to the 0 to 255 reading.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_Color(ByVal Color As Vector4) As Color
            If (Color.X > 1.0F) OrElse (Color.Y > 1.0F) OrElse (Color.Z > 1.0F) OrElse (Color.W > 1.0F) Then
                Return Get_Color(CInt(Color.X), CInt(Color.Y), CInt(Color.Z), CInt(Color.W))
            Else
                Return Get_Color(CInt(Color.X * 255), CInt(Color.Y * 255), CInt(Color.Z * 255), CInt(Color.W * 255))
            End If
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Get_Color(ByVal Color As SlimDX.Color4) As Color
            Return System.Drawing.Color.FromArgb(Color.ToArgb)
        End Function

        ''' <summary>
        ''' Assimp colours can hold values outside 0 to 1, so each channel is clamped before
        ''' scaling: R 1.2 gives 255 and -0.1 gives 0.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Get_Color(ByVal Color As Assimp.Color4D) As Color
            Return System.Drawing.Color.FromArgb(CInt(Maths.Clamp(Color.A, 0.0F, 1.0F) * 255), CInt(Maths.Clamp(Color.R, 0.0F, 1.0F) * 255), CInt(Maths.Clamp(Color.G, 0.0F, 1.0F) * 255), CInt(Maths.Clamp(Color.B, 0.0F, 1.0F) * 255))
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Get_ColorValue(ByVal color As Color) As SlimDX.Color4
            Return New SlimDX.Color4(color.ToArgb)
        End Function

        ''' <summary>
        ''' Converts element by element; an empty input gives an empty array, because result is
        ''' declared with upper bound -1.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Get_ColorValue(ByVal color() As Color) As SlimDX.Color4()
            Dim result(color.Length - 1) As SlimDX.Color4

            For a = 0 To color.Length - 1
                result(a) = New SlimDX.Color4(color(a).ToArgb)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Unpacks each colour into a Vector4 in R, G, B, A order.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Get_vec4FromColor(ByVal color() As Color) As SlimDX.Vector4()
            Dim result(color.Length - 1) As SlimDX.Vector4
            Dim rgba As SlimDX.Color4

            For a = 0 To color.Length - 1
                rgba = New SlimDX.Color4(color(a).ToArgb)
                result(a) = New SlimDX.Vector4(rgba.Red, rgba.Green, rgba.Blue, rgba.Alpha)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Divides each byte by 255. Example: R 255, G 128, B 0, A 255 give about (1, 0.502, 0, 1).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_ColorVector4(ByVal color As Color) As Vector4
            Return New Vector4(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F, color.A / 255.0F)
        End Function

        ''' <summary>
        ''' Same as Get_ColorVector4, without alpha.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Get_ColorVector3(ByVal color As Color) As Vector3
            Return New Vector3(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F)
        End Function

        ''' <summary>
        ''' Linear blend in 0 to 1 space: Value 0 gives Color1 and Value 1 gives Color2. Example:
        ''' black and white at 0.5 give channels of 0.5, which Get_Color(Vector4) scales to 127.5
        ''' and CInt rounds to 128, with alpha 255.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Color_Fusion(ByVal Color1 As Color, ByVal Color2 As Color, ByVal Value As Single) As Color
            Dim vec4color1 As Vector4 = Get_ColorVector4(Color1)
            Dim vec4color2 As Vector4 = Get_ColorVector4(Color2)

            Return TZGlobal.Colors.Get_Color(Vector4.Lerp(vec4color1, vec4color2, Value))
        End Function
    End Class
#End Region

#Region "Resources"
    Friend NotInheritable Class Resources
        ''' <summary>
        ''' Reads a resource stored as a byte array and decodes it as ASCII, so any byte above 127
        ''' becomes "?". The assignment from Object succeeds only when the resource really is a byte
        ''' array.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function ReadFileFromResources(ByVal Filename As String) As String
            Dim bfile() As Byte = My.Resources.ResourceManager.GetObject(Filename)

            Return System.Text.Encoding.ASCII.GetString(bfile)
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function ReadFileFromResourcesStream(ByVal Filename As String) As IO.Stream
            Return My.Resources.ResourceManager.GetStream(Filename)
        End Function

        ''' <summary>
        ''' This method and ReadFileFromResourcesByte convert GetObject's result to their declared
        ''' return type, so the named resource must already be an image or a byte array
        ''' respectively.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function ReadImageFromResourcesStream(ByVal Filename As String) As Drawing.Image
            Return My.Resources.ResourceManager.GetObject(Filename)
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function ReadFileFromResourcesObject(ByVal Filename As String) As Object
            Return My.Resources.ResourceManager.GetObject(Filename)
        End Function

        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function ReadFileFromResourcesByte(ByVal Filename As String) As Byte()
            Return My.Resources.ResourceManager.GetObject(Filename)
        End Function

        ''' <summary>
        ''' True when the lower-cased path starts with one of eight fixed prefixes. Prefixes without
        ''' "://" match any path that begins with those letters, so "bitmaps\a.png" and
        ''' "emptyroom.obj" also return True.
        ''' </summary>
        Friend Shared Function IsInternalRessources(ByVal Path As String) As Boolean
            If Path.ToLower.StartsWith("empty") Then Return True
            If Path.ToLower.StartsWith("compiled://") Then Return True
            If Path.ToLower.StartsWith("compiledressource://") Then Return True
            If Path.ToLower.StartsWith("primitive://") Then Return True
            If Path.ToLower.StartsWith("entities") Then Return True
            If Path.ToLower.StartsWith("texturetarget") Then Return True
            If Path.ToLower.StartsWith("bitmap") Then Return True
            If Path.ToLower.StartsWith("unorderedaccess") Then Return True

            Return False
        End Function
    End Class
#End Region

#Region "Convert"
    Friend NotInheritable Class Converts
        ''' <summary>
        ''' Copies Assimp's row A into the first column of the result, row B into the second, and so
        ''' on, which transposes the matrix: a translation held in A4, B4, C4 ends up in M41, M42,
        ''' M43.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Convert_Matrix(ByVal Mat As Assimp.Matrix4x4) As Matrix
            Dim bepu_matrix As Matrix

            bepu_matrix.M11 = Mat.A1
            bepu_matrix.M21 = Mat.A2
            bepu_matrix.M31 = Mat.A3
            bepu_matrix.M41 = Mat.A4

            bepu_matrix.M12 = Mat.B1
            bepu_matrix.M22 = Mat.B2
            bepu_matrix.M32 = Mat.B3
            bepu_matrix.M42 = Mat.B4

            bepu_matrix.M13 = Mat.C1
            bepu_matrix.M23 = Mat.C2
            bepu_matrix.M33 = Mat.C3
            bepu_matrix.M43 = Mat.C4

            bepu_matrix.M14 = Mat.D1
            bepu_matrix.M24 = Mat.D2
            bepu_matrix.M34 = Mat.D3
            bepu_matrix.M44 = Mat.D4

            Return bepu_matrix
        End Function

        ''' <summary>
        ''' Also transposes, in two steps: Transpose is called on Mat, and its rows are then copied
        ''' straight into rows 1 to 3. The 3x3 block is embedded with zero translation and M44 set
        ''' to 1.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Convert_Matrix(ByVal Mat As Assimp.Matrix3x3) As Matrix
            Mat.Transpose() ' Because Up-vector left & right-handed rotation

            Dim bepu_matrix As Matrix

            bepu_matrix.M11 = Mat.A1
            bepu_matrix.M12 = Mat.A2
            bepu_matrix.M13 = Mat.A3
            bepu_matrix.M14 = 0.0F

            bepu_matrix.M21 = Mat.B1
            bepu_matrix.M22 = Mat.B2
            bepu_matrix.M23 = Mat.B3
            bepu_matrix.M24 = 0.0F

            bepu_matrix.M31 = Mat.C1
            bepu_matrix.M32 = Mat.C2
            bepu_matrix.M33 = Mat.C3
            bepu_matrix.M34 = 0.0F

            bepu_matrix.M41 = 0.0F
            bepu_matrix.M42 = 0.0F
            bepu_matrix.M43 = 0.0F
            bepu_matrix.M44 = 1.0F

            Return bepu_matrix
        End Function

        ''' <summary>
        ''' Goes through the 3x3 conversion above, so the quaternion follows the same transposed
        ''' convention as the converted matrices.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Function Convert_Quaternion(ByVal Quat As Assimp.Quaternion) As Quaternion
            Return Quaternion.RotationMatrix(Convert_Matrix(Quat.GetMatrix))
        End Function
    End Class
#End Region

#Region "File"
    Public NotInheritable Class Files
        ''' <summary>
        ''' True when the file exists but cannot be opened for reading. File.Open with these
        ''' arguments asks for FileShare.None, so any other open handle, even a read-only one,
        ''' causes an IOException and a True result. Exceptions that are not IOException, such as
        ''' UnauthorizedAccessException, propagate to the caller.
        ''' </summary>
        Public Shared Function FileIsOpen(ByVal filename As String) As Boolean
            If Not File.Exists(filename) Then
                Return False
            End If

            Dim stream As FileStream

            Try
                stream = File.Open(filename, FileMode.Open, FileAccess.Read)
                stream.Close()

                Return False
            Catch ex As IOException
                Return True
            End Try

        End Function

        ''' <summary>
        ''' Looks for filename in the directory part of Folder and in all its subdirectories at any
        ''' depth, and returns the first full path found, or Nothing. SubFolderFirst decides whether
        ''' that directory is checked before or after the subdirectories. Example: Folder
        ''' "C:\Models\tree.obj" and filename "bark.png" check "C:\Models\bark.png" first and then
        ''' each subdirectory of "C:\Models".
        ''' </summary>
        Public Shared Function SearchFile(ByVal Folder As String, ByVal filename As String, ByVal SubFolderFirst As Boolean) As String
            ' Nothing, an empty string and the literal "empty" are rejected before any path call.
            If String.IsNullOrEmpty(Folder) OrElse (Folder = "empty") Then
                Return Nothing
            End If

            ' Only the directory part is kept, so a folder path without a trailing separator loses
            ' its last segment: "C:\Models" becomes "C:\".
            Folder = IO.Path.GetDirectoryName(Folder)

            If String.IsNullOrEmpty(IO.Path.GetExtension(Folder)) Then Folder += "\"

            ' With SubFolderFirst False, the starting directory is checked here, before the
            ' existence check and the subdirectory scan.
            If Not SubFolderFirst Then If File.Exists(Folder & filename) Then Return Folder & filename
            If Not Directory.Exists(IO.Path.GetDirectoryName(Folder)) Then Return Nothing

            Dim tabDir As ObjectModel.ReadOnlyCollection(Of String) = Nothing
            ' GetDirectories with SearchAllSubDirectories lists every nested directory but not the
            ' starting one, which is why the starting directory is checked separately, before or
            ' after this loop.
            tabDir = My.Computer.FileSystem.GetDirectories(IO.Path.GetDirectoryName(Folder), FileIO.SearchOption.SearchAllSubDirectories)

            Dim SubFolder As String = Nothing

            ' The first match in enumeration order wins, so if the same file name exists in two
            ' subdirectories, the result depends on the order the file system returns them.
            For Each SubFolder In tabDir
                If File.Exists(SubFolder & "\" & filename) Then Return SubFolder & "\" & filename
            Next

            ' With SubFolderFirst True, the starting directory is tried only after every
            ' subdirectory has missed.
            If SubFolderFirst Then If File.Exists(Folder & filename) Then Return Folder & filename

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds a path string only; nothing is renamed on disk. Example: "C:\a\tree.obj" and
        ''' "oak" give "C:\a\oak.obj".
        ''' </summary>
        Public Shared Function RenameFilePath(ByVal FullPath As String, ByVal NewName As String) As String
            ' Get the directory of the file path.
            Dim directoryPath As String = System.IO.Path.GetDirectoryName(FullPath)

            ' Get the original file name.
            Dim originalFileName As String = System.IO.Path.GetFileNameWithoutExtension(FullPath)

            ' Get the file extension.
            Dim fileExtension As String = System.IO.Path.GetExtension(FullPath)

            ' Combine the directory path, new name, and file extension to get the new file path.
            Dim newFilePath As String = System.IO.Path.Combine(directoryPath, NewName & fileExtension)

            Return newFilePath
        End Function

        ''' <summary>
        ''' Deletes the given directory only when it holds no files and no subdirectories. It does
        ''' not descend, so a folder that contains only empty subfolders is kept. A missing path
        ''' makes GetFiles throw DirectoryNotFoundException.
        ''' </summary>
        Public Shared Sub RemoveEmptyFolders(ByVal path As String)
            ' Create a new DirectoryInfo object for the specified path.
            Dim directoryInfo As New IO.DirectoryInfo(path)

            ' Get all the files in the current directory.
            Dim files As IO.FileInfo() = directoryInfo.GetFiles()

            ' Get all the folders in the current directory.
            Dim folders As IO.DirectoryInfo() = directoryInfo.GetDirectories()

            ' Check if there are no files and subfolders in the current directory.
            If files.Count = 0 AndAlso folders.Count = 0 Then
                ' The folder is empty, so delete it.
                directoryInfo.Delete()
            End If
        End Sub
    End Class
#End Region

#Region "Mesh"
    Friend NotInheritable Class Meshs
        ''' <summary>
        ''' Builds a UV sphere of the given radius. Subdivision sets the number of latitude bands
        ''' (slices), and twice that number sets the columns around (stacks); below 3 the method
        ''' returns without touching the arrays. The loop names are the reverse of the counts they
        ''' run over: stack walks slices + 1 rows from bottom to top, and slice walks stacks + 1
        ''' columns around. Only Position, Normal and TexCoord are written.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Friend Shared Sub Create_Sphere(ByVal radius As Single, ByVal Subdivision As Integer, ByRef vertices() As Vertices.Vertex, ByRef indices() As UInteger)
            If Subdivision < 3 Then Return

            Dim slices As Integer = Subdivision
            Dim stacks As Integer = Subdivision * 2

            ReDim vertices((slices + 1) * (stacks + 1))
            ReDim indices((slices) * (stacks + 1) * 6)

            Dim indexCount As Integer = 0

            ' Create sphere vertices
            For stack = 0 To slices
                ' The V texture coordinate runs from 1 on the bottom row to 0 on the top row.
                Dim phi As Single = 1.0F - CSng(stack / slices)

                ' theta goes from -π/2 on row 0 to π/2 on the last row, so sinTheta is the height
                ' and cosTheta the ring radius. Example: Subdivision 3 gives rows at -90, -30, 30
                ' and 90 degrees.
                Dim theta As Single = CSng(stack * Math.PI / slices - Math.PI / 2.0F)
                Dim sinTheta As Single = CSng(Math.Sin(theta))
                Dim cosTheta As Single = CSng(Math.Cos(theta))

                For slice = 0 To stacks
                    ' VB's / always divides in floating point, so U is a fraction from 0 to 1. The
                    ' first and last columns land on the same position with U 0 and U 1, which
                    ' gives the texture seam its own vertices.
                    Dim u As Single = slice / stacks
                    Dim v As Single = CSng(slice * 2.0 * Math.PI / stacks)
                    Dim sinV As Single = CSng(Math.Sin(v))
                    Dim cosV As Single = CSng(Math.Cos(v))

                    ' Scale X and Z by cos(theta) to maintain shape
                    sinV *= cosTheta
                    cosV *= cosTheta

                    ' A point on the unit sphere, used as the normal and, scaled by radius, as the
                    ' position.
                    Dim N As New Vector3(sinV, sinTheta, cosV)

                    ' Define vertex
                    vertices(indexCount).Normal = N
                    vertices(indexCount).TexCoord = New Vector2(u, phi)
                    vertices(indexCount).Position = N * radius

                    indexCount += 1
                Next
            Next

            ' Create sphere face indices
            Dim stackSize As Integer = stacks + 1
            Dim indexed As Integer = 0

            For stack = 0 To slices - 1
                For slice = 0 To stacks

                    ' topLeft is the next row up, and topRight is the next column, wrapped with
                    ' Mod so the last column joins column 0. Example: Subdivision 3 gives
                    ' stackSize 7, and row 0, column 6 makes the triangles 6, 13, 0 and 0, 13, 7.
                    Dim topLeft As Integer = stack + 1
                    Dim topRight As Integer = (slice + 1) Mod stackSize

                    ' 1st face
                    indices(indexed) = CUInt(stack * stackSize + slice) : indexed += 1
                    indices(indexed) = CUInt(topLeft * stackSize + slice) : indexed += 1
                    indices(indexed) = CUInt(stack * stackSize + topRight) : indexed += 1

                    ' 2nd face
                    indices(indexed) = CUInt(stack * stackSize + topRight) : indexed += 1
                    indices(indexed) = CUInt(topLeft * stackSize + slice) : indexed += 1
                    indices(indexed) = CUInt(topLeft * stackSize + topRight) : indexed += 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Per-vertex tangents from positions, texture coordinates and triangle indices, written
        ''' into Tangent.XYZ with the handedness in Tangent.W. The tangent (sdir) and bitangent
        ''' (tdir) of each triangle are summed into tan1 and tan2 for its three vertices; each
        ''' vertex's summed tangent is then made perpendicular to its normal and normalised. Normals
        ''' must already be set, and Indices is read three at a time, so its length must be a
        ''' multiple of 3.
        ''' </summary>
        Friend Shared Sub Compute_Tangent(ByRef Vertices() As Vertices.Vertex, ByRef Indices() As Integer, ByVal IsMirrored As Boolean)
            Dim vPosition0, vPosition1, vPosition2 As Vector3
            Dim vTexture0, vTexture1, vTexture2 As Vector2
            Dim x1, x2, y1, y2, z1, z2 As Single
            Dim s1, s2, t1, t2, r As Single
            Dim sdir, tdir As Vector3

            Dim tan1(Vertices.Count - 1) As Vector3
            Dim tan2(Vertices.Count - 1) As Vector3

            Dim OldGamma As Single
            Dim Index_A, Index_B, Index_C As Integer

            For a = 0 To Indices.Length - 1 Step 3
                Index_A = Indices(a) : Index_B = Indices(a + 1) : Index_C = Indices(a + 2)

                vPosition0 = Vertices(Index_A).Position
                vPosition1 = Vertices(Index_B).Position
                vPosition2 = Vertices(Index_C).Position

                vTexture0 = Vertices(Index_A).TexCoord
                vTexture1 = Vertices(Index_B).TexCoord
                vTexture2 = Vertices(Index_C).TexCoord

                x1 = vPosition1.X - vPosition0.X
                x2 = vPosition2.X - vPosition0.X
                y1 = vPosition1.Y - vPosition0.Y
                y2 = vPosition2.Y - vPosition0.Y
                z1 = vPosition1.Z - vPosition0.Z
                z2 = vPosition2.Z - vPosition0.Z

                s1 = vTexture1.X - vTexture0.X
                s2 = vTexture2.X - vTexture0.X
                t1 = vTexture1.Y - vTexture0.Y
                t2 = vTexture2.Y - vTexture0.Y

                ' Determinant of the UV edge matrix. A triangle whose UVs are collinear gives 0,
                ' so r becomes 0 and the triangle adds nothing to its vertices' sums.
                OldGamma = (s1 * t2 - s2 * t1)
                If OldGamma = 0.0F Then
                    r = 0.0F
                Else
                    r = 1.0F / OldGamma
                End If

                ' Example: positions (0,0,0), (2,0,0), (0,2,0) with UVs (0,0), (1,0), (0,1) give
                ' x1 2, y2 2, s1 1, t2 1, determinant 1, sdir (2,0,0) and tdir (0,2,0).
                sdir = New Vector3((t2 * x1 - t1 * x2) * r, (t2 * y1 - t1 * y2) * r, (t2 * z1 - t1 * z2) * r)
                tdir = New Vector3((s1 * x2 - s2 * x1) * r, (s1 * y2 - s2 * y1) * r, (s1 * z2 - s2 * z1) * r)

                tan1(Index_A) += sdir
                tan1(Index_B) += sdir
                tan1(Index_C) += sdir

                tan2(Index_A) += tdir
                tan2(Index_B) += tdir
                tan2(Index_C) += tdir
            Next

            Dim n, t As Vector3

            ' Second pass, per vertex, over the sums gathered above.
            For a = 0 To Vertices.Count - 1
                n = Vertices(a).Normal
                t = tan1(a)

                ' Gram-Schmidt orthogonalize
                Dim tangent As Vector3 = Vector3.Normalize(t - n * Vector3.Dot(n, t))
                ' The handedness test below uses the raw sum t, not the orthogonalised tangent.
                ' Example: normal (0,0,1) and t (2,0,0) give n x t = (0,2,0), whose dot product
                ' with tdir (0,2,0) is 4, so W is 1.
                Vertices(a).Tangent.XYZ = tangent

                ' Calculate handedness
                If Vector3.Dot(Vector3.Cross(n, t), tan2(a)) < (0.0F) Then
                    Vertices(a).Tangent.W = -1.0F
                Else
                    Vertices(a).Tangent.W = 1.0F
                End If

                ' Invert if vertices textures are mirored
                If IsMirrored Then Vertices(a).Tangent.W *= (-1.0F)
            Next
        End Sub

    End Class
#End Region

#Region "Images"
    Public NotInheritable Class Images
        ''' <summary>
        ''' Largest size with the image's aspect ratio that fits the viewport, returned as (width,
        ''' height). An image wider than the viewport fills its width; any other image fills its
        ''' height. Example: 1920x1080 (ratio 1.78) in 800x800 gives (800, 450). VB's / on Integers
        ''' divides in floating point, so a zero height gives an infinite ratio instead of throwing.
        ''' </summary>
        Public Shared Function Fit_Image(ByVal Image_Width As Integer, ByVal Image_Height As Integer, ByVal Viewport_Width As Integer, ByVal Viewport_Height As Integer) As Vector2
            Dim image_ratio As Single = Image_Width / Image_Height
            Dim viewport_ratio As Single = Viewport_Width / Viewport_Height
            Dim target As Vector2

            If image_ratio > viewport_ratio Then
                target.X = Viewport_Width
                target.Y = Viewport_Width * (1 / image_ratio)
            Else
                target.X = Viewport_Height * image_ratio
                target.Y = Viewport_Height
            End If

            Return target
        End Function

        ''' <summary>
        ''' Scales the bitmap with the Bitmap(Image, Size) constructor. With DisposeOriginal, the
        ''' source is disposed and, through ByRef, the caller's variable is set to Nothing, so no
        ''' disposed bitmap is left behind in it.
        ''' </summary>
        Public Shared Function Resize_Bitmap(ByRef myBitmap As Drawing.Bitmap, width%, height%, DisposeOriginal As Boolean) As Drawing.Bitmap
            Dim resizedBitmap As New Bitmap(myBitmap, New Drawing.Size(width, height))

            If DisposeOriginal Then
                myBitmap.Dispose()
                myBitmap = Nothing
            End If

            Return resizedBitmap
        End Function

    End Class
#End Region

#Region "Datas"
    Public NotInheritable Class Datas
        ''' <summary>
        ''' Calls the C runtime memcpy: copies count bytes from src to dest with no bounds checks,
        ''' and the two regions must not overlap, as memcpy requires.
        ''' </summary>
        <Runtime.InteropServices.DllImport("msvcrt.dll", EntryPoint:="memcpy", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)>
        Friend Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal count As Integer)
        End Sub

        ''' <summary>
        ''' Copies a structure's marshalled form into a new byte array of Marshal.SizeOf bytes,
        ''' going through a temporary unmanaged buffer that is freed after the copy.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function StructureToByte(ByVal [struct] As Object) As Byte()
            Dim _byte(Runtime.InteropServices.Marshal.SizeOf([struct]) - 1) As Byte
            Dim pData As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf([struct]))

            ' StructureToPtr writes the marshalled layout, which can differ from the managed one;
            ' Marshal.SizeOf measures that same marshalled layout, so the sizes agree.
            Runtime.InteropServices.Marshal.StructureToPtr([struct], pData, True)
            Runtime.InteropServices.Marshal.Copy(pData, _byte, 0, Runtime.InteropServices.Marshal.SizeOf([struct]))
            Runtime.InteropServices.Marshal.FreeHGlobal(pData)

            Return _byte
        End Function

        ''' <summary>
        ''' Same copy into a caller-supplied array. SizeInByte bytes are allocated and copied, so
        ''' SizeInByte must be at least the structure's marshalled size and ByteArray at least
        ''' SizeInByte long.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Sub StructureToByte(ByVal [struct] As Object, ByVal SizeInByte As Integer, ByRef ByteArray() As Byte)
            Dim pData As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(SizeInByte)

            Runtime.InteropServices.Marshal.StructureToPtr([struct], pData, True)
            Runtime.InteropServices.Marshal.Copy(pData, ByteArray, 0, SizeInByte)
            Runtime.InteropServices.Marshal.FreeHGlobal(pData)
        End Sub

        ''' <summary>
        ''' Copies field values from struct1 into struct2 by marshalling struct1 to unmanaged memory
        ''' and reading it back with struct2's layout. This PtrToStructure overload fills an
        ''' existing object, which the framework requires to be an instance of a class with
        ''' sequential or explicit layout.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Sub StructureToStructure(ByVal [struct1] As Object, ByVal [struct2] As Object)
            Dim pData As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf([struct1]))

            Runtime.InteropServices.Marshal.StructureToPtr([struct1], pData, True)
            Runtime.InteropServices.Marshal.PtrToStructure(pData, [struct2])
            Runtime.InteropServices.Marshal.FreeHGlobal(pData)
        End Sub
    End Class
#End Region

#Region "String"
    Public NotInheritable Class Useful

#Region "Useful"
        ''' <summary>
        ''' Twelve triangles as index triples, two for each group of four consecutive indices: 3, 2,
        ''' 1 and 3, 1, 0 for the first group, with each later group offset by 4, covering indices 0
        ''' to 23.
        ''' </summary>
        Friend Shared indices() As Integer = {
                3, 2, 1,
                3, 1, 0,
                7, 6, 5,
                7, 5, 4,
                11, 10, 9,
                11, 9, 8,
                15, 14, 13,
                15, 13, 12,
                19, 18, 17,
                19, 17, 16,
                23, 22, 21,
                23, 21, 20
            }

        ''' <summary>
        ''' Regex test for Words as a whole space-delimited word: at the start followed by a space,
        ''' between spaces, or at the end after a space. Words goes into the pattern unescaped, so
        ''' "door|window" tests either word, and regex characters in it act as syntax. Text is
        ''' lower-cased but Words is not, so Words needs lower-case letters. Text that is only the
        ''' word, such as "door", matches none of the three patterns and returns False.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function ContainWord(ByVal Text As String, ByVal Words As String) As Boolean
            Dim sPattern As String = "^(" & Words & ") "

            If System.Text.RegularExpressions.Regex.IsMatch(Text.ToLower, sPattern) Then Return True

            sPattern = " (" & Words & ") "
            If System.Text.RegularExpressions.Regex.IsMatch(Text.ToLower, sPattern) Then Return True

            sPattern = " (" & Words & ")$"
            If System.Text.RegularExpressions.Regex.IsMatch(Text.ToLower, sPattern) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Swaps Front and Back; every other mode comes back as Back.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Invert_Cull(ByVal Cull As eCullMode) As eCullMode
            Select Case Cull
                Case eCullMode.Front : Return eCullMode.Back
                Case eCullMode.Back : Return eCullMode.Front
                Case Else : Return eCullMode.Back
            End Select
        End Function

        ''' <summary>
        ''' Case-sensitive Enum.Parse: an unknown name throws ArgumentException, and a numeric
        ''' string is accepted as the underlying value.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function TextToEnum(Of T)(ByVal text As String) As T
            Return [Enum].Parse(GetType(T), text)
        End Function
#End Region

    End Class
#End Region

#Region "Text"
    Public NotInheritable Class Text
        ''' <summary>
        ''' Pixel size of possibly multi-line text. Colour codes are stripped with Clean_Text; the
        ''' width is the longest line's character count times CharSize.X times Scale, and the height
        ''' is the line count times CharSize.Y times Scale. Example: "abc" with CharSize (8, 16) and
        ''' Scale 2 gives (48, 32).
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Text_Size(ByVal Text As String, ByVal Scale As Single, ByVal ColorSeparator As String, ByVal CharSize As Vector2) As Vector2
            Dim textSansCouleur As String = Clean_Text(Text, ColorSeparator), SizeX As Integer

            ' On compte tout d'abord le nombre de lignes du texte
            Dim NombresSauts = System.Text.RegularExpressions.Regex.Matches(Text, "\n").Count + 1

            ' Lines are counted on the original text by "\n" but measured in the cleaned text by
            ' Environment.NewLine, each search starting one character after the previous match.
            Dim i As Integer, position As Integer, ligneSize As Integer
            For i = 0 To NombresSauts - 1
                ' On calcul la longueur de chaque ligne
                ligneSize = textSansCouleur.IndexOf(Environment.NewLine, position)
                If ligneSize = -1 Then
                    SizeX = Math.Max(SizeX, textSansCouleur.Length - position)
                Else
                    SizeX = Math.Max(SizeX, ligneSize - position)
                End If
                position = ligneSize + 1
            Next

            Return New Vector2(SizeX * CharSize.X * Scale, NombresSauts * CharSize.Y * Scale)
        End Function

        ''' <summary>
        ''' Removes every span that starts and ends with ColorSeparator, both separators included,
        ''' scanning left to right. Example: with "~", "~-65536~Hi ~-16776961~there" becomes "Hi
        ''' there". The search resumes at p, where the removed span began, so the text that slid
        ''' into that spot is examined next.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Clean_Text(ByVal text As String, ByVal ColorSeparator As String) As String
            Dim p As Integer, p2 As Integer

            Do
                p = text.IndexOf(ColorSeparator, p, StringComparison.Ordinal)
                p2 = text.IndexOf(ColorSeparator, p + 1, StringComparison.Ordinal)

                'Ce caractère n'existe pas (an unmatched separator is kept as text)
                If p = -1 OrElse p2 = -1 Then
                    Exit Do
                End If

                ' Removing p2 - p + 1 characters takes both separators along with the code between
                ' them. Example: p 0 and p2 7 in "~-65536~Hi" remove eight characters.
                text = text.Remove(p, p2 - p + 1)
            Loop

            Return text
        End Function

        ''' <summary>
        ''' Wraps text to Size pixels by replacing spaces with line breaks. max is the number of
        ''' characters that fit: Size 100 with CharSize.X 8 and Scale 1 gives Floor(12.5) = 12.
        ''' Colour tags here are delimited by "#", whatever separator the other text functions use.
        ''' A break only ever replaces a space, so a run of characters with no space is never cut.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Shared Function Word_Split(ByVal text As String, ByVal Size As Integer, ByVal Scale As Single, ByVal CharSize As Vector2) As String
            Dim max As Integer
            Dim curChar As Integer
            Dim lineLength As Integer
            Dim currentChar As Char

            max = CInt(Math.Floor(Size / (CharSize.X * Scale)))

            ' Empty text returns here, because the loop reads text.Chars(0) before its first
            ' length check.
            If text.Length = 0 Then
                Return text
            End If

            Do
                currentChar = text.Chars(curChar)

                If currentChar = "#"c Then
                    Dim tag_end As Integer = text.IndexOf("#", curChar + 1, StringComparison.Ordinal)
                    ' An unmatched separator is kept as text, as Clean_Text keeps it.
                    If tag_end <> -1 Then curChar = tag_end + 1
                End If

                If currentChar = vbCr OrElse currentChar = vbLf Then
                    'Le caractère est un retour de ligne
                    lineLength = 0
                Else
                    lineLength += 1
                End If

                ' When the line reaches max characters, a break goes at the last space found, and
                ' lineLength restarts for the new line.
                If lineLength >= max Then
                    ' LastIndexOf searches backwards from curChar, so the break falls on the last
                    ' space at or before the current character, which can lie in an earlier word.
                    Dim Position As Integer = text.LastIndexOf(" ", curChar)

                    ' Replacing one space with vbCrLf makes the text one character longer.
                    If Position > -1 Then
                        text = text.Remove(Position, 1)
                        text = text.Insert(Position, vbCrLf)
                        lineLength = 0
                        curChar -= 2
                    End If
                End If
                curChar += 1
            Loop While curChar <= text.Length - 1

            Return text
        End Function
    End Class
#End Region

#Region "PerlinNoise"
    ''' <summary>
    ''' Value noise. NoiseGeneration hashes a random value at each integer lattice point, Smooth
    ''' blends the four surrounding points with cosine interpolation, and Noise sums that over
    ''' several octaves. Seed is drawn at construction and again by GenerateNoise, so the same
    ''' coordinates give different values after either; it cannot be set from outside the class.
    ''' </summary>
    Public Class PerlinNoise
        Private _Seed As Integer

        Public Property Seed As Integer
            Get
                Return _Seed
            End Get
            Private Set(value As Integer)
                _Seed = value
            End Set
        End Property

        ''' <summary>
        ''' These four settings are read on every Noise call, so changing one affects later values
        ''' without any regeneration.
        ''' </summary>
        Public Property Octaves As Integer
        Public Property Amplitude As Double
        Public Property Persistence As Double
        Public Property Frequency As Double

        Public Sub New()
            Dim random As New Random()

            ' Random.Next(Integer.MaxValue) returns 0 to Integer.MaxValue - 1, so the seed is
            ' never negative.
            Seed = random.Next(Integer.MaxValue)
            Octaves = 6
            Amplitude = 12
            Frequency = 0.045
            Persistence = 0.3
        End Sub

        ''' <summary>
        ''' Replaces all four settings and draws a new Seed. iAmplitude is an Integer, so a
        ''' fractional amplitude cannot be set through this method.
        ''' </summary>
        Public Sub GenerateNoise(iOctaves As Integer, iAmplitude As Integer, iFrequency As Double, iPersistence As Double)
            Dim random As New Random()

            Seed = random.Next(Integer.MaxValue)
            Octaves = iOctaves
            Amplitude = iAmplitude
            Frequency = iFrequency
            Persistence = iPersistence
        End Sub

        ''' <summary>
        ''' Sums Smooth over Octaves octaves; each octave doubles the frequency and multiplies the
        ''' amplitude by Persistence. With the defaults the amplitudes are 12, 3.6, 1.08, 0.324,
        ''' 0.0972 and 0.02916, about 17.1 in total, while the sum is clamped to ±2.4 before
        ''' dividing, so the result lies in -1 to 1.
        ''' </summary>
        Public Function Noise(x As Integer, y As Integer) As Double
            Dim total As Double = 0
            ' Working copies, so the stored Frequency and Amplitude stay unchanged between calls.
            Dim currentFrequency As Double = Frequency
            Dim currentAmplitude As Double = Amplitude
            Dim i As Integer = 0
            While i < Octaves

                ' The integer coordinates are scaled by the octave's frequency. Example: x 10 at
                ' the default frequency 0.045 samples 0.45, between lattice points 0 and 1.
                total += Smooth(x * currentFrequency, y * currentFrequency) * currentAmplitude
                currentFrequency *= 2
                currentAmplitude *= Persistence

                Threading.Interlocked.Increment(i)

            End While

            ' Normalize the total value to be between -1 and 1
            If total < -2.4 Then
                total = -2.4
            ElseIf total > 2.4 Then
                total = 2.4
            End If
            Return total / 2.4
        End Function

        ''' <summary>
        ''' Integer hash of a lattice point, shifted by Seed. Masking with &amp;H7FFFFFFF keeps it
        ''' non-negative; dividing by 2^30 gives [0,2), so the result lies in (-1,1]. Only the low
        ''' 31 bits are kept, so the products are taken in Long on those bits and wrap instead of
        ''' overflowing.
        ''' </summary>
        Public Function NoiseGeneration(x As Integer, y As Integer) As Double
            Dim n As Integer = x + y * 57
            ' << on an Integer drops the bits shifted past the top and raises no overflow, so this
            ' step works for any n.
            n = (n << 13) Xor n
            Dim m As Long = n And &H7FFFFFFF
            m = ((m * m And &H7FFFFFFF) * 15731 + 789221) And &H7FFFFFFF
            Return 1.0 - ((m * (n And &H7FFFFFFF) + Seed) And &H7FFFFFFF) / 1073741824.0
        End Function

        ''' <summary>
        ''' Cosine blend: the weight (1 - cos(aπ)) / 2 is 0 at a = 0, 0.5 at a = 0.5 and 1 at a = 1,
        ''' so the result moves from x to y with zero slope at both ends.
        ''' </summary>
        Private Function Interpolate(x As Double, y As Double, a As Double) As Double
            Dim Angle As Double = (1 - Math.Cos(a * Math.PI)) * 0.5
            Return x * (1 - Angle) + y * Angle
        End Function

        ''' <summary>
        ''' Samples the four lattice points around (x, y), blends along x on the lower and upper
        ''' rows, then blends the two along y. Math.Floor returns a Double that is converted to the
        ''' Integer parameters; floors are whole numbers, so the conversion is exact within Integer
        ''' range.
        ''' </summary>
        Private Function Smooth(x As Double, y As Double) As Double
            Dim v1 As Double = NoiseGeneration(Math.Floor(x), Math.Floor(y))
            Dim v2 As Double = NoiseGeneration(Math.Floor(x) + 1, Math.Floor(y))
            Dim v3 As Double = NoiseGeneration(Math.Floor(x), Math.Floor(y) + 1)
            Dim v4 As Double = NoiseGeneration(Math.Floor(x) + 1, Math.Floor(y) + 1)

            ' x - Math.Floor(x) is the fractional position, from 0 up to just below 1, so on a
            ' lattice point the blend returns v1 exactly.
            Dim i1 As Double = Interpolate(v1, v2, x - Math.Floor(x))
            Dim i2 As Double = Interpolate(v3, v4, x - Math.Floor(x))

            Return Interpolate(i1, i2, y - Math.Floor(y))
        End Function
    End Class
#End Region

#Region "Picking"
    Public NotInheritable Class Picking

#Region "Picking"
        ''' <summary>
        ''' Casts a ray from the mouse through the active camera and tests the actor: first against
        ''' its bounding box, then, unless Mode asks for a box-only answer, against every triangle
        ''' of its submesh in world space, keeping the nearest hit. At most one PickingResult is
        ''' appended, and Result is created when it is Nothing, so one list can be passed through
        ''' several actors.
        ''' </summary>
        Friend Shared Sub Picking_Mesh(ByVal Manager As Manager.TZManager, ByVal Actor As Scene.TZActor, ByVal MouseX As Integer, ByVal MouseY As Integer, ByVal Mode As ePickingMode, ByRef Result As List(Of TZGlobal.Vertices.PickingResult))
            Dim Ray_Screen As New Ray

            ' Ray.Picking takes the mouse position, the engine viewport, the active camera's
            ' projection and view matrices, and an identity world matrix.
            Ray_Screen = Ray.Picking(MouseX, MouseY, Manager.mEngine.Viewport, Manager.mEngine.mCamera_Active.Matrix_Projection, Manager.mEngine.mCamera_Active.Matrix_View, Matrix.Identity)

            Dim Box_Result As New TZGlobal.Vertices.PickingResult
            Dim Mesh_Result As New TZGlobal.Vertices.PickingResult

            ' The box test also fills Box_Result.Distance, which the box-only modes use directly
            ' as the result distance.
            Dim BoudingBox_boolean As Boolean = Ray.Intersect(Ray_Screen, Actor.mGeometry_BoundingBox, Box_Result.Distance)

            If BoudingBox_boolean Then
                If (Mode = ePickingMode.BoundingBox_Mesh) OrElse (Mode = ePickingMode.BoundingBox_SubMesh) Then
                    Mesh_Result.BarycentricU = 0.0F
                    Mesh_Result.BarycentricV = 0.0F
                    Mesh_Result.Indice = -1
                    Mesh_Result.Vertex1 = Vector3.Zero
                    Mesh_Result.Vertex2 = Vector3.Zero
                    Mesh_Result.Vertex3 = Vector3.Zero

                    Select Case Mode
                        ' The Mesh modes report the parent actor and the SubMesh modes the actor
                        ' itself; the triangle branch below makes the same split.
                        Case ePickingMode.BoundingBox_Mesh : Mesh_Result.Actor = Actor.Parent
                        Case ePickingMode.BoundingBox_SubMesh : Mesh_Result.Actor = Actor
                    End Select

                    Mesh_Result.Distance = Box_Result.Distance
                Else
                    Mesh_Result = New TZGlobal.Vertices.PickingResult
                    Box_Result = New TZGlobal.Vertices.PickingResult

                    Dim submesh As Component.TZSubMesh = Actor.GetSubMesh

                    ' From here on, the flag means a triangle was hit, so a box hit with no
                    ' triangle hit adds nothing.
                    BoudingBox_boolean = False

                    Dim Distance_Minimal As Single = Single.MaxValue
                    Dim p1, p2, p3 As Integer
                    Dim v1, v2, v3 As Vector3

                    ' Triangle count by integer division. The BEPU index and vertex arrays are
                    ' read here, and each vertex is moved to world space with Actor.Matrix_Absolut
                    ' before the ray test.
                    For a = 0 To submesh.mIndexCount \ 3 - 1
                        p1 = submesh.mBEPU_Indices(a * 3) : p2 = submesh.mBEPU_Indices(a * 3 + 1) : p3 = submesh.mBEPU_Indices(a * 3 + 2)

                        v1 = Vector3.TransformCoordinate(Vector3.FromBEPU(submesh.mBEPU_Vertices(p1)), Actor.Matrix_Absolut)
                        v2 = Vector3.TransformCoordinate(Vector3.FromBEPU(submesh.mBEPU_Vertices(p2)), Actor.Matrix_Absolut)
                        v3 = Vector3.TransformCoordinate(Vector3.FromBEPU(submesh.mBEPU_Vertices(p3)), Actor.Matrix_Absolut)

                        ' Box_Result is reused as scratch space for each triangle's distance and
                        ' barycentric pair.
                        If Ray.Intersect(Ray_Screen, v1, v2, v3, Box_Result.Distance, Box_Result.BarycentricU, Box_Result.BarycentricV) Then
                            ' With Front culling, a hit triangle whose normal points against the
                            ' camera direction (negative dot product) is skipped.
                            If submesh.Material.CullMode = eCullMode.Front Then
                                If Vector3.Dot(Manager.mEngine.mCamera_Active.Direction, TZGlobal.Maths.Get_Normal(v1, v2, v3)) < 0.0F Then
                                    Continue For
                                End If
                            ElseIf submesh.Material.CullMode = eCullMode.Back Then
                                If Vector3.Dot(Manager.mEngine.mCamera_Active.Direction, TZGlobal.Maths.Get_Normal(v1, v2, v3)) > 1.0F Then
                                    Continue For
                                End If
                            End If

                            ' Distance_Minimal starts at Single.MaxValue, so the first hit is
                            ' kept, and each later hit replaces it only when it is nearer.
                            If Box_Result.Distance < Distance_Minimal OrElse Box_Result.Distance < 0.0F Then
                                BoudingBox_boolean = True

                                Mesh_Result.Vertex1 = v1
                                Mesh_Result.Vertex2 = v2
                                Mesh_Result.Vertex3 = v3

                                Select Case Mode
                                    Case ePickingMode.SubMesh
                                        Mesh_Result.Actor = Actor
                                    Case ePickingMode.Mesh
                                        Mesh_Result.Actor = Actor.Parent
                                End Select

                                ' Indice is p1, the first vertex index of the triangle in the
                                ' submesh's own vertex array, not a triangle number.
                                Mesh_Result.Indice = p1
                                Mesh_Result.Distance = Box_Result.Distance
                                Mesh_Result.BarycentricU = Box_Result.BarycentricU
                                Mesh_Result.BarycentricV = Box_Result.BarycentricV
                                Distance_Minimal = Mesh_Result.Distance
                            End If
                        End If
                    Next
                End If
            End If

            If BoudingBox_boolean Then
                If Result Is Nothing Then Result = New List(Of TZGlobal.Vertices.PickingResult)

                Result.Add(Mesh_Result)
            End If
        End Sub

        ''' <summary>
        ''' Tests only the actor's bounding box; on a hit, appends a result for the actor itself
        ''' with Indice -1, zero vertices and the box distance.
        ''' </summary>
        Friend Shared Sub Picking_SkinnedMesh(ByVal Manager As Manager.TZManager, ByVal Actor As Scene.TZActor, ByVal MouseX As Integer, ByVal MouseY As Integer, ByVal Mode As ePickingMode, ByRef Result As List(Of TZGlobal.Vertices.PickingResult))
            Dim Mesh_Result As New TZGlobal.Vertices.PickingResult

            Dim Ray_Screen As Ray = Ray.Picking(MouseX, MouseY, Manager.mEngine.Viewport, Manager.mEngine.mCamera_Active.Matrix_Projection, Manager.mEngine.mCamera_Active.Matrix_View, Matrix.Identity)
            Dim Box_Result As New TZGlobal.Vertices.PickingResult

            If Ray.Intersect(Ray_Screen, Actor.mGeometry_BoundingBox, Box_Result.Distance) Then
                Mesh_Result.BarycentricU = 0.0F
                Mesh_Result.BarycentricV = 0.0F
                Mesh_Result.Indice = -1
                Mesh_Result.Vertex1 = Vector3.Zero
                Mesh_Result.Vertex2 = Vector3.Zero
                Mesh_Result.Vertex3 = Vector3.Zero
                Mesh_Result.Actor = Actor
                Mesh_Result.Distance = Box_Result.Distance

                If Result Is Nothing Then Result = New List(Of TZGlobal.Vertices.PickingResult)

                Result.Add(Mesh_Result)
            End If
        End Sub

        ''' <summary>
        ''' Bounding-box pick for sprites. On a hit, the three vertices are corners of the box's
        ''' minimum-Z face, at (Min.X, Min.Y), (Min.X, Max.Y) and (Max.X, Max.Y), and Indice is 0.
        ''' </summary>
        Friend Shared Sub Picking_Sprites(ByVal Manager As Manager.TZManager, ByVal Actor As Scene.TZActor, ByVal MouseX As Integer, ByVal MouseY As Integer, ByVal Mode As ePickingMode, ByRef Result As List(Of TZGlobal.Vertices.PickingResult))
            Dim Mesh_Result As New TZGlobal.Vertices.PickingResult
            Dim Distance As Single

            If Ray.Intersect(Ray.Picking(MouseX, MouseY, Manager.mEngine.Viewport, Manager.mEngine.mCamera_Active.Matrix_Projection, Manager.mEngine.mCamera_Active.Matrix_View, Matrix.Identity), Actor.mGeometry_BoundingBox, Distance) Then
                Mesh_Result.Vertex1 = Actor.mGeometry_BoundingBox.Min
                Mesh_Result.Vertex2 = New Vector3(Actor.mGeometry_BoundingBox.Min.X, Actor.mGeometry_BoundingBox.Max.Y, Actor.mGeometry_BoundingBox.Min.Z)
                Mesh_Result.Vertex3 = New Vector3(Actor.mGeometry_BoundingBox.Max.X, Actor.mGeometry_BoundingBox.Max.Y, Actor.mGeometry_BoundingBox.Min.Z)
                Mesh_Result.Actor = Actor
                Mesh_Result.BarycentricU = 0.0F
                Mesh_Result.BarycentricV = 0.0F
                Mesh_Result.Distance = Distance
                Mesh_Result.Indice = 0

                If Result Is Nothing Then Result = New List(Of TZGlobal.Vertices.PickingResult)

                Result.Add(Mesh_Result)
            End If
        End Sub

        ''' <summary>
        ''' Picks light and camera actors through the engine's icon box, placed with the actor's
        ''' world matrix. The active camera, matched by Guid, is never picked, and neither is an
        ''' actor whose icon box contains the camera position. A hit reports three corners of the
        ''' actor's own bounding box, as Picking_Sprites does, with the distance measured to the
        ''' icon box.
        ''' </summary>
        Friend Shared Sub Picking_Light_Camera(ByVal Manager As Manager.TZManager, ByVal Actor As Scene.TZActor, ByVal MouseX As Integer, ByVal MouseY As Integer, ByVal Mode As ePickingMode, ByRef Result As List(Of TZGlobal.Vertices.PickingResult))
            Dim GizmoAllowed As Boolean = True
            Dim Ray_Screen As New Ray
            Dim Mesh_Result As New TZGlobal.Vertices.PickingResult

            If Actor.HaveComponent(eComponentType.Camera) Then
                If Actor.GetCamera.mGuid = Manager.mEngine.mCamera_Active.mGuid Then
                    GizmoAllowed = False
                End If
            End If

            Dim Distance As Single

            If GizmoAllowed Then
                Ray_Screen = Ray.Picking(MouseX, MouseY, Manager.mEngine.Viewport, Manager.mEngine.mCamera_Active.Matrix_Projection, Manager.mEngine.mCamera_Active.Matrix_View, Matrix.Identity)

                Dim Box_Gizmo As Geometry.Cube = Manager.mEngine.EntitiesIcons_Box
                Box_Gizmo.Set_Matrix(Actor.Matrix_Absolut)

                If Not Geometry.Cube.Point_Inside(Box_Gizmo, Manager.mEngine.mCamera_Active.Position) Then
                    If Ray.Intersect(Ray_Screen, Box_Gizmo, Distance) Then
                        Mesh_Result.Vertex1 = Actor.mGeometry_BoundingBox.Min
                        Mesh_Result.Vertex2 = New Vector3(Actor.mGeometry_BoundingBox.Min.X, Actor.mGeometry_BoundingBox.Max.Y, Actor.mGeometry_BoundingBox.Min.Z)
                        Mesh_Result.Vertex3 = New Vector3(Actor.mGeometry_BoundingBox.Max.X, Actor.mGeometry_BoundingBox.Max.Y, Actor.mGeometry_BoundingBox.Min.Z)
                        Mesh_Result.Actor = Actor
                        Mesh_Result.BarycentricU = 0.0F
                        Mesh_Result.BarycentricV = 0.0F
                        Mesh_Result.Distance = Distance
                        Mesh_Result.Indice = 0

                        If Result Is Nothing Then Result = New List(Of TZGlobal.Vertices.PickingResult)

                        Result.Add(Mesh_Result)
                    End If
                End If
            End If
        End Sub
#End Region

    End Class
#End Region

#Region "Tableau"
    ''' <summary>
    ''' Growable array that exposes its backing store Data directly. Only the first Count elements
    ''' are live; Data.Length is at least Count and usually larger, so readers must loop to Count,
    ''' not to Data.Length. Clear keeps the storage, while TrueClear replaces it.
    ''' </summary>
    Public Class TZArray(Of T)

        Public Data() As T
        Dim mCount As Integer = 0

        Public Sub New()
            Me.New(Pre_Size:=0)
        End Sub

        ''' <summary>
        ''' Pre_Size is an upper bound, so the array starts with Pre_Size + 1 slots; the
        ''' parameterless constructor gives one slot.
        ''' </summary>
        Public Sub New(Pre_Size As Integer)
            ReDim Data(Pre_Size)
        End Sub

        ''' <summary>
        ''' When the array is full, it grows to upper bound mCount + 10, which adds 11 slots.
        ''' Example: from the default single slot, the second Add grows Data to 12 elements.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub Add(item As T)
            If mCount >= Data.Count Then
                ReDim Preserve Data(mCount + 10)
            End If

            Data(mCount) = item
            mCount += 1
        End Sub

        ''' <summary>
        ''' Grows when the new count would reach or pass the current length, leaving 1001 spare
        ''' slots beyond the added items, then copies item in after the live elements. A Nothing
        ''' item throws at item.Length.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub AddRange(item() As T)
            If (mCount + item.Length) >= Data.Count Then
                ReDim Preserve Data(mCount + item.Length + 1000)
            End If

            Array.Copy(item, 0, Data, mCount, item.Length)
            mCount += item.Length
        End Sub

        ''' <summary>
        ''' Closes the gap by shifting later elements left, then clears the vacated tail slots.
        ''' Example: Count 10 and RemoveRange(2, 3) copy elements 5 to 9 into 2 to 6, clear 7 to 9
        ''' and leave Count 7. Index + Count must not exceed Count; a Count of 0 or less does
        ''' nothing.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
        Public Sub RemoveRange(ByVal Index As Integer, ByVal Count As Integer)
            If (Count > 0) Then
                mCount -= Count
                If Index < mCount Then Array.Copy(Data, (Index + Count), Data, Index, mCount - Index)
                Array.Clear(Data, mCount, Count)
            End If
        End Sub

        ''' <summary>
        ''' Resets the count only: Data keeps its length and its old elements, which stay referenced
        ''' until they are overwritten.
        ''' </summary>
        Public Sub Clear()
            mCount = 0
        End Sub

        ''' <summary>
        ''' Drops the old storage and starts again with a single slot.
        ''' </summary>
        Public Sub TrueClear()
            Data = Nothing
            mCount = 0

            ReDim Data(0)
        End Sub

        Public ReadOnly Property Count As Integer
            <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
            Get
                Return mCount
            End Get
        End Property

    End Class
#End Region

End Class
