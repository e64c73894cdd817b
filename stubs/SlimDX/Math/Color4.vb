' Stand-in for SlimDX's Color4: four floats Red, Green, Blue, Alpha in 0..1 (16 bytes, laid out
' R, G, B, A as the shaders read them).
Namespace SlimDX

    Public Structure Color4
        Public Red As Single
        Public Green As Single
        Public Blue As Single
        Public Alpha As Single

        ''' <summary>
        ''' From a packed 0xAARRGGBB value, as System.Drawing.Color.ToArgb gives.
        ''' </summary>
        Public Sub New(ByVal argb As Integer)
            Alpha = ((argb >> 24) And &HFF) / 255.0F
            Red = ((argb >> 16) And &HFF) / 255.0F
            Green = ((argb >> 8) And &HFF) / 255.0F
            Blue = (argb And &HFF) / 255.0F
        End Sub

        Public Sub New(ByVal alpha As Single, ByVal red As Single, ByVal green As Single, ByVal blue As Single)
            Me.Alpha = alpha
            Me.Red = red
            Me.Green = green
            Me.Blue = blue
        End Sub

        ''' <summary>
        ''' Packed 0xAARRGGBB; each component is clamped to 0..1 and rounded to 0..255.
        ''' </summary>
        Public Function ToArgb() As Integer
            Return (ToByte(Alpha) << 24) Or (ToByte(Red) << 16) Or (ToByte(Green) << 8) Or ToByte(Blue)
        End Function

        Private Shared Function ToByte(ByVal value As Single) As Integer
            Return CInt(System.Math.Round(System.Math.Max(0.0F, System.Math.Min(1.0F, value)) * 255.0F))
        End Function

        Public Shared Narrowing Operator CType(ByVal color As System.Drawing.Color) As Color4
            Return New Color4(color.ToArgb())
        End Operator
    End Structure

End Namespace
