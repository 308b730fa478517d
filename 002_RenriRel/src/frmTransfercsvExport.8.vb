Partial Public Class frmTransfercsvExport
    Public Enum Type
        Orderexport
    End Enum
End Class
