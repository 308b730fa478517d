' Constructed only as frmTransferImport's HettichXML field; no member is used and no FileType selects it, so an empty class is enough.
Public Class XMLHettich
End Class
