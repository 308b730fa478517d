Public Class frmTransferInput
End Class
