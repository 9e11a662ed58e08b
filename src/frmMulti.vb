''' <summary>
''' Collects image and list files from an open dialog or from files dropped on ListView1, and picks
''' an output folder shown in Text1. Each of the four convert buttons calls one module routine, for
''' single or multi PDF or XPS output, with no arguments.
''' </summary>
Public Class frmMulti

    Private Sub btnAddFiles_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddFiles.Click
        Dim selPath As String = "", selFiles(0) As String, selCount As Integer
        ' The dialog starts in JPEGtoPDF_LastPath. Only a confirmed selection updates that path
        ' and adds the chosen files.
        If CmDlgDLL_ShowOpen("Images and lists", "*.jpg;*.jpeg;*.jpe;*.jp2;*.jpf;*.j2k;*.png;*.bmp;*.gif;*.tif;*.tiff;*.wmf;*.emf;*.xps;*.cbz;*.txt;*.lst", Me, selPath, selFiles, selCount, True, JPEGtoPDF_LastPath) Then
            JPEGtoPDF_LastPath = selPath
            JPEGtoPDF_AddFiles(selPath, selFiles, selCount)
        End If
    End Sub

    Private Sub ListView1_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles ListView1.DragEnter
        ' Without a Copy effect the drop is refused and DragDrop never fires. Data that is not a
        ' file list is ignored.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub ListView1_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles ListView1.DragDrop
        Dim droppedFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        ' Sorting first makes files join in name order rather than in the order the shell supplied
        ' them.
        JPEGtoPDF_Array_SortFileNames(droppedFiles, droppedFiles.Length)
        JPEGtoPDF_AddDroppedFiles(droppedFiles, droppedFiles.Length)
    End Sub

    Private Sub btnOutputFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOutputFolder.Click
        Dim selPath As String = CmDlgDLL_ShowOpenFolder(Me, "Write the files to...", Text1.Text)
        ' An empty result, as from a cancelled dialog, keeps the current folder.
        If selPath <> "" Then Text1.Text = selPath
    End Sub

    Private Sub btnConvertSinglePDF_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvertSinglePDF.Click
        JPEGtoPDF_Convert_SinglePDF()
    End Sub

    Private Sub btnConvertMultiPDF_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvertMultiPDF.Click
        JPEGtoPDF_Convert_MultiPDF()
    End Sub

    Private Sub btnConvertSingleXPS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvertSingleXPS.Click
        JPEGtoPDF_Convert_SingleXPS()
    End Sub

    Private Sub btnConvertMultiXPS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConvertMultiXPS.Click
        JPEGtoPDF_Convert_MultiXPS()
    End Sub

End Class
