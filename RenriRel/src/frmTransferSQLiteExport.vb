' Exports items, customers and orders into a new SQLite database file that the user chooses,
' filtered by goods group, customer group, representative, order type and creation date. On load
' it restores the last filter choices, enables option groups from single characters of the license
' code, and logs how many records each filter would export. Each later filter change logs a fresh
' count. The export button saves the settings, asks for a file name, has the sqlite object create
' the database, and then inserts the three record sets in order, closing and stopping at the first
' failure. The sqlite object reports back through its Message and ProgressBar events, which feed
' the list-view log and the main window's progress bars.
Imports System.IO

Public Class frmTransferSQLiteExport

    ''' <summary>
    ''' The values double as image indices for log rows and, from 0 to 3, as indices into the label
    ''' array in SaveLog. NoIcon (-1) leaves a row without an image.
    ''' </summary>
    Public Enum LogIcons
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum

    Private oType As Type

    ''' <summary>
    ''' Declared WithEvents so sqlite_Message and sqlite_ProgressBar receive its events. Setting it
    ''' to Nothing on close also detaches those handlers.
    ''' </summary>
    Private WithEvents sqlite As New sqlite

    Private Sub frmTransfer_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        sqlite = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the editor list each time the form's visibility changes. Row 0 always has an empty
    ''' device number and the "&lt; neuer Bearbeiter &gt;" caption. Every list entry must contain a
    ''' ";": the text before it becomes the device number and the text after it the caption. An
    ''' entry without a ";" makes index (1) throw.
    ''' </summary>
    Private Sub vischanged() Handles Me.VisibleChanged
        Dim dt As New DataTable
        dt.Columns.Add("Gerätenummer")
        dt.Columns.Add("Bearbeiter")
        dt.Rows.Add("", "< neuer Bearbeiter >")
        For Each Bearbeiter As String In globalProfile.Bearbeiterliste
            dt.Rows.Add(Split(Bearbeiter, ";")(0), Split(Bearbeiter, ";")(1))
        Next
        cmbBearbeiter.DataSource = dt
        cmbBearbeiter.DisplayMember = "Bearbeiter"
    End Sub

    Private Sub frmTransfer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Compares the single character at index 22 of the license code with "A". When it does not
        ' match, the order group is disabled and relabelled as an optional module.
        If lic.License.Code.Substring(22, 1) = "A" Then
            Me.GroupBox3.Enabled = True
        Else
            Me.GroupBox3.Enabled = False
            Me.GroupBox3.Text = "optionales Zusatzmodul Orderexport"
        End If

        ' The character at index 21 unlocks both the item group and the customer group together.
        If lic.License.Code.Substring(21, 1) = "A" Then
            Me.GroupBox2.Enabled = True
            Me.GroupBox4.Enabled = True
        Else
            Me.GroupBox2.Enabled = False
            Me.GroupBox2.Text = "optionales Zusatzmodul Artikelexport"
            Me.GroupBox4.Enabled = False
            Me.GroupBox4.Text = "optionales Zusatzmodul Kundenexport"
        End If

        ' These keys are the same ones SaveSettings writes, so the form reopens with the last
        ' export choices.
        Me.chkExportItems.Checked = rw.Read("ExportItems", False, "")
        Me.chkOrderExport.Checked = rw.Read("ExportOrders", False, "")
        Me.chkInternetOnly.Checked = rw.Read("ExportInternetItems", False, "")
        Me.chkInklBeschreibung.Checked = rw.Read("ExportInklBeschreibung", False, "")
        Me.chkInklPosBeschreibung.Checked = rw.Read("ExportInklPosBeschreibung", False, "")
        Me.cmbItemPriceGroup.SelectedIndex = rw.Read("ExportPricegoupIdx", Me.cmbItemPriceGroup.SelectedIndex, "")
        Me.DateTimePicker.Value = rw.Read("ExportOrdersTime", Me.DateTimePicker.Value.ToString, "")

        Dim dt As DataTable = lc.GetTable("SELECT * FROM FK_Kundengruppen")
        If dt Is Nothing Then
            dt = New DataTable
            dt.Columns.Add("lID")
            dt.Columns.Add("szBezeichnung")
        End If
        dt.Rows.Add(-1, "< alle >")

        Me.cmbKundengruppe.DataSource = dt
        Me.cmbKundengruppe.DisplayMember = "szBezeichnung"
        Me.chkClientExport.Checked = rw.Read("ExportClients", False, "")
        ' The default is the last row, which is the "< alle >" row just appended. The loop keeps
        ' the last row whose lID equals the saved value. For example, a saved -1 selects "< alle
        ' >", while a saved ID that no longer exists also falls back to it.
        Dim i As Integer = dt.Rows.Count - 1
        For intZ As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(intZ)("lID") = rw.Read("ExportClientKundengruppe", -1, "") Then
                i = intZ
            End If
        Next
        Me.cmbKundengruppe.SelectedIndex = i

        Dim dtVertreter As DataTable = lc.GetTable("SELECT * FROM FK_Vertreter")
        If dtVertreter Is Nothing Then
            dtVertreter = New DataTable
            dtVertreter.Columns.Add("lID")
            dtVertreter.Columns.Add("szBezeichnung")
        End If
        dtVertreter.Rows.Add(-1, "< alle >")

        Me.cmbVertreter.DataSource = dtVertreter
        Me.cmbVertreter.DisplayMember = "szBezeichnung"
        ' Same selection scheme as the customer group: fall back to "< alle >" and keep the last
        ' row whose ID matches the saved representative.
        i = dtVertreter.Rows.Count - 1
        For intZ As Integer = 0 To dtVertreter.Rows.Count - 1
            If dtVertreter.Rows(intZ)("lID") = rw.Read("ExportVertreter", -1, "") Then
                i = intZ
            End If
        Next
        Me.cmbVertreter.SelectedIndex = i

        Dim dtW As DataTable = lc.GetTable("SELECT WarengrpNr,Bezeichnung FROM FK_Warengruppe")
        If dtW Is Nothing Then
            dtW = New DataTable
            dtW.Columns.Add("WarengrpNr")
            dtW.Columns.Add("Bezeichnung")
        End If
        ' Goods groups are matched on WarengrpNr rather than lID. The combo box is enabled only
        ' while item export is checked.
        dtW.Rows.Add(-1, "< alle >")

        Me.cmbWarengruppe.DataSource = dtW
        Me.cmbWarengruppe.DisplayMember = "Bezeichnung"
        Me.cmbWarengruppe.Enabled = Me.chkExportItems.Checked
        i = dtW.Rows.Count - 1
        For intZ As Integer = 0 To dtW.Rows.Count - 1
            If dtW.Rows(intZ)("WarengrpNr") = rw.Read("ExportWarengruppe", -1, "") Then
                i = intZ
            End If
        Next
        Me.cmbWarengruppe.SelectedIndex = i

        Me.lstLog.Items.Clear()
        Me.Update()

        ' When the saved counter under "lf" has reached the license's UseCounter, the license file
        ' is deleted, a message is shown, and loading stops. The count logs and the checkbox
        ' handler rewiring below are then skipped.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & CStr(lic.License.UseCounter) & " Dateitransfers frei", , LogIcons.Info)
            End If
        End If

        If lic.License.UseLimit > 0 Then
            ' Remaining file licenses are UseLimit minus the user count. For example, a limit of
            ' 10 and a count of 7 logs "3".
            AddLog("Sie haben noch " & CStr(lic.License.UseLimit - rw.GetUserCount) & " Dateilizenzen frei", , LogIcons.Info)
        End If
        ' The handlers are detached while the three order-type boxes are restored. Otherwise each
        ' assignment would run AuftragsCountLog and log up to three intermediate counts before the
        ' final one below.
        RemoveHandler chkAB.CheckedChanged, AddressOf chkAB_CheckedChanged
        RemoveHandler chkAG.CheckedChanged, AddressOf chkAG_CheckedChanged
        RemoveHandler chkRG.CheckedChanged, AddressOf chkRG_CheckedChanged
        chkRG.Checked = rw.Read("inklRG", False, "")
        chkAG.Checked = rw.Read("inklAG", False, "")
        chkAB.Checked = rw.Read("inklAB", False, "")
        ' The order-type boxes are only editable while order export is checked, matching
        ' chkOrderExport_CheckedChanged.
        chkRG.Enabled = Me.chkOrderExport.Checked
        chkAG.Enabled = Me.chkOrderExport.Checked
        chkAB.Enabled = Me.chkOrderExport.Checked
        AddHandler chkAB.CheckedChanged, AddressOf chkAB_CheckedChanged
        AddHandler chkAG.CheckedChanged, AddressOf chkAG_CheckedChanged
        AddHandler chkRG.CheckedChanged, AddressOf chkRG_CheckedChanged

        AddLog(GetItemCount & " Artikel bereit zum exportieren", , LogIcons.Info)
        AddLog(GetClientCount & " Kunden bereit zum exportieren", , LogIcons.Info)
        AddLog(GetOrdersCount & " Aufträge bereit zum exportieren", , LogIcons.Info)
        Call LoadUserSets()
    End Sub

