' Culls boxes and spheres against a camera's view frustum. Build reads the camera's combined
' view-projection matrix and extracts six normalised planes into mFrustumPlanes, and every
' instance visibility test reads those planes, so Build must run after the camera's matrix changes
' and before that frame's queries. The shared Build_From_Cone produces the same six planes for any
' look-at cone into a caller array, which the shared Sphere_Visible overload can test. Overloads
' with a ByRef eCachePlane remember the plane that last rejected an object and try it first next
' call.
Imports ValdeNor.TZGlobal.Maths
Imports System.Runtime.CompilerServices

Namespace Scene
Public Class TZFrustum
    ''' <summary>
    ''' After Build the normals point inward, so a point with a positive plane value lies on the
    ''' inside of that plane; index order is left, right, top, bottom, near, far.
    ''' </summary>
    Friend mFrustumPlanes(5) As Plane
    Dim view As Matrix
    Private mInc_F As Integer
    Private mCamera As Component.TZCamera
    ''' <summary>
    ''' Only a reference is kept; the planes follow the camera only once Build reads its mVIEWPROJ
    ''' again.
    ''' </summary>
    Public Sub New(ByVal Camera As Component.TZCamera)
        mCamera = Camera
    End Sub

#Region "Build"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Build()
        ' Each plane combines the fourth column of the matrix with one of the first three, because
        ' a clip-space point is inside when -w <= x <= w, -w <= y <= w and 0 <= z <= w; plane 0,
        ' for example, encodes w + x >= 0.
        view = mCamera.mVIEWPROJ

        mFrustumPlanes(0).A = view.M14 + view.M11
        mFrustumPlanes(0).B = view.M24 + view.M21
        mFrustumPlanes(0).C = view.M34 + view.M31
        mFrustumPlanes(0).D = view.M44 + view.M41

        mFrustumPlanes(1).A = view.M14 - view.M11
        mFrustumPlanes(1).B = view.M24 - view.M21
        mFrustumPlanes(1).C = view.M34 - view.M31
        mFrustumPlanes(1).D = view.M44 - view.M41

        mFrustumPlanes(2).A = view.M14 - view.M12
        mFrustumPlanes(2).B = view.M24 - view.M22
        mFrustumPlanes(2).C = view.M34 - view.M32
        mFrustumPlanes(2).D = view.M44 - view.M42

        mFrustumPlanes(3).A = view.M14 + view.M12
        mFrustumPlanes(3).B = view.M24 + view.M22
        mFrustumPlanes(3).C = view.M34 + view.M32
        mFrustumPlanes(3).D = view.M44 + view.M42

        ' Depth runs from 0 at near to w at far, so the third column alone gives z >= 0.
        mFrustumPlanes(4).A = view.M13
        mFrustumPlanes(4).B = view.M23
        mFrustumPlanes(4).C = view.M33
        mFrustumPlanes(4).D = view.M43

        mFrustumPlanes(5).A = view.M14 - view.M13
        mFrustumPlanes(5).B = view.M24 - view.M23
        mFrustumPlanes(5).C = view.M34 - view.M33
        mFrustumPlanes(5).D = view.M44 - view.M43

        ' Normalising makes plane values distances in world units, which the sphere tests need
        ' when comparing against Radius.
        For mInc_F = 0 To 5
            Me.mFrustumPlanes(mInc_F).Normalize()
        Next


    End Sub
    ''' <summary>
    ''' Same extraction as Build, applied to a cone given by position, direction and perspective
    ''' values rather than the camera; ConePlanes must already hold at least six elements, which are
    ''' overwritten in place.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Shared Sub Build_From_Cone(ByVal Position As Vector3, ByVal Direction As Vector3, ByVal Fov As Single, ByVal Aspect As Single, ByVal Near As Single, ByVal Far As Single, ByRef ConePlanes() As Plane)
        Dim Cone_Projection As Matrix
        ' Vector3.Up is the up vector, so a zero Direction or one parallel to Up leaves the view
        ' basis undefined; view times projection in this order matches the column layout the
        ' extraction reads.
        Cone_Projection = Matrix.LookAtLH(Position, Position + Direction, Vector3.Up()) * Matrix.PerspectiveFovLH(Fov, Aspect, Near, Far)

        ConePlanes(0).A = Cone_Projection.M14 + Cone_Projection.M11
        ConePlanes(0).B = Cone_Projection.M24 + Cone_Projection.M21
        ConePlanes(0).C = Cone_Projection.M34 + Cone_Projection.M31
        ConePlanes(0).D = Cone_Projection.M44 + Cone_Projection.M41

        ConePlanes(1).A = Cone_Projection.M14 - Cone_Projection.M11
        ConePlanes(1).B = Cone_Projection.M24 - Cone_Projection.M21
        ConePlanes(1).C = Cone_Projection.M34 - Cone_Projection.M31
        ConePlanes(1).D = Cone_Projection.M44 - Cone_Projection.M41

        ConePlanes(2).A = Cone_Projection.M14 - Cone_Projection.M12
        ConePlanes(2).B = Cone_Projection.M24 - Cone_Projection.M22
        ConePlanes(2).C = Cone_Projection.M34 - Cone_Projection.M32
        ConePlanes(2).D = Cone_Projection.M44 - Cone_Projection.M42

        ConePlanes(3).A = Cone_Projection.M14 + Cone_Projection.M12
        ConePlanes(3).B = Cone_Projection.M24 + Cone_Projection.M22
        ConePlanes(3).C = Cone_Projection.M34 + Cone_Projection.M32
        ConePlanes(3).D = Cone_Projection.M44 + Cone_Projection.M42

        ConePlanes(4).A = Cone_Projection.M13
        ConePlanes(4).B = Cone_Projection.M23
        ConePlanes(4).C = Cone_Projection.M33
        ConePlanes(4).D = Cone_Projection.M43

        ConePlanes(5).A = Cone_Projection.M14 - Cone_Projection.M13
        ConePlanes(5).B = Cone_Projection.M24 - Cone_Projection.M23
        ConePlanes(5).C = Cone_Projection.M34 - Cone_Projection.M33
        ConePlanes(5).D = Cone_Projection.M44 - Cone_Projection.M43
        Dim Inc As Integer
        For Inc = 0 To 5
            ConePlanes(Inc).Normalize()
        Next

    End Sub

