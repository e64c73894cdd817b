' Stand-in for SlimDX's renderer: base of the device objects; they only remember that they were disposed.
Namespace SlimDX
    Public MustInherit Class ComObject
        Implements IDisposable

        Private mDisposed As Boolean

        Public ReadOnly Property Disposed As Boolean
            Get
                Return mDisposed
            End Get
        End Property

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            mDisposed = True
        End Sub
    End Class
End Namespace
