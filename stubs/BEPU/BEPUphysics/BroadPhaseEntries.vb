' Stand-in for BEPUphysics' broad-phase entries: an entry is its bounding box (a static mesh is
' its triangles). Ray casts test the box (the mesh's triangles); overlaps are box against box
' (mesh triangle boxes). Collision events are raised by Space.Update.
Imports BEPUutilities
Imports BEPUphysics.BroadPhaseEntries
Imports BEPUphysics.BroadPhaseEntries.Events
Imports BEPUphysics.CollisionRuleManagement
Imports BEPUphysics.CollisionShapes.ConvexShapes
Imports BEPUphysics.CollisionTests
Imports BEPUphysics.NarrowPhaseSystems.Pairs

Namespace BEPUphysics.BroadPhaseEntries

    Public MustInherit Class BroadPhaseEntry
        Public Property Tag As Object
        Public ReadOnly Property CollisionRules As New CollisionRules
        Friend mSpace As Space

        Friend MustOverride Sub GetBounds(ByRef min As Vector3, ByRef max As Vector3)

        ''' <summary>
        ''' True when this entry touches the box otherMin..otherMax; min/max then hold the part
        ''' of this entry that touches it (the whole box, or the touching triangle's box).
        ''' </summary>
        Friend Overridable Function FindBox(otherMin As Vector3, otherMax As Vector3, ByRef min As Vector3, ByRef max As Vector3) As Boolean
            GetBounds(min, max)
            Return BoxesTouch(min, max, otherMin, otherMax)
        End Function

        ''' <summary>First hit within maximumLength (in multiples of the ray direction's length).</summary>
        Public Overridable Function RayCast(ray As Ray, maximumLength As Single, ByRef rayHit As RayHit) As Boolean
            Dim min As Vector3, max As Vector3
            GetBounds(min, max)
            Return RayBox(ray, min, max, maximumLength, rayHit)
        End Function

        Friend Shared Function BoxesTouch(aMin As Vector3, aMax As Vector3, bMin As Vector3, bMax As Vector3) As Boolean
            Return aMin.X <= bMax.X AndAlso bMin.X <= aMax.X AndAlso aMin.Y <= bMax.Y AndAlso bMin.Y <= aMax.Y AndAlso aMin.Z <= bMax.Z AndAlso bMin.Z <= aMax.Z
        End Function

        ''' <summary>Slab test. A ray starting inside the box hits at T = 0, facing the ray.</summary>
        Friend Shared Function RayBox(ray As Ray, min As Vector3, max As Vector3, maximumLength As Single, ByRef hit As RayHit) As Boolean
            Dim o() As Single = {ray.Position.X, ray.Position.Y, ray.Position.Z}
            Dim d() As Single = {ray.Direction.X, ray.Direction.Y, ray.Direction.Z}
            Dim lo() As Single = {min.X, min.Y, min.Z}, hi() As Single = {max.X, max.Y, max.Z}
            Dim tMin As Single = 0, tMax As Single = maximumLength, axis As Integer = -1, sign As Single = 0
            For i As Integer = 0 To 2
                If d(i) = 0 Then
                    If o(i) < lo(i) OrElse o(i) > hi(i) Then Return False
                Else
                    Dim t1 As Single = (lo(i) - o(i)) / d(i), t2 As Single = (hi(i) - o(i)) / d(i), s As Single = -1
                    If t1 > t2 Then
                        Dim t As Single = t1 : t1 = t2 : t2 = t : s = 1
                    End If
                    If t1 > tMin Then tMin = t1 : axis = i : sign = s
                    If t2 < tMax Then tMax = t2
                    If tMin > tMax Then Return False
                End If
            Next
            hit.T = tMin
            hit.Location = ray.Position + ray.Direction * tMin
            If axis = -1 Then
                hit.Normal = -Vector3.Normalize(ray.Direction)
            Else
                Dim n() As Single = {0, 0, 0}
                n(axis) = sign
                hit.Normal = New Vector3(n(0), n(1), n(2))
            End If
            Return True
        End Function
    End Class

    Public MustInherit Class Collidable
        Inherits BroadPhaseEntry
    End Class

    Public Class StaticMesh
        Inherits Collidable
        ''' <summary>
        ''' The vertices are kept already in world space, and no WorldTransform property exists to
        ''' move the mesh later, unlike BEPUphysics' StaticMesh, whose WorldTransform can be set
        ''' after construction.
        ''' </summary>
        Private ReadOnly mVertices As Vector3()
        Private ReadOnly mIndices As Integer()
        Public Property Sidedness As TriangleSidedness

        ''' <summary>The vertices are moved by worldTransform once, here.</summary>
        Public Sub New(vertices As Vector3(), indices As Integer(), worldTransform As AffineTransform)
            ReDim mVertices(vertices.Length - 1)
            For i As Integer = 0 To vertices.Length - 1
                mVertices(i) = worldTransform.Transform(vertices(i))
            Next
            mIndices = indices
        End Sub

        Public ReadOnly Property Space As Space
            Get
                Return mSpace
            End Get
        End Property

        Private Sub Triangle(t As Integer, ByRef a As Vector3, ByRef b As Vector3, ByRef c As Vector3)
            a = mVertices(mIndices(t * 3)) : b = mVertices(mIndices(t * 3 + 1)) : c = mVertices(mIndices(t * 3 + 2))
        End Sub

        Friend Overrides Sub GetBounds(ByRef min As Vector3, ByRef max As Vector3)
            min = Vector3.Zero : max = Vector3.Zero
            For i As Integer = 0 To mVertices.Length - 1
                If i = 0 Then min = mVertices(0) : max = mVertices(0)
                min = Vector3.Min(min, mVertices(i)) : max = Vector3.Max(max, mVertices(i))
            Next
        End Sub

        Friend Overrides Function FindBox(otherMin As Vector3, otherMax As Vector3, ByRef min As Vector3, ByRef max As Vector3) As Boolean
            Dim a As Vector3, b As Vector3, c As Vector3
            For t As Integer = 0 To mIndices.Length \ 3 - 1
                Triangle(t, a, b, c)
                min = Vector3.Min(a, Vector3.Min(b, c)) : max = Vector3.Max(a, Vector3.Max(b, c))
                If BoxesTouch(min, max, otherMin, otherMax) Then Return True
            Next
            Return False
        End Function

        ''' <summary>Nearest triangle hit (Moller-Trumbore), respecting Sidedness.</summary>
        Public Overrides Function RayCast(ray As Ray, maximumLength As Single, ByRef rayHit As RayHit) As Boolean
            Dim a As Vector3, b As Vector3, c As Vector3, found As Boolean = False
            For t As Integer = 0 To mIndices.Length \ 3 - 1
                Triangle(t, a, b, c)
                Dim e1 As Vector3 = b - a, e2 As Vector3 = c - a
                Dim n As Vector3 = Vector3.Cross(e1, e2), facing As Single = Vector3.Dot(ray.Direction, n)
                If Sidedness = TriangleSidedness.Counterclockwise AndAlso facing >= 0 Then Continue For
                If Sidedness = TriangleSidedness.Clockwise AndAlso facing <= 0 Then Continue For
                Dim p As Vector3 = Vector3.Cross(ray.Direction, e2), det As Single = Vector3.Dot(e1, p)
                If det = 0 Then Continue For
                Dim s As Vector3 = ray.Position - a
                Dim u As Single = Vector3.Dot(s, p) / det
                If u < 0 OrElse u > 1 Then Continue For
                Dim q As Vector3 = Vector3.Cross(s, e1)
                Dim v As Single = Vector3.Dot(ray.Direction, q) / det
                If v < 0 OrElse u + v > 1 Then Continue For
                Dim tHit As Single = Vector3.Dot(e2, q) / det
                If tHit < 0 OrElse tHit > maximumLength OrElse (found AndAlso tHit >= rayHit.T) Then Continue For
                found = True
                rayHit.T = tHit
                rayHit.Location = ray.Position + ray.Direction * tHit
                rayHit.Normal = Vector3.Normalize(If(facing > 0, -n, n))
            Next
            Return found
        End Function
    End Class

End Namespace

Namespace BEPUphysics.BroadPhaseEntries.MobileCollidables

    ''' <summary>The collidable of an entity: the entity's shape at the entity's pose.</summary>
    Public Class EntityCollidable
        Inherits Collidable
        Public ReadOnly Property Entity As Entities.Entity
        Public ReadOnly Property Events As New ContactEventManager(Of EntityCollidable)

        Friend Sub New(entity As Entities.Entity)
            Me.Entity = entity
        End Sub

        Friend Overrides Sub GetBounds(ByRef min As Vector3, ByRef max As Vector3)
            Entity.mShape.GetBounds(Entity.Position, Matrix3x3.CreateFromQuaternion(Entity.Orientation), min, max)
        End Sub
    End Class

