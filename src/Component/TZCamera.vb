' Implements a scene camera component that keeps an orientation quaternion plus the owning actor's
' position, and turns them into a left-handed view matrix and a perspective or orthographic
' projection. The main movement calls (Move, and Update_Position with Update_Velocity) change
' mActor.Position. Rotate and Rotate_Smoothly change m_orientation. Those calls then run
' UpdateViewMatrix, which rebuilds the view matrix and writes the camera axes and mActor.Direction
' back. Projection changes raise the mProjection_Modified flag and call Built_Proj, which rebuilds
' only while that flag is set. The engine drives the component through Updating, which loads and
' starts it and then hands it to the engine when it is the scene's main camera; Rendering draws
' its frustum edges and an icon.
Imports System.Runtime.CompilerServices
Imports SlimDX
Imports ValdeNor.TZGlobal
Imports ValdeNor.Physic
Imports ValdeNor.Physic.TZPhysic

Namespace Component
Public Class TZCamera
    Inherits TZComponent


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub New(Name As String)
        MyBase.New(Name, eComponentType.Camera)
        mManager.mLog.Write("NEW CLASS: CAMERA (" & Name & ")", eLogState.Creation)
        ' Field initializers such as DEFAULT_ROTATION_SPEED and AutoAspect have already run after
        ' MyBase.New, so the defaults read below hold their declared values.
        m_behavior = eCameraMode.First_Person
        m_accumPitchDegrees = 0.0F
        m_rotationSpeed = DEFAULT_ROTATION_SPEED
        m_fovx = DEFAULT_FOVX
        m_aspectRatio = 0.0F
        m_znear = DEFAULT_ZNEAR
        m_zfar = DEFAULT_ZFAR
        m_xAxis = New Vector3(1.0F, 0.0F, 0.0F)
        m_yAxis = New Vector3(0.0F, 1.0F, 0.0F)
        m_zAxis = New Vector3(0.0F, 0.0F, 1.0F)
        m_acceleration = New Vector3(0, 0, 0)
        m_currentVelocity = New Vector3(0.0F, 0.0F, 0.0F)
        m_velocity = New Vector3(0.0F, 0.0F, 0.0F)
        m_orientation = Quaternion.Identity()
        m_viewMatrix = Matrix.Identity
        m_projMatrix = Matrix.Identity

        ' Perspective builds m_projMatrix at once; with AutoAspect on by default it reads the
        ' engine's viewport size, so mManager.mEngine must exist when a camera is created. The
        ' literal arguments equal the default constants.
        Perspective(75.0F, 1.3333334F, 0.1F, 1000.0F)
        ' CREATE the FRUSTUM
        m_Frustum = New Scene.TZFrustum(Me)
        ' Raised again because Built_Proj has just cleared it, so the next Built_Proj call
        ' rebuilds the projection.
        mProjection_Modified = True

        ' Index that Rendering compares with the engine's active camera to tell this camera apart.
        mGuid = mManager.Index.Get_Index
    End Sub

    Public Overrides Function Clone() As TZComponent

        ' The constructor gives the copy its own mGuid and logs its creation, then the initializer
        ' overwrites the copied state. mGuid is not in the list, so the copy keeps its new index.
        ' m_Frustum is replaced by the original's. mStarted is False, so the copy goes through
        ' Starting again. mActor is shared with the original.
        Dim t As New TZCamera(Name) With
            {.mActor = mActor, .mDisplacement = mDisplacement, .mEye = mEye, .mForwards = mForwards, .mHeading = mHeading,
             .mHeight = mHeight, .mLoaded = mLoaded, .mOrthographic_Zoom = mOrthographic_Zoom, .mPitch = mPitch,
             .mPoint = mPoint, .mProjectionMode = mProjectionMode,
             .mRoll = mRoll, .mRotQuat = mRotQuat, .mStarted = False, .mVertex = mVertex, .mVIEWPROJ = mVIEWPROJ,
             .mWidth = mWidth, .m_acceleration = m_acceleration,
             .m_accumPitchDegrees = m_accumPitchDegrees, .m_aspectRatio = m_aspectRatio, .m_behavior = m_behavior,
             .m_currentVelocity = m_currentVelocity, .m_fovx = m_fovx, .m_Frustum = m_Frustum,
             .m_orientation = m_orientation, .m_projMatrix = m_projMatrix, .m_rotationSpeed = m_rotationSpeed,
             .m_velocity = m_velocity, .m_viewMatrix = m_viewMatrix, .m_xAxis = m_xAxis, .m_yAxis = m_yAxis,
             .m_zAxis = m_zAxis, .m_zfar = m_zfar, .m_znear = m_znear}

        ' Rebuilds axes and view translation from the copied orientation and the shared actor's
        ' position, and writes the direction back to that actor.
        t.UpdateViewMatrix()
        Return t
    End Function

#Region "PHYSICS"

    ''' <summary>
    ''' Read by Load: when its shape is not UNDEFINED, Load adds a physics body built from it, so it
    ''' must be set before the camera loads.
    ''' </summary>
    Private mPhysic_Shape As Struct_ShapeDescription


