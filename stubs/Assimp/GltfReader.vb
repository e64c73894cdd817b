' Stand-in for Assimp's glTF 2.0 importer: reads the model with SharpGLTF.Core and builds the
' Assimp scene. One Assimp mesh per glTF primitive; bones from the skin of the first node that
' uses the mesh; animations in ticks of 1 ms (TicksPerSecond 1000), a node with no track of a kind
' gets one key of its rest value. Post-process steps done: MakeLeftHanded (mirror Z), FlipUVs,
' PreTransformVertices (bake node transforms, flat root, no bones), CalculateTangentSpace (where the
' file has no tangents), SortByPrimitiveType (drops the types its config names); strips and fans
' are always triangulated. The other steps only clean or reorder data and leave it as read.
Imports System.Linq
Imports G = SharpGLTF.Schema2
Imports N = System.Numerics

Namespace Assimp

    Friend Class GltfReader
        Private Shared ReadOnly ImageExtensions As String() = {".png", ".jpg", ".jpeg", ".dds", ".webp", ".ktx2", ".bmp", ".tga"}
        Private Shared ReadOnly Mirror As N.Matrix4x4 = N.Matrix4x4.CreateScale(1, 1, -1)

        Private mModel As G.ModelRoot
        Private mSteps As PostProcessSteps
        Private mRemoved As PrimitiveType
        Private mLeftHanded As Boolean
        Private ReadOnly mScene As New Scene
        Private ReadOnly mMeshMap As New Dictionary(Of Integer, List(Of Integer))
        Private ReadOnly mEmbedded As New Dictionary(Of Integer, String)
        Private mDefaultMaterial As Integer = -1

        Friend Shared Function Read(stream As IO.Stream, folder As String, steps As PostProcessSteps, removed As PrimitiveType) As Scene
            Dim context As G.ReadContext = G.ReadContext.Create(Function(name As String) ReadSideFile(folder, name))
            context.Validation = SharpGLTF.Validation.ValidationMode.Skip
            Dim reader As New GltfReader With {.mSteps = steps, .mRemoved = removed, .mLeftHanded = (steps And PostProcessSteps.MakeLeftHanded) <> 0}
            reader.mModel = context.ReadSchema2(stream)
            Return reader.Build()
        End Function

        ''' <summary>A missing image only leaves its slot naming the file; a missing buffer fails the import.</summary>
        Private Shared Function ReadSideFile(folder As String, name As String) As ArraySegment(Of Byte)
            Dim file As String = If(folder Is Nothing, Nothing, IO.Path.Combine(folder, Uri.UnescapeDataString(name)))
            If file IsNot Nothing AndAlso IO.File.Exists(file) Then Return New ArraySegment(Of Byte)(IO.File.ReadAllBytes(file))
            ' Assimp's glTF2 importer keeps only the path of an image stored outside the file and
            ' never opens it, but SharpGLTF asks for every image file while reading; this stub
            ' reads images that exist and hands back empty bytes for missing ones, so their slots
            ' keep just the path, as in Assimp.
            If ImageExtensions.Contains(IO.Path.GetExtension(name).ToLowerInvariant) Then Return New ArraySegment(Of Byte)(New Byte() {})
            Throw New IO.FileNotFoundException("Missing file " & name, name)
        End Function

        Private Function Build() As Scene
            For Each m As G.Material In mModel.LogicalMaterials
                mScene.Materials.Add(ConvertMaterial(m))
            Next
            Dim gScene As G.Scene = If(mModel.DefaultScene, mModel.LogicalScenes.FirstOrDefault)
            Dim roots As List(Of G.Node) = If(gScene Is Nothing, mModel.LogicalNodes.Where(Function(n) n.VisualParent Is Nothing).ToList, gScene.VisualChildren.ToList)

            If (mSteps And PostProcessSteps.PreTransformVertices) <> 0 Then
                mScene.RootNode = New Node With {.Name = If(roots.Count = 1, NodeName(roots(0)), "ROOT")}
                For Each n As G.Node In roots
                    AddBakedMeshes(n)
                Next
            Else
                Dim skins As New Dictionary(Of Integer, G.Skin)
                For Each n As G.Node In mModel.LogicalNodes
                    If n.Mesh IsNot Nothing AndAlso n.Skin IsNot Nothing AndAlso Not skins.ContainsKey(n.Mesh.LogicalIndex) Then skins.Add(n.Mesh.LogicalIndex, n.Skin)
                Next
                For Each m As G.Mesh In mModel.LogicalMeshes
                    Dim indices As New List(Of Integer)
                    For Each p As G.MeshPrimitive In m.Primitives
                        AddMesh(p, N.Matrix4x4.Identity, If(skins.ContainsKey(m.LogicalIndex), skins(m.LogicalIndex), Nothing), indices)
                    Next
                    mMeshMap.Add(m.LogicalIndex, indices)
                Next
                If roots.Count = 1 Then
                    mScene.RootNode = ConvertNode(roots(0), Nothing)
                Else
                    mScene.RootNode = New Node With {.Name = "ROOT"}
                    For Each n As G.Node In roots
                        mScene.RootNode.Children.Add(ConvertNode(n, mScene.RootNode))
                    Next
                End If
            End If

            For Each a As G.Animation In mModel.LogicalAnimations
                mScene.Animations.Add(ConvertAnimation(a))
            Next
            Return mScene
        End Function

        Private Shared Function NodeName(n As G.Node) As String
            Return If(String.IsNullOrEmpty(n.Name), "node_" & n.LogicalIndex, n.Name)
        End Function

        Private Function ConvertNode(src As G.Node, parent As Node) As Node
            Dim result As New Node With {.Name = NodeName(src), .Transform = ToMatrix(src.LocalMatrix), .Parent = parent}
            If src.Mesh IsNot Nothing Then result.MeshIndices.AddRange(mMeshMap(src.Mesh.LogicalIndex))
            For Each c As G.Node In src.VisualChildren
                result.Children.Add(ConvertNode(c, result))
            Next
            Return result
        End Function

        Private Sub AddBakedMeshes(src As G.Node)
            If src.Mesh IsNot Nothing Then
                For Each p As G.MeshPrimitive In src.Mesh.Primitives
                    AddMesh(p, src.WorldMatrix, Nothing, mScene.RootNode.MeshIndices)
                Next
            End If
            For Each c As G.Node In src.VisualChildren
                AddBakedMeshes(c)
            Next
        End Sub

        '---------------------------------------------------------------- conversions
        Private Function ToVector(v As N.Vector3) As Vector3D
            Return New Vector3D(v.X, v.Y, If(mLeftHanded, -v.Z, v.Z))
        End Function

        ''' <summary>System.Numerics (row vectors) to Assimp (column vectors): a transpose.</summary>
        Private Function ToMatrix(m As N.Matrix4x4) As Matrix4x4
            If mLeftHanded Then m = Mirror * m * Mirror
            Return New Matrix4x4 With {
                .A1 = m.M11, .A2 = m.M21, .A3 = m.M31, .A4 = m.M41,
                .B1 = m.M12, .B2 = m.M22, .B3 = m.M32, .B4 = m.M42,
                .C1 = m.M13, .C2 = m.M23, .C3 = m.M33, .C4 = m.M43,
                .D1 = m.M14, .D2 = m.M24, .D3 = m.M34, .D4 = m.M44}
        End Function

        ''' <summary>Mirroring Z turns a rotation (x, y, z, w) into (-x, -y, z, w).</summary>
        Private Function ToQuaternion(q As N.Quaternion) As Quaternion
            If mLeftHanded Then Return New Quaternion(q.W, -q.X, -q.Y, q.Z)
            Return New Quaternion(q.W, q.X, q.Y, q.Z)
        End Function

        '---------------------------------------------------------------- meshes
        Private Sub AddMesh(p As G.MeshPrimitive, world As N.Matrix4x4, skin As G.Skin, target As List(Of Integer))
            Dim kind As PrimitiveType
            Select Case p.DrawPrimitiveType
                Case G.PrimitiveType.POINTS : kind = PrimitiveType.Point
                Case G.PrimitiveType.LINES, G.PrimitiveType.LINE_LOOP, G.PrimitiveType.LINE_STRIP : kind = PrimitiveType.Line
                Case Else : kind = PrimitiveType.Triangle
            End Select
            If (mSteps And PostProcessSteps.SortByPrimitiveType) <> 0 AndAlso (mRemoved And kind) <> 0 Then Return

            Dim gMesh As G.Mesh = p.LogicalParent
            Dim name As String = If(String.IsNullOrEmpty(gMesh.Name), "mesh_" & gMesh.LogicalIndex, gMesh.Name)
            If gMesh.Primitives.Count > 1 Then name &= "-" & p.LogicalIndex
            Dim mesh As New Mesh With {.Name = name, .PrimitiveType = kind, .MaterialIndex = MaterialIndexOf(p)}

            Select Case kind
                Case PrimitiveType.Point
                    For Each i As Integer In p.GetPointIndices : mesh.Faces.Add(New Face(i)) : Next
                Case PrimitiveType.Line
                    For Each l In p.GetLineIndices : mesh.Faces.Add(New Face(l.Item1, l.Item2)) : Next
                Case Else
                    For Each t In p.GetTriangleIndices : mesh.Faces.Add(New Face(t.Item1, t.Item2, t.Item3)) : Next
            End Select

            Dim normalMatrix As N.Matrix4x4
            N.Matrix4x4.Invert(world, normalMatrix)
            normalMatrix = N.Matrix4x4.Transpose(normalMatrix)
            For Each v As N.Vector3 In p.GetVertexAccessor("POSITION").AsVector3Array
                mesh.Vertices.Add(ToVector(N.Vector3.Transform(v, world)))
            Next
            Dim accessor As G.Accessor = p.GetVertexAccessor("NORMAL")
            Dim normals As New List(Of N.Vector3)
            If accessor IsNot Nothing Then
                normals.AddRange(accessor.AsVector3Array)
                For Each v As N.Vector3 In normals
                    mesh.Normals.Add(ToVector(N.Vector3.Normalize(N.Vector3.TransformNormal(v, normalMatrix))))
                Next
            End If
            accessor = p.GetVertexAccessor("TANGENT")
            If accessor IsNot Nothing AndAlso normals.Count > 0 Then
                Dim tangents As IList(Of N.Vector4) = accessor.AsVector4Array
                For i As Integer = 0 To tangents.Count - 1
                    Dim t As New N.Vector3(tangents(i).X, tangents(i).Y, tangents(i).Z)
                    Dim b As N.Vector3 = N.Vector3.Cross(normals(i), t) * tangents(i).W
                    mesh.Tangents.Add(ToVector(N.Vector3.Normalize(N.Vector3.TransformNormal(t, world))))
                    mesh.BiTangents.Add(ToVector(N.Vector3.Normalize(N.Vector3.TransformNormal(b, world))))
                Next
            End If
            ' glTF puts V=0 at the top of the image; Assimp turns it to V=0 at the bottom, FlipUVs back.
            Dim flip As Boolean = (mSteps And PostProcessSteps.FlipUVs) <> 0
            For c As Integer = 0 To 7
                accessor = p.GetVertexAccessor("TEXCOORD_" & c)
                If accessor Is Nothing Then Exit For
                For Each uv As N.Vector2 In accessor.AsVector2Array
                    mesh.TextureCoordinateChannels(c).Add(New Vector3D(uv.X, If(flip, uv.Y, 1 - uv.Y), 0))
                Next
            Next
            If skin IsNot Nothing Then AddBones(mesh, p, skin)
            If (mSteps And PostProcessSteps.CalculateTangentSpace) <> 0 AndAlso Not mesh.HasTangentBasis Then CalculateTangents(mesh)

            target.Add(mScene.Meshes.Count)
            mScene.Meshes.Add(mesh)
        End Sub

        ''' <summary>One bone per joint of the skin, holding the weights above zero that name it.</summary>
        Private Sub AddBones(mesh As Mesh, p As G.MeshPrimitive, skin As G.Skin)
            For j As Integer = 0 To skin.JointsCount - 1
                mesh.Bones.Add(New Bone With {.Name = NodeName(skin.Joints(j)), .OffsetMatrix = ToMatrix(skin.InverseBindMatrices(j))})
            Next
            For s As Integer = 0 To 7
                Dim joints As G.Accessor = p.GetVertexAccessor("JOINTS_" & s)
                Dim weights As G.Accessor = p.GetVertexAccessor("WEIGHTS_" & s)
                If joints Is Nothing OrElse weights Is Nothing Then Exit For
                Dim j4 As IList(Of N.Vector4) = joints.AsVector4Array
                Dim w4 As IList(Of N.Vector4) = weights.AsVector4Array
                For v As Integer = 0 To j4.Count - 1
                    Dim ids As Single() = {j4(v).X, j4(v).Y, j4(v).Z, j4(v).W}
                    Dim ws As Single() = {w4(v).X, w4(v).Y, w4(v).Z, w4(v).W}
                    For k As Integer = 0 To 3
                        If ws(k) > 0 Then mesh.Bones(CInt(ids(k))).VertexWeights.Add(New VertexWeight(v, ws(k)))
                    Next
                Next
            Next
        End Sub

        ''' <summary>Per-vertex tangents from the triangles' UV directions, made orthogonal to the normal.</summary>
        Private Shared Sub CalculateTangents(mesh As Mesh)
            If mesh.PrimitiveType <> PrimitiveType.Triangle OrElse Not mesh.HasNormals OrElse Not mesh.HasTextureCoords(0) Then Return
            Dim count As Integer = mesh.VertexCount
            Dim tan(count - 1) As N.Vector3, bit(count - 1) As N.Vector3
            Dim P As Func(Of Integer, N.Vector3) = Function(i) New N.Vector3(mesh.Vertices(i).X, mesh.Vertices(i).Y, mesh.Vertices(i).Z)
            Dim uv As List(Of Vector3D) = mesh.TextureCoordinateChannels(0)
            For Each f As Face In mesh.Faces
                Dim i0 As Integer = f.Indices(0), i1 As Integer = f.Indices(1), i2 As Integer = f.Indices(2)
                Dim e1 As N.Vector3 = P(i1) - P(i0), e2 As N.Vector3 = P(i2) - P(i0)
                Dim du1 As Single = uv(i1).X - uv(i0).X, dv1 As Single = uv(i1).Y - uv(i0).Y
                Dim du2 As Single = uv(i2).X - uv(i0).X, dv2 As Single = uv(i2).Y - uv(i0).Y
                Dim det As Single = du1 * dv2 - du2 * dv1
                If Math.Abs(det) < 0.000001F Then Continue For
                Dim t As N.Vector3 = (e1 * dv2 - e2 * dv1) / det
                Dim b As N.Vector3 = (e2 * du1 - e1 * du2) / det
                For Each i As Integer In f.Indices
                    tan(i) += t
                    bit(i) += b
                Next
            Next
            For i As Integer = 0 To count - 1
                Dim nrm As New N.Vector3(mesh.Normals(i).X, mesh.Normals(i).Y, mesh.Normals(i).Z)
                Dim t As N.Vector3 = tan(i) - nrm * N.Vector3.Dot(nrm, tan(i))
                If t.LengthSquared < 0.0000001F Then t = N.Vector3.Cross(nrm, If(Math.Abs(nrm.X) < 0.9F, N.Vector3.UnitX, N.Vector3.UnitY))
                t = N.Vector3.Normalize(t)
                Dim b As N.Vector3 = N.Vector3.Cross(nrm, t)
                If N.Vector3.Dot(b, bit(i)) < 0 Then b = -b
                mesh.Tangents.Add(New Vector3D(t.X, t.Y, t.Z))
                mesh.BiTangents.Add(New Vector3D(b.X, b.Y, b.Z))
            Next
        End Sub

        '---------------------------------------------------------------- materials
        Private Function MaterialIndexOf(p As G.MeshPrimitive) As Integer
            If p.Material IsNot Nothing Then Return p.Material.LogicalIndex
            If mDefaultMaterial < 0 Then
                mDefaultMaterial = mScene.Materials.Count
                mScene.Materials.Add(New Material With {.Name = "DefaultMaterial"})
            End If
            Return mDefaultMaterial
        End Function

        Private Shared Function Param(channel As G.MaterialChannel, name As String) As Object
            For Each v As G.IMaterialParameter In channel.Parameters
                If v.Name = name Then Return v.Value
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Base colour is the diffuse colour; the specular colour is the metal/roughness F0
        ''' (0.04 blended to the base colour by metalness) or the specular-glossiness factor; the
        ''' roughness r gives a Phong exponent 2 / r^4 - 2 (at most 1000) as shininess.
        ''' </summary>
        Private Function ConvertMaterial(m As G.Material) As Material
            Dim result As New Material With {.Name = If(m.Name, ""), .IsTwoSided = m.DoubleSided}
            Dim baseColor As N.Vector4 = N.Vector4.One
            Dim metal As Single = 1, rough As Single = 1
            Dim specular As N.Vector3? = Nothing
            For Each channel As G.MaterialChannel In m.Channels
                Select Case channel.Key
                    Case "BaseColor", "Diffuse"
                        baseColor = CType(Param(channel, "RGBA"), N.Vector4)
                        AddSlot(result, TextureType.Diffuse, channel)
                    Case "MetallicRoughness"
                        metal = channel.GetFactor("MetallicFactor")
                        rough = channel.GetFactor("RoughnessFactor")
                        AddSlot(result, TextureType.Unknown, channel)
                    Case "SpecularGlossiness"
                        specular = CType(Param(channel, "SpecularFactor"), N.Vector3)
                        rough = 1 - channel.GetFactor("GlossinessFactor")
                        AddSlot(result, TextureType.Specular, channel)
                    Case "Normal"
                        AddSlot(result, TextureType.Normals, channel)
                    Case "Occlusion"
                        AddSlot(result, TextureType.Lightmap, channel)
                    Case "Emissive"
                        Dim e As N.Vector3 = CType(Param(channel, "RGB"), N.Vector3)
                        Dim strength As Object = Param(channel, "EmissiveStrength")
                        If strength IsNot Nothing Then e *= CSng(strength)
                        result.ColorEmissive = New Color4D(e.X, e.Y, e.Z, 1)
                        AddSlot(result, TextureType.Emissive, channel)
                End Select
            Next
            result.ColorDiffuse = New Color4D(baseColor.X, baseColor.Y, baseColor.Z, baseColor.W)
            Dim f0 As N.Vector3 = If(specular, N.Vector3.Lerp(New N.Vector3(0.04F), New N.Vector3(baseColor.X, baseColor.Y, baseColor.Z), metal))
            result.ColorSpecular = New Color4D(f0.X, f0.Y, f0.Z, 1)
            Dim a2 As Single = rough * rough * rough * rough
            result.Shininess = If(a2 < 0.002F, 1000.0F, Math.Max(0.0F, Math.Min(1000.0F, 2 / a2 - 2)))
            Return result
        End Function

        ''' <summary>A file image keeps its path from the file; an image stored inside becomes "*index".</summary>
        Private Sub AddSlot(mat As Material, type As TextureType, channel As G.MaterialChannel)
            If channel.Texture Is Nothing OrElse channel.Texture.PrimaryImage Is Nothing Then Return
            Dim image As G.Image = channel.Texture.PrimaryImage
            Dim path As String = image.Content.SourcePath
            If String.IsNullOrEmpty(path) OrElse path.StartsWith("data:") Then
                If Not mEmbedded.TryGetValue(image.LogicalIndex, path) Then
                    path = "*" & mScene.Textures.Count
                    mScene.Textures.Add(New EmbeddedTexture(image.Content.Content.ToArray, image.Content.FileExtension))
                    mEmbedded.Add(image.LogicalIndex, path)
                End If
            Else
                path = Uri.UnescapeDataString(path)
            End If
            mat.mTextures.Add(New TextureSlot With {.FilePath = path, .TextureType = type})
        End Sub

        '---------------------------------------------------------------- animations
        Private Shared Function Keys(Of T)(sampler As G.IAnimationSampler(Of T)) As IEnumerable(Of (Single, T))
            If sampler.InterpolationMode = G.AnimationInterpolationMode.CUBICSPLINE Then
                Return sampler.GetCubicKeys.Select(Function(k) (k.Item1, k.Item2.Item2))
            End If
            Return sampler.GetLinearKeys
        End Function

        Private Function ConvertAnimation(a As G.Animation) As Animation
            Dim result As New Animation With {.Name = If(a.Name, ""), .TicksPerSecond = 1000}
            Dim byNode As New Dictionary(Of G.Node, NodeAnimationChannel)
            For Each channel As G.AnimationChannel In a.Channels
                If channel.TargetNode Is Nothing Then Continue For
                Dim track As NodeAnimationChannel = Nothing
                If Not byNode.TryGetValue(channel.TargetNode, track) Then
                    track = New NodeAnimationChannel With {.NodeName = NodeName(channel.TargetNode)}
                    byNode.Add(channel.TargetNode, track)
                    result.NodeAnimationChannels.Add(track)
                End If
                Select Case channel.TargetNodePath
                    Case G.PropertyPath.translation
                        For Each k In Keys(channel.GetTranslationSampler)
                            track.PositionKeys.Add(New VectorKey(k.Item1 * 1000.0, ToVector(k.Item2)))
                        Next
                    Case G.PropertyPath.rotation
                        For Each k In Keys(channel.GetRotationSampler)
                            track.RotationKeys.Add(New QuaternionKey(k.Item1 * 1000.0, ToQuaternion(k.Item2)))
                        Next
                    Case G.PropertyPath.scale
                        For Each k In Keys(channel.GetScaleSampler)
                            track.ScalingKeys.Add(New VectorKey(k.Item1 * 1000.0, New Vector3D(k.Item2.X, k.Item2.Y, k.Item2.Z)))
                        Next
                End Select
            Next
            For Each pair As KeyValuePair(Of G.Node, NodeAnimationChannel) In byNode
                Dim rest As SharpGLTF.Transforms.AffineTransform = pair.Key.LocalTransform.GetDecomposed
                With pair.Value
                    If .PositionKeys.Count = 0 Then .PositionKeys.Add(New VectorKey(0, ToVector(rest.Translation)))
                    If .RotationKeys.Count = 0 Then .RotationKeys.Add(New QuaternionKey(0, ToQuaternion(rest.Rotation)))
                    If .ScalingKeys.Count = 0 Then .ScalingKeys.Add(New VectorKey(0, New Vector3D(rest.Scale.X, rest.Scale.Y, rest.Scale.Z)))
                    result.DurationInTicks = Math.Max(result.DurationInTicks, Math.Max(.PositionKeys.Last.Time, Math.Max(.RotationKeys.Last.Time, .ScalingKeys.Last.Time)))
                End With
            Next
            Return result
        End Function

    End Class

End Namespace
