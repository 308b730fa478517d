' Reads a text file through a StreamReader and pulls values out of tag-delimited text by plain
' string splitting, without an XML parser. Open must succeed before ImportOrders or Close, because
' both use the reader that Open creates. ImportOrders reads the whole file as one string and hands
' it to GetOrder. GetOrder finds the first row_A01 block with ReadNodes and reads fields inside
' that block with ReadNode.
Imports System.IO
Public Class LexMOBIL
    Private stream As StreamReader
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)

    Public Function Open(ByVal path As String) As Boolean
        Try
            ' Encoding.Default is only the fallback; because the last argument is True, a byte
            ' order mark at the start of the file takes precedence.
            stream = New StreamReader(path, System.Text.Encoding.Default, True)
        Catch ex As Exception
            ' Any failure, such as a missing file, is reported only as False, and the reader is
            ' left unset.
            Return False
        End Try
        Return True
    End Function
    Public Sub Close()
        stream.Close()
    End Sub
    Public Function ImportOrders() As Collection
        ' liest alle Bestellungen aus einem XML-Dokument in eine Collection

        Dim cOrders As New Collection
        Dim aOrder As Object
        ' die ganze Streamdatei entspricht einem Auftrag
        aOrder = GetOrder(stream.ReadToEnd)
        If aOrder IsNot Nothing Then
            cOrders.Add(aOrder)
        End If
        Return cOrders
    End Function
    Private Function GetOrder(ByVal stream As String)
        Dim OrderString As String

        Dim nodes() As String = ReadNodes(stream, "row_A01")
        ' ReadNodes returns an empty array when the text has no closing row_A01 tag, so such a
        ' file produces no order.
        If nodes.Count = 0 Then Return Nothing
        OrderString = nodes(0)

        Dim order As New IPlugin.Order

        order.Bearbeiter = ReadNode(OrderString, "f0103")
        Return Nothing
    End Function
    Private Function GetNodeCount(ByVal stream As String, ByVal nodename As String) As Integer
        Dim sstart() As Char
        Dim stopp() As Char
        Dim result As Integer
        sstart = "<" & nodename & ">"
        stopp = "</" & nodename & ">"
        Return result
    End Function
    Private Function ReadNodes(ByVal stream As String, ByVal nodename As String) As String()
        Dim sstart As String
        Dim stopp As String
        Dim temp() As String
        Dim res() As String
        sstart = "<" & nodename & ">"
        stopp = "</" & nodename & ">"
        ' Each piece except the last ends where a closing tag began, so count minus one pieces
        ' hold one element each; for "<a>x</a><a>y</a>" the split gives "<a>x", "<a>y" and "", and
        ' res becomes "x" and "y".
        temp = Split(stream, stopp)
        ' With no closing tag the split returns a single piece, and this creates a zero-length
        ' array.
        ReDim res(temp.Count - 2)
        For x As Integer = 0 To temp.Count - 2
            Dim parts() As String = Split(temp(x), sstart)
            ' Only the text after the first opening tag, up to any further opening tag, is kept; a
            ' piece without an opening tag leaves an empty string at that position.
            If parts.Count > 1 Then res(x) = Trim(parts(1)) Else res(x) = ""
        Next
        Return res
    End Function

    Private Function ReadNode(ByVal stream As String, ByVal nodename As String) As String
        Dim sstart As String
        Dim stopp As String
        Dim temp() As String
        sstart = "<" & nodename & ">"
        stopp = "</" & nodename & ">"
        ' Only the first occurrence counts: for "<f>a</f><f>b</f>" the result is "a".
        temp = Split(stream, stopp)
        ' An empty string is returned when the closing tag is absent, and also when no opening tag
        ' comes before the first closing tag.
        If temp.Count = 1 Then
            Return ""
        Else
            Dim parts() As String = Split(temp(0), sstart)
            If parts.Count = 1 Then Return ""
            Return Trim(parts(1))
        End If
    End Function

End Class