#Region "PROPERTY PHYSIC"

    Public Property Physic_Shape() As Struct_ShapeDescription
        Get
            Return mPhysic_Shape
        End Get
        Set(ByVal value As Struct_ShapeDescription)
            mPhysic_Shape = value
        End Set
    End Property

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Instance ReadOnly fields with initializers; VB runs these before the constructor body, which
    ''' copies them into the m_ fields.
    ''' </summary>
    Private ReadOnly DEFAULT_ROTATION_SPEED As Single = 0.3F
    Private ReadOnly DEFAULT_FOVX As Single = 75.0F
    Private ReadOnly DEFAULT_ZNEAR As Single = 0.1F
    Private ReadOnly DEFAULT_ZFAR As Single = 1000.0F

    ''' <summary>
    ''' Fixed world references: WORLD_YAXIS keeps first-person cameras level, and WORLD_XAXIS is the
    ''' pitch axis in Rotate_FirstPerson.
    ''' </summary>
    Private WORLD_XAXIS As New Vector3(1.0F, 0.0F, 0.0F)
    Private WORLD_YAXIS As New Vector3(0.0F, 1.0F, 0.0F)

    ''' <summary>
    ''' Selects the rotation and movement rules; Friend, so other engine code can read it directly.
    ''' </summary>
    Friend m_behavior As eCameraMode
    ''' <summary>
    ''' Running pitch in degrees. Rotate_FirstPerson clamps it to ±Pitch_Lock and Rotate_Flight
    ''' wraps it. LookAt and Set_Orientation reset it from the asin of the forward axis's Y
    ''' component.
    ''' </summary>
    Private m_accumPitchDegrees As Single
    Private m_rotationSpeed As Single
    Private m_fovx As Single
    Private m_aspectRatio As Single
    Private m_znear As Single
    Private m_zfar As Single
    ''' <summary>
    ''' Camera right, up and forward axes, taken from the columns of the rotation part of
    ''' m_viewMatrix.
    ''' </summary>
    Private m_xAxis As Vector3
    Private m_yAxis As Vector3
    Private m_zAxis As Vector3
    ''' <summary>
    ''' Per-axis rate in units per second squared. Update_Velocity uses it both to speed up and to
    ''' slow down, and Update_Position uses it in its displacement term.
    ''' </summary>
    Private m_acceleration As Vector3
    ''' <summary>
    ''' Current per-axis speed in the camera's local right, up and forward axes, because
    ''' Update_Position feeds it to Move(dx, dy, dz).
    ''' </summary>
    Friend m_currentVelocity As Vector3
    ''' <summary>
    ''' Per-axis speed limit: Update_Velocity clamps m_currentVelocity to ±m_velocity on each axis
    ''' that has input.
    ''' </summary>
    Private m_velocity As Vector3
    Private m_orientation As Quaternion
    Private m_viewMatrix As Matrix
    Private m_projMatrix As Matrix
    ''' <summary>
    ''' Scratch values reused by Move and the rotation methods instead of locals.
    ''' </summary>
    Private mEye As Vector3, mForwards As Vector3, mDisplacement As Vector3
    Private mHeading As Single, mPitch As Single, mRoll As Single
    Private mRotQuat As Quaternion
    Private m_Frustum As Scene.TZFrustum
    Private mProjectionMode As eCameraProjection = eCameraProjection.Perspective

    ''' <summary>
    ''' Scale on the orthographic extents: 2 doubles the visible width and height.
    ''' </summary>
    Private mOrthographic_Zoom As Single = 1

    '   Matrix
    Friend mVIEWPROJ As Matrix
    ''' <summary>
    ''' -1 until the constructor assigns an index.
    ''' </summary>
    Friend mGuid As Integer = -1

    Private mMatrixTemp As Matrix

    Private mPoint As Vector3()
    ''' <summary>
    ''' Upper bound 23, so 24 vertices: two per frustum edge for the 12 edges drawn in Rendering.
    ''' </summary>
    Private mVertex(23) As Vertices.PosColVertexSize

#End Region

#Region "FUNCTION"

