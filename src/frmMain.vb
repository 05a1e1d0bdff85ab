Public Class frmMain
End Class
