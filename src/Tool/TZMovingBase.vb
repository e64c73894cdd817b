' Provides two thread-aware containers: a list that spreads added items over per-thread buckets,
' and a singleton that tracks spheres and cones and marks which of them a moving sphere has
' touched. Detector callers register a shape with Add or Add_Cone and keep the returned integer
' id. They move it with Update or Update_Cone, run Checker for each moving sphere, then poll
' Collided and call Reset to re-arm the flag. Newly added or moved shapes start flagged as
' collided, so a Reset is needed before Checker can report a fresh hit. All dictionary access in
' the detector goes through mLockThread, which the Read and Write helpers take again from inside
' Checker's own lock.
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports SlimDX
Imports ValdeNor.Manager
Imports ValdeNor.Providers
Imports ValdeNor.Scene
Imports ValdeNor.Scene.Camera
Imports ValdeNor.Scene.Light
Imports ValdeNor.Scene.Terrain

Namespace Tool

    ''' <summary>
    ''' Collects items from many threads into separate buckets with one lock each, so adds landing
    ''' in different buckets do not contend. Item and Count view the buckets as one list in bucket
    ''' order.
    ''' </summary>
    Friend Class TZArraySafe(Of T)
        Private mDatas As Struct_Data()
        Private mCurrentID As Integer = -1
        ''' <summary>
        ''' Number of buckets. A thread's bucket is its managed thread id modulo this value, so it
        ''' must be at least one.
        ''' </summary>
        Private mThreadCount As Integer

        Public Sub New(ByVal Size As Integer, ByVal Thread As Integer)
            mThreadCount = Thread
            ReDim mDatas(Thread - 1)
            For n = 0 To Thread - 1
                With mDatas(n)
                    ' ReDim with upper bound Size gives Size + 1 slots, e.g. Size 100 allocates
                    ' 101.
                    ReDim .mList(Size)
                    .mItemCount = 0
                    .mLock = New Object
                End With
            Next
        End Sub
        ''' <summary>
        ''' Appends to the calling thread's bucket. Threads whose ids leave the same remainder share
        ''' a bucket, and the bucket lock serializes them.
        ''' </summary>
        Public Sub Add_Threaded(ByVal item As T)
            Dim cID As Integer = Get_ID_Thread()
            With mDatas(cID)
                SyncLock .mLock
                    If .mItemCount = .mList.Count Then
                        ' A full bucket grows to mItemCount + 11 slots, e.g. 101 items make room
                        ' for 112. Preserve keeps the existing items.
                        ReDim Preserve .mList(.mItemCount + 10)
                    End If
                    .mList(.mItemCount) = item
                    .mItemCount += 1
                End SyncLock
            End With
        End Sub

        Private Function Get_ID_Thread() As Integer
            Return Thread.CurrentThread.ManagedThreadId Mod mThreadCount
        End Function

        ''' <summary>
        ''' Only resets the counts. The arrays keep their size and old references, and later adds
        ''' overwrite them.
        ''' </summary>
        Public Sub Clear()
            For n As Integer = 0 To mThreadCount - 1
                mDatas(n).mItemCount = 0
            Next
        End Sub

        ''' <summary>
        ''' Maps a flat index across the buckets in order. Example: with bucket counts 3 and 2 and
        ''' Index 4, the total is 3 after bucket 0 and 5 after bucket 1, so 4 falls in bucket 1 at
        ''' local index 4 - 3 = 1. An index at or beyond Count leaves the loop and returns the
        ''' default value of T.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As T
            Dim Total As Integer
            For n As Integer = 0 To mThreadCount - 1
                Total += mDatas(n).mItemCount
                If Index < Total Then
                    If n > 0 Then
                        For X As Integer = 0 To n - 1
                            Index -= mDatas(X).mItemCount
                        Next
                    End If
                    Return mDatas(n).mList(Index)
                End If
            Next
        End Function

        ''' <summary>
        ''' Sums the bucket counts into the property's implicit return value, which starts at zero.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                For n As Integer = 0 To mThreadCount - 1
                    Count += mDatas(n).mItemCount
                Next
            End Get
        End Property

        Private Structure Struct_Data
            Public mList As T()
            Public mItemCount As Integer
            Public mLock As Object
        End Structure
    End Class

    ''' <summary>
    ''' Singleton registry of detection shapes, spheres and view cones, each keyed by its own
    ''' increasing id.
    ''' </summary>
    Friend Class TZMovingDetector
        Implements IDisposable

        'Singleton
        Private Shared _Instance As TZMovingDetector
        ''' <summary>
        ''' Guards creation of the singleton in Instance and is separate from mLockThread.
        ''' </summary>
        Private Shared ReadOnly mylock As New Object

        Private Manager As TZManager

        Private mLockThread As New Object
        ''' <summary>
        ''' Points and cones keyed by id. mPointCount and mConeCount must match the entry counts,
        ''' because Checker walks positions 0 to count - 1 through the key enumeration.
        ''' </summary>
        Private mPoints As New Dictionary(Of Integer, Struct_Point)
        Private mPointCount As Integer
        Private mCones As New Dictionary(Of Integer, Struct_Cone)
        Private mConeCount As Integer

        ''' <summary>
        ''' Last id handed out. Starting at -1 makes the first id 0, ids are not reused after
        ''' removal, and -1 stays free as the value that Collided, Update, Reset and Remove treat as
        ''' no shape.
        ''' </summary>
        Private mGuidPoints As Integer = -1
        Private mGuidCones As Integer = -1

        Public Shared Function Instance() As TZMovingDetector
            SyncLock mylock
                If _Instance Is Nothing Then
                    _Instance = New TZMovingDetector()
                End If
                Return _Instance
            End SyncLock
        End Function
        Public Shared Function IsInstanced() As Boolean
            If _Instance Is Nothing Then Return False Else Return True
        End Function

        Private Sub New()
            Me.Manager = TZManager.Instance()
        End Sub

        ''' <summary>
        ''' Registers a sphere and returns its id. The Struct_Point constructor sets IsCollided, so
        ''' Collided reports True for the new point until the first Reset.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Add(ByVal Position As Vector3, ByVal Radius As Single, ByVal Enable As Boolean) As Integer
            Dim nPoint As New Struct_Point(Position, Radius) With {.IsEnable = Enable}
            Dim gID As Integer = -1
            SyncLock mLockThread
                mGuidPoints += 1
                gID = mGuidPoints
                mPoints.Add(mGuidPoints, nPoint)
                mPointCount += 1
            End SyncLock
            Return gID
        End Function

        ''' <summary>
        ''' Registers a cone the same way. Its constructor builds the planes that Checker tests
        ''' against.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Add_Cone(ByVal Position As Vector3, ByVal Direction As Vector3, ByVal Fov As Single, ByVal Range As Single, ByVal Enable As Boolean) As Integer
            Dim nCones As New Struct_Cone(Position, Direction, Fov, Range) With {.IsEnable = Enable}
            Dim gID As Integer = -1
            SyncLock mLockThread
                mGuidCones += 1
                gID = mGuidCones
                mCones.Add(mGuidCones, nCones)
                mConeCount += 1
            End SyncLock
            Return gID
        End Function


        ''' <summary>
        ''' Returns the stored flag for a point or cone id, False for -1, and True for any other
        ''' detector type. An id that is not registered makes the dictionary lookup throw
        ''' KeyNotFoundException.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Function Collided(ByVal Guid As Integer, ByVal CollideType As eMovingDetectorType) As Boolean
            If Guid = -1 Then Return False
            Select Case CollideType
                Case eMovingDetectorType.Point
                    Return Read(Guid).IsCollided
                Case eMovingDetectorType.Cone
                    Return ReadCone(Guid).IsCollided

            End Select
            Return True
        End Function

        ''' <summary>
        ''' When set, Update and Update_Cone rewrite the entry even if its geometry is unchanged.
        ''' </summary>
        Public Property Update_Force As Boolean = False
        ''' <summary>
        ''' Stores new values only when position or radius differ or Update_Force is on, so a change
        ''' of Enable alone is not stored. A stored move also sets IsCollided, so a moved point
        ''' needs Reset before Checker can flag it again.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Update(ByVal Guid As Integer, ByVal Position As Vector3, ByVal Radius As Single, ByVal Enable As Boolean)
            If Guid = -1 Then Return
            Dim mTemp As Struct_Point = Read(Guid)
            If Update_Force Or mTemp.Position <> Position Or mTemp.Radius <> Radius Then
                mTemp.Position = Position
                mTemp.Radius = Radius
                mTemp.IsCollided = True
                mTemp.IsEnable = Enable
                Write(Guid, mTemp)
            End If
        End Sub

        ''' <summary>
        ''' Follows the same rule as Update for cones. When stored, the planes are rebuilt from the
        ''' new position, direction, doubled Fov and Range, so Checker tests the moved cone.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Update_Cone(ByVal Guid As Integer, ByVal Position As Vector3, ByVal Direction As Vector3, ByVal Fov As Single, ByVal Range As Single, ByVal Enable As Boolean)
            If Guid = -1 Then Return
            Dim mTemp As Struct_Cone = ReadCone(Guid)
            If Update_Force Or mTemp.Position <> Position Or mTemp.Direction <> Direction Or mTemp.Fov <> Fov Or mTemp.Range <> Range Then
                mTemp.Position = Position
                mTemp.Direction = Direction
                mTemp.Fov = Fov
                mTemp.Range = Range
                mTemp.IsCollided = True
                mTemp.IsEnable = Enable
                TZFrustum.Build_From_Cone(Position, Direction, Fov * 2, 1.0F, 0.1F, Range, mTemp.ConePlane)
                WriteCone(Guid, mTemp)
            End If
        End Sub

        ''' <summary>
        ''' Clears the collided flag, re-arming the shape so the next Checker pass can set it again.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Reset(ByVal Guid As Integer, ByVal MovingType As eMovingDetectorType)
            If Guid = -1 Then Return
            Select Case MovingType
                Case eMovingDetectorType.Point
                    Dim mTemp As Struct_Point = Read(Guid)
                    mTemp.IsCollided = False
                    Write(Guid, mTemp)
                    Return
                Case eMovingDetectorType.Cone
                    Dim mTemp As Struct_Cone = ReadCone(Guid)
                    mTemp.IsCollided = False
                    WriteCone(Guid, mTemp)
                    Return
            End Select
        End Sub

        ''' <summary>
        ''' Removes by id. The matching count drops by one on each call with a point or cone type.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Remove(ByVal Guid As Integer, ByVal MovingType As eMovingDetectorType)
            If Guid = -1 Then Return
            SyncLock mLockThread
                Select Case MovingType
                    Case eMovingDetectorType.Point
                        mPoints.Remove(Guid)
                        mPointCount -= 1
                        Return
                    Case eMovingDetectorType.Cone
                        mCones.Remove(Guid)
                        mConeCount -= 1
                        Return
                End Select
            End SyncLock
        End Sub
        ''' <summary>
        ''' Removes a cone without a type argument. The count drops only when the id was present,
        ''' and -1, never used as a key, removes nothing.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub RemoveCone(ByVal Guid As Integer)
            SyncLock mLockThread
                If mCones.Remove(Guid) Then mConeCount -= 1
            End SyncLock
        End Sub


        ''' <summary>
        ''' True while at least one point or cone is counted.
        ''' </summary>
        Public ReadOnly Property HaveLights As Boolean
            Get
                If mPointCount = 0 And mConeCount = 0 Then : Return False
                Else : Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Tests one moving sphere against each enabled point and cone whose flag is still clear,
        ''' and sets the flag on a hit. Flagged entries stay flagged until Reset.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Public Sub Checker(ByVal Position As Vector3, ByVal Radius As Single)
            Dim mTemp As Struct_Point
            Dim mCTemp As Struct_Cone

            ' Monitor locks can be re-entered, so ReadKey and WriteKey can take mLockThread again
            ' on this same thread.
            SyncLock mLockThread
                Dim mCCount As Integer = mPointCount - 1
                ' Id is a position in the key enumeration, not a shape id. The entry is written
                ' back even when there is no hit.
                For Id As Integer = 0 To mCCount
                    mTemp = ReadKey(Id)
                    If mTemp.IsEnable = False Then Continue For
                    If mTemp.IsCollided Then Continue For 'Already collided
                    If IsCollide(mTemp.Position, mTemp.Radius, Position, Radius) Then
                        mTemp.IsCollided = True
                    End If
                    WriteKey(Id, mTemp)
                Next
            End SyncLock

            ' The cone pass holds the lock across the whole pass, like the point pass.
            SyncLock mLockThread
                ' A cone hit means the moving sphere passes TZFrustum.Sphere_Visible against the
                ' planes stored in the entry.
                For Id As Integer = 0 To mConeCount - 1
                    mCTemp = ReadConeKey(Id)
                    If mCTemp.IsEnable = False Then Continue For
                    If mCTemp.IsCollided Then Continue For 'Already collided
                    If TZFrustum.Sphere_Visible(Position, Radius, mCTemp.ConePlane) Then
                        mCTemp.IsCollided = True
                    End If
                    WriteConeKey(Id, mCTemp)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Lookups by id throw KeyNotFoundException for an unknown id. The returned structure is a
        ''' copy, so changes take effect only after a Write.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function Read(ByVal Guid As Integer) As Struct_Point
            SyncLock mLockThread
                Return mPoints(Guid)
            End SyncLock
        End Function
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function ReadCone(ByVal Guid As Integer) As Struct_Cone
            SyncLock mLockThread
                Return mCones(Guid)
            End SyncLock
        End Function
        ''' <summary>
        ''' Positional access: takes the key at position Id in the dictionary's key enumeration
        ''' order and reads that entry.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function ReadKey(ByVal Id As Integer) As Struct_Point
            SyncLock mLockThread
                Return mPoints(mPoints.Keys(Id))
            End SyncLock
        End Function
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function ReadConeKey(ByVal Id As Integer) As Struct_Cone
            SyncLock mLockThread
                Return mCones(mCones.Keys(Id))
            End SyncLock
        End Function

        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub Write(ByVal Guid As Integer, ByVal Value As Struct_Point)
            SyncLock mLockThread
                mPoints(Guid) = Value
            End SyncLock
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub WriteCone(ByVal Guid As Integer, ByVal Value As Struct_Cone)
            SyncLock mLockThread
                mCones(Guid) = Value
            End SyncLock
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub WriteKey(ByVal ID As Integer, ByVal Value As Struct_Point)
            SyncLock mLockThread
                mPoints(mPoints.Keys(ID)) = Value
            End SyncLock
        End Sub
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Sub WriteConeKey(ByVal ID As Integer, ByVal Value As Struct_Cone)
            SyncLock mLockThread
                mCones(mCones.Keys(ID)) = Value
            End SyncLock
        End Sub


        ''' <summary>
        ''' Spheres overlap when the distance between centres is below the sum of the radii, and
        ''' touching does not count. For example, distance 5 with radii 2 and 3 gives 5 &lt; 5,
        ''' which is False.
        ''' </summary>
        <MethodImpl(MethodImplOptions.AggressiveInlining)>
        Private Function IsCollide(ByVal Position1 As Vector3, ByVal Radius1 As Single, ByVal Position2 As Vector3, ByVal Radius2 As Single) As Boolean
            Return Vector3.Distance(Position1, Position2) < Radius1 + Radius2
        End Function

        Private disposedValue As Boolean
        ''' <summary>
        ''' Empties both registries, resets the counts and clears the singleton, so the next
        ''' Instance call builds a new detector.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    mPoints.Clear()
                    mPoints = Nothing
                    mPointCount = 0
                    mCones.Clear()
                    mCones = Nothing
                    mConeCount = 0
                End If

                Me.disposedValue = True
                _Instance = Nothing
            End If
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(disposing:=True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' A sphere entry. The constructor sets both IsCollided and IsEnable to True.
        ''' </summary>
        Private Structure Struct_Point
            Public Position As Vector3
            Public Radius As Single
            Public IsCollided As Boolean
            Public IsEnable As Boolean

            Public Sub New(ByVal Position As Vector3, ByVal Radius As Single)
                Me.Position = Position
                Me.Radius = Radius
                Me.IsCollided = True
                Me.IsEnable = True
            End Sub
        End Structure
        ''' <summary>
        ''' A cone entry. ConePlane is an array, so copies of the structure share it with the stored
        ''' entry.
        ''' </summary>
        Private Structure Struct_Cone
            Public ConePlane() As Plane
            Public IsCollided As Boolean
            Public Position As Vector3
            Public Direction As Vector3
            Public Fov As Single
            Public Range As Single
            Public IsEnable As Boolean

            <MethodImpl(MethodImplOptions.AggressiveInlining)>
            Public Sub New(ByVal Position As Vector3, ByVal Direction As Vector3, ByVal Fov As Single, ByVal Range As Single)
                ' Allocates six planes (upper bound 5) for TZFrustum.Build_From_Cone, which
                ' receives twice the given Fov along with Range.
                ReDim ConePlane(5)
                Me.Position = Position
                Me.Direction = Direction
                Me.Fov = Fov
                Me.Range = Range
                Me.IsCollided = True
                Me.IsEnable = True
                TZFrustum.Build_From_Cone(Position, Direction, Fov * 2, 1.0F, 0.1F, Range, ConePlane)
            End Sub

        End Structure

    End Class

End Namespace