#Region "Message Logging"

    ''' <summary>
    ''' Passes the sqlite object's status messages into this form's log, keeping its row text and
    ''' icon.
    ''' </summary>
    Private Sub sqlite_Message(ByVal message As String, ByVal zeile As String, ByVal icon As frmTransferSQLiteExport.LogIcons) Handles sqlite.Message
        AddLog(message, zeile, icon)
    End Sub

    ''' <summary>
    ''' Protocol of the event: a positive max replaces the bar maximum, a positive inc advances the
    ''' bar, and an inc of 0 or below resets the bar to 0. So a caller can set a new maximum and
    ''' reset the bar in one event with (max, 0).
    ''' </summary>
    Private Sub sqlite_ProgressBar(ByVal max As Integer, ByVal inc As Integer) Handles sqlite.ProgressBar
        If max > 0 Then frmMain.barLines.Maximum = max
        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If
    End Sub

    ''' <summary>Fügt einen Fehler in die Logdatei ein</summary>
    ''' <param name="msg">Nachricht kann auch leer sein</param>
    ''' <param name="row">Fehlerzeile kann auch leer sein</param>
    ''' <remarks></remarks>
    Public Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        'break msg in parts of 70 chars
        Dim parts() As String = Split(msg, " ")
        ' Words are collected until adding the next one would pass 70 characters. The collected
        ' text then becomes its own row, and the word starts the next row. For example, with 60
        ' characters collected and an 11-character word, 71 > 70, so a row is emitted. Every word
        ' carries a trailing space.
        Dim txt As String = ""
        For Each part As String In parts
            If txt.Length + part.Length > 70 Then
                Dim item = Me.lstLog.Items.Add("")
                ' The icon is set only on rows with text. If the first word alone exceeds 70
                ' characters, an empty row without an icon is emitted first.
                If txt <> "" And icon > LogIcons.NoIcon Then item.ImageIndex = icon
                item.SubItems.Add(txt)
                If row = "" Then
                    item.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    item.SubItems.Add(row)
                End If
                ' The Tag holds the time and marks a row for SaveLog. A word made only of dashes,
                ' such as a separator, leaves its row untagged.
                If part.Replace("-", "") <> "" Then item.Tag = Now
                Me.lstLog.TopItem = item
                txt = part & " "
            Else
                txt &= part & " "
            End If
        Next
        ' The remaining words always form a final row, even when msg is empty. No Tag is set on
        ' this row here.
        Dim itm = Me.lstLog.Items.Add("")
        If txt <> "" And icon > LogIcons.NoIcon Then itm.ImageIndex = icon
        itm.SubItems.Add(txt)
        If row = "" Then
            itm.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            itm.SubItems.Add(row)
        End If
        ' Scrolls to the newest row. Update repaints at once so messages appear during long
        ' synchronous work.
        If Me.lstLog.Items.Count > 0 Then Me.lstLog.Items((Me.lstLog.Items.Count - 1)).EnsureVisible()
        Me.Update()
    End Sub

    ''' <summary>Hebt Fehler in der Log auf</summary>
    Public Sub ResetLog()
        ' Clearing every Tag means the next SaveLog writes none of the current rows.
        For Each itm As ListViewItem In Me.lstLog.Items
            itm.Tag = Nothing
        Next
    End Sub

    ''' <summary>Speichert die Logmeldung in die Datei</summary>
    ''' <param name="fileName"></param>
    ''' <remarks></remarks>
    Public Sub SaveLog(ByVal fileName As String)
        Dim sw As New StreamWriter(fileName)
        ' These labels are indexed by ImageIndex, so their order must match LogIcons Success (0)
        ' to Info (3).
        Dim types() As String = New String() {"Erfolgreich", "Warnung", "Error", "Information"}
        sw.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        ' Space(100) turned into dashes gives a 100-character rule line.
        sw.WriteLine(Space(100).Replace(" ", "-"))
        For Each itm As ListViewItem In Me.lstLog.Items
            ' Only tagged rows are written. Each Tag is cleared after writing, so saving again
            ' adds only rows logged since the last save.
            If Not itm.Tag Is Nothing Then
                sw.WriteLine()
                If itm.ImageIndex >= 0 Then
                    sw.WriteLine(CDate(itm.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & types(itm.ImageIndex) & "]")
                    sw.WriteLine(itm.SubItems(1).Text)
                    sw.WriteLine("Zeile: " & itm.SubItems(2).Text)
                Else
                    sw.WriteLine(CDate(itm.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    sw.WriteLine(itm.SubItems(1).Text)
                    sw.WriteLine("Zeile: " & itm.SubItems(2).Text)
                End If
                itm.Tag = Nothing
            End If
        Next
        sw.Close()
    End Sub

#End Region

    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        ' Same demo limit check as on load. An expired demo stops before any export starts.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & CStr(lic.License.UseCounter) & " Dateiimporte frei", , LogIcons.Info)
            End If
        End If

        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        ' The export runs only for license type "5". Any other type just logs an error. The
        ' progress bars are hidden again in both cases.
        If lic.License.LicenseType = "5" Then
            If Invoice2go() Then AddLog("Datenbankexport für Invoice2go erfolgreich abgeschlossen", , LogIcons.Success)
        Else
            AddLog("Lizenztyp unbekannt", , LogIcons.Error)
        End If
        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
    End Sub

#Region "Invoice2go Export"

    ''' <summary>
    ''' Must run before the export reads its data, because GetItems takes the price group from the
    ''' saved "ExportPricegoupIdx" value and not from the combo box.
    ''' </summary>
    Private Sub SaveSettings()
        rw.Save("ExportPricegoupIdx", Me.cmbItemPriceGroup.SelectedIndex, "")
        rw.Save("ExportOrdersTime", Me.DateTimePicker.Value.ToString, "")
        rw.Save("ExportItems", Me.chkExportItems.Checked, "")
        rw.Save("ExportInternetItems", Me.chkInternetOnly.Checked, "")
        rw.Save("ExportOrders", Me.chkOrderExport.Checked, "")
        rw.Save("ExportClients", Me.chkClientExport.Checked, "")
        rw.Save("inklRG", Me.chkRG.Checked, "")
        rw.Save("inklAG", Me.chkAG.Checked, "")
        rw.Save("inklAB", Me.chkAB.Checked, "")
        rw.Save("ExportInklBeschreibung", Me.chkInklBeschreibung.Checked, "")
        rw.Save("ExportInklPosBeschreibung", Me.chkInklPosBeschreibung.Checked, "")

        ' Saves the key column of the selected row, not its index. The load loop looks rows up
        ' again by this key.
        rw.Save("ExportClientKundengruppe", Me.cmbKundengruppe.SelectedItem("lID"), "")
        rw.Save("ExportVertreter", Me.cmbVertreter.SelectedItem("lID"), "")
        rw.Save("ExportWarengruppe", Me.cmbWarengruppe.SelectedItem("WarengrpNr"), "")
        AddLog("aktuelle Einstellungen gespeichert", , LogIcons.Info)
    End Sub

    Private Function Invoice2go() As Boolean

        SaveSettings()

        ' The dialog starts in the last used directory. Once a file is confirmed, that directory
        ' is saved for next time.
        SaveFileDialog.InitialDirectory = rw.Read("SaveDir", "", "")

        ' Three stages (items, orders, customers) each set the file bar to 1, 2 and 3 after they
        ' finish. A stage that is unchecked still advances the bar.
        frmMain.barFiles.Maximum = 3
        frmMain.barFiles.Value = 0

        If SaveFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then

            rw.Save("SaveDir", Path.GetDirectoryName(SaveFileDialog.FileName), "")

            ' Taxes, editor serial and the highest existing number for each of the four order
            ' kinds are all computed before the database is created, using the current filter
            ' selections.
            If Not sqlite.CreateDBInvoice2go(SaveFileDialog.FileName, GetItemTaxes, GetBearbeiterserial _
                                 , Me.GetMaxBeNrAG, Me.GetMaxBeNrAB, Me.GetMaxBeNrRG, Me.GetMaxBeNrGS) Then
                AddLog("Erstellen der Datenbank für Invoice2go fehlgeschlagen", , LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        Else
            ' On cancel it returns False without calling sqlite.Close.
            AddLog("Angabe des Dateinamens abgebrochen", , LogIcons.Error)
            Return False
        End If

        ' Each stage closes the sqlite object and returns False on failure, so later stages are
        ' skipped. Stages that already succeeded stay in the file.
        If Me.chkExportItems.Checked Then
            AddLog("Artikel werden hinzugefügt", , LogIcons.Info)
            If sqlite.InsertItems(GetItems()) Then
                AddLog("Hinzufügen der Artikel erfolgreich abgeschlossen", , LogIcons.Success)
            Else
                AddLog("Hinzufügen der Artikel fehlgeschlagen", , LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 1

        If Me.chkOrderExport.Checked Then
            AddLog("Aufträge werden hinzugefügt", , LogIcons.Info)
            If sqlite.InsertOrders(GetOrders, GetOrderitems) Then
                AddLog("Hinzufügen der Aufträge erfolgreich abgeschlossen", , LogIcons.Success)
            Else
                AddLog("Hinzufügen der Aufträge fehlgeschlagen", , LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 2

        If Me.chkClientExport.Checked Then
            AddLog("Kunden werden hinzugefügt", , LogIcons.Info)
            If sqlite.InsertClients(GetClients) Then
                AddLog("Hinzufügen der Kunden erfolgreich abgeschlossen", , LogIcons.Success)
            Else
                AddLog("Hinzufügen der Kunden fehlgeschlagen", , LogIcons.Error)
                sqlite.Close()
                Return False
            End If
        End If
        frmMain.barFiles.Value = 3
        sqlite.Close()

        Return True
    End Function

    Private Function GetBearbeiterserial() As String
        ' Returns "" for the "< neuer Bearbeiter >" row.
        Return Me.cmbBearbeiter.SelectedItem("Gerätenummer")
    End Function

    ''' <summary>
    ''' Sorting by length first and then by text gives the numerically largest number among purely
    ''' numeric values. For example, "100" (length 3) comes before "99" (length 2), whereas a plain
    ''' text sort would put "99" first. ISNULL yields '0' when no row matches. AuftragsKennung 0 is
    ''' the kind that the chkAG box selects in the order queries.
    ''' </summary>
    Private Function GetMaxBeNrAG() As String
        If Me.cmbVertreter.SelectedItem("lID") = -1 Then
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 0 AND ISNUMERIC(BestellNR) = 1 ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        Else
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 0 AND ISNUMERIC(BestellNR) = 1" _
                                & " AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        End If
    End Function

    ''' <summary>
    ''' Same lookup for AuftragsKennung 1, the kind chkAB selects.
    ''' </summary>
    Private Function GetMaxBeNrAB() As String
        If Me.cmbVertreter.SelectedItem("lID") = -1 Then
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 1 AND ISNUMERIC(BestellNR) = 1 ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        Else
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 1 AND ISNUMERIC(BestellNR) = 1" _
                                & " AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        End If
    End Function

    ''' <summary>
    ''' Same lookup for AuftragsKennung 3, the kind chkRG selects.
    ''' </summary>
    Private Function GetMaxBeNrRG() As String
        If Me.cmbVertreter.SelectedItem("lID") = -1 Then
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 3 AND ISNUMERIC(BestellNR) = 1 ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        Else
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 3 AND ISNUMERIC(BestellNR) = 1" _
                                & " AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        End If
    End Function

    ''' <summary>
    ''' Same lookup for AuftragsKennung 4, the kind chkGS selects.
    ''' </summary>
    Private Function GetMaxBeNrGS() As String
        If Me.cmbVertreter.SelectedItem("lID") = -1 Then
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 4 AND ISNUMERIC(BestellNR) = 1 ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        Else
            Return lc.GetValue("SELECT ISNULL((SELECT FIRST BestellNR FROM FK_Auftrag WHERE AuftragsKennung = 4 AND ISNUMERIC(BestellNR) = 1" _
                                & " AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' ORDER BY LENGTH(BestellNR) DESC, BestellNR DESC),'0')")
        End If
    End Function

    ''' <summary>
    ''' The first branch counts all items, the second only those with bStatus_WebShop = 1. Each
    ''' narrows to one goods group unless "&lt; alle &gt;" (-1) is selected. If the goods group
    ''' combo box is empty, no Return runs and the Integer result defaults to 0.
    ''' </summary>
    Private Function GetItemCount() As Integer
        If Me.chkExportItems.Checked And Me.chkInternetOnly.Checked = False Then
            'stammartikel
            If Me.cmbWarengruppe.Items.Count > 0 Then
                If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel")
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "'")
                End If
            End If
        ElseIf Me.chkExportItems.Checked And Me.chkInternetOnly.Checked Then
            'internetartikel
            If Me.cmbWarengruppe.Items.Count > 0 Then
                If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE bStatus_WebShop = 1")
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE bStatus_WebShop = 1 AND WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "'")
                End If
            End If
        Else
            'no items
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The query shape follows the two filters, where -1 means no filter. If the representative
    ''' combo box has no items, only the customer group filter applies. GetClients builds the same
    ''' WHERE clauses, so the logged count and the exported rows match only while both stay in sync.
    ''' </summary>
    Private Function GetClientCount() As Integer
        If Me.cmbKundengruppe.SelectedItem("lID") = -1 Then
            If Me.cmbVertreter.Items.Count > 0 Then
                If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "'")
                End If
            Else
                Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
            End If
        Else
            If Me.cmbVertreter.Items.Count > 0 Then
                If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                End If
            Else
                Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
            End If
        End If
    End Function

    Private Function GetOrdersCount() As Integer
        If Me.chkOrderExport.Checked Then
            ' Each checked box appends a quoted kind code, and the Replace puts commas between
            ' them. For example, AG and AB give "'0''1'", which becomes "'0','1'". With nothing
            ' checked, IN (NULL) matches no rows.
            Dim types As String = ""
            If Me.chkAG.Checked Then types &= "'0'"
            If Me.chkRG.Checked Then types &= "'3'"
            If Me.chkAB.Checked Then types &= "'1'"
            If Me.chkGS.Checked Then types &= "'4'"
            If types = "" Then types = "NULL"

            If Me.cmbKundengruppe.SelectedItem("lID") = -1 Then
                If Me.cmbVertreter.Items.Count > 0 Then
                    If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                        ' The day is formatted as midnight and compared with ">", so orders
                        ' created after the start of the picked day count. Rows with a non-zero
                        ' Verweis_weiter_in_nr are excluded.
                        Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
                    Else
                        Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "'")
                    End If
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
                End If
            Else
                If Me.cmbVertreter.Items.Count > 0 Then
                    If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                        Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                    Else
                        Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                    End If
                Else
                    Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                End If
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Collects the distinct positive tax percentages for the items that would be exported. It
    ''' follows each goods group's domestic account to the tax rules, keeps only rules with the
    ''' latest validity date among those accounts, and maps their keys to percentages. The four
    ''' variants differ only in the web-shop flag and the goods group filter.
    ''' </summary>
    Private Function GetItemTaxes() As DataTable
        Dim sql As String
        If Me.chkInternetOnly.Checked Then
            If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                sql = ("SELECT DISTINCT(dftProzent) FROM BH_STEUERSCHLUESSEL WHERE dftProzent >0 AND lNr IN (SELECT DISTINCT(lSteuer) " _
                        & "FROM BH_STEUERAUTOMATIK WHERE datGueltigAb IN (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK " _
                        & "WHERE lKonto IN(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE bStatus_WebShop = 1))) AND lKonto IN " _
                        & "(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE bStatus_WebShop = 1)))")
            Else
                sql = ("SELECT DISTINCT(dftProzent) FROM BH_STEUERSCHLUESSEL WHERE dftProzent >0 AND lNr IN (SELECT DISTINCT(lSteuer) " _
                        & "FROM BH_STEUERAUTOMATIK WHERE datGueltigAb IN (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK " _
                        & "WHERE lKonto IN(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE bStatus_WebShop = 1 AND WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "'))) AND lKonto IN " _
                        & "(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE bStatus_WebShop = 1 AND WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "')))")
            End If
        Else
            If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                sql = ("SELECT DISTINCT(dftProzent) FROM BH_STEUERSCHLUESSEL WHERE dftProzent >0 AND lNr IN (SELECT DISTINCT(lSteuer) " _
                        & "FROM BH_STEUERAUTOMATIK WHERE datGueltigAb IN (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK " _
                        & "WHERE lKonto IN(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel))) AND lKonto IN " _
                        & "(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel)))")
            Else
                sql = ("SELECT DISTINCT(dftProzent) FROM BH_STEUERSCHLUESSEL WHERE dftProzent >0 AND lNr IN (SELECT DISTINCT(lSteuer) " _
                        & "FROM BH_STEUERAUTOMATIK WHERE datGueltigAb IN (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK " _
                        & "WHERE lKonto IN(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "'))) AND lKonto IN " _
                        & "(SELECT DISTINCT(Kontierung_inland) FROM FK_Warengruppe WHERE WarengrpNr IN " _
                        & "(SELECT DISTINCT(WarengrpNr) FROM FK_Artikel WHERE WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "')))")
            End If
        End If
        Return lc.GetTable(sql)
    End Function

    Private Function GetItems() As DataTable
        ' Price group number is the saved index plus one. For example, a saved index of 2 gives
        ' PreisgrpNr = 3. Only the quantity tier MengeNr = 1 is used, so each item yields one row
        ' per matching price entry.
        If Me.chkInternetOnly.Checked Then
            If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur" _
                   & " FROM FK_Artikel a, FK_Preismatrix p WHERE a.bStatus_WebShop = 1 AND a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND PreisgrpNr = " _
                   & CStr(CDbl(rw.Read("ExportPricegoupIdx", 0, "")) + 1))
            Else
                Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur" _
                    & " FROM FK_Artikel a, FK_Preismatrix p WHERE a.bStatus_WebShop = 1 AND a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "' AND PreisgrpNr = " _
                    & CStr(CDbl(rw.Read("ExportPricegoupIdx", 0, "")) + 1))
            End If
        Else
            If Me.cmbWarengruppe.SelectedItem("WarengrpNr") = -1 Then
                Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur" _
                    & " FROM FK_Artikel a, FK_Preismatrix p WHERE a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND PreisgrpNr = " _
                    & CStr(CDbl(rw.Read("ExportPricegoupIdx", 0, "")) + 1))
            Else
                Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, p.Vk_preis_eur" _
                    & " FROM FK_Artikel a, FK_Preismatrix p WHERE a.ArtikelNr = p.ArtikelNr AND MengeNr = 1 AND WarengrpNr = '" & Me.cmbWarengruppe.SelectedItem("WarengrpNr") & "' AND PreisgrpNr = " _
                        & CStr(CDbl(rw.Read("ExportPricegoupIdx", 0, "")) + 1))
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors the WHERE clauses of GetClientCount but returns every column of the matching
    ''' customers.
    ''' </summary>
    Private Function GetClients() As DataTable
        If Me.cmbKundengruppe.SelectedItem("lID") = -1 Then
            If Me.cmbVertreter.Items.Count > 0 Then
                If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                    Return lc.GetTable("SELECT * FROM FK_Kunde")
                Else
                    Return lc.GetTable("SELECT * FROM FK_Kunde WHERE lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "'")
                End If
            Else
                Return lc.GetTable("SELECT * FROM FK_Kunde")
            End If
        Else
            If Me.cmbVertreter.Items.Count > 0 Then
                If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                    Return lc.GetTable("SELECT * FROM FK_Kunde WHERE lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                Else
                    Return lc.GetTable("SELECT * FROM FK_Kunde WHERE lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                End If
            Else
                Return lc.GetTable("SELECT * FROM FK_Kunde WHERE lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the same type list and filters as GetOrdersCount. Returns Nothing when order export
    ''' is unchecked.
    ''' </summary>
    Private Function GetOrders() As DataTable
        If Me.chkOrderExport.Checked Then
            Dim types As String = ""
            If Me.chkAG.Checked Then types &= "'0'"
            If Me.chkRG.Checked Then types &= "'3'"
            If Me.chkAB.Checked Then types &= "'1'"
            If Me.chkGS.Checked Then types &= "'4'"
            If types = "" Then types = "NULL"

            If Me.cmbKundengruppe.SelectedItem("lID") = -1 Then
                If Me.cmbVertreter.Items.Count > 0 Then
                    If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                        Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
                    Else
                        Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "'")
                    End If
                Else
                    Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'")
                End If
            Else
                If Me.cmbVertreter.Items.Count > 0 Then
                    If Me.cmbVertreter.SelectedItem("lID") = -1 Then
                        Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                    Else
                        Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lVertreterID = '" & Me.cmbVertreter.SelectedItem("lID") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                    End If
                Else
                    Return lc.GetTable("SELECT * FROM FK_Auftrag WHERE AuftragsKennung IN (" & types.Replace("''", "','") & ") AND Verweis_weiter_in_nr = 0 AND System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "' AND lKundengruppenID = '" & Me.cmbKundengruppe.SelectedItem("lID") & "'")
                End If
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Joins each order to its positions on kind and order number, ordered by position number. Only
    ''' the type, Verweis_weiter_in_nr and date filters apply here, not the customer group or
    ''' representative selection.
    ''' </summary>
    Private Function GetOrderitems() As DataTable
        If Me.chkOrderExport.Checked Then

            Dim types As String = ""
            If Me.chkAG.Checked Then types &= "'0'"
            If Me.chkRG.Checked Then types &= "'3'"
            If Me.chkAB.Checked Then types &= "'1'"
            If Me.chkGS.Checked Then types &= "'4'"
            If types = "" Then types = "NULL"

            Return lc.GetTable("SELECT * FROM FK_Auftrag A, FK_AuftragPos P WHERE A.AuftragsKennung IN (" & types.Replace("''", "','") & ")" _
                           & " AND A.AuftragsKennung=P.AuftragsKennung AND A.Verweis_weiter_in_nr = 0 AND A.AuftragsNr = P.AuftragsNr AND A.System_created > '" & Me.DateTimePicker.Value.ToString("yyyy-MM-dd 00:00:00.000") & "'" _
                           & " ORDER BY P.LNr")

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' FixRow changes the row in place. Assigning its result to the loop variable does not alter
    ''' the table. Each call advances the file bar by one on top of the line bar.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        frmMain.barLines.Maximum = dt.Rows.Count
        frmMain.barLines.Value = 0
        For Each row As DataRow In dt.Rows
            frmMain.barLines.Value += 1
            row = FixRow(row)
        Next
        frmMain.barFiles.Value += 1
        Return dt
    End Function

    ''' <summary>
    ''' Null replacements are 1/1/1970 for DateTime, 0 for the listed numeric and Boolean types and an empty
    ''' string for any other type. DataType.ToString gives e.g. "System.Int32", which is trimmed to
    ''' "Int32" for the match.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row.Item(i)) Then
                'make empty irgendwas
                Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                    Case "DateTime" : row.Item(i) = #1/1/1970#
                    ' Each listed type name is matched after "System." has been removed from the
                    ' column's type name.
                    Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean" : row.Item(i) = 0
                    Case Else : row.Item(i) = ""
                End Select
            End If
        Next
        Return row
    End Function

#End Region

    Private Sub LoadUserSets()
    End Sub

    ''' <summary>
    ''' Item-related controls follow the checkbox, and a fresh item count is logged.
    ''' </summary>
    Private Sub chkExportItems_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkExportItems.CheckedChanged
        Me.cmbItemPriceGroup.Enabled = Me.chkExportItems.Checked
        Me.chkInklBeschreibung.Enabled = Me.chkExportItems.Checked
        Me.chkInternetOnly.Enabled = Me.chkExportItems.Checked
        Me.cmbWarengruppe.Enabled = Me.chkExportItems.Checked
        AddLog(GetItemCount & " Artikel bereit zum exportieren", , LogIcons.Info)
    End Sub

    ''' <summary>
    ''' Only the wording changes here. GetItemCount itself chooses between the web-shop count and
    ''' the count of all items.
    ''' </summary>
    Private Sub chkInternetOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInternetOnly.CheckedChanged
        If Me.chkInternetOnly.Checked Then
            AddLog(GetItemCount & " Internetartikel bereit zum exportieren", , LogIcons.Info)
        Else
            AddLog(GetItemCount & " Stammartikel bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Enables the date and order-type controls along with order export. The count is logged only
    ''' if at least one type box is checked.
    ''' </summary>
    Private Sub chkOrderExport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOrderExport.CheckedChanged
        Me.DateTimePicker.Enabled = Me.chkOrderExport.Checked
        Me.chkRG.Enabled = Me.chkOrderExport.Checked
        Me.chkAG.Enabled = Me.chkOrderExport.Checked
        Me.chkAB.Enabled = Me.chkOrderExport.Checked
        Me.chkInklPosBeschreibung.Enabled = Me.chkOrderExport.Checked

        If Me.chkAG.Checked Or Me.chkRG.Checked Or Me.chkAB.Checked Or Me.chkGS.Checked Then
            AddLog(GetOrdersCount & " Aufträge bereit zum exportieren", , LogIcons.Info)
        Else
            AddLog("keine Aufträge bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    Private Sub DateTimePicker_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateTimePicker.ValueChanged
        Call AuftragsCountLog()
    End Sub

    Private Sub chkRG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRG.CheckedChanged
        Call AuftragsCountLog()
    End Sub

    Private Sub chkAG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAG.CheckedChanged
        Call AuftragsCountLog()
    End Sub

    Private Sub chkAB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAB.CheckedChanged
        Call AuftragsCountLog()
    End Sub

    Private Sub chkGS_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkGS.CheckedChanged
        Call AuftragsCountLog()
    End Sub

    ''' <summary>
    ''' Unchecking logs a fixed message instead of querying.
    ''' </summary>
    Private Sub chkClientExport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkClientExport.CheckedChanged
        If Me.chkClientExport.Checked Then
            AddLog(GetClientCount & " Kunden bereit zum exportieren", , LogIcons.Info)
        Else
            AddLog("keine Kunden bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Both counts depend on the customer group, so each is logged again if its export is checked.
    ''' </summary>
    Private Sub cmbKundengruppe_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbKundengruppe.SelectedIndexChanged
        If Me.chkClientExport.Checked Then
            AddLog(GetClientCount & " Kunden bereit zum exportieren", , LogIcons.Info)
        End If
        If Me.chkOrderExport.Checked Then
            AddLog(GetOrdersCount & " Auftrag/Aufträge bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' As with the customer group, the representative filter affects both the customer and the
    ''' order counts.
    ''' </summary>
    Private Sub cmbVertreter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbVertreter.SelectedIndexChanged
        If Me.chkClientExport.Checked Then
            AddLog(GetClientCount & " Kunden bereit zum exportieren", , LogIcons.Info)
        End If
        If Me.chkOrderExport.Checked Then
            AddLog(GetOrdersCount & " Auftrag/Aufträge bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Shared by the date picker and all four type boxes. With no type checked it logs a fixed
    ''' message instead of running the query.
    ''' </summary>
    Private Sub AuftragsCountLog()
        If Me.chkAG.Checked Or Me.chkRG.Checked Or Me.chkAB.Checked Or Me.chkGS.Checked Then
            AddLog(GetOrdersCount & " Auftrag/Aufträge bereit zum exportieren", , LogIcons.Info)
        Else
            AddLog("keine Aufträge bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Logs the goods-group count whether or not item export is checked. When it is unchecked,
    ''' GetItemCount returns 0.
    ''' </summary>
    Private Sub cmbWarengruppe_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWarengruppe.SelectedIndexChanged
        If Me.chkInternetOnly.Checked Then
            AddLog(GetItemCount & " Internetartikel bereit zum exportieren", , LogIcons.Info)
        Else
            AddLog(GetItemCount & " Stammartikel bereit zum exportieren", , LogIcons.Info)
        End If
    End Sub
End Class
