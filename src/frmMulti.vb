Public Class frmMulti

End Class
