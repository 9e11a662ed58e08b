' modTIF's helpers on data made here.
Public Class TIFTests

    <Fact>
    Public Sub LZWbytes_to_JPEGbytes_DecodesTheStripUnderItsHeader()
        ' a 16 x 12 grey ramp, LZW-coded by modFileAPI as a TIFF strip
        Dim gray(16 * 12 - 1) As Byte
        For i = 0 To gray.Length - 1
            gray(i) = CByte((i Mod 16) * 16)
        Next
        Dim lzw() As Byte = Nothing, lzwCount As Integer
        modFileAPI.StreamFilter_LZW_CompressBytes(gray, gray.Length, lzw, lzwCount)
        Dim jpg() As Byte = Nothing, jpgCount As Integer
        Assert.True(modTIF.LZWbytes_to_JPEGbytes(lzw, lzwCount, 16, 12, 8, jpg, jpgCount))
        Using img = Image.FromStream(New MemoryStream(jpg, 0, jpgCount))
            Assert.Equal(New Size(16, 12), img.Size)
            Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, img.RawFormat.Guid)
        End Using
    End Sub

End Class
