Imports SlimDx
Imports SlimDx.Direct3D11
Imports System.Runtime
Imports System.Runtime.CompilerServices
Imports TZGlobal.Maths
Imports ValdeNor.Manager
Imports ValdeNor.Shader

Namespace Line

    Public Class TZLineRender : Implements IDisposable

        ''' <summary>
        ''' Singleton Instance
        ''' </summary>
        Private Shared _TZLineRender As TZLineRender

        ''' <summary>
        ''' Manager
        ''' </summary>
        Private Manager As TZManager

        ''' <summary>
        ''' TempArray to draw 1 line
        ''' </summary>
        Private mPointTemp(1) As TZGlobal.Vertices.PosColVertexSize

        ''' <summary>
        ''' Script Shader
        ''' </summary>
        Friend mShader As Shader.TZShader

        ''' <summary>
        ''' Point Count of each list
        ''' </summary>
        Private mPoint_Count_Depth_Enable As Integer
        ''' <summary>
        ''' Each counter mirrors its list's Count. Render tests the counters, not the lists, to
        ''' decide what to draw.
        ''' </summary>
        Private mPoint_Count_Depth_Disable As Integer
        Private mPoint_Count_Depth_Enable_NoClear As Integer
        Private mPoint_Count_Depth_Disable_NoClear As Integer

        ''' <summary>
        ''' The buffer holds mMaxLineCount vertices, not lines: its size is mySize * mMaxLineCount
        ''' bytes. With 16384 that is 8192 segments per draw.
        ''' </summary>
        Private mVertexBuffer As SlimDx.Direct3D11.Buffer
        Private mInputLayout As SlimDx.Direct3D11.InputLayout
        Private mMaxLineCount As Integer
        Private mVertexBufferBinding As SlimDx.Direct3D11.VertexBufferBinding
        Private dataB As SlimDx.DataBox

        '' List
        Private mPointList_Depth_Enable As TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
        ''' <summary>
        ''' Four queues, split by depth test and by whether they are emptied after drawing.
        ''' </summary>
        Private mPointList_Depth_Disable As TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
        Private mPointList_Depth_Enable_NoClear As TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
        Private mPointList_Depth_Disable_NoClear As TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)

        '' Variable Cache
        Private mInc_J As Integer
        ''' <summary>
        ''' These loop counters are fields shared between methods. A loop on one counter must not
        ''' call a method that loops on the same one. Draw_Cone loops on mInc_J while its Draw_Line
        ''' calls use mInc_I, and Render_Array batches on mInc_I.
        ''' </summary>
        Private mInc_K As Integer

        ''' <summary>
        ''' Sent as the shader's FADE value: X is the fade start distance, Y the fade end distance,
        ''' Z is 1 when fading is on and W is 1 for soft lines. mFADE_Mode goes out as
        ''' CAMERA_POSITION.W, with 0 for XYZ and 1 for XZ.
        ''' </summary>
        Private mFADE As Vector4
        Private mFADE_Mode As Single = 0.0F

        ''' <summary>
        ''' Default Line Size
        ''' </summary>
        Friend mLine_Size As Single = 0.5F

        ''' <summary>
        ''' Constant Name
        ''' </summary>
        Private Const msFADE As String = "FADE"

#Region "Buffer Cache"

        ''' <summary>
        ''' Scratch arrays reused by every Draw_ call instead of a new array per call. Each call
        ''' fills and queues them before returning, so Draw_ calls must not run at the same time on
        ''' different threads.
        ''' </summary>
        Private Corner2(1) As Vector3
        Private vert_line2(1) As TZGlobal.Vertices.PosColVertexSize

        '' 1 Square
        Private mInc_I As Integer
        Private Corner4(3) As Vector3
        Private vert_line8(7) As TZGlobal.Vertices.PosColVertexSize

        '' 1 Cube
        Private Corner8(7) As Vector3
        Private vert_line24(23) As TZGlobal.Vertices.PosColVertexSize

#End Region

#Region "Memory Allocation without RAM"

        ''' <summary>
        ''' Batch bookkeeping for Render_Array, kept in fields.
        ''' </summary>
        Private LoopInst As Integer
        Private MinRange As Integer
        Private MaxRange As Integer
        Private CountRange As Integer

#End Region

