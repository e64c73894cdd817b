' Stand-in for SlimDX's Vector4: four floats (16 bytes); the math is done by SharpDX.Mathematics.
Namespace SlimDX

    Public Structure Vector4
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Friend Function ToDX() As SharpDX.Vector4
            Return New SharpDX.Vector4(X, Y, Z, W)
        End Function

        Friend Shared Function FromDX(ByVal v As SharpDX.Vector4) As Vector4
            Return New Vector4(v.X, v.Y, v.Z, v.W)
        End Function

        ''' <summary>
        ''' Row vector times matrix.
        ''' </summary>
        Public Shared Function Transform(ByVal vector As Vector4, ByVal transformation As Matrix) As Vector4
            Return FromDX(SharpDX.Vector4.Transform(vector.ToDX(), transformation.ToDX()))
        End Function

        Public Shared Function Lerp(ByVal start As Vector4, ByVal [end] As Vector4, ByVal amount As Single) As Vector4
            Return FromDX(SharpDX.Vector4.Lerp(start.ToDX(), [end].ToDX(), amount))
        End Function

        Public Shared Operator -(ByVal value As Vector4) As Vector4
            Return New Vector4(-value.X, -value.Y, -value.Z, -value.W)
        End Operator

        Public Shared Operator *(ByVal value As Vector4, ByVal scale As Single) As Vector4
            Return New Vector4(value.X * scale, value.Y * scale, value.Z * scale, value.W * scale)
        End Operator
    End Structure

End Namespace
