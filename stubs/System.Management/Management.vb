' Stand-in for System.Management (WMI): there is no WMI service here, so every query answers no objects.
Namespace System.Management

    Public Class SelectQuery
        Public Sub New(ClassName As String)
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Public Sub New(Query As SelectQuery)
        End Sub

        ''' <summary>The objects the query finds: none.</summary>
        Public Function [Get]() As ManagementObject()
            Return New ManagementObject() {}
        End Function
    End Class

    Public Class ManagementObject
        ''' <summary>A property of the object; a stand-in object has none.</summary>
        Default Public ReadOnly Property Item(PropertyName As String) As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
