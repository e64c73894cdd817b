' Holds the Assimp post-processing flags used when importing meshes, plus a template cube of 24
' vertices, four per face, spanning -1 to 1 on each axis. The singleton builds the template once
' in its constructor. The two Construct_CubeVertex overloads scale copies of the template per axis
' into arrays the caller supplies. Dispose only clears the singleton reference, so the next call
' to Instance builds a new object.
Imports Assimp
Imports System.Runtime.CompilerServices
Imports TzEngine

Namespace Component
Friend Class TZMeshManager
    Implements IDisposable

    Private Shared _TZMeshManager As TZMeshManager

    ''' <summary>
    ''' Base import flags: tangent space, left-handed conversion, triangulation, sorting by
    ''' primitive type, UV generation and flipped UVs.
    ''' </summary>
    Friend AssimpFlag As PostProcessSteps = PostProcessSteps.CalculateTangentSpace Or PostProcessSteps.MakeLeftHanded Or PostProcessSteps.Triangulate Or PostProcessSteps.SortByPrimitiveType Or PostProcessSteps.GenerateUVCoords Or PostProcessSteps.FlipUVs
    Friend AssimpFlagSkinned As PostProcessSteps

    ''' <summary>
    ''' Template cube in groups of four, 0-3, 4-7 and so on; within each group one position
    ''' coordinate is fixed at -1 or 1, so each group is one face.
    ''' </summary>
    Friend mVertex(23) As TZGlobal.Vertices.Vertex

    Private Shared ReadOnly mylock As Object = New Object

    '// CONSTRUCTOR
    Friend Shared Function Instance() As TZMeshManager
        SyncLock mylock
            If _TZMeshManager Is Nothing Then _TZMeshManager = New TZMeshManager
            Return _TZMeshManager
        End SyncLock
    End Function
    Friend Shared Function IsInstanced() As Boolean
        If _TZMeshManager Is Nothing Then Return False Else Return True
    End Function

    Private Sub New()
        ' AssimpFlagSkinned is derived from the base value before AssimpFlag is extended on the
        ' next line; both end up with the same set of steps.
        AssimpFlagSkinned = AssimpFlag Or PostProcessSteps.JoinIdenticalVertices Or PostProcessSteps.OptimizeMeshes Or PostProcessSteps.RemoveRedundantMaterials Or PostProcessSteps.FindDegenerates Or PostProcessSteps.ImproveCacheLocality Or PostProcessSteps.FindInvalidData
        AssimpFlag = AssimpFlag Or PostProcessSteps.JoinIdenticalVertices Or PostProcessSteps.OptimizeMeshes Or PostProcessSteps.RemoveRedundantMaterials Or PostProcessSteps.FindDegenerates Or PostProcessSteps.ImproveCacheLocality Or PostProcessSteps.FindInvalidData
        Create_CubeVertex()
    End Sub
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Create_CubeVertex()
        ' Face at Z = -1; the entries are filled in the order 0, 2, 1, 3, which does not change
        ' the result.
        mVertex(0) = New TZGlobal.Vertices.Vertex(-1, -1, -1, 0, 0, -1, 1, 0, 0, 1, 0, 1)
        mVertex(2) = New TZGlobal.Vertices.Vertex(1, 1, -1, 0, 0, -1, 1, 0, 0, 1, 1, 0)
        mVertex(1) = New TZGlobal.Vertices.Vertex(-1, 1, -1, 0, 0, -1, 1, 0, 0, 1, 0, 0)
        mVertex(3) = New TZGlobal.Vertices.Vertex(1, -1, -1, 0, 0, -1, 1, 0, 0, 1, 1, 1)

        ' Face at Z = 1.
        mVertex(4) = New TZGlobal.Vertices.Vertex(-1, -1, 1, 0, 0, 1, -1, 0, 0, 1, 1, 1)
        mVertex(5) = New TZGlobal.Vertices.Vertex(1, -1, 1, 0, 0, 1, -1, 0, 0, 1, 0, 1)
        mVertex(6) = New TZGlobal.Vertices.Vertex(1, 1, 1, 0, 0, 1, -1, 0, 0, 1, 0, 0)
        mVertex(7) = New TZGlobal.Vertices.Vertex(-1, 1, 1, 0, 0, 1, -1, 0, 0, 1, 1, 0)

        ' The faces at Y = 1, Y = -1, X = -1 and X = 1 follow in that order.
        mVertex(8) = New TZGlobal.Vertices.Vertex(-1, 1, -1, 0, 1, 0, 1, 0, 0, 1, 0, 1)
        mVertex(9) = New TZGlobal.Vertices.Vertex(-1, 1, 1, 0, 1, 0, 1, 0, 0, 1, 0, 0)
        mVertex(10) = New TZGlobal.Vertices.Vertex(1, 1, 1, 0, 1, 0, 1, 0, 0, 1, 1, 0)
        mVertex(11) = New TZGlobal.Vertices.Vertex(1, 1, -1, 0, 1, 0, 1, 0, 0, 1, 1, 1)

        mVertex(12) = New TZGlobal.Vertices.Vertex(-1, -1, -1, 0, -1, 0, -1, 0, 0, 1, 1, 1)
        mVertex(13) = New TZGlobal.Vertices.Vertex(1, -1, -1, 0, -1, 0, -1, 0, 0, 1, 0, 1)
        mVertex(14) = New TZGlobal.Vertices.Vertex(1, -1, 1, 0, -1, 0, -1, 0, 0, 1, 0, 0)
        mVertex(15) = New TZGlobal.Vertices.Vertex(-1, -1, 1, 0, -1, 0, -1, 0, 0, 1, 1, 0)

        mVertex(16) = New TZGlobal.Vertices.Vertex(-1, -1, 1, -1, 0, 0, 0, 0, -1, 1, 0, 1)
        mVertex(17) = New TZGlobal.Vertices.Vertex(-1, 1, 1, -1, 0, 0, 0, 0, -1, 1, 0, 0)
        mVertex(18) = New TZGlobal.Vertices.Vertex(-1, 1, -1, -1, 0, 0, 0, 0, -1, 1, 1, 0)
        mVertex(19) = New TZGlobal.Vertices.Vertex(-1, -1, -1, -1, 0, 0, 0, 0, -1, 1, 1, 1)

        mVertex(20) = New TZGlobal.Vertices.Vertex(1, -1, -1, 1, 0, 0, 0, 0, 1, 1, 0, 1)
        mVertex(21) = New TZGlobal.Vertices.Vertex(1, 1, -1, 1, 0, 0, 0, 0, 1, 1, 0, 0)
        mVertex(22) = New TZGlobal.Vertices.Vertex(1, 1, 1, 1, 0, 0, 0, 0, 1, 1, 1, 0)
        mVertex(23) = New TZGlobal.Vertices.Vertex(1, -1, 1, 1, 0, 0, 0, 0, 1, 1, 1, 1)
    End Sub
    ''' <summary>
    ''' Copies the 24 template vertices into myCubeVertex, which must already hold at least 24
    ''' elements, then scales each position per axis. Since the template spans 2 units, Width 0.5
    ''' yields X from -0.5 to 0.5, a cube 1 unit wide; the other vertex values are copied unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Construct_CubeVertex(ByRef myCubeVertex() As TZGlobal.Vertices.Vertex, ByVal Width As Single, ByVal Height As Single, ByVal Depth As Single)
        Array.Copy(mVertex, myCubeVertex, 24)
        For mInc As Integer = 0 To 23
            myCubeVertex(mInc).Position.X *= Width
            myCubeVertex(mInc).Position.Y *= Height
            myCubeVertex(mInc).Position.Z *= Depth
        Next mInc
    End Sub
    ''' <summary>
    ''' Position-only overload without a copy: each of the 24 entries gets the template position
    ''' scaled by (Width, Height, Depth), and the array must hold at least 24 elements.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Construct_CubeVertex(ByRef myCubeVertex() As TZGlobal.Vertices.VertexPos, ByVal Width As Single, ByVal Height As Single, ByVal Depth As Single)
        For I As Integer = 0 To 23
            myCubeVertex(I).Position = mVertex(I).Position * New Vector3(Width, Height, Depth)
        Next I
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Only clears the singleton reference; the template array and flags need no release.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            _TZMeshManager = Nothing
        End If
    End Sub

    ' Ce code a été ajouté pour implémenter correctement le modèle supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne changez pas ce code. Mettez le code de nettoyage dans Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
