' Hands out running integer indices from three independent counters through one lazily created
' shared instance. Each getter returns the current value and then increments it. The mesh getter
' also has the mesh batch resize its storage for the index being issued.
Imports ValdeNor.Component

Namespace Manager
Public Class IndexManager
    Implements IDisposable

    Private Shared _IndexManager As IndexManager
    Dim Index_RND As Integer = 0
    Dim Index_Mesh As Integer
    Dim Index_Texture As Integer

    Private Shared ReadOnly mylock As New Object()

    ''' <summary>
    ''' Creation happens under the lock, so concurrent first calls share one instance, and every
    ''' counter starts at 0.
    ''' </summary>
    Public Shared Function Instance() As IndexManager
        SyncLock (mylock)
            If _IndexManager Is Nothing Then
                _IndexManager = New IndexManager
            End If
            Return _IndexManager
        End SyncLock

    End Function

    Public Shared Function IsInstanced() As Boolean
        If _IndexManager Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub New()

    End Sub

    ''' <summary>
    ''' This is a post-increment: the first call returns 0 and leaves the counter at 1.
    ''' </summary>
    Public Function Get_Index() As Integer
        Dim Res As Integer = Index_RND
        Index_RND += 1
        Return Res
    End Function

    Friend Function Get_IndexMesh() As Integer
        Dim Res As Integer = Index_Mesh
        ' The resize runs with the index about to be returned, before the counter moves on.
        TZMeshBatch.Instance.Redim_MeshStructure(Index_Mesh)
        Index_Mesh += 1
        Return Res
    End Function

    Friend Function Get_IndexTexture() As Integer
        Dim Res As Integer = Index_Texture
        Index_Texture += 1
        Return Res
    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' This only clears the shared reference, so the next Instance call builds a new manager with
    ''' all counters back at 0.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)

        _IndexManager = Nothing
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
