
' clsPDF's reader on small PDFs written here byte by byte: the item splitting every reader walks
' with (PDFfile_FindNextStopPos), and the resource table and page list built from a classic xref.
Public Class PDFReadTests

    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)

    Private Shared Function WriteFile(text As String) As String
        Dim pdfPath = Path.Combine(Path.GetTempPath(), "pdfr" & Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllBytes(pdfPath, Latin1.GetBytes(text))
        Return pdfPath
    End Function

    ' Object texts in file order, then a classic xref (20-byte lines, offsets computed here) for
    ' IDs 0 to maxID; IDs not given are free. offsets(id) is the 1-based offset the reader uses.
    Private Shared Function WritePdf(objs As List(Of KeyValuePair(Of Integer, String)), maxID As Integer, ByRef offsets As Dictionary(Of Integer, Long)) As String
        Dim sb As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
        offsets = New Dictionary(Of Integer, Long)
        For Each o In objs
            offsets(o.Key) = sb.Length + 1
            sb.Append(o.Key & " 0 obj" & vbLf & o.Value & vbLf & "endobj" & vbLf)
        Next
        Dim xrefPos = sb.Length
        sb.Append("xref" & vbLf & "0 " & (maxID + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For id = 1 To maxID
            If offsets.ContainsKey(id) Then
                sb.Append((offsets(id) - 1).ToString("0000000000") & " 00000 n " & vbLf)
            Else
                sb.Append("0000000000 00000 f " & vbLf)
            End If
        Next
        sb.Append("trailer" & vbLf & "<</Size " & (maxID + 1) & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & xrefPos & vbLf & "%%EOF" & vbLf)
        Return WriteFile(sb.ToString())
    End Function

    <Fact>
    Public Sub Items_AreSplitAtDelimitersAndWhiteSpace_AndTheEndOfFileEndsTheWalk()
        ' the number after "startxref" is found; with nothing after "startxref" the end of the file
        ' ends the walk (no next item) and there is no xref
        Assert.Equal(6, New clsPDF().PDFread_GetXrefOffset(WriteFile("%PDF-1.4" & vbLf & "startxref" & vbLf & "5" & vbLf & "%%EOF" & vbLf)))
        Assert.Equal(-1, New clsPDF().PDFread_GetXrefOffset(WriteFile("%PDF-1.4" & vbLf & "startxref" & vbLf & "  ")))

        ' the header walk lists every item it reads, separated by one space; the run of spaces
        ' crosses the 4000-byte read chunk
        Dim pdfPath = WriteFile("%PDF-1.4" & vbLf & "1 0 obj" & vbCrLf &
            "<</Type /Page/Kids[2 0 R]/T(a b)/D<</X 1>>/E<<>>/N" & Space(5000) & vbTab & "/Z>>" & vbLf & "endobj" & vbLf & "%%EOF" & vbLf)
        Dim hasStream As Boolean
        Assert.Equal("<< /Type /Page /Kids [ 2 0 R ] /T ( a b ) /D << /X 1 >> /E << >> /N /Z >>",
                     New clsPDF().PDFread_GetEntireObjectHeader(pdfPath, 10, hasStream, -1))
        Assert.False(hasStream)
    End Sub

    <Fact>
    Public Sub PagesOfAHandWrittenPdf_AreFoundThroughTheXrefAndThePageTree()
        ' a nested page tree, objects out of ID order, object 6 free; page 3 inherits its
        ' MediaBox and has an indirect /Rotate
        Dim objs As New List(Of KeyValuePair(Of Integer, String)) From {
            New KeyValuePair(Of Integer, String)(1, "<</Type/Catalog/Pages 2 0 R>>"),
            New KeyValuePair(Of Integer, String)(5, "<</Type/Page/Parent 4 0 R/MediaBox[0 0 200 100]>>"),
            New KeyValuePair(Of Integer, String)(2, "<</Type/Pages/Kids[3 0 R 4 0 R]/Count 2/MediaBox[0 0 612 792]>>"),
            New KeyValuePair(Of Integer, String)(3, "<</Type/Page/Parent 2 0 R/Rotate 7 0 R>>"),
            New KeyValuePair(Of Integer, String)(4, "<</Type/Pages/Parent 2 0 R/Kids[5 0 R]/Count 1>>"),
            New KeyValuePair(Of Integer, String)(7, "90")}
        Dim offsets As Dictionary(Of Integer, Long) = Nothing
        Dim pdfPath = WritePdf(objs, 7, offsets)
        Dim pdf As New clsPDF

        Dim pageOffsets() As Long = Nothing, pageCount As Integer
        Assert.True(pdf.PDFread_GetPageOffsetArray(pdfPath, pageOffsets, pageCount))
        Assert.Equal(2, pageCount)
        Assert.Equal({offsets(3), offsets(5)}, pageOffsets)

        ' the table: objects in use only, in file order, with their /Type
        Dim ids() As Integer = Nothing, gens() As Integer = Nothing, offs() As Long = Nothing, types() As String = Nothing, count As Integer
        Assert.True(pdf.PDFread_GetResourceInfoArrays(pdfPath, ids, gens, offs, types, count))
        Assert.Equal({1, 5, 2, 3, 4, 7}, ids)
        Assert.Equal({offsets(1), offsets(5), offsets(2), offsets(3), offsets(4), offsets(7)}, offs)
        Assert.Equal({"/Catalog", "/Page", "/Pages", "/Page", "/Pages", ""}, types)

        Dim w, h, rot As Integer
        Assert.True(pdf.PDFread_GetPageInfo(pdfPath, pageOffsets(0), w, h, rot))
        Assert.Equal({612, 792, 90}, {w, h, rot})
        Assert.True(pdf.PDFread_GetPageInfo(pdfPath, pageOffsets(1), w, h, rot))
        Assert.Equal({200, 100, 0}, {w, h, rot})
    End Sub

End Class
