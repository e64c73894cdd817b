' Stand-in for SlimDX's Vector2: two floats (8 bytes); the math is done by SharpDX.Mathematics.
Namespace SlimDX

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Friend Function ToDX() As SharpDX.Vector2
            Return New SharpDX.Vector2(X, Y)
        End Function

        Friend Shared Function FromDX(ByVal v As SharpDX.Vector2) As Vector2
            Return New Vector2(v.X, v.Y)
        End Function

        Public Function Length() As Single
            Return ToDX().Length()
        End Function

        Public Shared Function Distance(ByVal value1 As Vector2, ByVal value2 As Vector2) As Single
            Return SharpDX.Vector2.Distance(value1.ToDX(), value2.ToDX())
        End Function

        Public Shared Function DistanceSquared(ByVal value1 As Vector2, ByVal value2 As Vector2) As Single
            Return SharpDX.Vector2.DistanceSquared(value1.ToDX(), value2.ToDX())
        End Function

        Public Shared Function Dot(ByVal left As Vector2, ByVal right As Vector2) As Single
            Return SharpDX.Vector2.Dot(left.ToDX(), right.ToDX())
        End Function

        Public Shared Function Lerp(ByVal start As Vector2, ByVal [end] As Vector2, ByVal amount As Single) As Vector2
            Return FromDX(SharpDX.Vector2.Lerp(start.ToDX(), [end].ToDX(), amount))
        End Function

        Public Shared Operator -(ByVal value As Vector2) As Vector2
            Return New Vector2(-value.X, -value.Y)
        End Operator

        Public Shared Operator -(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return New Vector2(left.X - right.X, left.Y - right.Y)
        End Operator

        Public Shared Operator +(ByVal left As Vector2, ByVal right As Vector2) As Vector2
            Return New Vector2(left.X + right.X, left.Y + right.Y)
        End Operator
    End Structure

End Namespace