#Region "----Service Function(s)-------------------------------------------------------------------------------------"

        Private Shared ReadOnly mylock As New Object()
        ''' <summary>
        ''' Creates the renderer on the first call, under mylock. Init still has to be called before
        ''' drawing.
        ''' </summary>
        Public Shared Function Instance() As TZLineRender
            SyncLock mylock
                If _TZLineRender Is Nothing Then
                    _TZLineRender = New TZLineRender
                End If
                Instance = _TZLineRender
            End SyncLock
        End Function

        ''' <summary>
        ''' True from the first Instance call until Dispose.
        ''' </summary>
        Public Shared Function IsInstanced() As Boolean
            Return Not _TZLineRender Is Nothing
        End Function

        ''' <summary>
        ''' Private, so Instance is the only way to get a renderer.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Must run once after Instance and before any Add or Draw call, because the lists, the
        ''' vertex buffer and the layout are created here. The buffer is Dynamic with CPU write
        ''' access because Render_Array maps it with WriteDiscard. The layout reads POSITION as 12
        ''' bytes at offset 0, COLOR as 16 bytes at 12, and TEXCOORD0 as one float at 28 carrying
        ''' Size, so it must match the field order of PosColVertexSize. When the HLSL is not loaded,
        ''' no layout is created and mFADE is not reset.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Friend Sub Init()

            '' Manager
            Manager = TZManager.Instance

            '' Script
            mShader = Manager.Shaders.Get_Lines


            '' Default capacity
            mMaxLineCount = 16384

            '' List Init
            mPointList_Depth_Enable = New TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
            mPointList_Depth_Disable = New TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
            mPointList_Depth_Enable_NoClear = New TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)
            mPointList_Depth_Disable_NoClear = New TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize)

            '' Create Vertex Buffer
            mVertexBuffer = New SlimDx.Direct3D11.Buffer(Manager.mEngine.mDev, TZGlobal.Vertices.PosColVertexSize.mySize * mMaxLineCount,
                                                         SlimDx.Direct3D11.ResourceUsage.Dynamic,
                                                         SlimDx.Direct3D11.BindFlags.VertexBuffer,
                                                         SlimDx.Direct3D11.CpuAccessFlags.Write,
                                                         SlimDx.Direct3D11.ResourceOptionFlags.None,
                                                         TZGlobal.Vertices.PosColVertexSize.mySize)          ' StructureByteStride = same size as the VertexStruct

            '' Create Strategy
            mVertexBufferBinding = New SlimDx.Direct3D11.VertexBufferBinding(mVertexBuffer, TZGlobal.Vertices.PosColVertexSize.mySize, 0)

            '' Create Vertex Layout
            If mShader.HLSL.Loaded Then

                '' Create The Element Input
                Dim tERMP_Element() As SlimDx.Direct3D11.InputElement = New SlimDx.Direct3D11.InputElement(2) _
                {
                    New SlimDx.Direct3D11.InputElement("POSITION", 0, SlimDx.DXGI.Format.R32G32B32_Float, 0, 0, SlimDx.Direct3D11.InputClassification.PerVertexData, 0),
                    New SlimDx.Direct3D11.InputElement("COLOR", 0, SlimDx.DXGI.Format.R32G32B32A32_Float, SlimDx.Direct3D11.InputElement.AppendAligned, 0, SlimDx.Direct3D11.InputClassification.PerVertexData, 0),
                    New SlimDx.Direct3D11.InputElement("TEXCOORD", 0, SlimDx.DXGI.Format.R32_Float, SlimDx.Direct3D11.InputElement.AppendAligned, 0, SlimDx.Direct3D11.InputClassification.PerVertexData, 0)
                }

                '' Create the Layout
                mInputLayout = New SlimDx.Direct3D11.InputLayout(Manager.mEngine.mDev, mShader.Signature, tERMP_Element)


                '' Bug correction
                mFADE = New Vector4(0, 0, 0, 0)

            End If

        End Sub

#End Region

