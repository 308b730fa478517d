' Drives the export window: it fills the export-type, order-type, status, date, warehouse and
' customer or supplier pickers, restores their last values through rw, and writes the on-screen
' log to a text file. SetImportTypes builds the lists while the change handlers are detached, then
' reattaches them and restores the export type, so that only that last step fires a handler.
' SetClientData loads customers or suppliers into two combo boxes, one sorted by name and one by
' number. The two boxes are kept in step through their shared ID column. Most change handlers
' persist the new choice and log a fresh order count from GetOrderCount.
Imports System.Data.SqlClient

Imports System.Runtime.InteropServices.Marshal
Imports System.Xml.XPath
Imports System.IO
Imports RestSharp
Imports Renci.SshNet
Imports LexOffice.Api
Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes a header and then every log entry that still carries a timestamp in its Tag. The file
    ''' is created new each time. ImageIndex 0 to 3 picks the status word from iconAsString, and an
    ''' index below 0 writes the entry without a status.
    ''' </summary>
    Sub SaveLog(ByVal fileName As String)
        Dim oStream As New StreamWriter(fileName)
        Dim iconAsString() As String = {"Erfolgreich", "Warnung", "Error", "Information"}
        oStream.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        oStream.WriteLine(Space(100).Replace(" ", "-"))
        For Each li As ListViewItem In lstLog.Items
            If Not li.Tag Is Nothing Then
                oStream.WriteLine()
                If li.ImageIndex >= 0 Then
                    oStream.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & iconAsString(li.ImageIndex) & "]")
                    oStream.WriteLine(li.SubItems(1).Text)
                    oStream.WriteLine("Zeile: " & li.SubItems(2).Text)
                Else
                    oStream.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    oStream.WriteLine(li.SubItems(1).Text)
                    oStream.WriteLine("Zeile: " & li.SubItems(2).Text)
                End If
                ' Clearing the Tag marks the entry as written, so a later SaveLog call skips it
                ' and each entry reaches a file only once.
                li.Tag = Nothing
            End If
        Next
        oStream.Close()
    End Sub
    Sub SetImportTypes()
        ' Detaching first keeps the DataSource and SelectedIndex assignments below from saving
        ' settings or logging counts while the lists are still half built.
        RemoveHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        RemoveHandler cmbZusatzprüfung.SelectedIndexChanged, AddressOf cmbZusatzprüfung_SelectedIndexChanged
        RemoveHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        RemoveHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        RemoveHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged

        Dim tblExports = New DataTable()
        tblExports.Columns.Add("Kennung")
        tblExports.Columns.Add("Bezeichnung")
        ' Profiles whose special code contains 1082 offer only the storage-rent export, with its
        ' saved article number and order type. Other profiles get exports according to the
        ' characters at positions 21 and 22 of the license code.
        If selectedProfile.SpecialCode.Contains("1082") Then
            txtArtikelNrMiete.Text = rw.Read("txtArtikelNrMiete", "", "")
            tblExports.Rows.Add(3, "Lagerplatzmiete")
            CmbAuftragsartMiete.SelectedIndex = rw.Read("CmbAuftragsartMiete", 0, "")
            CmbKundeLieferantMiete.DataSource = lc.GetTable("SELECT k.Matchcode, k.KundenNr, l.LieferantenNr FROM FK_Lieferant l, FK_Kunde k WHERE l.KundenNr_beim_Lieferanten = k.KundenNr")
            CmbKundeLieferantMiete.DisplayMember = "Matchcode"
        Else
            If lic.License.Code.Substring(21, 1) = "A" Then
                tblExports.Rows.Add(0, "Artikelexport")
                tblExports.Rows.Add(1, "Kundenexport")
            End If
            If lic.License.Code.Substring(22, 1) = "A" Then
                tblExports.Rows.Add(2, "Auftragsexport")
            End If
        End If
        cmbExportType.DataSource = tblExports
        cmbExportType.DisplayMember = "Bezeichnung"

        Dim tblAuftragsarten = New DataTable()
        tblAuftragsarten.Columns.Add("Kennung")
        tblAuftragsarten.Columns.Add("Bezeichnung")
        tblAuftragsarten.Columns.Add("Bezeichnung_kurz")
        ' Kennung holds the order type numbers as a parenthesised list. SetClientData compares it
        ' as exact text, so changing these strings also changes which rows load customers and
        ' which load suppliers.
        tblAuftragsarten.Rows.Add("(0,1,2,3,8)", "alle Auftragsarten (VK)", "VK")
        tblAuftragsarten.Rows.Add("(0)", "Angebot", "AG")
        tblAuftragsarten.Rows.Add("(1)", "Auftragsbestätigung", "AB")
        tblAuftragsarten.Rows.Add("(2)", "Lieferschein", "LS")
        tblAuftragsarten.Rows.Add("(3)", "Rechnung", "RG")
        tblAuftragsarten.Rows.Add("(8)", "Internetauftrag", "IA")
        tblAuftragsarten.Rows.Add("(5)", "Bestellung", "RG")
        tblAuftragsarten.Rows.Add("(15)", "Bestellanfrage", "BA")
        tblAuftragsarten.Rows.Add("(2,3)", "Lieferschein,Rechnung", "LS,RG")
        cmborderType.DataSource = tblAuftragsarten
        cmborderType.DisplayMember = "Bezeichnung"
        cmborderType.SelectedIndex = rw.Read("SelectedExportOrderType", "0", "")

        Dim tblExportZusatz = New DataTable()
        tblExportZusatz.Columns.Add("Kennung")
        tblExportZusatz.Columns.Add("Bezeichnung")
        ' Kennung is either empty or a status condition on bStatus_gedruckt; SelectedIndex is
        ' restored from the stored position, not from the text.
        tblExportZusatz.Rows.Add("", "kein Status")
        tblExportZusatz.Rows.Add("bStatus_gedruckt = 1", "Status gedruckt")
        cmbZusatzprüfung.DataSource = tblExportZusatz
        cmbZusatzprüfung.DisplayMember = "Bezeichnung"
        cmbZusatzprüfung.SelectedIndex = rw.Read("SelectedExportOrderTypeZusatz", "0", "")

        dateFrom.Value = rw.Read("ExportOrderTimeStart", Now.Date, "")
        ' AddSeconds(86399) moves midnight to 23:59:59 of the same day, so the range covers the
        ' whole end date.
        dateTo.Value = rw.Read("ExportOrderTimeEnd", Now.Date.AddSeconds(86399), "")
        ' Unless the special code contains 1056, a saved start time is cut back to midnight. The
        ' end is always pushed to 23:59:59 of its stored day.
        If Not selectedProfile.SpecialCode.Contains("1056") Then
            dateFrom.Value = dateFrom.Value.Date
        End If
        dateTo.Value = dateTo.Value.Date.AddSeconds(86399)

        ' With 1029 the new range starts at the previously saved end and runs to the end of today.
        ' With 1030 it starts on the first of January of the current year. Both overrides run
        ' while the handlers are detached, so they are not written back until the user changes a
        ' date.
        If selectedProfile.SpecialCode.Contains("1029") Then
            dateFrom.Value = rw.Read("ExportOrderTimeEnd", Now.Date, "")
            dateTo.Value = Now.Date.AddSeconds(86399)
        End If

        If selectedProfile.SpecialCode.Contains("1030") Then
            dateFrom.Value = New Date(Now.Year, 1, 1)
            dateTo.Value = Now.Date.AddSeconds(86399)
        End If

        Dim tblLag = New DataTable()
        tblLag.Columns.Add("lID")
        tblLag.Columns.Add("Name")
        ' Row lID 0 is placed first as the "all warehouses" choice. ImportRow then appends the
        ' FK_Lager rows and keeps the lID and Name columns because their names match.
        tblLag.Rows.Add(0, "alle Lager")
        For Each row As DataRow In lc.GetTable("SELECT lID, Name FROM FK_Lager ORDER BY lID").Rows
            tblLag.ImportRow(row)
        Next
        cmbExpLager.DataSource = tblLag
        cmbExpLager.DisplayMember = "Name"

        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        AddHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        AddHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        AddHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        AddHandler cmbZusatzprüfung.SelectedIndexChanged, AddressOf cmbZusatzprüfung_SelectedIndexChanged

        ' Runs after the handlers are reattached, so a real index change fires
        ' cmbExportType_SelectedIndexChanged, which sets oType and shows the matching panel. A
        ' stored index beyond the available rows, for example after a license change, throws and
        ' leaves the default selection in place.
        Try
            cmbExportType.SelectedIndex = rw.Read("SelectedExportType", 0, "")
        Catch
            'Nothing stored
        End Try
        SetClientData()
    End Sub
    ''' <summary>
    ''' Rebuilds both client pickers for the selected order type, with their sync handlers detached
    ''' so the rebuild cannot bounce selections between them.
    ''' </summary>
    Private Sub SetClientData()
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        RemoveHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged

        Select Case cmborderType.SelectedItem("Kennung")
            ' Sales order types load customers. Any other Kennung, such as the purchase types 5
            ' and 15, loads suppliers.
            Case "(0)", "(1)", "(2)", "(3)", "(8)", "(0,1,2,3,8)", "(2,3)"
                ' Kundennamen eintragen (Kundenexport)
                Dim tblKunden As DataTable
                tblKunden = lc.GetTable("SELECT KundenNr, Matchcode, KundenNr AS ID FROM FK_Kunde ORDER BY Matchcode")
                ' A separator row and a "%" row are appended to the query result. Selecting Count
                ' - 1 therefore defaults to "alle Kunden", whose ID "%" matches the same row in
                ' the number-sorted list.
                tblKunden.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", "")
                tblKunden.Rows.Add("%", "alle Kunden", "%")
                cmbClient.DataSource = tblKunden
                cmbClient.DisplayMember = "Matchcode"
                cmbClient.SelectedIndex = tblKunden.Rows.Count - 1

                Dim tblKunden2 As DataTable
                ' Same rows ordered by ID for the number picker. The shared ID column is how the
                ' two selection handlers find each other's row.
                tblKunden2 = lc.GetTable("SELECT KundenNr, Matchcode, KundenNr AS ID FROM FK_Kunde ORDER BY ID")
                tblKunden2.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", "")
                tblKunden2.Rows.Add("%", "alle Kunden", "%")
                cmbClientNo.DataSource = tblKunden2
                cmbClientNo.DisplayMember = "KundenNr"
                cmbClientNo.SelectedIndex = tblKunden2.Rows.Count - 1
            Case Else
                ' Lieferantennamen eintragen
                Dim tblLieferanten As DataTable
                tblLieferanten = lc.GetTable("SELECT LieferantenNr, Matchcode, LieferantenNr AS ID  FROM FK_Lieferant ORDER BY Matchcode")
                ' Under 1029 no "all" row is added, so the last real supplier is preselected. With
                ' no suppliers, Count - 1 is -1, which leaves the box with no selection.
                If Not selectedProfile.SpecialCode.Contains("1029") Then
                    tblLieferanten.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", "")
                    tblLieferanten.Rows.Add("%", "alle Lieferanten", "%")
                End If
                cmbClient.DataSource = tblLieferanten
                cmbClient.DisplayMember = "Matchcode"
                cmbClient.SelectedIndex = tblLieferanten.Rows.Count - 1
                Dim tblLieferanten2 As DataTable
                tblLieferanten2 = lc.GetTable("SELECT LieferantenNr, Matchcode, LieferantenNr AS ID  FROM FK_Lieferant ORDER BY ID")
                If Not selectedProfile.SpecialCode.Contains("1029") Then
                    tblLieferanten2.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", "")
                    tblLieferanten2.Rows.Add("%", "alle Lieferanten", "%")
                End If
                cmbClientNo.DataSource = tblLieferanten2
                cmbClientNo.DisplayMember = "LieferantenNr"
                cmbClientNo.SelectedIndex = tblLieferanten2.Rows.Count - 1
        End Select

        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
    End Sub
    Private Sub cmbExportType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbExportType.SelectedIndexChanged
        ' oType comes from the Kennung of the selected row, so it matches the Type values only
        ' through the numbers set in SetImportTypes.
        oType = CInt(cmbExportType.SelectedItem("Kennung"))
        rw.Save("SelectedExportType", cmbExportType.SelectedIndex, "")
        Select Case oType
            Case Type.Orderexport
                grpOrders.BringToFront()
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
            Case Type.Artikelexport
                grpArtikel.BringToFront()
                AddLog(GetItemCount(chkExpNurInternetartikel.Checked) & " Artikel ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
            Case Type.Kundenexport
                grpClients.BringToFront()
                AddLog(GetClientCount() & " Kunden ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
            Case Type.Lagermiete
                grpLagermiete.BringToFront()
                ' Reports how many suppliers match next to the total number of suppliers.
                AddLog(GetSuppliersMatchCount() & " passende(r) Lieferant(en) von insgesamt " & GetSuppliersCount() & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
        End Select
    End Sub

    Private Sub btnExportDirBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExportDirBox.Click
        If Not txtExportDir.Text.Contains("ftp://") OrElse MessageBox.Show("Es is eine ftp Verbindung hinterlegt. Wollen sie ein lokales Verzeichnis wählen? Benutzer und Passwort gehen dabei verloren", "ftp Verbindung wird entfernt", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
            If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                txtExportDir.Text = FolderBrowserDialog.SelectedPath
            End If
        End If
    End Sub
    Private Sub txtExportDir_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtExportDir.TextChanged
        ' Saved on every keystroke, so partly typed paths are persisted too.
        rw.Save("ExportDir", txtExportDir.Text, "")
    End Sub
    Private Sub cmbClient_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbClient.TextChanged
    End Sub
    ''' <summary>
    ''' Finds the row in the number picker with the same ID and selects it. Its handler is detached
    ''' during the assignment so it does not loop back here. The order count is logged only when a
    ''' match is found.
    ''' </summary>
    Private Sub cmbClient_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To cmbClientNo.Items.Count - 1
            If cmbClientNo.Items(i)("ID") = cmbClient.SelectedItem("ID") Then
                RemoveHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
                cmbClientNo.SelectedIndex = i
                AddHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)

                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Mirror of cmbClient_SelectedIndexChanged: selects the name-picker row with the same ID. The
    ''' separator rows match each other because both have an empty ID.
    ''' </summary>
    Private Sub cmbClientNo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        For i As Integer = 0 To cmbClient.Items.Count - 1
            If cmbClient.Items(i)("ID") = cmbClientNo.SelectedItem("ID") Then
                RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
                cmbClient.SelectedIndex = i
                AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)

                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Changing the order type can switch the pickers between customers and suppliers, so
    ''' SetClientData reloads them before the count is logged.
    ''' </summary>
    Private Sub cmborderType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmborderType.SelectedIndexChanged
        rw.Save("SelectedExportOrderType", cmborderType.SelectedIndex, "")
        SetClientData()

        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub
    ''' <summary>
    ''' Stores the position of the status filter, not its condition text, matching how
    ''' SetImportTypes restores it.
    ''' </summary>
    Private Sub cmbZusatzprüfung_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        rw.Save("SelectedExportOrderTypeZusatz", cmbZusatzprüfung.SelectedIndex, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub
    Private Sub dateFrom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each date change is saved at once. Under special code 1029 the saved end date becomes
        ' the next session's start date.
        rw.Save("ExportOrderTimeStart", dateFrom.Value, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub
    Private Sub dateTo_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        rw.Save("ExportOrderTimeEnd", dateTo.Value, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub
End Class
