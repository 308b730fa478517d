Public Class frmMPInputBox
End Class