#Region "LOOKAT"

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="target"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub LookAt(target As Vector3)

        '     poner la camara si es en 1ª y 3ª persona y lateral

        If m_behavior = eCameraMode.First_Person Then
            ' First-person cameras aim with world up so they stay free of roll; other modes keep
            ' the current up axis so an existing roll survives.
            LookAt(mActor.Position, target, WORLD_YAXIS)
        Else
            LookAt(mActor.Position, target, m_yAxis)
        End If
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="Eye"></param>
    ''' <param name="target"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub LookAt(Eye As Vector3, target As Vector3)
        ' Same mode rule as the one-argument overload, with an explicit eye.
        If m_behavior = eCameraMode.First_Person Then
            LookAt(Eye, target, WORLD_YAXIS)
        Else
            LookAt(Eye, target, m_yAxis)
        End If
    End Sub


#End Region

#Region "MOVE"

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="eye"></param>
    ''' <param name="target"></param>
    ''' <param name="up"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub LookAt(eye As Vector3, target As Vector3, up As Vector3)
        ' Builds a left-handed look-at matrix by hand: forward runs from eye to target, right is
        ' up × forward, and the true up is forward × right. Eye and target must differ, and the
        ' direction must not be parallel to up, or the cross products collapse to zero before
        ' normalizing.
        mActor.Position = eye

        m_zAxis = target - eye
        m_zAxis = Vector3.Normalize(m_zAxis)

        mActor.Direction = m_zAxis

        m_xAxis = Vector3.Cross(up, m_zAxis)
        m_xAxis = Vector3.Normalize(m_xAxis)

        ' Recomputed so up is exactly perpendicular to forward even when the given up is not.
        m_yAxis = Vector3.Cross(m_zAxis, m_xAxis)
        m_yAxis = Vector3.Normalize(m_yAxis)

        m_xAxis = Vector3.Normalize(m_xAxis)

        m_viewMatrix = Matrix.Identity

        ' Axes go into columns, and the translation row holds the negated projection of the eye on
        ' each axis, so the eye maps to the view-space origin. Example: eye (0,0,-10) looking down
        ' +Z gives M43 = 10.
        With m_viewMatrix
            .M11 = m_xAxis.X
            .M21 = m_xAxis.Y
            .M31 = m_xAxis.Z
            .M41 = -Vector3.Dot(m_xAxis, eye)

            .M12 = m_yAxis.X
            .M22 = m_yAxis.Y
            .M32 = m_yAxis.Z
            .M42 = -Vector3.Dot(m_yAxis, eye)

            .M13 = m_zAxis.X
            .M23 = m_zAxis.Y
            .M33 = m_zAxis.Z
            .M43 = -Vector3.Dot(m_zAxis, eye)
        End With

        ' M23 is the forward axis's Y component, so its asin is the pitch: forward (0, 0.707,
        ' 0.707) gives 45 degrees, the start value for the first-person pitch clamp.
        m_accumPitchDegrees = Maths.RadtoDeg(CSng(Math.Asin(m_viewMatrix.M23)))
        ' Stored so later UpdateViewMatrix calls rebuild this same rotation from m_orientation.
        m_orientation = Quaternion.RotationMatrix(m_viewMatrix)
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="dx"></param>
    ''' <param name="dy"></param>
    ''' <param name="dz"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Move(dx As Single, dy As Single, dz As Single)
        ' No change, so don't bother the setting view matrix.
        If dx <> 0.0F OrElse dy <> 0.0F OrElse dz <> 0.0F Then
            ' Moves along the camera's axes in world units: dx along right, dy along up and dz
            ' along forward.
            mEye = mActor.Position


            If m_behavior = eCameraMode.First_Person Then
                ' In first person, forward is right × world up, which is the view direction
                ' flattened onto the horizontal plane, so walking forward while looking up does
                ' not climb. Example: right (1,0,0) gives forward (0,0,1).
                mForwards = Vector3.Cross(m_xAxis, WORLD_YAXIS)
                mForwards = Vector3.Normalize(mForwards)
            Else
                mForwards = mActor.Direction
            End If

            mEye += m_xAxis * dx
            ' First person rises along world up; other modes rise along the camera's own up.
            If m_behavior = eCameraMode.First_Person Then
                mEye += WORLD_YAXIS * dy
            Else
                mEye += m_yAxis * dy
            End If
            mEye += mForwards * dz

            mActor.Position = mEye

            ' Needed because the view translation depends on the new position.
            UpdateViewMatrix()
        End If
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="dx"></param>
    ''' <param name="dy"></param>
    ''' <param name="dz"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Get_Move(dx As Single, dy As Single, dz As Single) As Vector3
        ' These locals shadow the fields of the same names, so the state Move keeps is untouched.
        ' mEye starts as the zero vector, so the result is the offset Move(dx, dy, dz) would add,
        ' not a position.
        Dim mForwards As Vector3, mEye As Vector3
        ' No change, so don't bother the setting view matrix.
        If dx = 0.0F AndAlso dy = 0.0F AndAlso dz = 0.0F Then
            Return Vector3.Zero
        End If


        If m_behavior = eCameraMode.First_Person Then
            mForwards = Vector3.Cross(m_xAxis, WORLD_YAXIS)
            mForwards = Vector3.Normalize(mForwards)
        Else
            mForwards = mActor.Direction
        End If

        mEye += m_xAxis * dx
        If m_behavior = eCameraMode.First_Person Then
            mEye += WORLD_YAXIS * dy
        Else
            mEye += m_yAxis * dy
        End If
        mEye += mForwards * dz

        Return mEye

    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="amount"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Move(direction As Vector3, amount As Vector3)
        ' No change, so don't bother the setting view matrix.
        If amount.X <> 0.0F OrElse amount.Y <> 0.0F OrElse amount.Z <> 0.0F Then
            ' Component-wise product: direction (0,0,1) and amount (2,3,4) move by (0,0,4). Only
            ' amount is tested for zero, so a zero direction still rebuilds the view matrix.
            mActor.Position += New Vector3(direction.X * amount.X, direction.Y * amount.Y, direction.Z * amount.Z)
            UpdateViewMatrix()
        End If
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="amount"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Move(direction As Vector3, amount As Single)
        ' No change, so don't bother the setting view matrix.
        If amount <> 0.0F Then
            ' The direction is used as given, without normalizing, so its length scales the step.
            mActor.Position += direction * amount
            UpdateViewMatrix()
        End If

    End Sub

#End Region

#Region "PERSPECTIVE"
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="fovx"></param>
    ''' <param name="aspect"></param>
    ''' <param name="znear"></param>
    ''' <param name="zfar"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Perspective(fovx As Single, aspect As Single, znear As Single, zfar As Single)
        ' Also switches the mode to perspective, so calling this on an orthographic camera changes
        ' its projection type.
        m_fovx = fovx
        m_aspectRatio = aspect
        m_znear = znear
        m_zfar = zfar
        mProjectionMode = eCameraProjection.Perspective
        mProjection_Modified = True
        Built_Proj()
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="ZNear"></param>
    ''' <param name="ZFar"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Plan(ZNear As Single, ZFar As Single)
        ' Changes only the clip planes and keeps the current projection mode.
        m_znear = ZNear
        m_zfar = ZFar
        mProjection_Modified = True
        Built_Proj()
    End Sub

#End Region

#Region "PROPERTY"

    ''' <summary>
    '''     Get/Set the near clip plane distance
    ''' </summary>
    Public Property ZNear() As Single
        Get
            Return m_znear
        End Get
        Set(ByVal value As Single)
            m_znear = value
            ' Every projection setter raises the flag before Built_Proj, because Built_Proj does
            ' nothing while the flag is clear.
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property

    ''' <summary>
    '''     Get/Set the far clip plane distance
    ''' </summary>
    Public Property ZFar() As Single
        Get
            Return m_zfar
        End Get
        Set(ByVal value As Single)
            m_zfar = value
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property

    ''' <summary>
    '''     Get/Set the horizontal field of view in degrees
    ''' </summary>
    Public Property Fov() As Single
        Get
            Return m_fovx
        End Get
        Set(ByVal value As Single)
            ' Built_Proj converts this to radians for PerspectiveFovLH, which treats it as the
            ' vertical field of view.
            m_fovx = value
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property

    ''' <summary>
    '''     Get/Set the aspect ratio in degrees
    ''' </summary>
    Public Property Aspect() As Single
        Get
            Return m_aspectRatio
        End Get
        Set(ByVal value As Single)
            ' Width over height; used only when AutoAspect is False, otherwise Built_Proj takes
            ' the viewport ratio.
            m_aspectRatio = value
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property

    Public Property Orthographic_Zoom() As Single
        Get
            Return mOrthographic_Zoom
        End Get
        Set(ByVal value As Single)
            ' Changes only the orthographic matrix, though the rebuild also runs in perspective
            ' mode.
            mOrthographic_Zoom = value
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property
    ''' <summary>
    '''     Get/Set the current projection mode
    ''' </summary>
    Public Property Projection_Mode() As eCameraProjection
        Get
            Return mProjectionMode
        End Get
        Set(ByVal value As eCameraProjection)
            ' Rebuilds with the stored values; in orthographic mode no size is passed, so the
            ' engine viewport size is used.
            mProjectionMode = value
            mProjection_Modified = True
            Built_Proj()
        End Set
    End Property

#End Region

