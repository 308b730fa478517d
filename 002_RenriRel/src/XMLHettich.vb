Public Class XMLHettich
End Class
