Imports System.Text.RegularExpressions

' clsPDF's write cycle driven as JPEGtoPDF_Convert_SinglePDF / JPEGtoPDF_AddSyvoRio drive it:
' PDFwrite_CreateFile, then FileNum_OpenBINARY, every call with that number, FileNum_Close last.
Public Class PDFWriteTests

    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    ''' <summary>
    ''' Makes a new file in its own temp folder through PDFwrite_CreateFile, then opens it by file
    ''' number; fnum receives the number that every later write in the test passes back.
    ''' </summary>
    Private Shared Function NewPdf(pdf As clsPDF, ByRef fnum As Long) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "pdfw" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim pdfPath = Path.Combine(dir, "out.pdf")
        Assert.True(pdf.PDFwrite_CreateFile(pdfPath, "1.5", 0))
        modFileAPI.FileNum_OpenBINARY(pdfPath, fnum)
        Return pdfPath
    End Function

    ' Reads the file back from its bytes: every xref line is 20 bytes and every in-use one points at
    ' its "N G obj". Returns the object texts by ID; s is the file, trailer what follows the table.
    Private Shared Function ReadBack(pdfPath As String, ByRef s As String, ByRef trailer As String, ByRef offsets As Dictionary(Of Integer, Integer)) As Dictionary(Of Integer, String)
        ' Latin-1 maps each byte to one character, so string indexes here are byte offsets and can
        ' be checked against the xref.
        s = Latin1.GetString(File.ReadAllBytes(pdfPath))
        ' The startxref number must be the last item before %%EOF at the very end of the file.
        Dim xrefPos = CInt(Regex.Match(s, "startxref\s+(\d+)\s+%%EOF\s*$").Groups(1).Value)
        ' The xref must begin exactly at that offset, with a single subsection starting at object
        ' 0.
        Dim head = Regex.Match(s.Substring(xrefPos), "^xref\r?\n0 (\d+)\r?\n")
        Assert.True(head.Success)
        Dim count = CInt(head.Groups(1).Value)
        Dim objs As New Dictionary(Of Integer, String)
        offsets = New Dictionary(Of Integer, Integer)
        For id = 0 To count - 1
            ' Entries are fixed at 20 bytes, so entry id starts id * 20 characters after the
            ' subsection line.
            Dim entry = s.Substring(xrefPos + head.Length + id * 20, 20)
            Assert.Matches("^\d{10} \d{5} [nf]( \n| \r|\r\n)$", entry)
            ' Character 17 is the type letter: 10 offset digits, a space, 5 generation digits, a
            ' space.
            If entry(17) = "n"c Then
                Dim off = CInt(entry.Substring(0, 10))
                ' Characters 11 to 15 hold the generation; CInt drops its leading zeros, so the
                ' header reads, for example, 5 0 obj.
                Assert.StartsWith(id & " " & CInt(entry.Substring(11, 5)) & " obj", s.Substring(off))
                offsets(id) = off
                ' The text runs from the object's header up to its first endobj.
                objs(id) = s.Substring(off, s.IndexOf("endobj", off) - off)
            End If
        Next
        trailer = s.Substring(xrefPos + head.Length + count * 20)
        ' The trailer's /Size must equal the entry count, object 0 included.
        Assert.Matches("^trailer\s*<<.*/Size " & count & "\b", trailer)
        Return objs
    End Function

    ''' <summary>
    ''' key is matched as a regular expression; if it is not followed by an indirect reference, the
    ''' empty group makes CInt throw and the test fails.
    ''' </summary>
    Private Shared Function Ref(text As String, key As String) As Integer
        Return CInt(Regex.Match(text, key & "\s*(\d+) 0 R").Groups(1).Value)
    End Function

    <Fact>
    Public Sub JpegAndJpeg2000OnTwoPages_AreReadBackFromBytesByTheReaderAndByPdfinfo()
        Dim pdf As New clsPDF, fnum As Long
        Dim pdfPath = NewPdf(pdf, fnum)
        Dim jpgPath = Path.Combine(Path.GetDirectoryName(pdfPath), "a.jpg")
        Using bmp As New Bitmap(40, 30)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.OrangeRed)
            End Using
            bmp.Save(jpgPath, Imaging.ImageFormat.Jpeg)
        End Using
        Dim jp2Path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "sample.jp2")
        Dim w, h, dx, dy, bpp, bpc, exif As Integer, icc As Boolean

        Assert.True(pdf.PDFwrite_AddComment(pdfPath, "test", fnum))
        Assert.True(modJPG.JPGread_GetImageInfo(jpgPath, w, h, dx, dy, bpp, bpc, exif, icc, 1, -1))
        ' The resource is added before BeginPage; the last test shows that a resource is refused
        ' while a page is open.
        Assert.True(pdf.PDFwrite_AddRes_Jpeg("", jpgPath, w, h, bpc, bpp, "I0_0", fnum, -1))
        Assert.True(pdf.PDFwrite_BeginPage(pdfPath, 200, 150, fnum, False))
        Assert.True(pdf.PDFwrite_AddPageObject_ImageRef(pdfPath, 10, 140, 180, 130, 0, "I0_0", bpp, fnum))
        Assert.True(pdf.PDFwrite_EndPage(pdfPath, fnum))
        Assert.True(modJP2.JP2read_GetImageInfo(jp2Path, w, h, dx, dy, bpp, bpc, 1))
        Assert.True(pdf.PDFwrite_AddRes_Jpeg2000(pdfPath, jp2Path, w, h, bpc, bpp, "I1_0", fnum))
        Assert.True(pdf.PDFwrite_BeginPage(pdfPath, 300, 400, fnum, False))
        Assert.True(pdf.PDFwrite_AddPageObject_ImageRef(pdfPath, 0, 400, 300, 400, 0, "I1_0", bpp, fnum))
        Assert.True(pdf.PDFwrite_EndPage(pdfPath, fnum))
        Assert.True(pdf.PDFwrite_CloseFile(pdfPath, fnum, False))
        ' the caller's file number is still open
        Assert.Equal(New FileInfo(pdfPath).Length, modFileAPI.FileNum_GetFileSize(fnum))
        modFileAPI.FileNum_Close(fnum)

        Dim s As String = "", trailer As String = "", offsets As Dictionary(Of Integer, Integer) = Nothing
        Dim objs = ReadBack(pdfPath, s, trailer, offsets)
        ' The catalog is found only through the trailer's /Root reference, not by searching.
        Dim rootID = Ref(trailer, "/Root")
        Assert.Matches("/Type\s*/Catalog", objs(rootID))
        ' The lookahead keeps /Pages tree nodes out, so only leaf pages are counted.
        Dim pageIDs = objs.Where(Function(o) Regex.IsMatch(o.Value, "/Type\s*/Page(?!s)")).Select(Function(o) o.Key).ToList()
        Assert.Equal(2, pageIDs.Count)
        Dim sizes = {"200 150", "300 400"}, names = {"I0_0", "I1_0"}, filters = {"/DCTDecode", "/JPXDecode"}
        For i = 0 To 1
            Dim pg = objs(pageIDs(i))
            Assert.Matches("/MediaBox\s*\[\s*0 0 " & sizes(i) & "\s*\]", pg)
            ' Each page's /Resources is an indirect object whose XObject dictionary names just
            ' that page's image.
            Dim xobjs = Regex.Match(objs(Ref(pg, "/Resources")), "/XObject\s*<<\s*/" & names(i) & " (\d+) 0 R\s*>>")
            Assert.True(xobjs.Success)
            Dim img = objs(CInt(xobjs.Groups(1).Value))
            Assert.Matches("/Subtype\s*/Image", img)
            Assert.Contains(filters(i), img)
        Next

        ' the program's own reader
        Dim xrefOff = pdf.PDFread_GetXrefOffset(pdfPath)
        ' The reader's offsets are 1-based, one more than the 0-based startxref value in the file.
        Assert.Equal(CInt(Regex.Match(s, "startxref\s+(\d+)").Groups(1).Value) + 1, xrefOff)
        Dim ids(0) As Integer, gens(0) As Integer, offs(0) As Long, n, hi As Integer, firstX As Long
        Assert.True(pdf.PDFread_GetXrefInfo(pdfPath, xrefOff, ids, gens, offs, n, hi, firstX))
        ' n counts object 0 too, which ReadBack skips as free.
        Assert.Equal(objs.Count + 1, n)
        For k = 1 To n - 1
            Assert.Equal(offsets(ids(k)) + 1, offs(k))
        Next
        Dim rID, rGen As Integer
        Assert.True(pdf.PDFread_GetRootID(pdfPath, rID, rGen))
        Assert.Equal(rootID, rID)
        Dim pgOffs(0) As Long, pgCount, pw, ph, rot As Integer
        Assert.True(pdf.PDFread_GetPageOffsetArray(pdfPath, pgOffs, pgCount))
        Assert.Equal(2, pgCount)
        For i = 0 To 1
            ' Page offsets use the same 1-based count as the xref offsets.
            Assert.Equal(offsets(pageIDs(i)) + 1, pgOffs(i))
            Assert.True(pdf.PDFread_GetPageInfo(pdfPath, pgOffs(i), pw, ph, rot))
            Assert.Equal(sizes(i), pw & " " & ph)
        Next

        ' The pdfinfo check runs only where that tool is installed at this path.
        If File.Exists("/usr/bin/pdfinfo") Then
            Dim psi As New ProcessStartInfo("pdfinfo", """" & pdfPath & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using p = Process.Start(psi)
                Dim out = p.StandardOutput.ReadToEnd(), err = p.StandardError.ReadToEnd()
                p.WaitForExit()
                ' An empty error stream means pdfinfo parsed the file without complaint.
                Assert.Equal("", err)
                Assert.Matches("(?m)^Pages:\s+2$", out)
            End Using
        End If
    End Sub

    <Fact>
    Public Sub OneBitRaster_LandsAsOneBitImageXObject()
        Dim pdf As New clsPDF, fnum As Long
        Dim pdfPath = NewPdf(pdf, fnum)
        Dim bits(15) As Byte ' 16 x 8 pixels, 2 bytes a row
        ' Rows 0, 2, 4 and 6 are F0 F0 and rows 1, 3, 5 and 7 are 0F 0F, as i Mod 4 picks them.
        For i = 0 To 15
            bits(i) = If(i Mod 4 < 2, CByte(&HF0), CByte(&HF))
        Next
        Assert.True(pdf.PDFwrite_AddRes_RasterBytes_1bit("", 16, 8, bits, 16, "I0_0", fnum))
        Assert.True(pdf.PDFwrite_BeginPage(pdfPath, 160, 80, fnum, False))
        ' Here the depth passed is 1, where the JPEG pages pass the bpp the readers returned.
        Assert.True(pdf.PDFwrite_AddPageObject_ImageRef(pdfPath, 0, 80, 160, 80, 0, "I0_0", 1, fnum))
        Assert.True(pdf.PDFwrite_EndPage(pdfPath, fnum))
        Assert.True(pdf.PDFwrite_CloseFile(pdfPath, fnum, False))
        modFileAPI.FileNum_Close(fnum)

        Dim s As String = "", trailer As String = "", offsets As Dictionary(Of Integer, Integer) = Nothing
        Dim objs = ReadBack(pdfPath, s, trailer, offsets)
        Dim pg = objs.Single(Function(o) Regex.IsMatch(o.Value, "/Type\s*/Page(?!s)")).Value
        ' The key given to Ref is itself a pattern, reaching through the page's resources to the
        ' object named I0_0.
        Dim img = objs(Ref(objs(Ref(pg, "/Resources")), "/XObject\s*<<\s*/I0_0"))
        Assert.Matches("/Subtype\s*/Image", img)
        Assert.Matches("/BitsPerComponent 1\b", img)
        Assert.Matches("/Width 16\b", img)
        Assert.Matches("/Height 8\b", img)
    End Sub

    <Fact>
    Public Sub TakenIDAndOpenPage_RefuseTheResourceAndWriteNothing()
        Dim pdf As New clsPDF, fnum As Long
        Dim pdfPath = NewPdf(pdf, fnum)
        Dim bits(15) As Byte
        Assert.True(pdf.PDFwrite_AddRes_RasterBytes_1bit("", 16, 8, bits, 16, "I0_0", fnum))
        ' The file size before and after each refused call shows that nothing was written.
        Dim size = modFileAPI.FileNum_GetFileSize(fnum)
        ' A second resource under a name already used is refused.
        Assert.False(pdf.PDFwrite_AddRes_RasterBytes_1bit("", 16, 8, bits, 16, "I0_0", fnum))
        Assert.Equal(size, modFileAPI.FileNum_GetFileSize(fnum))

        Assert.True(pdf.PDFwrite_BeginPage(pdfPath, 160, 80, fnum, False))
        size = modFileAPI.FileNum_GetFileSize(fnum)
        ' A resource is refused while a page is open, even under a new name.
        Assert.False(pdf.PDFwrite_AddRes_RasterBytes_1bit("", 16, 8, bits, 16, "I1_0", fnum))
        Assert.Equal(size, modFileAPI.FileNum_GetFileSize(fnum))
        Assert.True(pdf.PDFwrite_EndPage(pdfPath, fnum))
        ' no page open (JPEGtoPDF_Convert_MultiPDF's error path): nothing happens
        size = modFileAPI.FileNum_GetFileSize(fnum)
        ' A second EndPage finds no page open and returns False.
        Assert.False(pdf.PDFwrite_EndPage(pdfPath, fnum))
        Assert.Equal(size, modFileAPI.FileNum_GetFileSize(fnum))
        ' Once the page is closed, I1_0 is accepted, so the earlier refusal did not take the name.
        Assert.True(pdf.PDFwrite_AddRes_RasterBytes_1bit("", 16, 8, bits, 16, "I1_0", fnum))
        Assert.True(pdf.PDFwrite_CloseFile(pdfPath, fnum, False))
        modFileAPI.FileNum_Close(fnum)
    End Sub

End Class
