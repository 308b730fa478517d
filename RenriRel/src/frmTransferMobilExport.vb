' Lets the user pick which data groups (items, orders and clients) go into a new SQLite file for
' Invoice2go, reports how many records each choice covers, and writes each step to the lstLog
' list. On load, characters of the license code enable or disable the option groups, the saved
' options come back through rw.Read, and a demo license is checked against a stored use count. The
' export button runs Invoice2go. It saves the options first, asks for a file name, creates the
' database through the shared sqlite member and then inserts each checked group in turn, stopping
' at the first failure. The sqlite events feed AddLog and the line progress bar on frmMain. The
' count functions and the fetch functions build the same filter conditions from the checkboxes and
' the date picker.
Imports System.IO
Imports System.Windows.Forms

Public Class frmTransferMobilExport
    Dim oType As Type
    ''' <summary>
    ''' Declared WithEvents so that its Message and ProgressBar events reach the handlers below; one
    ''' instance serves every export run, and Invoice2go calls Close on it on every path after the
    ''' file name is accepted.
    ''' </summary>
    Private WithEvents sqlite As New sqlite

#Region " Form Handling "

    Private Sub frmTransfer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Setting a WithEvents field to Nothing detaches its Handles subscriptions, so no further
        ' sqlite events reach this closed form.
        sqlite = Nothing
    End Sub

    Private Sub frmTransfer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'aktueller Lizenztyp
        If lic.License.Code.Substring(22, 1) = "A" Then
            GroupBox3.Enabled = True
        Else
            GroupBox3.Enabled = False
            GroupBox3.Text = "optionales Zusatzmodul Orderexport"
        End If

        If lic.License.Code.Substring(21, 1) = "A" Then
            GroupBox2.Enabled = True
            GroupBox4.Enabled = True
        Else
            GroupBox2.Enabled = False
            GroupBox2.Text = "optionales Zusatzmodul Artikelexport"
            GroupBox4.Enabled = False
            GroupBox4.Text = "optionales Zusatzmodul Kundenexport"
        End If

        ' Each option comes back from its key, with the second argument as the default when
        ' nothing is stored; SaveSettings writes the same keys back.
        chkExportItems.Checked = rw.Read("ExportItems", False)
        chkOrderExport.Checked = rw.Read("ExportOrders", False)

        chkInternetOnly.Checked = rw.Read("ExportInternetItems", False)
        chkInklBeschreibung.Checked = rw.Read("ExportInklBeschreibung", False)
        chkInklPosBeschreibung.Checked = rw.Read("ExportInklPosBeschreibung", False)

        ' The current index is the fallback, so the designer's selection stays when nothing is
        ' stored. GetItems turns this stored index into PreisgrpNr by adding one, e.g. index 0
        ' selects price group 1.
        cmbItemPriceGroup.SelectedIndex = rw.Read("ExportPricegoupIdx", cmbItemPriceGroup.SelectedIndex)
        ' The date is stored as text. The order queries use midnight of that day as an exclusive
        ' lower bound on System_created.
        DateTimePicker.Value = rw.Read("ExportOrdersTime", DateTimePicker.Value.ToString)

        chkRG.Checked = rw.Read("inklRG", False)
        chkAG.Checked = rw.Read("inklAG", False)

        ' Restoring chkOrderExport above only fires its CheckedChanged handler if the value
        ' actually changed, so these lines set the sub-options either way.
        chkRG.Enabled = chkOrderExport.Checked
        chkAG.Enabled = chkOrderExport.Checked

        ' If the group query returns Nothing, an empty table with the two columns the combo box
        ' uses takes its place, so the "all" row can still be added.
        Dim dt As DataTable = lc.GetTable("SELECT * FROM FK_Kundengruppen")
        If dt Is Nothing Then
            dt = New DataTable
            dt.Columns.Add("lID")
            dt.Columns.Add("szBezeichnung")
        End If

        ' lID -1 stands for every client group; GetClientCount and GetClients test for -1 and then
        ' drop the group filter. Because this row is appended last, its index is Rows.Count - 1.
        dt.Rows.Add(-1, "< alle >")
        cmbKundengruppe.DataSource = dt
        cmbKundengruppe.DisplayMember = "szBezeichnung"

        chkClientExport.Checked = rw.Read("ExportClients", False)
        cmbKundengruppe.Enabled = chkClientExport.Checked

        ' Starts on that last "all" row. The loop moves the selection to the row whose lID equals
        ' the stored group, and with duplicate ids the last match wins.
        Dim iSelect As Integer = dt.Rows.Count - 1
        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(i)("lID") = rw.Read("ExportClientKundengruppe", -1) Then
                iSelect = i
            End If
        Next
        ' This fires SelectedIndexChanged, which only logs while client export is enabled.
        cmbKundengruppe.SelectedIndex = iSelect

        ' Clears whatever the CheckedChanged handlers logged while the options were being restored
        ' above, so the log starts with the counts below.
        lstLog.Items.Clear()
        Me.Update()

        ' For a demo license, the value under "lf" (default "0") is compared with UseCounter. Once
        ' it is reached, the license file under the application data folder is deleted, the user
        ' is told, and the counts and LoadUserSets are skipped.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" &
                                     "TormeLio" & "\" & Application.ProductName &
                                     "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateitransfers frei", "", LogIcons.Info)
            End If
        End If

        If lic.License.UseLimit > 0 Then
            ' The remaining allowance is UseLimit minus rw.GetUserCount, e.g. a limit of 50 with
            ' 12 used logs 38.
            AddLog("Sie haben noch " & lic.License.UseLimit - rw.GetUserCount & " Dateilizenzen frei", "", LogIcons.Info)
        End If

        AddLog(GetItemCount() & " Artikel bereit zum exportieren", "", LogIcons.Info)
        AddLog(GetClientCount() & " Kunden bereit zum exportieren", "", LogIcons.Info)
        AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)

        LoadUserSets()
    End Sub
#End Region

    Private Sub sqlite_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles sqlite.Message
        AddLog(message, zeile, icon)
    End Sub

    Private Sub sqlite_ProgressBar(ByVal max As Integer, ByVal inc As Integer) Handles sqlite.ProgressBar
        ' A positive max resets the range. A positive inc advances the bar, and zero or a negative
        ' inc sets it back to 0. ProgressBar throws if Value ends up above Maximum.
        If max > 0 Then frmMain.barLines.Maximum = max
        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' The values are used directly as ListViewItem.ImageIndex and as indexes into the _icons array
    ''' in SaveLog, so the order Success, Exclamation, Error, Info must stay the same; NoIcon (-1)
    ''' leaves a row without an image.
    ''' </summary>
    Enum LogIcons
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum

