<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The engine is a singleton: it is started once on a form, the way a game starts it, and shared
''' by every test of the "Engine" collection. The console output of the start is kept.
''' </summary>
Public Class EngineFixture
    Implements IDisposable

    Public ReadOnly Form As Form
    ''' <summary>The current engine instance (a test that disposes it starts a new one on Form).</summary>
    Public ReadOnly Property Engine As TZEngine
        Get
            Return TZEngine.Instance()
        End Get
    End Property
    Public ReadOnly StartLog As String
    Public ReadOnly DataPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")

    Public Sub New()
        Form = New Form With {.ClientSize = New Size(640, 480)}
        Dim output As IO.TextWriter = Console.Out
        Dim captured As New IO.StringWriter
        Console.SetOut(captured)
        Try
            Engine.Debug_LogOutput = True
            Engine.Init(Form.Handle)
        Finally
            Engine.Debug_LogOutput = False
            Console.SetOut(output)
        End Try
        StartLog = captured.ToString
        Engine.Add_MediaPath(DataPath)
    End Sub

    ''' <summary>Renders one frame of the current scene; Between runs after Render and before Render_End.</summary>
    Public Sub Frame(Optional Between As Action = Nothing)
        Application.DoEvents()
        Engine.Render_Begin(Color.Black)
        Engine.Render()
        If Between IsNot Nothing Then Between()
        Engine.Render_End()
    End Sub

    ''' <summary>Renders one frame and returns the draw calls the engine counted in it.</summary>
    Public Function DrawCalls() As Integer
        Dim count As Integer
        Frame(Sub() count = Field(Of Integer)(Engine, "mDrawCall"))
        Return count
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Engine.Dispose()
        Form.Dispose()
    End Sub
End Class

''' <summary>Reads what the engine keeps in a field that a game can't see (its class or a base class's).</summary>
Friend Module Peek
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

    Friend Function Field(Of T)(Owner As Object, Name As String) As T
        Return CType(Field(Owner, Name), T)
    End Function

    Friend Function Field(Owner As Object, Name As String) As Object
        Dim Holder As Type = Owner.GetType()
        While Holder.GetField(Name, Flags) Is Nothing
            Holder = Holder.BaseType
        End While
        Return Holder.GetField(Name, Flags).GetValue(Owner)
    End Function

    ''' <summary>The engine's log lines written while Work runs.</summary>
    Friend Function Logged(Work As Action) As String
        Dim output As IO.TextWriter = Console.Out
        Dim log As New IO.StringWriter
        Console.SetOut(log)
        Try
            TZEngine.Instance.Debug_LogOutput = True
            Work()
        Finally
            TZEngine.Instance.Debug_LogOutput = False
            Console.SetOut(output)
        End Try
        Return log.ToString
    End Function
End Module

<CollectionDefinition("Engine")>
Public Class EngineCollection
    Implements ICollectionFixture(Of EngineFixture)
End Class
