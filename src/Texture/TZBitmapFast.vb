' Loads an image file into a managed byte buffer of 32-bit pixels so single pixels can be read and
' written without locking a bitmap on every access. The constructor decodes and optionally resizes
' the image, then copies the locked pixel rows into the buffer once. Getpixel, Setpixel,
' Get_Bitmap and Save all work on that buffer, addressing a pixel as x * 4 + y * m_stride.
' Separately, GetDimensions reads a JPEG's size from its header markers without decoding the
' image.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Imaging

Namespace Texture
    Friend Class TZBitmapFast
        Implements IDisposable

        ''' <summary>
        ''' Pixel bytes in memory order blue, green, red, alpha, row after row; each row takes
        ''' m_stride bytes. It stays Nothing when the file was not found.
        ''' </summary>
        Private b() As Byte
        Private i_Width As Integer
        Private i_Height As Integer
        Private m_stride As Integer
        ''' <summary>
        ''' Set only when the file is missing; callers should check Load_Failed before touching
        ''' pixels.
        ''' </summary>
        Private mLoad_Failed As Boolean


        Friend Sub New(ByVal filename As String, Optional ByVal clamp As Boolean = False, Optional ByVal clamp_add As Integer = 0)
            If String.IsNullOrEmpty(filename) OrElse File.Exists(filename) = False Then
                MsgBox("file '" & filename & "' not found!")
                mLoad_Failed = True
                Return
            End If
            Dim bmp As Bitmap = Nothing

            Dim height As Integer
            Dim width As Integer


            Dim img As Image = Image.FromFile(filename)
            height = img.Height

            ' With clamp and clamp_add 0, each side is snapped through clamp_base_two. A nonzero
            ' clamp_add replaces that result: the side is rounded to an even number by CInt, which
            ' rounds halves to even, then clamp_add is added, so a height of 100 with clamp_add 1
            ' gives 101.
            If clamp = True Then
                height = clamp_base_two(img.Height)
                width = clamp_base_two(img.Width)
                If clamp_add <> 0 Then
                    height = CInt(img.Height / 2) * 2 + clamp_add
                    width = CInt(img.Width / 2) * 2 + clamp_add
                End If
            Else
                height = img.Height
                width = img.Width
            End If

            bmp = New Bitmap(img, width, height)
            img.Dispose()


            i_Width = bmp.Width
            i_Height = bmp.Height

            Dim bmData As System.Drawing.Imaging.BitmapData
            Dim r As New Rectangle(0, 0, bmp.Width, bmp.Height)

            bmData = bmp.LockBits(r, ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)
            ' The buffer holds exactly Height rows of Stride bytes, so row padding is copied too
            ' and m_stride must be used for row offsets.
            ReDim b(bmp.Height * bmData.Stride - 1)
            m_stride = bmData.Stride
            System.Runtime.InteropServices.Marshal.Copy(bmData.Scan0, b, 0, b.Length)
            r = Nothing
            bmData = Nothing
            bmp.Dispose()
            bmp = Nothing
        End Sub

        ''' <summary>
        ''' Builds the table 48, 72, 96 and so on, where entry i is 48 + 24 * i, up to 6120, then
        ''' returns the first entry larger than value minus 16. For value 100 the first larger entry
        ''' is 120, so 104 is returned; values of 6120 and above return 4096.
        ''' </summary>
        Private Function clamp_base_two(ByVal value As Integer) As Integer
            Dim base_two(0) As Integer
            Dim base_auffuellen As Integer = 16
            Dim basen_aktuell As Integer = Nothing
            Dim base_index As Integer


            basen_aktuell = 32
            base_two(0) = basen_aktuell
            While basen_aktuell < 4096
                ReDim Preserve base_two(base_index)
                base_two(base_index) = basen_aktuell + CInt(basen_aktuell / 2)
                basen_aktuell += base_auffuellen
                base_index += 1
            End While

            For i As Integer = 0 To base_two.Length - 1
                If value < base_two(i) Then
                    value = base_two(i) - 16
                    base_two = Nothing
                    Return value
                End If
            Next

            base_two = Nothing
            Return 4096
        End Function

        Friend Function Getpixel(ByVal x As Integer, ByVal y As Integer) As Color
            ' Coordinates wrap around like a tiling texture. For a width of 10, x = 13 becomes 3,
            ' x = -3 becomes 7 and x = -10 becomes 0.
            If x >= i_Width Then x = CInt(x Mod i_Width)
            If y >= i_Height Then y = CInt(y Mod i_Height)
            If x < 0 Then x = (i_Width - (Math.Abs(x) Mod i_Width)) Mod i_Width
            If y < 0 Then y = (i_Height - (Math.Abs(y) Mod i_Height)) Mod i_Height
            Dim blue As Byte = b((x * 4) + (y * m_stride))
            Dim green As Byte = b((x * 4) + 1 + (y * m_stride))
            Dim red As Byte = b((x * 4) + 2 + (y * m_stride))

            Return Color.FromArgb(b((x * 4) + 3 + (y * m_stride)), red, green, blue)
        End Function

        ''' <summary>
        ''' Unlike Getpixel, coordinates are not wrapped, so x must lie in 0 to width - 1 and y in 0
        ''' to height - 1. The bytes are written in the same blue, green, red, alpha order that
        ''' Getpixel reads.
        ''' </summary>
        Friend Sub Setpixel(ByVal x As Integer, ByVal y As Integer, ByVal color As Color)
            Dim alpha As Byte = color.R
            Dim green As Byte = color.G
            Dim red As Byte = color.B
            Dim a As Byte = color.A
            b((x * 4) + (y * m_stride)) = red
            b((x * 4) + 1 + (y * m_stride)) = green
            b((x * 4) + 2 + (y * m_stride)) = alpha
            b((x * 4) + 3 + (y * m_stride)) = a
        End Sub

        Friend ReadOnly Property Load_Failed As Boolean
            Get
                Return mLoad_Failed
            End Get
        End Property
        Friend ReadOnly Property Tex_Width As Integer
            Get
                Return i_Width
            End Get
        End Property
        Friend ReadOnly Property Tex_Height As Integer
            Get
                Return i_Height
            End Get
        End Property

        ''' <summary>
        ''' The copy writes b.Length bytes, so it relies on the new bitmap's stride matching
        ''' m_stride. The caller owns and must dispose the returned bitmap.
        ''' </summary>
        Friend Function Get_Bitmap() As Bitmap
            Dim bmp As New Bitmap(i_Width, i_Height, PixelFormat.Format32bppArgb)
            Dim bmData As BitmapData
            Dim r As New Rectangle(0, 0, bmp.Width, bmp.Height)

            bmData = bmp.LockBits(r, ImageLockMode.[WriteOnly], PixelFormat.Format32bppArgb)
            System.Runtime.InteropServices.Marshal.Copy(b, 0, bmData.Scan0, b.Length)
            bmp.UnlockBits(bmData)
            Return bmp
        End Function

        Friend Sub Save(ByVal filename As String, ByVal format As ImageFormat)
            Dim bmp As Bitmap = Nothing

            bmp = New Bitmap(i_Width, i_Height, PixelFormat.Format32bppArgb)

            Dim bmData As BitmapData
            Dim r As New Rectangle(0, 0, bmp.Width, bmp.Height)

            bmData = bmp.LockBits(r, ImageLockMode.[WriteOnly], PixelFormat.Format32bppArgb)
            System.Runtime.InteropServices.Marshal.Copy(b, 0, bmData.Scan0, b.Length)
            bmp.UnlockBits(bmData)

            bmp.Save(filename, format)
            bmp.Dispose()
            bmp = Nothing
        End Sub


        ''' <summary>
        ''' Stores the first byte as the high byte. On a little-endian host, BitConverter then
        ''' yields the big-endian value used by JPEG headers.
        ''' </summary>
        Private Shared Function ReadBigEndianInt16(ByVal binaryReader As BinaryReader) As Short
            Dim bytes As Byte() = New Byte(1) {}
            For index As Integer = 0 To 1
                bytes(1 - index) = binaryReader.ReadByte()
            Next
            Return BitConverter.ToInt16(bytes, 0)
        End Function

        ''' <summary>
        ''' Walks the JPEG segments while each begins with 0xFF. Start-of-image (0xD8) has no length
        ''' field, so it is skipped. For the baseline frame marker 0xC0, the precision byte is
        ''' skipped and height then width are read. Any other segment is skipped by its length minus
        ''' the two length bytes. If a byte other than 0xFF appears first, the default Vector2 is
        ''' returned.
        ''' </summary>
        Private Shared Function DecodeJfif(ByVal binaryReader As BinaryReader) As Vector2
            While binaryReader.ReadByte() = &HFF
                Dim marker As Byte = binaryReader.ReadByte()
                If marker = &HD8 Then Continue While
                Dim chunkLength As Short = ReadBigEndianInt16(binaryReader)
                If marker = &HC0 Then
                    binaryReader.ReadByte()

                    Dim height As Integer = ReadBigEndianInt16(binaryReader)
                    Dim width As Integer = ReadBigEndianInt16(binaryReader)
                    Return New Vector2(width, height)
                End If

                If chunkLength < 0 Then
                    Dim uchunkLength As UShort = CType(chunkLength, UShort)
                    binaryReader.ReadBytes(uchunkLength - 2)
                Else
                    binaryReader.ReadBytes(chunkLength - 2)
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' The Using block disposes the reader, which also closes the opened file stream.
        ''' </summary>
        Public Shared Function GetDimensions(ByVal path As String) As Vector2
            Using binaryReader As BinaryReader = New BinaryReader(File.OpenRead(path))
                Return DecodeJfif(binaryReader)
            End Using
        End Function

        Protected Friend Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            b = Nothing
        End Sub

        Friend Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
