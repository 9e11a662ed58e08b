Namespace My
    Partial Friend Class MyApplication

        ' Started with paths, the program converts them to one PDF with the form's defaults and
        ' exits without showing the window.
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            If e.CommandLine.Count = 0 Then Return
            Dim paths() As String = e.CommandLine.ToArray()
            JPEGtoPDF_InCMDmode = True
            JPEGtoPDF_Array_SortFileNames(paths, paths.Length)
            JPEGtoPDF_AddDroppedFiles(paths, paths.Length)
            JPEGtoPDF_Convert_SinglePDF()
            e.Cancel = True
        End Sub

    End Class
End Namespace
