Imports System.IO
Imports System.Text

''' <summary>
''' Reads and writes workbooks through Excel's object model, late bound on
''' CreateObject("Excel.Application"). Open turns the first sheet into delimited text for the
''' inherited csvImport, so ImportOrders and ImportItems map its rows through the same profile
''' columns as a CSV file, and the Message event is csvImport's.
''' </summary>
Public Class Excel
    Inherits csvImport

    Public Event ProgressBar(ByVal max As Integer, ByVal inc As Integer)

    Public Enum ExcelVersion
        keinExcel
        Lower2003
        Excel2003
        Excel2007
        Excel2010
        Excel2013
        Excel2016
    End Enum

    Private app As Object
    Private wb As Object
    Private sheet As DataTable

    ''' <summary>
    ''' Excel is started on first use and kept until CloseApp.
    ''' </summary>
    Private Function GetApp() As Object
        If app Is Nothing Then app = CreateObject("Excel.Application")
        Return app
    End Function

    Public ReadOnly Property Version As ExcelVersion
        Get
            Try
                Select Case CInt(Val(GetApp().Version))
                    Case Is >= 16 : Return ExcelVersion.Excel2016
                    Case 15 : Return ExcelVersion.Excel2013
                    Case 14 : Return ExcelVersion.Excel2010
                    Case 12 : Return ExcelVersion.Excel2007
                    Case 11 : Return ExcelVersion.Excel2003
                    Case Else : Return ExcelVersion.Lower2003
                End Select
            Catch ex As Exception
                Return ExcelVersion.keinExcel
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Opens the workbook and reads its first sheet (with ExcelSkipHidden the first visible one,
    ''' without hidden rows and columns) into ImportSheet's table, with columns named A, B, ...
    ''' The same rows go to csvImport as quoted fields joined by the delimiter of the profile's
    ''' csvType; line breaks in a cell travel as "&lt;BR&gt;", which csvImport turns back.
    ''' </summary>
    Public Overloads Function Open(ByVal path As String, ByVal [readOnly] As Boolean, ByVal password As String) As Boolean
        Try
            GetApp().DisplayAlerts = False
            wb = app.Workbooks.Open(path, ReadOnly:=[readOnly], Password:=password)
            Dim ws As Object = wb.Worksheets(1)
            If selectedProfile.ExcelSkipHidden Then
                For Each ws In wb.Worksheets
                    If ws.Visible = -1 Then Exit For
                Next
            End If
            Dim t As String = selectedProfile.csvType.ToString
            Dim d As String = If(t.Contains("komma"), ",", If(t.Contains("semikolon"), ";", If(t.Contains("pipe"), "|", vbTab)))
            Dim sw As New StreamWriter(New MemoryStream, Encoding.UTF8)
            sheet = New DataTable
            For c As Integer = 1 To ws.UsedRange.Column + ws.UsedRange.Columns.Count - 1
                If Not (selectedProfile.ExcelSkipHidden AndAlso ws.Columns(c).Hidden) Then sheet.Columns.Add(ColName(c)).ExtendedProperties("c") = c
            Next
            For r As Integer = 1 To ws.UsedRange.Row + ws.UsedRange.Rows.Count - 1
                If selectedProfile.ExcelSkipHidden AndAlso ws.Rows(r).Hidden Then Continue For
                Dim row As DataRow = sheet.Rows.Add()
                For Each col As DataColumn In sheet.Columns
                    row(col) = ws.Cells(r, col.ExtendedProperties("c")).Value & ""
                Next
                sw.WriteLine(String.Join(d, Array.ConvertAll(row.ItemArray, Function(v) """" & v.Replace("""", """""").Replace(vbCr, "").Replace(vbLf, "<BR>") & """")))
            Next
            sw.Flush()
            Return MyBase.Open(sw)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function ColName(ByVal c As Integer) As String
        Return If(c > 26, ColName((c - 1) \ 26), "") & Chr(65 + (c - 1) Mod 26)
    End Function

    Public Function ImportSheet() As DataTable
        Return sheet
    End Function

    Public Sub Save()
        wb.Save()
    End Sub

    Public Shadows Sub Close()
        wb.Close(False)
        MyBase.close()
    End Sub

    Public Sub CloseApp()
        If app IsNot Nothing Then app.Quit()
        app = Nothing
    End Sub

    Public Sub ExportClients(ByVal dt As DataTable, ByVal sheetNo As Integer)
        WriteTable(wb.Worksheets(sheetNo), dt.Columns, dt.Select, 1)
    End Sub

    Public Sub ExportItems(ByVal dt As DataTable, ByVal sheetNo As Integer)
        WriteTable(wb.Worksheets(sheetNo), dt.Columns, dt.Select, 1)
    End Sub

    Public Sub ExportLLs(ByVal dt As DataTable, ByVal sheetNo As Integer)
        WriteTable(wb.Worksheets(sheetNo), dt.Columns, dt.Select, 1)
    End Sub

    ''' <summary>
    ''' Sheet 1 gets the order head in rows 1 and 2 and its positions from row 4 on.
    ''' </summary>
    Public Sub ExportOrder(ByVal order As DataRow, ByVal positions As DataTable)
        WriteTable(wb.Worksheets(1), order.Table.Columns, {order}, 1)
        WriteTable(wb.Worksheets(1), positions.Columns, positions.Select, 4)
    End Sub

    ''' <summary>
    ''' Writes the customer's header line for the backlog list into row sheetRow of sheet 1 and
    ''' returns the next row.
    ''' </summary>
    Public Function ExportKunde1063(ByVal row As DataRow, ByVal sheetRow As Integer, ByVal dateFrom As Date, ByVal dateTo As Date) As Integer
        Dim ws As Object = wb.Worksheets(1)
        ws.Cells(sheetRow, 1).Value = row("KundenNr")
        ws.Cells(sheetRow, 2).Value = row("Anschrift")
        ws.Cells(sheetRow, 3).Value = "Lieferrückstände vom " & dateFrom.ToString("dd.MM.yyyy") & " bis " & dateTo.ToString("dd.MM.yyyy")
        Return sheetRow + 1
    End Function

    ''' <summary>
    ''' Writes one backlog position into row sheetRow of sheet 1 and returns the next row.
    ''' </summary>
    Public Function Export1063(ByVal row As DataRow, ByVal sheetRow As Integer) As Integer
        Dim ws As Object = wb.Worksheets(1)
        Dim c As Integer = 1
        For Each f As String In {"AuftragsNr", "szUserdefined2", "ArtikelNr", "Artikel_Bezeichnung", "tsLieferTermin", "Restmenge"}
            ws.Cells(sheetRow, c).Value = If(IsDBNull(row(f)), Nothing, row(f))
            c += 1
        Next
        Return sheetRow + 1
    End Function

    ''' <summary>
    ''' Writes the column names into row startRow and the rows below it, one cell per column.
    ''' </summary>
    Private Sub WriteTable(ByVal ws As Object, ByVal columns As DataColumnCollection, ByVal rows As DataRow(), ByVal startRow As Integer)
        RaiseEvent ProgressBar(rows.Length, 0)
        For c As Integer = 0 To columns.Count - 1
            ws.Cells(startRow, c + 1).Value = columns(c).ColumnName
        Next
        For Each row As DataRow In rows
            startRow += 1
            For c As Integer = 0 To columns.Count - 1
                ws.Cells(startRow, c + 1).Value = If(IsDBNull(row(c)), Nothing, row(c))
            Next
            RaiseEvent ProgressBar(0, 1)
        Next
    End Sub

End Class
