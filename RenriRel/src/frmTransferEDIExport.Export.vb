' Writes EDI export files for the order selected in the form, writes catalogue files, and keeps
' the form's log list. Export reads the export folder setting. If that setting is an ftp address,
' Export writes the file into a local folder under application data and then uploads it to a
' sub-path chosen by order type. After a successful write it can stamp a marker into a
' user-defined order field. AddLog filters messages by the main form's menu checkboxes and wraps
' them into list rows, and each row's Tag serves as the save-pending timestamp that ResetLog and
' SaveLog use.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports RestSharp
Imports System.Net.NetworkInformation
Imports System.Data.OleDb
Imports System.Data
Imports System.Security.Cryptography
Imports System.Web
Imports Renci.SshNet

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form


    Private Sub Export(ByVal file As String, Optional ByVal AuftragsNr As String = "")
        Dim OrderExportmarkierungsfreifeldContent As String = ""
        Dim Directoryserver As String = ""
        Dim exportFolder As String = ""
        Dim geschrieben As Boolean = False

        exportFolder = Main.rw.Read("ExportOrderFolder", My.Computer.FileSystem.SpecialDirectories.Desktop, "")
        ' A remote target is staged locally first: the setting is kept as the server address, and
        ' the file is redirected into a per-user application-data folder under its own file name.
        If exportFolder.Contains("ftp://") Or exportFolder.Contains("sftp://") Then
            Directoryserver = exportFolder
            exportFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\EDI_ftp"
            If Not System.IO.Directory.Exists(exportFolder) Then
                System.IO.Directory.CreateDirectory(exportFolder)
            End If
            file = exportFolder & "\" & IO.Path.GetFileName(file)
            If Directoryserver.EndsWith("/") Then Directoryserver = Directoryserver.TrimEnd("/"c)
            ' The upload sub-folder depends on the order type: confirmations use the ORDRSP path,
            ' delivery notes the DESADV path and invoices the INVOICE path. Other types, or an
            ' empty profile path, go to the server root.
            If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Auftragsbestätigung And Not String.IsNullOrEmpty(selectedProfile.EDIORDRSPPath) Then
                Directoryserver = Directoryserver + "/" + selectedProfile.EDIORDRSPPath.Trim("/"c) + "/"
            ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein And Not String.IsNullOrEmpty(selectedProfile.EDIDESADVPath) Then
                Directoryserver = Directoryserver + "/" + selectedProfile.EDIDESADVPath.Trim("/"c) + "/"
            ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung And Not String.IsNullOrEmpty(selectedProfile.EDIINVOICEPath) Then
                Directoryserver = Directoryserver + "/" + selectedProfile.EDIINVOICEPath.Trim("/"c) + "/"
            Else
                Directoryserver = Directoryserver + "/"
            End If
        End If

        ' A caller may pass the order number; otherwise the one selected in the order combo is
        ' used.
        If String.IsNullOrEmpty(AuftragsNr) Then
            AuftragsNr = cmbEDIAuftragsnummer.SelectedItem("AuftragsNr")
        End If

        ' With special code 1048 the file encoding is set for each export: order types with
        ' kennung below 4 get Dateicodierung 1, others get 0. The value is written onto
        ' selectedProfile, so it remains there after this call.
        If selectedProfile.SpecialCode.Contains("1048") AndAlso cmbAuftrasKennung.SelectedItem("kennung") < 4 Then
            selectedProfile.Dateicodierung = 1
            AddLog("Export Warenausgangsaufträge mit Codierung ISO-8859-1", "", LogIcons.Info)
        ElseIf selectedProfile.SpecialCode.Contains("1048") Then
            selectedProfile.Dateicodierung = 0
            AddLog("Export Wareneingangsaufträge mit Codierung UTF-8", "", LogIcons.Info)
        End If

        AddLog("erstelle Exportdatei für Auftrag " & cmbAuftrasKennung.SelectedItem("präfix") & AuftragsNr, "", LogIcons.Success)
        If edi.Open(file, True) Then
            Try
                ' Header, items, invoice recipient and position sums are each passed through
                ' FixRow or FixTable before writing. geschrieben is set only after close, so a
                ' later failure in upload or marking does not delete the finished file.
                If edi.WriteOrder(FixRow(GetOrder(AuftragsNr)), FixTable(GetOrderItems(AuftragsNr)), FixRow(GetRechnungsempfaenger(AuftragsNr)), FixTable(GetPosSum(AuftragsNr)), chkStorno.Checked) Then
                    edi.close()
                    geschrieben = True

                    If Not String.IsNullOrEmpty(Directoryserver) Then
                        Try
                            AddLog("Datei " & file & " wird auf den Server geladen", "", LogIcons.Info)
                            ' An FTP connection that is still open is reused across exports.
                            ' Otherwise a new one is built from the server address, and a failed
                            ' Open throws into the catch below.
                            If ftpserver.connected = False Then
                                ftpserver = New FTP()
                                ftpserver.connectionString = Directoryserver
                                If Not ftpserver.Open() Then Throw New Exception("ftp Verbindung konnte nicht geöffnet werden")
                            End If
                            ftpserver.Upload_Local(file, System.IO.Path.GetFileName(file))
                            AddLog("Datei " & file & " übertragen", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog(ex.Message, "", LogIcons.Error)
                            AddLog("Datei " & file & " konnte nicht auf den ftp geladen werden", "", LogIcons.Error)
                            ' Returning here skips the marking step and the success message, so an
                            ' order whose upload failed is not stamped as exported.
                            Return
                        End Try
                    End If

                    If selectedProfile.OrderExportmarkierungsfreifeldChk Then
                        ' If the configured szUserdefined field of a non-cancelled order already
                        ' holds this prefix, its content is read back and the last marker is
                        ' removed before the new one is appended. Otherwise the field is
                        ' overwritten with just the new marker.
                        If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE bStatus_storniert = 0 AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & cmbAuftrasKennung.SelectedItem("präfix") & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung")) Then
                            OrderExportmarkierungsfreifeldContent = lc.GetValue("SELECT szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & cmbAuftrasKennung.SelectedItem("präfix") & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung"))
                            If String.IsNullOrEmpty(OrderExportmarkierungsfreifeldContent) Then OrderExportmarkierungsfreifeldContent = ""
                            ' Content shorter than 14 characters is dropped entirely instead of
                            ' cleaned. A marker alone is prefix plus 10-character date plus space,
                            ' so with a 2-character prefix it is 13 characters and is discarded
                            ' here.
                            If OrderExportmarkierungsfreifeldContent.Length < 14 Then
                                OrderExportmarkierungsfreifeldContent = ""
                            Else
                                OrderExportmarkierungsfreifeldContent = MarkierungEntfernen(OrderExportmarkierungsfreifeldContent)
                            End If

                            ' The new marker (prefix, date as yyyy-MM-dd, trailing space) is
                            ' appended after the kept content. That trailing space is what
                            ' MarkierungEntfernen counts in its 11 extra characters.
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szuserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " = '" & Replace(OrderExportmarkierungsfreifeldContent, "'", "''") & cmbAuftrasKennung.SelectedItem("präfix") & Now.ToString("yyyy-MM-dd") & " ' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & cmbAuftrasKennung.SelectedItem("kennung") & "'")
                        Else
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szuserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " = '" & cmbAuftrasKennung.SelectedItem("präfix") & Now.ToString("yyyy-MM-dd") & " ' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & cmbAuftrasKennung.SelectedItem("kennung") & "'")
                        End If
                    End If

                    AddLog("EDIFACT Datei erfolgreich erstellt", "", LogIcons.Success)
                Else
                    ' WriteOrder reported bad data, so the file is closed and deleted and no
                    ' partial file is left behind.
                    AddLog(file & " konnte aufgrund falscher Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                    edi.close()
                    IO.File.Delete(file)
                End If
            Catch ex As Exception
                ' After geschrieben the file is already closed and complete, so the error is only
                ' logged. Before that point, the half-written file is closed and removed.
                If geschrieben Then
                    AddLog(ex.Message, "", LogIcons.Error)
                Else
                    AddLog(file & " konnte aufgrund falsch gelesener Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                    edi.close()
                    IO.File.Delete(file)
                End If
            End Try
        Else
            ' Open failed, so there is no file to clean up.
            AddLog(file & " konnte nicht zum Scheiben geöffnet werden", "", LogIcons.Error)
        End If
    End Sub

    ''' <summary>
    ''' Removes the old marker, assumed to be the prefix, the ten-character date and a trailing
    ''' space. LastIndexOf takes the last occurrence of the prefix, where the marker is appended.
    ''' </summary>
    Private Function MarkierungEntfernen(text As String) As String
        Dim praefix As String = CStr(cmbAuftrasKennung.SelectedItem("präfix"))
        Dim pos As Integer = text.LastIndexOf(praefix)
        ' Math.Min keeps Remove in range when the marker is cut off at the end: for a 20-character
        ' text with a 2-character prefix at position 15, it removes min(13, 5) = 5 characters and
        ' keeps the first 15.
        If pos >= 0 Then text = text.Remove(pos, Math.Min(praefix.Length + 11, text.Length - pos))
        Return text
    End Function

    ''' <summary>
    ''' Unlike the EDI exports, the writer gets the path directly with no Open or close. On a false
    ''' result or an exception the target file is deleted.
    ''' </summary>
    Private Sub ExportItemsOTTO(ByVal file As String)
        AddLog("erstelle Katalogdatei " & file, "", LogIcons.Success)
        Try
            If otto.ExportOttoArtikel(FixTable(GetItemsOTTO), file) Then
                AddLog("Artikel erfolgreich exportiert", "", LogIcons.Success)
            Else
                AddLog(file & " konnte aufgrund falscher Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                IO.File.Delete(file)
            End If
        Catch ex As Exception
            AddLog(file & " konnte aufgrund falsch gelesener Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the order export without upload or marking. Every branch closes the file before it
    ''' is deleted.
    ''' </summary>
    Private Sub ExportItems(ByVal file As String)
        AddLog("erstelle Katalogdatei " & file, "", LogIcons.Success)
        If edi.Open(file, True) Then
            Try
                If edi.WriteItems(FixTable(GetItems)) Then
                    AddLog("EDIFACT Datei erfolgreich erstellt", "", LogIcons.Success)
                    edi.close()
                Else
                    AddLog(file & " konnte aufgrund falscher Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                    edi.close()
                    IO.File.Delete(file)
                End If
            Catch ex As Exception
                AddLog(file & " konnte aufgrund falsch gelesener Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                edi.close()
                IO.File.Delete(file)
            End Try
        Else
            AddLog(file & " konnte nicht zum Scheiben geöffnet werden", "", LogIcons.Error)
        End If
    End Sub

    ''' <summary>
    ''' One handler routes log messages from all three sources into the same list.
    ''' </summary>
    Private Sub Exporter_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles edi.Message, otto.Message, ftpserver.Message
        AddLog(message, zeile, icon)
    End Sub

    ''' <summary>
    ''' A positive max replaces the bar maximum. A positive inc advances the bar, and zero or a
    ''' negative inc resets it to 0.
    ''' </summary>
    Private Sub edi_ProgressBar(ByVal max As Integer, ByVal inc As Integer) Handles edi.ProgressBar
        If max > 0 Then frmMain.barLines.Maximum = max
        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If
    End Sub

    Public Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        ' Each level is shown only while its menu entry in the main form is checked. Exclamation
        ' and NoIcon both depend on the same entry, and levels not listed here are always shown.
        Select Case icon
            Case LogIcons.Error
                If Not frmMain.FehlerAnzeigenToolStripMenuItem.Checked Then Exit Sub
            Case LogIcons.Exclamation
                If Not frmMain.SonstigesAnzeigenToolStripMenuItem.Checked Then Exit Sub
            Case LogIcons.Info
                If Not frmMain.InformationenAnzeigenToolStripMenuItem.Checked Then Exit Sub
            Case LogIcons.NoIcon
                If Not frmMain.SonstigesAnzeigenToolStripMenuItem.Checked Then Exit Sub
            Case LogIcons.Success
                If Not frmMain.ErfolgeAnzeigenToolStripMenuItem.Checked Then Exit Sub
        End Select

        Dim word As String()
        Dim Item As ListViewItem
        Dim part As String
        word = Split(msg, " ")

        part = ""

        ' Words are collected with a trailing space. When the next word would push the line past
        ' 70 characters, the collected text becomes a row: at length 65, an 8-character word gives
        ' 73 and starts a new row.
        For Each name As String In word
            If part.Length + name.Length > 70 Then
                Item = lstLog.Items.Add("")
                ' ImageIndex is the LogIcons value itself, and it is set only on rows with text
                ' and an icon above NoIcon.
                If part <> "" And icon > LogIcons.NoIcon Then Item.ImageIndex = icon
                Item.SubItems.Add(part)

                If row = "" Then
                    Item.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    Item.SubItems.Add(row)
                End If

                ' The Tag timestamp marks a row for SaveLog. It is not set when the word that
                ' forced the break consists only of dashes.
                If name.Replace("-", "") <> "" Then
                    Item.Tag = Now
                End If
                lstLog.TopItem = Item
                part = name & " "
            Else
                part = part & name & " "
            End If
        Next

        Item = lstLog.Items.Add("")
        If part <> "" And icon > LogIcons.NoIcon Then Item.ImageIndex = icon
        Item.SubItems.Add(part)
        If row = "" Then
            Item.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            Item.SubItems.Add(row)
        End If


        If lstLog.Items.Count > 0 Then
            lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        End If
        ' Forces a repaint so new rows appear while a long export is still running.
        Me.Update()

    End Sub

    ''' <summary>
    ''' Clearing every Tag means SaveLog skips all rows currently in the list.
    ''' </summary>
    Public Sub ResetLog()
        For Each itm As ListViewItem In lstLog.Items
            itm.Tag = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Writes only rows that carry a Tag and clears each Tag after writing, so repeated saves to
    ''' new files contain only rows added since the last save.
    ''' </summary>
    Public Sub SaveLog(ByVal fileName As String)
        Dim writer As System.IO.StreamWriter
        writer = New System.IO.StreamWriter(fileName)
        ' Labels are looked up by ImageIndex, so their order must match image indices 0 to 3.
        Dim w As String() = {"Erfolgreich", "Warnung", "Error", "Information"}
        writer.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        ' Writes a separator of 100 dashes.
        writer.WriteLine(Space(100).Replace(" ", "-"))
        For Each itm As ListViewItem In lstLog.Items
            If Not itm.Tag Is Nothing Then
                writer.WriteLine()
                If itm.ImageIndex >= 0 Then
                    writer.WriteLine(CDate(itm.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & w(itm.ImageIndex) & "]")
                    writer.WriteLine(itm.SubItems(1).Text)
                    writer.WriteLine("Zeile: " & itm.SubItems(2).Text)
                Else
                    writer.WriteLine(CDate(itm.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    writer.WriteLine(itm.SubItems(1).Text)
                    writer.WriteLine("Zeile: " & itm.SubItems(2).Text)
                End If
                itm.Tag = Nothing
            End If
        Next
        writer.Close()
    End Sub

    ''' <summary>
    ''' Position sums for the order, limited to the order type currently selected.
    ''' </summary>
    Private Function GetPosSum(ByVal AuftragsNr As String) As System.Data.DataTable
        Return lc.GetTable("SELECT * FROM FK_PosSum WHERE AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")
    End Function

    ''' <summary>
    ''' For purchase orders the recipient row comes from the supplier of the order; every other type
    ''' uses the order's customer.
    ''' </summary>
    Private Function GetRechnungsempfaenger(ByVal AuftragsNr As String) As System.Data.DataRow
        If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Bestellung Then
            Return lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr = (SELECT LieferantenNr FROM FK_Auftrag WHERE AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "')")
        Else
            Return lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "')")
        End If
    End Function

    Private Function GetFirma() As System.Data.DataTable
        Dim tbl As DataTable
        ' Lists the distinct address-addition values of orders of the selected type created on or
        ' after the picker date.
        tbl = lc.GetTable("SELECT DISTINCT(Anschrift_Zusatz) FROM FK_Auftrag WHERE AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "' ORDER BY Anschrift_Zusatz ASC")
        ' With no result, a one-column table holding only the placeholder is built. Otherwise the
        ' placeholder is inserted as the first row, so it stays at the top of the list.
        If tbl Is Nothing Then
            tbl = New DataTable
            tbl.Columns.Add("Anschrift_Zusatz")
            tbl.Rows.Add("-- alle mit gefülltem Zusatzfeld --")
        Else
            Dim rw As DataRow = tbl.NewRow
            rw("Anschrift_Zusatz") = "-- alle mit gefülltem Zusatzfeld --"
            tbl.Rows.InsertAt(rw, 0)
        End If
        Return tbl
    End Function

End Class
