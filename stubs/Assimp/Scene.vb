' Stand-in for AssimpNet's scene model: the imported meshes, materials, node tree, bones,
' animations and embedded textures, filled by the glTF reader (GltfReader.vb).

Namespace Assimp

    ''' <summary>Post-process steps, with Assimp's bit values.</summary>
    <Flags>
    Public Enum PostProcessSteps
        None = 0
        CalculateTangentSpace = &H1
        JoinIdenticalVertices = &H2
        MakeLeftHanded = &H4
        Triangulate = &H8
        PreTransformVertices = &H100
        ImproveCacheLocality = &H800
        RemoveRedundantMaterials = &H1000
        SortByPrimitiveType = &H8000
        FindDegenerates = &H10000
        FindInvalidData = &H20000
        GenerateUVCoords = &H40000
        OptimizeMeshes = &H200000
        FlipUVs = &H800000
    End Enum

    <Flags>
    Public Enum PrimitiveType
        ''' <summary>
        ''' Assimp's Polygon kind (bit value 8) has no member here, so a mesh with faces of more
        ''' than three corners cannot be marked as such in this stub.
        ''' </summary>
        Point = 1
        Line = 2
        Triangle = 4
    End Enum

    ''' <summary>Texture kinds, numbered as Assimp numbers them (the engine's eTextureType 1 to 11 match).</summary>
    Public Enum TextureType
        None = 0
        Diffuse = 1
        Specular = 2
        Ambient = 3
        Emissive = 4
        Height = 5
        Normals = 6
        Shininess = 7
        Opacity = 8
        Displacement = 9
        Lightmap = 10
        Reflection = 11
        Unknown = 18
    End Enum

    Public Class Scene
        Public Property RootNode As Node
        Public ReadOnly Property Meshes As New List(Of Mesh)
        Public ReadOnly Property Materials As New List(Of Material)
        Public ReadOnly Property Animations As New List(Of Animation)
        ''' <summary>Images stored inside the file; a texture slot names them "*index".</summary>
        Public ReadOnly Property Textures As New List(Of EmbeddedTexture)

        Public ReadOnly Property MeshCount As Integer
            Get
                Return Meshes.Count
            End Get
        End Property

        Public ReadOnly Property MaterialCount As Integer
            Get
                Return Materials.Count
            End Get
        End Property

        Public ReadOnly Property HasMaterials As Boolean
            Get
                Return Materials.Count > 0
            End Get
        End Property

        Public Sub Clear()
            Meshes.Clear()
            Materials.Clear()
            Animations.Clear()
            Textures.Clear()
            RootNode = Nothing
        End Sub
    End Class

    Public Class Face
        Public ReadOnly Property Indices As New List(Of Integer)

        Public Sub New(ParamArray indices() As Integer)
            Me.Indices.AddRange(indices)
        End Sub
    End Class

    Public Class Mesh
        Public Property Name As String = ""
        Public Property PrimitiveType As PrimitiveType
        Public Property MaterialIndex As Integer
        Public ReadOnly Property Vertices As New List(Of Vector3D)
        Public ReadOnly Property Normals As New List(Of Vector3D)
        Public ReadOnly Property Tangents As New List(Of Vector3D)
        Public ReadOnly Property BiTangents As New List(Of Vector3D)
        Public ReadOnly Property TextureCoordinateChannels As List(Of Vector3D)() = NewChannels(Of Vector3D)()
        Public ReadOnly Property Faces As New List(Of Face)
        Public ReadOnly Property Bones As New List(Of Bone)

        Private Shared Function NewChannels(Of T)() As List(Of T)()
            Dim channels(7) As List(Of T)
            For i As Integer = 0 To 7
                channels(i) = New List(Of T)
            Next
            Return channels
        End Function

        Public ReadOnly Property VertexCount As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

        Public ReadOnly Property FaceCount As Integer
            Get
                Return Faces.Count
            End Get
        End Property

        Public ReadOnly Property BoneCount As Integer
            Get
                Return Bones.Count
            End Get
        End Property

        Public ReadOnly Property HasBones As Boolean
            Get
                Return Bones.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasNormals As Boolean
            Get
                Return Normals.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasTangentBasis As Boolean
            Get
                Return Tangents.Count > 0 AndAlso BiTangents.Count > 0
            End Get
        End Property

        ''' <summary>glTF has no morph-target attachments in this model: always False.</summary>
        Public ReadOnly Property HasMeshAnimationAttachments As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function HasTextureCoords(channel As Integer) As Boolean
            Return channel >= 0 AndAlso channel < 8 AndAlso TextureCoordinateChannels(channel).Count > 0
        End Function

        ''' <summary>All face indices in face order.</summary>
        Public Function GetIndices() As Integer()
            ' With no faces this gives an empty array, where AssimpNet returns null.
            Dim result As New List(Of Integer)
            For Each f As Face In Faces
                result.AddRange(f.Indices)
            Next
            Return result.ToArray
        End Function
    End Class

    Public Structure VertexWeight
        Public VertexID As Integer
        Public Weight As Single

        Public Sub New(vertexID As Integer, weight As Single)
            Me.VertexID = vertexID
            Me.Weight = weight
        End Sub
    End Structure

    Public Class Bone
        Public Property Name As String = ""
        ''' <summary>Inverse bind matrix: from mesh space to the bone's space.</summary>
        Public Property OffsetMatrix As Matrix4x4
        Public ReadOnly Property VertexWeights As New List(Of VertexWeight)

        Public ReadOnly Property VertexWeightCount As Integer
            Get
                Return VertexWeights.Count
            End Get
        End Property
    End Class

    Public Structure TextureSlot
        Public FilePath As String
        Public TextureType As TextureType
    End Structure

    Public Class Material
        Public Property Name As String = ""
        Public Property ColorDiffuse As New Color4D(1, 1, 1, 1)
        Public Property ColorSpecular As New Color4D(0, 0, 0, 1)
        Public Property ColorEmissive As New Color4D(0, 0, 0, 1)
        Public Property Shininess As Single
        Public Property Reflectivity As Single
        Public Property IsTwoSided As Boolean
        Friend ReadOnly mTextures As New List(Of TextureSlot)

        Private Function HasTexture(type As TextureType) As Boolean
            Return mTextures.Exists(Function(t) t.TextureType = type)
        End Function

        ''' <summary>The index-th texture of that kind; False when there is none.</summary>
        Public Function GetMaterialTexture(type As TextureType, index As Integer, ByRef texture As TextureSlot) As Boolean
            Dim found As List(Of TextureSlot) = mTextures.FindAll(Function(t) t.TextureType = type)
            If index < 0 OrElse index >= found.Count Then
                texture = New TextureSlot
                Return False
            End If
            texture = found(index)
            Return True
        End Function

        Public ReadOnly Property HasTextureHeight As Boolean
            Get
                Return HasTexture(TextureType.Height)
            End Get
        End Property

        Public ReadOnly Property HasTextureNormal As Boolean
            Get
                Return HasTexture(TextureType.Normals)
            End Get
        End Property

        Public ReadOnly Property HasTextureReflection As Boolean
            Get
                Return HasTexture(TextureType.Reflection)
            End Get
        End Property
    End Class

    ''' <summary>An image stored in the file. glTF images are always compressed (PNG, JPEG, ...).</summary>
    Public Class EmbeddedTexture
        Public ReadOnly Property CompressedData As Byte()
        ''' <summary>File extension of the compressed data without the dot, e.g. "png".</summary>
        Public ReadOnly Property CompressedFormatHint As String
        Public ReadOnly Property NonCompressedData As Texel()
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer

        Friend Sub New(data As Byte(), formatHint As String)
            CompressedData = data
            CompressedFormatHint = formatHint
        End Sub

        Public ReadOnly Property IsCompressed As Boolean
            Get
                Return CompressedData IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Node
        Public Property Name As String = ""
        ''' <summary>Local transform relative to the parent.</summary>
        Public Property Transform As Matrix4x4 = Matrix4x4.Identity
        Public Property Parent As Node
        Public ReadOnly Property Children As New List(Of Node)
        Public ReadOnly Property MeshIndices As New List(Of Integer)

        Public ReadOnly Property ChildCount As Integer
            Get
                Return Children.Count
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Children.Count > 0
            End Get
        End Property

        Public ReadOnly Property MeshCount As Integer
            Get
                Return MeshIndices.Count
            End Get
        End Property

        Public ReadOnly Property HasMeshes As Boolean
            Get
                Return MeshIndices.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>The key tracks of one node. Every track has at least one key.</summary>
    Public Class NodeAnimationChannel
        Public Property NodeName As String = ""
        Public ReadOnly Property PositionKeys As New List(Of VectorKey)
        Public ReadOnly Property RotationKeys As New List(Of QuaternionKey)
        Public ReadOnly Property ScalingKeys As New List(Of VectorKey)
    End Class

    ''' <summary>One clip. Times are in ticks: seconds = ticks / TicksPerSecond (glTF clips use 1000, i.e. ms).</summary>
    Public Class Animation
        Public Property Name As String = ""
        Public Property DurationInTicks As Double
        Public Property TicksPerSecond As Double
        Public ReadOnly Property NodeAnimationChannels As New List(Of NodeAnimationChannel)

        Public ReadOnly Property HasNodeAnimations As Boolean
            Get
                Return NodeAnimationChannels.Count > 0
            End Get
        End Property

        ''' <summary>No mesh (morph) channels are read: always False.</summary>
        Public ReadOnly Property HasMeshAnimations As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

End Namespace
