' Stand-in for Microsoft Excel's automation server "Excel.Application", which can't be had here.
' RenriRel's Excel class makes it late bound through CreateObject("Excel.Application"); under Mono
' that finds the class below by its ProgId in the program's folder. It holds only the members the
' Excel class calls, and opens and saves .xlsx workbooks through ClosedXML, so an import reads the
' user's file. Indexes are 1-based as in Excel.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace ExcelStandIn

    <ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ' ClosedXML reads neither a password-protected workbook nor an .xls file; both throw here.
        Public Function Open(Filename As String, Optional [ReadOnly] As Boolean = False, Optional Password As String = "") As Workbook
            Return New Workbook(New XLWorkbook(Filename))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly wb As XLWorkbook
        Public ReadOnly Property Worksheets As New Sheets

        Friend Sub New(wb As XLWorkbook)
            Me.wb = wb
            For Each ws As IXLWorksheet In wb.Worksheets
                Worksheets.list.Add(New Worksheet(ws))
            Next
        End Sub

        Public Sub Save()
            wb.Save()
        End Sub

        Public Sub Close(Optional SaveChanges As Boolean = False)
            If SaveChanges Then wb.Save()
            wb.Dispose()
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Friend ReadOnly list As New List(Of Worksheet)

        Default Public ReadOnly Property Item(index As Integer) As Worksheet
            Get
                Return list(index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly ws As IXLWorksheet

        Friend Sub New(ws As IXLWorksheet)
            Me.ws = ws
        End Sub

        ' XlSheetVisibility: -1 visible, 0 hidden.
        Public ReadOnly Property Visible As Integer
            Get
                Return If(ws.Visibility = XLWorksheetVisibility.Visible, -1, 0)
            End Get
        End Property

        Public Function Cells(row As Integer, column As Integer) As Range
            Return New Range(ws, row, column, row, column)
        End Function

        Public Function Rows(row As Integer) As Range
            Return New Range(ws, row, 1, row, XLHelper.MaxColumnNumber)
        End Function

        Public Function Columns(column As Integer) As Range
            Return New Range(ws, 1, column, XLHelper.MaxRowNumber, column)
        End Function

        ' Spans from A1 to the last used cell (an empty sheet gives A1).
        Public ReadOnly Property UsedRange As Range
            Get
                Dim last As IXLCell = ws.LastCellUsed()
                If last Is Nothing Then Return Cells(1, 1)
                Return New Range(ws, 1, 1, last.Address.RowNumber, last.Address.ColumnNumber)
            End Get
        End Property
    End Class

    Public Class Range
        Private ReadOnly ws As IXLWorksheet
        Private ReadOnly r1, c1, r2, c2 As Integer

        Friend Sub New(ws As IXLWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.ws = ws : Me.r1 = r1 : Me.c1 = c1 : Me.r2 = r2 : Me.c2 = c2
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return r1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return c1
            End Get
        End Property

        ' The number of cells, so Rows.Count and Columns.Count give the number of rows and columns.
        Public ReadOnly Property Count As Integer
            Get
                Return (r2 - r1 + 1) * (c2 - c1 + 1)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(ws, r1, c1, r2, c1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(ws, r1, c1, r1, c2)
            End Get
        End Property

        ' Only for a whole row (Worksheet.Rows) or a whole column (Worksheet.Columns).
        Public ReadOnly Property Hidden As Boolean
            Get
                Return If(c2 = XLHelper.MaxColumnNumber, ws.Row(r1).IsHidden, ws.Column(c1).IsHidden)
            End Get
        End Property

        ' The value of the top left cell: Nothing when empty, else Double, String, Boolean or Date.
        Public Property Value As Object
            Get
                Dim v As XLCellValue = ws.Cell(r1, c1).Value
                Select Case v.Type
                    Case XLDataType.Blank : Return Nothing
                    Case XLDataType.Number : Return v.GetNumber()
                    Case XLDataType.Boolean : Return v.GetBoolean()
                    Case XLDataType.DateTime : Return v.GetDateTime()
                    Case Else : Return v.ToString()
                End Select
            End Get
            Set(value As Object)
                ws.Cell(r1, c1).Value = XLCellValue.FromObject(value)
            End Set
        End Property
    End Class

End Namespace
