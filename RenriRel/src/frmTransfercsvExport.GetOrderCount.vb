' Counts the orders that match the form's client, order-type, date-range and extra-check
' selections, then fills the order pickers with their AuftragsNr values. Each run builds two SQL
' strings, a COUNT statement and a matching AuftragsNr list. Each starts from a base query; then
' every code found in selectedProfile.SpecialCode may append filters, swap the date column or
' replace the statement outright. The count decides whether the pickers are filled and whether a
' separator and an "alle Aufträge" row are added, while the list becomes the combo's data source.
' The selected order-type Kennung chooses between two query families: one filters on KundenNr and
' Datum_erfassung, the other on LieferantenNr and System_created.
Imports LexCom
Imports LexCom.XOrder
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports RestSharp

Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Besides returning the count, it rebinds cmbAuftragsNr and may refill clbAuftrag. With no
    ''' client selected, nothing is queried and intOrderCount keeps its default of 0.
    ''' </summary>
    Private Function GetOrderCount() As Integer
        Dim strSql As String
        Dim dtTemp As DataTable
        Dim intOrderCount As Integer
        If cmbClient.SelectedIndex >= 0 Then
            ' Kennung is spliced directly after IN in every query below, so the combo value has to
            ' be a parenthesised list such as "(2,3)".
            Dim auftragsKennungen As Object = cmborderType.SelectedItem("Kennung")
            ' Only these seven Kennung strings take the KundenNr/Datum_erfassung path. Any other
            ' value, for example "(4)", falls to the Else branch, which filters on LieferantenNr
            ' and System_created instead.
            If auftragsKennungen = "(0)" OrElse auftragsKennungen = "(1)" OrElse auftragsKennungen = "(2)" OrElse auftragsKennungen = "(3)" OrElse auftragsKennungen = "(8)" OrElse auftragsKennungen = "(0,1,2,3,8)" OrElse auftragsKennungen = "(2,3)" Then
                ' The fixed 00:00:00 and 23:59:59 times make the range cover both picked days
                ' completely, whatever time the pickers hold. KundenNr is matched with LIKE, so a
                ' value without % or _ behaves as an exact match.
                strSql = "SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"

