Public Class XMLAldavel
End Class