#Region " Importprozess "

    ''' <summary>
    ''' Wraps msg at spaces into rows of about 70 characters. When the text collected so far plus
    ''' the next word would pass 70, the collected text is flushed as a row and that word starts the
    ''' next one. For example, 60 collected characters plus a 15-character word gives 75, so a flush
    ''' happens. Every row has an empty first column, then the text, then row or the current time.
    ''' </summary>
    Public Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        Dim words() As String = Split(msg, " ")
        Dim sMsg As String = ""
        Dim li As ListViewItem
        For Each w As String In words
            If sMsg.Length + w.Length > 70 Then
                li = lstLog.Items.Add("")
                ' Continuation rows also get the icon, as long as they hold text.
                If sMsg <> "" And icon > LogIcons.NoIcon Then li.ImageIndex = icon
                li.SubItems.Add(sMsg)
                If row = "" Then
                    li.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    li.SubItems.Add(row)
                End If
                ' Tag holds the time that SaveLog prints. A flushed row is tagged only if the word
                ' that follows it is not empty or made only of hyphens. The row added after the
                ' loop gets no Tag, and SaveLog skips rows without one.
                If w.Replace("-", "") <> "" Then li.Tag = Now
                lstLog.TopItem = li
                sMsg = w & " "
            Else
                sMsg &= w & " "
            End If
        Next
        li = lstLog.Items.Add("")
        If sMsg <> "" And icon > LogIcons.NoIcon Then li.ImageIndex = icon
        li.SubItems.Add(sMsg)
        If row = "" Then
            li.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            li.SubItems.Add(row)
        End If
        ' Scrolls to the newest row; Update repaints the form during long runs on the UI thread.
        If lstLog.Items.Count > 0 Then lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        Me.Update()
    End Sub

    ''' <summary>
    ''' Clearing every Tag makes the next SaveLog skip all rows now in the list, so it writes only
    ''' rows tagged after this call.
    ''' </summary>
    Public Sub ResetLog()
        For Each li As ListViewItem In lstLog.Items
            li.Tag = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Overwrites fileName with a header, a rule of 100 hyphens, and then one block per tagged row:
    ''' the timestamp (plus a status word when the row has an icon), the message, and the third
    ''' column after "Zeile:". Each written row loses its Tag, so a later save writes only newer
    ''' rows.
    ''' </summary>
    Public Sub SaveLog(ByVal fileName As String)
        Dim _sw As New StreamWriter(fileName)
        ' Indexed by ImageIndex, so the order follows LogIcons from Success (0) to Info (3).
        Dim _icons() As String = {"Erfolgreich", "Warnung", "Error", "Information"}

        _sw.WriteLine("RenriRel - Logdatei (gespeichert am " _
                      & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        _sw.WriteLine(Space(100).Replace(" ", "-"))
        For Each li As ListViewItem In lstLog.Items
            If li.Tag IsNot Nothing Then
                _sw.WriteLine()
                If li.ImageIndex >= 0 Then
                    _sw.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & _icons(li.ImageIndex) & "]")
                    _sw.WriteLine(li.SubItems(1).Text)
                    _sw.WriteLine("Zeile: " & li.SubItems(2).Text)
                Else
                    _sw.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    _sw.WriteLine(li.SubItems(1).Text)
                    _sw.WriteLine("Zeile: " & li.SubItems(2).Text)
                End If
                li.Tag = Nothing
            End If
        Next
        _sw.Close()
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImport.Click
        ' The same demo check as in the form's Load handler; reaching the limit deletes the
        ' license file and stops before any progress bar is shown.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" &
                                     "TormeLio" & "\" & Application.ProductName &
                                     "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", "", LogIcons.Info)
            End If
        End If

        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0

        'aktueller Lizenztyp
        If lic.License.LicenseType = CStr(5) Then
            If Invoice2go() Then AddLog("Datenbankexport für Invoice2go erfolgreich abgeschlossen", "", LogIcons.Success)
        Else
            AddLog("Lizenztyp unbekannt", "", LogIcons.Error)
        End If

        ' The bars are hidden whatever the export result was.
        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
    End Sub

    Private Sub SaveSettings()
        rw.Save("ExportPricegoupIdx", cmbItemPriceGroup.SelectedIndex)
        rw.Save("ExportOrdersTime", DateTimePicker.Value.ToString)
        rw.Save("ExportItems", chkExportItems.Checked)
        rw.Save("ExportInternetItems", chkInternetOnly.Checked)
        rw.Save("ExportOrders", chkOrderExport.Checked)
        rw.Save("ExportClients", chkClientExport.Checked)
        rw.Save("inklRG", chkRG.Checked)
        rw.Save("inklAG", chkAG.Checked)
        rw.Save("ExportInklBeschreibung", chkInklBeschreibung.Checked)
        rw.Save("ExportInklPosBeschreibung", chkInklPosBeschreibung.Checked)
        ' SelectedItem is a row view of the table bound in Load, so the lID column can be read
        ' directly; -1 stores the "all" choice.
        rw.Save("ExportClientKundengruppe", cmbKundengruppe.SelectedItem("lID"))
        AddLog("aktuelle Einstellungen gespeichert", "", LogIcons.Info)
    End Sub
