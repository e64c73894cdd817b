' Bit-level helpers for TGA data: extracting bit fields from a byte, expanding a 16-bit packed
' colour to a Color, and formatting integers as binary strings with the most significant bit
' first.
Namespace Texture.Tga
Friend NotInheritable Class Utilities
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Shifts right by offset (limited to 0..7) and masks count bits. For 0xB4 with offset 2 and
    ''' count 3, 180 &gt;&gt; 2 is 45, and 45 And 7 gives 5.
    ''' </summary>
    Friend Shared Function GetBits(ByVal b As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Return ((CInt((CUInt(b) >> (offset And &H07)))) And ((1 << count) - 1))
    End Function

    ' Create color from 2 bytes in a word.
    ' Format of the 2 bytes is: gggbbbbb arrrrrgg
    Friend Shared Function GetColorFrom2Bytes(ByVal one As Byte, ByVal two As Byte) As Color
        ' The shifts scale each 5-bit channel to 8 bits, so 31 becomes 248. Alpha is taken from
        ' one bit only, so it is either 0 or 255.
        Dim red As Integer = GetBits(one, 2, 5) << 3
        Dim green As Integer = GetBits(one, 0, 2) << 6
        green += GetBits(two, 5, 3) << 3
        Dim blue As Integer = GetBits(two, 0, 5) << 3
        Return Color.FromArgb(GetBits(one, 7, 1) * 255, red, green, blue)
    End Function

    Friend Shared Function GetIntBinaryString(ByVal n As Integer) As String
        Dim s As Char() = New [Char](31) {}
        Dim j As Integer = 31

        For i As Integer = 0 To 31
            If (n And (1 << i)) <> 0 Then
                s(j) = "1"c
            Else
                s(j) = "0"c
            End If
            j -= 1
        Next

        Return New [String](s)
    End Function

    ''' <summary>
    ''' n is widened before the And, but only bits 0 to 15 are tested, so a negative Short still
    ''' gives exactly 16 digits.
    ''' </summary>
    Friend Shared Function GetInt16BinaryString(ByVal n As Short) As String
        Dim s As Char() = New [Char](15) {}
        Dim j As Integer = 15

        For i As Integer = 0 To 15
            If (n And (1 << i)) <> 0 Then
                s(j) = "1"c
            Else
                s(j) = "0"c
            End If
            j -= 1
        Next

        Return New [String](s)
    End Function
End Class
End Namespace