#Region "Projection"

    ''' <summary>
    ''' Build the projection matrix
    ''' </summary>
    Private mProjection_Modified As Boolean = True
    ''' <summary>
    ''' When True, perspective projection and FrustumPoints use Viewport_Width / Viewport_Height
    ''' instead of m_aspectRatio. VB's "/" divides in floating point, so 800 by 600 gives about
    ''' 1.333 rather than 1.
    ''' </summary>
    Public Property AutoAspect As Boolean = True

    ''' <summary>
    ''' Size last used for the orthographic projection; FrustumPoints reuses it.
    ''' </summary>
    Private mWidth As Int32
    Private mHeight As Int32
    ''' <summary>
    ''' First-person pitch limit in degrees. It stays below 90 so the view never points straight
    ''' along world up, where the cross products in first-person LookAt and Move would be zero.
    ''' </summary>
    Private mPitch_Lock As Single = 89.0F

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="Width"></param>
    ''' <param name="Height"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Built_Proj(Optional ByVal Width As Int32 = -1, Optional ByVal Height As Int32 = -1)
        ' Dirty-flag guard: the flag is cleared before building, so later calls rebuild only after
        ' a setter or Rebuild_Projection raises it again. A viewport resize therefore does not
        ' reach an AutoAspect matrix until the flag is raised.
        If mProjection_Modified Then
            mProjection_Modified = False
            Select Case mProjectionMode
                Case eCameraProjection.Perspective
                    m_projMatrix = Matrix.PerspectiveFovLH(Maths.DegToRad(m_fovx), If(AutoAspect, CSng(mManager.mEngine.Viewport_Width / mManager.mEngine.Viewport_Height), m_aspectRatio), m_znear, m_zfar)
                Case eCameraProjection.Orthographic


                    ' -1 means use the engine viewport; Matrix_Projection(Width, height) passes
                    ' explicit sizes.
                    mWidth = If(Width = -1, mManager.mEngine.Viewport_Width, Width)
                    mHeight = If(Height = -1, mManager.mEngine.Viewport_Height, Height)

                    ' A box centered on the view axis, sized to the stored size times the zoom.
                    ' Example: 800 by 600 at zoom 1 spans -400..400 by -300..300; at zoom 0.5 it
                    ' spans -200..200 by -150..150.
                    m_projMatrix = Matrix.OrthoOffCenterLH(-mWidth * 0.5F * mOrthographic_Zoom,
                                                           mWidth * 0.5F * mOrthographic_Zoom,
                                                           -mHeight * 0.5F * mOrthographic_Zoom,
                                                           mHeight * 0.5F * mOrthographic_Zoom,
                                                           m_znear, m_zfar)

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Forces a rebuild with the current settings, which also picks up the current viewport size.
    ''' </summary>
    Public Sub Rebuild_Projection()
        mProjection_Modified = True
        Built_Proj()
    End Sub

#End Region

#Region "Rotation"

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="headingDegrees"></param>
    ''' <param name="pitchDegrees"></param>
    ''' <param name="rollDegrees"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate(headingDegrees As Single, pitchDegrees As Single, rollDegrees As Single)
        ' No change, so don't bother the updating the matrices.
        If headingDegrees <> 0.0F OrElse pitchDegrees <> 0.0F OrElse rollDegrees <> 0.0F Then
            ' Heading and pitch are negated before use, so positive input turns the opposite way
            ' from the raw quaternion rotations below; roll is passed on as given.
            pitchDegrees = -pitchDegrees
            headingDegrees = -headingDegrees

            ' Modes other than First_Person and Flight apply no rotation here but still rebuild
            ' the view matrix.
            Select Case m_behavior
                Case eCameraMode.First_Person
                    Rotate_FirstPerson(headingDegrees, pitchDegrees)
                Case eCameraMode.Flight
                    Rotate_Flight(headingDegrees, pitchDegrees, rollDegrees)
            End Select

            UpdateViewMatrix()
        End If
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="headingDegrees"></param>
    ''' <param name="pitchDegrees"></param>
    ''' <param name="rollDegrees"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_Smoothly(headingDegrees As Single, pitchDegrees As Single, rollDegrees As Single)
        ' No change, so don't bother the updating the matrices.
        If headingDegrees <> 0.0F OrElse pitchDegrees <> 0.0F OrElse rollDegrees <> 0.0F Then
            ' Scales by m_rotationSpeed, 0.3 by default: a 10 degree heading request turns 3
            ' degrees.
            headingDegrees *= m_rotationSpeed
            pitchDegrees *= m_rotationSpeed
            rollDegrees *= m_rotationSpeed

            Rotate(headingDegrees, pitchDegrees, rollDegrees)
        End If
    End Sub

#End Region

#Region "UPDATE"

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="elapsedTimeSec"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Update_Position(direction As Vector3, elapsedTimeSec As Single)
        ' No change, so don't bother the setting view matrix.
        If m_currentVelocity.Length <> 0.0F Then
            ' Constant-acceleration step, d = v t + a t²/2, on each axis. Example: v.Z 2, a.Z 4
            ' and t 0.5 give 1 + 0.5 × 4 × 0.25 = 1.5.
            mDisplacement = m_currentVelocity * elapsedTimeSec + 0.5F * m_acceleration * elapsedTimeSec * elapsedTimeSec

            ' An axis with no input and almost no speed is held still, so the acceleration term
            ' alone cannot push it.
            If direction.X = 0.0F AndAlso Math.Abs(m_currentVelocity.X) < 0.000001F Then
                mDisplacement.X = 0.0F
            End If

            If direction.Y = 0.0F AndAlso Math.Abs(m_currentVelocity.Y) < 0.000001F Then
                mDisplacement.Y = 0.0F
            End If

            If direction.Z = 0.0F AndAlso Math.Abs(m_currentVelocity.Z) < 0.000001F Then
                mDisplacement.Z = 0.0F
            End If

            ' The displacement is in camera space, X right, Y up and Z forward, as Move reads it.
            Move(mDisplacement.X, mDisplacement.Y, mDisplacement.Z)
        End If

        ' Runs after the move, so this frame's position uses the velocity from before this frame's
        ' input. It also runs when the camera is at rest, so input can start motion.
        Update_Velocity(direction, elapsedTimeSec)
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="acceleration"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Acceleration(acceleration As Vector3)
        m_acceleration = New Vector3(acceleration.X, acceleration.Y, acceleration.Z)
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Acceleration(x As Single, y As Single, z As Single)
        m_acceleration.X = x
        m_acceleration.Y = y
        m_acceleration.Z = z
    End Sub

    ''' <summary>
    ''' Set the camera mode.
    ''' </summary>
    ''' <param name="mode"> The new camera mode </param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Mode(Mode As eCameraMode)
        ' Leaving Flight for First_Person re-aims along the current forward axis with world up.
        ' This removes any roll and resets the accumulated pitch from the new matrix.
        If m_behavior = eCameraMode.Flight AndAlso Mode = eCameraMode.First_Person Then
            LookAt(mActor.Position, mActor.Position + m_zAxis, WORLD_YAXIS)
        End If

        m_behavior = Mode
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="currentVelocity"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_CurrentVelocity(currentVelocity As Vector3)
        m_currentVelocity = New Vector3(currentVelocity.X, currentVelocity.Y, currentVelocity.Z)
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_CurrentVelocity(x As Single, y As Single, z As Single)
        m_currentVelocity.X = x
        m_currentVelocity.Y = y
        m_currentVelocity.Z = z
    End Sub

    ''' <summary>
    ''' Set the object orientation.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Orientation(orientation As Quaternion)
        ' The pitch is read from the new rotation first, so the first-person clamp starts from the
        ' right angle.
        mMatrixTemp = Matrix.RotationQuaternion(orientation)
        m_accumPitchDegrees = Maths.RadtoDeg(CSng(Math.Asin(mMatrixTemp.M23)))
        m_orientation = orientation
        UpdateViewMatrix()

        ' LookAt reads mActor.Direction, which UpdateViewMatrix has just set, so this order
        ' matters. Re-aiming with world up drops any roll from the given quaternion.
        If m_behavior = eCameraMode.First_Person Then
            ' When in first person we want the orientation to rotate the direction part of the transform
            LookAt(mActor.Position, mActor.Position + mActor.Direction, WORLD_YAXIS)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the orientation without rebuilding. The axes and view matrix follow on the next
    ''' UpdateViewMatrix, such as a Matrix_View read or a move.
    ''' </summary>
    Friend Sub Correct_Camera(ByVal Orientation As Quaternion)
        '   Used for blocking camera in CULLING.
        m_orientation = Orientation
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="rotationSpeed"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Rotation_Speed(rotationSpeed As Single)
        ' Multiplier used only by Rotate_Smoothly.
        m_rotationSpeed = rotationSpeed
    End Sub

    ''' <summary>
    ''' Set the velocity.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Velocity(velocity As Vector3)
        ' Sets the per-axis speed limit, not the current speed, which Set_CurrentVelocity sets.
        m_velocity = velocity
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Set_Velocity(x As Single, y As Single, z As Single)
        m_velocity.X = x
        m_velocity.Y = y
        m_velocity.Z = z
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="headingDegrees"></param>
    ''' <param name="pitchDegrees"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_FirstPerson(headingDegrees As Single, pitchDegrees As Single)
        'Update our accumulated pitchDegrees value
        m_accumPitchDegrees += pitchDegrees

        ' Clamp: the pitch step is cut to what is left before the limit. Example: an accumulated
        ' 85 plus a step of 10 gives 95, so the step becomes 89 - 85 = 4 and the total 89.
        If m_accumPitchDegrees > Pitch_Lock Then
            pitchDegrees = Pitch_Lock - (m_accumPitchDegrees - pitchDegrees)
            m_accumPitchDegrees = Pitch_Lock
        End If

        If m_accumPitchDegrees < -Pitch_Lock Then
            pitchDegrees = -Pitch_Lock - (m_accumPitchDegrees - pitchDegrees)
            m_accumPitchDegrees = -Pitch_Lock
        End If

        ' Extract heading and pitch quaternions from the current orientation
        ' Since Roll is always 0 we can use the simpler formulas.
        ' Adjust by the amount the use have requested
        mHeading = Maths.DegToRad(headingDegrees)
        mPitch = Maths.DegToRad(pitchDegrees)

        If mHeading <> 0.0F Then
            ' Heading multiplies on the left of the orientation and pitch on the right. Heading
            ' therefore turns about the fixed world Y axis, and pitch about the camera's own X
            ' axis. A zero angle skips its multiply.
            mRotQuat = Quaternion.RotationAxis(WORLD_YAXIS, mHeading)
            m_orientation = Quaternion.Multiply(mRotQuat, m_orientation)
        End If

        If mPitch <> 0.0F Then
            mRotQuat = Quaternion.RotationAxis(WORLD_XAXIS, mPitch)
            m_orientation = Quaternion.Multiply(m_orientation, mRotQuat)
        End If

    End Sub

    ''' <summary>
    '''     Get/Set the pitch limit in degrees
    ''' </summary>
    Public Property Pitch_Lock() As Single
        Get
            Return mPitch_Lock
        End Get
        Set(ByVal value As Single)
            ' Takes effect on the next Rotate_FirstPerson. An accumulated pitch already beyond a
            ' smaller limit is pulled back by that call's clamp.
            mPitch_Lock = value
        End Set
    End Property

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="headingDegrees"></param>
    ''' <param name="pitchDegrees"></param>
    ''' <param name="rollDegrees"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Rotate_Flight(headingDegrees As Single, pitchDegrees As Single, rollDegrees As Single)
        'Update our accumulated pitchDegrees value
        m_accumPitchDegrees += pitchDegrees

        ' Wrapped back toward the -360..360 range by one step: 370 becomes 10. Here the value is
        ' only bookkeeping; the rotation uses the step angles.
        If m_accumPitchDegrees > 360.0F Then
            m_accumPitchDegrees -= 360.0F
        End If

        If m_accumPitchDegrees < -360.0F Then
            m_accumPitchDegrees += 360.0F
        End If

        ' The three angles are combined into one yaw-pitch-roll quaternion and multiplied on the
        ' right of the orientation. They therefore turn about the camera's current local axes,
        ' which lets flight mode keep roll and loop freely.
        mHeading = Maths.DegToRad(headingDegrees)
        mPitch = Maths.DegToRad(pitchDegrees)
        mRoll = Maths.DegToRad(rollDegrees)

        ' Create a rotation quaternion from the heading, pitch and roll
        mRotQuat = Quaternion.RotationYawPitchRoll(mHeading, mPitch, mRoll)
        ' Multiply it there with the current orientation
        m_orientation = Quaternion.Multiply(m_orientation, mRotQuat)
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="direction"></param>
    ''' <param name="elapsedTimeSec"></param>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Sub Update_Velocity(direction As Vector3, elapsedTimeSec As Single)
        ' Each axis follows the same rule. With input, speed grows by direction × acceleration ×
        ' time and is clamped to ±m_velocity: a.Z 4, t 0.5 and input 1 from rest give 2, and with
        ' a limit of 3 the next step gives 3, not 4. Without input, speed moves toward zero by
        ' acceleration × time and snaps to zero instead of crossing it.
        If direction.X <> 0.0F Then
            ' Camera is moving along the x axis.
            ' Linearly accelerate up to the camera's max speed.

            m_currentVelocity.X += direction.X * m_acceleration.X * elapsedTimeSec

            ' The clamp treats m_velocity components as non-negative limits.
            If m_currentVelocity.X > m_velocity.X Then
                m_currentVelocity.X = m_velocity.X
            ElseIf m_currentVelocity.X < -m_velocity.X Then
                m_currentVelocity.X = -m_velocity.X
            End If
        Else
            ' Camera is no longer moving along the x axis.

            If m_currentVelocity.X > 0.0F Then
                ' With no input, the speed drops by one deceleration step, and is set to zero
                ' once that step would carry it past zero.
                If m_currentVelocity.X - m_acceleration.X * elapsedTimeSec < 0.0F Then
                    ' Example: a speed of 0.3 with a step of 0.5 would become -0.2, so it is set
                    ' to 0.
                    m_currentVelocity.X = 0.0F
                Else
                    m_currentVelocity.X -= m_acceleration.X * elapsedTimeSec
                End If
            Else
                ' Also taken when speed is exactly 0, which then stays 0 for a positive
                ' acceleration.
                If m_currentVelocity.X + m_acceleration.X * elapsedTimeSec > 0.0F Then
                    m_currentVelocity.X = 0.0F
                Else
                    m_currentVelocity.X += m_acceleration.X * elapsedTimeSec
                End If
            End If
        End If

        ' Y axis
        If direction.Y <> 0.0F Then
            ' Camera is moving along the y axis. 
            ' Linearly accelerate up to the camera's max speed.

            m_currentVelocity.Y += direction.Y * m_acceleration.Y * elapsedTimeSec

            If m_currentVelocity.Y > m_velocity.Y Then
                m_currentVelocity.Y = m_velocity.Y
            ElseIf m_currentVelocity.Y < -m_velocity.Y Then
                m_currentVelocity.Y = -m_velocity.Y
            End If
        Else
            ' Camera is no longer moving along the y axis.

            If m_currentVelocity.Y > 0.0F Then
                ' Same decay rule as X, using m_acceleration.Y.
                If m_currentVelocity.Y - m_acceleration.Y * elapsedTimeSec < 0.0F Then
                    m_currentVelocity.Y = 0.0F
                Else
                    m_currentVelocity.Y -= m_acceleration.Y * elapsedTimeSec
                End If
            Else
                If m_currentVelocity.Y + m_acceleration.Y * elapsedTimeSec > 0.0F Then
                    m_currentVelocity.Y = 0.0F
                Else
                    m_currentVelocity.Y += m_acceleration.Y * elapsedTimeSec
                End If
            End If
        End If

        ' Z axis
        If direction.Z <> 0.0F Then
            ' Camera is moving along the z axis. 
            ' Linearly accelerate up to the camera's max speed.

            m_currentVelocity.Z += direction.Z * m_acceleration.Z * elapsedTimeSec

            If m_currentVelocity.Z > m_velocity.Z Then
                m_currentVelocity.Z = m_velocity.Z
            ElseIf m_currentVelocity.Z < -m_velocity.Z Then
                m_currentVelocity.Z = -m_velocity.Z
            End If
        Else
            ' Camera is no longer moving along the z axis.
            If m_currentVelocity.Z > 0.0F Then
                ' Same decay rule as X, using m_acceleration.Z.
                If m_currentVelocity.Z - m_acceleration.Z * elapsedTimeSec < 0.0F Then
                    m_currentVelocity.Z = 0.0F
                Else
                    m_currentVelocity.Z -= m_acceleration.Z * elapsedTimeSec
                End If
            Else
                If m_currentVelocity.Z + m_acceleration.Z * elapsedTimeSec > 0.0F Then
                    m_currentVelocity.Z = 0.0F
                Else
                    m_currentVelocity.Z += m_acceleration.Z * elapsedTimeSec
                End If
            End If
        End If
    End Sub

