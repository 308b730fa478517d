' Stand-in for the maker's library LexCom and Lexware's SQL Anywhere database: each company (Mandant) is
' one SQLite file (schema LexwareSchema.sql); SQL Anywhere's dialect is rewritten or added as functions.
Imports System.Configuration
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Sap.Data.SQLAnywhere

Namespace LexCom

    Public Class LexCommException
        Inherits Exception
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class LexComm
        Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private _conn As SQLiteConnection
        Private ReadOnly _types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The schema alone, in memory (connected at the first read without a company).
        Private Shared ReadOnly EmptyCompany As New LexComm("") With {.Company = ":memory:"}

        Public Sub New(auth As String)
        End Sub

        Public Property Company As String

        ' The company files lie in the folder of the setting LexwareCompanyFolder (.config), by default
        ' %AppData%\TormeLio\RenriRel\Lexware; a company's name is its file name without ".db".
        Private Shared Function CompanyFile(Optional name As String = "") As String
            Dim folder As String = ConfigurationManager.AppSettings("LexwareCompanyFolder")
            If String.IsNullOrEmpty(folder) Then
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TormeLio", "RenriRel", "Lexware")
            End If
            folder = Environment.ExpandEnvironmentVariables(folder)
            Return If(name = "", folder, Path.Combine(folder, name & ".db"))
        End Function

        Public ReadOnly Property CompanyPaths As Collection
            Get
                Dim c As New Collection
                If Directory.Exists(CompanyFile()) Then
                    Dim files() As String = Directory.GetFiles(CompanyFile(), "*.db")
                    Array.Sort(files)
                    For Each f In files
                        c.Add(Path.GetFileNameWithoutExtension(f))
                    Next
                End If
                Return c
            End Get
        End Property

        ' Opens the company named by Company; a missing or empty file gets the schema and seed first.
        Public Function ConnectToCompany() As Boolean
            If String.IsNullOrEmpty(Company) Then Return False
            Dim conn As SQLiteConnection = Nothing
            Try
                Directory.CreateDirectory(CompanyFile())
                conn = Open(If(Company = ":memory:", Company, CompanyFile(Company)), False)
                Using cmd As New SQLiteCommand("SELECT COUNT(*) FROM sqlite_master", conn)
                    If CLng(cmd.ExecuteScalar()) = 0 Then
                        Using r As New StreamReader(GetType(LexComm).Assembly.GetManifestResourceStream("LexwareSchema.sql"))
                            cmd.CommandText = "BEGIN;" & r.ReadToEnd() & ";COMMIT;"
                        End Using
                        cmd.ExecuteNonQuery()
                    End If
                End Using
                If _conn IsNot Nothing Then _conn.Dispose()
                _conn = conn
                _types.Clear()
                Return True
            Catch ex As Exception
                If conn IsNot Nothing Then conn.Dispose()
                Return False
            End Try
        End Function

        Public Function TestConnectToCompany(name As String) As Boolean
            Try
                Using conn As SQLiteConnection = Open(CompanyFile(name), True), cmd As New SQLiteCommand("SELECT COUNT(*) FROM FK_Firma", conn)
                    cmd.ExecuteScalar()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function Open(file As String, failIfMissing As Boolean) As SQLiteConnection
            Dim conn As New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = file, .FailIfMissing = failIfMissing}.ToString)
            conn.Open()
            ' SQL Anywhere functions SQLite lacks: IFNULL(a, b, c) = IF a IS NULL THEN b ELSE c, STR(number[, length[,
            ' decimals]]), CHARINDEX(needle, haystack) (1-based, 0 when absent), ISNUMERIC(x) (1/0).
            Bind(conn, "ifnull", 3, Function(a) If(IsDBNull(a(0)), a(1), a(2)))
            For n = 1 To 3
                Bind(conn, "str", n, AddressOf Str)
            Next
            Bind(conn, "charindex", 2, Function(a) If(IsDBNull(a(0)) OrElse IsDBNull(a(1)), DBNull.Value, CObj(CStr(a(1)).IndexOf(CStr(a(0)), StringComparison.OrdinalIgnoreCase) + 1)))
            Bind(conn, "isnumeric", 1, Function(a) If(Not IsDBNull(a(0)) AndAlso Double.TryParse(Convert.ToString(a(0), CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, 0.0), 1, 0))
            Return conn
        End Function

        Private Shared Sub Bind(conn As SQLiteConnection, name As String, args As Integer, f As Func(Of Object(), Object))
            conn.BindFunction(New SQLiteFunctionAttribute(name, args, FunctionType.Scalar), New SQLiteInvokeDelegate(Function(n, a) f(a)), Nothing)
        End Sub

        Private Shared Function Str(a() As Object) As Object
            If IsDBNull(a(0)) Then Return DBNull.Value
            Dim len As Integer = If(a.Length > 1, CInt(a(1)), 10), dec As Integer = If(a.Length > 2, CInt(a(2)), 0)
            Dim s As String = Math.Round(Convert.ToDouble(a(0), CultureInfo.InvariantCulture), dec, MidpointRounding.AwayFromZero).ToString("F" & dec, CultureInfo.InvariantCulture)
            Return If(s.Length > len, New String("*"c, len), s.PadLeft(len))
        End Function

        ' Rewrites SQL Anywhere syntax outside string literals: ISNULL( -> coalesce(, SELECT FIRST -> SELECT (the
        ' callers take the first row anyway), IF c THEN a ELSE b ENDIF -> CASE WHEN .. END, owner prefix F1./DBA.
        ' dropped, + beside a non-numeric text literal or between CHAR() calls -> ||, COLLATE NOCASE after a
        ' compared ISNULL(..); inside literals the escapes \\, \n, \xHH are resolved.
        Private Shared Function Translate(sql As String) As String
            Dim p() As String = Regex.Split(sql, "('(?:[^']|'')*')")
            Dim ic As RegexOptions = RegexOptions.IgnoreCase
            Dim caseIf As Boolean = Regex.IsMatch(sql, "\bENDIF\b", ic)
            For i = 0 To p.Length - 1 Step 2
                p(i) = Regex.Replace(p(i), "\bISNULL\s*\(", "coalesce(", ic)
                p(i) = Regex.Replace(p(i), "\b(SELECT\s+(?:DISTINCT\s+)?)FIRST\b", "$1", ic)
                p(i) = Regex.Replace(p(i), "\b(?:F1|DBA)\.(?=(?:FK|LX|BH)_)", "", ic)
                p(i) = Regex.Replace(p(i), "(\bCHAR\s*\(\s*\d+\s*\))\s*\+(?=\s*CHAR\s*\()", "$1||", ic)
                If caseIf Then p(i) = Regex.Replace(Regex.Replace(p(i), "\bENDIF\b", "END", ic), "\bIF\b", "CASE WHEN", ic)
            Next
            For i = 1 To p.Length - 1 Step 2
                If Not Regex.IsMatch(p(i), "^'\s*-?\d+([.,]\d+)?\s*'$") Then
                    p(i - 1) = Regex.Replace(p(i - 1), "\+\s*$", "|| ")
                    p(i + 1) = Regex.Replace(p(i + 1), "^\s*\+", " ||")
                End If
                p(i) = Regex.Replace(p(i), "\\(\\|n|x[0-9A-Fa-f]{2})", Function(m) If(m.Value = "\\", "\", If(m.Value = "\n", vbLf, ChrW(Convert.ToInt32(m.Value.Substring(2), 16)).ToString)))
            Next
            Return Regex.Replace(String.Concat(p), "(coalesce\((?:[^()']|'(?:[^']|'')*'|\((?:[^()']|'(?:[^']|'')*')*\))*\))(?=\s*(?:=|<>|!=))", "$1 COLLATE NOCASE")
        End Function

        ' Runs one statement with positional values; any failure raises LexCommException with the SQL text. Without
        ' a connected company (a first start) a write raises it too, while reads answer as an empty company would:
        ' GetTable the query's columns without rows (so GetRow and GetValue give Nothing), CheckExistance False.
        Private Function Run(Of T)(sql As String, work As Func(Of SQLiteCommand, T), ParamArray values() As Object) As T
            If _conn Is Nothing Then Throw New LexCommException("Keine Verbindung zu einem Mandanten. SQL: " & sql)
            SyncLock _conn
                Try
                    Using cmd As New SQLiteCommand(Translate(sql), _conn)
                        For Each v In values
                            cmd.Parameters.Add(New SQLiteParameter With {.Value = If(v, DBNull.Value)})
                        Next
                        Return work(cmd)
                    End Using
                Catch ex As Exception When Not TypeOf ex Is LexCommException
                    Throw New LexCommException("SQL-Fehler: " & ex.Message & " SQL: " & sql, ex)
                End Try
            End SyncLock
        End Function

        Public Function GetTable(sql As String) As DataTable
            If _conn Is Nothing Then Return If(EmptyCompany._conn IsNot Nothing OrElse EmptyCompany.ConnectToCompany(), EmptyCompany.GetTable(sql).Clone, New DataTable)
            Return Run(sql, Function(c)
                                Dim t As New DataTable
                                Using da As New SQLiteDataAdapter(c)
                                    da.Fill(t)
                                End Using
                                Return t
                            End Function)
        End Function

        Public Function GetRow(sql As String) As DataRow
            Dim t As DataTable = GetTable(sql)
            Return If(t.Rows.Count > 0, t.Rows(0), Nothing)
        End Function

        ' First column of the first row, Nothing without a row. NULL comes back as "" for a text column, 0 for a
        ' number, 1970-01-01 for a date and Nothing for an expression without a type, never as DBNull.
        Public Function GetValue(sql As String, Optional autoFix As Boolean = False) As Object
            Dim r As DataRow = GetRow(sql)
            If r Is Nothing Then Return Nothing
            If Not IsDBNull(r(0)) Then Return r(0)
            Select Case Type.GetTypeCode(r.Table.Columns(0).DataType)
                Case TypeCode.String
                    Return ""
                Case TypeCode.DateTime
                    Return New Date(1970, 1, 1)
                Case TypeCode.Object, TypeCode.DBNull
                    Return Nothing
                Case Else
                    Return 0
            End Select
        End Function

        Public Function GetValue(table As String, where As String, column As String) As Object
            Return GetValue("SELECT " & column & " FROM " & table & " WHERE " & where)
        End Function

        Public Function CheckExistance(sql As String) As Boolean
            If _conn Is Nothing Then Return False
            Return Run(sql, Function(c)
                                Using rd = c.ExecuteReader()
                                    Return rd.Read()
                                End Using
                            End Function)
        End Function

        Public Function CheckExistance(table As String, where As String) As Boolean
            Return CheckExistance("SELECT * FROM " & table & " WHERE " & where)
        End Function

        Public Sub ExecuteNonQuery(sql As String)
            Run(sql, Function(c) c.ExecuteNonQuery())
        End Sub

        ' Commands of LexCommandBuilder: "INSERT INTO t (a,b) VALUES(?,?)" or "UPDATE t SET a=?,b=? WHERE ..";
        ' each value is converted for its column's declared type (else its SADbType).
        Public Sub ExecuteNonQuery(cmd As SACommand)
            Dim m As Match = Regex.Match(cmd.CommandText, "^\s*(?:INSERT\s+INTO\s+(\S+)\s*\(([^)]*)\)|UPDATE\s+(\S+)\s+SET\s+(.*?)\s+WHERE\s)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim table As String = m.Groups(1).Value & m.Groups(3).Value
            Dim cols() As String = (m.Groups(2).Value & m.Groups(4).Value).Replace("=?", "").Split(","c)
            Dim values(cmd.Parameters.Count - 1) As Object
            For i = 0 To values.Length - 1
                values(i) = ToParam(cmd.Parameters(i), If(m.Success AndAlso i < cols.Length, ColumnType(table, cols(i).Trim), Nothing))
            Next
            Run(cmd.CommandText, Function(c) c.ExecuteNonQuery(), values)
        End Sub

        Private Function ColumnType(table As String, column As String) As String
            If Not _types.ContainsKey(table) Then
                _types(table) = ""
                For Each r As DataRow In GetTable("PRAGMA table_info(" & table & ")").Rows
                    _types(table & "." & r("name")) = r("type").ToString
                Next
            End If
            Dim t As String = Nothing
            _types.TryGetValue(table & "." & column, t)
            Return t
        End Function

        ' Lenient like SQL Anywhere: Nothing/DBNull -> NULL, Booleans -> 1/0, for number and date columns ""
        ' -> NULL and strings parsed (current culture, then invariant); dates are stored as yyyy-MM-dd HH:mm:ss.fff.
        Private Shared Function ToParam(p As SAParameter, declType As String) As Object
            Dim v As Object = p.Value
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
            If TypeOf v Is [Enum] OrElse TypeOf v Is Decimal Then v = System.Convert.ToDouble(v)
            Dim kind As String = If(String.IsNullOrEmpty(declType), p.SADbType.ToString, declType).ToUpperInvariant
            Dim s As String = If(TypeOf v Is String, CStr(v).Trim, Nothing)
            If kind.Contains("INT") OrElse kind.Contains("DOUBLE") Then
                Dim d As Double, b As Boolean
                If s Is Nothing Then Return v
                If s = "" Then Return Nothing
                If Boolean.TryParse(s, b) Then Return If(b, 1, 0)
                If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) OrElse Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                Return s
            ElseIf kind.Contains("TIME") OrElse kind.Contains("DATE") Then
                Dim d As Date
                If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
                s = If(s, CStr(v))
                If s = "" Then Return Nothing
                If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
                Throw New LexCommException("Kein Datum: '" & s & "' (" & kind & ")")
            End If
            If TypeOf v Is Date Then Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
            Return System.Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Public Function GetMax(table As String, column As String, Optional where As String = "") As Integer
            Dim v As Object = GetValue("SELECT MAX(" & column & ") FROM " & table & If(where = "", "", " WHERE " & where))
            Return If(IsNumeric(v), CInt(v), 0)
        End Function

        ' Next number of the range key (KD or a document code) from STANDIN_NUMMERNKREIS; advance moves the
        ' range on. "-1" when there is no such range or no connection.
        Public Function NumberRegionNextValue(key As String, advance As Boolean) As String
            Try
                Dim n As Object = Run("SELECT lNaechsteNr FROM STANDIN_NUMMERNKREIS WHERE szKuerzel = ?", Function(c) c.ExecuteScalar(), key)
                If n Is Nothing OrElse IsDBNull(n) Then Return "-1"
                If advance Then Run("UPDATE STANDIN_NUMMERNKREIS SET lNaechsteNr = lNaechsteNr + 1 WHERE szKuerzel = ?", Function(c) c.ExecuteNonQuery(), key)
                Return CStr(n)
            Catch ex As LexCommException
                Return "-1"
            End Try
        End Function
    End Class

End Namespace
