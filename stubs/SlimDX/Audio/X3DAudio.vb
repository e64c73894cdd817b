' Stand-in for SlimDX's audio (X3DAudio): computes distance attenuation, left/right pan and Doppler from the positions it is given.
Imports SlimDX.Multimedia

Namespace SlimDX.X3DAudio

    <Flags>
    Public Enum CalculateFlags As Integer
        Matrix = 1
        Doppler = &H20
    End Enum

    ''' <summary>
    ''' The hearer: position, velocity (units per second), front and top directions.
    ''' </summary>
    Public Class Listener
        Public Property Position As Vector3
        Public Property Velocity As Vector3
        Public Property OrientFront As Vector3
        Public Property OrientTop As Vector3
    End Class

    ''' <summary>
    ''' A sound source. Within CurveDistance of the listener it plays at full level; beyond it the
    ''' level falls as CurveDistance / distance.
    ''' </summary>
    Public Class Emitter
        Public Property Position As Vector3
        Public Property Velocity As Vector3
        Public Property OrientFront As Vector3
        Public Property OrientTop As Vector3
        Public Property ChannelCount As Integer = 1
        Public Property CurveDistance As Single = 1.0F
    End Class

    ''' <summary>
    ''' Result of Calculate. The level of source channel S in destination channel D is
    ''' MatrixCoefficients(D * source channels + S).
    ''' </summary>
    Public Class DspSettings
        Public Property MatrixCoefficients As Single()
        Public Property DopplerFactor As Single = 1.0F
    End Class

    Public Class X3DAudio
        Implements IDisposable

        Private ReadOnly mSpeedOfSound As Single

        Public Sub New(speakers As Speakers, speedOfSound As Single)
            mSpeedOfSound = speedOfSound
        End Sub

        ''' <summary>
        ''' Matrix: every source channel gets level = attenuation, panned by constant power between
        ''' destination channels 0 (left) and 1 (right) by the side of the listener the emitter is on
        ''' (the right component of the listener-to-emitter direction); a single destination channel
        ''' gets the attenuation alone, further channels 0.
        ''' Doppler: (c - listener speed away from the emitter) / (c - emitter speed toward the
        ''' listener), both along the line between them and clamped to ±c.
        ''' </summary>
        Public Function Calculate(listener As Listener, emitter As Emitter, flags As CalculateFlags,
                                  sourceChannels As Integer, destinationChannels As Integer) As DspSettings
            Dim result As New DspSettings()
            Dim matrix(sourceChannels * destinationChannels - 1) As Single
            result.MatrixCoefficients = matrix

            ' From the listener to the emitter.
            Dim dx As Double = emitter.Position.X - listener.Position.X
            Dim dy As Double = emitter.Position.Y - listener.Position.Y
            Dim dz As Double = emitter.Position.Z - listener.Position.Z
            Dim distance As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)

            If (flags And CalculateFlags.Matrix) <> 0 Then
                Dim curve As Double = emitter.CurveDistance
                Dim gain As Double = If(distance <= curve, 1.0, curve / distance)

                ' Right of the listener = top × front.
                Dim f As Vector3 = listener.OrientFront, t As Vector3 = listener.OrientTop
                Dim rx As Double = t.Y * f.Z - t.Z * f.Y
                Dim ry As Double = t.Z * f.X - t.X * f.Z
                Dim rz As Double = t.X * f.Y - t.Y * f.X
                Dim rLength As Double = Math.Sqrt(rx * rx + ry * ry + rz * rz)
                Dim pan As Double = 0.0 ' -1 left .. 1 right
                If distance > 0 AndAlso rLength > 0 Then pan = (dx * rx + dy * ry + dz * rz) / (distance * rLength)

                Dim angle As Double = (pan + 1.0) * Math.PI / 4.0
                For d As Integer = 0 To destinationChannels - 1
                    Dim level As Double
                    If destinationChannels = 1 Then
                        level = gain
                    ElseIf d = 0 Then
                        level = gain * Math.Cos(angle)
                    ElseIf d = 1 Then
                        level = gain * Math.Sin(angle)
                    End If
                    For s As Integer = 0 To sourceChannels - 1
                        matrix(d * sourceChannels + s) = CSng(level)
                    Next
                Next
            End If

            If (flags And CalculateFlags.Doppler) <> 0 AndAlso distance > 0 Then
                Dim c As Double = mSpeedOfSound
                ' Unit vector from the emitter to the listener.
                Dim ux As Double = -dx / distance, uy As Double = -dy / distance, uz As Double = -dz / distance
                Dim listenerAway As Double = listener.Velocity.X * ux + listener.Velocity.Y * uy + listener.Velocity.Z * uz
                Dim emitterToward As Double = emitter.Velocity.X * ux + emitter.Velocity.Y * uy + emitter.Velocity.Z * uz
                listenerAway = Math.Max(-c, Math.Min(c, listenerAway))
                emitterToward = Math.Max(-c, Math.Min(c, emitterToward))
                result.DopplerFactor = CSng((c - listenerAway) / Math.Max(c - emitterToward, c * 0.01))
            End If

            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
