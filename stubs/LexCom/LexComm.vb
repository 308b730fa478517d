' Stand-in for the maker's library LexCom and Lexware's SQL Anywhere database, which can't be had
' here. (Skeleton: signatures only, to be filled.)
Imports Sap.Data.SQLAnywhere

Namespace LexCom

    Public Class LexCommException
        Inherits Exception
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class LexComm
        Public Sub New(auth As String)
        End Sub
        Public Property Company As String
        Public ReadOnly Property CompanyPaths As Collection
            Get
                Throw New NotImplementedException
            End Get
        End Property
        Public Function ConnectToCompany() As Boolean
            Throw New NotImplementedException
        End Function
        Public Function TestConnectToCompany(name As String) As Boolean
            Throw New NotImplementedException
        End Function
        Public Function GetValue(sql As String, Optional autoFix As Boolean = False) As Object
            Throw New NotImplementedException
        End Function
        Public Function GetValue(table As String, where As String, column As String) As Object
            Throw New NotImplementedException
        End Function
        Public Function CheckExistance(sql As String) As Boolean
            Throw New NotImplementedException
        End Function
        Public Function CheckExistance(table As String, where As String) As Boolean
            Throw New NotImplementedException
        End Function
        Public Function GetTable(sql As String) As DataTable
            Throw New NotImplementedException
        End Function
        Public Function GetRow(sql As String) As DataRow
            Throw New NotImplementedException
        End Function
        Public Sub ExecuteNonQuery(sql As String)
            Throw New NotImplementedException
        End Sub
        Public Sub ExecuteNonQuery(cmd As SACommand)
            Throw New NotImplementedException
        End Sub
        Public Function GetMax(table As String, column As String, Optional where As String = "") As Integer
            Throw New NotImplementedException
        End Function
        Public Function NumberRegionNextValue(key As String, advance As Boolean) As String
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
