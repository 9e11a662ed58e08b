' modFileAPI as the jobs use it: the image header readers open files through FileNum_OpenBINARY_ReadOnly /
' FileNum_OpenBINARY, which reach kernel32 (here stubs/kernel32.c, built as libkernel32.so beside the tests).
Public Class FileAPITests

    Private Shared Function TempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "fapi" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub JPGread_GetImageInfo_ReadsSizeAndResolution_AndRefusesANonJpeg()
        Dim dir = TempDir()
        ' 40x30 at 72 dpi stays under 100,000 bytes (read from a mem file); 600x400 of noise at
        ' 300 dpi is larger, so its header is read from disk through the stub.
        Dim rnd As New Random(1)
        For Each c In {New With {.w = 40, .h = 30, .dpi = 72}, New With {.w = 600, .h = 400, .dpi = 300}}
            Dim jpgPath = Path.Combine(dir, c.dpi & ".jpg")
            Using bmp As New Bitmap(c.w, c.h)
                If c.w > 100 Then
                    For y = 0 To c.h - 1
                        For x = 0 To c.w - 1
                            bmp.SetPixel(x, y, Color.FromArgb(rnd.Next(256), rnd.Next(256), rnd.Next(256)))
                        Next
                    Next
                End If
                bmp.SetResolution(c.dpi, c.dpi)
                bmp.Save(jpgPath, Imaging.ImageFormat.Jpeg)
            End Using
            ' libgdiplus writes JFIF density 1:1 without units whatever the resolution, so the dpi is
            ' put into the JFIF header as GDI+ on Windows writes it: units 1 (dpi), X and Y density.
            Dim jb = File.ReadAllBytes(jpgPath)
            Assert.Equal("JFIF" & vbNullChar, Text.Encoding.ASCII.GetString(jb, 6, 5))
            jb(13) = 1 : jb(14) = c.dpi \ 256 : jb(15) = c.dpi Mod 256 : jb(16) = jb(14) : jb(17) = jb(15)
            File.WriteAllBytes(jpgPath, jb)
            Assert.Equal(c.w > 100, New FileInfo(jpgPath).Length > 100000)

            Dim w, h, dx, dy, bpp, bpc, orient As Integer, icc As Boolean
            Assert.True(modJPG.JPGread_GetImageInfo(jpgPath, w, h, dx, dy, bpp, bpc, orient, icc))
            Assert.Equal({c.w, c.h, c.dpi, c.dpi, 24, 8}, {w, h, dx, dy, bpp, bpc})
        Next

        Dim pngPath = Path.Combine(dir, "not-a-jpeg.jpg")
        Using bmp As New Bitmap(20, 10)
            bmp.Save(pngPath, Imaging.ImageFormat.Png)
        End Using
        Dim w2, h2, dx2, dy2, bpp2, bpc2, orient2 As Integer, icc2 As Boolean
        Assert.False(modJPG.JPGread_GetImageInfo(pngPath, w2, h2, dx2, dy2, bpp2, bpc2, orient2, icc2))
        Assert.Equal(0, w2)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Jpeg2000Readers_GetSizeFromTheSamples()
        ' tests/data/sample.jp2 and sample.j2k: 16x12 RGB, made with `convert` (imagemagick)
        Dim data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Dim w, h, dx, dy, bpp, bpc As Integer
        Assert.True(modJP2.JP2read_GetImageInfo(Path.Combine(data, "sample.jp2"), w, h, dx, dy, bpp, bpc))
        Assert.Equal({16, 12, 24, 8}, {w, h, bpp, bpc})
        w = 0 : h = 0 : bpp = 0 : bpc = 0
        Assert.True(modJ2K.J2Kread_GetImageInfo(Path.Combine(data, "sample.j2k"), w, h, dx, dy, bpp, bpc))
        Assert.Equal({16, 12, 24, 8}, {w, h, bpp, bpc})
    End Sub

    <Fact>
    Public Sub JB2read_GetImageInfo_ReadsThePageInformationSegment()
        ' a sequential JBIG2 file with its page count: ID, flags 1, 1 page, then the page
        ' information segment (type 48, 19 data bytes): 100 x 50 at 11811 pixels a metre (300 dpi)
        Dim jb2 As New List(Of Byte)({151, 74, 66, 50, 13, 10, 26, 10, 1, 0, 0, 0, 1})
        jb2.AddRange({0, 0, 0, 0, 48, 0, 1, 0, 0, 0, 19})
        jb2.AddRange({0, 0, 0, 100, 0, 0, 0, 50, 0, 0, &H2E, &H23, 0, 0, &H2E, &H23, 0, 0, 0})
        Dim jb2Path = Path.Combine(TempDir(), "page.jb2")
        File.WriteAllBytes(jb2Path, jb2.ToArray())
        Dim w, h, dx, dy As Integer
        Assert.True(modJB2.JB2read_GetImageInfo(jb2Path, w, h, dx, dy))
        Assert.Equal({100, 50, 300, 300}, {w, h, dx, dy})
        ' cut before the page information: refused, with no hang past the end
        File.WriteAllBytes(jb2Path, jb2.Take(13).ToArray())
        Assert.False(modJB2.JB2read_GetImageInfo(jb2Path, w, h, dx, dy))
    End Sub

    <Fact>
    Public Sub DeflateCompress_Adler32Trailer_WrapsWhenASumReachesTheModulus()
        ' 256 x 255 + 240 brings the running sum a to 65521 exactly: the trailer is 08 00 00 00,
        ' as zlib computes it
        Dim data = Enumerable.Repeat(CByte(255), 256).Concat({CByte(240)}).ToArray()
        Dim packed() As Byte = Nothing, n As Integer
        Assert.True(modFileAPI.StreamFilter_Deflate_CompressBytes(data, data.Length, packed, n))
        Assert.Equal(New Byte() {8, 0, 0, 0}, packed.Skip(n - 4).ToArray())
    End Sub

    <Fact>
    Public Sub FileNumWriteThenRead_SmallFromMemory_LargeFromDisk()
        Dim dir = TempDir()
        For Each size In {1000, 150000}
            Dim fPath = Path.Combine(dir, size & ".bin")
            File.WriteAllBytes(fPath, New Byte() {})   ' FileNum_OpenBINARY opens an existing file, as after PDFwrite_CreateFile
            Dim body(size - 1) As Byte
            Call New Random(size).NextBytes(body)

            Dim fnum As Long
            Assert.True(modFileAPI.FileNum_OpenBINARY(fPath, fnum))
            Assert.True(modFileAPI.FileNum_Binary_PutString(fnum, 1, "%PDF-1.5" & vbLf))
            Assert.True(modFileAPI.FileNum_Binary_PutBytes(fnum, -1, body))
            modFileAPI.FileNum_Close(fnum)
            Assert.Equal(Text.Encoding.ASCII.GetBytes("%PDF-1.5" & vbLf).Concat(body).ToArray(), File.ReadAllBytes(fPath))

            Assert.True(modFileAPI.FileNum_OpenBINARY_ReadOnly(fPath, fnum))
            ' mem file numbers are 1 to FileAPI_MemCount - 1 (63); a disk handle from the stub is far above
            If size < 100000 Then Assert.InRange(fnum, 1L, 63L) Else Assert.True(fnum > 63)
            Assert.Equal(size + 9L, modFileAPI.FileNum_GetFileSize(fnum))
            Dim head As String = ""
            Assert.True(modFileAPI.FileNum_Binary_GetString(fnum, 1, 9, head))
            Assert.Equal("%PDF-1.5" & vbLf, head)
            Dim back(size - 1) As Byte
            Assert.True(modFileAPI.FileNum_Binary_GetBytes(fnum, -1, -1, back))
            Assert.Equal(body, back)
            modFileAPI.FileNum_Close(fnum)
        Next
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub ReaderDecoders_AsciiHex_Ascii85_AndPredictors()
        Dim enc() As Byte, dec() As Byte = Nothing, n As Integer
        ' ASCIIHex: whitespace skipped, ">" ends, an odd last digit is followed by 0
        enc = Text.Encoding.ASCII.GetBytes("48 65 6c" & vbLf & "6C 6F 7>")
        modFileAPI.StreamFilter_AsciiHex_DecodeBytes(enc, enc.Length, dec, n)
        Assert.Equal("Hellop", Text.Encoding.ASCII.GetString(dec, 0, n))
        ' ASCII85: "<~", "z" = 4 zero bytes, whitespace, a 4-character final group gives 3 bytes
        enc = Text.Encoding.ASCII.GetBytes("<~87cUR z" & vbLf & "D]i,""Ebo7~>")
        modFileAPI.StreamFilter_Ascii85_DecodeBytes(enc, enc.Length, dec, n)
        Assert.Equal("Hell" & New String(Chr(0), 4) & "o World", Text.Encoding.ASCII.GetString(dec, 0, n))
        ' /Predictor 2 (TIFF), 3 columns of 8 bits: 10, 2, 255 -> 10, 12, 11
        modFileAPI.StreamFilter_DeDifferenceBytes(New Byte() {10, 2, 255, 5, 1, 1}, dec, 3, 8, 2)
        Assert.Equal(New Byte() {10, 12, 11, 5, 6, 7}, dec)
        ' /Predictor 15 (PNG): row 1 Sub, row 2 Up
        modFileAPI.StreamFilter_DeDifferenceBytes(New Byte() {1, 10, 2, 255, 2, 1, 1, 1}, dec, 3, 8, 15)
        Assert.Equal(New Byte() {10, 12, 11, 11, 13, 12}, dec)
    End Sub

End Class
