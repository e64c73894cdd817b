' Builds a renderable mesh resource from one of three kinds of path: an embedded resource stream
' or a disk file, both imported through Assimp, or a generated cube primitive. Load fills several
' outputs that other code reads together: mMaterialData and mMaterialDataFile with one entry per
' material, mData with one GPU vertex/index buffer pair per submesh, and Transform with one
' decomposed node transform per submesh, filled by the recursive Search_transform walk. Before
' upload, each imported submesh's positions are recentred on its bounding-box centre, and the
' offset is kept in mCenter. Dispose releases the buffers, and FileChanged runs Dispose before
' Load so a loaded mesh's buffers are freed before mData is rebuilt.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports SlimDX.D3DCompiler
Imports ValdeNor.Texture
Imports ValdeNor.Geometry
Imports ValdeNor.Pipeline
Imports ValdeNor.Manager

Namespace Component.Type
    Partial Friend Class MeshData : Inherits Resource.IResource

        'MANAGER
        Dim Manager As TZManager = TZManager.Instance

        'LOAD DATA
        Dim mAiScene As Assimp.Scene
        ''' <summary>
        ''' Assimp post-processing steps passed to both the resource-stream import and the disk
        ''' import, so they must be set before Load runs. The geometry pass keeps only pure triangle
        ''' submeshes, so flags that leave polygons untriangulated cause those submeshes to be
        ''' skipped.
        ''' </summary>
        Friend LoadingFlag As Assimp.PostProcessSteps

        'DATA & BUFFER
        Friend mData() As Struct_Data
        ''' <summary>
        ''' Number of submeshes, matching the length of mData and Transform; the cube primitive sets
        ''' 1. It also counts skipped non-triangle submeshes, and a value of 0 after a file load
        ''' marks the load as failed.
        ''' </summary>
        Friend mMeshCount As Int32
        ''' <summary>
        ''' Runtime materials indexed by Struct_Data.MaterialIndex: one per scene material, or a
        ''' single default for primitives.
        ''' </summary>
        Friend mMaterialData() As TZMaterial
        ''' <summary>
        ''' Serializable record of each mMaterialData entry at the same index, plus the texture file
        ''' names resolved by the texture manager.
        ''' </summary>
        Friend mMaterialDataFile() As TZMaterial_Data
        Friend mMaterialCount As Int32
        ''' <summary>
        ''' Sum of vertex counts over uploaded triangle submeshes only; used in the load log line.
        ''' </summary>
        Friend mTotalVertexCount As Int32
        ''' <summary>
        ''' Sum of Assimp face counts over uploaded triangle submeshes; 12 for the cube, which has
        ''' six faces of two triangles each.
        ''' </summary>
        Friend mTotalTriangleCount As Int32

        'ANIM & 
        Friend Transform() As PosRotScale
        ''' <summary>
        ''' Transform of one submesh: its node's matrix times the matrices of all its ancestors,
        ''' split into position, rotation and scale by Search_transform.
        ''' </summary>
        Friend Structure PosRotScale
            Dim Pos As Vector3
            Dim Rot As Quaternion
            Dim Scale As Vector3
        End Structure

        '--------------------------------------------------------
        'LOAD --------------------------------------------------
        '--------------------------------------------------------
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Load()

            'Starting
            If Not Loading_Start() Then Exit Sub

            ' Resource paths are imported here, before the primitive/file split, so the later file
            ' branch only has to skip its own import for them. Prefix tests are case-insensitive
            ' because the path is lowercased first.
            If Path.ToLower.StartsWith("ressource://") Then
                '===============================================
                '==== LOAD FROM FILE           ==================
                '===============================================
                Dim ressPath As String = Path.ToLower.Replace("ressource://", "")
                ' The extension comes from the original path and is passed as the format hint,
                ' because a stream gives Assimp no file name to infer the format from.
                Dim ext As String = System.IO.Path.GetExtension(Path)
                Dim ac As Assimp.AssimpContext = Manager.mScenes.Create_AssimpImporter
                ' ressPath is lowercased and has the prefix removed, so the resource lookup
                ' receives a lowercase relative name.
                Using ressStream As Stream = TZGlobal.Resources.ReadFileFromResourcesStream(ressPath)
                    mAiScene = ac.ImportFileFromStream(ressStream, LoadingFlag, ext)
                End Using
                ' The importer is disposed; the scene it returned stays in mAiScene.
                ac.Dispose()
            End If

            If Path.ToLower.StartsWith("primitive://") Then
                '===============================================
                '==== LOAD PRIMITIVE          ==================
                '===============================================
                Dim pathsplash() As String = Path.ToLower.Split("|"c)
                Dim shapeType As String = pathsplash(0).Replace("primitive://", "")
                Dim missingMaterial As Boolean = False

                If shapeType = "missing" Then
                    shapeType = "cube"
                    missingMaterial = True
                End If

                'MATERIAL DEFAULT
                ReDim mMaterialData(0)
                ' Exactly one material and one submesh. ReDim without Preserve creates new arrays,
                ' so entries from a previous load are dropped.
                ReDim mMaterialDataFile(0)
                mMeshCount = 1

                ' Default material for generated shapes. Its texture slots take the manager's
                ' built-in white and normal textures, so no file is read, and its parallax values
                ' match those given to imported materials.
                With mMaterialData(0)
                    .ColorDiffuse = Color.White
                    .ColorSpecular = Color.Gray
                    .CullMode = eCullMode.Front
                    .Reflectivity = 0.0F
                    .Shininess = 45
                    .Texture(eTextureType.Diffuse) = Manager.mTextures.Texture_White
                    .Texture(eTextureType.Detail) = Manager.mTextures.Texture_White
                    .Texture(eTextureType.Height) = Manager.mTextures.Texture_White
                    .Texture(eTextureType.Normals) = Manager.mTextures.Texture_Normal
                    .Texture(eTextureType.Reflection) = Manager.mTextures.Texture_White
                    .Texture(eTextureType.Specular) = Manager.mTextures.Texture_White
                    .Depth_Offset = 10.0F
                    .Detail_Tile = 0.0F
                    .Parallax_Scale = 0.04F
                    .Parallax_Step_Min = 8
                    .Parallax_Step_Max = 100
                    .Texture_Move = New Vector2(0, 0)
                    ' A new GUID becomes the material name, giving each generated material a
                    ' unique name that the file record below copies.
                    .Create_Guid(False)
                    .Name = .mGUID_Data
                End With

                ' The same defaults in serializable form. mName is read from the runtime material,
                ' so both records share the GUID name.
                With mMaterialDataFile(0)
                    .mColorDiffuse = Color.White
                    .mColorSpecular = Color.Gray
                    .mCullMode = eCullMode.Front
                    .mName = mMaterialData(0).Name
                    .mReflectivity = 0.0F
                    .mShininess = 45
                    .mDepth_Offset = 10.0F
                    .mDetail_Tile = 0.0F
                    .mParallax_Scale = 0.04F
                    .mParallax_Step_Min = 8
                    .mParallax_Step_Max = 100
                    .mTexture_Move = New Vector2(0, 0)
                End With

                'LOAD Default Transform
                ReDim Transform(0)
                ' A primitive has no node tree, so its only submesh gets the identity transform.
                Transform(0).Pos = Vector3.Zero
                Transform(0).Rot = Quaternion.Identity
                Transform(0).Scale = Vector3.One

                ' mData is sized before the shape test, so the array exists even when the shape is
                ' unknown and the load fails.
                ReDim mData(0)
                If shapeType = "cube" Then
                    '===============================================
                    '==== LOAD CUBE               ==================
                    '===============================================
                    Dim Width As Single = Convert.ToSingle(pathsplash(1))
                    Dim Height As Single = Convert.ToSingle(pathsplash(2))
                    Dim Depth As Single = Convert.ToSingle(pathsplash(3))
                    ' Sizes in the path are full extents, and halving gives half extents around
                    ' the origin. For example, 'cube|2|4|6' gives 1, 2, 3 and a box from
                    ' (-1,-2,-3) to (1,2,3).
                    Width *= 0.5F
                    Height *= 0.5F
                    Depth *= 0.5F

                    Dim myVertex() As TZGlobal.Vertices.Vertex
                    ' 24 vertices, four per face for six faces, filled by the mesh manager from
                    ' the half extents.
                    ReDim myVertex(23)
                    Manager.mMeshs.Construct_CubeVertex(myVertex,
                                                        Width, Height, Depth)
                    mTotalVertexCount = 24
                    mTotalTriangleCount = 12

                    'BEPUVERTEX
                    Dim BEPU_Vertices(23) As BEPUutilities.Vector3
                    ' Positions are copied into BEPUutilities vectors for the CPU-side list stored
                    ' in mBEPU_Vertices.
                    For z As Integer = 0 To 23
                        BEPU_Vertices(z) = myVertex(z).Position.ToBEPU
                    Next


                    With mData(0)
                        .MaterialIndex = 0
                        ' Each submesh takes a new id from the index manager.
                        .mIndexMesh = Manager.mIndex.Get_IndexMesh
                        .mVertexCount = 24
                        ' Provisional value; it is replaced below by the length of the shared
                        ' index array.
                        .mIndexCount = 36

                        ' The cube is centred on the origin, so its box is set straight from the
                        ' half extents instead of being accumulated from vertices, and mCenter
                        ' stays zero.
                        .mBoundingBox = New Geometry.Cube

                        .mBoundingBox.Reset()
                        .mBoundingBox.Min = New Vector3(-Width, -Height, -Depth)
                        .mBoundingBox.Max = New Vector3(Width, Height, Depth)

                        .mBEPU_Vertices = New List(Of BEPUutilities.Vector3)
                        .mBEPU_Vertices.AddRange(BEPU_Vertices)
                        BEPU_Vertices = Nothing
                        ' The stream holds vertex size times 24 bytes and is rewound after writing
                        ' so the buffer is filled from the first vertex. The buffer is immutable
                        ' with no CPU access, so its contents are fixed at creation.
                        Using DS As New DataStream(TZGlobal.Vertices.Vertex.mySize * 24, True, True)
                            DS.WriteRange(myVertex)
                            myVertex = Nothing
                            DS.Position = 0
                            'CREATE BUFFER
                            .mVertexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, DS, TZGlobal.Vertices.Vertex.mySize * 24,
                                                                      ResourceUsage.Immutable,
                                                                      Direct3D11.BindFlags.VertexBuffer,
                                                                      CpuAccessFlags.None,
                                                                      ResourceOptionFlags.None,
                                                                      TZGlobal.Vertices.Vertex.mySize)
                        End Using

                        'VERTEX INDEX
                        .mBEPU_Indices = New List(Of Integer)
                        ' The cube uses the shared index table in TZGlobal.Useful for both the CPU
                        ' index list and the GPU index buffer, and mIndexCount takes that table's
                        ' actual length.
                        .mBEPU_Indices.AddRange(TZGlobal.Useful.indices)
                        .mIndexCount = TZGlobal.Useful.indices.Length
                        Using DS As New DataStream(TZGlobal.Useful.indices, True, True)
                            DS.Position = 0
                            ' Indices are 32-bit, so the byte size is count × 4 and the stride is
                            ' 4; 36 indices need 144 bytes.
                            .mIndexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, DS, .mIndexCount * 4,
                                                                     ResourceUsage.Immutable,
                                                                     Direct3D11.BindFlags.IndexBuffer,
                                                                     CpuAccessFlags.None,
                                                                     ResourceOptionFlags.None,
                                                                     4)
                        End Using
                    End With

                Else
                    ' Any shape other than cube or missing ends the load as failed before any
                    ' buffer is created.
                    Manager.mLog.Write("MESH: LOAD Primitive: " & shapeType & " Failed! No Shape", eLogState.Error)
                    Loading_Failed()
                    Exit Sub
                End If

                ' A 'missing' primitive is logged as an error, yet it still finishes as a
                ' successful load below, so its cube is rendered while the log reports the
                ' problem.
                If Not missingMaterial Then
                    Manager.mLog.Write("MESH: LOAD Primitive: " & shapeType & " Success! (SubMesh=1 Vertex=" & mTotalVertexCount & " Triangle=" & mTotalTriangleCount & ")", eLogState.Success)
                Else
                    Manager.mLog.Write("MESH: LOAD Primitive: " & shapeType & " Failed! No Shape", eLogState.Error)
                End If

                'SUCCESS
                Loading_Success()
                ' The primitive branch returns here, so the mesh-count check at the end of Load
                ' applies only to imported scenes.
                Exit Sub

            Else
                '===============================================
                '==== LOAD FROM FILE           ==================
                '===============================================
                If Path.ToLower.StartsWith("ressource://") Then
                    ' The scene was already imported from the resources above.
                ElseIf Manager.mEngine.File_Exist(Path) Then
                    ' Import exceptions are caught and logged, and they fail the load instead of
                    ' reaching the caller.
                    Try
                        Using myAC As Assimp.AssimpContext = Manager.mScenes.Create_AssimpImporter
                            mAiScene = myAC.ImportFile(Path, LoadingFlag)
                        End Using
                    Catch ex As Exception
                        'ERROR
                        Manager.mLog.Write("MESH: LOAD: " & Path & " FAILED! Error found in the file: " & ex.Message, eLogState.Error)
                        Loading_Failed()
                        Exit Sub
                    End Try
                Else
                    ' A missing file calls Loading_Error rather than Loading_Failed, which keeps
                    ' 'not found' separate from 'could not be parsed'.
                    Manager.mLog.Write("MESH: LOAD: " & Path & " FAILED! File not found.", eLogState.Error)
                    Loading_Error()
                    Exit Sub
                End If

                ' Both material arrays are sized from the scene. With no materials, ReDim(-1)
                ' yields empty arrays and the material loop is skipped.
                ReDim mMaterialData(mAiScene.MaterialCount - 1)
                ReDim mMaterialDataFile(mAiScene.MaterialCount - 1)
                mMeshCount = mAiScene.MeshCount

                '===============================================
                '==== LOAD MATERIAL           ==================
                '===============================================
                If mAiScene.HasMaterials Then
                    'SEARCH DIFFUSE
                    For modelIndex As Int32 = 0 To mAiScene.MaterialCount - 1
                        ' One runtime material per Assimp material at the same index, so a
                        ' submesh's MaterialIndex from the scene points directly into
                        ' mMaterialData.
                        With mMaterialData(modelIndex)
                            .ColorDiffuse = TZGlobal.Colors.Get_Color(
                                    mAiScene.Materials(modelIndex).ColorDiffuse
                                )
                            .ColorSpecular = TZGlobal.Colors.Get_Color(
                                    mAiScene.Materials(modelIndex).ColorSpecular
                                )
                            ' Two-sided materials turn culling off. All others use the Front cull
                            ' mode, the same default that primitives use.
                            If mAiScene.Materials(modelIndex).IsTwoSided Then
                                '3DsMax too
                                .CullMode = eCullMode.None
                            Else
                                .CullMode = eCullMode.Front
                            End If
                            .Name = mAiScene.Materials(modelIndex).Name
                            .Reflectivity = mAiScene.Materials(modelIndex).Reflectivity
                            ' Assimp shininess is mapped onto 0..255 by dividing by 900 and
                            ' scaling, then clamped. 90 gives 25.5, 900 gives 255, and 1800 would
                            ' give 510, which is clamped to 255. Any positive result turns
                            ' specular on.
                            .Shininess = Math.Min((mAiScene.Materials(modelIndex).Shininess / 900.0F) * 255, 255)
                            If .Shininess > 0 Then
                                .Enable_Specular = True
                            End If
                            ' If any emissive channel is positive, the emissive colour replaces
                            ' the diffuse colour and shininess is set to the maximum of 255.
                            If mAiScene.Materials(modelIndex).ColorEmissive.R > 0 OrElse
                               mAiScene.Materials(modelIndex).ColorEmissive.G > 0 OrElse
                               mAiScene.Materials(modelIndex).ColorEmissive.B > 0 Then
                                .ColorDiffuse = TZGlobal.Colors.Get_Color(
                                    mAiScene.Materials(modelIndex).ColorEmissive
                                )
                                .Shininess = 255
                            End If
                            ' Parallax settings are fixed engine values and are not read from the
                            ' file.
                            .Depth_Offset = 10.0F
                            .Parallax_Scale = 0.04F
                            .Parallax_Step_Min = 8
                            .Parallax_Step_Max = 100
                            If mAiScene.Materials(modelIndex).HasTextureHeight Then
                                .Enable_Parallax = True
                            End If
                            If mAiScene.Materials(modelIndex).HasTextureNormal Then
                                .Enable_NormalMap = True
                            End If
                            Dim itsBump As Boolean = False
                            ' A height map with no normal map is treated as a bump map: normal
                            ' mapping replaces parallax, and itsBump swaps which Assimp texture
                            ' type feeds the Height and Normals slots in the loads below.
                            If mAiScene.Materials(modelIndex).HasTextureHeight AndAlso Not mAiScene.Materials(modelIndex).HasTextureNormal Then
                                '======================================================================
                                '======================================================================
                                '3DsMax and other software (especially last version) does no more make
                                'a difference between bump and normal. 'The bump is export as normal
                                'to collada/.dae
                                '======================================================================
                                '======================================================================
                                .Enable_NormalMap = True
                                .Enable_Parallax = False
                                itsBump = True
                            End If
                            ' Reflection is enabled only when the material carries a reflection
                            ' texture.
                            If mAiScene.Materials(modelIndex).HasTextureReflection Then
                                .Enable_Reflection = True
                                .Reflectivity = mAiScene.Materials(modelIndex).Reflectivity
                            End If
                            'LOAD
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           eTextureType.Diffuse, .Texture(eTextureType.Diffuse))
                            ' When itsBump is set, the Height slot is loaded from the Normals
                            ' texture type and the Normals slot from the Height type, so the
                            ' file's height map ends up in the Normals slot used for normal
                            ' mapping.
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           If(itsBump, eTextureType.Normals, eTextureType.Height),
                                                           .Texture(eTextureType.Height))
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           If(itsBump, eTextureType.Height, eTextureType.Normals),
                                                           .Texture(eTextureType.Normals))
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           eTextureType.Reflection, .Texture(eTextureType.Reflection))
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           eTextureType.Specular, .Texture(eTextureType.Specular))
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           eTextureType.Detail, .Texture(eTextureType.Detail))
                            Manager.mTextures.Load_Texture(Path, mAiScene, mAiScene.Materials(modelIndex),
                                                           eTextureType.Detail_Normal, .Texture(eTextureType.Detail_Normal))
                            ' Unnamed materials take their GUID as name, so each material record
                            ' gets a non-empty name.
                            If String.IsNullOrWhiteSpace(.Name) Then
                                .Create_Guid(False)
                                .Name = .mGUID_Data
                            End If
                        End With
                        'SAVE DATA
                        With mMaterialDataFile(modelIndex)
                            ' The file record copies the finished runtime values, so it reflects
                            ' the conversions above: scaled shininess, emissive colour and the
                            ' normal-map flag set for bump maps.
                            .mColorDiffuse = mMaterialData(modelIndex).ColorDiffuse
                            .mColorSpecular = mMaterialData(modelIndex).ColorSpecular
                            .mCullMode = mMaterialData(modelIndex).CullMode
                            .mName = mMaterialData(modelIndex).Name
                            .mReflectivity = mMaterialData(modelIndex).Reflectivity
                            .mShininess = mMaterialData(modelIndex).Shininess
                            .mEnable_NormalMap = mMaterialData(modelIndex).Enable_NormalMap
                            .mEnable_Specular = mMaterialData(modelIndex).Enable_Specular
                            .mDepth_Offset = mMaterialData(modelIndex).Depth_Offset
                            .mDetail_Tile = mMaterialData(modelIndex).Detail_Tile
                            .mParallax_Scale = mMaterialData(modelIndex).Parallax_Scale
                            .mParallax_Step_Min = mMaterialData(modelIndex).Parallax_Step_Min
                            .mParallax_Step_Max = mMaterialData(modelIndex).Parallax_Step_Max
                            .mTexture_Move = mMaterialData(modelIndex).Texture_Move
                            ' Each slot's file name is requested from the texture manager with the
                            ' model path and scene, and that slot's name field is passed along
                            ' with the request.
                            .mTexture_Diffuse_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Diffuse, .mTexture_Diffuse_Name, mAiScene)
                            .mTexture_Height_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Height, .mTexture_Height_Name, mAiScene)
                            .mTexture_Normals_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Normals, .mTexture_Normals_Name, mAiScene)
                            .mTexture_Reflection_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Reflection, .mTexture_Reflection_Name, mAiScene)
                            .mTexture_Specular_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Specular, .mTexture_Specular_Name, mAiScene)
                            .mTexture_Detail_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Detail, .mTexture_Detail_Name, mAiScene)
                            .mTexture_Detail_Normal_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(modelIndex), eTextureType.Detail_Normal, .mTexture_Detail_Normal_Name, mAiScene)
                        End With
                    Next

                End If

                '===============================================
                '==== LOAD GEOMETRY           ==================
                '===============================================
                ReDim Transform(mAiScene.MeshCount - 1)

                'ANIM & OTHER & LOCAL
                Search_transform(mAiScene.RootNode, Matrix.Identity)

                'STATIC
                mTotalVertexCount = 0
                ' Totals restart from zero so a reload does not add to the previous load's counts.
                mTotalTriangleCount = 0
                ' One Struct_Data per Assimp mesh, at the same index as Transform, including
                ' submeshes that are skipped.
                ReDim mData(mAiScene.MeshCount - 1)
                For meshIndex As Int32 = 0 To mAiScene.MeshCount - 1
                    With mData(meshIndex)
                        ' Only pure triangle meshes are uploaded. Any other primitive type keeps
                        ' just an index-mesh id, with no buffers, zero counts and no BEPU lists,
                        ' and it is left out of the totals.
                        If Not mAiScene.Meshes(meshIndex).PrimitiveType = Assimp.PrimitiveType.Triangle Then
                            'WARNING
                            Manager.mLog.Write("MESH: LOAD: submesh ignored, primitiveType=" & mAiScene.Meshes(meshIndex).PrimitiveType.ToString, eLogState.Warning)
                            .mIndexMesh = Manager.mIndex.Get_IndexMesh
                        Else
                            .MaterialIndex = mAiScene.Meshes(meshIndex).MaterialIndex
                            .Name = mAiScene.Meshes(meshIndex).Name
                            .mIndexMesh = Manager.mIndex.Get_IndexMesh
                            .mVertexCount = mAiScene.Meshes(meshIndex).VertexCount
                            mTotalVertexCount += mAiScene.Meshes(meshIndex).VertexCount
                            ' Vertex array sized to the mesh. Fields with no source data, such as
                            ' missing UVs, normals or tangents, keep their zero defaults.
                            Dim myVertex(mAiScene.Meshes(meshIndex).VertexCount - 1) As TZGlobal.Vertices.Vertex
                            ' The first box pass runs over the raw positions and serves only to
                            ' find the centre.
                            .mBoundingBox = New Geometry.Cube
                            .mBoundingBox.Reset()
                            .mBEPU_Vertices = New List(Of BEPUutilities.Vector3)
                            .mBEPU_Indices = New List(Of Integer)
                            Dim assVector As Assimp.Vector3D
                            For vertexIndex As Integer = 0 To mAiScene.Meshes(meshIndex).VertexCount - 1
                                'VERTICES
                                assVector = mAiScene.Meshes(meshIndex).Vertices(vertexIndex)
                                myVertex(vertexIndex).Position = New Vector3(assVector.X, assVector.Y, assVector.Z)
                                .mBoundingBox.Analyze(myVertex(vertexIndex).Position)
                                'TEX COORD
                                If mAiScene.Meshes(meshIndex).HasTextureCoords(0) Then
                                    assVector = mAiScene.Meshes(meshIndex).TextureCoordinateChannels(0)(vertexIndex)
                                    myVertex(vertexIndex).TexCoord = New Vector2(assVector.X, assVector.Y)
                                End If
                                'NORMAL
                                If mAiScene.Meshes(meshIndex).HasNormals Then
                                    assVector = mAiScene.Meshes(meshIndex).Normals(vertexIndex)
                                    myVertex(vertexIndex).Normal = New Vector3(assVector.X, assVector.Y, assVector.Z)
                                End If
                                If mAiScene.Meshes(meshIndex).HasTangentBasis Then
                                    assVector = mAiScene.Meshes(meshIndex).Tangents(vertexIndex)
                                    ' Assimp gives a three-component tangent, so w is fixed at 1.
                                    myVertex(vertexIndex).Tangent = New Vector4(assVector.X, assVector.Y, assVector.Z, 1.0F)
                                End If
                            Next
                            'VERTEX INDEX
                            Dim myIndices() As Integer = mAiScene.Meshes(meshIndex).GetIndices()
                            ' The scene's index list is copied into mBEPU_Indices before the same
                            ' array is uploaded to the GPU.
                            .mBEPU_Indices.AddRange(myIndices)
                            'Convert vertex into bepu
                            Dim BEPU_Vertices(mAiScene.Meshes(meshIndex).VertexCount - 1) As BEPUutilities.Vector3
                            ' The pivot is zero for every imported submesh.
                            .mPivot = Vector3.Zero
                            ' Recentring: the raw box centre is stored, every position is shifted
                            ' by it, and the box is rebuilt so it ends up centred on the origin.
                            ' For example, x from 2 to 6 gives a centre of 4 and shifted x from -2
                            ' to 2, while mCenter keeps the offset 4.
                            .mCenter = .mBoundingBox.Center
                            .mBoundingBox.Reset()
                            For v As Integer = 0 To mAiScene.Meshes(meshIndex).VertexCount - 1
                                myVertex(v).Position -= .mCenter
                                BEPU_Vertices(v) = myVertex(v).Position.ToBEPU
                                .mBoundingBox.Analyze(myVertex(v).Position)
                            Next
                            ' Runs on the recentred vertex array just before upload, so the
                            ' uploaded vertices carry its result, while the BEPU list above holds
                            ' positions only.
                            TZGlobal.Meshs.Compute_Tangent(myVertex, myIndices, False)
                            .mBEPU_Vertices.AddRange(BEPU_Vertices)
                            BEPU_Vertices = Nothing
                            'CREATE BUFFER
                            Dim vertexStream As New DataStream(TZGlobal.Vertices.Vertex.mySize * mAiScene.Meshes(meshIndex).VertexCount, True, True)
                            vertexStream.WriteRange(myVertex)
                            myVertex = Nothing
                            vertexStream.Position = 0
                            .mVertexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, vertexStream, TZGlobal.Vertices.Vertex.mySize * mAiScene.Meshes(meshIndex).VertexCount,
                                                                      ResourceUsage.Immutable,
                                                                      BindFlags.VertexBuffer,
                                                                      CpuAccessFlags.None,
                                                                      ResourceOptionFlags.None,
                                                                      TZGlobal.Vertices.Vertex.mySize)
                            vertexStream.Dispose()
                            vertexStream = Nothing

                            'INDEXES
                            .mIndexCount = myIndices.Length
                            ' The triangle total uses Assimp's face count, which equals index
                            ' count / 3 for a triangle mesh.
                            mTotalTriangleCount += mAiScene.Meshes(meshIndex).FaceCount
                            Using DS As New DataStream(myIndices, True, True)
                                'INDEXES
                                DS.Position = 0
                                myIndices = Nothing
                                ' 32-bit indices, so the byte size is index count × 4 and the
                                ' stride is 4.
                                .mIndexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, DS, .mIndexCount * 4,
                                                                         ResourceUsage.Immutable,
                                                                         BindFlags.IndexBuffer,
                                                                         CpuAccessFlags.None,
                                                                         ResourceOptionFlags.None,
                                                                         4)
                            End Using

                        End If
                    End With
                Next

                'CLEAR MESH
                mAiScene.Clear()
                ' The scene is cleared and released once every submesh is on the GPU; nothing
                ' after this point reads it.
                mAiScene = Nothing
                'SUCCESS
                Manager.mLog.Write("MESH: LOAD: " & System.IO.Path.GetFileName(Path) & " Success! (SubMesh=" & mMeshCount & " Vertex=" & mTotalVertexCount & " Triangle=" & mTotalTriangleCount & ")", eLogState.Success)
            End If

            ' Reached only by the resource and file paths. A scene with no meshes counts as a
            ' failed load.
            If mMeshCount = 0 Then
                Loading_Failed()
            Else
                Loading_Success()
            End If

        End Sub

        ''' <summary>
        ''' Recursive depth-first walk of the Assimp node tree. currentMat arrives as the parent's
        ''' accumulated matrix and is passed ByVal, so each child starts from its own parent's
        ''' result. The node's local matrix is multiplied on the left, which under SlimDX's
        ''' row-vector convention applies the local transform first. Each mesh index on the node
        ''' receives the result, and a mesh referenced by several nodes keeps the last node visited.
        ''' </summary>
        Private Sub Search_transform(ByRef Node As Assimp.Node, ByVal currentMat As Matrix)
            currentMat = TZGlobal.Converts.Convert_Matrix(Node.Transform) * currentMat
            If Node.HasMeshes Then
                Dim ps As PosRotScale
                For meshIndex As Integer = 0 To Node.MeshCount - 1
                    ' Decompose2 splits the accumulated matrix into scale, rotation and
                    ' translation, and it runs once for each mesh on the node.
                    currentMat.Decompose2(ps.Scale, ps.Rot, ps.Pos)
                    ' Transform is indexed by scene mesh index, so Load sizes it to MeshCount
                    ' before starting the walk.
                    Transform(Node.MeshIndices(meshIndex)) = ps
                Next
            End If
            'GO NEXT
            If Node.HasChildren Then
                For j As Integer = 0 To Node.ChildCount - 1
                    Search_transform(Node.Children(j), currentMat)
                Next
            End If
        End Sub

        '--------------------------------------------------------
        'DISPOSE & CO ------------------------------------------
        '--------------------------------------------------------

        Protected Friend Overrides Sub FileChanged()
            ' Dispose runs first so the current load's buffers are released before Load rebuilds
            ' mData and drops the old references.
            Dispose(True)
            Load()
        End Sub

        ''' <summary>
        ''' GPU buffers are released only when a load completed without failure. A failed or
        ''' unfinished load skips the buffer loop but still clears any scene it holds and resets
        ''' Loaded.
        ''' </summary>
        Protected Friend Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                'MESSAGE
                If Path.ToLower.Contains("primitive://") Then
                    Manager.mLog.Write("MESHDATA: Unload : '" & Path.Replace("primitive://", "") & "'", eLogState.Destruction)
                Else
                    Manager.mLog.Write("MESHDATA: Unload : '" & System.IO.Path.GetFileName(Path) & "'", eLogState.Destruction)
                End If
                'RESOURCES
                If Not Load_Failed AndAlso Loaded Then
                    'MESH
                    For numMesh As Integer = 0 To mMeshCount - 1
                        ' Each submesh's buffers are disposed and set to Nothing. Skipped
                        ' non-triangle submeshes have no buffers, hence the null checks. The box
                        ' is replaced and the BEPU lists are emptied.
                        With mData(numMesh)
                            If .mVertexBuffer IsNot Nothing Then
                                .mVertexBuffer.Dispose()
                                .mVertexBuffer = Nothing
                            End If
                            If .mIndexBuffer IsNot Nothing Then
                                .mIndexBuffer.Dispose()
                                .mIndexBuffer = Nothing
                            End If
                            .mBoundingBox = New Geometry.Cube
                            If .mBEPU_Vertices IsNot Nothing Then .mBEPU_Vertices.Clear()
                            If .mBEPU_Indices IsNot Nothing Then .mBEPU_Indices.Clear()
                        End With
                    Next
                    mData = Nothing
                End If
                'CLEAR MESH
                If mAiScene IsNot Nothing Then
                    ' A scene is still held here only when Load stopped before the step that
                    ' clears it.
                    mAiScene.Clear()
                    mAiScene = Nothing
                End If
                Loaded = False
            End If
        End Sub

        ''' <summary>
        ''' Per-submesh GPU and CPU data, stored at the same index as Transform.
        ''' </summary>
        Friend Structure Struct_Data
            Friend Name As String
            '==================================
            Friend mVertexBuffer As Direct3D11.Buffer
            Friend mIndexBuffer As Direct3D11.Buffer
            Friend mVertexCount As Int32
            ''' <summary>
            ''' Number of 32-bit indices in mIndexBuffer.
            ''' </summary>
            Friend mIndexCount As Int32
            '==================================
            Friend mIndexMesh As Int32
            ''' <summary>
            ''' Box of the recentred positions, so it is centred on the origin for both imported
            ''' meshes and cubes.
            ''' </summary>
            Friend mBoundingBox As Cube
            ''' <summary>
            ''' Offset subtracted from every position at load; zero for primitives.
            ''' </summary>
            Friend mCenter As Vector3
            Friend mPivot As Vector3
            ''' <summary>
            ''' Index into mMaterialData.
            ''' </summary>
            Friend MaterialIndex As Int32
            '==================================
            Friend mBEPU_Vertices As List(Of BEPUutilities.Vector3)
            Friend mBEPU_Indices As List(Of Int32)
        End Structure

    End Class

End Namespace
