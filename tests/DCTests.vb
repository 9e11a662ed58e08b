Imports System.Drawing.Imaging

Public Class DCTests

    ''' <summary>
    ''' Reads a bitmap's pixels as 24-bit bytes through Image_GetBytes and returns the row stride as
    ''' a positive length, since the compare calls below take it as a byte count per row.
    ''' </summary>
    Private Shared Function GetBytes24(bmp As Bitmap, ByRef strideABS As Integer) As Byte()
        ' A one-element array goes in; what comes back is the array Image_GetBytes leaves in
        ' bytes.
        Dim bytes(0) As Byte
        Dim stride As Integer
        IxleNix.modDC.Image_GetBytes(bmp, bytes, PixelFormat.Format24bppRgb, stride)
        strideABS = Math.Abs(stride)
        Return bytes
    End Function

    <Fact>
    Public Sub CompareImageBytes_MatchChangeAndIgnoredArea()
        ' 21 px wide: 63 bytes of pixels in a 64-byte row, so the stride is walked.
        Dim w As Integer = 21, h As Integer = 10
        Dim bmp1 As New Bitmap(w, h, PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(bmp1)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Black, 2, 2, 8, 5)
        End Using
        ' An exact copy of the same size and format, so the first compare must find no difference.
        Dim bmp2 As Bitmap = bmp1.Clone(New Rectangle(0, 0, w, h), PixelFormat.Format24bppRgb)
        Dim stride As Integer
        Dim b1 = GetBytes24(bmp1, stride)
        Dim b2 = GetBytes24(bmp2, stride)
        ' One empty rectangle, with a count of 0 passed beside it, so no area is ignored.
        Dim noRects(0) As Rectangle
        Dim img As Image = Nothing
        Dim pct As Double

        Assert.True(IxleNix.modDC.ImageBytes_Compare_GetComparedImage(w, h, stride, b1, b2, PixelFormat.Format24bppRgb, Color.Red, 2,
                                                                    img, pct, noRects, 0, True, 0, 0, True, True, False))
        Assert.Equal(100.0, pct)
        ' Nothing differs, so no comparison image is built and img stays Nothing.
        Assert.Null(img)

        ' 4 x 3 = 12 of the 210 pixels change, from black to blue.
        Using g = Graphics.FromImage(bmp2)
            ' x 6 to 9 and y 3 to 5 lie inside the black block (x 2 to 9, y 2 to 6), so all 12
            ' pixels really change.
            g.FillRectangle(Brushes.Blue, 6, 3, 4, 3)
        End Using
        b2 = GetBytes24(bmp2, stride)
        Assert.False(IxleNix.modDC.ImageBytes_Compare_GetComparedImage(w, h, stride, b1, b2, PixelFormat.Format24bppRgb, Color.Red, 2,
                                                                     img, pct, noRects, 0, True, 0, 0, True, True, False))
        ' 198 of the 210 pixels still match: 94.285714... percent, checked to 6 decimal places.
        Assert.Equal((210 - 12) / 210.0 * 100, pct, 6)
        Assert.Equal(New Size(w, h), img.Size)
        ' At a changed pixel the comparison image shows the second image's colour, while an
        ' untouched pixel keeps its white.
        Assert.Equal(Color.Blue.ToArgb(), CType(img, Bitmap).GetPixel(7, 4).ToArgb())
        Assert.Equal(Color.White.ToArgb(), CType(img, Bitmap).GetPixel(0, 0).ToArgb())

        img = Nothing
        ' x 5 to 10 and y 2 to 6 cover every changed pixel, so with a count of 1 the compare again
        ' finds a full match.
        Dim ignore() As Rectangle = {New Rectangle(5, 2, 6, 5)}
        Assert.True(IxleNix.modDC.ImageBytes_Compare_GetComparedImage(w, h, stride, b1, b2, PixelFormat.Format24bppRgb, Color.Red, 2,
                                                                    img, pct, ignore, 1, True, 0, 0, True, True, False))
        Assert.Equal(100.0, pct)
    End Sub

    <Fact>
    Public Sub OneBitRule_PacksRowsOfAWidthThatIsNotAMultipleOf8()
        ' The chain and arguments of JPEGtoPDF_AddSyvoRio: dark (value <= 127) becomes a 1 bit,
        ' rows start on a byte, and the bits that pad a row come out as 1.
        Dim w As Integer = 11, h As Integer = 2
        Dim bmp As New Bitmap(w, h, PixelFormat.Format24bppRgb)
        Dim k = Color.Black, W0 = Color.White, g127 = Color.FromArgb(127, 127, 127), g128 = Color.FromArgb(128, 128, 128)
        Dim row0() As Color = {k, W0, W0, k, g127, g128, W0, k, k, W0, g128}
        For x As Integer = 0 To w - 1
            bmp.SetPixel(x, 0, row0(x))
            bmp.SetPixel(x, 1, W0)
        Next
        ' Row 1 stays white except for its last pixel, which lands in the last used bit of its
        ' second byte.
        bmp.SetPixel(10, 1, k)

        Dim bmiBytes(0) As Byte
        Dim btsPerPixel As Integer
        IxleNix.modDC.Image_GetBytes(bmp, bmiBytes, bmp.PixelFormat, btsPerPixel)
        Dim p As Integer = Math.Abs(btsPerPixel)
        ' 11 pixels take 33 bytes, padded to a 36-byte stride; removing the padding leaves rows of
        ' 33 bytes back to back.
        IxleNix.modDC.ImageBytes_RemoveRowPadding(bmiBytes, 24, bmp.Width, p)
        IxleNix.modDC.ArrayB_24bitTo1bit(bmiBytes, bmp.Width, bmp.Height, 127, True)
        IxleNix.modDC.ArrayB_InvertBits(bmiBytes)

        ' Row 0: 1001 1001, 100+11111; row 1: 0000 0000, 001+11111.
        Dim expected() As Byte = {&H99, &H9F, &H0, &H3F}
        Assert.Equal(expected, bmiBytes.Take(4).ToArray())
    End Sub

    <Fact>
    Public Sub ImageCopySection_PastesTransparent_LeavingTheTransparentColoursPixels()
        ' a red and a white pixel pasted onto blue, white transparent: red, then blue
        Dim src As New Bitmap(2, 1, PixelFormat.Format24bppRgb)
        src.SetPixel(0, 0, Color.Red) : src.SetPixel(1, 0, Color.White)
        Dim dest As New Bitmap(2, 1, PixelFormat.Format24bppRgb)
        src.SetResolution(96, 96) : dest.SetResolution(96, 96)   ' libgdiplus leaves new bitmaps at 0 dpi
        Using g = Graphics.FromImage(dest)
            g.Clear(Color.Blue)
        End Using
        Assert.True(IxleNix.modDC.Image_CopySection(src, dest, pasteTransparent:=True, transparentColor:=Color.White.ToArgb()))
        Assert.Equal({Color.Red.ToArgb(), Color.Blue.ToArgb()}, {dest.GetPixel(0, 0).ToArgb(), dest.GetPixel(1, 0).ToArgb()})
        ' Pasting leaves the source bitmap as it was.
        Assert.Equal(Color.White.ToArgb(), src.GetPixel(1, 0).ToArgb())
    End Sub

End Class
