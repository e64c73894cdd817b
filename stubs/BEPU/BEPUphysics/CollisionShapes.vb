' Stand-in for BEPUphysics' entity shapes: each shape only gives its bounding box at a pose and
' its inertia per unit mass; no collision geometry beyond that.
Imports BEPUutilities

Namespace BEPUphysics.CollisionShapes

    Public MustInherit Class EntityShape
        ''' <summary>World bounding box of the shape at position with orientation r.</summary>
        Friend MustOverride Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
        ''' <summary>Local inertia tensor for a mass of 1.</summary>
        Friend MustOverride Function UnitInertia() As Matrix3x3

        ''' <summary>World half-extents of a box with local half-extents h and orientation r.</summary>
        Friend Shared Function BoxExtent(h As Vector3, r As Matrix3x3) As Vector3
            Return New Vector3(Math.Abs(r.M11) * h.X + Math.Abs(r.M21) * h.Y + Math.Abs(r.M31) * h.Z,
                               Math.Abs(r.M12) * h.X + Math.Abs(r.M22) * h.Y + Math.Abs(r.M32) * h.Z,
                               Math.Abs(r.M13) * h.X + Math.Abs(r.M23) * h.Y + Math.Abs(r.M33) * h.Z)
        End Function

        Friend Shared Function BoxInertia(w As Single, h As Single, d As Single) As Matrix3x3
            Return New Matrix3x3((h * h + d * d) / 12, 0, 0, 0, (w * w + d * d) / 12, 0, 0, 0, (w * w + h * h) / 12)
        End Function

        Friend Shared Function CylinderInertia(height As Single, radius As Single) As Matrix3x3
            Dim side As Single = (3 * radius * radius + height * height) / 12
            Return New Matrix3x3(side, 0, 0, 0, radius * radius / 2, 0, 0, 0, side)
        End Function

        ''' <summary>Half-extents of a segment of half-length l along the unit axis a, swept by radius.</summary>
        Friend Shared Function AxisExtent(a As Vector3, l As Single, radius As Single, round As Boolean) As Vector3
            If round Then Return New Vector3(Math.Abs(a.X) * l + radius, Math.Abs(a.Y) * l + radius, Math.Abs(a.Z) * l + radius)
            Return New Vector3(Math.Abs(a.X) * l + radius * CSng(Math.Sqrt(Math.Max(0, 1 - a.X * a.X))),
                               Math.Abs(a.Y) * l + radius * CSng(Math.Sqrt(Math.Max(0, 1 - a.Y * a.Y))),
                               Math.Abs(a.Z) * l + radius * CSng(Math.Sqrt(Math.Max(0, 1 - a.Z * a.Z))))
        End Function
    End Class

End Namespace

Namespace BEPUphysics.CollisionShapes.ConvexShapes

    ''' <summary>Which side of a triangle is solid: Counterclockwise is the side from which the
    ''' vertices appear counter-clockwise (the side of (b - a) x (c - a)).</summary>
    Public Enum TriangleSidedness
        DoubleSided
        Clockwise
        Counterclockwise
    End Enum

    Public MustInherit Class ConvexShape
        Inherits EntityShape
    End Class

    Public Class BoxShape
        Inherits ConvexShape
        Private ReadOnly mWidth As Single, mHeight As Single, mDepth As Single

        Public Sub New(width As Single, height As Single, length As Single)
            mWidth = width : mHeight = height : mDepth = length
        End Sub

        Friend Overrides Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
            Dim e As Vector3 = BoxExtent(New Vector3(mWidth / 2, mHeight / 2, mDepth / 2), r)
            min = position - e : max = position + e
        End Sub

        Friend Overrides Function UnitInertia() As Matrix3x3
            Return BoxInertia(mWidth, mHeight, mDepth)
        End Function
    End Class

    Public Class SphereShape
        Inherits ConvexShape
        Private ReadOnly mRadius As Single

        Public Sub New(radius As Single)
            mRadius = radius
        End Sub

        Friend Overrides Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
            Dim e As New Vector3(mRadius, mRadius, mRadius)
            min = position - e : max = position + e
        End Sub

        Friend Overrides Function UnitInertia() As Matrix3x3
            Dim i As Single = 0.4F * mRadius * mRadius
            Return New Matrix3x3(i, 0, 0, 0, i, 0, 0, 0, i)
        End Function
    End Class

    ''' <summary>Segment of the given length along local Y, swept by radius.</summary>
    Public Class CapsuleShape
        Inherits ConvexShape
        Private ReadOnly mLength As Single, mRadius As Single

        Public Sub New(length As Single, radius As Single)
            mLength = length : mRadius = radius
        End Sub

        Friend Overrides Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
            Dim e As Vector3 = AxisExtent(r.Up, mLength / 2, mRadius, True)
            min = position - e : max = position + e
        End Sub

        Friend Overrides Function UnitInertia() As Matrix3x3
            ' Approximated by the cylinder of the capsule's full height.
            Return CylinderInertia(mLength + 2 * mRadius, mRadius)
        End Function
    End Class

    ''' <summary>Cylinder along local Y.</summary>
    Public Class CylinderShape
        Inherits ConvexShape
        Private ReadOnly mHeight As Single, mRadius As Single

        Public Sub New(height As Single, radius As Single)
            mHeight = height : mRadius = radius
        End Sub

        Friend Overrides Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
            Dim e As Vector3 = AxisExtent(r.Up, mHeight / 2, mRadius, False)
            min = position - e : max = position + e
        End Sub

        Friend Overrides Function UnitInertia() As Matrix3x3
            Return CylinderInertia(mHeight, mRadius)
        End Function
    End Class

    ''' <summary>The points, recentred on their mean, which the constructor returns as center.</summary>
    Public Class ConvexHullShape
        Inherits ConvexShape
        Private ReadOnly mPoints As Vector3()

        Public Sub New(vertices As IList(Of Vector3), ByRef center As Vector3)
            Dim sum As Vector3 = Vector3.Zero
            For Each p As Vector3 In vertices
                sum += p
            Next
            center = If(vertices.Count > 0, sum / vertices.Count, Vector3.Zero)
            ReDim mPoints(vertices.Count - 1)
            For i As Integer = 0 To vertices.Count - 1
                mPoints(i) = vertices(i) - center
            Next
        End Sub

        Friend Overrides Sub GetBounds(position As Vector3, r As Matrix3x3, ByRef min As Vector3, ByRef max As Vector3)
            min = position : max = position
            For i As Integer = 0 To mPoints.Length - 1
                Dim p As Vector3 = Matrix3x3.Transform(mPoints(i), r) + position
                If i = 0 Then min = p : max = p
                min = Vector3.Min(min, p) : max = Vector3.Max(max, p)
            Next
        End Sub

        Friend Overrides Function UnitInertia() As Matrix3x3
            ' Inertia of the points' bounding box.
            Dim min As Vector3, max As Vector3
            GetBounds(Vector3.Zero, Matrix3x3.Identity, min, max)
            Dim s As Vector3 = max - min
            Return BoxInertia(s.X, s.Y, s.Z)
        End Function
    End Class

End Namespace
