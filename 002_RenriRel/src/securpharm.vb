Public Class securpharm
End Class
