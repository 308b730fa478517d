' Code-behind for the EDI export form. Load restores the saved export settings through rw, fills
' the order-type list and picks which settings panel is on top. btnExport_Click writes orders or
' the item catalog either to a local folder or to an FTP target. Both handlers first check the
' demo licence. The form's shared state includes the er error flag, the selectedProfile special
' codes and the tExport timer, which lets a timed run skip the folder dialog.
Imports System.IO
Imports LexCom.XML

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Drops the form's edi reference when the form closes.
    ''' </summary>
    Private Sub frmTransfer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        edi = Nothing
    End Sub

    Private Sub frmTransfer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The tooltip text is German; it explains the supplier code field and gives an example
        ' value.
        ToolTip.SetToolTip(txtLKZ, "Lieferantenkennziffer, wenn Sie die LKZ in die OTTO-Suche eingeben, können Sie Ihre Artikel sehen. Beispiel: LKZ12345, Anmerkungen Die Lieferantenkennziffer (LKZ) wird für jeden Lieferanten von OTTO individuell vergeben")
        lstLog.Items.Clear()
        chkGLNonly.Checked = rw.Read("chkGLNonly", False, "")

        'Auftragskennzeichnung füllen
        Dim dt As New DataTable
        With dt
            .Columns.Add("kennung")
            .Columns.Add("bezeichnung")
            .Columns.Add("präfix")
            .Rows.Add(1, "Auftragsbestätigung", "AB-")
            .Rows.Add(2, "Lieferschein", "LS-")
            .Rows.Add(3, "Rechnung", "RG-")
            .Rows.Add(4, "Rechnungskorrektur", "GS-")
            .Rows.Add(5, "Bestellung", "B-")
        End With
        ' Both handlers are detached while the data source, selection and date are set from stored
        ' values, so these programmatic changes do not run them; they are attached again further
        ' down.
        RemoveHandler DateTimePicker.ValueChanged, AddressOf DateTimePicker_ValueChanged
        RemoveHandler cmbAuftrasKennung.SelectedIndexChanged, AddressOf cmbAuftrasKennung_SelectedIndexChanged
        cmbAuftrasKennung.DataSource = dt
        cmbAuftrasKennung.DisplayMember = "bezeichnung"
        cmbAuftrasKennung.SelectedIndex = 0

        AddLog("EDIFACT Auftragsexport ist bereit", "", LogIcons.Info)
        ' The start date comes back from ExportOrderTimeStart, which every successful export
        ' saves. It falls back to today's date.
        DateTimePicker.Value = rw.Read("ExportOrderTimeStart", Now.Date, "")
        ' Repaints the form so the log entries already added show before the licence checks and
        ' database queries.
        Me.Update()
        ' In a demo licence, the stored "lf" counter is compared with UseCounter. Once it reaches
        ' the limit, the licence file under the user's application data folder (named by the
        ' licence GUID) is deleted. Exit Sub then leaves Load, so none of the later settings are
        ' restored and the two detached handlers stay off.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateitransfers frei", "", LogIcons.Info)
            End If
        End If
        ' Remaining file licences are UseLimit minus rw.GetUserCount(); for example, a limit of
        ' 100 with 30 used logs 70.
        If lic.License.UseLimit > 0 Then AddLog("Sie haben noch " & lic.License.UseLimit - rw.GetUserCount() & " Dateilizenzen frei", "", LogIcons.Info)

        txtGLN.Text = rw.Read("glnE", "", "")
        txtLKZ.Text = rw.Read("LKZ", "", "")
        txtImagePath.Text = rw.Read("ImagePath", "C:", "")
        cmbFreifeldGLNLS.SelectedIndex = rw.Read("glnL", 0, "")
        cmbAuftrasKennung.SelectedIndex = rw.Read("akennung", 0, "")
        cmbExportartEDI.SelectedIndex = rw.Read("cmbExportartEDI", 0, "")
        ' Index 0 is order export; any higher index is item export. The three group boxes share
        ' one spot, and BringToFront chooses the visible one. Special code 1057 picks the XML item
        ' panel, otherwise the EDIFACT item panel is used.
        If cmbExportartEDI.SelectedIndex > 0 Then
            If selectedProfile.SpecialCode.Contains("1057") Then
                AddLog(GetItemsCount() & " Artikel gefunden, bereit für Export", "", LogIcons.Info)
                grpEDI_Artikelexport.SendToBack()
                grpExportSettingsEDI.SendToBack()
                grpOttoArtikelExport.BringToFront()
            Else
                AddLog(GetItemsCount() & " Artikel gefunden, bereit für Export", "", LogIcons.Info)
                grpEDI_Artikelexport.BringToFront()
                grpOttoArtikelExport.SendToBack()
                grpExportSettingsEDI.SendToBack()
            End If
        Else
            grpExportSettingsEDI.BringToFront()
            grpOttoArtikelExport.SendToBack()
            grpEDI_Artikelexport.SendToBack()
            ' The selection-changed handler is still detached here, so it is called once by hand
            ' to fill the order-mode controls.
            cmbAuftrasKennung_SelectedIndexChanged(Nothing, Nothing)
        End If
        AddHandler DateTimePicker.ValueChanged, AddressOf DateTimePicker_ValueChanged
        AddHandler cmbAuftrasKennung.SelectedIndexChanged, AddressOf cmbAuftrasKennung_SelectedIndexChanged
        cmbFreifeldGLNRG.SelectedIndex = rw.Read("glnR", 0, "")
        cmbEAN.SelectedIndex = rw.Read("EAN", 0, "")
        chkeinEDIFile.Checked = rw.Read("chkeinEDIFile", False, "")
        chkEDIExportAll.Checked = rw.Read("exall", False, "")
        cmbLSNrAus.SelectedIndex = rw.Read("LSNrAus", 0, "")
        cmbSendungsummer.SelectedIndex = rw.Read("Sendungsummer", 0, "")
        txtEmpfängerGLN.Text = rw.Read("txtEmpfängerGLN", "", "")
        txtArtikelNrnoExport.Text = rw.Read("ArtikelNrnoExport", "", "")
        cmbPrice.SelectedIndex = rw.Read("cmbPrice", 0, "")
        cmbPriceold.SelectedIndex = rw.Read("cmbPriceold", 0, "")
        If selectedProfile.SpecialCode.Contains("1055") Then chkeinEDIFile.Visible = True
        If selectedProfile.SpecialCode.Contains("1026") Then
            chkLieferKWExport.Visible = True
            chkLieferKWExport.Checked = rw.Read("chkLieferKWExport", False, "")
        End If
        ' Warns when the saved export target is an FTP URL, since btnExport_Click will send to it
        ' rather than ask for a folder.
        If rw.Read("ExportOrderFolder", "", "").Contains("ftp://") Then AddLog("Es wurde eine FTP Verbindung angegeben, diese wird bei einem Export verwendet. Um diese zu löschen muss die Verbindung entfernt werden", "", LogIcons.Exclamation)

        ' The profile number chooses the user-defined column; for example, 3 queries
        ' szUserdefined3. Values are lower-cased, and NULL becomes an empty string before
        ' DISTINCT.
        If selectedProfile.OrderEDIExportKennungFreifeld > 0 Then
            cmbEDIFreifeldkennung.Visible = True
            cmbEDIFreifeldkennung.DataSource = lc.GetTable($"SELECT DISTINCT(LOWER(isnull(szUserdefined{selectedProfile.OrderEDIExportKennungFreifeld},''))) AS Kennung FROM FK_Auftrag")
            cmbEDIFreifeldkennung.DisplayMember = "Kennung"
            cmbEDIFreifeldkennung.SelectedIndex = 0
        Else
            cmbEDIFreifeldkennung.Visible = False
        End If

        If selectedProfile.SpecialCode.Contains("1079") Then
            chkStorno.Visible = True
        Else
            chkStorno.Visible = False
        End If
        ' TimerExportSek is in seconds and Interval is in milliseconds; for example, 30 becomes
        ' 30000.
        If selectedProfile.TimerExportSek > 0 Then
            tExport.Enabled = True
            tExport.Interval = selectedProfile.TimerExportSek * 1000
            tExport.Start()
            AddLog("Exporttimer ist aktiv, Zeitintervall " & selectedProfile.TimerExportSek & " Sekunden", "", LogIcons.Success)
        Else
            tExport.Enabled = False
            tExport.Stop()
        End If
    End Sub


    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        ' Same demo-limit check as in Load, so an expired demo cannot export even if the form is
        ' already open.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", "", LogIcons.Info)
            End If
        End If

        ' The two progress bars on the main form are shown and reset for this run and hidden again
        ' at the end.
        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        ' An FTP export path from the profile is stored before the folder check below, so that
        ' check does not replace it.
        If selectedProfile.ExportpathExportmodul.Contains("ftp://") Then rw.Save("ExportOrderFolder", selectedProfile.ExportpathExportmodul, "")

        ' A stored folder that no longer exists, and is not an FTP URL, is reset to C:\ so the
        ' dialogs start in a valid place.
        If Not IO.Directory.Exists(rw.Read("ExportOrderFolder", My.Computer.FileSystem.SpecialDirectories.Desktop, "")) AndAlso Not rw.Read("ExportOrderFolder", My.Computer.FileSystem.SpecialDirectories.Desktop, "").Contains("ftp://") Then rw.Save("ExportOrderFolder", "C:\", "")

        Select Case cmbExportartEDI.SelectedIndex
            Case 0 'Auftrag
                ' Errors from assigning a stored path to the dialogs are ignored; the dialogs then
                ' keep their previous values.
                Try
                    SaveFileDialog.InitialDirectory = rw.Read("ExportOrderFolder", My.Computer.FileSystem.SpecialDirectories.Desktop, "")
                    FolderBrowserDialog.SelectedPath = rw.Read("ExportOrderFolder", My.Computer.FileSystem.SpecialDirectories.Desktop, "")
                Catch ex As Exception
                    'nothing
                End Try
                ' For an FTP target, InitialDirectory holds the URL, and no dialog is shown.
                If SaveFileDialog.InitialDirectory.Contains("ftp://") Or SaveFileDialog.InitialDirectory.Contains("sftp://") Then
                    'Export to ftp
                    If chkEDIExportAll.Checked Then
                        Try
                            ExportAll(SaveFileDialog.InitialDirectory)
                            ' SelectedPath was set to the same stored value above, so this keeps
                            ' the FTP URL as the export folder.
                            rw.Save("ExportOrderFolder", FolderBrowserDialog.SelectedPath, "")
                            rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                        Catch ex As Exception
                            ' Settings are saved only after the export call returns. On an
                            ' exception, er is set and the message is logged instead.
                            er = True
                            AddLog(ex.Message, "", LogIcons.Error)
                        End Try
                    Else
                        If cmbEDIAuftragsnummer.SelectedIndex >= 0 Then
                            ' The file name is the order-type prefix plus the chosen order number;
                            ' for example, "RG-" and order 4711 give RG-4711.edi. In the FTP
                            ' branch, only this bare name goes to Export.
                            SaveFileDialog.FileName = cmbAuftrasKennung.SelectedItem("präfix") & cmbEDIAuftragsnummer.SelectedItem("AuftragsNr") & ".edi"

                            Try
                                Export(SaveFileDialog.FileName, "")
                                rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                            Catch ex As Exception
                                er = True
                                AddLog(ex.Message, "", LogIcons.Error)
                            End Try

                        Else
                            AddLog("Es wurde keine Auftragsnummer ausgewählt.", "", LogIcons.Exclamation)
                        End If
                    End If
                Else
                    'Export to filesystem
                    If chkEDIExportAll.Checked Then
                        ' While the export timer is enabled, the folder dialog is skipped, and
                        ' ExportAll uses the SelectedPath restored from settings, so timed runs
                        ' need no user input.
                        If tExport.Enabled OrElse FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                            Try
                                ExportAll(FolderBrowserDialog.SelectedPath)
                                rw.Save("ExportOrderFolder", FolderBrowserDialog.SelectedPath, "")
                                rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                            Catch ex As Exception
                                er = True
                                AddLog(ex.Message, "", LogIcons.Error)
                            End Try
                        End If
                    Else
                        If cmbEDIAuftragsnummer.SelectedIndex >= 0 Then
                            SaveFileDialog.FileName = cmbAuftrasKennung.SelectedItem("präfix") & cmbEDIAuftragsnummer.SelectedItem("AuftragsNr") & ".edi"

                            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                                Try
                                    Export(SaveFileDialog.FileName, "")
                                    ' The folder of the chosen file becomes the next starting
                                    ' folder for order exports.
                                    rw.Save("ExportOrderFolder", Path.GetDirectoryName(SaveFileDialog.FileName), "")
                                    rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                                Catch ex As Exception
                                    er = True
                                    AddLog(ex.Message, "", LogIcons.Error)
                                End Try
                            End If
                        Else
                            AddLog("Es wurde keine Auftragsnummer ausgewählt.", "", LogIcons.Exclamation)
                        End If
                    End If
                End If
            ' Catalog exports keep their own folder setting, ExportItemFolder, separate from the
            ' order folder.
            Case 1 'Katalog
                SaveFileDialog.InitialDirectory = rw.Read("ExportItemFolder", My.Computer.FileSystem.SpecialDirectories.MyDocuments, "")
                FolderBrowserDialog.SelectedPath = rw.Read("ExportItemFolder", My.Computer.FileSystem.SpecialDirectories.MyDocuments, "")

                ' Special code 1057 writes a date-stamped XML product file; other profiles write a
                ' date-stamped EDIFACT catalog file.
                If selectedProfile.SpecialCode.Contains("1057") Then
                    SaveFileDialog.FileName = "products_" & Now.ToString("yyyy-MM-dd") & ".xml"
                Else
                    SaveFileDialog.FileName = "Katalog_" & Now.ToString("yyyy-MM-dd") & ".edi"
                End If

                If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                    If selectedProfile.SpecialCode.Contains("1057") Then
                        Try
                            ExportItemsOTTO(SaveFileDialog.FileName)
                            rw.Save("ExportItemFolder", Path.GetDirectoryName(SaveFileDialog.FileName), "")
                            rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                        Catch ex As Exception
                            er = True
                            AddLog(ex.Message, "", LogIcons.Error)
                        End Try

                    Else
                        Try
                            ExportItems(SaveFileDialog.FileName)
                            rw.Save("ExportItemFolder", Path.GetDirectoryName(SaveFileDialog.FileName), "")
                            rw.Save("ExportOrderTimeStart", DateTimePicker.Value.Date.ToString, "")
                        Catch ex As Exception
                            er = True
                            AddLog(ex.Message, "", LogIcons.Error)
                        End Try

                    End If
                End If
        End Select

        ' Triggers the refresh button after every run, whether it succeeded, failed or was
        ' cancelled, so the order list shows the current state.
        btnEDIAktualisieren.PerformClick()
        ' Closing the FTP connection runs even after local exports; any error from it, for example
        ' when no connection was opened, is ignored.
        Try
            ftpserver.CloseConnection()
        Catch ex As Exception

        End Try
        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
    End Sub


End Class
