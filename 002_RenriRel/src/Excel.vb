Public Class Excel
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    Public Event ProgressBar(ByVal max As Integer, ByVal inc As Integer)
End Class