#End Region

#Region "Visible"

    ''' <summary>
    ''' Returns 0 when outside, 2 when fully inside, 1 otherwise. All eight corners are scored per
    ''' plane; if none is above zero the box is rejected at once, and a plane with all eight above
    ''' zero counts toward containment. A corner exactly on a plane counts as outside it. Rejection
    ''' needs a single plane to exclude every corner, so a box beyond a frustum edge can still
    ''' return 1.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Function Box_Visible(ByVal Minimum As Vector3, ByVal Maximum As Vector3) As Integer
        Dim Inside As Integer
        Dim InBoxCount As Integer
        For P As Integer = 0 To 5
            InBoxCount = 0


            If (mFrustumPlanes(P).A * Minimum.X + mFrustumPlanes(P).B * Minimum.Y + mFrustumPlanes(P).C * Minimum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Maximum.X + mFrustumPlanes(P).B * Minimum.Y + mFrustumPlanes(P).C * Minimum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Minimum.X + mFrustumPlanes(P).B * Maximum.Y + mFrustumPlanes(P).C * Minimum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Maximum.X + mFrustumPlanes(P).B * Maximum.Y + mFrustumPlanes(P).C * Minimum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Minimum.X + mFrustumPlanes(P).B * Minimum.Y + mFrustumPlanes(P).C * Maximum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Maximum.X + mFrustumPlanes(P).B * Minimum.Y + mFrustumPlanes(P).C * Maximum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Minimum.X + mFrustumPlanes(P).B * Maximum.Y + mFrustumPlanes(P).C * Maximum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1
            If (mFrustumPlanes(P).A * Maximum.X + mFrustumPlanes(P).B * Maximum.Y + mFrustumPlanes(P).C * Maximum.Z + mFrustumPlanes(P).D > 0) Then InBoxCount += 1

            If (InBoxCount = 0) Then
                Return 0
            ElseIf (InBoxCount = 8) Then
                Inside += 1
            End If
        Next
        If (Inside = 6) Then
            Return 2
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' The sizes are added to the origin, e.g. X = 1 and Width = 3 give an x range of 1 to 4.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Function Box_Visible(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Width As Single, ByVal Height As Single, ByVal Depth As Single) As Integer
        Dim MinV As New Vector3(X, Y, Z)
        Dim MaxV As New Vector3(X + Width, Y + Height, Z + Depth)
        Return Box_Visible(MinV, MaxV)
    End Function

    ''' <summary>
    ''' The cached plane is tried first, since an object culled last time is often culled by the
    ''' same plane, and is then skipped in the loop. On rejection Cache records the rejecting plane;
    ''' on success it resets to None. Radius 2 at distance -2 is culled, at -1.9 kept.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function Sphere_Visible(ByVal Position As Vector3, ByVal Radius As Single, ByRef Cache As eCachePlane) As Boolean
        If Cache <> eCachePlane.None AndAlso mFrustumPlanes(Cache).Dot(Position) <= -Radius Then Return False
        For P As Integer = 0 To 5
            If P = Cache Then Continue For
            If (mFrustumPlanes(P).Dot(Position) <= -Radius) Then
                Cache = P
                Return False
            End If
        Next
        Cache = eCachePlane.None
        Return True
    End Function
    ''' <summary>
    ''' Also reports containment: TotalyVisible becomes True only when the centre is at least Radius
    ''' inside every plane. The loop visits all six planes, the cached one included.
    ''' </summary>
    Friend Function Sphere_Visible(ByVal Position As Vector3, ByVal Radius As Single, ByRef Cache As eCachePlane, ByRef TotalyVisible As Boolean) As Boolean
        TotalyVisible = False
        If (Cache <> eCachePlane.None AndAlso mFrustumPlanes(Cache).Dot(Position) <= -Radius) Then Return False
        Dim Inside As Integer = 0
        For P As Integer = 0 To 5


            If (mFrustumPlanes(P).Dot(Position) <= -Radius) Then
                Cache = P
                Return False
            End If
            ' With radius 2, distance 2.5 counts as inside, while 1.5 means the sphere straddles
            ' this plane and keeps TotalyVisible False.
            If (mFrustumPlanes(P).Dot(Position) >= Radius) Then
                Inside += 1
            End If
        Next
        Cache = eCachePlane.None
        If (Inside = 6) Then
            TotalyVisible = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first plane that puts the whole sphere on its negative side; a sphere crossing
    ''' two planes beyond a frustum corner still passes.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Function Sphere_Visible(ByVal Position As Vector3, ByVal Radius As Single) As Boolean
        For P As Integer = 0 To 5
            If (mFrustumPlanes(P).Dot(Position) <= -Radius) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Works on any six-plane array, such as one filled by Build_From_Cone.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Shared Function Sphere_Visible(ByVal Position As Vector3, ByVal Radius As Single, ByVal FrustumPlane() As Plane) As Boolean
        For P As Integer = 0 To 5
            If (FrustumPlane(P).Dot(Position) <= -Radius) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Positive-vertex test: per plane it picks the corner farthest along the normal, Maximum on an
    ''' axis with a positive component and Minimum otherwise; if even that corner is behind the
    ''' plane the box is outside. Normal (1, -1, 0) with a box from 0 to 2 picks (2, 0, 0), scoring
    ''' 2 + D. A value of exactly 0 still counts as visible.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Function Box_Visible_Bool(ByVal Minimum As Vector3, ByVal Maximum As Vector3) As Boolean
        Dim P_hab As Vector3 = Nothing
        Dim V_hab As Vector3 = Nothing

        For I As Integer = 0 To 5



            V_hab = New Vector3(mFrustumPlanes(I).A, mFrustumPlanes(I).B, mFrustumPlanes(I).C)
            If (mFrustumPlanes(I).A <= 0) Then
                P_hab.X = Minimum.X
            Else
                P_hab.X = Maximum.X
            End If
            If (mFrustumPlanes(I).B <= 0) Then
                P_hab.Y = Minimum.Y
            Else
                P_hab.Y = Maximum.Y
            End If
            If (mFrustumPlanes(I).C <= 0) Then
                P_hab.Z = Minimum.Z
            Else
                P_hab.Z = Maximum.Z
            End If
            If (Vector3.Dot(V_hab, P_hab) + mFrustumPlanes(I).D < 0) Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Same positive-vertex test reading the plane's Normal and D, with caching as in the cached
    ''' Sphere_Visible: the cached plane goes first and is skipped in the loop.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Function Box_Visible_Bool(ByVal Minimum As Vector3, ByVal Maximum As Vector3, ByRef Cache As eCachePlane) As Boolean
        ' P_hab is shared by the cached check and the loop; each plane sets all three components
        ' before use.
        Dim P_hab As Vector3 = Nothing
        If (Cache <> eCachePlane.None) Then

            With mFrustumPlanes(Cache)
                If (.Normal.X <= 0) Then
                    P_hab.X = Minimum.X
                Else
                    P_hab.X = Maximum.X
                End If
                If (.Normal.Y <= 0) Then
                    P_hab.Y = Minimum.Y
                Else
                    P_hab.Y = Maximum.Y
                End If
                If (.Normal.Z <= 0) Then
                    P_hab.Z = Minimum.Z
                Else
                    P_hab.Z = Maximum.Z
                End If
                If (Vector3.Dot(.Normal, P_hab) + .D < 0) Then
                    Return False

                End If
            End With
        End If


        For I As Integer = 0 To 5
            If Cache = I Then Continue For

            With mFrustumPlanes(I)
                If (.Normal.X <= 0) Then
                    P_hab.X = Minimum.X
                Else
                    P_hab.X = Maximum.X
                End If
                If (.Normal.Y <= 0) Then
                    P_hab.Y = Minimum.Y
                Else
                    P_hab.Y = Maximum.Y
                End If
                If (.Normal.Z <= 0) Then
                    P_hab.Z = Minimum.Z
                Else
                    P_hab.Z = Maximum.Z
                End If
                If (Vector3.Dot(.Normal, P_hab) + .D < 0) Then
                    Cache = I
                    Return False


                End If
            End With
        Next
        Cache = eCachePlane.None
        Return True
    End Function

    ''' <summary>
    ''' The corners are reduced to MinV and MaxV by Calculate_OBB_to_AABB, and the positive-vertex
    ''' test runs on that axis-aligned box, so the result is True whenever the enclosing box is
    ''' visible.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Function Box_Visible_Bool(ByVal Corner() As Vector3) As Boolean
        Dim P_hab As Vector3 = Nothing
        Dim V_hab As Vector3 = Nothing
        Dim MinV As Vector3
        Dim MaxV As Vector3
        TZGlobal.Maths.Calculate_OBB_to_AABB(Corner, MinV, MaxV)
        For I As Integer = 0 To 5



            V_hab = New Vector3(mFrustumPlanes(I).A, mFrustumPlanes(I).B, mFrustumPlanes(I).C)
            If (mFrustumPlanes(I).A <= 0) Then
                P_hab.X = MinV.X
            Else
                P_hab.X = MaxV.X
            End If
            If (mFrustumPlanes(I).B <= 0) Then
                P_hab.Y = MinV.Y
            Else
                P_hab.Y = MaxV.Y
            End If
            If (mFrustumPlanes(I).C <= 0) Then
                P_hab.Z = MinV.Z
            Else
                P_hab.Z = MaxV.Z
            End If
            If (Vector3.Dot(V_hab, P_hab) + mFrustumPlanes(I).D < 0) Then
                Return False
            End If

        Next
        Return True
    End Function

#End Region

End Class
End Namespace
