Imports Sap.Data.SQLAnywhere

''' <summary>
''' Holds column names, values and parameter types in three parallel 1-based collections, which
''' AddParameter keeps in step, and builds positional INSERT or UPDATE commands from them.
''' </summary>
Public Class LexCommandBuilder
    Private _fields, _values, _types As Collection
    Sub New()
        _fields = New Collection()
        _values = New Collection()
        _types = New Collection()
    End Sub

    ''' <summary>
    ''' True once at least one parameter has been added.
    ''' </summary>
    Public ReadOnly Property issetValue As Boolean
        Get
            Return IIf(_fields.Count > 0, True, False)
        End Get
    End Property

    Public Sub AddParameter(ByVal field As String, ByVal value As Object, Optional ByVal type As SADbType = SADbType.NVarChar)

        Me._fields.Add(field)
        Me._values.Add(value)
        Me._types.Add(type)
    End Sub

    Public Function InsertCommand(table As String) As SACommand
        Dim query As String = ""
        Dim fields, values As String
        fields = ""
        values = ""

        ' Each field gets one "?" placeholder, and the empty check skips the comma before the
        ' first. Example: fields A,B give "(A,B) VALUES(?,?)".
        For Each r As String In Me._fields
            If fields <> "" Then
                fields &= ","
                values &= ","
            End If

            fields &= r
            values &= "?"
        Next

        query = "INSERT INTO " & table &
                " (" & fields & ") "
        query &= "VALUES(" & values & ")"

        Dim cmd As SACommand = New SACommand(query)
        ' Parameters have no names, so they bind by position; adding them in collection order
        ' keeps each value on its own placeholder.
        For i As Integer = 1 To _values.Count
            Dim param As New SAParameter("", _values(i))
            query &= ",'" & _values(i) & "'"
            param.SADbType = _types(i)
            cmd.Parameters.Add(param)
        Next

        Return cmd

    End Function

    ''' <summary>
    ''' whereClause goes into the SQL text as given and gets no parameter.
    ''' </summary>
    Public Function UpdateCommand(table As String, whereClause As String) As SACommand
        Dim query As String = ""
        Dim fields As String
        fields = ""

        For Each r As String In Me._fields
            If fields <> "" Then

                fields &= ","
            End If

            fields &= r & "=?"
        Next

        query = "UPDATE " & table &
                " SET " & fields &
                " WHERE " & whereClause

        Dim cmd As SACommand = New SACommand(query)
        Dim param As SAParameter

        For i As Integer = 1 To _values.Count
            Dim field As String = _fields(i)
            ' Unlike InsertCommand, each value is converted to a string before its type is set.
            param = New SAParameter("", CStr(_values(i)))
            param.SADbType = _types(i)
            cmd.Parameters.Add(param)
        Next

        Return cmd
    End Function
End Class
