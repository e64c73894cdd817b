' Loads a skinned model through Assimp and animates it. Load imports the file, and CreateModel
' builds, in a fixed order, the node tree in the instance data, the Meshs array with materials and
' bones, the links between nodes, meshes and bones, the clips in mAnimations, and the GPU buffers.
' Each frame, Update samples the current clip into node local matrices and multiplies them down
' the tree in UpdateNodes. It then writes each bone's offset times its node's combined matrix into
' the owning mesh's Shader_Matrices. The Assimp scene lives only during loading.
Imports System.IO
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports SlimDX
Imports ValdeNor.Manager
Imports ValdeNor.Resource

Namespace Component.Type
    Partial Friend Class SkinnedData
        Inherits IResource

        Private ReadOnly Manager As TZManager = TZManager.Instance
        ''' <summary>
        ''' Holds the Assimp scene only while Load runs. CreateModel and its helpers read it, and
        ''' Load clears it after the model is built or the import fails.
        ''' </summary>
        Private mAiScene As Assimp.Scene
        ''' <summary>
        ''' Post-processing steps passed to every import, both for the model and for extra animation
        ''' files.
        ''' </summary>
        Friend LoadingFlag As Assimp.PostProcessSteps

        Public Max_Bones As Integer = 180
        ''' <summary>
        ''' Indexed like the Assimp scene's mesh list; the node tree and the bones refer to meshes
        ''' by this index.
        ''' </summary>
        Friend Meshs As SkinMesh()
        Friend mAnimations As New List(Of RigAnimation)

        Friend mTotalVertexCount As Integer 'Vertex total size for culling
        Friend mTotalTriangleCount As Integer 'Triangle total size for culling
        ''' <summary>
        ''' Indexed by Assimp material index; meshes that share a material overwrite the same entry.
        ''' </summary>
        Friend mMaterialDataFile As Texture.TZMaterial_Data()  'Material for each scene material

        'DEFAULT-INSTANCE-DATA
        Friend Default_InstanceData As New SkinnedInstanceData

#Region "Loading"

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Load()
            ' The whole load runs only when Loading_Start allows it. A missing file ends in
            ' Loading_Error. Any exception from the import or the model build is logged, the scene
            ' is dropped, and the load ends in Loading_Failed. Only a complete build reaches
            ' Loading_Success.
            If Loading_Start() Then
                If Manager.mEngine.File_Exist(Path) Then
                    Try
                        'CREATE ASSIMP-IMPORTER
                        Using mimporter As Assimp.AssimpContext = Manager.mScenes.Create_AssimpImporter
                            mAiScene = mimporter.ImportFile(Path, LoadingFlag)
                        End Using
                        ' Builds the model into Default_InstanceData, which receives the node
                        ' tree.
                        CreateModel(Default_InstanceData)
                        mAiScene.Clear() 'DISPOSE ASSIMP-SCENE
                        mAiScene = Nothing
                    Catch e As Exception
                        Manager.mLog.Write("SKINNEDMESH: LOAD: " + Path + " FAILED! Error found in the files: " + e.Message, eLogState.Error)
                        If mAiScene IsNot Nothing Then
                            mAiScene.Clear() 'DISPOSE ASSIMP-SCENE
                            mAiScene = Nothing
                        End If
                        Loading_Failed()
                        Exit Sub
                    End Try
                Else
                    Manager.mLog.Write("SKINNEDMESH: LOAD: " + Path + " FAILED! File not found.", eLogState.Error)
                    Loading_Error()
                    Exit Sub
                End If
                Manager.mLog.Write("SKINNEDMESH: LOAD: " + IO.Path.GetFileName(Path) + " Success! (SubMesh=" + CStr(Meshs.Count) + " Animations=" + CStr(mAnimations.Count) + " Vertex=" + CStr(mTotalVertexCount) + " Triangle=" + CStr(mTotalTriangleCount) + ")", eLogState.Success)
                Loading_Success()
            End If
        End Sub

        ''' <summary>
        ''' The steps must run in this order. The meshes must exist before CreateTreeTransforms
        ''' links nodes to them and matches bones by name. The tree must exist before
        ''' PrepareAnimationData resolves channel names to nodes. SaveFirstNodePosition reads the
        ''' tree after it is filled. The counters are zeroed first because CopyVertexIndexData only
        ''' adds to them.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub CreateModel(InstanceData As SkinnedInstanceData)
            'Node Transform:
            CreateRootNode(mAiScene, InstanceData)
            'Create GetMeshes() and assign Bones():
            CreateMeshsAndBones_And_Materials(mAiScene) 'MESH-DATA OF WHOLE SKINNED DATA
            'Now create a bonetree which stores current transforms:
            CreateTreeTransforms(InstanceData.RootNodeOfTree, mAiScene, mAiScene.RootNode)
            'Read all available animation data from model file:
            PrepareAnimationData(mAiScene, InstanceData, mAnimations)
            'Create Vertex-Index-Buffers:
            mTotalVertexCount = 0
            mTotalTriangleCount = 0
            CopyVertexIndexData(mAiScene) 'MESH-DATA OF EACH MESH
            'Save First_Node_Translation:
            SaveFirstNodePosition(InstanceData.RootNodeOfTree, InstanceData)
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Add_Animations(ByRef AnimationAdded As List(Of String), InstanceData As SkinnedInstanceData, ByRef AnimationList As List(Of RigAnimation))
            'Add FBX Animations:
            For i = 0 To AnimationAdded.Count - 1
                ' Missing files are skipped without a log entry. Each existing file's clips are
                ' appended after those already in AnimationList, so their indexes follow on from
                ' the earlier ones.
                If Manager.mEngine.File_Exist(AnimationAdded(i)) Then
                    Add_Animation(AnimationAdded(i), InstanceData, AnimationList)
                End If
            Next
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub CreateRootNode(scene As Assimp.Scene, InstanceData As SkinnedInstanceData)
            ' The root is the only node flagged IsRootNode, and UpdateNodes uses that flag to find
            ' the root's direct children. CreateTreeTransforms later rewrites the root's name and
            ' matrices from the same Assimp node.
            InstanceData.RootNodeOfTree = New ModelNode With {.Name = scene.RootNode.Name, .IsRootNode = True, .Local_mtx = TZGlobal.Converts.Convert_Matrix(scene.RootNode.Transform)}
            InstanceData.RootNodeOfTree.Combined_mtx = InstanceData.RootNodeOfTree.Local_mtx
        End Sub

        ''' <summary>
        ''' Runs before any UpdateNodes call, while each node's Combined_mtx still equals its own
        ''' local transform, so the result is the first child's local position minus the root's. The
        ''' root must have at least one child, or Children(0) throws. UpdateNodes writes these
        ''' components back for each locked axis.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub SaveFirstNodePosition(RootNode As ModelNode, InstanceData As SkinnedInstanceData)
            'SAVE THE XYZ COORDINATES OF THE FIRST CHILD NODE DO NOT CONSIDER THE OH IS JUST THE MESH POSITION
            InstanceData.SavedRooNodePostion = RootNode.Children(0).Combined_mtx.Position - RootNode.Combined_mtx.Position
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub CreateMeshsAndBones_And_Materials(scene As Assimp.Scene) 'CREATE MESH DATA SKINNED OF WHOLE SKINNED DATA
            'Each model mesh contains vertices which are influenced by bones.
            'Each bone has an "Offset-Matrix" which holds the information
            'on how much each bone influences a vertex of the model
            '(inverse bind-pose).
            'Create all meshes:
            ReDim Meshs(scene.Meshes.Count - 1)
            ' Sized from mMaterialDataFile's source, the mAiScene field rather than the parameter;
            ' CreateModel passes that same scene, so both sizes come from one file.
            ReDim mMaterialDataFile(mAiScene.MaterialCount - 1)
            Dim m As Assimp.Mesh
            Dim sMesh As SkinMesh
            For i = 0 To scene.Meshes.Count - 1
                m = scene.Meshes(i)
                sMesh = New SkinMesh With {.Name = m.Name, .MeshNumber = i, .Material_Index = m.MaterialIndex}
                sMesh.Material_Name = scene.Materials(sMesh.Material_Index).Name
                'LOAD MATERIAL DATA:
                Dim mat As Assimp.Material = scene.Materials(sMesh.Material_Index)
                'only the material for this mesh:
                With sMesh.Material
                    .ColorDiffuse = TZGlobal.Colors.Get_Color(mat.ColorDiffuse)
                    .ColorSpecular = TZGlobal.Colors.Get_Color(mat.ColorSpecular)
                    ' Two-sided materials turn culling off; all other materials cull front faces.
                    If mat.IsTwoSided = True Then
                        .CullMode = eCullMode.None
                    Else
                        .CullMode = eCullMode.Front
                    End If
                    .Name = mat.Name
                    .Reflectivity = mat.Reflectivity
                    ' Rescales a 0 to 100 shininess to 0 to 255, so 100 becomes 255 and 40 becomes
                    ' 102. Specular is only switched on here, never off.
                    .Shininess = mat.Shininess * 255 / 100 '[0/100]->[0/255]
                    If .Shininess > 0 Then
                        .Enable_Specular = True
                    End If
                    'Textures specified in .Material:
                    If mat.HasTextureHeight = True Then
                        ' A height texture turns parallax on with fixed default settings.
                        .Enable_Parallax = True
                        .Depth_Offset = 10.0
                        .Detail_Tile = 0.0
                        .Parallax_Scale = 0.04
                        .Parallax_Step_Min = 8
                        .Parallax_Step_Max = 100
                    End If
                    If mat.HasTextureNormal = True Then
                        .Enable_NormalMap = True
                    End If
                    Dim Bump As Boolean = False
                    ' A height map without a normal map is used as a bump map: normal mapping is
                    ' turned on and parallax off. Bump then swaps which texture types the Height
                    ' and Normals slots load, so the height texture lands in the Normals slot.
                    If mat.HasTextureHeight = True AndAlso mat.HasTextureNormal = False Then
                        .Enable_NormalMap = True
                        .Enable_Parallax = False
                        Bump = True
                    End If
                    'LOAD TEXTURE FROM MATERIAL:
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, eTextureType.Diffuse, .Texture(eTextureType.Diffuse))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, If(Bump = False, eTextureType.Height, eTextureType.Normals), .Texture(eTextureType.Height))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, If(Bump = False, eTextureType.Normals, eTextureType.Height), .Texture(eTextureType.Normals))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, eTextureType.Reflection, .Texture(eTextureType.Reflection))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, eTextureType.Specular, .Texture(eTextureType.Specular))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, eTextureType.Detail, .Texture(eTextureType.Detail))
                    Manager.mTextures.Load_Texture(Path, mAiScene, mat, eTextureType.Detail_Normal, .Texture(eTextureType.Detail_Normal))
                    'Set GUID if not exist for Data-File:
                    If String.IsNullOrWhiteSpace(.Name) = True Then
                        ' A material without a usable name takes its generated GUID string as its
                        ' name.
                        .Create_Guid(False)
                        .Name = .mGUID_Data
                    End If
                End With
                'LOAD STATIC MATERIAL FOR ASSET-SCREEN-FORM:
                With mMaterialDataFile(sMesh.Material_Index)
                    .mColorDiffuse = sMesh.Material.ColorDiffuse
                    .mColorSpecular = sMesh.Material.ColorSpecular
                    .mCullMode = sMesh.Material.CullMode
                    .mName = sMesh.Material.Name
                    .mReflectivity = sMesh.Material.Reflectivity
                    .mShininess = sMesh.Material.Shininess
                    .mEnable_NormalMap = sMesh.Material.Enable_NormalMap
                    .mEnable_Specular = sMesh.Material.Enable_Specular
                    .mDepth_Offset = sMesh.Material.Depth_Offset
                    .mDetail_Tile = sMesh.Material.Detail_Tile
                    .mParallax_Scale = sMesh.Material.Parallax_Scale
                    .mParallax_Step_Min = sMesh.Material.Parallax_Step_Min
                    .mParallax_Step_Max = sMesh.Material.Parallax_Step_Max
                    .mTexture_Move = sMesh.Material.Texture_Move
                    'LOAD TEXTURE GUID FROM MATERIAL
                    .mTexture_Diffuse_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Diffuse, .mTexture_Diffuse_Name, mAiScene)
                    .mTexture_Height_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Height, .mTexture_Height_Name, mAiScene)
                    .mTexture_Normals_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Normals, .mTexture_Normals_Name, mAiScene)
                    .mTexture_Reflection_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Reflection, .mTexture_Reflection_Name, mAiScene)
                    .mTexture_Specular_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Specular, .mTexture_Specular_Name, mAiScene)
                    .mTexture_Detail_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Detail, .mTexture_Detail_Name, mAiScene)
                    .mTexture_Detail_Normal_Filename = Manager.mTextures.Get_Texture_Filename(Path, mAiScene.Materials(sMesh.Material_Index), eTextureType.Detail_Normal, .mTexture_Detail_Normal_Name, mAiScene)
                End With
                'BONES:
                Dim bones As List(Of Assimp.Bone) = m.Bones
                Dim sBone As Assimp.Bone
                sMesh.HasBones = m.HasBones
                ' Both arrays get one more slot than the mesh has bones. Slot 0 is the mesh's own
                ' identity pseudo-bone, and Assimp bone b goes to slot b+1, the same index
                ' CopyVertexIndexData writes into the vertices. Example: three bones fill slots 1
                ' to 3 of a four-slot array.
                ReDim sMesh.Shader_Matrices(bones.Count)
                sMesh.Shader_Matrices(0) = Matrix.Identity
                ReDim sMesh.MeshBones(m.BoneCount)
                'FIRST BONE (ROOT-BONE) CONTAINS OFFSET ZEROED-IDENTITY AND NAME OF MESH
                sMesh.MeshBones(0) = New ModelBone
                With sMesh.MeshBones(0)
                    .Offset_Mtx = Matrix.Identity
                    ' Because slot 0 carries the mesh name, a tree node with that name also
                    ' matches in GetBoneForMesh and drives Shader_Matrices(0).
                    .Name = m.Name
                    .MeshIndex = i
                    .BoneIndex = 0
                End With
                'NEXT BONDES ARE TAKEN FROM MESH:
                Dim fi As Integer
                For b As Integer = 0 To bones.Count - 1
                    sBone = bones(b)
                    fi = b + 1
                    sMesh.Shader_Matrices(fi) = Matrix.Identity
                    sMesh.MeshBones(fi) = New ModelBone
                    With sMesh.MeshBones(fi)
                        .Name = sBone.Name
                        .Offset_Mtx = TZGlobal.Converts.Convert_Matrix(sBone.OffsetMatrix)
                        .MeshIndex = i
                        .BoneIndex = fi
                        .numWeightedVerts = sBone.VertexWeightCount
                    End With
                Next
                Meshs(i) = sMesh
            Next
        End Sub

        ''' <summary>
        ''' Fills the tree depth-first from the Assimp node hierarchy, keeping Assimp's child order.
        ''' For each node it links the meshes the node references. For every mesh, it then adds the
        ''' first bone whose name equals the node name to UniqueMeshBones, so one node can drive a
        ''' bone slot in several meshes.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub CreateTreeTransforms(treeNode As ModelNode, scene As Assimp.Scene, curAssimpNode As Assimp.Node)
            'Copy name and transform of current aiNode:
            'This information will later be updated
            'in the "Update(...)"-method according to
            'the current animation and time.
            treeNode.Name = curAssimpNode.Name
            treeNode.Local_mtx = TZGlobal.Converts.Convert_Matrix(curAssimpNode.Transform)
            'Create dummy matrices for the interim process.
            'These dummies will later hold the current animation
            'transforms:
            treeNode.Combined_mtx = TZGlobal.Converts.Convert_Matrix(curAssimpNode.Transform)
            '
            'MESH NODES
            'Check wether the current node is holding a link to a mesh:
            If curAssimpNode.HasMeshes Then
                treeNode.IsMeshNode = True
                For Each i As Integer In curAssimpNode.MeshIndices
                    ' If several nodes list the same mesh, the last one visited keeps the link.
                    Meshs(i).Node_With_Anim_Trans = treeNode 'ASSIGN THIS NODE TO WORLD TRANSFORM
                Next
            End If
            'BONE NODES
            'MESH-ATTACHEMENT AND BONE CONTROLLER
            Dim bone As ModelBone = Nothing
            For w = 0 To scene.Meshes.Count - 1
                Dim boneIndexInMesh = 0
                If GetBoneForMesh(Meshs(w), treeNode.Name, bone, boneIndexInMesh) = True Then 'Maybe multiple bones effect on this node
                    treeNode.HasRealBone = True
                    treeNode.isBoneOnRoute = True
                    ' Rewrites the bone's indexes with the same mesh index and slot it received
                    ' when it was created.
                    bone.MeshIndex = w
                    bone.BoneIndex = boneIndexInMesh
                    treeNode.UniqueMeshBones.Add(bone)
                End If
            Next
            'NODE HIERARCHY:
            Dim node As Assimp.Node
            Dim modelChildNode As ModelNode
            For i = 0 To curAssimpNode.Children.Count - 1
                'Find the curAssimpNode which Is assigned to the aiNode treeNode.Children(i)
                node = curAssimpNode.Children(i)
                modelChildNode = New ModelNode With {.Parent = treeNode, .Name = node.Name}
                ' The parent's bone check has already run, so its isBoneOnRoute flag is final when
                ' the child copies it. The child can still set the flag itself during its own
                ' call.
                If modelChildNode.Parent.isBoneOnRoute = True Then modelChildNode.isBoneOnRoute = True
                treeNode.Children.Add(modelChildNode)
                ' treeNode.Children(i) is the node just added, because children are appended in
                ' loop order.
                CreateTreeTransforms(treeNode.Children(i), scene, node)
            Next
        End Sub

        ''' <summary>
        ''' Appends one RigAnimation per clip in the scene to AnimationList, after any clips already
        ''' there. Each node channel becomes an AnimNodes with its keys in the file's order, which
        ''' Interpolate expects to be ascending in time. The loop extension is copied from the
        ''' instance data at this point, so later changes to addedLoppingDuration do not reach clips
        ''' already read.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub PrepareAnimationData(scene As Assimp.Scene, InstanceData As SkinnedInstanceData, ByRef AnimationList As List(Of RigAnimation))
            Dim animation As Assimp.Animation
            Dim raniminfo As RigAnimation
            'Loot all available Animations:
            For l = 0 To scene.Animations.Count - 1
                animation = scene.Animations(l)
                raniminfo = New RigAnimation
                raniminfo.Animation_Name = animation.Name
                ' A file that gives no rate reports 0; such clips run at 25 ticks per second, the
                ' importer's usual default.
                raniminfo.TickPerSecond = If(animation.TicksPerSecond = 0, 25, animation.TicksPerSecond)
                raniminfo.DurationInTicks = animation.DurationInTicks
                raniminfo.DurationInTickAdded = InstanceData.addedLoppingDuration
                ' Ticks divided by ticks per second, rounded by CInt. Example: 96 ticks at 24 per
                ' second give 4.
                raniminfo.TotalFrames = CInt(animation.DurationInTicks / raniminfo.TickPerSecond)
                raniminfo.HasNodeAnims = animation.HasNodeAnimations
                raniminfo.HasMeshAnims = animation.HasMeshAnimations
                raniminfo.AnimatedNodes = New List(Of AnimNodes)
                'Transformation for all Animated SceneNodes:
                Dim AnimatedNode As AnimNodes
                For i = 0 To animation.NodeAnimationChannels.Count - 1
                    With animation.NodeAnimationChannels(i)
                        AnimatedNode = New AnimNodes With {.nodeName = .NodeName}
                        'Pointer to model node which is assinged to this animation node
                        Dim node = GetRefToNode(.NodeName, InstanceData.RootNodeOfTree)
                        AnimatedNode.NodeRef = node 'Further reference to node
                        'ROTATION:
                        Dim rot As Assimp.Quaternion
                        For Each key As Assimp.QuaternionKey In .RotationKeys
                            rot = key.Value
                            AnimatedNode.qRotTime.Add(key.Time)
                            AnimatedNode.qrot.Add(New Quaternion(rot.X, rot.Y, rot.Z, rot.W))
                        Next
                        'POSITION:
                        Dim pos As Assimp.Vector3D
                        For Each key As Assimp.VectorKey In .PositionKeys
                            pos = key.Value
                            AnimatedNode.PositionTime.Add(key.Time)
                            AnimatedNode.Position.Add(New Vector3(pos.X, pos.Y, pos.Z))
                        Next
                        'SCALING:
                        Dim sacle As Assimp.Vector3D
                        For Each key As Assimp.VectorKey In .ScalingKeys
                            sacle = key.Value
                            AnimatedNode.ScaleTime.Add(key.Time)
                            AnimatedNode.Scale.Add(New Vector3(sacle.X, sacle.Y, sacle.Z))
                        Next
                        'Add...
                        raniminfo.AnimatedNodes.Add(AnimatedNode)
                    End With
                Next 'NODES
                AnimationList.Add(raniminfo)
            Next 'ANIMATIONS
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Add_Animation(AnimationPath As String, InstanceData As SkinnedInstanceData, ByRef AnimationList As List(Of RigAnimation))
            'Load FBX:
            Dim mAiScene As Assimp.Scene
            ' Only the import runs under the engine's Assimp lock. The clips are read afterwards
            ' from the local scene, which shadows the field of the same name.
            SyncLock Manager.mEngine.mLockAssimp
                Using mimporter As Assimp.AssimpContext = Manager.mScenes.Create_AssimpImporter
                    mAiScene = mimporter.ImportFile(AnimationPath, LoadingFlag)
                End Using
            End SyncLock
            'Read all available animation data from model file:
            PrepareAnimationData(mAiScene, InstanceData, AnimationList)
            ' The logged ID is the index of the last clip in the list, which is this file's last
            ' clip when the file had any clips.
            Manager.mLog.Write("SKINNEDMESH: " + IO.Path.GetFileName(Path) + " LOAD ANIMATION: " + IO.Path.GetFileName(AnimationPath) + " Success! ID = " + CStr((AnimationList.Count - 1)), eLogState.Success)
        End Sub

        ''' <summary>
        ''' Builds each mesh's GPU data in scene order. The indices go straight into a 32-bit index
        ''' buffer. Each vertex gets its position, first UV set, normal and tangent when present,
        ''' plus up to four bone influences packed into BlendIndices and BlendWeights. The filled
        ''' array is then uploaded into a vertex buffer.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub CopyVertexIndexData(scene As Assimp.Scene) 'COPY VERTEX AND INDEX OF WHOLE SCENE DATA TO INSTANCE DATA SUBMESH
            Dim m As Assimp.Mesh
            For i = 0 To scene.Meshes.Count - 1
                m = scene.Meshes(i)
                'Copy indices to IndexBuffer:
                Dim indices = m.GetIndices
                Meshs(i).IndicesCount = indices.Length
                Meshs(i).Indices = indices
                Using ds = New DataStream(indices, True, True)
                    ds.Position = 0
                    ' The byte size is the index count times 4, with a 4-byte stride, which
                    ' matches the Integer indices.
                    Meshs(i).IndexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, ds, indices.Length * 4, SlimDX.Direct3D11.ResourceUsage.Default, SlimDX.Direct3D11.BindFlags.IndexBuffer, SlimDX.Direct3D11.CpuAccessFlags.None, SlimDX.Direct3D11.ResourceOptionFlags.None, 4)
                End Using
                Meshs(i).mBoundingBox = New ValdeNor.Geometry.Cube
                Meshs(i).mBoundingBox.Reset()
                'Create structure for assigning vertex weights and indices:
                Dim num As Integer = m.Vertices.Count
                ' Running totals over all meshes; CreateModel zeroes them before this runs.
                mTotalVertexCount += num
                mTotalTriangleCount += m.FaceCount
                Dim Vertices(m.VertexCount - 1) As TZGlobal.Vertices.VertexSkin
                'Create Vertex and UV (TEXTURE-Coords):
                Dim loc As Assimp.Vector3D
                Dim tx As Assimp.Vector3D
                Dim nl As Assimp.Vector3D
                Dim tn As Assimp.Vector3D
                For j = 0 To num - 1
                    loc = m.Vertices(j)
                    Vertices(j).Position = New Vector3(loc.X, loc.Y, loc.Z)
                    Meshs(i).mBoundingBox.Analyze(Vertices(j).Position)
                    If m.HasTextureCoords(0) = True Then
                        tx = m.TextureCoordinateChannels(0)(j)
                        Vertices(j).TexCoord = New Vector2(tx.X, tx.Y)
                    End If
                    If m.HasNormals Then
                        nl = m.Normals(j)
                        Vertices(j).Normal = New Vector3(nl.X, nl.Y, nl.Z)
                    End If
                    If m.HasTangentBasis Then
                        tn = m.Tangents(j)
                        Vertices(j).Tangent = New Vector3(tn.X, tn.Y, tn.Z)
                    End If
                    ' Every vertex starts with no influences; if no bone lists the vertex, its
                    ' indices and weights stay zero.
                    Vertices(j).BlendIndices = Vector4.Zero
                    Vertices(j).BlendWeights = Vector4.Zero
                Next
                'PREPARE BONES:
                Dim tempBoneInfo(m.Vertices.Count - 1) As TempVertWeightIndices
                ' Collects every influence per vertex. For each bone, each vertex and weight pair
                ' appends three entries to that vertex's record: the vertex index, the bone's slot
                ' (its list position plus 1) and the weight. Example: a vertex weighted 0.7 by
                ' bone 0 and 0.3 by bone 2 collects slots 1 and 3 with those weights.
                If m.HasBones = True Then
                    'LOAD BONES INTO MESH:
                    Meshs(i).HasBones = m.HasBones
                    Meshs(i).HasMeshAnimAttachements = m.HasMeshAnimationAttachments
                    'Loop the bones in the mesh (bones that affect verts in the mesh)
                    Dim b As Assimp.Bone
                    Dim boneID_FlatIndex As Integer
                    For BoneInModel = 0 To m.Bones.Count - 1
                        b = m.Bones(BoneInModel)
                        'Adding 1 to slot zero, because shader expects id starting at 1
                        boneID_FlatIndex = BoneInModel + 1
                        For w = 0 To b.VertexWeightCount - 1
                            Dim vertID As Integer = b.VertexWeights(w).VertexID
                            Dim weight As Single = b.VertexWeights(w).Weight
                            If tempBoneInfo(vertID) Is Nothing Then tempBoneInfo(vertID) = New TempVertWeightIndices
                            'Just as a safety measure we add 1 to temp boneIDs because shader expects it
                            With tempBoneInfo(vertID)
                                .vertIndices.Add(vertID)
                                .vertFlatBoneId.Add(boneID_FlatIndex)
                                .vertBoneWeights.Add(weight)
                                .numBonesForThisVert += 1
                            End With
                        Next
                    Next
                Else
                    'IF THERES NO ANY BONES FOR THIS MESH
                    For j = 0 To tempBoneInfo.Length - 1
                        ' Without bones, every vertex gets a single influence, slot 0 with weight
                        ' 1, so it follows the mesh's identity pseudo-bone matrix.
                        tempBoneInfo(j) = New TempVertWeightIndices
                        If tempBoneInfo(j).vertIndices.Count = 0 Then
                            tempBoneInfo(j).vertIndices.Add(j)
                            tempBoneInfo(j).vertFlatBoneId.Add(0)
                            tempBoneInfo(j).vertBoneWeights.Add(1)
                        End If
                    Next
                End If
                'HERE WE LOAD THE FLATTENED BONEDATA INTO VERTEX-WEIGHT-COMPONENTS:
                For j = 0 To tempBoneInfo.Length - 1
                    ' Packs the first four influences of each vertex into X, Y, Z and W, in the
                    ' order the bones listed them; any influences beyond four are dropped. Every
                    ' index in a record is that vertex's own, so all writes land on vertex j. A
                    ' vertex that no bone mentions has no record and keeps zero indices and
                    ' weights. The earlier example gives BlendIndices (1, 3, 0, 0) and
                    ' BlendWeights (0.7, 0.3, 0, 0).
                    If tempBoneInfo(j) IsNot Nothing Then
                        Dim vertIndices As Integer() = tempBoneInfo(j).vertIndices.ToArray
                        Dim BoneIds As Integer() = tempBoneInfo(j).vertFlatBoneId.ToArray
                        Dim weights As Single() = tempBoneInfo(j).vertBoneWeights.ToArray
                        If BoneIds.Length > 3 Then
                            Vertices(vertIndices(3)).BlendIndices.W = BoneIds(3)
                            Vertices(vertIndices(3)).BlendWeights.W = weights(3)
                        End If
                        If BoneIds.Length > 2 Then
                            Vertices(vertIndices(2)).BlendIndices.Z = BoneIds(2)
                            Vertices(vertIndices(2)).BlendWeights.Z = weights(2)
                        End If
                        If BoneIds.Length > 1 Then
                            Vertices(vertIndices(1)).BlendIndices.Y = BoneIds(1)
                            Vertices(vertIndices(1)).BlendWeights.Y = weights(1)
                        End If
                        If BoneIds.Length > 0 Then
                            Vertices(vertIndices(0)).BlendIndices.X = BoneIds(0)
                            Vertices(vertIndices(0)).BlendWeights.X = weights(0)
                        End If
                    End If
                Next
                tempBoneInfo = Nothing
                Meshs(i).vertices = Vertices

                'Create and fill the datastream:
                Dim dsv As New DataStream(TZGlobal.Vertices.VertexSkin.mySize * scene.Meshes(i).VertexCount, False, True)
                ' The stream is sized as the vertex size times the vertex count, exactly the array
                ' written into it. Its position is then reset so the buffer reads from the start.
                dsv.WriteRange(Of TZGlobal.Vertices.VertexSkin)(Vertices) 'Copy all vertices(struct-type) to datastream
                dsv.Position = 0
                '...and use this for creating the buffer:
                Meshs(i).VertexBuffer = New SlimDX.Direct3D11.Buffer(Manager.mEngine.mDev, dsv, CInt(dsv.Length), SlimDX.Direct3D11.ResourceUsage.Default, SlimDX.Direct3D11.BindFlags.VertexBuffer, SlimDX.Direct3D11.CpuAccessFlags.None, SlimDX.Direct3D11.ResourceOptionFlags.None, TZGlobal.Vertices.VertexSkin.mySize)
                dsv.Dispose()
                dsv = Nothing
                Meshs(i).VertexBufferBinding = New SlimDX.Direct3D11.VertexBufferBinding(Meshs(i).VertexBuffer, TZGlobal.Vertices.VertexSkin.mySize, 0)
            Next
        End Sub