#Region "Sonderprogrammierung 1029,1030"
                ' Codes are tested with Contains on one string, so several can be active together.
                ' Filters appended here survive only if no later region rebuilds strSql; 1070,
                ' 1071, 1077 and 1104 do rebuild it.
                If selectedProfile.SpecialCode.Contains("1029") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    ' The profile value is quoted straight into the statement, so the string must
                    ' not contain a single quote.
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    ' Replace changes every occurrence, so both date bounds move to
                    ' System_updated; it has to run after the base query is complete.
                    strSql = strSql.Replace("Datum_erfassung", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1056"
                If selectedProfile.SpecialCode.Contains("1056") Then
                    ' The result of GetAuftragsNrs1056 is inserted verbatim inside IN (...), so it
                    ' must be a list SQL accepts there; an empty result would leave "IN ()".
                    strSql &= " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
#End Region

#Region "Sonderprogrammierung 1061"
                If selectedProfile.SpecialCode.Contains("1061") Then
                    strSql &= " AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                    ' Same column swap as 1030, so with either code the range is judged on
                    ' System_updated.
                    strSql = strSql.Replace("Datum_erfassung", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1070"
                ' Rebuilds the whole statement and discards the 1029/1030/1056/1061 filters above.
                ' COUNT(DISTINCT) is needed because the join through FK_AuftragNotizKontakt and
                ' FK_Kontakt can yield several rows per order. Unlike the base query, the bounds
                ' keep the pickers' time of day.
                If selectedProfile.SpecialCode.Contains("1070") Then
                    strSql = "SELECT COUNT(DISTINCT(a.AuftragsNr)) FROM FK_Auftrag a, FK_AuftragNotizKontakt nk, FK_Kontakt k " &
                    "WHERE a.bStatus_exportiert = 0 AND " &
                    "a.BestellNr <> '' AND " &
                    "k.szBemerkung LIKE 'Versand-ID%' AND " &
                    "nk.lAuftragID = a.SheetNr AND " &
                    "nk.lKontaktID = k.lID AND " &
                    "k.lKennung = 2 AND " &
                    "a.lStatusNotiz = 1 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                End If
#End Region

#Region "Sonderprogrammierung 1071"
                ' Also a full rebuild, and it runs after 1070, so if both codes are set, 1071
                ' wins. Joining FK_AuftragPos gives one row per position with PosTyp = 0, hence
                ' the DISTINCT count.
                If selectedProfile.SpecialCode.Contains("1071") Then
                    strSql = "SELECT COUNT(DISTINCT(a.AuftragsNr)) FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID WHERE " &
                    "a.bStatus_exportiert = 0 AND " &
                    "a.AuftragsKennung = p.AuftragsKennung AND " &
                    "a.AuftragsNr = p.AuftragsNr AND " &
                    "p.PosTyp = 0 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                End If
#End Region

#Region "Sonderprogrammierung 1077"
                ' Same shape as 1071 plus szUserdefined2 = 'd', but filtered on System_updated;
                ' being later, it overrides 1070 and 1071.
                If selectedProfile.SpecialCode.Contains("1077") Then
                    strSql = "SELECT COUNT(DISTINCT(a.AuftragsNr)) FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID WHERE " &
                    "a.bStatus_exportiert = 0 AND " &
                    "a.szUserdefined2 = 'd' AND " &
                    "a.AuftragsKennung = p.AuftragsKennung AND " &
                    "a.AuftragsNr = p.AuftragsNr AND " &
                    "p.PosTyp = 0 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                End If
#End Region

#Region "Sonderprogrammierung 1104"
                ' Last rebuild of the count query, so 1104 overrides every earlier code here. The
                ' list query below has no 1104 region, so it keeps the base statement with its
                ' appended filters.
                If selectedProfile.SpecialCode.Contains("1104") Then
                    strSql = "SELECT COUNT(*) FROM FK_Auftrag a " & _
                    "WHERE a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & "AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "' AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "'"
                End If
#End Region

                ' Index 0 means no extra check. Any other entry's Kennung is appended as a raw SQL
                ' condition after all the regions, so it also applies to the rebuilt statements.
                If cmbZusatzprüfung.SelectedIndex > 0 Then
                    strSql &= " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                End If

                ' This value, not the row count of the list, decides below whether the pickers are
                ' filled and the separator rows added.
                intOrderCount = lc.GetValue(strSql)

                ' The list query repeats the count query's regions so that the listed AuftragsNr
                ' values line up with the count.
                strSql = "SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"

#Region "Sonderprogrammierung 1029,1030"
                If selectedProfile.SpecialCode.Contains("1029") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    strSql = strSql.Replace("Datum_erfassung", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1056"
                If selectedProfile.SpecialCode.Contains("1056") Then
                    strSql &= " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
#End Region

#Region "Sonderprogrammierung 1061"
                If selectedProfile.SpecialCode.Contains("1061") Then
                    strSql &= " AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                    strSql = strSql.Replace("Datum_erfassung", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1070"
                ' Mirrors the 1070 count statement, with DISTINCT for the same reason: one order
                ' can match several notes or contacts.
                If selectedProfile.SpecialCode.Contains("1070") Then
                    strSql = "SELECT DISTINCT(a.AuftragsNr) FROM FK_Auftrag a, FK_AuftragNotizKontakt nk, FK_Kontakt k " &
                    "WHERE a.bStatus_exportiert = 0 AND " &
                    "a.BestellNr <> '' AND " &
                    "k.szBemerkung LIKE 'Versand-ID%' AND " &
                    "nk.lAuftragID = a.SheetNr AND " &
                    "nk.lKontaktID = k.lID AND " &
                    "k.lKennung = 2 AND " &
                    "a.lStatusNotiz = 1 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                End If
#End Region

                If cmbZusatzprüfung.SelectedIndex > 0 Then
                    strSql &= " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                End If

                ' ORDER BY must follow every WHERE fragment, including the Zusatzprüfung condition
                ' just added.
                strSql &= " ORDER BY AuftragsNr"

#Region "Sonderprogrammierung 1071"
                ' 1071 and 1077 replace even the already ordered statement, so they add the
                ' Zusatzprüfung condition and their own descending ORDER BY themselves.
                If selectedProfile.SpecialCode.Contains("1071") Then
                    strSql = "SELECT DISTINCT(a.AuftragsNr) FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID WHERE " &
                    "a.bStatus_exportiert = 0 AND " &
                    "a.AuftragsKennung = p.AuftragsKennung AND " &
                    "a.AuftragsNr = p.AuftragsNr AND " &
                    "p.PosTyp = 0 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "' AND a.bStatus_exportiert = 0"

                    If cmbZusatzprüfung.SelectedIndex > 0 Then
                        strSql &= " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                    End If

                    strSql &= " ORDER BY a.AuftragsNr DESC"
                End If
#End Region

#Region "Sonderprogrammierung 1077"
                If selectedProfile.SpecialCode.Contains("1077") Then
                    strSql = "SELECT DISTINCT(a.AuftragsNr) FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID WHERE " &
                    "a.bStatus_exportiert = 0 AND " &
                    "a.szUserdefined2 = 'd' AND " &
                    "a.AuftragsKennung = p.AuftragsKennung AND " &
                    "a.AuftragsNr = p.AuftragsNr AND " &
                    "p.PosTyp = 0 AND " &
                    "a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                    " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "' AND a.bStatus_exportiert = 0"

                    If cmbZusatzprüfung.SelectedIndex > 0 Then
                        strSql &= " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                    End If

                    strSql &= " ORDER BY a.AuftragsNr DESC"
                End If
#End Region

                ' dtTemp has the single AuftragsNr column, which is why the single-value Rows.Add
                ' calls below fill that column.
                dtTemp = lc.GetTable(strSql)

#Region "Sonderprogrammierung 1030/1056/1071"
                ' 1077 is in the condition too. The checked list is filled before the separator
                ' rows are added further down, so it holds only real order numbers.
                If selectedProfile.SpecialCode.Contains("1030") Or selectedProfile.SpecialCode.Contains("1056") Or selectedProfile.SpecialCode.Contains("1071") Or selectedProfile.SpecialCode.Contains("1077") Then
                    clbAuftrag.Items.Clear()
                    ' With a count of 0, the list stays cleared and its visibility is left
                    ' unchanged.
                    If intOrderCount > 0 Then
                        clbAuftrag.Visible = True
                        cmbAuftragsNr.Visible = False
                        For Each row As DataRow In dtTemp.Rows
                            clbAuftrag.Items.Add(row("AuftragsNr"))
                            ' Every order starts checked, so by default all listed orders are
                            ' selected.
                            clbAuftrag.SetItemChecked(clbAuftrag.Items.Count - 1, True)
                        Next
                    End If
                End If
#End Region

                ' With more than one order, a separator and an "alle Aufträge" row are appended; a
                ' count of 3 gives 5 rows.
                If intOrderCount > 1 Then
                    dtTemp.Rows.Add("---------------------------------------------------------------------------------------------------------------------------------------------------------------")
                    dtTemp.Rows.Add("alle Aufträge")
                End If

                ' Clearing the DataSource first drops the old binding even when the new count is
                ' 0, leaving the combo empty.
                cmbAuftragsNr.DataSource = Nothing
                If intOrderCount > 0 Then
                    cmbAuftragsNr.DataSource = dtTemp
                    cmbAuftragsNr.DisplayMember = "AuftragsNr"
                    ' The last row is selected. With a count of 3 the index is 4, the "alle
                    ' Aufträge" row; with a count of 1 it is 0, the only order.
                    cmbAuftragsNr.SelectedIndex = dtTemp.Rows.Count - 1
                End If
            Else
                ' In this branch the combo is always shown and the checked list hidden, whatever
                ' the special codes.
                clbAuftrag.Visible = False
                cmbAuftragsNr.Visible = True

                ' Unlike the KundenNr branch, the bounds keep the pickers' full time of day and
                ' filter on System_created and LieferantenNr.
                strSql = "SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                " AND System_created >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND System_created <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"

#Region "Sonderprogrammierung 1029,1030"
                If selectedProfile.SpecialCode.Contains("1029") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    ' Here the swap targets System_created, the date column this branch starts
                    ' from.
                    strSql = strSql.Replace("System_created", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1056"
                If selectedProfile.SpecialCode.Contains("1056") Then
                    strSql &= " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
#End Region

#Region "Sonderprogrammierung 1061"
                If selectedProfile.SpecialCode.Contains("1061") Then
                    strSql &= " AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                    strSql = strSql.Replace("System_created", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1071"
                If selectedProfile.SpecialCode.Contains("1071") Then
                    ' 1071 and 1077 only add this filter in this branch; neither rebuilds the
                    ' statement.
                    strSql &= " AND bStatus_exportiert = 0"
                End If
#End Region

#Region "Sonderprogrammierung 1077"
                If selectedProfile.SpecialCode.Contains("1077") Then
                    strSql &= " AND bStatus_exportiert = 0"
                End If
#End Region

                intOrderCount = lc.GetValue(strSql)

                strSql = "SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                " AND System_created >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND System_created <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"

#Region "Sonderprogrammierung 1029,1030"
                If selectedProfile.SpecialCode.Contains("1029") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    strSql &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    strSql = strSql.Replace("System_created", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1056"
                If selectedProfile.SpecialCode.Contains("1056") Then
                    strSql &= " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
#End Region

#Region "Sonderprogrammierung 1061"
                If selectedProfile.SpecialCode.Contains("1061") Then
                    strSql &= " AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                    strSql = strSql.Replace("System_created", "System_updated")
                End If
#End Region

#Region "Sonderprogrammierung 1071"
                If selectedProfile.SpecialCode.Contains("1071") Then
                    strSql &= " AND bStatus_exportiert = 0"
                End If
#End Region

                Dim dt2 As DataTable = lc.GetTable(strSql)

                If intOrderCount > 1 Then
                    dt2.Rows.Add("---------------------------------------------------------------------------------------------------------------------------------------------------------------")
                    dt2.Rows.Add("alle Aufträge")
                End If

#Region "Sonderprogrammierung 1077"
                ' Appended before ORDER BY so the condition stays inside the WHERE clause.
                If selectedProfile.SpecialCode.Contains("1077") Then
                    strSql &= " AND bStatus_exportiert = 0"
                End If
#End Region

                strSql &= " ORDER BY AuftragsNr"
                ' This fetch is what gets bound: its rows, plus the separators when the count
                ' exceeds one, fill the combo.
                dt2 = lc.GetTable(strSql)

                If intOrderCount > 1 Then
                    dt2.Rows.Add("---------------------------------------------------------------------------------------------------------------------------------------------------------------")
                    dt2.Rows.Add("alle Aufträge")
                End If

                cmbAuftragsNr.DataSource = dt2
                cmbAuftragsNr.DisplayMember = "AuftragsNr"

                ' This branch has no count guard. An empty table gives index -1, which leaves the
                ' combo with no selection.
                cmbAuftragsNr.SelectedIndex = dt2.Rows.Count() - 1
            End If
        End If
        ' Returns the COUNT result from whichever branch ran, or 0 when no client was selected.
        Return intOrderCount
    End Function

End Class
