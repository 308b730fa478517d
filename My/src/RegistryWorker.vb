Imports Microsoft.Win32

''' <summary>
''' The program's settings store: values under HKEY_CURRENT_USER\Software\ + the path it is given
''' (under Mono the registry is kept in a file store). The C variants keep the value encoded through
''' Encryption; ReadC gives back the plain value.
''' </summary>
Public Class RegistryWorker
    Private Shared _path As String

    Public Sub New(path As String)
        _path = "Software\" & path
    End Sub

    Private Shared Function OpenKey(subKey As String) As RegistryKey
        If String.IsNullOrEmpty(subKey) Then Return Registry.CurrentUser.CreateSubKey(_path)
        Return Registry.CurrentUser.CreateSubKey(_path & "\" & subKey)
    End Function

    Public Function Read(key As String, Optional defaultValue As Object = Nothing, Optional subKey As String = "") As String
        Using k = OpenKey(subKey)
            Return CStr(k.GetValue(key, defaultValue))
        End Using
    End Function

    Public Sub Save(key As String, value As Object, Optional subKey As String = "")
        Using k = OpenKey(subKey)
            k.SetValue(key, CStr(value))
        End Using
    End Sub

    Public Function ReadC(key As String, Optional defaultValue As Object = Nothing) As String
        Dim value = Read(key)
        If String.IsNullOrEmpty(value) Then Return CStr(defaultValue)
        Return New Encryption().decodeString(value)
    End Function

    Public Shared Sub SaveC(key As String, value As Object)
        Using k = OpenKey("")
            k.SetValue(key, New Encryption().encodeString(CStr(value)))
        End Using
    End Sub

    ''' <summary>The number of file licences used: the file counter "lf".</summary>
    Public Function GetUserCount() As Integer
        Return CInt(ReadC("lf", "0"))
    End Function
End Class