#End Region

#Region "Matrix"

    ''' <summary>
    ''' 
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub UpdateViewMatrix()
        ' Renormalized every time, so repeated multiplications in the rotate methods cannot let
        ' the quaternion drift from unit length and skew the matrix.
        m_orientation = Quaternion.Normalize(m_orientation)
        m_viewMatrix = Matrix.RotationQuaternion(m_orientation)

        ' The rotation's columns are the camera's right, up and forward axes; forward is also
        ' written to mActor.Direction, so the actor carries the current aim.
        m_xAxis = New Vector3(m_viewMatrix.M11, m_viewMatrix.M21, m_viewMatrix.M31)
        m_yAxis = New Vector3(m_viewMatrix.M12, m_viewMatrix.M22, m_viewMatrix.M32)
        m_zAxis = New Vector3(m_viewMatrix.M13, m_viewMatrix.M23, m_viewMatrix.M33)

        mActor.Direction = m_zAxis

        Dim p As Vector3 = mActor.Position
        ' The translation row puts the actor's position at the view-space origin. Example:
        ' identity orientation at (0,0,-10) gives M43 = 10.
        m_viewMatrix.M41 = -Vector3.Dot(m_xAxis, p)
        m_viewMatrix.M42 = -Vector3.Dot(m_yAxis, p)
        m_viewMatrix.M43 = -Vector3.Dot(m_zAxis, p)
    End Sub

    ''' <summary>
    ''' Update axis by changing viewMatrix variable
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub UpdateAxis()
        ' The reverse of UpdateViewMatrix: it takes orientation and axes from a given view matrix,
        ' and the actor's position from the position of its inverse.
        m_orientation = Quaternion.RotationMatrix(m_viewMatrix)

        m_xAxis = New Vector3(m_viewMatrix.M11, m_viewMatrix.M21, m_viewMatrix.M31)
        m_yAxis = New Vector3(m_viewMatrix.M12, m_viewMatrix.M22, m_viewMatrix.M32)
        m_zAxis = New Vector3(m_viewMatrix.M13, m_viewMatrix.M23, m_viewMatrix.M33)

        mActor.Direction = m_zAxis
        mActor.Position = Matrix.Invert(m_viewMatrix).Position

    End Sub

    ''' <summary>
    '''     Get/Set the view matrix
    ''' </summary>
    Public Property Matrix_View() As Matrix
        Get
            ' Rebuilt on every read from m_orientation and mActor.Position, so a position changed
            ' directly on the actor shows up here.
            UpdateViewMatrix()
            Return m_viewMatrix
        End Get
        Set(ByVal value As Matrix)
            ' Writing a view matrix replaces the orientation, the axes, the actor's direction and
            ' the actor's position.
            m_viewMatrix = value
            UpdateAxis()
        End Set
    End Property

    ''' <summary>
    '''     Define View-Projection Matrix
    ''' </summary>
    Public ReadOnly Property VIEWPROJECTION As Matrix
        Get
            ' Returns mVIEWPROJ as stored; nothing in this class computes it, and Clone only
            ' copies it.
            Return mVIEWPROJ
        End Get
    End Property

    ''' <summary>
    '''     Get the X axis vector
    ''' </summary>
    Public ReadOnly Property Axis_X() As Vector3
        Get
            Return m_xAxis
        End Get
    End Property

    ''' <summary>
    '''     Get the Y axis vector
    ''' </summary>
    Public ReadOnly Property Axis_Y() As Vector3
        Get
            Return m_yAxis
        End Get
    End Property

    ''' <summary>
    '''     Get the Z axis
    ''' </summary>
    Public ReadOnly Property Direction() As Vector3
        Get
            Return m_zAxis
        End Get
    End Property

    ''' <summary>
    '''     Get the camera position
    ''' </summary>
    Public ReadOnly Property Position() As Vector3
        Get
            Return mActor.Position
        End Get
    End Property

    ''' <summary>
    '''     Get/Set the world matrix
    ''' </summary>
    Public Property Matrix_World() As Matrix
        Get
            ' Inverts the stored view matrix without rebuilding it, so it reflects the state as of
            ' the last rebuild.
            Return Matrix.Invert(m_viewMatrix)
        End Get
        Set(ByVal value As Matrix)
            ' Goes through the Matrix_View setter, so the camera takes on the orientation and
            ' position of the given world matrix.
            Matrix_View = Matrix.Invert(value)
        End Set
    End Property


    Public ReadOnly Property Frustrum() As Scene.TZFrustum
        Get
            Return Me.m_Frustum
        End Get
    End Property

    ''' <summary>
    '''     Get/Set the projection matrix
    ''' </summary>
    Public Property Matrix_Projection() As Matrix
        Get
            ' Returns the cached matrix unless the dirty flag is set.
            Built_Proj()
            Return m_projMatrix
        End Get
        Set(ByVal value As Matrix)
            ' Recovers the settings from a PerspectiveFovLH-style matrix and leaves
            ' mProjectionMode unchanged. fov is 2·atan(1/M22) in degrees, so M22 = 1 gives 90;
            ' aspect is M22/M11; zfar is |M43/(M33 - 1)|, which for near 0.1 and far 1000 returns
            ' 1000. The flag is not raised, so this matrix stays until a setter rebuilds from the
            ' recovered values.
            m_projMatrix = value
            m_fovx = CSng(2.0# * Math.Atan(1.0# / m_projMatrix.M22) * 180.0# / Math.PI)
            m_aspectRatio = m_projMatrix.M22 / m_projMatrix.M11
            m_znear = Math.Abs(CSng((m_projMatrix.M43 / (m_projMatrix.M33 + 1.0#) * 2.0#)))
            m_zfar = Math.Abs(CSng((m_projMatrix.M43 / (m_projMatrix.M33 - 1.0#))))

        End Set
    End Property

    ''' <summary>
    '''     Get/Set the projection matrix
    ''' </summary>
    Public Property Matrix_Projection(Width As Int32, height As Int32) As Matrix
        Get
            ' Always rebuilds. Orthographic mode uses the given size and stores it in mWidth and
            ' mHeight for FrustumPoints; perspective mode ignores it.
            mProjection_Modified = True
            Built_Proj(Width, height)
            Return m_projMatrix
        End Get
        Set(ByVal value As Matrix)
            ' Same recovery as the parameterless setter; Width and height are not used.
            m_projMatrix = value
            m_fovx = CSng(2.0# * Math.Atan(1.0# / m_projMatrix.M22) * 180.0# / Math.PI)
            m_aspectRatio = m_projMatrix.M22 / m_projMatrix.M11
            m_znear = Math.Abs(CSng((m_projMatrix.M43 / (m_projMatrix.M33 + 1.0#) * 2.0#)))
            m_zfar = Math.Abs(CSng((m_projMatrix.M43 / (m_projMatrix.M33 - 1.0#))))

        End Set
    End Property


#End Region


#Region "Special Matrix"

    Public ReadOnly Property Right() As Vector3
        Get
            ' The camera's axes are the columns of the view matrix, as m_xAxis and m_yAxis are read.
            Return New Vector3(m_viewMatrix.M11, m_viewMatrix.M21, m_viewMatrix.M31)
        End Get
    End Property


    Public ReadOnly Property Up() As Vector3
        Get
            ' Second column: the camera's up axis as of the last view-matrix rebuild.
            Return New Vector3(m_viewMatrix.M12, m_viewMatrix.M22, m_viewMatrix.M32)
        End Get
    End Property

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <returns></returns>
    Public Function FrustumPoints() As Vector3()
        ' Computes the corners and drops the center.
        Dim temp As New Vector3()
        Return FrustumPoints(temp)
    End Function

    ''' <summary>
    ''' Only perspective mode passes Center on; orthographic mode passes a fresh vector, so this
    ''' call never writes the caller's Center there.
    ''' </summary>
    Public Function FrustumPoints(ByRef Center As Vector3) As Vector3()

        Select Case mProjectionMode
            Case eCameraProjection.Perspective
                ' Uses the same aspect choice as Built_Proj, so the drawn frustum matches the
                ' projection.
                Return Maths.CalculateFrustumCorner(mActor.Position, m_zAxis, m_znear, m_zfar, m_fovx, If(AutoAspect, CSng(mManager.mEngine.Viewport_Width / mManager.mEngine.Viewport_Height), m_aspectRatio), m_yAxis, Center)

            Case Else
                ' The extent is the one Built_Proj last used: its size times the zoom.
                Return Maths.CalculateFrustumCornerOrthographic(mActor.Position, m_zAxis, m_znear, m_zfar,
                                                                mWidth * mOrthographic_Zoom, mHeight * mOrthographic_Zoom,
                                                                 m_yAxis, New Vector3())
        End Select

    End Function

#End Region


#End Region

#Region "RENDERING"

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Overrides Sub Rendering()

        Dim Center As Vector3

        ' Nothing is drawn during the depth pass. The frustum wireframe needs both the actor's
        ' bounding-box flag and the engine's bounding-volume switch.
        If Not mManager.mEngine.mDepthPass Then
            If mActor.Show_BoundingBox AndAlso mManager.mEngine.Show_BoundingVolume Then

                mPoint = FrustumPoints(Center)

                ' 24 vertices form 12 segments: 0–7 trace the quad of corners 0–3, 8–15 the quad
                ' of corners 4–7, and 16–23 join each corner i to corner i + 4.
                mVertex(0).Position = mPoint(0)
                mVertex(1).Position = mPoint(1)

                mVertex(2).Position = mPoint(1)
                mVertex(3).Position = mPoint(2)

                mVertex(4).Position = mPoint(2)
                mVertex(5).Position = mPoint(3)

                mVertex(6).Position = mPoint(3)
                mVertex(7).Position = mPoint(0)

                mVertex(8).Position = mPoint(4)
                mVertex(9).Position = mPoint(5)

                mVertex(10).Position = mPoint(5)
                mVertex(11).Position = mPoint(6)

                mVertex(12).Position = mPoint(6)
                mVertex(13).Position = mPoint(7)

                mVertex(14).Position = mPoint(7)
                mVertex(15).Position = mPoint(4)

                mVertex(16).Position = mPoint(0)
                mVertex(17).Position = mPoint(4)

                mVertex(18).Position = mPoint(1)
                mVertex(19).Position = mPoint(5)

                mVertex(20).Position = mPoint(2)
                mVertex(21).Position = mPoint(6)

                mVertex(22).Position = mPoint(3)
                mVertex(23).Position = mPoint(7)

                ' Quad 0–3 is green and quad 4–7 red; each joining segment starts green and ends
                ' red.
                Dim i As Integer = 0
                For i = 0 To 7
                    mVertex(i).Color = Colors.Get_ColorVector4(System.Drawing.Color.Green)
                Next

                For i = 8 To 15
                    mVertex(i).Color = Colors.Get_ColorVector4(System.Drawing.Color.Red)
                Next

                For i = 16 To 22 Step 2
                    mVertex(i).Color = Colors.Get_ColorVector4(System.Drawing.Color.Green)
                Next

                For i = 17 To 23 Step 2
                    mVertex(i).Color = Colors.Get_ColorVector4(System.Drawing.Color.Red)
                Next

                Dim Count As Integer = mVertex.Count - 1

                ' Sizes are refreshed every frame, so a change to the line size applies at once.
                For i = 0 To Count
                    mVertex(i).Size = mManager.mLines.Line_Size
                Next

                mManager.mLines.Add_ArrayPoint(mVertex, True)
                mActor.RenderName()
            End If

            'SELECTION
            If mManager.mEngine.Show_EntitiesIcons Then
                ' The icon is skipped for the active camera, matched by mGuid, so the camera being
                ' looked through does not draw its own icon.
                If mManager.mEngine.mCamera_Active.mGuid <> mGuid Then
                    mManager.mEngine.Sprite_Billboard_Draw(
                    mManager.mTextures.Texture_Entities, mManager.mTextures.Entities_Source(eEntitiesSource.Camera), mActor.Position, Drawing.Color.White)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Overrides Sub Starting()


        ' If a load is already under way, return without marking the camera started, so Updating
        ' calls Starting again on a later frame.
        If Not Loaded Then
            If Not mOnLoad Then
                Load()
            Else
                Exit Sub
            End If
        End If

        If Not mStarted Then
            mStarted = True
        End If

    End Sub

    ''' <summary>
    ''' 
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Friend Overrides Sub Updating()

        ' Until Starting sets mStarted, every call goes to it; after that, each call runs Update.
        If Not mStarted Then
            Starting()
        Else
            Update()
        End If
    End Sub

    Friend Overrides Sub Updating_Render()
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Private Sub Update()
        'UPDATE ONLY IF CAMERA GAME IS ACTIVE

        If Not mManager.mEngine.camera_Forced AndAlso mActor.mCurrentScene.mCameraActor_Main Is Me Then
            ' Hands itself to Camera_Update only when the engine has no forced camera and this is
            ' the main camera of the actor's scene.
            mManager.mEngine.Camera_Update(Me)
        End If

    End Sub


    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Overrides Sub Load()
        If Waiting_For_Load() Then
            Dim Size As Single

            ' A defined Physic_Shape adds a body to the actor: no gravity, no inverse inertia
            ' tensor, always active, and Update_Rotation off.
            If Not Physic_Shape.PhysicShape = Struct_ShapeDescription.Shape.UNDEFINED Then
                Dim temp As New TZPhysicBody(Name & "~Body~", Physic_Shape)
                temp.IsAffectedByGravity = False
                temp.LocalInertiaTensorInverse = Nothing
                temp.IsAlwaysActive = True
                temp.Update_Rotation = False

                mActor.Add_Component(temp)
            End If

            Size = mManager.mEngine.EntitiesIcons_Size

            ' The bounds are a cube from -Size to +Size on each axis, using the engine's icon
            ' size.
            Geometry_Reset()
            Geometry_Analyze(New Vector3(-Size, -Size, -Size))
            Geometry_Analyze(New Vector3(Size, Size, Size))
            Load_Done()

            ' The actor is loaded only after this component reports its load done, and only when a
            ' body was added.
            If Not Physic_Shape.PhysicShape = Struct_ShapeDescription.Shape.UNDEFINED Then
                mActor.Load()
            End If
        End If
    End Sub

    Public Overrides Sub Unload()
        If Waiting_For_UnLoad() Then
            Unload_Done()
        End If
    End Sub

#End Region

    Friend Overrides Sub Clean()

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Only managed disposal unloads; a call with disposing False does nothing.
        If disposing Then
            Unload()
        End If
    End Sub
End Class
End Namespace
