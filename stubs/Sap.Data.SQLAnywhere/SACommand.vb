' Stand-in for SAP's ADO.NET provider Sap.Data.SQLAnywhere, which can't be had here: only the
' command, parameter and type names the program uses. LexCom's stand-in runs these commands on SQLite.
Namespace Sap.Data.SQLAnywhere

    Public Enum SADbType
        VarChar
        NVarChar
        [Integer]
        [Double]
        TimeStamp
        DateTime
        [Date]
        Time
    End Enum

    Public Class SAParameter
        Public Property ParameterName As String
        Public Property Value As Object
        Public Property SADbType As SADbType = SADbType.VarChar

        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    Public Class SACommand
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New List(Of SAParameter)

        Public Sub New(commandText As String)
            Me.CommandText = commandText
        End Sub
    End Class

End Namespace
