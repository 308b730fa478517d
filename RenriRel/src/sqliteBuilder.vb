''' <summary>
''' Stores field and value pairs in two parallel collections, then builds one SQL INSERT string that
''' single-quotes each name and value, doubles any embedded quotes and keeps the order the pairs
''' were added.
''' </summary>
Public Class sqliteBuilder
    Dim _fields As New Collection()
    Dim _values As New Collection

    Public Sub AddParameter(field As String, value As String)
        _fields.Add(field)
        _values.Add(value)
    End Sub

    Public Function InsertCommand(table As String) As String
        Dim fld As String = ""
        Dim vals As String = ""
        For Each item As String In _fields
            ' A comma goes before each item except the first.
            If fld <> "" Then
                fld = fld & ","
            End If
            ' For the fields a and it's, fld ends as 'a','it''s'.
            fld = fld & "'" & item.Replace("'", "''") & "'"
        Next

        For Each item As String In _values
            If vals <> "" Then
                vals = vals & ","
            End If
            vals = vals & "'" & item.Replace("'", "''") & "'"
        Next

        Return "INSERT INTO " & table & " (" & fld & ") VALUES (" & vals & ")"

    End Function
End Class
