' Stand-in for the maker's licence library LexLicUpd, which can't be had here. It stands in for the
' licence server and always refuses: License stays Nothing, and no licence file or key is ever taken
' as valid. A test that begins behind the licence check assigns a License object of its own.
Namespace LexLicUpd

    Public Class License
        Public Property Name As String
        Public Property Code As String
        Public Property LicenseType As Integer
        Public Property UseCounter As Integer
        Public Property UseLimit As Integer
        Public Property GUID As String
    End Class

    Public Class Licenser
        Public Property License As License

        Public Sub New(assembly As System.Reflection.Assembly, product As String)
        End Sub
    End Class

    ' Constructed only; the program calls no member of it.
    Public Class Updater
        Public Sub New(assembly As System.Reflection.Assembly, product As String)
        End Sub
    End Class

End Namespace