#Region "--Add Point to Render-----------------------------------------------------------------------------------------"

        ''' <summary>
        ''' Allow to create a temp Array to draw a  Array of Line Dim Arr() as PosColVertexSize = Arraybuilder.Build_Line(..)
        ''' Then add it. You have also a chance to keep link, and update the value to whatever you want
        ''' Arr(1).Position = Vector
        ''' 
        ''' Some case need you to send an array, it represent a traject, so they are link together
        ''' </summary>
        ''' <param name="Position_Start"></param>
        ''' <param name="Position_End"></param>
        ''' <param name="Color"></param>
        ''' <returns></returns>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Build_Line(ByVal Position_Start As Vector3, ByVal Position_End As Vector3,
                                   ByVal Color As System.Drawing.Color,
                                   Mat As Matrix) As TZGlobal.Vertices.PosColVertexSize()
            Return Build_Line(Position_Start, Position_End, Color, Mat, mLine_Size)
        End Function

        ''' <summary>
        ''' Allow to create a temp Array to draw a  Array of Line Dim Arr() as PosColVertexSize = Arraybuilder.Build_Line(..)
        ''' Then add it. You have also a chance to keep link, and update the value to whatever you want
        ''' Arr(1).Position = Vector
        ''' 
        ''' Some case need you to send an array, it represent a traject, so they are link together
        ''' </summary>
        ''' <param name="Position_Start"></param>
        ''' <param name="Position_End"></param>
        ''' <param name="Color"></param>
        ''' <returns></returns>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Build_Line(ByVal Position_Start As Vector3, ByVal Position_End As Vector3,
                                   ByVal Color As System.Drawing.Color,
                                   Mat As Matrix,
                                   size As Single) As TZGlobal.Vertices.PosColVertexSize()

            ' Vector3.TransformCoordinate applies the whole matrix, translation included, and
            ' divides by the resulting w. Start and end are ByVal copies, so the caller's vectors
            ' are not changed.
            Position_Start = Vector3.TransformCoordinate(Position_Start, Mat)
            Position_End = Vector3.TransformCoordinate(Position_End, Mat)

            '' Convert Color to Vector4
            Dim mColorVector4 As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)

            ' mPointTemp is one shared array. Every Build_Line call overwrites these two elements
            ' and returns the same array, so an array returned earlier changes with the next call.
            With mPointTemp(0)
                .Position = Position_Start
                .Color = mColorVector4
                .Size = size
            End With
            With mPointTemp(1)
                .Position = Position_End
                .Color = mColorVector4
                .Size = size
            End With
            Return mPointTemp
        End Function

        ''' <summary>
        ''' Allow to create a temp Array to draw a  Array of Line Dim Arr() as PosColVertexSize = Arraybuilder.Build_Line(..)
        ''' Then add it. You have also a chance to keep link, and update the value to whatever you want
        ''' Arr(1).Position = Vector
        ''' 
        ''' Some case need you to send an array, it represent a traject, so they are link together
        ''' </summary>
        ''' <param name="Position_Start"></param>
        ''' <param name="Position_End"></param>
        ''' <param name="Color"></param>
        ''' <returns></returns>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Build_Line(ByVal Position_Start As Vector3, ByVal Position_End As Vector3,
                                   ByVal Color As System.Drawing.Color) As TZGlobal.Vertices.PosColVertexSize()
            Return Build_Line(Position_Start, Position_End, Color, mLine_Size)
        End Function

        ''' <summary>
        ''' Allow to create a temp Array to draw a  Array of Line Dim Arr() as PosColVertexSize = Arraybuilder.Build_Line(..)
        ''' Then add it. You have also a chance to keep link, and update the value to whatever you want
        ''' Arr(1).Position = Vector
        ''' 
        ''' Some case need you to send an array, it represent a traject, so they are link together
        ''' </summary>
        ''' <param name="Position_Start"></param>
        ''' <param name="Position_End"></param>
        ''' <param name="Color"></param>
        ''' <returns></returns>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Build_Line(ByVal Position_Start As Vector3, ByVal Position_End As Vector3,
                                   ByVal Color As System.Drawing.Color,
                                   ByVal Size As Single) As TZGlobal.Vertices.PosColVertexSize()
            '' Convert Color to Vector4
            Dim mColorVector4 As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)

            '' Set Data
            With mPointTemp(0)
                ' No matrix in this overload; the positions are used as given.
                .Position = Position_Start
                .Color = mColorVector4
                .Size = Size
            End With
            With mPointTemp(1)
                .Position = Position_End
                .Color = mColorVector4
                .Size = Size
            End With
            Return mPointTemp
        End Function

        ''' <summary>
        ''' Allow to add new vertex Point to the Line
        ''' 
        ''' Alloc Module: No static, No fixed resolution, it will alloc on the GPU depend on what is required
        ''' </summary>
        ''' <param name="Points"></param>
        ''' <param name="Depth"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Add_ArrayPoint(ByRef Points() As TZGlobal.Vertices.PosColVertexSize, ByVal Depth As Boolean)
            Add_ArrayPoint(Points, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to add new vertex Point to the Line
        ''' 
        ''' Alloc Module: No static, No fixed resolution, it will alloc on the GPU depend on what is required
        ''' </summary>
        ''' <param name="Points"></param>
        ''' <param name="Depth"></param>
        ''' <param name="AutoClear_Array"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Add_ArrayPoint(ByRef Points() As TZGlobal.Vertices.PosColVertexSize, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            ' Points should have an even length. LineList pairs vertices across the whole list, so
            ' an odd count shifts every line added after it. An empty array adds nothing.
            If Depth Then
                If AutoClear_Array Then
                    ' Auto-clear lists are emptied after the next Render that draws. NoClear lists
                    ' keep their vertices until Remove_Point takes them out.
                    mPointList_Depth_Enable.AddRange(Points)

                    '' Count Point on RAM
                    mPoint_Count_Depth_Enable += Points.Length
                Else
                    mPointList_Depth_Enable_NoClear.AddRange(Points)

                    '' Count Point on RAM
                    mPoint_Count_Depth_Enable_NoClear += Points.Length
                End If
            Else
                If AutoClear_Array Then
                    mPointList_Depth_Disable.AddRange(Points)

                    '' Count Point on RAM
                    mPoint_Count_Depth_Disable += Points.Length
                Else
                    mPointList_Depth_Disable_NoClear.AddRange(Points)

                    '' Count Point on RAM
                    mPoint_Count_Depth_Disable_NoClear += Points.Length
                End If
            End If

        End Sub

        ''' <summary>
        ''' Read this before adding to a NoClear list to learn the Index to pass later to
        ''' Remove_Point.
        ''' </summary>
        Default Public ReadOnly Property Get_Array_Count(ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean) As Integer
            Get
                If Depth Then
                    If AutoClear_Array Then
                        Return mPointList_Depth_Enable.Count
                    Else
                        Return mPointList_Depth_Enable_NoClear.Count
                    End If
                Else
                    If AutoClear_Array Then
                        Return mPointList_Depth_Disable.Count
                    Else
                        Return mPointList_Depth_Disable_NoClear.Count
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Allow to remove a number of point Point between Index and Index+Counter
        ''' </summary>
        ''' <param name="Index"></param>
        ''' <param name="Count"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Remove_Point(ByVal Index As Integer, ByVal Count As Integer, ByVal Depth As Boolean)
            ' Works only on the NoClear lists. Index and Count are in vertices: a line takes 2, a
            ' square 8, a cube 24. Keep both even so the remaining vertices still pair up. The
            ' counter is then reset from the list's Count.
            If Depth Then
                mPointList_Depth_Enable_NoClear.RemoveRange(Index, Count)

                mPoint_Count_Depth_Enable_NoClear = mPointList_Depth_Enable_NoClear.Count
            Else
                mPointList_Depth_Disable_NoClear.RemoveRange(Index, Count)

                mPoint_Count_Depth_Disable_NoClear = mPointList_Depth_Disable_NoClear.Count
            End If
        End Sub

