' Builds SQL text for order documents (FK_Auftrag), order positions (FK_AuftragPos) and articles
' (FK_Artikel), runs it through lc.GetValue or lc.GetTable, and keeps the export form's controls
' in step with the results. GetOrderCount first picks one base COUNT query from the selected
' profile and the document type in cmbAuftrasKennung. It then adds optional filters by rewriting
' the query's leading "FROM FK_Auftrag WHERE " text. GetOrderItems joins article positions and
' free-text positions into one table, and FixTable/FixRow replace DBNull cells while advancing
' frmMain.barLines. The two combo and date handlers re-run the count, toggle btnExport, and reload
' the GLN and order-number lists; settings are persisted through rw.Save.
Imports System.Linq
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.IO.Ports

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns how many documents match the form's current filters, or 0 without touching the
    ''' database when no base query applies. Every base query keeps the form "COUNT(*) FROM
    ''' FK_Auftrag WHERE " or "COUNT(*) FROM FK_Auftrag a WHERE ", and all later filters depend on
    ''' finding that exact text.
    ''' </summary>
    Private Function GetOrderCount() As Integer
        Dim sql As String = ""
        ' "And" evaluates both profile flags without short-circuit. When customer-group export is
        ' chosen but Export_nach_Kundengruppen is Nothing or empty, sql stays "" and the early
        ' return below yields 0.
        If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.chkExport_nach_Kundengruppen Then
            If Not selectedProfile.Export_nach_Kundengruppen Is Nothing AndAlso selectedProfile.Export_nach_Kundengruppen.Length > 0 Then
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    ' The three Kennung branches build the same statement. Its "FK_Auftrag a
                    ' WHERE" prefix matches the aliased pattern used by the Replace filters
                    ' below, so those filters apply to this query.
                    sql = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) AND a.System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                        sql = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) AND a.System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                Else
                    sql = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND a.KundenNr IN (SELECT k.KundenNr FROM FK_Kunde k WHERE k.lKundengruppenID IN (" & KundengruppenlIDs_String() & ")) AND a.System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                End If
            End If
        Else
            ' Editor branch: documents are limited to those tied to OrderBearbeiter, whose quotes
            ' are doubled before being embedded.
            If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.OrderBearbeiterChk Then
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    ' A delivery note counts if it has the editor itself, or if its
                    ' Verweis_weiter_aus_nr points to an AuftragsKennung 1 document with that
                    ' editor.
                    sql = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND (a.Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "' OR a.Verweis_weiter_aus_nr IN (SELECT b.SheetNr FROM FK_Auftrag b WHERE b.AuftragsKennung = 1 AND a.Verweis_weiter_aus_nr = b.SheetNr AND b.Bearbeiter='" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "')) AND a.System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                    ' An invoice counts if it has the editor itself, or through a two-step chain:
                    ' its source is an AuftragsKennung 2 document, and that document's SheetNr is
                    ' the Verweis_weiter_in_nr of an AuftragsKennung 1 document owned by the
                    ' editor.
                    sql = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND (a.Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "' OR a.Verweis_weiter_aus_nr IN (SELECT b.SheetNr FROM FK_Auftrag b WHERE b.AuftragsKennung = 2 AND a.Verweis_weiter_aus_nr = b.SheetNr AND b.SheetNr IN (SELECT c.Verweis_weiter_in_nr FROM FK_Auftrag c WHERE c.AuftragsKennung = 1 AND b.Verweis_weiter_aus_nr = c.SheetNr AND c.Bearbeiter='" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "'))) AND a.System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                Else
                    ' The unaliased form is matched by the first Replace of each filter pair
                    ' below.
                    sql = "SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_storniert = 0 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND Bearbeiter = '" & Replace(selectedProfile.OrderBearbeiter, "'", "''") & "' AND System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                End If
            Else
                ' Without editor or group restriction, only the cancelled flag, the document type
                ' and the start date apply.
                sql = "SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_storniert = 0 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" + DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
            End If
        End If

        ' Only the customer-group branch with an empty group list leaves sql empty.
        If String.IsNullOrEmpty(sql) Then Return 0

        ' Each filter is a pair of Replace calls, one for the unaliased base and one for the
        ' aliased base; only the one matching the chosen base changes anything. Because the
        ' pattern includes "COUNT(*)", subqueries such as "FK_Auftrag b WHERE" are never
        ' rewritten. Each new condition is inserted directly after WHERE and joined with AND.
        If chkGLNonly.Checked Then
            ' Index 0 means any document with a non-empty Anschrift_Zusatz; any other entry
            ' requires an exact match with the displayed text.
            If cmbFirmenlistGLN.SelectedIndex = 0 Then
                sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE Anschrift_Zusatz <> '' AND ")
                sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE a.Anschrift_Zusatz <> '' AND ")
            Else
                sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE Anschrift_Zusatz = '" & Replace(cmbFirmenlistGLN.Text, "'", "''") & "' AND ")
                sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE a.Anschrift_Zusatz = '" & Replace(cmbFirmenlistGLN.Text, "'", "''") & "' AND ")
            End If
        End If
        ' The order-number filter applies only when the checkbox is ticked and the text box is not
        ' empty.
        If chkEDIVorauswahlBestellnummer.Checked AndAlso (Not String.IsNullOrEmpty(txtEDIVorauswahlBestellnummer.Text)) Then
            sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE BestellNr = '" & Replace(txtEDIVorauswahlBestellnummer.Text, "'", "''") & "' AND ")
            sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE a.BestellNr = '" & Replace(txtEDIVorauswahlBestellnummer.Text, "'", "''") & "' AND ")
        End If

        ' Every occurrence is renamed, including the aliased a.System_created, so the start-date
        ' condition is really evaluated on Datum_erfassung. That date is the picker's day at
        ' 00:00:00.000, so the chosen time of day never narrows the result.
        sql = sql.Replace("System_created", "Datum_erfassung")
        ' The profile gives the number of the szUserdefined column to test; a value of 3, for
        ' example, produces szUserdefined3. The filter is skipped when that number is 0 or less,
        ' or when the combo has no entries.
        If (selectedProfile.OrderEDIExportKennungFreifeld > 0) AndAlso cmbEDIFreifeldkennung.Items.Count > 0 Then

            Try
                ' An empty selected kennung matches documents whose field is NULL or ''. Otherwise
                ' LOWER(field) must equal the kennung text exactly as the combo supplies it.
                If String.IsNullOrEmpty(cmbEDIFreifeldkennung.SelectedItem("kennung")) Then
                    sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE (szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " IS NULL OR szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " = '') AND ")
                    sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE (a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " IS NULL OR a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " = '') AND ")
                Else

                    sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE LOWER(szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & ") = '" & cmbEDIFreifeldkennung.SelectedItem("kennung") & "' AND ")
                    sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE LOWER(a.szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & ") = '" & cmbEDIFreifeldkennung.SelectedItem("kennung") & "' AND ")
                End If

            Catch ex As Exception

            End Try
        End If

        ' Marked documents are those whose marking field, compared in lower case, is 'x', so both
        ' 'x' and 'X' match.
        If selectedProfile.OrderExportXmarkierungsfreifeldChk Then
            sql = sql.Replace("COUNT(*) FROM FK_Auftrag WHERE ", "COUNT(*) FROM FK_Auftrag WHERE LOWER(szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & ") = 'x' AND ")
            sql = sql.Replace("COUNT(*) FROM FK_Auftrag a WHERE ", "COUNT(*) FROM FK_Auftrag a WHERE LOWER(a.szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & ") = 'x' AND ")
        End If
        ' Switches the query to cancelled documents; only the outer query of each base contains
        ' this text.
        If chkStorno.Checked Then
            sql = sql.Replace("bStatus_storniert = 0", "bStatus_storniert = 1")
        End If

        ' The value from lc.GetValue is converted implicitly to Integer on return.
        Return lc.GetValue(sql)
    End Function

  
    ''' <summary>
    ''' Returns the positions of one document of the selected type. Article positions (PosTyp 0)
    ''' come first, with the barcode taken from FK_Artikel; they exclude the article numbers listed
    ''' by FormatArtikelStringSybase and require a quantity above 0. Free-text positions (PosTyp 1)
    ''' follow.
    ''' </summary>
    Private Function GetOrderItems(AuftragsNr As String) As DataTable
        Dim sql As String = "Select a.szHauptbarcode As szArtikel_Barcode, p.ArtikelNr, p.Artikel_Bezeichnung, p.Artikel_Menge, p.Artikel_kg_Einheit, p.PosText, p.Summen_netto_nach_Aufrab, p.Summen_brutto_nach_Aufrab, p.Summen_ust_proz, p.Summen_netto, p.Summen_rabatt_proz, p.Summen_rabatt, p.dftArtikelpreisNetto, p.szPosNr, p.LNr, p.Summen_preis, p.AuftragsNr, p.dftArtikelpreisBrutto FROM FK_AuftragPos p, FK_Artikel a WHERE p.Artikel_Menge > 0 And p.PosTyp = 0 And p.ArtikelNr Not In ('" & FormatArtikelStringSybase() & "') AND a.ArtikelNr = p.ArtikelNr AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' ORDER BY p.szPosNr / 1"
        Dim dt As DataTable = lc.GetTable(sql)

        ' If the first query yields Nothing, a second query with the same column names is tried,
        ' this time sorting on PosNr / 1 instead of p.szPosNr / 1.
        If dt Is Nothing Then
            dt = lc.GetTable("SELECT a.szHauptbarcode AS szArtikel_Barcode, p.ArtikelNr, p.Artikel_Bezeichnung, p.Artikel_Menge, p.Artikel_kg_Einheit, p.PosText, p.Summen_netto_nach_Aufrab, p.Summen_brutto_nach_Aufrab, p.Summen_ust_proz, p.Summen_netto, p.Summen_rabatt_proz, p.Summen_rabatt, p.dftArtikelpreisNetto, p.dftArtikelpreisBrutto, p.szPosNr, p.LNr, p.Summen_preis, p.AuftragsNr FROM FK_AuftragPos p, FK_Artikel a WHERE p.Artikel_Menge > 0 AND p.PosTyp = 0 AND p.ArtikelNr NOT IN ('" & FormatArtikelStringSybase() & "') AND a.ArtikelNr = p.ArtikelNr AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' ORDER BY PosNr / 1")
        End If

        ' Free-text positions have no article row. They get an empty barcode and reuse PosText as
        ' Artikel_Bezeichnung, so their column names match the article query.
        sql = "SELECT '' AS szArtikel_Barcode, p.ArtikelNr, p.PosText AS Artikel_Bezeichnung, p.Artikel_Menge, p.Artikel_kg_Einheit, p.PosText, p.Summen_netto_nach_Aufrab, p.Summen_brutto_nach_Aufrab, p.Summen_ust_proz, p.Summen_netto, p.Summen_rabatt_proz, p.Summen_rabatt, p.dftArtikelpreisNetto, p.dftArtikelpreisBrutto, p.szPosNr, p.LNr, p.Summen_preis, p.AuftragsNr FROM FK_AuftragPos p WHERE p.Artikel_Menge > 0 AND p.PosTyp = 1 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' ORDER BY p.szPosNr / 1"
        Dim dt_FreePositions As DataTable = lc.GetTable(sql)

        ' Free-text rows are appended after all article rows rather than merged by position
        ' number. When there are no article rows, the free-text table itself is returned.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt_FreePositions.Rows
                dt.ImportRow(dr)
            Next
        Else
            dt = dt_FreePositions
        End If

        Return dt
    End Function
    ''' <summary>
    ''' Counts articles that are not blocked, are flagged for the web shop, and have a product-group
    ''' row with an ID above 1; an article with several such rows is counted once per row.
    ''' </summary>
    Private Function GetItemsCount() As Integer
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel a, FK_Artikel_Produktgruppe p WHERE p.`Produktgruppe-ID` > 1 AND p.ArtikelID = a.SheetNr AND a.fGesperrt = 0 AND a.bStatus_WebShop = 1")
    End Function
    ''' <summary>
    ''' All non-blocked articles in SheetNr order, with every column.
    ''' </summary>
    Private Function GetItems() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Artikel WHERE fGesperrt = 0 ORDER BY SheetNr")
    End Function
    ''' <summary>
    ''' Same article filter as GetItemsCount, joined with web data and the goods group. The group
    ''' name is aliased WGBezeichnung so it stays distinct among the columns that SELECT * returns.
    ''' </summary>
    Private Function GetItemsOTTO() As DataTable
        Return lc.GetTable("SELECT *, g.Bezeichnung AS WGBezeichnung FROM FK_Artikel a, FK_Artikel_Web w, FK_Warengruppe g, FK_Artikel_Produktgruppe p WHERE p.`Produktgruppe-ID` > 1 AND p.ArtikelID = a.SheetNr AND a.SheetNr = w.ArtikelID AND a.WarengrpNr = g.WarengrpNr AND a.fGesperrt = 0 AND bStatus_WebShop = 1 ORDER BY g.Bezeichnung")
    End Function
    ''' <summary>
    ''' Cleans every row in place and returns the same table; frmMain.barLines runs from 0 to the
    ''' row count, one step per row. An empty table leaves the bar at 0 of 0.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        frmMain.barLines.Maximum = dt.Rows.Count
        frmMain.barLines.Value = 0
        For Each row As DataRow In dt.Rows
            frmMain.barLines.Value += 1
            row = FixRow(row)
        Next
        Return dt
    End Function
    ''' <summary>
    ''' DBNull values are replaced: DateTime columns get 1970-01-01, numeric and Boolean columns get
    ''' 0, and every other type gets an empty string.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(i)) Then
                ' The CLR type name is compared without its namespace, so System.Int32 becomes
                ' "Int32". Types not listed, such as String or Char, fall to the empty-string
                ' case.
                Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row(i) = New DateTime(1970, 1, 1, 0, 0, 0)
                    Case "Byte", "Int16", "UInt16", "Int32", "UInt32", "Int64", "UInt64", "Single", "Double", "Decimal", "Boolean"
                        ' For a Boolean column the 0 is stored as False.
                        row(i) = 0
                    Case Else
                        row(i) = ""
                End Select
            End If
        Next
        Return row
    End Function
    ''' <summary>
    ''' Reacts only while the form is shown and a document type is selected, so changes made during
    ''' setup do nothing here. GetOrderCount runs again for the log line and again for the button
    ''' check.
    ''' </summary>
    Private Sub DateTimePicker_ValueChanged(sender As Object, e As System.EventArgs) Handles DateTimePicker.ValueChanged
        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then
            If selectedProfile.OrderExportmarkierungsfreifeldChk Then
                Me.AddLog(GetOrderCount() & " Aufträge gefunden, davon wurden " & GetMarkedOrderCount() & " bereits exportiert", "", LogIcons.Info)
            Else
                Me.AddLog(GetOrderCount() & " Aufträge gefunden", "", LogIcons.Info)
            End If

            ' Export is enabled when at least one document matches, and always for the catalogue.
            If GetOrderCount() > 0 OrElse cmbExportartEDI.SelectedIndex > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If
            ' The GLN list is reloaded because its contents depend on the current filters.
            cmbFirmenlistGLN.DataSource = GetFirma()
            cmbFirmenlistGLN.DisplayMember = "Anschrift_Zusatz"
            ' Keeps the previously selected order number if that index still exists in the
            ' reloaded list; otherwise it selects the first entry.
            Dim tmpIndex As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            ' Setting index 0 on an empty list throws; the exception is swallowed and the combo is
            ' left without a selection.
            Try
                If cmbEDIAuftragsnummer.Items.Count > tmpIndex AndAlso tmpIndex >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = tmpIndex
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same refresh as the date handler, except that btnExport depends only on a count above 0.
    ''' </summary>
    Private Sub cmbAuftrasKennung_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbAuftrasKennung.SelectedIndexChanged
        If Me.Visible Then
            If cmbAuftrasKennung.SelectedIndex >= 0 Then
                If GetOrderCount() > 0 Then
                    btnExport.Enabled = True
                Else
                    btnExport.Enabled = False
                End If
                cmbFirmenlistGLN.DataSource = GetFirma()
                cmbFirmenlistGLN.DisplayMember = "Anschrift_Zusatz"
                Dim tmpIndex As Integer = cmbEDIAuftragsnummer.SelectedIndex
                cmbEDIAuftragsnummer.DataSource = GetOrders()
                cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
                Try
                    If cmbEDIAuftragsnummer.Items.Count > tmpIndex AndAlso tmpIndex >= 0 Then
                        cmbEDIAuftragsnummer.SelectedIndex = tmpIndex
                    Else
                        cmbEDIAuftragsnummer.SelectedIndex = 0
                    End If
                Catch ex As Exception
                End Try


            End If
            ' cmbLSNrAus is enabled for every type except the first entry, and cmbSendungsummer
            ' only for the second entry.
            If cmbAuftrasKennung.SelectedIndex >= 1 Then
                cmbLSNrAus.Enabled = True
            Else
                cmbLSNrAus.Enabled = False
            End If
            If cmbAuftrasKennung.SelectedIndex = 1 Then
                cmbSendungsummer.Enabled = True
            Else
                cmbSendungsummer.Enabled = False
            End If
        End If

        ' The selected index is saved under "akennung" even while the form is hidden, including -1
        ' when nothing is selected.
        rw.Save("akennung", cmbAuftrasKennung.SelectedIndex, "")
    End Sub

    Private Sub txtGLN_TextChanged(sender As Object, e As System.EventArgs) Handles txtGLN.TextChanged
        ' Saved on every keystroke, so the stored value always matches the text box.
        rw.Save("glnE", txtGLN.Text, "")
    End Sub

End Class
