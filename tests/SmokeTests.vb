Public Class StartTests
    <Fact>
    Public Sub MainFormHoldsTheControlsTheJobsRead()
        Dim f = IxleNix.My.MyProject.Forms.frmMulti
        Assert.Equal("8.5", f.Text2.Text)
        Assert.Equal("11", f.Text4.Text)
        Assert.True(f.rdoUseImageFolder.Checked)
    End Sub
End Class