End Namespace

Namespace BEPUphysics.BroadPhaseEntries.Events

    Public Delegate Sub PairEventHandler(Of T)(sender As T, other As Collidable, pair As CollidablePairHandler)
    Public Delegate Sub ContactEventHandler(Of T)(sender As T, other As Collidable, pair As CollidablePairHandler, contact As ContactData)

    ''' <summary>
    ''' Per step of Space.Update: a new pair raises DetectingInitialCollision, ContactCreated and
    ''' InitialCollisionDetected; every touching step raises PairTouching and PairTouched; a pair
    ''' that stops touching raises ContactRemoved, CollisionEnding and CollisionEnded.
    ''' </summary>
    Public Class ContactEventManager(Of T)
        Public Event DetectingInitialCollision As PairEventHandler(Of T)
        Public Event InitialCollisionDetected As PairEventHandler(Of T)
        Public Event PairTouching As PairEventHandler(Of T)
        Public Event PairTouched As PairEventHandler(Of T)
        Public Event CollisionEnding As PairEventHandler(Of T)
        Public Event CollisionEnded As PairEventHandler(Of T)
        Public Event ContactCreated As ContactEventHandler(Of T)
        Public Event ContactRemoved As ContactEventHandler(Of T)

        Friend Sub Raise(kind As Integer, sender As T, other As Collidable, pair As CollidablePairHandler)
            Select Case kind
                Case 0 : RaiseEvent DetectingInitialCollision(sender, other, pair)
                Case 1 : RaiseEvent ContactCreated(sender, other, pair, pair.mContact)
                Case 2 : RaiseEvent PairTouching(sender, other, pair)
                Case 3 : RaiseEvent InitialCollisionDetected(sender, other, pair)
                Case 4 : RaiseEvent PairTouched(sender, other, pair)
                Case 5 : RaiseEvent ContactRemoved(sender, other, pair, pair.mContact)
                Case 6 : RaiseEvent CollisionEnding(sender, other, pair)
                Case 7 : RaiseEvent CollisionEnded(sender, other, pair)
            End Select
        End Sub
    End Class

End Namespace

Namespace BEPUphysics.NarrowPhaseSystems.Pairs

    ''' <summary>A touching pair of entries and its one contact.</summary>
    Public Class CollidablePairHandler
        Friend ReadOnly A As Collidable, B As Collidable
        Friend mContact As ContactData

        Friend Sub New(a As Collidable, b As Collidable)
            Me.A = a : Me.B = b
        End Sub
    End Class

End Namespace

Namespace BEPUphysics.CollisionTests

    ''' <summary>Centre of the boxes' overlap; Normal along the axis of least overlap, from the pair's first entry toward the second.</summary>
    Public Structure ContactData
        Public Position As Vector3
        Public Normal As Vector3
        Public PenetrationDepth As Single
        Public Id As Integer
    End Structure

End Namespace
