' Stand-in for BEPUphysics' character controller: no support finding and no forces. Each step of
' Space.Update moves the body along its movement direction (relative to the view direction, in
' the plane across Down) at the speed of its stance, times SpeedScale; a jump rises at JumpSpeed
' and falls back by the space's gravity to the height it started from. The slope, traction,
' sliding, air-force and glue settings are stored only.
Imports BEPUutilities
Imports BEPUphysics.CollisionShapes.ConvexShapes
Imports BEPUphysics.Entities

Namespace BEPUphysics.Character

    ''' <summary>Same value order as the engine's eCharacterStance.</summary>
    Public Enum Stance
        Standing
        Crouching
        Prone
    End Enum

    Public Class HorizontalMotionConstraint
        ''' <summary>X along the view's right, Y along the view direction; longer than 1 counts as 1.</summary>
        Public Property MovementDirection As Vector2
    End Class

    Public Class StanceManager
        Public Property DesiredStance As Stance
    End Class

    Public Class QueryManager
        Private ReadOnly mCharacter As CharacterController

        Friend Sub New(character As CharacterController)
            mCharacter = character
        End Sub

        ''' <summary>True when the ray hits any entry of the character's space other than its own body.</summary>
        Public Function RayCastHitAnything(ray As Ray, rayLength As Single) As Boolean
            Dim space As Space = mCharacter.Body.Space
            If space Is Nothing Then Return False
            Dim hit As RayHit
            For Each entry As BroadPhaseEntries.BroadPhaseEntry In space.mEntries.ToArray()
                If entry IsNot mCharacter.Body.CollisionInformation AndAlso entry.RayCast(ray, rayLength, hit) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class CharacterController
        Public ReadOnly Property Body As Entity
        Public ReadOnly Property HorizontalMotionConstraint As New HorizontalMotionConstraint
        Public ReadOnly Property StanceManager As New StanceManager
        Public ReadOnly Property QueryManager As QueryManager
        Public Property ViewDirection As Vector3 = New Vector3(0, 0, -1)
        Public Property Down As Vector3 = New Vector3(0, -1, 0)
        Public Property SpeedScale As Single = 1
        Public Property JumpForceFactor As Single = 1
        Public Property IsUpdatedSequentially As Boolean = True
        Public Property StandingSpeed As Single
        Public Property CrouchingSpeed As Single
        Public Property AirSpeed As Single
        Public Property AirForce As Single
        Public Property TractionForce As Single
        Public Property SlidingSpeed As Single
        Public Property SlidingForce As Single
        Public Property JumpSpeed As Single
        Public Property SlidingJumpSpeed As Single
        Private mInAir As Boolean, mRise As Single, mGround As Single

        ''' <summary>The body is a cylinder of height and radius with the given mass, centred on position.</summary>
        Public Sub New(position As Vector3, height As Single, crouchingHeight As Single, radius As Single, margin As Single, mass As Single,
                       maximumTractionSlope As Single, maximumSupportSlope As Single, standingSpeed As Single, crouchingSpeed As Single,
                       tractionForce As Single, slidingSpeed As Single, slidingForce As Single, airSpeed As Single, airForce As Single,
                       jumpSpeed As Single, slidingJumpSpeed As Single, maximumGlueForce As Single)
            Body = New Entity(New CylinderShape(height, radius), mass) With {.Position = position}
            Body.mCharacter = Me
            QueryManager = New QueryManager(Me)
            Me.StandingSpeed = standingSpeed : Me.CrouchingSpeed = crouchingSpeed
            Me.TractionForce = tractionForce : Me.SlidingSpeed = slidingSpeed : Me.SlidingForce = slidingForce
            Me.AirSpeed = airSpeed : Me.AirForce = airForce
            Me.JumpSpeed = jumpSpeed : Me.SlidingJumpSpeed = slidingJumpSpeed
        End Sub

        ''' <summary>Starts a jump unless one is under way.</summary>
        Public Sub Jump()
            If mInAir Then Return
            mInAir = True
            mRise = JumpSpeed
            mGround = Vector3.Dot(Body.Position, -Vector3.Normalize(Down))
        End Sub

        Friend Sub Update(dt As Single, gravity As Vector3)
            Dim up As Vector3 = -Vector3.Normalize(Down)
            Dim forward As Vector3 = Vector3.Normalize(ViewDirection - up * Vector3.Dot(ViewDirection, up))
            Dim right As Vector3 = Vector3.Cross(forward, up)
            Dim d As Vector2 = HorizontalMotionConstraint.MovementDirection
            Dim l As Single = CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y))
            If l > 1 Then d = New Vector2(d.X / l, d.Y / l)
            Dim speed As Single = If(mInAir, AirSpeed, If(StanceManager.DesiredStance = Stance.Standing, StandingSpeed, CrouchingSpeed)) * SpeedScale
            Dim v As Vector3 = (right * d.X + forward * d.Y) * speed
            If mInAir Then
                mRise -= Vector3.Dot(gravity, -up) * dt
                v += up * mRise
            End If
            Body.LinearVelocity = v
            Body.Position += v * dt
            Dim height As Single = Vector3.Dot(Body.Position, up)
            If mInAir AndAlso mRise < 0 AndAlso height <= mGround Then
                ' Landed: back on the starting height, vertical motion stops.
                Body.Position += up * (mGround - height)
                Body.LinearVelocity = v - up * Vector3.Dot(v, up)
                mInAir = False
            End If
        End Sub
    End Class

End Namespace