#End Region

#Region "Update-Model-Animation"

        ''' <summary>
        ''' Searches depth-first, each parent before its children and children in list order.
        ''' Returns the first node whose name matches exactly, or Nothing when none does, so
        ''' duplicate names resolve to the earliest node in that order.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Shared Function GetRefToNode(name As String, node As ModelNode) As ModelNode
            Dim theNode As ModelNode = Nothing
            If node.Name = name Then
                Return node
            Else
                If theNode Is Nothing AndAlso node.Children.Count > 0 Then
                    For i As Integer = 0 To node.Children.Count - 1
                        theNode = GetRefToNode(name, node.Children(i))
                        If theNode IsNot Nothing Then Return theNode
                    Next
                End If
            End If
            Return theNode
        End Function

        ''' <summary>
        ''' Searches the mesh's bone slots one by one, slot 0 included. On a match it returns True
        ''' with the bone and its slot; otherwise it returns False with Nothing and 0. Only the
        ''' first slot with the name is returned.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function GetBoneForMesh(sMesh As SkinMesh, name As String, ByRef bone As ModelBone, ByRef boneIndexInMesh As Integer) As Boolean
            Dim res = False
            bone = Nothing
            boneIndexInMesh = 0
            'HERE WE COMPARE IF THE NODE NAME IS EXISTS IN OUR MESH MODEL:
            For i = 0 To sMesh.MeshBones.Length - 1
                If (sMesh.MeshBones(i).Name = name) Then
                    res = True
                    bone = sMesh.MeshBones(i)
                    boneIndexInMesh = i
                    Exit For
                End If
            Next
            Return res
        End Function

        ''' <summary>
        ''' Order matters here. Local matrices are sampled first, then the combined and shader
        ''' matrices are rebuilt top-down from them, and the mesh nodes are reset last. While the
        ''' clip is stopped, the tree is still recombined from the last sampled local matrices, so
        ''' the pose holds.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Update(TotalTimeInTick As Double, Logic As AnimationLogic, InstanceData As SkinnedInstanceData)
            If Logic.AnimationRunning = True Then
                'Update Local-Transforms:
                UpdateModelAnimations(Logic, TotalTimeInTick, InstanceData)
            End If
            'Update Combined-Transforms:
            UpdateNodes(InstanceData.RootNodeOfTree, InstanceData)
            'MESH-ATTACHEMENT:
            UpdateMeshAnims(Logic)
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Render_Node(World As Matrix, InstanceData As SkinnedInstanceData)
            Render_Node(InstanceData.RootNodeOfTree, World.Position, World)
        End Sub

        ''' <summary>
        ''' Debug view of the skeleton: draws a line from each node's parent to the node in world
        ''' space, starting at the World origin for the root, and labels each node with its name. A
        ''' node's world position is its combined matrix times World, and that point starts the
        ''' lines to its children.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Render_Node(Node As ModelNode, Position As Vector3, World As Matrix)
            Dim pos1 As Vector3 = Position
            Dim pos2 As Vector3 = (Node.Combined_mtx * World).Position
            Manager.Lines.Draw_Line(pos1, pos2, Color.Aqua, Matrix.Identity, False)
            Manager.mEngine.Text_Billboard_Write(Node.Name, pos2, Color.Gold, 0.25F)
            'Check the children
            For Each nd As ModelNode In Node.Children
                Render_Node(nd, pos2, World)
            Next
        End Sub

        ''' <summary>
        ''' Walks the tree top-down, so a parent's Combined_mtx is final before its children read
        ''' it. The root takes its local matrix unchanged. Every other node multiplies its local
        ''' matrix by its parent's combined matrix, which with SlimDX's row vectors applies the
        ''' child's transform first.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub UpdateNodes(ByRef Node As ModelNode, InstanceData As SkinnedInstanceData)
            'Update current Transforms:
            'COMBINE PARENT TRANSFORM WITH CURRENT ASSIMP LOCAL(node.Transform):
            If Node.Parent IsNot Nothing Then
                If Node.Parent.IsRootNode = True Then
                    'OPEN THE X AXIS ON THE ROOT ANIMATION NODE OTHERWISE THE OBJECT WONT MOVE 
                    'CLOSE THE X AXIS IN THE FIRST CHILD NODE OTHERWISE THE OBJECTS RENDER OUT FROM POSITION
                    Dim m As Matrix = Node.Local_mtx
                    ' For the root's direct children, each locked axis replaces one translation
                    ' component (M41, M42 or M43) of a copy of the local matrix with the offset
                    ' saved at load. The animation then cannot move the model along that axis, and
                    ' the stored Local_mtx is left unchanged.
                    If InstanceData.Lock_Animation_X = True Then m.M41 = InstanceData.SavedRooNodePostion.X
                    If InstanceData.Lock_Animation_Y = True Then m.M42 = InstanceData.SavedRooNodePostion.Y
                    If InstanceData.Lock_Animation_Z = True Then m.M43 = InstanceData.SavedRooNodePostion.Z
                    Node.Combined_mtx = m * Node.Parent.Combined_mtx
                Else
                    'FIRST CHILD NODE OR REST OF THE CHILD NODES
                    Node.Combined_mtx = Node.Local_mtx * Node.Parent.Combined_mtx
                End If
            Else
                Node.Combined_mtx = Node.Local_mtx   '<--- BONE-MATRIX
            End If
            'UPDATE MATRICS AFTER CALCULATING OUVER TRANSFORMATION:
            For b = 0 To Node.UniqueMeshBones.Count - 1
                ' Each bone this node drives gets its offset times this node's combined matrix,
                ' stored in its mesh's slot. Vertices with that blend index refer to this slot.
                Meshs(Node.UniqueMeshBones(b).MeshIndex).Shader_Matrices(Node.UniqueMeshBones(b).BoneIndex) = Node.UniqueMeshBones(b).Offset_Mtx * Node.Combined_mtx
            Next
            For Each nd In Node.Children
                UpdateNodes(nd, InstanceData)
            Next
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub UpdateModelAnimations(Logic As AnimationLogic, TotalTimeInTick As Double, InstanceData As SkinnedInstanceData)
            ' Only the current clip's node channels are sampled. Nodes the clip does not animate
            ' keep whatever local matrix they last had, either the file's transform or a pose from
            ' an earlier clip.
            If Logic.Animations.Count <> 0 AndAlso Logic.CurrentAnimation < Logic.Animations.Count Then
                'With "Looping" --> CurretAnimFrameTime AND TimeStart
                AnimationTimeLogic(Logic, TotalTimeInTick, InstanceData)
                'ANIMATE ASSIMP-NODES WITH ROTATION/TRANSLATION AND SCALE:
                'BONE-ITERATION BASED ON ANIMATION!
                For i As Integer = 0 To Logic.Animations(Logic.CurrentAnimation).AnimatedNodes.Count - 1
                    Dim Node = Logic.Animations(Logic.CurrentAnimation).AnimatedNodes(i).NodeRef
                    If Node IsNot Nothing Then
                        'UPDATE THE LOCAL MATRIX    
                        'DURING ANIMATION THIS MATRICES ARE INTERPOLATED
                        Node.Local_mtx = Logic.Animations(Logic.CurrentAnimation).Interpolate(InstanceData.CurrentAnimFrameTime, Logic.Animations(Logic.CurrentAnimation).AnimatedNodes(i))
                    End If
                Next
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub AnimationTimeLogic(Logic As AnimationLogic, TotalTimeInTick As Double, InstanceData As SkinnedInstanceData)
            'VERY LARGE NUMBERS IN DOUBLE CAN'T BE CONVERTED TO SINGLE -> Single is not big enough to hold that value.:
            'The exception is raised because the Single type is not able to hold the specified value: ex: DOUBLE VALUE = 7.55361113353446E+18
            'You need to change the TotalTimeInTick to something smaller. On return it will be detected that there is an overload of small value:
            ' The engine time is in milliseconds; the clip time is in ticks (seconds x ticks per second).
            InstanceData.CurrentAnimFrameTime = CSng((TotalTimeInTick - Logic.TimeStart) / 1000 * Logic.Animations(Logic.CurrentAnimation).TickPerSecond)
            Dim maxTime As Single = CSng(Logic.Animations(Logic.CurrentAnimation).DurationInTicks + Logic.Animations(Logic.CurrentAnimation).DurationInTickAdded)
            'OVERRIDE LOOP:
            If InstanceData.OverrideAnimFrameTime >= 0 Then
                ' An override of 0 or more replaces the computed time. An override beyond the loop
                ' period is reset to 0 for later frames, but this frame still uses it and reaches
                ' the check below.
                InstanceData.CurrentAnimFrameTime = InstanceData.OverrideAnimFrameTime
                If InstanceData.OverrideAnimFrameTime > maxTime Then InstanceData.OverrideAnimFrameTime = 0
            End If
            'LOOP
            If InstanceData.CurrentAnimFrameTime > maxTime Then
                ' Looping subtracts one period and restarts the clock at the current time; for
                ' example, a period of 100 and a time of 130 give 30. Without looping the clip
                ' stops, and this frame Interpolate still receives the over-long time and wraps it
                ' itself.
                If InstanceData.LoopAnimation = True Then
                    InstanceData.CurrentAnimFrameTime -= maxTime
                    Logic.TimeStart = CSng(TotalTimeInTick)
                Else
                    InstanceData.currentFrame = 0
                    Logic.TimeStart = 0
                    Logic.AnimationRunning = False
                End If
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub UpdateMeshAnims(Logic As AnimationLogic)
            ' Runs after UpdateNodes, so this frame's shader matrices are already written. It sets
            ' each mesh node's combined matrix to identity whenever the current clip has node
            ' channels. CombinedFinalTransform returns that identity until UpdateNodes recomputes
            ' the matrix. CurrentAnimation must be a valid index here.
            If Logic.Animations.Count <> 0 Then 'Animation Layer Is EMPTY
                'Mesh Attachement - a node takes a meshes world Transform
                For w = 0 To Meshs.Length - 1
                    If Logic.Animations(Logic.CurrentAnimation).AnimatedNodes.Count > 0 Then
                        Meshs(w).Node_With_Anim_Trans.Combined_mtx = Matrix.Identity
                    End If
                Next
            End If
        End Sub

#End Region

#Region "Interface"

        ''' <summary>
        ''' Reloads by disposing everything first and then running Load again on the same path.
        ''' </summary>
        Protected Friend Overrides Sub FileChanged()
            Dispose(True)
            Load()
        End Sub

        Protected Friend Overrides Sub Dispose(disposing As Boolean)
            If disposing = True Then
                Manager.mLog.Write("SKINNEDDATA: Unload SkinnedData: " + IO.Path.GetFileName(Path), eLogState.Destruction)
                ' Meshes, clips and the default tree are released only when the last load did not
                ' fail. The scene, the counters and the Loaded flag are reset in every case.
                If Load_Failed = False Then
                    If Meshs IsNot Nothing Then
                        For i = 0 To Meshs.Count - 1
                            Meshs(i).Dispose()
                            Meshs(i) = Nothing
                        Next
                        Meshs = Nothing
                    End If
                    'DISPOSE ANIMATION:
                    If mAnimations.Count > 0 Then
                        For a = 0 To mAnimations.Count - 1
                            mAnimations(a).Dispose()
                        Next
                        mAnimations.Clear()
                    End If
                    'DISPOSE INSTANCE-DATA:
                    Default_InstanceData.Dispose() 'ADDED DEFAULT-INSTANCE-DATA
                End If
                If mAiScene IsNot Nothing Then
                    mAiScene.Clear() 'DISPOSE ASSIMP-SCENE
                    mAiScene = Nothing
                End If
                'LOADING
                mTotalVertexCount = 0
                mTotalTriangleCount = 0
                Loaded = False
            End If
        End Sub

#End Region

    End Class
End Namespace
