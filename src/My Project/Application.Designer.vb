Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.IxleNix.frmMulti
        End Sub
    End Class
End Namespace
