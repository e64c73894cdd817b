' Axis-aligned boxes (Cube, held as Min and Max corners) and spheres (Center and Radius) used as
' bounds. A Cube is grown point by point: Reset puts Min at the largest and Max at the smallest
' single value, so the first Analyze sets both corners and later calls only widen them. Matrix
' transforms rebuild an axis-aligned box around the moved corners, either from all eight corners
' or, in Set_MatrixAABB, by summing per-axis extremes. The operators act on Min and Max
' component-wise without reordering them, while Normalize and AssignValue ensure Min is not above
' Max on any axis.
Imports System.Runtime.CompilerServices
Namespace Geometry
    Public Structure Cube
        Public Min As Vector3
        Public Max As Vector3

        ''' <summary>
        ''' The constructor stores the corners as given and does not call Normalize, so a swapped
        ''' pair stays swapped.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub New(Min As Vector3, Max As Vector3)
            Me.Min = Min
            Me.Max = Max
        End Sub

        ReadOnly Property Width As Single
            Get
                Return Me.Max.X - Me.Min.X
            End Get
        End Property
        ReadOnly Property Height As Single
            Get
                Return Me.Max.Y - Me.Min.Y
            End Get
        End Property
        ReadOnly Property Depth As Single
            Get
                Return Me.Max.Z - Me.Min.Z
            End Get
        End Property

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub AssignValue(Min As Vector3, Max As Vector3)
            Me.Min = Min
            Me.Max = Max
            Me.Normalize()
        End Sub

        ''' <summary>
        ''' Each axis is swapped on its own. Min (3,0,5) with Max (1,2,4) becomes Min (1,0,4) with
        ''' Max (3,2,5).
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub [Normalize]()
            Dim T As Single
            If Me.Max.X < Me.Min.X Then
                T = Me.Min.X
                Me.Min.X = Me.Max.X
                Me.Max.X = T
            End If
            If Me.Max.Y < Me.Min.Y Then
                T = Me.Min.Y
                Me.Min.Y = Me.Max.Y
                Me.Max.Y = T
            End If
            If Me.Max.Z < Me.Min.Z Then
                T = Me.Min.Z
                Me.Min.Z = Me.Max.Z
                Me.Max.Z = T
            End If
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyze(cube As Cube)
            ' This guard also skips a box left in its Reset state. Single.MinValue -
            ' Single.MaxValue overflows, so the width becomes negative infinity.
            If Single.IsInfinity(cube.Width) OrElse Single.IsInfinity(cube.Height) OrElse Single.IsInfinity(cube.Depth) Then
                Exit Sub
            End If
            Analyze(cube.Min)
            Analyze(cube.Max)
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyze(Sphere As Sphere)
            ' The radius is subtracted from and added to every component, so the sphere is
            ' enclosed by a box whose half-size is Radius on each axis.
            Dim Min = Sphere.Center - Sphere.Radius
            Dim Max = Sphere.Center + Sphere.Radius
            Analyze(Min)
            Analyze(Max)
        End Sub
        Public Sub Analyze(Center As Vector3, Radius As Single)
            Analyze(Center - Radius)
            Analyze(Center + Radius)
        End Sub
        Public Sub Analyze(Position As Vector3, Range As Single, Direction As Vector3)
            ' The centre moves half the range along Direction, and the full range is used as the
            ' radius. Position (0,0,0), Direction (1,0,0) and Range 10 give centre (5,0,0), which
            ' adds the box (-5,-10,-10) to (15,10,10).
            Dim Center = Position + Direction * (Range * 0.5F)
            Dim Radius = Range
            Me.Analyze(Center, Radius)
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyze(Vertex As Vector3)
            ' Vertices that Vector3.IsInfinity flags leave the box untouched. If every vertex is
            ' flagged, the box keeps its Reset extremes.
            If Vector3.IsInfinity(Vertex) Then Exit Sub
            Min = Vector3.Min(Min, Vertex)
            Max = Vector3.Max(Max, Vertex)
        End Sub
        ''' <summary>
        ''' As a Default property, this is read as outer(inner). It tests both corners with
        ''' Vector3's &gt;= and &lt;= operators.
        ''' </summary>
        Default ReadOnly Property Contains(Cube As Cube) As Boolean
            Get
                If (Cube.Min >= Min) AndAlso (Cube.Max <= Max) Then Return True Else Return False
            End Get
        End Property
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Reset()
            Min = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
            Max = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
        End Sub

        ReadOnly Property Center As Vector3
            Get
                Return (Max + Min) * 0.5F
            End Get
        End Property
        ReadOnly Property Size As Vector3
            Get
                Return New Vector3(Width, Height, Depth)
            End Get
        End Property

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Set_Matrix(ByRef Mat As Matrix)
            ' Corners 0 to 3 lie on the Min.Z face and corners 4 to 7 on the Max.Z face, so
            ' together they cover every Min/Max combination.
            Dim Vertex(7) As Vector3
            'get the corner points
            Dim Left = Min.X
            Dim Top = Min.Y
            Dim Front = Min.Z
            Dim Right = Max.X
            Dim Bottom = Max.Y
            Dim Back = Max.Z
            'set default vertices
            Vertex(0) = New Vector3(Left, Top, Front)
            Vertex(1) = New Vector3(Left, Bottom, Front)
            Vertex(2) = New Vector3(Right, Bottom, Front)
            Vertex(3) = New Vector3(Right, Top, Front)
            'back face
            Vertex(4) = New Vector3(Left, Top, Back)
            Vertex(5) = New Vector3(Left, Bottom, Back)
            Vertex(6) = New Vector3(Right, Bottom, Back)
            Vertex(7) = New Vector3(Right, Top, Back)
            'transform the vertices
            Vertex = Vector3.TransformCoordinate(Vertex, Mat)
            'recalculate the bounding box
            Reset()
            For i = 0 To 7
                Analyze(Vertex(i))
            Next
        End Sub
        ''' <summary>
        ''' The box is built without transforming corners. For each axis term, it takes the smaller
        ''' and the larger of the Min and Max contributions and adds them up. Mat(3).XYZ is added
        ''' into both Z terms, so it appears exactly once in each sum. This matches the eight-corner
        ''' box when Mat(0) to Mat(2) hold the axis rows and Mat(3) the translation of an affine
        ''' matrix.
        ''' </summary>
        Public Sub Set_MatrixAABB(ByRef Mat As Matrix)
            Dim Vx1 As Vector3 = Mat(0).XYZ * Min.X
            Dim Vy1 As Vector3 = Mat(1).XYZ * Min.Y
            Dim Vz1 As Vector3 = Mat(2).XYZ * Min.Z + Mat(3).XYZ
            Dim Vx2 As Vector3 = Mat(0).XYZ * Max.X
            Dim Vy2 As Vector3 = Mat(1).XYZ * Max.Y
            Dim Vz2 As Vector3 = Mat(2).XYZ * Max.Z + Mat(3).XYZ

            Dim Vmin As Vector3 = Vector3.Min(Vx1, Vx2) + Vector3.Min(Vy1, Vy2) + Vector3.Min(Vz1, Vz2)
            Dim Vmax As Vector3 = Vector3.Max(Vx1, Vx2) + Vector3.Max(Vy1, Vy2) + Vector3.Max(Vz1, Vz2)
            Min = Vmin
            Max = Vmax
        End Sub
        ''' <summary>
        ''' Box is a copy passed ByVal, so the caller's Cube is unchanged; only the returned value
        ''' carries the new bounds.
        ''' </summary>
        Shared Function Set_Matrix(ByVal box As Cube, ByVal Mat As Matrix) As Cube
            Dim Vertex(7) As Vector3
            'get the corner points
            Dim Left = box.Min.X
            Dim Top = box.Min.Y
            Dim Front = box.Min.Z
            Dim Right = box.Max.X
            Dim Bottom = box.Max.Y
            Dim Back = box.Max.Z
            'set default vertices
            Vertex(0) = New Vector3(Left, Top, Front)
            Vertex(1) = New Vector3(Left, Bottom, Front)
            Vertex(2) = New Vector3(Right, Bottom, Front)
            Vertex(3) = New Vector3(Right, Top, Front)
            'back face
            Vertex(4) = New Vector3(Left, Top, Back)
            Vertex(5) = New Vector3(Left, Bottom, Back)
            Vertex(6) = New Vector3(Right, Bottom, Back)
            Vertex(7) = New Vector3(Right, Top, Back)
            'transform the vertices
            Vertex = Vector3.TransformCoordinate(Vertex, Mat)
            'recalculate the bounding box
            box.Reset()
            For i = 0 To 7
                box.Analyze(Vertex(i))
            Next
            Return box
        End Function

        Overloads Shared Function Point_Inside(ByVal Box As Cube, ByVal Position As Vector3) As Boolean
            ' The bounds are inclusive, so a point lying on a face or edge counts as inside.
            If Position.X < Box.Min.X Then Return False
            If Position.X > Box.Max.X Then Return False
            If Position.Y < Box.Min.Y Then Return False
            If Position.Y > Box.Max.Y Then Return False
            If Position.Z < Box.Min.Z Then Return False
            If Position.Z > Box.Max.Z Then Return False
            Return True
        End Function

        Overloads Shared Function Point_Inside(ByVal Box As Cube, ByVal Position As Vector3, ByVal Mat As Matrix) As Boolean
            'get the cube representing this Matrix
            Box = Set_Matrix(Box, Mat)
            'compare the point with the box
            If Position.X < Box.Min.X Then Return False
            If Position.X > Box.Max.X Then Return False
            If Position.Y < Box.Min.Y Then Return False
            If Position.Y > Box.Max.Y Then Return False
            If Position.Z < Box.Min.Z Then Return False
            If Position.Z > Box.Max.Z Then Return False
            Return True
        End Function


        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Shared Function Transform(ByVal Box As Cube, ByVal Mat As Matrix) As Cube
            ' The same extremes as Reset are used, so the first corner sets both Min and Max.
            Dim Min As Vector3 = New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
            Dim Max As Vector3 = New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
            Dim Left = Box.Min.X
            Dim Top = Box.Min.Y
            Dim Front = Box.Min.Z
            Dim Right = Box.Max.X
            Dim Bottom = Box.Max.Y
            Dim Back = Box.Max.Z

            ' This unrolls the eight corners of the shared Set_Matrix without an array. Unlike
            ' Analyze, it folds in every corner even if a transformed corner is infinite.
            Dim v3 = Vector3.TransformCoordinate(New Vector3(Left, Top, Front), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Left, Bottom, Front), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Right, Bottom, Front), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Right, Top, Front), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Left, Top, Back), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Left, Bottom, Back), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Right, Bottom, Back), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            v3 = Vector3.TransformCoordinate(New Vector3(Right, Top, Back), Mat)
            Min = Vector3.Min(Min, v3)
            Max = Vector3.Max(Max, v3)

            'set the result
            Return New Cube(Min, Max)
        End Function
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator Mod(ByVal left As Cube, ByVal value As Single) As Cube
            ' Like the other arithmetic operators, this returns the raw result with no Normalize.
            Return New Cube(left.Min Mod value, left.Max Mod value)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator Mod(ByVal left As Cube, ByVal value As Cube) As Cube
            Return New Cube(left.Min Mod value.Min, left.Max Mod value.Max)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator /(ByVal left As Cube, ByVal value As Single) As Cube
            Return New Cube(left.Min / value, left.Max / value)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator /(ByVal left As Cube, ByVal right As Cube) As Cube
            Return New Cube(left.Min / right.Min, left.Max / right.Max)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator \(ByVal left As Cube, ByVal value As Single) As Cube
            Return New Cube(left.Min \ value, left.Max \ value)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator \(ByVal left As Cube, ByVal right As Cube) As Cube
            Return New Cube(left.Min \ right.Min, left.Max \ right.Max)
        End Operator

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator *(ByVal left As Cube, ByVal value As Single) As Cube
            Return New Cube(left.Min * value, left.Max * value)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator *(ByVal value As Single, ByVal left As Cube) As Cube
            Return New Cube(value * left.Min, value * left.Max)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator *(ByVal left As Cube, ByVal right As Cube) As Cube
            Return New Cube(left.Min * right.Min, left.Max * right.Max)
        End Operator

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator -(ByVal left As Cube) As Cube
            ' Negation swaps the corner order: Min (1,1,1) and Max (2,2,2) become Min (-1,-1,-1)
            ' and Max (-2,-2,-2). Call Normalize to restore the order. Multiplying by a negative
            ' scalar behaves the same way.
            Return New Cube(-left.Min, -left.Max)
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator -(ByVal left As Cube, ByVal right As Cube) As Cube
            Return New Cube(left.Min - right.Min, left.Max - right.Max)
        End Operator

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator +(ByVal left As Cube, ByVal right As Cube) As Cube
            Return New Cube(left.Min + right.Min, left.Max + right.Max)
        End Operator

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator <(ByVal left As Cube, ByVal right As Cube) As Boolean
            ' Because of OrElse, one corner pair satisfying the comparison is enough. The <=, >=
            ' and > operators below follow the same rule.
            If left.Min < right.Min OrElse left.Max < right.Max Then
                Return True
            End If
            Return False
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator <=(ByVal left As Cube, ByVal right As Cube) As Boolean
            If left.Min <= right.Min OrElse left.Max <= right.Max Then
                Return True
            End If
            Return False
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator >=(ByVal left As Cube, ByVal right As Cube) As Boolean
            If left.Min >= right.Min OrElse left.Max >= right.Max Then
                Return True
            End If
            Return False
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator >(ByVal left As Cube, ByVal right As Cube) As Boolean
            If left.Min > right.Min OrElse left.Max > right.Max Then
                Return True
            End If
            Return False
        End Operator
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator <>(ByVal left As Cube, ByVal right As Cube) As Boolean
            If left.Min <> right.Min Then Return True
            If left.Max <> right.Max Then Return True
            Return False
        End Operator
        ''' <summary>
        ''' Two boxes are equal only when both corners match under Vector3's &lt;&gt; operator.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Overloads Shared Operator =(ByVal left As Cube, ByVal right As Cube) As Boolean
            If left.Min <> right.Min Then Return False
            If left.Max <> right.Max Then Return False
            Return True
        End Operator


        Friend mCache As eCachePlane
    End Structure
    Public Structure Sphere
        Public Center As Vector3
        Public Radius As Single


        Public Property Diameter As Single
            Get
                Return Radius * 2
            End Get
            Set(ByVal value As Single)
                Radius = value / 2
            End Set
        End Property
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyse(ByVal Position As Vector3, ByVal aRadius As Single)
            ' The centre moves to the midpoint of the old centre and Position rather than
            ' enclosing both. For example, (0,0,0) and (10,0,0) give (5,0,0). Successive calls
            ' halve the weight of earlier centres, so A, then B, then C gives ((A+B)/2+C)/2.
            Center = (Center + Position) * 0.5F
            If Radius < aRadius Then Radius = aRadius
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyse(ByVal aRadius As Single)
            If Radius < aRadius Then Radius = aRadius
        End Sub

        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub FromCone(ByVal Position As Vector3, ByVal Direction As Vector3, ByVal Range As Single)
            Center = Position + Direction * (Range * 0.5F)
            Radius = Range
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Analyse(Cube As Cube)
            ' Here p is the box midpoint, and it is averaged into Center the same way. The radius
            ' only grows, to half the box diagonal.
            Dim p = (Cube.Min + Cube.Max) * 0.5F
            Center = (Center + p) * 0.5F
            Dim r = Vector3.Distance(Cube.Min, Cube.Max) * 0.5F
            If Radius < r Then Radius = r
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub FromCube(ByVal Cube As Cube)
            Center = (Cube.Min + Cube.Max) * 0.5F
            ' The radius is half the box diagonal. A box from (0,0,0) to (2,2,2) gives centre
            ' (1,1,1) and radius sqrt(12)/2, about 1.732.
            Radius = Vector3.Distance(Cube.Min, Cube.Max) * 0.5F
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Sub Reset()
            ' Single.MinValue is the most negative single, so the next Analyse always takes its
            ' radius. Center is not reset, so the next Analyse with a position still averages
            ' against the old centre.
            Radius = Single.MinValue
        End Sub

        Friend mCache As eCachePlane
    End Structure
End Namespace
