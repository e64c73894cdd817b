' Declares a private per-instance layout of a color and a matrix with its marshalled byte size,
' inside a disposable class whose constructor and Dispose(Boolean) have empty bodies, so disposing
' it releases nothing.
Imports SlimDX
Imports System.Windows.Forms
Imports SlimDX.Direct3D9
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports ValdeNor.Core
Imports AssimpNet
Imports ValdeNor.Import
Imports System.Runtime.InteropServices

Namespace Component
Class TZMeshBuffers
    Implements IDisposable

    Private Structure Struct_Instance
        Public Color As Vector3
        Public Mat As Matrix
        Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_Instance))
    End Structure

    Public Sub New()

        End Sub


#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class
End Namespace
