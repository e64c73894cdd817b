' Gathers point clouds from TZCloudPoints objects into one shared Vector3 array, and draws queued
' vertex buffers as Direct3D 11 point lists through one lazily created instance. Clouds report
' their capacity through Add and Remove. Each Add_Array call copies a slice into a scratch array,
' can multiply it by a world matrix in parallel, and appends it after the last written index,
' recording on the cloud where it landed. Add_Render queues a vertex buffer with its constant
' data, and Render draws the queue in order. Init must run first, and a completed Render empties
' the queue and rewinds the append index to zero.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports ValdeNor.Shader
Imports ValdeNor.Graphics
Imports System.IO
Imports ValdeNor.Manager
Imports System.Collections.Concurrent
Imports ValdeNor.Import
Imports ValdeNor.Core
Imports System.Threading.Tasks
Namespace Component
Friend Class TZCloudPointsManager
    Implements IDisposable

    ''' <summary>
    ''' Single instance created on first use; Dispose sets it back to Nothing, so a later Instance
    ''' call builds a new manager.
    ''' </summary>
    Private Shared _TZCloudPointsManager As TZCloudPointsManager

    Private disposedValue As Boolean


    Private Manager As TZManager

    ''' <summary>
    ''' Values sent to the shader's GlbBuffer for each draw. mySize is measured with Marshal.SizeOf
    ''' and is the byte count used both to create and to write the constant buffer, so field order
    ''' and types must match the shader's layout.
    ''' </summary>
    Friend Structure Struct_ConstantBuffer
        Public WORLD As Matrix
        Public WORLDVIEWPROJ As Matrix
        Public Center As Vector4
        Public color_White As SlimDX.Color4
        Public color_Red As SlimDX.Color4
        Public color_Green As SlimDX.Color4
        Public color_Blue As SlimDX.Color4
        Public VIEWPORT_And_DEPTH As Vector4
        Public Size As Single
        Public Perspective As Boolean
        Public Circle As Boolean
        Public Steps As Single
        Friend Shared mySize As Integer = Marshal.SizeOf(GetType(Struct_ConstantBuffer))
    End Structure

    ''' <summary>
    ''' Sum of every cloud's mMaxPoint, kept by Add and Remove; Create_Array sizes mArrayPoints to
    ''' exactly this many points.
    ''' </summary>
    Private mMaxPoints As Integer = 0
    ''' <summary>
    ''' Next free slot in mArrayPoints for Add_Array; Reset sets it back to 0.
    ''' </summary>
    Private mLastIndexPoint As Integer = 0
    Friend mArrayPoints() As Vector3
    ''' <summary>
    ''' Scratch copy of the slice being appended, reused while the count stays the same and
    ''' transformed in place, so the caller's array keeps the values it passed in.
    ''' </summary>
    Private mCPoints() As Vector3 = New Vector3(0) {}
    Private mRangePartitioner As OrderablePartitioner(Of Tuple(Of Integer, Integer))
    ''' <summary>
    ''' Point count that the cached partitioner was built for; starting at -1 makes the first
    ''' Transform_Point create one.
    ''' </summary>
    Private mRangeCount As Integer = -1
    Private mInited As Boolean = False
    Friend mShader As TZShader
    Private mByteArray() As Byte
    Private mInputLayout As InputLayout


    Private mByteArraySize As Integer
    Private mConstantBuffer As Buffer
    Private dataS_Constant As DataStream
    Private dataB_Constant As DataBox

    Friend Structure Struct_CP
        Public mVertexBuffer As Buffer
        Public mVertexBufferBinding As VertexBufferBinding
        Public mConstantBufferData As Struct_ConstantBuffer
        Public mCountRange As Integer
    End Structure

    ''' <summary>
    ''' Draw queue filled by Add_Render and emptied at the end of a completed Render;
    ''' CP_Render_Count tracks its length.
    ''' </summary>
    Private mCP_List As List(Of Struct_CP)
    ''' <summary>
    ''' Registered clouds, walked by the Clear_All methods, by the index updates after a removal and
    ''' by Dispose.
    ''' </summary>
    Friend mCP_Sender As List(Of TZCloudPoints)
    Private CP_Render_Count As Integer = 0
    Private mInc_I As Integer


    Private Shared ReadOnly mylock As New Object
    ''' <summary>
    ''' Every check and assignment happens under the shared lock, so concurrent first calls produce
    ''' one instance.
    ''' </summary>
    Shared Function Instance() As TZCloudPointsManager
        SyncLock mylock
            If _TZCloudPointsManager Is Nothing Then
                _TZCloudPointsManager = New TZCloudPointsManager
            End If
            Instance = _TZCloudPointsManager
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the field without taking the lock.
    ''' </summary>
    Shared Function IsInstanced() As Boolean
        If _TZCloudPointsManager Is Nothing Then
            IsInstanced = False
        Else
            IsInstanced = True
        End If
    End Function

    Private Sub New()

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Init()
        Me.Manager = TZManager.Instance
        Me.mShader = Me.Manager.Shaders.Get_CloudPoints
        ' Each vertex carries only a three-float POSITION in slot 0, matching the Vector3 points
        ' that are drawn.
        Dim mElements(0) As InputElement
        mElements(0) = New InputElement("POSITION", 0, Format.R32G32B32_Float, 0, 0, InputClassification.PerVertexData, 0)
        Me.mInputLayout = New InputLayout(Manager.mEngine.mDev, Me.mShader.Signature, mElements)

        Me.mByteArraySize = Struct_ConstantBuffer.mySize
        ' Creates the constant buffer with its stream, box and byte array, all sized by mySize,
        ' for Fill_ConstantBuffer to reuse.
        TZDirectX.ConstantBuffer_Create(Me.Manager.mEngine.mDev, Me.mConstantBuffer, Me.dataS_Constant, Me.dataB_Constant, Me.mByteArray, Me.mByteArraySize)


        ' The lists exist only from here on, so Register and Add_Render depend on Init having run.
        Me.mCP_List = New List(Of Struct_CP)
        Me.mCP_Sender = New List(Of TZCloudPoints)
        Me.mInited = True

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Register(ByVal CP As TZCloudPoints)
        Me.mCP_Sender.Add(CP)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Unregister(ByVal CP As TZCloudPoints)
        ' Logs the cloud, empties its points and drops it from the list; its capacity is taken out
        ' of mMaxPoints only through Remove.
        Me.Manager.mLog.Write("TZCLOUDPOINTS " + CP.Name + " AutoClean !", eLogState.Information)
        CP.Clear_Points_New_1()
        Me.mCP_Sender.Remove(CP)

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Add_Render(ByRef VB As Buffer, ByRef VBBinding As VertexBufferBinding, ByRef CBData As Struct_ConstantBuffer, ByRef CountRange As Integer)

        ' Struct_CP is a value type, so the entry keeps copies of the binding and constant data as
        ' they were when queued.
        Dim add As New Struct_CP
        add.mConstantBufferData = CBData
        add.mVertexBuffer = VB
        add.mVertexBufferBinding = VBBinding
        add.mCountRange = CountRange

        Me.mCP_List.Add(add)

        Me.CP_Render_Count += 1

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Render()
        ' An empty queue means nothing to draw. If any check below fails, the method returns
        ' before the queue is cleared, so those entries are still there on the next call.
        If Me.CP_Render_Count = 0 Then Return

        If Me.mInited = False Then
            Me.Manager.mLog.Write("CLOUDPOINTMANAGER Error: is not initialized", eLogState.Error)
            Exit Sub
        End If
        If Me.mShader Is Nothing Then
            Me.Manager.mLog.Write("CLOUDPOINTMANAGER Error: Shader is not loaded", eLogState.Error)
            Exit Sub
        End If
        If Me.mShader.Loaded = False Then
            Me.Manager.mLog.Write("CLOUDPOINTMANAGER Error: Shader is not loaded", eLogState.Error)
            Exit Sub
        End If
        If Me.Manager.mEngine.mCamera_Active Is Nothing Then
            Me.Manager.mLog.Write("CLOUDPOINTMANAGER Error: No camera found", eLogState.Error)
            Exit Sub
        End If

        ' Back-face culling, blending off and depth-stencil on are set once for all clouds drawn
        ' in this call.
        Me.Manager.mStates.CullMode = eCullMode.Back

        Me.Manager.States.Blend_Disable()
        Me.Manager.mStates.StencilDepth_Enable()

        ' For each queued entry, the shader and layout are bound and the entry's constants are
        ' written into the shared buffer before it is sent. Pass 0 is then applied and the
        ' vertices are bound to slot 0 as a point list before drawing.
        For mInc_I = 0 To Me.CP_Render_Count - 1
            Me.mShader.Begin()
            Me.mShader.InputLayout(Me.mInputLayout)

            Me.Fill_ConstantBuffer(mCP_List(mInc_I).mConstantBufferData)
            Me.mShader.SendValue("GlbBuffer", Me.mConstantBuffer)

            Me.mShader.ApplyPass(0)


            With Me.Manager.mEngine.mImmediateContext
                .InputAssembler.PrimitiveTopology = SlimDX.Direct3D11.PrimitiveTopology.PointList
                .InputAssembler.SetVertexBuffers(0, mCP_List(mInc_I).mVertexBufferBinding)

                ' An entry whose range count is zero or less is bound but not drawn.
                If Me.mCP_List(mInc_I).mCountRange > 0 Then Me.Manager.mEngine.Draw(Me.mCP_List(mInc_I).mCountRange, 0)

            End With

            Me.mShader.Shader_End()

        Next

        ' Clearing the queue and calling Reset means each frame must queue its clouds again, and
        ' Add_Array starts writing at index 0 again.
        Me.mCP_List.Clear()
        Me.Reset()

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Fill_ConstantBuffer(ByVal CB_Data As Struct_ConstantBuffer)

        ' Copies CB_Data, mByteArraySize bytes long, into mConstantBuffer using the stream, box
        ' and byte array created in Init.
        TZDirectX.ConstantBuffer_Write(Me.Manager.mEngine.mImmediateContext, Me.mConstantBuffer, Me.dataS_Constant, Me.dataB_Constant, CB_Data, Me.mByteArraySize, Me.mByteArray)

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Add(ByVal CP As TZCloudPoints)
        ' Only the required capacity changes here; the array itself is resized later by
        ' Create_Array. Clouds with 100 and 50 points give mMaxPoints 150.
        Me.mMaxPoints += CP.mMaxPoint
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Remove(ByVal CP As TZCloudPoints)
        Me.mMaxPoints -= CP.mMaxPoint
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Add_Array(ByRef CP As TZCloudPoints, ByRef Points() As Vector3, ByVal Offset As Integer, ByVal Count As Integer, ByVal WORLD As Matrix, ByVal Transform As Boolean)

        ' Capacity is applied first, so a change made by Add or Remove takes effect before
        ' copying.
        Me.Create_Array()
        Me.SavePoint(Points, Offset, Count)
        If Transform Then Me.Transform_Point(WORLD)

        ' The slice is copied only if it fits. With mMaxPoints 150, mLastIndexPoint 100 and Count
        ' 60, nothing is copied and the cloud's index and count keep their old values.
        If Me.mLastIndexPoint + Count <= Me.mMaxPoints Then
            Array.Copy(Me.mCPoints, 0, Me.mArrayPoints, Me.mLastIndexPoint, Count)
            ' The cloud records its start and length in the shared array, so later reads and
            ' removals can find its points.
            CP.mIndexArrayPoint = Me.mLastIndexPoint
            CP.mCountArrayPoint = Count
            Me.mLastIndexPoint += Count
        End If

    End Sub

    ''' <summary>
    ''' This and the next two methods call the cloud method with the same suffix on every registered
    ''' cloud, in list order.
    ''' </summary>
    Friend Sub Clear_All_Old()
        Dim c As Integer = Me.mCP_Sender.Count - 1
        For i As Integer = 0 To c
            Me.mCP_Sender(i).Clear_Points_Old()
        Next
    End Sub
    Friend Sub Clear_All_New_1()
        Dim c As Integer = Me.mCP_Sender.Count - 1
        For i As Integer = 0 To c
            Me.mCP_Sender(i).Clear_Points_New_1()
        Next
    End Sub

    Friend Sub Clear_All_New_2()
        Dim c As Integer = Me.mCP_Sender.Count - 1
        For i As Integer = 0 To c
            Me.mCP_Sender(i).Clear_Points_New_2()
        Next
    End Sub


    ''' <summary>
    ''' Zeroes every cloud's position and clears its points, then drops the shared array so the next
    ''' Create_Array allocates it fresh at mMaxPoints.
    ''' </summary>
    Friend Sub Clear_All_Brutforce()
        Dim c As Integer = Me.mCP_Sender.Count - 1
        For i As Integer = 0 To c
            Me.mCP_Sender(i).mCountArrayPoint = 0
            Me.mCP_Sender(i).mIndexArrayPoint = 0
            Me.mCP_Sender(i).Clear_Points_New_1()
        Next
        Me.mArrayPoints = Nothing
        Me.Reset()
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Remove_Array(ByVal CP As TZCloudPoints, ByVal index As Integer, ByVal Count As Integer)

        If Count = 0 Then Exit Sub
        ' Example: 10 points, index 3, Count 4 gives a new length of 6. Items 0..2 are kept, then
        ' 7..9 move to 3..5; a cloud saved at 7 now starts at 3.
        Dim tmp() As Vector3 = New Vector3(mArrayPoints.Count - Count - 1) {}

        Array.Copy(Me.mArrayPoints, 0, tmp, 0, index)
        Array.Copy(Me.mArrayPoints, index + Count, tmp, index, Me.mArrayPoints.Count - (index + Count))
        Me.mArrayPoints = Nothing
        Me.mArrayPoints = tmp
        ' Clouds starting after index move back by Count; a cloud starting exactly at index keeps
        ' its value.
        For Each C As TZCloudPoints In Me.mCP_Sender
            If C.mIndexArrayPoint > index Then C.mIndexArrayPoint -= Count
        Next

    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Remove_Array2(ByVal CP As TZCloudPoints, ByVal index As Integer, ByVal Count As Integer)
        If Count = 0 Then Exit Sub
        ' Gives the same result as Remove_Array, built through a List and RemoveRange instead of
        ' two Array.Copy calls.
        Dim tmp As List(Of Vector3) = Me.mArrayPoints.ToList
        tmp.RemoveRange(index, Count)
        Me.mArrayPoints = Nothing
        Me.mArrayPoints = tmp.ToArray
        tmp.Clear()
        tmp = Nothing
        For Each C As TZCloudPoints In Me.mCP_Sender
            If C.mIndexArrayPoint > index Then C.mIndexArrayPoint -= Count
        Next

    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub SavePoint(ByRef Points() As Vector3, ByVal Offset As Integer, ByVal Count As Integer)
        ' The scratch array is reallocated only when the count changes; otherwise it is
        ' overwritten starting from Offset in the source.
        If Me.mCPoints.Count <> Count Then ReDim Me.mCPoints(Count - 1)
        Array.Copy(Points, Offset, Me.mCPoints, 0, Count)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Transform_Point(ByVal WORLD As Matrix)

        ' An identity matrix or an empty slice needs no work, so the points stay as copied.
        If WORLD.IsIdentity OrElse Me.mCPoints.Count = 0 Then Exit Sub
        'PARALLEL PROCESS
        If Me.mRangeCount <> Me.mCPoints.Count Then
            Me.mRangePartitioner = Nothing
            Me.mRangePartitioner = Partitioner.Create(0, Me.mCPoints.Count)
            Me.mRangeCount = Me.mCPoints.Count
        End If

        Parallel.ForEach(Me.mRangePartitioner, Me.Manager.mEngine.mParallelOption,
            Sub(range, loopState)
                Dim v0 As Single, v1 As Single, v2 As Single, w As Single
                ' Each range copies the matrix entries into locals; the names are transposed, so
                ' wv10 holds M21.
                Dim wv00 As Single = WORLD.M11, wv10 As Single = WORLD.M21, wv20 As Single = WORLD.M31, wv30 As Single = WORLD.M41
                Dim wv01 As Single = WORLD.M12, wv11 As Single = WORLD.M22, wv21 As Single = WORLD.M32, wv31 As Single = WORLD.M42
                Dim wv02 As Single = WORLD.M13, wv12 As Single = WORLD.M23, wv22 As Single = WORLD.M33, wv32 As Single = WORLD.M43
                Dim wv03 As Single = WORLD.M14, wv13 As Single = WORLD.M24, wv23 As Single = WORLD.M34, wv33 As Single = WORLD.M44

                ' Each range writes only its own indices of mCPoints, so parallel ranges never
                ' touch the same point.
                For x As Integer = range.Item1 To range.Item2 - 1
                    With Me.mCPoints(x)
                        ' Row-vector transform: x' = x*M11 + y*M21 + z*M31 + M41, and the same for
                        ' y and z. w applies the fourth column to the transformed values, and each
                        ' coordinate is then divided by w. For an affine matrix, M14 to M34 are 0
                        ' and M44 is 1, so w is 1.
                        v0 = .X * wv00 + .Y * wv10 + .Z * wv20 + wv30
                        v1 = .X * wv01 + .Y * wv11 + .Z * wv21 + wv31
                        v2 = .X * wv02 + .Y * wv12 + .Z * wv22 + wv32
                        w = v0 * wv03 + v1 * wv13 + v2 * wv23 + wv33
                        w = 1 / w
                        .X = v0 * w
                        .Y = v1 * w
                        .Z = v2 * w
                    End With
                Next
            End Sub)
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Create_Array()
        ' A missing array is allocated at mMaxPoints; with mMaxPoints 0 that gives an empty array.
        If Me.mArrayPoints Is Nothing Then
            Me.Manager.mLog.Write("TZCLOUDPOINTSMANAGER: Redim global array, size: 0 wanted size: " & Me.mMaxPoints, eLogState.Information)
            ReDim Me.mArrayPoints(Me.mMaxPoints - 1)
        End If
        ' ReDim Preserve keeps the leading elements, so shrinking from 150 to 120 discards indices
        ' 120 to 149.
        If Me.mArrayPoints.Count <> Me.mMaxPoints Then
            Me.Manager.mLog.Write("TZCLOUDPOINTMANAGER: Redim global array, size: " & Me.mArrayPoints.Count & " wanted size: " & Me.mMaxPoints, eLogState.Information)
            ReDim Preserve Me.mArrayPoints(Me.mMaxPoints - 1)
        End If
    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Sub Reset()
        ' Only the append index and render count go back to zero; mArrayPoints keeps its contents
        ' and size.
        Me.mLastIndexPoint = 0
        Me.CP_Render_Count = 0
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Disposes every registered cloud, then the shader and the GPU objects this
                ' manager created.
                If Me.mCP_Sender IsNot Nothing Then
                    Dim c As Integer = Me.mCP_Sender.Count - 1
                    For i As Integer = 0 To c
                        Me.mCP_Sender(i).Dispose()
                    Next
                End If

                If Me.mShader IsNot Nothing Then
                    Me.mShader.Dispose()
                End If
                If Me.mArrayPoints IsNot Nothing Then Me.mArrayPoints = Nothing
                If Me.mConstantBuffer IsNot Nothing Then Me.mConstantBuffer.Dispose()
                If Me.dataS_Constant IsNot Nothing Then Me.dataS_Constant.Dispose()
                If Me.dataB_Constant IsNot Nothing Then Me.dataB_Constant = Nothing
                If Me.mInputLayout IsNot Nothing Then Me.mInputLayout.Dispose()
                Me.mByteArray = Nothing
                Me.mCPoints = Nothing
            End If
            Me.disposedValue = True
            ' Cleared even when disposing is False, so Instance will create a fresh manager
            ' afterwards.
            _TZCloudPointsManager = Nothing
        End If
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
