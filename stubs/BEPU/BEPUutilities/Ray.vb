' Stand-in for BEPUutilities' ray and ray hit: plain data.
Namespace BEPUutilities

    Public Structure Ray
        Public Position As Vector3
        Public Direction As Vector3

        Public Sub New(position As Vector3, direction As Vector3)
            Me.Position = position : Me.Direction = direction
        End Sub
    End Structure

    ''' <summary>Location and Normal of a hit; T is the distance in multiples of the ray direction's length.</summary>
    Public Structure RayHit
        Public Location As Vector3
        Public Normal As Vector3
        Public T As Single
    End Structure

End Namespace
