' Builds SQL fragments listing order numbers from the form's selections. One query keeps orders of
' the chosen type, client and date range that have exactly one position and no 'exp.' in
' szUserdefined1. Checked list entries or a single value become an IN or equality clause. Quotes
' are doubled, and an empty list becomes ''.
Imports SytatiaCom.Global
Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    Private Function GetAuftragsNrs1056() As String

        Dim ret As String = String.Empty

        ' Kennung is inserted unquoted after IN, so it must already be a parenthesized list; the
        ' date bounds cover whole days.
        Dim sql As String = "SELECT p.AuftragsNr, COUNT(p.AuftragsNr) AS Anzahl FROM FK_Auftragpos p, FK_Auftrag a WHERE a.AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND a.Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND a.Datum_erfassung <= '" & Me.dateTo.Value.ToString("yyyy-MM-dd 23:59:59.999") & "' AND a.KundenNr LIKE '" & Replace(Convert.ToString(Me.cmbClient.SelectedItem("KundenNr")), "'", "''") & "' AND (szUserdefined1 NOT LIKE '%exp.%' OR szUserdefined1 IS NULL) GROUP BY p.AuftragsNr"
        Dim dt As DataTable = Main.lc.GetTable(sql)
        For Each row As DataRow In dt.Rows
            If row("Anzahl") = 1 Then
                If Not String.IsNullOrEmpty(ret) Then ret &= ","
                ret &= "'" & Replace(Convert.ToString(row("AuftragsNr")), "'", "''") & "'"

            End If

        Next

        ' For example '100','104', or '' when nothing matches, so IN ('') stays valid SQL.
        If String.IsNullOrEmpty(ret) Then ret = "''"
        Return ret

    End Function

    Private Function GetAuftragsNrListFomCLB(src As String) As String
        Dim ret As String = String.Empty

        ' With code 1030, checked items A and B give IN ('A','B'), and no checked items give IN
        ' ('').
        If Main.selectedProfile.SpecialCode.Contains("1030") Then

            For Each itm In Me.clbAuftrag.CheckedItems
                If Not String.IsNullOrEmpty(ret) Then ret &= ","
                ret &= "'" & Replace(CStr(itm), "'", "''") & "'"
            Next
            If String.IsNullOrEmpty(ret) Then ret = "''"
            ret = "IN (" & ret & ")"
        Else
            ret = "= '" & Replace(src, "'", "''") & "'"
        End If

        Return ret

    End Function

End Class
