Namespace Texture.Tga
    ''' <summary>
    ''' Reads a TGA file's bytes into a 32bpp ARGB bitmap: colour-mapped, true-colour and grey
    ''' images, raw or run-length encoded, with 8/16/24/32-bit pixels and any of the four origins.
    ''' </summary>
    Friend NotInheritable Class TgaReader
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Decodes the image, or returns Nothing for a file without image data or of an image type
        ''' outside 1-3 and 9-11.
        ''' </summary>
        Friend Shared Function Decode(ByVal Data() As Byte) As Bitmap
            Dim imgType As ImageType = CType(Data(2), ImageType)
            Dim width As Integer = Data(12) + Data(13) * 256
            Dim height As Integer = Data(14) + Data(15) * 256
            Dim pixelBytes As Integer = (Data(16) + 7) \ 8
            ' Image descriptor: bits 0-3 alpha bits, bit 4 horizontal and bit 5 vertical order.
            Dim hasAlpha As Boolean = Utilities.GetBits(Data(17), 0, 4) > 0
            Dim horizontal As HorizontalTransferOrder = CType(Utilities.GetBits(Data(17), 4, 1), HorizontalTransferOrder)
            Dim vertical As VerticalTransferOrder = CType(Utilities.GetBits(Data(17), 5, 1), VerticalTransferOrder)

            Select Case imgType
                Case ImageType.UNCOMPRESSED_COLOR_MAPPED, ImageType.UNCOMPRESSED_TRUE_COLOR, ImageType.UNCOMPRESSED_BLACK_AND_WHITE,
                     ImageType.RUN_LENGTH_ENCODED_COLOR_MAPPED, ImageType.RUN_LENGTH_ENCODED_TRUE_COLOR, ImageType.RUN_LENGTH_ENCODED_BLACK_AND_WHITE
                Case Else
                    Return Nothing
            End Select
            If width = 0 OrElse height = 0 Then Return Nothing

            Dim grey As Boolean = imgType = ImageType.UNCOMPRESSED_BLACK_AND_WHITE OrElse imgType = ImageType.RUN_LENGTH_ENCODED_BLACK_AND_WHITE
            Dim mapped As Boolean = imgType = ImageType.UNCOMPRESSED_COLOR_MAPPED OrElse imgType = ImageType.RUN_LENGTH_ENCODED_COLOR_MAPPED
            Dim rle As Boolean = imgType >= ImageType.RUN_LENGTH_ENCODED_COLOR_MAPPED

            ' The image ID follows the 18-byte header, then the colour map (read whenever present,
            ' so that a true-colour file carrying one is skipped correctly).
            Dim pos As Integer = 18 + Data(0)
            Dim mapFirst As Integer = Data(3) + Data(4) * 256
            Dim palette() As Integer = Nothing
            If CType(Data(1), ColorMapType) = ColorMapType.COLOR_MAP_INCLUDED Then
                Dim entryBytes As Integer = (Data(7) + 7) \ 8
                ReDim palette(Data(5) + Data(6) * 256 - 1)
                For i As Integer = 0 To palette.Length - 1
                    palette(i) = ReadColor(Data, pos, entryBytes, False, hasAlpha)
                    pos += entryBytes
                Next
            End If

            Dim count As Integer = width * height
            Dim argb(count - 1) As Integer
            Dim index As Integer = 0
            While index < count
                ' A raw file is one raw packet holding every pixel.
                Dim packet As RLEPacketType = RLEPacketType.RAW
                Dim length As Integer = count
                If rle Then
                    packet = CType(Utilities.GetBits(Data(pos), 7, 1), RLEPacketType)
                    length = (Data(pos) And &H7F) + 1
                    pos += 1
                End If
                Dim value As Integer
                For n As Integer = 0 To Math.Min(length, count - index) - 1
                    If n = 0 OrElse packet = RLEPacketType.RAW Then
                        If mapped Then
                            value = palette(If(pixelBytes = 1, Data(pos), Data(pos) + Data(pos + 1) * 256) - mapFirst)
                        Else
                            value = ReadColor(Data, pos, pixelBytes, grey, hasAlpha)
                        End If
                        pos += pixelBytes
                    End If
                    ' File order runs along rows from the first pixel's corner; place it on the
                    ' top-left-origin bitmap.
                    Dim x As Integer = index Mod width
                    Dim y As Integer = index \ width
                    If horizontal = HorizontalTransferOrder.LEFT Then x = width - 1 - x
                    If vertical = VerticalTransferOrder.BOTTOM Then y = height - 1 - y
                    argb(y * width + x) = value
                    index += 1
                Next
            End While

            Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
            Dim bmData As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(argb, 0, bmData.Scan0, count)
            bmp.UnlockBits(bmData)
            Return bmp
        End Function

        ''' <summary>
        ''' One stored colour as ARGB: grey (value, then alpha for 2 bytes), A1R5G5B5 (alpha only
        ''' when the descriptor announces alpha bits), B-G-R or B-G-R-A.
        ''' </summary>
        Private Shared Function ReadColor(ByVal Data() As Byte, ByVal pos As Integer, ByVal Bytes As Integer, ByVal Grey As Boolean, ByVal HasAlpha As Boolean) As Integer
            If Grey Then
                Dim alpha As Integer = If(Bytes > 1, CInt(Data(pos + 1)), 255)
                Return (alpha << 24) Or (Data(pos) * &H10101)
            End If
            Select Case Bytes
                Case 2
                    Dim c As Integer = Utilities.GetColorFrom2Bytes(Data(pos + 1), Data(pos)).ToArgb
                    If Not HasAlpha Then c = c Or &HFF000000
                    Return c
                Case 3
                    Return &HFF000000 Or (CInt(Data(pos + 2)) << 16) Or (CInt(Data(pos + 1)) << 8) Or Data(pos)
                Case Else
                    Return (CInt(Data(pos + 3)) << 24) Or (CInt(Data(pos + 2)) << 16) Or (CInt(Data(pos + 1)) << 8) Or Data(pos)
            End Select
        End Function
    End Class
End Namespace
