' Stand-in for SlimDX's renderer: the exceptions and the Result code the stand-in objects give.
Namespace SlimDX
    Public Class SlimDXException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>Thrown when shader source or a shader file cannot be compiled (here: cannot be read).</summary>
    Public Class CompilationException
        Inherits SlimDXException

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>An HRESULT; 0 is success.</summary>
    Public Structure Result
        Private ReadOnly mCode As Integer

        Friend Sub New(code As Integer)
            mCode = code
        End Sub

        Public ReadOnly Property Code As Integer
            Get
                Return mCode
            End Get
        End Property
    End Structure
End Namespace
