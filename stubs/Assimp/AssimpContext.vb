' Stand-in for AssimpNet's importer front end: AssimpContext reads glTF 2.0 files (.gltf with
' embedded or side buffers, .glb) through GltfReader; any other format, a missing file or a broken
' file throws AssimpException, as Assimp does for a file it can't read. Attached log streams get
' one line when an import starts and one when it ends or fails.

Namespace Assimp

    Public Class AssimpException : Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Delegate Sub LoggingCallback(message As String, userData As String)

    Public Class LogStream
        Private Shared ReadOnly mAttached As New List(Of LogStream)
        Private ReadOnly mCallback As LoggingCallback

        Public Sub New(callback As LoggingCallback)
            mCallback = callback
        End Sub

        Public Sub Attach()
            SyncLock mAttached
                If Not mAttached.Contains(Me) Then mAttached.Add(Me)
            End SyncLock
        End Sub

        Public Sub Detach()
            SyncLock mAttached
                mAttached.Remove(Me)
            End SyncLock
        End Sub

        Friend Shared Sub Send(message As String)
            Dim streams As LogStream()
            SyncLock mAttached
                streams = mAttached.ToArray
            End SyncLock
            For Each s As LogStream In streams
                s.mCallback(message & vbLf, Nothing)
            Next
        End Sub
    End Class

    Public Class AssimpContext : Implements IDisposable
        Private ReadOnly mConfigs As New Dictionary(Of System.Type, Configs.PropertyConfig)

        ''' <summary>Stores a setting; a later one of the same kind replaces it.</summary>
        Public Sub SetConfig(config As Configs.PropertyConfig)
            mConfigs(config.GetType) = config
        End Sub

        Public Function ImportFile(file As String, postProcessFlags As PostProcessSteps) As Scene
            ' The engine writes paths with backslashes; side files are looked up next to the model.
            Dim path As String = file.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(path) Then Throw New AssimpException("Error importing file: Unable to open file """ & file & """.")
            CheckFormat(IO.Path.GetExtension(path), file)
            Using stream As IO.FileStream = IO.File.OpenRead(path)
                Return Import(stream, IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)), file, postProcessFlags)
            End Using
        End Function

        ''' <summary>Side files (buffers, images) can't be found from a stream: only self-contained files load.</summary>
        Public Function ImportFileFromStream(stream As IO.Stream, postProcessFlags As PostProcessSteps, formatHint As String) As Scene
            If stream Is Nothing Then Throw New AssimpException("Error importing file: no stream.")
            CheckFormat("." & If(formatHint, "").TrimStart("."c), "<stream>")
            Return Import(stream, Nothing, "<stream>", postProcessFlags)
        End Function

        Private Shared Sub CheckFormat(extension As String, file As String)
            Select Case extension.ToLowerInvariant
                Case ".gltf", ".glb"
                Case Else
                    Throw New AssimpException("Error importing file: No suitable reader found for the file format of file """ & file & """.")
            End Select
        End Sub

        Private Function Import(stream As IO.Stream, folder As String, name As String, steps As PostProcessSteps) As Scene
            Dim removed As PrimitiveType = 0
            If mConfigs.ContainsKey(GetType(Configs.SortByPrimitiveTypeConfig)) Then
                removed = CType(mConfigs(GetType(Configs.SortByPrimitiveTypeConfig)).Value, PrimitiveType)
            End If
            LogStream.Send("Info: Load " & name)
            Try
                Dim result As Scene = GltfReader.Read(stream, folder, steps, removed)
                LogStream.Send("Info: Import done: " & result.MeshCount & " meshes, " & result.MaterialCount & " materials, " & result.Animations.Count & " animations")
                Return result
            Catch ex As Exception
                LogStream.Send("Error: " & ex.Message)
                Throw New AssimpException("Error importing file: " & ex.Message, ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mConfigs.Clear()
        End Sub
    End Class

End Namespace

Namespace Assimp.Configs

    ''' <summary>An importer setting. Only SortByPrimitiveTypeConfig changes what the glTF reader does.</summary>
    Public MustInherit Class PropertyConfig
        Friend ReadOnly Value As Object

        Protected Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class MultithreadingConfig : Inherits PropertyConfig
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class NormalSmoothingAngleConfig : Inherits PropertyConfig
        Public Sub New(angle As Single)
            MyBase.New(angle)
        End Sub
    End Class

    ''' <summary>Primitive types that SortByPrimitiveType removes from the scene.</summary>
    Public Class SortByPrimitiveTypeConfig : Inherits PropertyConfig
        Public Sub New(typesToRemove As PrimitiveType)
            MyBase.New(typesToRemove)
        End Sub
    End Class

    Public Class NoSkeletonMeshesConfig : Inherits PropertyConfig
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class FBXImportCamerasConfig : Inherits PropertyConfig
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class VertexBoneWeightLimitConfig : Inherits PropertyConfig
        Public Sub New(value As Integer)
            MyBase.New(value)
        End Sub
    End Class

    Public Class FBXStrictModeConfig : Inherits PropertyConfig
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

    Public Class FBXPreservePivotsConfig : Inherits PropertyConfig
        Public Sub New(value As Boolean)
            MyBase.New(value)
        End Sub
    End Class

End Namespace
