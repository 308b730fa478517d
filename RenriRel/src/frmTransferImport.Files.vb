' Handles the file side of the import form. Scanner and end-tag auto-import settings are saved
' through rw as soon as they change. Log messages are wrapped into a list view, and SaveLog later
' writes them to a text file. The file list is rebuilt from a local folder or an FTP path whenever
' a watcher event or refresh fires. btnImport_Click is the entry point: it uses the shared isbusy
' flag against reentry, detaches handlers, runs URL, direct or file import depending on the
' profile, and then restores the handlers. MoveFile archives a processed file into a timestamped
' folder with its log, and AddFile and CheckFile share importetFiles to recognise repeats by path
' and last-write time.
Imports System.IO
Imports LexCom
Imports System.Data.SQLite
Imports System.Threading
Imports System.ComponentModel
Imports System.Web
Imports LexCom.Artikel
Imports LexCom.Auftrag
Imports LexCom.Kunden
Imports LexCom.Lieferanten
Imports LexCom.Zahlungsweisen
Imports LexCom.Texte
Imports System.Runtime.InteropServices
Imports RenriRel.Profile
Imports LexCom.Import
Imports RestSharp
Imports LexCom.Aktionen

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

#Region "Timer Automatischer Import"

    ''' <summary>
    ''' Starts or stops the polling timer and enables the WA/WE code boxes only while scanner
    ''' auto-import is on. The state is saved on every change, including changes made by the end-tag
    ''' handler.
    ''' </summary>
    Private Sub chkautomatischerImportScanner_CheckedChanged(sender As Object, e As EventArgs) Handles chkautomatischerImportScanner.CheckedChanged
        Dim endtagAlwaysPresent As Boolean = True ' True wenn ein Endtag immer da ist

        cmbAutoImportKennungWA.Enabled = chkautomatischerImportScanner.Checked
        cmbAutoImportKennungWE.Enabled = chkautomatischerImportScanner.Checked
        If chkautomatischerImportScanner.Checked Then
            timerScannerimport10s.Start()
            ' endtagAlwaysPresent is always True, so this expression is always False: turning scanner auto-import
            ' on always unchecks the end-tag option and locks its text box. The two options
            ' therefore never stay on together.
            chkautomatischerImportEndtag.Checked = (chkautomatischerImportScanner.Checked Or endtagAlwaysPresent) = False
            txtautomatischerImportEndtag.Enabled = (chkautomatischerImportScanner.Checked Or endtagAlwaysPresent) = False
        Else
            ' Turning the option off only stops the timer; the end-tag option and its text box
            ' keep their state.
            timerScannerimport10s.Stop()
        End If
        rw.Save("ScannerAutoimport", chkautomatischerImportScanner.Checked, "")
    End Sub
    ''' <summary>
    ''' Saves the index, not the text, so the stored value depends on the item order in the combo
    ''' box. A cleared selection saves -1.
    ''' </summary>
    Private Sub cmbAutoImportDatKennungWA_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoImportDatKennungWA.SelectedIndexChanged
        rw.Save("cmbAutoImportKennungWA", cmbAutoImportDatKennungWA.SelectedIndex, "")
    End Sub

    Private Sub cmbAutoImportDatKennungWE_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoImportDatKennungWE.SelectedIndexChanged
        rw.Save("cmbAutoImportKennungWE", cmbAutoImportDatKennungWE.SelectedIndex, "")
    End Sub

    Private Sub chkautomatischerImportEndtag_CheckedChanged(sender As Object, e As EventArgs) Handles chkautomatischerImportEndtag.CheckedChanged
        Dim endtagAlwaysPresent As Boolean = True ' True wenn ein Endtag immer da ist

        If chkautomatischerImportEndtag.Checked Then
            ' endtagAlwaysPresent is fixed at True, so the right side is False and checking the
            ' end-tag option always unchecks scanner auto-import. That change fires the scanner
            ' handler, which stops its timer and saves its own state. There is no loop, because an
            ' unchecked scanner does not touch the end-tag box.
            chkautomatischerImportScanner.Checked = (chkautomatischerImportEndtag.Checked Or endtagAlwaysPresent) = False
            txtautomatischerImportEndtag.Enabled = True
        Else
            txtautomatischerImportEndtag.Enabled = False
        End If
        rw.Save("ScannerAutoimportEndtag", chkautomatischerImportEndtag.Checked, "")
    End Sub

    Private Sub txtautomatischerImportEndtag_TextChanged(sender As Object, e As EventArgs) Handles txtautomatischerImportEndtag.TextChanged
        ' Saves on every keystroke, so the stored key always matches the text box.
        rw.Save("ScannerAutoimportEndtagKey", txtautomatischerImportEndtag.Text, "")
    End Sub

#End Region

    ''' <summary>
    ''' Appends a text position line only for the direct-import CSV types. Any other profile type
    ''' leaves the text unchanged, but the caret still moves to the end.
    ''' </summary>
    Private Sub btnExtraPos_Click(sender As Object, e As EventArgs) Handles btnExtraPosTxt.Click
        Select Case selectedProfile.csvType
            Case csvTypelist.direktimport_semikolon _
             , Profile.csvTypelist.direktimport_komma _
             , Profile.csvTypelist.direktimport_komma_lieferant _
             , Profile.csvTypelist.direktimport_semikolon_lieferant _
             , Profile.csvTypelist.direktimport_komma_kunde _
             , Profile.csvTypelist.direktimport_semikolon_kunde _
             , Profile.csvTypelist.direktimport_semikolon_projekt _
             , Profile.csvTypelist.direktimport_komma_projekt
                ' The dialog opens 100 pixels right of and below the main form's corner. Entering
                ' Hallo appends TP,Hallo plus a line break. Cancelling returns an empty string, so
                ' a bare TP, line is appended.
                txtInput.Text &= "TP," & InputBox("", "Texteingabe Textposition", "", frmMain.Location.X + 100, frmMain.Location.Y + 100) & vbCrLf
        End Select
        txtInput.Focus()
        ' Putting the caret at the end lets the user keep typing after the appended text.
        txtInput.SelectionStart = txtInput.TextLength
    End Sub
    Private Sub btnExtraPosmP_Click(sender As Object, e As EventArgs) Handles btnExtraPosmP.Click

        Dim txt As New frmMPInputBox
        If txt.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' mpText is appended exactly as returned; no separator or line break is added here.
            txtInput.Text &= txt.mpText
        End If

        txtInput.Focus()
        txtInput.SelectionStart = txtInput.TextLength
    End Sub

#Region "Logfunktionen"

    ''' <summary>
    ''' Mirrors the message to frmTransferInput while it is visible, and to frmTransfercsvExport
    ''' when SpecialCode contains 1082. Errors in either mirror are swallowed, so logging never
    ''' interrupts the caller.
    ''' </summary>
    Public Sub AddLog(msg As String, Optional row As String = "", Optional icon As LogIcons = LogIcons.Info)

        Try
            If frmTransferInput.Visible Then
                frmTransferInput.AddLog(msg, row, icon)
            End If
        Catch ex As Exception

        End Try

        Try
            If selectedProfile.SpecialCode.Contains("1082") Then
                frmTransfercsvExport.AddLog(msg, row, icon)
            End If
        Catch ex As Exception

        End Try
        ' The filter runs after mirroring, so categories hidden here still reach the other forms.
        ' Exclamation and NoIcon share the same menu toggle.
        Select Case icon
            Case LogIcons.Error
                If Not frmMain.FehlerAnzeigenToolStripMenuItem.Checked Then
                    Return
                End If
            Case LogIcons.Exclamation
                If Not frmMain.SonstigesAnzeigenToolStripMenuItem.Checked Then
                    Return
                End If
            Case LogIcons.Info
                If Not frmMain.InformationenAnzeigenToolStripMenuItem.Checked Then
                    Return
                End If
            Case LogIcons.NoIcon
                If Not frmMain.SonstigesAnzeigenToolStripMenuItem.Checked Then
                    Return
                End If
            Case LogIcons.Success
                If Not frmMain.ErfolgeAnzeigenToolStripMenuItem.Checked Then
                    Return
                End If
        End Select

        Dim li As ListViewItem
        Dim lmsg As String
        ' Words are gathered until the next one would push the row past 70 characters; that row is
        ' then emitted and the word starts a new one. For example, a row of 66 characters plus a
        ' 5-letter word gives 71, so a new row begins. An over-long first word emits an empty row
        ' without an icon.
        Dim Words As String() = Split(msg, " ")
        lmsg = ""
        For Each word In Words
            If lmsg.Length + word.Length > 70 Then
                li = lstLog.Items.Add("")
                ' The enum value is used directly as ImageIndex, and only values above NoIcon get
                ' an image.
                If lmsg <> "" And icon > LogIcons.NoIcon Then
                    li.ImageIndex = icon
                End If
                li.SubItems.Add(lmsg)
                If row = "" Then
                    li.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    li.SubItems.Add(row)
                End If
                ' Tag holds the timestamp. SaveLog writes only rows whose Tag is set.
                li.Tag = Now
                lstLog.TopItem = li
                lmsg = word & " "
            Else
                lmsg &= word & " "
            End If
        Next
        ' The last row takes the leftover words. It is added even for an empty message.
        li = lstLog.Items.Add("")
        If lmsg <> "" And icon > LogIcons.NoIcon Then
            li.ImageIndex = icon
        End If
        li.SubItems.Add(lmsg)
        li.Tag = Now
        If row = "" Then
            li.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            li.SubItems.Add(row)
        End If
        If lstLog.Items.Count > 0 Then
            lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        End If
        ' Forces a repaint so new log rows appear during long imports on the UI thread.
        Update()

    End Sub
    ''' <summary>
    ''' Keeps the rows visible but clears their timestamps, so the next SaveLog writes only rows
    ''' added afterwards. btnImport_Click calls this at the start of each run.
    ''' </summary>
    Public Sub ResetLog()
        For Each li As ListViewItem In lstLog.Items
            li.Tag = Nothing
        Next
    End Sub

    'Logdatei speichern
    Public Sub SaveLog(ByVal fileName As String)
        Dim StrWriter As New StreamWriter(fileName)
        ' Icons is indexed by ImageIndex, so image indexes 0 to 3 map to these labels.
        Dim Icons As String() = {"Erfolgreich", "Warnung", "Error", "Information"}
        StrWriter.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")

        ' Writes a separator line of 100 dashes.
        StrWriter.WriteLine(Space(100).Replace(" ", "-"))
        For Each li As ListViewItem In lstLog.Items
            If Not li.Tag Is Nothing Then
                StrWriter.WriteLine()
                If li.ImageIndex >= 0 Then
                    ' The Zeile subitem holds either the caller's row text or the time, as chosen
                    ' in AddLog.
                    StrWriter.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & Icons(li.ImageIndex) & "]")
                    StrWriter.WriteLine(li.SubItems(1).Text)
                    StrWriter.WriteLine("Zeile: " & li.SubItems(2).Text)
                Else
                    StrWriter.WriteLine(CDate(li.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    StrWriter.WriteLine(li.SubItems(1).Text)
                    StrWriter.WriteLine("Zeile: " & li.SubItems(2).Text)
                End If
                ' Clearing Tag after writing means each row goes into only one log file, even when
                ' MoveFile saves a log several times.
                li.Tag = Nothing
            End If
        Next
        StrWriter.Close()
    End Sub

#End Region

#Region "Dateiauswahlliste aktualisieren"

    ''' <summary>
    ''' Any create, change, delete or rename event rebuilds the list. With SpecialCode 1030, only a
    ''' created file triggers Import1030, and only while no import is running. Otherwise, with
    ''' Automatik on, the import timer is restarted.
    ''' </summary>
    Private Sub fswFiles_ImportantChanges(sender As Object, e As System.IO.FileSystemEventArgs) Handles fswFiles.Deleted, fswFiles.Changed, fswFiles.Created, fswFiles.Renamed

        UpdateFileList()
        If selectedProfile.SpecialCode.Contains("1030") Then
            If e.ChangeType = IO.WatcherChangeTypes.Created Then
                If isbusy Then
                    Return
                Else
                    isbusy = True
                    Import1030(e.FullPath)
                    isbusy = False
                    Return
                End If
            End If
        ElseIf rw.Read("Automatik", False, "") Then
            If Lictype.FileType = Main.FileType.iDeal Then
                ' Disabling the timer before setting Interval and re-enabling it restarts the
                ' countdown. Each event therefore pushes the tick back: 15 seconds for iDeal, 3
                ' seconds otherwise.
                ImportTimer.Enabled = False
                ImportTimer.Interval = 15000 'Zeit wieviel die iDeal-Zahlung braucht
                ImportTimer.Enabled = True
            Else
                ImportTimer.Enabled = False
                ImportTimer.Interval = 3000 'Wartezeit 3 sekunden damit nicht gleichzeitig abgefragt wird
                ImportTimer.Enabled = True
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds lstFiles while keeping the user's ticks. Names checked before the rebuild stay
    ''' checked, and every entry is checked if the list was empty or Automatik is on.
    ''' </summary>
    Public Sub UpdateFileList()
        Dim dirlist As New ArrayList
        ' The Collection is keyed by file name. Adding the same key twice throws, which the FTP
        ' branch catches.
        Dim checkedlist As New Collection
        Dim allchecked As Boolean = False
        If selectedProfile.Importpath.Contains("ftp://") Then
            ftpserver.connectionString = selectedProfile.Importpath

            If ftpserver.Open Then
                ' An empty list counts as a first load, so every file starts checked.
                If lstFiles.Items.Count = 0 Then allchecked = True
                For Each datei As String In lstFiles.CheckedItems
                    Try
                        checkedlist.Add(datei, datei)
                    Catch ex As Exception
                    End Try
                Next
                lstFiles.Items.Clear()
                Try
                    ' If the listing fails, the error is logged and the refresh timer restarted so
                    ' the listing is retried; the list stays empty until then.
                    dirlist.AddRange(ftpserver.GetFileList())
                Catch ex As Exception
                    Call AddLog("ftp Verzeichnis konnte nicht gelesen werden", , LogIcons.Error)
                    tRefreshftp.Start()
                    Return
                End Try
                dirlist.Sort()
                For Each lz As String In Lictype.Suffix
                    For Each file As String In dirlist
                        If String.IsNullOrEmpty(file) Then Continue For
                        ' FTP names are matched by extension only. A file passes when its
                        ' extension ends the pattern, case-insensitively, or when the pattern ends
                        ' in *. For example, *.csv accepts a.CSV. A file without an extension is
                        ' skipped unless the pattern ends in *.
                        If (System.IO.Path.GetExtension(file) = "" OrElse Not lz.ToLower.EndsWith(System.IO.Path.GetExtension(file).ToLower)) And Not lz.ToLower.EndsWith("*") Then Continue For
                        Try
                            If checkedlist.Contains(IO.Path.GetFileName(file)) Or allchecked Or rw.Read("Automatik", False, "") Then
                                lstFiles.Items.Add(System.IO.Path.GetFileName(file), True)
                            Else
                                lstFiles.Items.Add(System.IO.Path.GetFileName(file), False)
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                Next
            End If
            ' Restarting the timer makes the FTP listing repeat after every pass.
            tRefreshftp.Start()
        Else
            ' Local folders do not use the FTP refresh timer; the fswFiles events trigger the
            ' rebuild.
            tRefreshftp.Stop()
            If lstFiles.Items.Count = 0 Then allchecked = True
            For Each datei As String In lstFiles.CheckedItems
                checkedlist.Add(datei, datei)
            Next
            lstFiles.Items.Clear()
            ' A missing import folder gives an empty list.
            If IO.Directory.Exists(selectedProfile.Importpath) Then
                For Each lz As String In Lictype.Suffix
                    ' GetFiles returns full paths; only the file names are shown in the list.
                    dirlist.AddRange(Directory.GetFiles(selectedProfile.Importpath, lz))
                Next
            End If

            dirlist.Sort()

            For Each file As String In dirlist
                Try
                    If checkedlist.Contains(IO.Path.GetFileName(file)) Or allchecked Or rw.Read("Automatik", False, "") Then
                        lstFiles.Items.Add(System.IO.Path.GetFileName(file), True)
                    Else
                        lstFiles.Items.Add(System.IO.Path.GetFileName(file), False)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records a file by full path and last-write time. An identical pair is not added twice, but a
    ''' rewritten file with a new timestamp gets a new entry.
    ''' </summary>
    Private Sub AddFile(file As String)
        Dim finfo As New IO.FileInfo(file)
        Dim newFile As sicherungfile
        For Each sicherung In importetFiles
            Dim actualFile As sicherungfile = DirectCast(sicherung, sicherungfile)
            If actualFile.datum = finfo.LastWriteTime And actualFile.name = file Then
                Return
            End If

        Next
        newFile = New sicherungfile
        newFile.name = file
        newFile.datum = finfo.LastWriteTime
        importetFiles.Add(newFile)

    End Sub

    ''' <summary>
    ''' Returns True to go ahead. SpecialCode 1058 skips the check, and FTP paths are never checked.
    ''' For a recorded local file, the user decides: answering No logs it, switches off Automatik in
    ''' both the settings and the checkbox, and returns False.
    ''' </summary>
    Private Function CheckFile(file As String) As Boolean
        If selectedProfile.SpecialCode.Contains("1058") Then
            Return True
        End If
        If Not file.Contains("ftp://") Then
            Dim finfo As New IO.FileInfo(file)
            For Each sicherung In importetFiles
                Dim actualFile As sicherungfile = DirectCast(sicherung, sicherungfile)
                ' The year check excludes timestamps before 1970, such as the default time
                ' FileInfo reports for a missing file, so vanished files are never asked about.
                If actualFile.datum = finfo.LastWriteTime And actualFile.name = file And actualFile.datum.Year > 1970 Then
                    If MessageBox.Show("Die Datei " & file & " wurde schon importiert, wollen sie fortfahren?", "Nachfrage", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                        Call AddLog("Datei " & file & " wurde schon übertragen", , LogIcons.Info)
                        If chkImportautomatik.Checked Then
                            rw.Save("Automatik", False, "")
                            chkImportautomatik.Checked = False
                            Call AddLog("Importautomatik wurde deaktiviert", , LogIcons.Info)
                        End If
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next
        End If
        Return True
    End Function

#Region "kleineren Funktionen"

    'Datei verschieben
    Private Function MoveFile(fullpath As String, fileName As String, Optional mail As Boolean = False) As String
        ' The archive folder is named after the current time to the second, with (2), (3) and so
        ' on added when needed. For example, if X and X (2) exist, X (3) is used.
        Dim pathOK As String = selectedProfile.Exportpath & "\" & Now.ToString("yyyy-MM-dd HH.mm.ss")
        If Directory.Exists(pathOK) Then
            Dim dirNumber As Integer = 2
            While Directory.Exists(pathOK & " (" & dirNumber & ")")
                dirNumber += 1
            End While
            pathOK &= " (" & dirNumber & ")"
        End If
        pathOK &= "\"

        Try
            ' If the folder cannot be created, the error is logged and Nothing is returned without
            ' moving the file.
            MkDir(pathOK)
        Catch ex As Exception
            Call AddLog(ex.Message, , LogIcons.Error)
            Return vbNullString
        End Try

        ' The lf counter is raised before the move, whether or not the move later succeeds.
        ' ImportUrl compares this counter with the license UseCounter.
        rw.SaveC("lf", rw.ReadC("lf", 0) + 1)
        txtInput.Text = ""
        Try
            ' Copies to the second export path, named by secondExportFilename when it is set and
            ' by the original name otherwise. File.Copy does not overwrite, and copy errors are
            ' only logged, so the move still runs.
            If selectedProfile.chk2ndExportpath Then
                If String.IsNullOrEmpty(secondExportFilename) Then
                    File.Copy(fullpath, selectedProfile.secondExportpath & "\" & fileName)
                    Call AddLog("Datei " & fileName & " wurde für weitere Verwendung kopiert", , LogIcons.Success)
                Else
                    File.Copy(fullpath, selectedProfile.secondExportpath & "\" & secondExportFilename)
                    Call AddLog("Datei " & secondExportFilename & " wurde für weitere Verwendung kopiert", , LogIcons.Success)
                End If
            End If
        Catch ex As Exception
            If String.IsNullOrEmpty(secondExportFilename) Then
                Call AddLog("Kann Datei " & fileName & " nicht für weitere Verwendung kopieren", , LogIcons.Error)
            Else
                Call AddLog("Kann Datei " & secondExportFilename & " nicht für weitere Verwendung kopieren", , LogIcons.Error)
            End If
            Call AddLog(ex.Message, , LogIcons.Error)
        End Try

        Try
            File.Move(fullpath, pathOK & fileName)
            ' The path is returned only after a successful move; otherwise the function returns
            ' Nothing.
            MoveFile = pathOK & fileName
            ' Saving the log clears the rows' timestamps, so later archives hold only newer
            ' messages.
            Call SaveLog(pathOK & "ImportLog.txt")
        Catch ex As Exception
            Call AddLog("Kann Datei " & fileName & " nicht in die Ablage verschieben")
            Call AddLog(ex.Message)
            If mail Then
                Call SendErrormail("Fehler im Renrirel, bitte prüfen")
            End If
        End Try
        ' With mail set, the log and import file are sent whether or not the move succeeded. Only
        ' IOException is caught here.
        If mail Then
            Try
                Call SendErrormail(pathOK & "ImportLog.txt", pathOK & fileName, "Fehler bei Dateiimport, genaue Details befinden sich in der Log- und Importdatei im Anhang")
            Catch ex As IOException
                Call AddLog("Kann Datei " & fileName & " nicht in die Ablage verschieben", , LogIcons.Error)
                Call AddLog(ex.Message, , LogIcons.Error)
                MessageBox.Show("Ein Fehler beim verschieben der Datei " & fileName & " ist aufgetreten, import wird abgebrochen", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Call SendErrormail("Fehler beim Versenden der Fehlerinformation, bitte prüfen")
            End Try

        End If

    End Function

#End Region

    Private Sub Import1030(directory As String)

    End Sub

    ''' <summary>
    ''' The button both starts and cancels. While isbusy is set, a click only sets esc and relabels
    ''' the button.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click

        If selectedProfile.Importpath.Contains("ftp://") Then
            ' Pausing the FTP refresh stops the list from being rebuilt mid-import; it restarts at
            ' the end on every path.
            tRefreshftp.Stop()
        End If

        If isbusy Then
            esc = True
            btnImport.Text = "... Abbruch"
        Else
            isbusy = True

            ' RemoveHandle and AddHandle are paired. Each exit from the busy branch restores
            ' handlers, caption and isbusy.
            Call RemoveHandle()
            btnImport.Text = "Import abbrechen"

            'ist One-Stop Aktiviert?
            Call RenriRel.Lexware.ReadConfig()
            ' One-Stop-Shop blocks the import unless SpecialCode contains 1000.
            If RenriRel.Lexware.ConfigOSS AndAlso selectedProfile.SpecialCode.Contains("1000") = False Then
                AddLog("One-Stop-Shop ist aktiviert, Aufträge können nicht übertragen werden", , LogIcons.Error)
                btnImport.Text = "Import starten"
                Call AddHandle()
                isbusy = False
                If selectedProfile.Importpath.Contains("ftp://") Then
                    tRefreshftp.Start()
                End If
                Return
            End If

            ResetLog()
            ' ResetLog limits the next SaveLog to this run's rows. er is cleared so that ImportUrl
            ' sees only errors raised during this run.
            er = False

            If selectedProfile.SpecialCode.Contains("1030") Then
                ' The checked names are copied first, so a list rebuild during the import cannot
                ' disturb the loop.
                Dim selFiles As New ArrayList
                For Each fName As String In lstFiles.CheckedItems
                    selFiles.Add(fName)
                Next
                For Each fName As String In selFiles
                    Call Import1030(selectedProfile.Importpath & "\" & fName)
                Next
            ElseIf selectedProfile.ShopfactoryUseURL Then
                ImportUrl()
            ElseIf selectedProfile.csvType = csvTypelist.direktimport_komma Or selectedProfile.csvType = csvTypelist.direktimport_komma_kunde Or selectedProfile.csvType = csvTypelist.direktimport_komma_lieferant Or selectedProfile.csvType = csvTypelist.direktimport_semikolon Or selectedProfile.csvType = csvTypelist.direktimport_semikolon_kunde Or selectedProfile.csvType = csvTypelist.direktimport_semikolon_lieferant Or selectedProfile.csvType = csvTypelist.direktimport_komma_projekt Or selectedProfile.csvType = csvTypelist.direktimport_semikolon_projekt Then
                ImportDirekt()
            Else
                ImportFiles()
            End If

            btnImport.Text = "Import starten"
            Call AddHandle()
            isbusy = False
        End If

        If selectedProfile.Importpath.Contains("ftp://") Then
            tRefreshftp.Start()
        End If
    End Sub

    Private Sub ImportUrl()
        Dim orders As Collection = Nothing
        ' Lets the form repaint before the license check and network access block the UI thread.
        Application.DoEvents()
        If lic.License Is Nothing Then
            AddLog("keine gültige Lizenz gefunden", , LogIcons.Exclamation)
            Return
        End If
        ' A license whose name starts with DEMO expires once the lf counter, raised by MoveFile,
        ' reaches UseCounter. Its license file is then deleted and the import stops.
        If lic.License.Name.ToUpper.StartsWith("DEMO") AndAlso CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
            AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
            Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
            MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        AddLog("Datenverbindung wird geöffnet", , LogIcons.Info)
        If xmlShopfactory.OpenURL() Then
            AddLog("Datenverbindung geöffnet, lese Aufträge", , LogIcons.Info)
            orders = xmlShopfactory.ImportOrders()
            ' er is set while orders are read; the user may then stop before anything is written.
            If er AndAlso MessageBox.Show("Es wurden Fehler beim Einlesen der Daten festgestellt, möchten sie fortführen?", "Fehler", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                AddLog("Vorgang abgebrochen", , LogIcons.Info)
                frmMain.barFiles.Visible = False
                frmMain.barLines.Visible = False
                Return
            End If
            If orders Is Nothing Then
                AddLog("Datei enthält keine verwertbaren Daten, es werden keine Daten importiert", , LogIcons.Info)
                Return
            End If
        Else
            AddLog("Import abgebrochen", , LogIcons.Error)
            Return
        End If

        AddLog(orders.Count & " Aufträge werden geprüft", , LogIcons.Info)
        ' CheckOrder may return Nothing, in which case nothing is written.
        orders = CheckOrder(orders)
        If orders IsNot Nothing Then
            AddLog(orders.Count & " Aufträge werden in die Lexwaredatenbank geschrieben", , LogIcons.Info)
            frmMain.barLines.Visible = True
            ' The backup and maxOrderID are saved only when WriteOrder returns False and orders is
            ' not empty.
            If Not WriteOrder(orders) Then
                frmMain.barLines.Visible = False
                If orders.Count > 0 Then
                    AddLog("Sicherung und Log speichern", , LogIcons.Info)
                    SaveShopfactoryFileIncLog()
                    ' Stores the largest numeric order ID. Val turns non-numeric IDs into 0, so
                    ' IDs 17, 203 and 9 store 203.
                    rw.Save("maxOrderID", orders.Cast(Of IPlugin.Order).Max(Function(o) Val(o.ID)))
                End If
            End If
        End If
    End Sub

End Class
