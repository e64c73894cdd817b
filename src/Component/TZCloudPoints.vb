' Keeps up to mMaxPoint positions in a dynamic vertex buffer and passes it, with per-cloud draw
' settings, to the shared TZCloudPointsManager through Add_Render. Set_Points writes the positions
' and recomputes the bounds. A gate allows one write per update: Set_Points closes CanSendData,
' Update reopens it, and Rendering sets mQueryRender, which picks the warning for a refused write.
' With SavePoints, each write is also given to the manager through Add_Array, and the
' Clear_Points_New methods hand the block back through Remove_Array or Remove_Array2.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX
Imports SlimDX.Direct3D11

Namespace Component

    Public Class TZCloudPoints
        Inherits TZComponent


#Region "Attributes / Properties"

        ''' <summary>
        ''' Capacity in points. It sets the vertex buffer size in Init and caps every write.
        ''' </summary>
        Friend mMaxPoint As Integer

        ''' <summary>
        ''' Number of points passed to the manager at each render; every Clear_Points method sets it
        ''' to 0.
        ''' </summary>
        Friend mCountRange As Integer

        Private mVertexBuffer As Buffer

        Private mVertexBufferBinding As VertexBufferBinding

        Private dataB As DataBox

        Private mInited As Boolean

        ''' <summary>
        ''' This var is used to not render and fill the vertices buffer from Set_Point before drawing is done.
        ''' </summary>
        Private CanSendData As Boolean = True

        ''' <summary>
        ''' This var is true when CloudPoint.render is called.
        ''' </summary>
        Friend mQueryRender As Boolean = False

        ''' <summary>
        ''' Shared manager taken from TZCloudPointsManager.Instance in the constructor; Init
        ''' registers the cloud with it.
        ''' </summary>
        Private ReadOnly mCPManager As TZCloudPointsManager

        Private ReadOnly mSavePoints As Boolean = False

        ''' <summary>
        ''' Sent with each saved array. The three-argument constructor sets it equal to SavePoints.
        ''' </summary>
        Private ReadOnly mTransformSavedPoints As Boolean

        ''' <summary>
        ''' Per-cloud draw settings. The properties store colours, size, flags and depth range here,
        ''' and Fill_ConstantBuffer overwrites the transform, centre and viewport fields at each
        ''' render.
        ''' </summary>
        Private mConstantBufferData As TZCloudPointsManager.Struct_ConstantBuffer

        ''' <summary>
        ''' Used only in Once bounding mode: set after the first full scan, and cleared by
        ''' Compute_Bounding_Mode_Once_Reset and by the Clear_Points methods.
        ''' </summary>
        Private mBoundingComputed As Boolean

        ''' <summary>
        ''' Friend fields describing this cloud's saved block; this class only passes them to the
        ''' manager's Remove calls and zeroes them.
        ''' </summary>
        Friend mIndexArrayPoint As Integer

        Friend mCountArrayPoint As Integer


#Region "Compute Bounding"

        Private _Compute_Bounding_Mode As eCloudPoints_BoundingMode

        Private _Compute_Bounding_Custom_Count As Integer

#End Region

#End Region

#Region "Méthodes"

        Public Sub New(ByVal Name As String, ByVal MaxPoint As Integer)

            ' Points are not saved.
            Me.New(Name, MaxPoint, False, False)

        End Sub


        Public Sub New(ByVal Name As String, ByVal MaxPoint As Integer, ByVal SavePoints As Boolean)

            ' Saved points are transformed exactly when they are saved.
            Me.New(Name, MaxPoint, SavePoints, SavePoints)

        End Sub



        ''' <summary>
        ''' Parameter: TransformSavedPoints: If CloudPoint is moved, transform matrix will be applied on savepoints when get_point is called. (True = Cost perf., False = Lost point translation)
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal MaxPoint As Integer, ByVal SavePoints As Boolean, ByVal TransformSavedPoints As Boolean)

            MyBase.New(Name, eComponentType.CloudPoints)

            ' Defaults: Fast10 bounding, a custom count of 200, point size 1, max depth 1, and
            ' white, red, green and blue colours.
            Compute_Bounding_Mode = eCloudPoints_BoundingMode.Fast10

            Compute_Bounding_Custom_Count = 200

            mSavePoints = SavePoints

            mManager.mLog.Write("NEW CLASS: CLOUDPOINTS (Name=" & Name & "MaxPoint=" & MaxPoint & ")", eLogState.Creation)

            With mConstantBufferData

                .Size = 1.0!

                mMaxPoint = MaxPoint

                .VIEWPORT_And_DEPTH.Z = 1.0!

                mTransformSavedPoints = TransformSavedPoints

                'Color Default Value
                .color_White = System.Drawing.Color.FromArgb(255, 255, 255)
                .color_Red = System.Drawing.Color.FromArgb(255, 0, 0)
                .color_Green = System.Drawing.Color.FromArgb(0, 255, 0)
                .color_Blue = System.Drawing.Color.FromArgb(0, 0, 255)

            End With

            mCPManager = TZCloudPointsManager.Instance()

        End Sub

        Public Overrides Sub Load()

            If Waiting_For_Load() Then

                'Init local attributes:
                Init()

                Geometry_Reset()

                ' The bounds are a single point at the origin until Set_Points computes them.
                Geometry_Analyze(Vector3.Zero)

                mActor.Compute_Transform(False, True, False)

                Load_Done()

            End If

        End Sub

        ''' <summary>
        ''' Runs once per load; Unload clears mInited so a later Load builds the buffer again. The
        ''' buffer is Dynamic with CPU write access so Set_Points can map it with WriteDiscard.
        ''' </summary>
        Private Sub Init()

            If (mInited = False) Then

                mInited = True

                mVertexBuffer = New Buffer( _
                                mManager.mEngine.mDev, _
                                Vector3.mySize * mMaxPoint, _
                                ResourceUsage.Dynamic, _
                                BindFlags.VertexBuffer, _
                                CpuAccessFlags.Write, _
                                ResourceOptionFlags.None, _
                                Vector3.mySize)

                mVertexBuffer.DebugName = "TZCloudPoints: '" & Me.Name & "'"

                mVertexBufferBinding = New VertexBufferBinding(mVertexBuffer, Vector3.mySize, 0)

                ' Add is called only when points are saved, Register always; Unload reverses both
                ' under the same conditions with Remove and Unregister.
                If (mSavePoints = True) Then mCPManager.Add(Me)

                mCPManager.Register(Me)

            End If

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Overloads Sub Set_Points(ByVal Points() As Vector3)

            ' Writes the whole array, starting at index 0.
            Set_Points(Points, 0, Points.Count)

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Overloads Sub Set_Points(ByVal Points() As Vector3, ByVal Offset As Integer)

            ' Count is the array length, so the write runs from Offset to the end of the array.
            Set_Points(Points, Offset, Points.Count)

        End Sub

        ''' <summary>
        ''' Allowed once between two Updating calls of this component; a second call is refused with
        ''' a warning and writes nothing.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Overloads Sub Set_Points(ByVal Points() As Vector3, ByVal Offset As Integer, ByVal Count As Integer)   'Must be called in updating method

            'The engine is not rendering:
            If (Not mManager.mEngine.DoRender) Then

                ' When the engine is not rendering, the call logs a warning, writes nothing and
                ' leaves the gate open.
                If (Not (mManager.mLog Is Nothing)) Then mManager.mLog.Write("TZCLOUDPOINTS: Engine Do Render is set to false", eLogState.Warning)

            Else

                ' The gate is closed. mQueryRender is false when Rendering has not run since the
                ' last Update and true when it has, and it selects the message.
                If (CanSendData = False) Then

                    If (mQueryRender = False) Then

                        mManager.mLog.Write("TZCLOUDPOINTS: Warning: Can't send data because CloudPoint is not added to scene or rendering loop is not called", eLogState.Warning)

                    Else

                        mManager.mLog.Write("TZCLOUDPOINTS: Warning: Can't send data because ValdeNor is drawing current points", eLogState.Warning)

                    End If

                Else

                    ' Closed before anything else, so a write that triggers a load still counts as
                    ' this update's write.
                    CanSendData = False

                    'The component is not loaded
                    If (mInited = False) Then

                        mManager.mLog.Write("TZCLOUDPOINTS: Warning: Calling Set_Point without CloudPoint loaded. Loading now...", eLogState.Warning)
                        ' Loads on the first write; Load calls Init, which creates the vertex
                        ' buffer mapped below.
                        Load()

                    End If

                    mActor.Compute_Transform(False, True, False)

                    'Compute Bounding:
                    Select Case Compute_Bounding_Mode

                        ' Every mode reads the whole Points array, whatever Offset and Count are.
                        Case eCloudPoints_BoundingMode.Once

                            'Compute Bounding Once:
                            If (mBoundingComputed = False) Then

                                Compute_Bounding_Points(Points)
                                mBoundingComputed = True

                            End If

                        Case eCloudPoints_BoundingMode.Fast

                            Compute_Bounding_Points_Fast(Points)

                        Case eCloudPoints_BoundingMode.Fast10

                            Compute_Bounding_Points_Fast(Points, 10)

                        Case eCloudPoints_BoundingMode.Fast100

                            Compute_Bounding_Points_Fast(Points, 100)

                        Case eCloudPoints_BoundingMode.Custom

                            Compute_Bounding_Points_Fast(Points, Compute_Bounding_Custom_Count)

                    End Select

                    ' Count acts as an end index, not a length, and the result is also capped by
                    ' the array length and mMaxPoint. Example: 500 points, Offset 100, Count 500
                    ' and mMaxPoint 1000 give Min(400, 500) = 400, so points 100 to 499 are
                    ' written; with mMaxPoint 300 the result is 300.
                    mCountRange = Math.Min(Count - Offset, Math.Min(Points.Count, mMaxPoint))

                    ' WriteDiscard replaces the previous contents. mCountRange points, starting at
                    ' element Offset of the array, go to the start of the buffer.
                    dataB = mManager.mEngine.mImmediateContext.MapSubresource(mVertexBuffer, MapMode.WriteDiscard, MapFlags.None)
                    dataB.Data.Position = 0
                    dataB.Data.WriteRange(Of Vector3)(Points, Offset, mCountRange)
                    mManager.mEngine.mImmediateContext.UnmapSubresource(mVertexBuffer, 0)

                    If (mSavePoints = True) Then

                        ' The manager receives the same range, the actor's current absolute matrix
                        ' and the transform flag.
                        mCPManager.Add_Array(Me, Points, Offset, mCountRange, Me.Actor.Matrix_Absolut, mTransformSavedPoints)

                    End If

                End If

            End If

        End Sub


        ''' <summary>
        ''' Stops drawing by zeroing the count, and forgets the saved block without calling the
        ''' manager. The next write in Once mode scans the bounds again. The vertex buffer is not
        ''' touched.
        ''' </summary>
        Public Sub Clear_Points_Old()

            mCountRange = 0

            mCountArrayPoint = 0
            mIndexArrayPoint = 0

            mBoundingComputed = False

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Clear_Points_New_1()

            ' The manager call must come before the zeroing, because it uses the stored index and
            ' count of the saved block.
            mCountRange = 0

            mCPManager.Remove_Array(Me, mIndexArrayPoint, mCountArrayPoint)
            mCountArrayPoint = 0
            mIndexArrayPoint = 0

            mBoundingComputed = False

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Clear_Points_New_2()

            mCountRange = 0

            ' Same as Clear_Points_New_1, but through Remove_Array2.
            mCPManager.Remove_Array2(Me, mIndexArrayPoint, mCountArrayPoint)
            mCountArrayPoint = 0
            mIndexArrayPoint = 0

            mBoundingComputed = False

        End Sub

#Region "Compute Bounding"

        ''' <summary>
        ''' Exact bounds: every point is visited, so the cost grows with the array length.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Compute_Bounding_Points(ByVal Points() As Vector3)

            Geometry_Reset()

            For i As Integer = 0 To Points.Count - 1

                Geometry_Analyze(Points(i))

            Next

            mActor.Compute_Transform(False, True, False)

        End Sub


        ''' <summary>
        ''' Element 0 and the last element are read directly; an empty array leaves the bounds reset.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Compute_Bounding_Points_Fast(ByVal Points() As Vector3)

            'Search the first element and the last one:
            Geometry_Reset()

            If (Points.Length > 0) Then

                Geometry_Analyze(Points(0))

                ' Only the two end points enter the bounds, so points between them may lie outside
                ' the box.
                Geometry_Analyze(Points(Points.Length - 1))

            End If

            mActor.Compute_Transform(False, True, False)

        End Sub


        ''' <summary>
        ''' Samples both ends of the array, and the loop bound is inclusive. Count 10 on 1000 points
        ''' reads indices 0 to 10 and 989 to 999, 22 samples in all. With 5 points, each point is
        ''' read twice. An empty array gives Min(10, -1) = -1, so nothing is sampled.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Compute_Bounding_Points_Fast(ByVal Points() As Vector3, ByVal Count As Integer)

            'Search the first element and the last one:
            Geometry_Reset()

            For i As Integer = 0 To Math.Min(Count, Points.Length - 1)

                Geometry_Analyze(Points(i))
                Geometry_Analyze(Points(Points.Length - 1 - i))

            Next

            mActor.Compute_Transform(False, True, False)

        End Sub

        Public Property Compute_Bounding_Mode() As eCloudPoints_BoundingMode
            Get
                Return _Compute_Bounding_Mode
            End Get
            Set(ByVal value As eCloudPoints_BoundingMode)
                _Compute_Bounding_Mode = value
            End Set
        End Property

        ''' <summary>
        ''' Used only when Cloudpoint.Compute_Bounding_Mode = eCloudPoints_BoundingMode.Custom
        ''' </summary>
        Public Property Compute_Bounding_Custom_Count() As Integer
            Get
                Return _Compute_Bounding_Custom_Count
            End Get
            Set(ByVal value As Integer)
                _Compute_Bounding_Custom_Count = value
            End Set
        End Property

        ''' <summary>
        ''' When Compute_Bounding_Mode is set to Once, use this function to compute Bounding box with next Set_Point.
        ''' </summary>
        Public Sub Compute_Bounding_Mode_Once_Reset()

            ' The next Set_Points in Once mode rescans all points.
            mBoundingComputed = False

        End Sub

#End Region

        ''' <summary>
        ''' Color_0 to Color_3 map onto the constant-data fields named white, red, green and blue; a
        ''' change reaches the manager at the next Rendering.
        ''' </summary>
        Public Property Color_0() As System.Drawing.Color
            Get
                Return Colors.Get_Color(mConstantBufferData.color_White)
            End Get
            Set(ByVal value As System.Drawing.Color)
                mConstantBufferData.color_White = value
            End Set
        End Property

        Public Property Color_1() As System.Drawing.Color
            Get
                Return Colors.Get_Color(mConstantBufferData.color_Red)
            End Get
            Set(ByVal value As System.Drawing.Color)
                mConstantBufferData.color_Red = value
            End Set
        End Property

        Public Property Color_2() As System.Drawing.Color
            Get
                Return Colors.Get_Color(mConstantBufferData.color_Green)
            End Get
            Set(ByVal value As System.Drawing.Color)
                mConstantBufferData.color_Green = value
            End Set
        End Property

        Public Property Color_3() As System.Drawing.Color
            Get
                Return Colors.Get_Color(mConstantBufferData.color_Blue)
            End Get
            Set(ByVal value As System.Drawing.Color)
                mConstantBufferData.color_Blue = value
            End Set
        End Property


        Public Property Size() As Single
            Get
                Return mConstantBufferData.Size
            End Get
            Set(ByVal value As Single)
                mConstantBufferData.Size = value
            End Set
        End Property


        Public Property Enable_Perspective() As Boolean
            Get
                Return mConstantBufferData.Perspective
            End Get
            Set(ByVal value As Boolean)
                mConstantBufferData.Perspective = value
            End Set
        End Property

        Public Property Enable_Circle() As Boolean
            Get
                Return mConstantBufferData.Circle
            End Get
            Set(ByVal value As Boolean)
                mConstantBufferData.Circle = value
            End Set
        End Property

        ''' <summary>
        ''' MinDepth is kept in W of VIEWPORT_And_DEPTH and MaxDepth in Z. Both setters recompute
        ''' Steps as a quarter of the range, using the current value of the other end. Example:
        ''' MaxDepth 1 and MinDepth 0.2 give Steps 0.2.
        ''' </summary>
        Public Property MinDepth() As Single
            Get
                Return mConstantBufferData.VIEWPORT_And_DEPTH.W
            End Get
            Set(ByVal value As Single)
                mConstantBufferData.VIEWPORT_And_DEPTH.W = value
                mConstantBufferData.Steps = (mConstantBufferData.VIEWPORT_And_DEPTH.Z - mConstantBufferData.VIEWPORT_And_DEPTH.W) * 0.25!
            End Set
        End Property

        Public Property MaxDepth() As Single
            Get
                Return mConstantBufferData.VIEWPORT_And_DEPTH.Z
            End Get
            Set(ByVal value As Single)
                mConstantBufferData.VIEWPORT_And_DEPTH.Z = value
                mConstantBufferData.Steps = (mConstantBufferData.VIEWPORT_And_DEPTH.Z - mConstantBufferData.VIEWPORT_And_DEPTH.W) * 0.25!
            End Set
        End Property

        Friend Overrides Sub Starting()

            If (Loaded = False) Then

                'Wait Loading
                If (mOnLoad = True) Then Exit Sub

                Load()

            End If

            ' If a load is already in progress, this line is not reached, so Updating calls
            ' Starting again on the next update.
            If (mStarted = False) Then mStarted = True

        End Sub


        ''' <summary>
        ''' Once the cloud has started, each call reopens the write gate through Update, which
        ''' allows the next Set_Points.
        ''' </summary>
        Friend Overrides Sub Updating()

            If (mStarted = False) Then

                Starting()

            Else

                Update()

            End If

        End Sub

        Friend Overrides Sub Updating_Render()
            'Do Nothing
        End Sub

        Private Sub Update()

            ' Cleared at each update; Rendering sets it again, so a later refused write can tell
            ' whether Rendering has run since then.
            mQueryRender = False
            CanSendData = True

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Overrides Sub Rendering()

            ' Skipped until Init has run. The manager receives mCountRange, so a cleared cloud is
            ' passed on with zero points.
            If (mInited = True) Then

                mQueryRender = True

                Fill_ConstantBuffer()

                'Process Render:
                mCPManager.Add_Render(mVertexBuffer, mVertexBufferBinding, mConstantBufferData, mCountRange)

                ' Needs a bounding-box flag on the engine or the actor, and the engine's
                ' Show_BoundingVolume; the local bounds are drawn through the actor's absolute
                ' matrix.
                If (mManager.mEngine.Show_BoundingBox OrElse mActor.Show_BoundingBox) Then

                    If (mManager.mEngine.Show_BoundingVolume) Then

                        mManager.mLines.Draw_Cube(Geometry_Min, Geometry_Max, System.Drawing.Color.Yellow, mActor.Matrix_Absolut, True)
                        mActor.RenderName()

                    End If

                End If

            End If

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Fill_ConstantBuffer()

            With mConstantBufferData

                ' X and Y take the viewport size. Z and W are read through MaxDepth and MinDepth
                ' before the new vector is assigned, so the stored depth range is kept.
                .VIEWPORT_And_DEPTH = New Vector4(mManager.mEngine.Viewport_Width,
                                              mManager.mEngine.Viewport_Height,
                                              Me.MaxDepth,
                                              Me.MinDepth)

                ' The actor transform is applied at each render, so moving the actor moves the
                ' drawn points without a new Set_Points.
                .WORLDVIEWPROJ = mActor.Matrix_Absolut * mManager.mEngine.mCamera_Active.mVIEWPROJ
                ' Bounding box centre as a point, with W = 1.
                .Center = New Vector4(mActor.Bounding_Box.Center.mVector3.X, mActor.Bounding_Box.Center.mVector3.Y, mActor.Bounding_Box.Center.mVector3.Z, 1.0!)
                .WORLD = mActor.Matrix_Absolut

            End With

        End Sub

        ''' <summary>
        ''' Cloning is not supported: it logs an error and returns Nothing.
        ''' </summary>
        Public Overrides Function Clone() As TZComponent

            mManager.mLog.Write("CLOUDPOINTS: Clone not implemented, return nothing", eLogState.Error)

            Return Nothing

        End Function

        Friend Overrides Sub Clean()


        End Sub


        Public Overrides Sub Unload()

            If Waiting_For_UnLoad() Then

                mManager.mLog.Write("DISPOSE CLASS: TZCloudPoints", eLogState.Destruction)

                If (mInited = True) Then

                    ' Unregisters from the manager before the buffer is disposed.
                    mCPManager.Unregister(Me)

                    If (Not (mVertexBuffer Is Nothing)) Then mVertexBuffer.Dispose()

                    mVertexBufferBinding = Nothing
                    dataB = Nothing

                    ' Clearing mInited lets Init run again on the next Load or Set_Points.
                    mInited = False

                    ' The constant data is kept, so size, colours and depth range survive a
                    ' reload.

                    If (mSavePoints = True) Then mCPManager.Remove(Me)

                    Unload_Done()

                End If
            End If
        End Sub

        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)

            ' Disposal goes through the same path as an explicit Unload.
            Unload()

        End Sub

#End Region

    End Class

End Namespace