#Region " Line Draw "

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix, ByVal Depth As Boolean)
            Draw_Line(Left, Right, Color, Mat, mLine_Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            Draw_Line(Left, Right, Color, Mat, mLine_Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix, ByVal Size As Single, ByVal Depth As Boolean)
            Draw_Line(Left, Right, Color, Mat, Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix,
                             ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            '' Create Corners
            Corner2(0) = Left
            Corner2(1) = Right

            '' Rotate
            For tInc As Integer = 0 To 1
                Corner2(tInc) = Vector3.TransformCoordinate(Corner2(tInc), Mat)
            Next

            '' Create Line Data
            vert_line2(0).Position = Corner2(0)
            vert_line2(1).Position = Corner2(1)

            '' Set Data
            For mInc_I = 0 To 1
                vert_line2(mInc_I).Color = TZGlobal.Colors.Get_ColorVector4(Color)
                vert_line2(mInc_I).Size = Size
            Next

            '' Add to Array
            Add_ArrayPoint(vert_line2, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color,
                             ByVal Size As Single, ByVal Depth As Boolean)
            Draw_Line(Left, Right, Color, Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Line
        ''' </summary>
        ''' <param name="Left">Start Point</param>
        ''' <param name="Right">End Point</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Line(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color,
                             ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            '' Create Corners
            Corner2(0) = Left
            ' No matrix in this overload; the positions are used as given.
            Corner2(1) = Right

            '' Create Line Data
            vert_line2(0).Position = Corner2(0)
            vert_line2(1).Position = Corner2(1)

            '' Set Data
            For mInc_I = 0 To 1
                vert_line2(mInc_I).Color = TZGlobal.Colors.Get_ColorVector4(Color)
                vert_line2(mInc_I).Size = Size
            Next

            '' Add to Array
            Add_ArrayPoint(vert_line2, Depth, AutoClear_Array)
        End Sub

#End Region

#Region " Square Draw "

        ''' <summary>
        ''' Allow to create a Square
        ''' </summary>
        ''' <param name="Left">Upper Left  Corner</param>
        ''' <param name="Right">Bottom Right Corner</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Square(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix,
                             ByVal Depth As Boolean)
            Draw_Square(Left, Right, Color, Mat, mLine_Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Square
        ''' </summary>
        ''' <param name="Left">Upper Left  Corner</param>
        ''' <param name="Right">Bottom Right Corner</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Square(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix,
                             ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            Draw_Square(Left, Right, Color, Mat, mLine_Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to create a Square
        ''' </summary>
        ''' <param name="Left">Upper Left  Corner</param>
        ''' <param name="Right">Bottom Right Corner</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Square(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix,
                             ByVal Size As Single, ByVal Depth As Boolean)
            Draw_Square(Left, Right, Color, Mat, Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Square
        ''' </summary>
        ''' <param name="Left">Upper Left  Corner</param>
        ''' <param name="Right">Bottom Right Corner</param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Square(ByVal Left As Vector3, ByVal Right As Vector3,
                             ByVal Color As System.Drawing.Color, Mat As Matrix,
                             ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            '' Create Corners
            Corner4(0) = Left
            ' Always a rectangle. One side runs along X, and the other runs from (Left.Y, Left.Z)
            ' to (Right.Y, Right.Z). Equal Z gives a square in the XY plane and equal Y gives one
            ' in the XZ plane.
            Corner4(1) = New Vector3(Right.X, Left.Y, Left.Z)
            Corner4(2) = Right
            Corner4(3) = New Vector3(Left.X, Right.Y, Right.Z)

            '' Rotate
            For mInc_I = 0 To 3
                Corner4(mInc_I) = Vector3.TransformCoordinate(Corner4(mInc_I), Mat)
            Next

            '' Create Line Data
            vert_line8(0).Position = Corner4(0)
            ' Four edges as pairs 0-1, 1-2, 2-3 and 3-0, in 8 vertices.
            vert_line8(1).Position = Corner4(1)
            vert_line8(2).Position = Corner4(1)
            vert_line8(3).Position = Corner4(2)
            vert_line8(4).Position = Corner4(2)
            vert_line8(5).Position = Corner4(3)
            vert_line8(6).Position = Corner4(3)
            vert_line8(7).Position = Corner4(0)

            '' Set Data
            For mInc_I = 0 To 7
                vert_line8(mInc_I).Color = TZGlobal.Colors.Get_ColorVector4(Color)
                vert_line8(mInc_I).Size = Size
            Next

            '' Add to Array
            Add_ArrayPoint(vert_line8, Depth, AutoClear_Array)
        End Sub

#End Region

#Region " Cube Draw "

        ''' <summary>
        ''' Allow to create a Cube
        ''' </summary>
        ''' <param name="Min"></param>
        ''' <param name="Max"></param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             ByRef Mat As Matrix, ByVal Depth As Boolean)
            Draw_Cube(Min, Max, Color, Mat, mLine_Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Cube
        ''' </summary>
        ''' <param name="Min"></param>
        ''' <param name="Max"></param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             ByVal Depth As Boolean)
            ' Goes to the overload without a matrix, so the box is not transformed.
            Draw_Cube(Min, Max, Color, mLine_Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Cube
        ''' </summary>
        ''' <param name="Min"></param>
        ''' <param name="Max"></param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             Mat As Matrix, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            Draw_Cube(Min, Max, Color, Mat, mLine_Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to create a Cube
        ''' </summary>
        ''' <param name="Min"></param>
        ''' <param name="Max"></param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             Mat As Matrix, ByVal Size As Single, ByVal Depth As Boolean)
            Draw_Cube(Min, Max, Color, Mat, Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a Cube
        ''' </summary>
        ''' <param name="Min"></param>
        ''' <param name="Max"></param>
        ''' <param name="Color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             Mat As Matrix, ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            '' Create Corners
            Corner8(0) = Min
            ' Corners 0 to 3 sit at Min.Y and corners 4 to 7 repeat their X and Z at Max.Y. Min
            ' and Max need not be ordered; a swapped axis only mirrors the corners.
            Corner8(1) = New Vector3(Max.X, Min.Y, Min.Z)
            Corner8(2) = New Vector3(Max.X, Min.Y, Max.Z)
            Corner8(3) = New Vector3(Min.X, Min.Y, Max.Z)
            Corner8(4) = New Vector3(Min.X, Max.Y, Min.Z)
            Corner8(5) = New Vector3(Max.X, Max.Y, Min.Z)
            Corner8(6) = New Vector3(Max.X, Max.Y, Max.Z)
            Corner8(7) = New Vector3(Min.X, Max.Y, Max.Z)

            '' Rotate
            For mInc_I = 0 To 7
                Corner8(mInc_I) = Vector3.TransformCoordinate(Corner8(mInc_I), Mat)
                ' The first 8 vertices are the corners in order, so the pairs (0,1), (2,3), (4,5)
                ' and (6,7) give the four edges along X.
                vert_line24(mInc_I).Position = Corner8(mInc_I)
            Next

            '' Create Line Data
            vert_line24(8).Position = Corner8(0)
            vert_line24(9).Position = Corner8(3)
            vert_line24(10).Position = Corner8(1)
            vert_line24(11).Position = Corner8(2)
            vert_line24(12).Position = Corner8(4)
            vert_line24(13).Position = Corner8(7)
            vert_line24(14).Position = Corner8(5)
            vert_line24(15).Position = Corner8(6)
            ' Vertices 16 to 23 are the four vertical edges, corner pairs 0-4, 1-5, 2-6 and 3-7.
            ' That makes 12 edges in 24 vertices.
            vert_line24(16).Position = Corner8(0)
            vert_line24(17).Position = Corner8(4)
            vert_line24(18).Position = Corner8(1)
            vert_line24(19).Position = Corner8(5)
            vert_line24(20).Position = Corner8(2)
            vert_line24(21).Position = Corner8(6)
            vert_line24(22).Position = Corner8(3)
            vert_line24(23).Position = Corner8(7)

            '' Set Data
            Dim mColorVector4 As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)
            For mInc_I = 0 To 23
                vert_line24(mInc_I).Color = mColorVector4
                vert_line24(mInc_I).Size = Size
            Next

            '' Add to Array
            Add_ArrayPoint(vert_line24, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' No matrix here, so the box stays axis-aligned in the caller's space.
        ''' </summary>
        Public Sub Draw_Cube(ByVal Min As Vector3, ByVal Max As Vector3, ByVal Color As System.Drawing.Color,
                             ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)

            '' Create Corners
            Corner8(0) = Min
            Corner8(1) = New Vector3(Max.X, Min.Y, Min.Z)
            Corner8(2) = New Vector3(Max.X, Min.Y, Max.Z)
            Corner8(3) = New Vector3(Min.X, Min.Y, Max.Z)
            Corner8(4) = New Vector3(Min.X, Max.Y, Min.Z)
            Corner8(5) = New Vector3(Max.X, Max.Y, Min.Z)
            Corner8(6) = New Vector3(Max.X, Max.Y, Max.Z)
            Corner8(7) = New Vector3(Min.X, Max.Y, Max.Z)

            For mInc_I = 0 To 7
                vert_line24(mInc_I).Position = Corner8(mInc_I)

            Next

            vert_line24(8).Position = Corner8(0)
            vert_line24(9).Position = Corner8(3)
            vert_line24(10).Position = Corner8(1)
            vert_line24(11).Position = Corner8(2)
            vert_line24(12).Position = Corner8(4)
            vert_line24(13).Position = Corner8(7)
            vert_line24(14).Position = Corner8(5)
            vert_line24(15).Position = Corner8(6)
            vert_line24(16).Position = Corner8(0)
            vert_line24(17).Position = Corner8(4)
            vert_line24(18).Position = Corner8(1)
            vert_line24(19).Position = Corner8(5)
            vert_line24(20).Position = Corner8(2)
            vert_line24(21).Position = Corner8(6)
            vert_line24(22).Position = Corner8(3)
            vert_line24(23).Position = Corner8(7)

            '' Set Data
            Dim mColorVector4 As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)
            For mInc_I = 0 To 23
                vert_line24(mInc_I).Color = mColorVector4
                vert_line24(mInc_I).Size = Size
            Next

            '' Add to Array
            Add_ArrayPoint(vert_line24, Depth, AutoClear_Array)
        End Sub

#End Region

#Region " Sphere Circle Draw "

        ''' <summary>
        ''' Allow to create a 3D sphere
        ''' </summary>
        ''' <param name="Position"></param>
        ''' <param name="Radius"></param>
        ''' <param name="Split"></param>
        ''' <param name="color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Sphere(ByVal Position As Vector3, ByVal Radius As Single, ByVal Split As Integer, ByVal color As System.Drawing.Color, ByVal Depth As Boolean)
            Draw_Sphere(Position, Radius, Split, color, mLine_Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a 3D sphere
        ''' </summary>
        ''' <param name="Position"></param>
        ''' <param name="Radius"></param>
        ''' <param name="Split"></param>
        ''' <param name="color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Sphere(ByVal Position As Vector3, ByVal Radius As Single, ByVal Split As Integer,
                               ByVal color As System.Drawing.Color, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            Draw_Sphere(Position, Radius, Split, color, mLine_Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to Draw Cone
        ''' number of vertex*2
        ''' </summary>
        ''' <param name="Position">Position of the Cone</param>
        ''' <param name="Mat">Transformation use </param>
        ''' <param name="Range">Range</param>
        ''' <param name="OuterConeRad">Outer circle Radius [0,1]</param>
        ''' <param name="Split">Number of vertex in the OuterConeRad</param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cone(ByVal Position As Vector3, Mat As Matrix, ByVal Range As Single,
                                    ByVal OuterConeRad As Single,
                                    ByVal Split As Integer, ByVal Color As System.Drawing.Color, ByVal Depth As Boolean)
            Draw_Cone(Position, Mat, Range, OuterConeRad, Split, Color, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to Draw Cone
        ''' number of vertex*2
        ''' </summary>
        ''' <param name="Position">Position of the Cone</param>
        ''' <param name="Mat">Transformation use </param>
        ''' <param name="Range">Range</param>
        ''' <param name="OuterConeRad">Outer circle Radius [0,1]</param>
        ''' <param name="Split">Number of vertex in the OuterConeRad</param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Cone(ByVal Position As Vector3, Mat As Matrix, ByVal Range As Single,
                             ByVal OuterConeRad As Single,
                             ByVal Split As Integer, ByVal Color As System.Drawing.Color, ByVal Depth As Boolean, AutoClear_Array As Boolean)
            ' Holds Split + 1 points. The last one repeats the first at a full turn and only ever
            ' serves as a spoke end.
            Dim pt1() As Vector3 = New Vector3(Split) {}
            ' 360 / Split is a floating division, so Split 12 gives 30 degrees per step. Split
            ' must be at least 2, as Build_LineSphere requires.
            Dim angle As Single = TZGlobal.Maths.DegToRad(CSng(360 / Split))
            ' Two vertices per ring segment.
            Dim tmpLine() As TZGlobal.Vertices.PosColVertexSize = New TZGlobal.Vertices.PosColVertexSize(Split * 2 - 1) {}

            '' Transform Range
            OuterConeRad = Range * OuterConeRad

            '' Create Circle
            For mInc_J = 0 To Split
                ' Builds a ring point in local space. It lies on a circle of radius Range *
                ' OuterConeRad in the XY plane at Z = Range. Range 10 and OuterConeRad 0.5 give
                ' radius 5 at Z 10. A spoke from Position goes to every third point. With Split 12
                ' these are points 0, 3, 6, 9 and 12, and point 12 equals point 0, so that spoke
                ' is drawn twice. Spokes use mLine_Size and go to the same list as the ring.
                pt1(mInc_J) = New Vector3(System.Math.Cos(mInc_J * angle) * OuterConeRad, System.Math.Sin(mInc_J * angle) * OuterConeRad, Range)
                ' Only the ring points go through Mat. Position is used as given, so it must
                ' already be in the space the ring ends up in.
                pt1(mInc_J) = Vector3.TransformCoordinate(pt1(mInc_J), Mat)

                '' Line with Vertex
                If mInc_J Mod 3 = 0 Then Draw_Line(Position, pt1(mInc_J), Color, mLine_Size, Depth, AutoClear_Array)
            Next

            '' Build
            Build_LineSphere(tmpLine, pt1, Split, Color, mLine_Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Allow to create a 3D sphere
        ''' </summary>
        ''' <param name="Position"></param>
        ''' <param name="Radius"></param>
        ''' <param name="Split"></param>
        ''' <param name="color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Sphere(ByVal Position As Vector3, ByVal Radius As Single, ByVal Split As Integer,
                               ByVal color As System.Drawing.Color, ByVal Size As Single, ByVal Depth As Boolean)
            Draw_Sphere(Position, Radius, Split, color, Size, Depth, True)
        End Sub

        ''' <summary>
        ''' Allow to create a 3D sphere
        ''' </summary>
        ''' <param name="Position"></param>
        ''' <param name="Radius"></param>
        ''' <param name="Split"></param>
        ''' <param name="color"></param>
        ''' <remarks></remarks>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Draw_Sphere(ByVal Position As Vector3, ByVal Radius As Single, ByVal Split As Integer,
                               ByVal color As System.Drawing.Color, ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            ' Queues three rings of radius Radius around Position, in the XZ, YZ and XY planes,
            ' each with Split segments. Split 8 gives 45 degrees per step and 3 * 16 = 48
            ' vertices.
            Dim pt1() As Vector3 = New Vector3(Split) {}
            Dim angle As Single = TZGlobal.Maths.DegToRad(CSng(360 / Split))
            ' pt1 and tmpLine serve all three rings. Each ring is queued by Build_LineSphere
            ' before the next loop overwrites them.
            Dim tmpLine() As TZGlobal.Vertices.PosColVertexSize = New TZGlobal.Vertices.PosColVertexSize(Split * 2 - 1) {}

            '' ----
            For mInc_J = 0 To Split
                ' Angles start one step in, at (mInc_J + 1). The ring is closed anyway, so this
                ' only moves where it begins.
                pt1(mInc_J) = New Vector3(Position.X + System.Math.Cos((mInc_J + 1) * angle) * Radius, Position.Y, Position.Z + System.Math.Sin((mInc_J + 1) * angle) * Radius)
            Next

            '' Build
            Build_LineSphere(tmpLine, pt1, Split, color, Size, Depth, AutoClear_Array)

            '' ----
            For mInc_J = 0 To Split
                ' The YZ ring puts cosine on Y and sine on Z.
                pt1(mInc_J) = New Vector3(Position.X, Position.Y + System.Math.Cos((mInc_J + 1) * angle) * Radius, Position.Z + System.Math.Sin((mInc_J + 1) * angle) * Radius)
            Next

            '' Build
            Build_LineSphere(tmpLine, pt1, Split, color, Size, Depth, AutoClear_Array)

            '' ----
            For mInc_J = 0 To Split
                ' The XY ring puts cosine on X and sine on Y.
                pt1(mInc_J) = New Vector3(Position.X + System.Math.Cos((mInc_J + 1) * angle) * Radius, Position.Y + System.Math.Sin((mInc_J + 1) * angle) * Radius, Position.Z)
            Next

            '' Build
            Build_LineSphere(tmpLine, pt1, Split, color, Size, Depth, AutoClear_Array)
        End Sub

        ''' <summary>
        ''' Turns ring points into a closed loop of Split segments, 2 * Split vertices in Line. Only
        ''' Point(0) to Point(Split - 1) are read. Split must be at least 2: with 1 the loop body
        ''' never runs and the one segment is built from an unset vertex.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Build_LineSphere(ByRef Line() As TZGlobal.Vertices.PosColVertexSize, ByRef Point() As Vector3, ByVal Split As Integer, ByVal Color As System.Drawing.Color, ByVal Size As Single, ByVal Depth As Boolean, ByVal AutoClear_Array As Boolean)
            ' Starts at 0 on every call and moves one ring point per segment.
            Dim Inc_Point As Integer
            Dim mColorVector4 As Vector4 = TZGlobal.Colors.Get_ColorVector4(Color)

            ' With Split 4, Line has 8 vertices and K runs 0, 2, 4. The segments are (P0,P1),
            ' (P1,P2) and (P2,P3), and the step after the loop adds (P3,P0).
            For mInc_K = 0 To Split * 2 - 3 Step 2
                Line(mInc_K).Position = Point(Inc_Point)
                Line(mInc_K + 1).Position = Point(Inc_Point + 1)
                ' Also writes the start of the next segment ahead of time. On the last pass this
                ' is index 2 * Split - 2, the start of the closing segment.
                Line(mInc_K + 2).Position = Point(Inc_Point + 1)

                Line(mInc_K).Color = mColorVector4
                Line(mInc_K).Size = Size
                Line(mInc_K + 1).Color = Line(mInc_K).Color
                Line(mInc_K + 1).Size = Line(mInc_K).Size
                Line(mInc_K + 2).Color = Line(mInc_K).Color
                Line(mInc_K + 2).Size = Line(mInc_K).Size

                Inc_Point += 1
            Next

            ' Ends the closing segment on the first ring point, so the ring has no gap.
            Line(Line.Length - 1).Position = Line(0).Position
            Line(Line.Length - 1).Color = Line(0).Color
            Line(Line.Length - 1).Size = Line(0).Size

            '' Add to Array
            Add_ArrayPoint(Line, Depth, AutoClear_Array)
        End Sub

#End Region

#End Region

#Region "--Rendering---------------------------------------------------------------------------------------------------"

        ''' <summary>
        ''' Returns with nothing drawn and nothing cleared when there is no active camera, every
        ''' counter is zero, or the shader is not loaded. In those cases the auto-clear lists keep
        ''' growing until a later Render draws them.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Render()

            '' Camera happen the issue not init
            If Manager.mEngine.mCamera_Active Is Nothing Then Return

            '' Avoid send null render
            If mPoint_Count_Depth_Enable = 0 AndAlso
               mPoint_Count_Depth_Disable = 0 AndAlso
               mPoint_Count_Depth_Enable_NoClear = 0 AndAlso
               mPoint_Count_Depth_Disable_NoClear = 0 Then Return

            '' Shader not loaded
            If mShader.Loaded = False Then Return

            With mShader

                '' Begin Shader
                .Begin()

                '' Layout
                .InputLayout(mInputLayout)

                '' View-Projection
                .SendValue("VIEWPROJ", Manager.mEngine.mCamera_Active.mVIEWPROJ)

                '' viewport_size
                .SendValue("VIEWPORT_SIZE", New Vector2(Manager.mEngine.Viewport_Width, Manager.mEngine.Viewport_Height))

                '' Camera_Position
                .SendValue("CAMERA_POSITION", New Vector4(Manager.mEngine.mCamera_Active.Position, mFADE_Mode))

                '' FADE 
                .SendValue(msFADE, mFADE)

                '' Apply Pass
                mShader.ApplyPass(0)

                '' Control TZState
                Manager.mStates.CullMode = eCullMode.None
                ' Culling off and blending off apply to all four lists. The depth state is set per
                ' list inside Render_Array.
                Manager.States.Blend_Disable()

                '' Write
                If mPoint_Count_Depth_Enable > 0 Then Render_Array(mPointList_Depth_Enable, mPoint_Count_Depth_Enable, True, True)
                ' Auto-clear lists are drawn first, depth-tested then not, followed by the NoClear
                ' lists in the same order.
                If mPoint_Count_Depth_Disable > 0 Then Render_Array(mPointList_Depth_Disable, mPoint_Count_Depth_Disable, False, True)
                If mPoint_Count_Depth_Enable_NoClear > 0 Then Render_Array(mPointList_Depth_Enable_NoClear, mPoint_Count_Depth_Enable_NoClear, True, False)
                If mPoint_Count_Depth_Disable_NoClear > 0 Then Render_Array(mPointList_Depth_Disable_NoClear, mPoint_Count_Depth_Disable_NoClear, False, False)

                '' End shader
                mShader.Shader_End()
            End With
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Render_Array(ByRef Array As TZGlobal.TZArray(Of TZGlobal.Vertices.PosColVertexSize), ByRef PointCount As Integer, ByVal Depth As Boolean, ByVal Clear_Array As Boolean)
            If Array Is Nothing Then Return
            If Array.Count = 0 Then Return

            '' Render Mode
            If Depth Then
                Manager.mStates.Depth_Enable_Stencil_Disable()
            Else
                Manager.mStates.Depth_Disable_Stencil_Disable()
            End If

            '' Memory Alloc on the Graphic Card
            LoopInst = System.Math.Ceiling(PointCount / mMaxLineCount)

            ' Draws the list in batches of at most mMaxLineCount vertices, the capacity of
            ' mVertexBuffer. With PointCount 40000, LoopInst is Ceiling(40000 / 16384) = 3. The
            ' batches cover 0 to 16384, 16384 to 32768 and 32768 to 40000, and the last one draws
            ' 7232 vertices. Because 16384 is even, a batch boundary never splits the two vertices
            ' of a line as long as the list holds whole pairs.
            For mInc_I = 0 To LoopInst - 1
                MinRange = mInc_I * mMaxLineCount
                MaxRange = Math.Min(MinRange + mMaxLineCount, PointCount)
                CountRange = MaxRange - MinRange

                '            Map The Arraylist with the VertexBuffer on GPU
                dataB = Manager.mEngine.mImmediateContext.MapSubresource(mVertexBuffer,
                                                                         SlimDx.Direct3D11.MapMode.WriteDiscard,
                                                                         SlimDx.Direct3D11.MapFlags.None)

                ' The buffer was mapped with WriteDiscard, so each batch gets fresh buffer memory
                ' and the draw of the previous batch keeps its own data. Every batch is written at
                ' the start of the buffer, whatever its MinRange in the list.
                dataB.Data.WriteRange(Array.Data, MinRange, CountRange)
                dataB.Data.Position = 0

                Manager.mEngine.mImmediateContext.UnmapSubresource(mVertexBuffer, 0)

                '            Create and draw a list of line
                With Manager.mEngine.mImmediateContext
                    ' LineList makes every two consecutive vertices one separate segment, which is
                    ' why every shape queues its vertices in pairs.
                    .InputAssembler.PrimitiveTopology = SlimDx.Direct3D11.PrimitiveTopology.LineList
                    .InputAssembler.SetVertexBuffers(0, mVertexBufferBinding)

                    '            Draw Array
                    Manager.mEngine.Draw(CountRange, 0)
                End With

            Next

            '        Clear All Data
            If Clear_Array Then
                ' Only auto-clear lists are emptied. NoClear lists are drawn again on every
                ' Render.
                Array.Clear()
                ' PointCount is ByRef to the counter field, so resetting it here keeps the counter
                ' equal to the list's Count.
                PointCount = 0
            End If

        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Render_Array(ByRef Array As List(Of TZGlobal.Vertices.PosColVertexSize), ByRef PointCount As Integer, ByVal Depth As Boolean, ByVal Clear_Array As Boolean)
            If Array Is Nothing Then Return
            If Array.Count = 0 Then Return

            '' Render Mode
            If Depth Then
                Manager.mStates.Depth_Enable_Stencil_Disable()
            Else
                Manager.mStates.Depth_Disable_Stencil_Disable()
            End If

            '' Memory Alloc on the Graphic Card
            LoopInst = System.Math.Ceiling(PointCount / mMaxLineCount)

            For mInc_I = 0 To LoopInst - 1
                MinRange = mInc_I * mMaxLineCount
                MaxRange = Math.Min(MinRange + mMaxLineCount, PointCount)
                CountRange = MaxRange - MinRange

                '            Map The Arraylist with the VertexBuffer on GPU
                dataB = Manager.mEngine.mImmediateContext.MapSubresource(mVertexBuffer,
                                                                         SlimDx.Direct3D11.MapMode.WriteDiscard,
                                                                         SlimDx.Direct3D11.MapFlags.None)

                ' ToArray copies the whole list on every batch; only MinRange to MaxRange of that
                ' copy is written.
                dataB.Data.WriteRange(Array.ToArray(), MinRange, CountRange)
                dataB.Data.Position = 0

                Manager.mEngine.mImmediateContext.UnmapSubresource(mVertexBuffer, 0)

                '            Create and draw a list of line
                With Manager.mEngine.mImmediateContext
                    .InputAssembler.PrimitiveTopology = SlimDx.Direct3D11.PrimitiveTopology.LineList
                    .InputAssembler.SetVertexBuffers(0, mVertexBufferBinding)

                    '            Draw Array
                    Manager.mEngine.Draw(CountRange, 0)
                End With

            Next

            '        Clear All Data
            If Clear_Array Then
                Array.Clear()
                PointCount = 0
            End If

        End Sub

#End Region

#Region "--Setting-----------------------------------------------------------------------------------------------------"

#Region " General Graphic Configuration "

        ''' <summary>
        ''' Custom Line Size default 0.5F
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Line_Size As Single
            Set(ByVal value As Single)
                ' Affects only vertices built afterwards; vertices already queued keep their Size.
                mLine_Size = value
            End Set
            Get
                Return mLine_Size
            End Get
        End Property

#End Region

#Region " Fade "

        Property Fade_Enable As Boolean
            Set(Value As Boolean)
                If Value Then
                    ' Z of FADE is the fade on/off flag.
                    mFADE.Z = 1.0F
                Else
                    mFADE.Z = 0.0F
                End If
            End Set
            Get
                ' Z is only ever set to 0 or 1 here, so the exact comparison holds.
                Return If(mFADE.Z = 1.0F, True, False)
            End Get
        End Property

        ''' <summary>
        ''' Alpha 255 => 0 XYZ distance To CameraPosition, Default: 0
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Fade_Start As Single
            Set(ByVal value As Single)
                ' X of FADE, a distance from the camera position.
                mFADE.X = value
            End Set
            Get
                Return mFADE.X
            End Get
        End Property

        ''' <summary>
        ''' Alpha 0 => 255 XYZ distance To CameraPosition
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Fade_End As Single
            Set(ByVal value As Single)
                ' Y of FADE, a distance from the camera position.
                mFADE.Y = value
            End Set
            Get
                Return mFADE.Y
            End Get
        End Property

        ''' <summary>
        ''' Fade will be calculated on XYZ or on XZ only
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property Fade_Mode As eFade_Mode
            Set(ByVal value As eFade_Mode)
                ' A value other than XYZ or XZ leaves the mode unchanged.
                Select Case value
                    Case eFade_Mode.XYZ
                        mFADE_Mode = 0.0F
                    Case eFade_Mode.XZ
                        mFADE_Mode = 1.0F
                End Select
            End Set
            Get
                ' Any nonzero value reads back as XZ.
                Return If(mFADE_Mode = 0.0F, eFade_Mode.XYZ, eFade_Mode.XZ)
            End Get
        End Property

#End Region

#Region " SoftLine "


        ''' <summary>
        ''' Mean the pixel shader will decide to add Alpha or not and modulate the alpha to have softer line
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property SoftLine As Boolean
            Set(ByVal value As Boolean)
                ' W of FADE is the soft-line flag.
                If value Then
                    mFADE.W = 1.0F
                Else
                    mFADE.W = 0.0F
                End If
            End Set
            Get
                Return If(mFADE.W = 1.0F, True, False)
            End Get
        End Property

#End Region

#End Region

#Region "--Disposing---------------------------------------------------------------------------------------------------"

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Also disposes the shader object taken from the manager in Init.
                If mShader IsNot Nothing Then mShader.Dispose()
                If mVertexBuffer IsNot Nothing Then mVertexBuffer.Dispose()
                If mInputLayout IsNot Nothing Then mInputLayout.Dispose()

                mPointList_Depth_Enable.Clear()
                mPointList_Depth_Enable.TrueClear()
                mPointList_Depth_Disable.Clear()
                mPointList_Depth_Disable.TrueClear()

                mPointList_Depth_Disable = Nothing
                mPointList_Depth_Enable_NoClear.Clear()
                mPointList_Depth_Enable_NoClear.TrueClear()
                mPointList_Depth_Enable_NoClear = Nothing
                mPointList_Depth_Disable_NoClear.Clear()
                mPointList_Depth_Disable_NoClear.TrueClear()
                mPointList_Depth_Disable_NoClear = Nothing

                mVertexBufferBinding = Nothing
                dataB = Nothing

            End If

            ' Runs even when disposing is False. The next Instance call then builds a new
            ' renderer, which needs Init again.
            _TZLineRender = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
