' Builds and runs the SQL that lists the orders offered for EDI export, and loads one chosen order
' by its number. GetOrders picks one base query from the profile settings and the selected order
' type. It then adds further filters by text replacement on the part before the WHERE clause. Both
' methods read the same form controls, order-type combo and cancelled checkbox, so GetOrder finds
' a row only under the order type and cancelled state that the list was built with.
Imports LexCom.XMLExport
Imports RenriRel.TransferEDIExporthelpers

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

#Region "Order"

    ''' <summary>
    ''' get all Orders matching the selected filters
    ''' </summary>
    ''' <returns>DataTable with ordernumbers</returns>
    Private Function GetOrders() As DataTable
        ' Stays empty only when the customer-group branch is chosen but no groups are set; the
        ' check at the end returns a two-column empty table in that case.
        Dim sSQL As String = ""

        ' Three base query shapes exist: restricted by customer group, restricted by Bearbeiter,
        ' or unrestricted. Grouped queries use the alias "a", so every later filter replaces both
        ' the aliased and the plain "Anzeige FROM FK_Auftrag WHERE " prefix, and only one of the
        ' two matches.
        If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.chkExport_nach_Kundengruppen Then
            If selectedProfile.Export_nach_Kundengruppen IsNot Nothing AndAlso selectedProfile.Export_nach_Kundengruppen.Length > 0 Then
                ' All three order-type branches here build the same text, which keeps orders whose
                ' customer belongs to one of the groups from KundengruppenlIDs_String().
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    sSQL = "SELECT a.AuftragsNr, a.AuftragsNr + '  ' + a.Anschrift_Ort AS Anzeige " & _
                           "FROM FK_Auftrag a " & _
                           "WHERE a.bStatus_storniert = 0 " & _
                           "AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                           " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) " & _
                           "AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                           "ORDER BY a.AuftragsNr DESC"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                    sSQL = "SELECT a.AuftragsNr, a.AuftragsNr + '  ' + a.Anschrift_Ort AS Anzeige " & _
                           "FROM FK_Auftrag a " & _
                           "WHERE a.bStatus_storniert = 0 " & _
                           "AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                           " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) " & _
                           "AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                           "ORDER BY a.AuftragsNr DESC"
                Else
                    sSQL = "SELECT a.AuftragsNr, a.AuftragsNr + '  ' + a.Anschrift_Ort AS Anzeige " & _
                           "FROM FK_Auftrag a " & _
                           "WHERE a.bStatus_storniert = 0 " & _
                           "AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                           " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) " & _
                           "AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                           "ORDER BY a.AuftragsNr DESC"
                End If

            End If

        ElseIf selectedProfile.OrderEDIExportBearbeiter And selectedProfile.OrderBearbeiterChk Then
            ' For a Lieferschein, the Bearbeiter also matches through the order it refers to: a
            ' record of AuftragsKennung 1 whose SheetNr equals this order's Verweis_weiter_aus_nr.
            If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                sSQL = "SELECT a.AuftragsNr, a.AuftragsNr + '  ' + a.Anschrift_Ort AS Anzeige " & _
                       "FROM FK_Auftrag a " & _
                       "WHERE a.bStatus_storniert = 0 " & _
                       "AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                       " AND (a.Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "'" & _
                       " OR a.Verweis_weiter_aus_nr IN " & _
                       "(SELECT b.SheetNr FROM FK_Auftrag b WHERE b.AuftragsKennung = 1 AND a.Verweis_weiter_aus_nr = b.SheetNr AND b.Bearbeiter='" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "'" & _
                       ")) " & _
                       "AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                       "ORDER BY a.AuftragsNr DESC"
            ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                ' For a Rechnung, the fallback compares the Bearbeiter of the AuftragsKennung 1
                ' record that has the same VorgangNr as the invoice.
                sSQL = "SELECT a.AuftragsNr, a.AuftragsNr + '  ' + a.Anschrift_Ort AS Anzeige " & _
                       "FROM FK_Auftrag a " & _
                       "WHERE a.bStatus_storniert = 0 " & _
                       "AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                       " AND (a.Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "'" & _
                       " OR (SELECT b.Bearbeiter FROM  FK_Auftrag b WHERE b.AuftragsKennung = 1 AND b.VorgangNr = a.VorgangNr) = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "'" & _
                       ") " & _
                       "AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                       "ORDER BY a.AuftragsNr DESC"

            Else
                ' For any other order type, only the order's own Bearbeiter counts, and no alias
                ' is used.
                sSQL = "SELECT AuftragsNr, AuftragsNr + '  ' + Anschrift_Ort AS Anzeige " & _
                       "FROM FK_Auftrag " & _
                       "WHERE bStatus_storniert = 0 " & _
                       "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                       " AND Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "' " & _
                       "AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                       "ORDER BY AuftragsNr DESC"
            End If
        Else
            ' With no profile restriction, only the cancelled flag, the order type and the date
            ' filter apply.
            sSQL = "SELECT AuftragsNr, AuftragsNr + '  ' + Anschrift_Ort AS Anzeige " & _
                   "FROM FK_Auftrag " & _
                   "WHERE bStatus_storniert = 0 " & _
                   "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & _
                   " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' " & _
                   "ORDER BY AuftragsNr DESC"
        End If

        'Firmen GLN Nummer
        If chkGLNonly.Checked = True Then

            ' Entry 0 of the GLN list means any order with a non-empty Anschrift_Zusatz. Any other
            ' entry requires an exact match with the combo text.
            If cmbFirmenlistGLN.SelectedIndex = 0 Then

                ' Each filter is inserted right after WHERE, ahead of earlier conditions. Because
                ' all of them are joined by AND, their order does not change the result.
                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE Anschrift_Zusatz <> '' AND ")
                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE a.Anschrift_Zusatz <> '' AND ")

            Else

                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE Anschrift_Zusatz = '" & Replace(cmbFirmenlistGLN.Text, "'", "''") & "' AND ")
                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE a.Anschrift_Zusatz = '" & Replace(cmbFirmenlistGLN.Text, "'", "''") & "' AND ")

            End If

        End If


        If chkEDIVorauswahlBestellnummer.Checked = True Then

            ' An empty order-number box adds no filter, even when the checkbox is ticked.
            If Not String.IsNullOrEmpty(txtEDIVorauswahlBestellnummer.Text) Then

                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE BestellNr = '" & Replace(txtEDIVorauswahlBestellnummer.Text, "'", "''") & "' AND ")
                sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE a.BestellNr = '" & Replace(txtEDIVorauswahlBestellnummer.Text, "'", "''") & "' AND ")

            End If

        End If


        'Set Condition for date column
        sSQL = sSQL.Replace("System_created", "Datum_erfassung")

        'Wenn User freidefiniertes Feld zum Filtern der Aufträge hat
        If selectedProfile.OrderEDIExportKennungFreifeld > 0 _
            AndAlso cmbEDIFreifeldkennung.Items.Count > 0 Then

            ' Any exception here, such as one from reading the selected item, is swallowed. The
            ' query then runs without the free-field filter.
            Try

                ' An empty selection means the field must be NULL or empty. Otherwise the
                ' lowercased column must equal the selected value exactly as it is stored in the
                ' combo.
                If String.IsNullOrEmpty(cmbEDIFreifeldkennung.SelectedItem("kennung")) Then

                    sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE (szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " IS NULL OR szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " = '') AND ")
                    sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE (a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " IS NULL OR a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " = '') AND ")

                Else

                    sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE LOWER(szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & ") = '" & Replace(cmbEDIFreifeldkennung.SelectedItem("kennung"), "'", "''") & "' AND ")
                    sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE LOWER(a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & ") = '" & Replace(cmbEDIFreifeldkennung.SelectedItem("kennung"), "'", "''") & "' AND ")

                End If

            Catch ex As Exception


            End Try

        End If

        ' This keeps only orders whose marking free field holds "x" in either case, because the
        ' column is lowercased before the comparison.
        If selectedProfile.OrderExportXmarkierungsfreifeldChk Then

            sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag WHERE ", "Anzeige FROM FK_Auftrag WHERE LOWER(szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & ") = 'x' AND ")
            sSQL = sSQL.Replace("Anzeige FROM FK_Auftrag a WHERE ", "Anzeige FROM FK_Auftrag a WHERE LOWER(a.szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & ") = 'x' AND ")

        End If

        ' This swaps every occurrence of the cancelled filter, so the list shows only cancelled
        ' orders instead of only active ones.
        If chkStorno.Checked = True Then
            sSQL = sSQL.Replace("bStatus_storniert = 0", "bStatus_storniert = 1")
        End If

        ' An empty table with the same column names lets callers bind it like a real result.
        If String.IsNullOrEmpty(sSQL) Then
            Dim dtEmpty As New DataTable()
            dtEmpty.Columns.Add("AuftragsNr")
            dtEmpty.Columns.Add("Anzeige")
            Return dtEmpty
        End If

        ' The result has two columns: AuftragsNr, and Anzeige, which is the number and the place
        ' joined by two spaces.
        Return lc.GetTable(sSQL)

    End Function

    ''' <summary>
    ''' get a specific started order
    ''' </summary>
    ''' <param name="AuftragsNr">order id</param>
    ''' <returns>DataRow of the order</returns>
    Private Function GetOrder(AuftragsNr As String) As DataRow

        ' The lookup applies only the cancelled state and the order type, not the profile, GLN or
        ' free-field filters used by GetOrders. The order number is quoted with doubled single
        ' quotes.
        If chkStorno.Checked = True Then
            Return lc.GetRow("SELECT * FROM FK_Auftrag WHERE bStatus_storniert = 1 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")
        Else
            Return lc.GetRow("SELECT * FROM FK_Auftrag WHERE bStatus_storniert = 0 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")
        End If

    End Function

#End Region


End Class
