Imports System.IO.Compression
Imports System.Text.RegularExpressions

' The jobs of modJPEGtoPDF as frmMulti and the start call them, on the JPEG 2000 samples (16 x 12
' pixels, no resolution, so one pixel is one point): the only inputs that need no WPF.
Public Class JobTests

    Private Shared ReadOnly DataDir As String = Path.Combine(Path.GetDirectoryName(GetType(JobTests).Assembly.Location), "data")

    ' A fresh default instance of the main form, as the jobs read it, with an empty list.
    Private Shared Function NewForm() As frmMulti
        IxleNix.My.MyProject.Forms.frmMulti = Nothing
        Return IxleNix.My.MyProject.Forms.frmMulti
    End Function

    ' A new folder holding a.jp2 and b.j2k.
    Private Shared Function ImageFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "jobs" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Path.Combine(DataDir, "sample.jp2"), Path.Combine(dir, "a.jp2"))
        File.Copy(Path.Combine(DataDir, "sample.j2k"), Path.Combine(dir, "b.j2k"))
        Return dir
    End Function

    Private Shared Sub AddDropped(ParamArray paths() As String)
        modJPEGtoPDF.JPEGtoPDF_Array_SortFileNames(paths, paths.Length)
        modJPEGtoPDF.JPEGtoPDF_AddDroppedFiles(paths, paths.Length)
    End Sub

    Private Shared Function MediaBoxes(ByVal pdfFile As String) As String()
        Dim pdf = Text.Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(pdfFile))
        Return Regex.Matches(pdf, "/MediaBox\s*\[\s*0\s+0\s+(\d+)\s+(\d+)\s*\]").Cast(Of Match)().Select(Function(m) m.Groups(1).Value & "x" & m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub Convert_SinglePDF_WritesOnePageAnImage_NextToTheImagesOrIntoTheOutputFolder()
        Dim dir = ImageFolder()
        Dim f = NewForm()
        AddDropped(Path.Combine(dir, "a.jp2"), Path.Combine(dir, "b.j2k"))
        ' page sized to the image plus the margins: top 1 in, bottom 0.5 in, left and right 0.25 in
        f.Option2.Checked = False
        f.Text5.Text = "1" : f.Text6.Text = "0.5" : f.Text7.Text = "0.25" : f.Text8.Text = "0.25"
        f.Text3.Text = "book"
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_SinglePDF())
        Assert.Equal({"52x120", "52x120"}, MediaBoxes(Path.Combine(dir, "book.PDF")))

        Dim outDir = Path.Combine(dir, "out")
        f.rdoWriteFilesTo.Checked = True
        f.Text1.Text = outDir
        f.Option2.Checked = True
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_SinglePDF())
        Assert.Equal({"612x792", "612x792"}, MediaBoxes(Path.Combine(outDir, "book.PDF")))
    End Sub

    <Fact>
    Public Sub Convert_MultiPDF_WritesOnePdfAPage_NamedWithOrWithoutTheExtension()
        Dim dir = ImageFolder()
        Dim f = NewForm()
        AddDropped(Path.Combine(dir, "a.jp2"), Path.Combine(dir, "b.j2k"))
        f.cbxIncludeExtension.Checked = True
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_MultiPDF())
        f.cbxIncludeExtension.Checked = False
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_MultiPDF())
        Dim written = Directory.GetFiles(dir, "*.PDF").Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal)
        Assert.Equal({"a.PDF", "a_JP2.PDF", "b.PDF", "b_J2K.PDF"}, written)
        Assert.Equal({"16x12"}, MediaBoxes(Path.Combine(dir, "b_J2K.PDF")))

        ' sample.jp2 with a capture resolution box in its header: 36 dpi down and 144 dpi across,
        ' given as 14173 and 56693 pixels a metre times 10^-1
        Dim jp2 = File.ReadAllBytes(Path.Combine(DataDir, "sample.jp2")).ToList()
        Dim jp2h = Text.Encoding.GetEncoding(28591).GetString(jp2.ToArray()).IndexOf("jp2h", StringComparison.Ordinal) - 4
        Dim jp2hEnd = jp2h + jp2(jp2h + 3)
        jp2(jp2h + 3) += 26
        jp2.InsertRange(jp2hEnd, New Byte() {0, 0, 0, 26, &H72, &H65, &H73, &H20, 0, 0, 0, 18, &H72, &H65, &H73, &H63, &H37, &H5D, 0, 1, &HDD, &H75, 0, 1, &HFF, &HFF})
        Dim resDir = Path.Combine(dir, "res")
        Directory.CreateDirectory(resDir)
        File.WriteAllBytes(Path.Combine(resDir, "c.jp2"), jp2.ToArray())
        NewForm()
        AddDropped(Path.Combine(resDir, "c.jp2"))
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_MultiPDF())
        Assert.Equal({"8x24"}, MediaBoxes(Path.Combine(resDir, "c.PDF")))
    End Sub

    <Fact>
    Public Sub AddDroppedFiles_OpensListsArchivesAndFolders_InTheCodesOrder_EachOnce()
        Dim dir = ImageFolder()
        ' a folder with one image, one that can't be read, and a subfolder with one image
        Dim folder = Path.Combine(dir, "z_folder")
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.Copy(Path.Combine(dir, "a.jp2"), Path.Combine(folder, "e.jp2"))
        File.WriteAllBytes(Path.Combine(folder, "broken.jp2"), New Byte(15) {})
        File.Copy(Path.Combine(dir, "b.j2k"), Path.Combine(folder, "sub", "f.j2k"))
        ' a list naming b before a, and a again
        Dim list = Path.Combine(dir, "list.lst")
        File.WriteAllLines(list, {Path.Combine(dir, "b.j2k"), Path.Combine(dir, "a.jp2"), Path.Combine(dir, "a.jp2")})
        ' an archive whose entries are stored out of order
        Dim cbz = Path.Combine(dir, "pages" & Guid.NewGuid().ToString("N") & ".cbz")
        Using zip = ZipFile.Open(cbz, ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Path.Combine(dir, "b.j2k"), "p2.j2k")
            zip.CreateEntryFromFile(Path.Combine(dir, "a.jp2"), "p1.jp2")
        End Using

        Dim f = NewForm()
        AddDropped(folder, cbz, list)
        Dim names = f.ListView1.Items.Cast(Of ListViewItem)().Select(Function(it) it.Text).ToArray()
        Assert.Equal({"b.j2k", "a.jp2", "p1.jp2", "p2.j2k", "e.jp2", "f.j2k"}, names)
        Assert.Equal(Path.Combine(folder, "sub").Replace("/", "\") & "\", f.ListView1.Items(5).Tag)
    End Sub

    <Fact>
    Public Sub AddFiles_ListsTheNamesWithTheirFolderAsTag()
        Dim dir = ImageFolder()
        Dim f = NewForm()
        modJPEGtoPDF.JPEGtoPDF_AddFiles(dir, {"a.jp2", "b.j2k"}, 2)
        Assert.Equal({"a.jp2", "b.j2k"}, f.ListView1.Items.Cast(Of ListViewItem)().Select(Function(it) it.Text).ToArray())
        Assert.All(f.ListView1.Items.Cast(Of ListViewItem)(), Sub(it) Assert.Equal(dir & "\", it.Tag))
    End Sub

    <Fact>
    Public Sub AddFiles_ListFile_ItsImagesAreConverted()
        Dim dir = ImageFolder()
        File.WriteAllLines(Path.Combine(dir, "list.lst"), {Path.Combine(dir, "a.jp2"), Path.Combine(dir, "b.j2k")})
        Dim f = NewForm()
        modJPEGtoPDF.JPEGtoPDF_AddFiles(dir, {"list.lst"}, 1)
        Dim outDir = Path.Combine(dir, "out")
        f.rdoWriteFilesTo.Checked = True
        f.Text1.Text = outDir
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_SinglePDF())
        Assert.Equal(2, MediaBoxes(Path.Combine(outDir, "output.PDF")).Length)

        f.rdoUseImageFolder.Checked = True
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_MultiPDF())
        For Each name In {"a.PDF", "b.PDF"}
            Assert.Matches("/Subtype\s*/Image", File.ReadAllText(Path.Combine(dir, name), Text.Encoding.GetEncoding(1252)))
        Next
        ' one PDF beside the first listed image
        Assert.True(modJPEGtoPDF.JPEGtoPDF_Convert_SinglePDF())
        Assert.Equal(2, MediaBoxes(Path.Combine(dir, "output.PDF")).Length)
    End Sub

    <Fact>
    Public Sub StartedWithPaths_WritesOnePdfAndExits()
        Dim dir = ImageFolder()
        ' a JPEG and a JPEG 2000 file cut short before their image data: refused, and the run goes on
        Dim latin = Text.Encoding.GetEncoding(28591)
        Dim jpg As New MemoryStream()
        Using bmp As New Bitmap(16, 12)
            bmp.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        Dim jpgBytes = jpg.ToArray()
        File.WriteAllBytes(Path.Combine(dir, "c.jpg"), jpgBytes.Take(latin.GetString(jpgBytes).IndexOf(ChrW(&HFF) & ChrW(&HDA), StringComparison.Ordinal)).ToArray())
        Dim j2kBytes = File.ReadAllBytes(Path.Combine(dir, "b.j2k"))
        File.WriteAllBytes(Path.Combine(dir, "d.j2k"), j2kBytes.Take(latin.GetString(j2kBytes).IndexOf(ChrW(&HFF) & ChrW(&H90), StringComparison.Ordinal)).ToArray())
        ' a folder among the paths, and an output.PDF left from an earlier run: replaced with no prompt
        Directory.CreateDirectory(Path.Combine(dir, "more"))
        File.Copy(Path.Combine(dir, "a.jp2"), Path.Combine(dir, "more", "e.jp2"))
        File.WriteAllText(Path.Combine(dir, "output.PDF"), "old")
        Dim exe = GetType(frmMulti).Assembly.Location
        Dim args = {"a.jp2", "b.j2k", "c.jpg", "d.j2k", "more"}.Select(Function(n) """" & Path.Combine(dir, n) & """")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            Dim exited = p.WaitForExit(60000)
            If Not exited Then p.Kill()
            Assert.True(exited, "the program did not exit by itself")
        End Using
        Assert.Equal(3, MediaBoxes(Path.Combine(dir, "output.PDF")).Length)
    End Sub

End Class
