Public Class Serializer
End Class