#End Region

#Region " Invoice2go Export"

    ''' <summary>
    ''' SaveSettings must run first, because GetItems reads the price group from the stored index
    ''' and not from the combo box. barFiles counts three stages and advances after each one,
    ''' whether or not that group was checked. The first failing insert closes sqlite and returns
    ''' False, so the groups after it are not written.
    ''' </summary>
    Private Function Invoice2go() As Boolean
        SaveSettings()
        ' The folder saved after the previous successful choice becomes the dialog's starting
        ' folder.
        SaveFileDialog.InitialDirectory = rw.Read("SaveDir")
        frmMain.barFiles.Maximum = 3
        frmMain.barFiles.Value = 0
        If SaveFileDialog.ShowDialog = DialogResult.OK Then
            ' The folder of the chosen file is stored and used as InitialDirectory next time.
            rw.Save("SaveDir", Path.GetDirectoryName(SaveFileDialog.FileName))
            If Not sqlite.CreateDBInvoice2go(SaveFileDialog.FileName) Then
                AddLog("Erstellen der Datenbank für Invoice2go fehlgeschlagen", "", LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        Else
            ' A cancelled dialog returns before sqlite was used, so there is nothing to close.
            AddLog("Angabe des Dateinamens abgebrochen", "", LogIcons.Error)
            Return False
        End If

        If chkExportItems.Checked Then
            AddLog("Artikel werden hinzugefügt", "", LogIcons.Info)
            If sqlite.InsertItems(GetItems()) Then
                AddLog("Hinzufügen der Artikel erfolgreich abgeschlossen", "", LogIcons.Success)
            Else
                AddLog("Hinzufügen der Artikel fehlgeschlagen", "", LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 1

        If chkOrderExport.Checked Then
            AddLog("Aufträge werden hinzugefügt", "", LogIcons.Info)
            ' GetOrders and GetOrderitems are called here without parentheses, so both tables are
            ' fetched before InsertOrders runs.
            If sqlite.InsertOrders(GetOrders, GetOrderitems) Then
                AddLog("Hinzufügen der Aufträge erfolgreich abgeschlossen", "", LogIcons.Success)
            Else
                AddLog("Hinzufügen der Aufträge fehlgeschlagen", "", LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 2

        If chkClientExport.Checked Then
            AddLog("Kunden werden hinzugefügt", "", LogIcons.Info)
            If sqlite.InsertClients(GetClients()) Then
                AddLog("Hinzufügen der Kunden erfolgreich abgeschlossen", "", LogIcons.Success)
            Else
                AddLog("Hinzufügen der Kunden fehlgeschlagen", "", LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 3
        sqlite.Close()
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 when item export is off. Otherwise it counts all items, or only those with
    ''' bStatus_WebShop = 1, which is the same choice GetItems makes.
    ''' </summary>
    Private Function GetItemCount() As Integer
        If chkExportItems.Checked And Not chkInternetOnly.Checked Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel")
        ElseIf chkExportItems.Checked And chkInternetOnly.Checked Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE bStatus_WebShop = 1")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Does not check chkClientExport; its callers decide when to show the count. The group id is
    ''' put into the filter as a quoted literal.
    ''' </summary>
    Private Function GetClientCount() As Integer
        If cmbKundengruppe.SelectedItem("lID") = -1 Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE lKundengruppenID = '" _
                               & cmbKundengruppe.SelectedItem("lID") & "'")
        End If
    End Function

    ''' <summary>
    ''' _tmp collects quoted codes: AG adds '0' and RG adds '3'. Both together give ''0''3'', which
    ''' Replace turns into '0','3'. With neither checked, IN (NULL) matches no row, so the count is
    ''' 0. Only orders with Verweis_weiter_in_nr = 0 created after midnight of the picked date are
    ''' counted.
    ''' </summary>
    Private Function GetOrdersCount() As Integer
        If chkOrderExport.Checked Then
            Dim _tmp As String = ""
            If chkAG.Checked Then
                _tmp &= "'0'"
            End If
            If chkRG.Checked Then
                _tmp &= "'3'"
            End If
            If _tmp = "" Then _tmp = "NULL"
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" &
                               _tmp.Replace("''", "','") &
                               ") AND Verweis_weiter_in_nr = 0 AND System_created > '" &
                               DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The comma join with equal ArtikelNr acts as an inner join, so an item without a price row
    ''' for MengeNr 1 in the chosen group is left out.
    ''' </summary>
    Private Function GetItems() As DataTable
        If chkInternetOnly.Checked Then
            Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur FROM FK_Artikel a, FK_Preismatrix p WHERE a.bStatus_WebShop = 1 AND a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND PreisgrpNr = " & CDbl(rw.Read("ExportPricegoupIdx", 0)) + 1)
        Else
            Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur FROM FK_Artikel a, FK_Preismatrix p WHERE a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND PreisgrpNr = " & CDbl(rw.Read("ExportPricegoupIdx", 0)) + 1)
        End If
    End Function

    Private Function GetClients() As DataTable
        If cmbKundengruppe.SelectedItem("lID") = -1 Then
            Return lc.GetTable("SELECT * FROM FK_Kunde")
        Else
            Return lc.GetTable("SELECT * FROM FK_Kunde WHERE lKundengruppenID = '" _
                               & cmbKundengruppe.SelectedItem("lID") & "'")
        End If
    End Function

    ''' <summary>
    ''' Uses the same filter as GetOrdersCount, so the logged count matches the orders fetched for
    ''' the same settings; returns Nothing when order export is off.
    ''' </summary>
    Private Function GetOrders() As DataTable
        If chkOrderExport.Checked Then
            Dim _tmp As String = ""
            If chkAG.Checked Then
                _tmp &= "'0'"
            End If
            If chkRG.Checked Then
                _tmp &= "'3'"
            End If
            If _tmp = "" Then _tmp = "NULL"
            Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" &
                               _tmp.Replace("''", "','") &
                               ") AND Verweis_weiter_in_nr = 0 AND System_created > '" &
                               DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Positions are matched to their order on both AuftragsKennung and AuftragsNr and sorted by
    ''' P.LNr. SELECT * returns the columns of both tables, under the same order filter as
    ''' GetOrders.
    ''' </summary>
    Private Function GetOrderitems() As DataTable
        If chkOrderExport.Checked Then
            Dim _tmp As String = ""
            If chkAG.Checked Then
                _tmp &= "'0'"
            End If
            If chkRG.Checked Then
                _tmp &= "'3'"
            End If
            If _tmp = "" Then _tmp = "NULL"
            Return lc.GetTable("SELECT * FROM FK_Auftrag A, FK_AuftragPos P WHERE " &
                               "A.AuftragsKennung IN (" & _tmp.Replace("''", "','") & ") AND " &
                               "A.AuftragsKennung=P.AuftragsKennung AND " &
                               "A.Verweis_weiter_in_nr = 0 AND " &
                               "A.AuftragsNr = P.AuftragsNr AND " &
                               "A.System_created > '" &
                               DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' " &
                               "ORDER BY P.LNr")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs every row through FixRow while stepping barLines, then advances barFiles by one. FixRow
    ''' changes the row in place, so dt already holds the replacements when it is returned.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        frmMain.barLines.Maximum = dt.Rows.Count
        frmMain.barLines.Value = 0
        For Each dr As DataRow In dt.Rows
            frmMain.barLines.Value += 1
            dr = FixRow(dr)
        Next
        frmMain.barFiles.Value += 1
        Return dt
    End Function

    ''' <summary>
    ''' Chooses the replacement from the column type name with "System." removed, e.g. System.Int32
    ''' becomes "Int32", and a null is set to 0.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(i)) Then
                Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                    ' DateTime gets 1970-01-01, numeric and Boolean types get 0, and every other
                    ' type gets an empty string.
                    Case "DateTime" : row(i) = CDate("1970-01-01")
                    Case "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64", "Single", "Double", "Decimal", "Byte", "Boolean" : row(i) = 0
                    Case Else : row(i) = ""
                End Select
            End If
        Next
        Return row
    End Function

#End Region

#Region " Settings "

    Private Sub LoadUserSets()
    End Sub

#End Region

    ''' <summary>
    ''' Enables the item sub-options together with item export and logs the new count, which is 0
    ''' when unchecked.
    ''' </summary>
    Private Sub chkExportItems_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExportItems.CheckedChanged
        cmbItemPriceGroup.Enabled = chkExportItems.Checked
        chkInklBeschreibung.Enabled = chkExportItems.Checked
        chkInternetOnly.Enabled = chkExportItems.Checked
        AddLog(GetItemCount() & " Artikel bereit zum exportieren", "", LogIcons.Info)
    End Sub

    ''' <summary>
    ''' Only the wording of the log line differs; GetItemCount already applies the web shop filter.
    ''' </summary>
    Private Sub chkInternetOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInternetOnly.CheckedChanged
        If chkInternetOnly.Checked Then
            AddLog(GetItemCount() & " Internetartikel bereit zum exportieren", "", LogIcons.Info)
        Else
            AddLog(GetItemCount() & " Stammartikel bereit zum exportieren", "", LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' All three branches where AG or RG is checked log the same message. Only the case with
    ''' neither checked logs that no orders are ready.
    ''' </summary>
    Private Sub chkOrderExport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderExport.CheckedChanged
        DateTimePicker.Enabled = chkOrderExport.Checked
        chkRG.Enabled = chkOrderExport.Checked
        chkAG.Enabled = chkOrderExport.Checked
        chkInklPosBeschreibung.Enabled = chkOrderExport.Checked
        If chkAG.Checked And chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        ElseIf chkAG.Checked And Not chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        ElseIf Not chkAG.Checked And chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        Else
            AddLog("keine Aufträge bereit zum exportieren", "", LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Setting the picker's Value in Load also fires this, which adds a count line that the later
    ''' log clear removes.
    ''' </summary>
    Private Sub DateTimePicker_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateTimePicker.ValueChanged
        AuftragsCountLog()
    End Sub

    Private Sub chkRG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRG.CheckedChanged
        AuftragsCountLog()
    End Sub

    Private Sub chkAG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAG.CheckedChanged
        AuftragsCountLog()
    End Sub

    Private Sub chkClientExport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkClientExport.CheckedChanged
        cmbKundengruppe.Enabled = chkClientExport.Checked
        If chkClientExport.Checked Then
            AddLog(GetClientCount() & " Kunden bereit zum exportieren", "", LogIcons.Info)
        Else
            AddLog("keine Kunden bereit zum exportieren", "", LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Logs only while the combo is enabled, so selection changes made while client export is off
    ''' stay out of the log.
    ''' </summary>
    Private Sub cmbKundengruppe_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbKundengruppe.SelectedIndexChanged
        If cmbKundengruppe.Enabled Then
            AddLog(GetClientCount() & " Kunden bereit zum exportieren", "", LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Repeats the branch logic of chkOrderExport_CheckedChanged for changes to the date and to the
    ''' AG and RG options.
    ''' </summary>
    Private Sub AuftragsCountLog()
        If chkAG.Checked And chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        ElseIf chkAG.Checked And Not chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        ElseIf Not chkAG.Checked And chkRG.Checked Then
            AddLog(GetOrdersCount() & " Aufträge bereit zum exportieren", "", LogIcons.Info)
        Else
            AddLog("keine Aufträge bereit zum exportieren", "", LogIcons.Info)
        End If
    End Sub
End Class
