Imports System.IO
Imports System.Environment

''' <summary>
''' Runs one order export per click or timer tick. It counts unexported orders that match the
''' selected order type, date range and partner, and writes them through cs.WriteOrders to
''' auftrag.xml in a local folder or a temporary folder for FTP upload. It then sets
''' bStatus_exportiert on those orders. Every change to a selection control re-runs the count. A
''' word-wrapping on-screen log collects messages, and SaveLog can write the new entries to a
''' timestamped archive folder.
''' </summary>
Public Class frmTransferCSExport
    ''' <summary>
    ''' These values double as ImageIndex values in lstLog and as indexes into the label array in
    ''' SaveLog, so Success=0, Exclamation=1, Error=2 and Info=3 must keep this order; NoIcon (-1)
    ''' leaves a row without an image.
    ''' </summary>
    Enum LogIcons
        NoIcon = -1
        Success
        Exclamation
        [Error]
        Info
    End Enum

    ''' <summary>
    ''' oType is assigned from the Kennung column of the selected export-type row; the only row
    ''' SetImportTypes creates has Kennung 2, which converts to Kundenexport by value.
    ''' </summary>
    Enum Type
        Orderexport = 0
        Artikelexport
        Kundenexport
    End Enum

    Dim oType As Type

    ''' <summary>
    ''' WithEvents lets cs_Message receive the object's Message events, and setting the field to
    ''' Nothing on close detaches that handler.
    ''' </summary>
    Private WithEvents cs As New XMLOpencofakt

    Private Sub frmTransfer_FormClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        cs = Nothing
    End Sub

    ''' <summary>
    ''' The demo check must come first: its Exit Sub skips all binding below, so an expired demo
    ''' leaves the combos, list and timer uninitialised.
    ''' </summary>
    Private Sub frmTransfer_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ' For a demo license, the counter read under key "lf" is compared with UseCounter; at or
        ' above it, the license file named by the license GUID in the application-data Licenses
        ' folder is deleted with Kill before the message is shown.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & _
                "TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateitransfers frei", , LogIcons.Info)
            End If
        End If

        ' Remaining licenses are UseLimit minus rw.GetUserCount, e.g. a limit of 50 with 12 used
        ' logs 38; nothing is logged when UseLimit is zero or negative.
        If lic.License.UseLimit > 0 Then AddLog("Sie haben noch " & CStr(lic.License.UseLimit - rw.GetUserCount) & " Dateilizenzen frei", , LogIcons.Info)

        ' The handler is detached while the list is bound and every item selected, otherwise each
        ' SetSelected would rebuild the Tag and re-run the export-type refresh once per item.
        RemoveHandler lstWarengrp.SelectedIndexChanged, AddressOf lstWarengrp_SelectedIndexChanged
        lstWarengrp.DataSource = lc.GetTable("SELECT Bezeichnung, WarengrpNr FROM FK_Warengruppe WHERE Parent = 0")
        lstWarengrp.DisplayMember = "Bezeichnung"

        ' Tag accumulates a comma-separated list of quoted group numbers covering every top-level
        ' group and all its descendants, which the article queries splice into IN (...); e.g.
        ' group 1 with child 5 plus group 2 gives '1','5','2'.
        For i = 0 To lstWarengrp.Items.Count - 1
            lstWarengrp.SetSelected(i, True)
            If Not String.IsNullOrEmpty(lstWarengrp.Tag) Then lstWarengrp.Tag &= ","
            lstWarengrp.Tag &= GetSubGroup(lstWarengrp.Items(i)("WarengrpNr").ToString)
        Next
        AddHandler lstWarengrp.SelectedIndexChanged, AddressOf lstWarengrp_SelectedIndexChanged

        ' SetImportTypes binds cmbExportType, so it has to run before SelectedItem("Kennung") is
        ' read.
        SetImportTypes()
        oType = cmbExportType.SelectedItem("Kennung")

        ' The handler is called directly with Nothing arguments, which brings the orders panel
        ' forward and logs the first order count.
        If chkExpNurInternetartikel.Checked = False Then cmbExportType_SelectedIndexChanged(Nothing, Nothing)
        ' Timer intervals are in milliseconds, so a profile value of 30 seconds becomes 30000;
        ' zero or less stops the timer.
        If selectedProfile.TimerExportSek > 0 Then
            tExport.Enabled = True
            tExport.Interval = selectedProfile.TimerExportSek * 1000
            tExport.Start()
            AddLog("Exporttimer ist aktiv, Zeitintervall " & selectedProfile.TimerExportSek & " Sekunden", , LogIcons.Success)
        Else
            tExport.Enabled = False
            tExport.Stop()
        End If
        txtExportDir.Text = selectedProfile.ExportpathExportmodul

        ' SetClientData has already re-attached cmbClient's handler, so restoring the index saved
        ' under comedClientidx can also sync cmbClientNo and log a new count.
        cmbClient.SelectedIndex = rw.Read("comedClientidx", 0)
    End Sub

    ''' <summary>
    ''' Returns the quoted id followed depth-first by the quoted ids of all descendants, e.g. 10
    ''' with children 11 and 12, where 11 has child 13, yields '10','11','13','12'.
    ''' </summary>
    Private Function GetSubGroup(id As String) As String
        Dim res As String = "'" & id & "'"
        Dim table As DataTable = lc.GetTable("SELECT WarengrpNr FROM FK_Warengruppe WHERE Parent = '" & id & "'")
        ' A Nothing table or a group without children ends the recursion and leaves just the
        ' quoted id.
        If Not table Is Nothing Then
            If table.Rows.Count > 0 Then
                For Each row As DataRow In table.Rows
                    res &= "," & GetSubGroup(row("WarengrpNr"))
                Next
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Messages from cs go into the same log, with its line reference shown in the column where
    ''' AddLog otherwise puts the time.
    ''' </summary>
    Private Sub cs_Message(message As String, zeile As String, icon As LogIcons) Handles cs.Message
        AddLog(message, zeile, icon)
    End Sub

    ''' <summary>
    ''' Wraps msg at about 70 characters. Words are added to a pending text until that text plus the
    ''' next word would exceed 70; the text is then flushed as its own row, and the word starts the
    ''' next one. Each flushed row gets the icon, the time (or the given row reference) and a Tag
    ''' timestamp, and SaveLog writes only rows that have a Tag.
    ''' </summary>
    Public Sub AddLog(msg As String,
                      Optional row As String = "",
                      Optional icon As LogIcons = LogIcons.Info)
        Dim zeilen As String() = Split(msg, " ")
        Dim item As ListViewItem
        Dim txt As String = ""
        For Each w In zeilen
            ' The length check counts the trailing spaces of the pending text. A first word longer
            ' than 70 characters flushes an empty row with no icon and no Tag: it shows on screen
            ' but never reaches the saved log.
            If txt.Length + w.Length > 70 Then
                item = lstLog.Items.Add("")
                If Not txt = "" And icon > LogIcons.NoIcon Then item.ImageIndex = icon
                item.SubItems.Add(txt)
                If row = "" Then
                    item.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    item.SubItems.Add(row)
                End If
                ' Rows made only of dashes or blanks get no Tag, which keeps separator lines out
                ' of the file SaveLog writes.
                If Not txt.Replace("-", "").Trim() = "" Then item.Tag = Now
                lstLog.TopItem = item
                txt = w & " "
            Else
                txt &= w & " "
            End If
        Next
        ' The remaining text always becomes a final row. An empty msg yields a row holding one
        ' space, which gets the icon but no Tag.
        item = lstLog.Items.Add("")
        If Not txt = "" And icon > LogIcons.NoIcon Then item.ImageIndex = icon
        item.SubItems.Add(txt)
        If row = "" Then
            item.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            item.SubItems.Add(row)
        End If
        If Not txt.Replace("-", "").Trim() = "" Then item.Tag = Now
        If lstLog.Items.Count > 0 Then lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        ' Repainting immediately makes entries appear while the synchronous export is still
        ' running on the UI thread.
        Update()
    End Sub

    ''' <summary>
    ''' Clearing every Tag marks all current rows as already written, so the next SaveLog writes
    ''' only entries added after this call; the rows stay on screen.
    ''' </summary>
    Public Sub ResetLog()
        For Each x As ListViewItem In lstLog.Items
            x.Tag = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Creates a folder named export_ plus a yyyyMMdd-HHmmss timestamp under the profile's
    ''' Exportpath and moves the optional file into it. Every tagged log row is written to fileName
    ''' in that folder and its Tag cleared. Both files are mailed when a written row carried the
    ''' Error icon and profile mail is enabled.
    ''' </summary>
    Public Sub SaveLog(ByVal fileName As String, Optional file As String = "")
        Dim haserror As Boolean = False
        Dim path As String = selectedProfile.Exportpath
        Dim folder As String = "\export_"
        Dim sPath As String = path & folder & Now.ToString("yyyyMMdd-HHmmss") & "\"
        If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
        If Not String.IsNullOrEmpty(file) Then
            Try
                ' A failed move is logged but does not stop the log from being written; the mail
                ' then attaches only what exists at the target path.
                System.IO.File.Move(file, sPath & IO.Path.GetFileName(file))
            Catch ex As Exception
                AddLog(file & " konnte nicht in die Ablage verschoben werden...", , LogIcons.Error)
            End Try
        End If
        Dim log As StreamWriter = New StreamWriter(sPath & fileName)

        ' Indexed by ImageIndex in LogIcons order: 0 success, 1 warning, 2 error, 3 information.
        Dim Icons As String() = New String() {"Erfolgreich", "Warnung", "Error", "Information"}
        log.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        log.WriteLine(Space(100).Replace(" ", "-"))

        For Each x As ListViewItem In lstLog.Items
            ' Only tagged rows are written, which excludes separator rows and rows already saved
            ' or cleared by ResetLog.
            If Not x.Tag Is Nothing Then
                If x.ImageIndex = LogIcons.Error Then haserror = True
                log.WriteLine()
                ' Rows without an icon have ImageIndex -1, which cannot index the label array, so
                ' they are written without the bracketed label.
                If x.ImageIndex >= 0 Then
                    log.WriteLine(CDate(x.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & Icons(x.ImageIndex) & "]")
                    log.WriteLine(x.SubItems(1).Text)
                    log.WriteLine("Zeile: " & x.SubItems(2).Text)
                Else
                    log.WriteLine(CDate(x.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    log.WriteLine(x.SubItems(1).Text)
                    log.WriteLine("Zeile: " & x.SubItems(2).Text)
                End If
                ' Clearing the Tag after writing keeps a later SaveLog from writing the same row
                ' again.
                x.Tag = Nothing
            End If
        Next
        ' The writer is closed before mailing so the log content is on disk when it is attached.
        log.Close()
        ' When no file was passed, GetFileName("") is empty and the first path is just the folder,
        ' which File.Exists rejects, so only the log is attached.
        If haserror And selectedProfile.chkMail Then SendErrormail(sPath & IO.Path.GetFileName(file), sPath & fileName, "Fehler bei Dateiexport, genaue Details befinden sich in der Log- und Importdatei im Anhang")
    End Sub

    ''' <summary>
    ''' Both paths are empty and fail File.Exists, so this overload sends the body without
    ''' attachments.
    ''' </summary>
    Private Sub SendErrormail(ByVal body As String)
        SendErrormail("", "", body)
    End Sub

    ''' <summary>
    ''' Builds an SMTP message from the profile's server, port, SSL flag and credentials, attaches
    ''' each given path that exists and sends it synchronously. Any failure in addressing, attaching
    ''' or sending is logged as an error rather than thrown. Message and client are disposed either
    ''' way, which also releases the attachment files.
    ''' </summary>
    Private Sub SendErrormail(ByVal file1 As String, ByVal file2 As String, Optional body As String = "Fehler bei Dateiexport, genaue Details befinden sich in der Log- und Importdatei im Anhang")
        Dim mail As New Net.Mail.MailMessage
        Dim basicAuth As New Net.NetworkCredential
        basicAuth.UserName = selectedProfile.smtpuser
        basicAuth.Password = selectedProfile.smtppass
        mail.IsBodyHtml = False
        Dim att As Net.Mail.Attachment

        Dim client As New Net.Mail.SmtpClient
        client.EnableSsl = selectedProfile.chkSSL
        client.Host = selectedProfile.smtpserver
        client.Port = selectedProfile.smtpport
        client.UseDefaultCredentials = False
        client.Credentials = basicAuth
        Try
            mail.From = New System.Net.Mail.MailAddress(selectedProfile.Mailfrom)
            ' MailAddressCollection.Add accepts a comma-separated list, so Mailto may hold several
            ' recipients.
            mail.To.Add(selectedProfile.Mailto)
            mail.Subject = selectedProfile.MailBetreff
            mail.Body = body
            If File.Exists(file1) Then
                att = New Net.Mail.Attachment(file1)
                mail.Attachments.Add(att)
            End If
            If File.Exists(file2) Then
                att = New Net.Mail.Attachment(file2)
                mail.Attachments.Add(att)
            End If
            client.Send(mail)
        Catch ex As Exception
            AddLog(ex.Message, , LogIcons.Error)
        Finally
            mail.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The change handlers are detached while combos and date pickers are bound and restored, so
    ''' restoring them does not fire a count query per step. They are re-attached before the saved
    ''' export-type index is applied, so a change at that point runs
    ''' cmbExportType_SelectedIndexChanged.
    ''' </summary>
    Sub SetImportTypes()
        RemoveHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        RemoveHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        RemoveHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        RemoveHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged

        Dim t As New DataTable
        t.Columns.Add("Kennung")
        t.Columns.Add("Bezeichnung")
        ' This is the only export-type row, so index 0 is the one case
        ' cmbExportType_SelectedIndexChanged acts on.
        t.Rows.Add(New Object() {2, "Auftragsexport"})
        cmbExportType.DataSource = t
        cmbExportType.DisplayMember = "Bezeichnung"

        t = New DataTable
        t.Columns.Add("Kennung")
        t.Columns.Add("Bezeichnung")
        ' The single order type "(5)" matches none of the customer cases, so SetClientData,
        ' GetOrderCount, GetAuftragsNrs1056 and GetOrders all take their supplier branch; the
        ' Kennung is spliced right after IN, so it must be a parenthesised list.
        t.Rows.Add(New Object() {"(5)", "Bestellung"})
        cmborderType.DataSource = t
        cmborderType.DisplayMember = "Bezeichnung"
        ' A stored index outside the list throws, and the selection falls back to the first entry.
        Try
            cmborderType.SelectedIndex = rw.Read("SelectedExportOrderType", "0")
        Catch ex As Exception
            cmborderType.SelectedIndex = 0
        End Try

        ' Only the start date is restored; the end date is reset to one year ahead each time,
        ' whatever was saved under ExportOrderTimeEnd.
        dateFrom.Value = rw.Read("ExportOrderTimeStart", Now.Date)
        dateTo.Value = Now.Date.AddYears(1)

        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        AddHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        AddHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        AddHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged

        ' A failure while applying the saved index is ignored, leaving the selection made by
        ' binding.
        Try
            cmbExportType.SelectedIndex = rw.Read("SelectedExportType", "0")
        Catch
        End Try
        ' This runs after cmborderType holds its final index because the partner list depends on
        ' the order type.
        SetClientData()
    End Sub

    ''' <summary>
    ''' Binds cmbClient (sorted by Matchcode) and cmbClientNo (sorted by number) to the same
    ''' partners: customers for the customer order types, suppliers otherwise. Both tables carry an
    ''' ID column, which the two change handlers match to keep the combos on the same partner.
    ''' Handlers are detached during binding so the selections set here run no queries.
    ''' </summary>
    Private Sub SetClientData()
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        RemoveHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged

        Select Case cmborderType.SelectedItem("Kennung")
            Case "(0)", "(1)", "(2)", "(3)", "(8)", "(0,1,2,3,8)"
                Dim t As DataTable = lc.GetTable("SELECT KundenNr, Matchcode, KundenNr AS ID FROM FK_Kunde ORDER BY Matchcode")

                ' A separator row and an "alle Kunden" row are appended, and selecting the last
                ' index makes the latter the default.
                t.Rows.Add(New Object() {"", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", ""})
                t.Rows.Add(New Object() {"%", "alle Kunden", "%"})
                cmbClient.DataSource = t
                cmbClient.DisplayMember = "Matchcode"
                cmbClient.SelectedIndex = t.Rows.Count - 1
                Dim tm As DataTable = lc.GetTable("SELECT KundenNr, Matchcode, KundenNr AS ID FROM FK_Kunde ORDER BY ID")
                tm.Rows.Add(New Object() {"", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", ""})
                tm.Rows.Add(New Object() {"%", "alle Kunden", "%"})
                cmbClientNo.DataSource = tm
                cmbClientNo.DisplayMember = "KundenNr"
                cmbClientNo.SelectedIndex = tm.Rows.Count - 1
            Case Else
                Dim t As DataTable = lc.GetTable("SELECT LieferantenNr, Matchcode, LieferantenNr AS ID  FROM FK_Lieferant ORDER BY Matchcode")
                ' With special code 1029 the separator and "%" rows are left out, so the last real
                ' supplier becomes the default and there is no "all suppliers" entry.
                If Not selectedProfile.SpecialCode.Contains("1029") Then
                    t.Rows.Add(New Object() {"", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", ""})
                    ' Supplier queries compare LieferantenNr with LIKE, so the "%" value matches
                    ' every supplier.
                    t.Rows.Add(New Object() {"%", "alle Lieferanten", "%"})
                End If

                cmbClient.DataSource = t
                cmbClient.DisplayMember = "Matchcode"
                cmbClient.SelectedIndex = t.Rows.Count - 1
                Dim tm As DataTable = lc.GetTable("SELECT LieferantenNr, Matchcode, LieferantenNr AS ID  FROM FK_Lieferant ORDER BY ID")
                If Not selectedProfile.SpecialCode.Contains("1029") Then
                    tm.Rows.Add(New Object() {"", "---------------------------------------------------------------------------------------------------------------------------------------------------------------", ""})
                    tm.Rows.Add(New Object() {"%", "alle Lieferanten", "%"})
                End If

                cmbClientNo.DataSource = tm
                cmbClientNo.DisplayMember = "LieferantenNr"
                cmbClientNo.SelectedIndex = tm.Rows.Count - 1
        End Select

        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Also called directly with Nothing arguments from Load, the checkbox handler and the
    ''' group-list handler. Index 0 brings the orders panel forward and logs a fresh count; indexes
    ''' 1 and 2 return after the index is saved.
    ''' </summary>
    Private Sub cmbExportType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbExportType.SelectedIndexChanged
        oType = cmbExportType.SelectedItem("Kennung")
        rw.Save("SelectedExportType", cmbExportType.SelectedIndex)
        Select Case cmbExportType.SelectedIndex
            Case 1, 2
                Exit Sub
            Case 0
                grpOrders.BringToFront()
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
        End Select
    End Sub

    Private Sub btnExportDirBox_Click(sender As System.Object, e As System.EventArgs) Handles btnExportDirBox.Click
        Dim result As DialogResult
        result = MessageBox.Show("Wollen Sie einen ftp Zugang einrichten?", "FTP?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        Select Case result
            Case DialogResult.Yes
                ' Each partial assignment fires txtExportDir_TextChanged, so the profile holds
                ' intermediate strings until the last prompt is appended.
                txtExportDir.Text = "ftp://" & InputBox("FTP Benutzer:", "")
                txtExportDir.Text &= ":" & InputBox("FTP Passwort:", "")
                txtExportDir.Text &= "@" & InputBox("FTP Server:", "")

                Dim pAppendix As String = InputBox("FTP Pfad:", "")
                If pAppendix.StartsWith("/") Then
                    txtExportDir.Text &= pAppendix
                Else
                    txtExportDir.Text &= "/" & pAppendix
                End If
                selectedProfile.ExportpathExportmodul = txtExportDir.Text
                Exit Sub
            Case DialogResult.No
                If Not FolderBrowserDialog.ShowDialog() = DialogResult.OK Then Exit Sub
                txtExportDir.Text = FolderBrowserDialog.SelectedPath
                selectedProfile.ExportpathExportmodul = txtExportDir.Text
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' Every change, including Load's initial assignment, is copied back, keeping the box and
    ''' ExportpathExportmodul equal.
    ''' </summary>
    Private Sub txtExportDir_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtExportDir.TextChanged
        selectedProfile.ExportpathExportmodul = txtExportDir.Text
    End Sub

    Private Sub cmbClient_TextChanged(sender As Object, e As System.EventArgs) Handles cmbClient.TextChanged
    End Sub


    ''' <summary>
    ''' Selects the cmbClientNo row with the same ID while that combo's handler is detached, so the
    ''' two handlers don't keep re-selecting each other. The count is refreshed only when a match is
    ''' found. The index is saved under comedClientidx for Load to restore.
    ''' </summary>
    Private Sub cmbClient_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbClient.SelectedIndexChanged
        For i As Integer = 0 To cmbClientNo.Items.Count - 1
            If cmbClientNo.Items(i)("ID") = cmbClient.SelectedItem("ID") Then
                RemoveHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
                cmbClientNo.SelectedIndex = i
                AddHandler cmbClientNo.SelectedIndexChanged, AddressOf cmbClientNo_SelectedIndexChanged
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                Exit For
            End If
        Next
        rw.Save("comedClientidx", cmbClient.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Mirror of the cmbClient handler. cmbClient's handler is detached during the sync, so
    ''' comedClientidx is not updated when the selection starts here.
    ''' </summary>
    Private Sub cmbClientNo_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbClientNo.SelectedIndexChanged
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
    ''' The new order type decides between customers and suppliers, so SetClientData rebinds the
    ''' partner combos before the count uses them.
    ''' </summary>
    Private Sub cmborderType_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmborderType.SelectedIndexChanged
        rw.Save("SelectedExportOrderType", cmborderType.SelectedIndex)
        SetClientData()
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    ''' <summary>
    ''' Each date change stores the value and re-runs GetOrderCount, which also rebinds
    ''' cmbAuftragsNr.
    ''' </summary>
    Private Sub dateFrom_ValueChanged(sender As Object, e As System.EventArgs) Handles dateFrom.ValueChanged
        rw.Save("ExportOrderTimeStart", dateFrom.Value)
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub dateTo_ValueChanged(sender As Object, e As System.EventArgs) Handles dateTo.ValueChanged
        rw.Save("ExportOrderTimeEnd", dateTo.Value)
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    ''' <summary>
    ''' After the same demo check as Load, it locks the input groups and shows frmMain's progress
    ''' bars. Orders are fetched, cleaned of nulls by FixTable and handed to OrderExport. The
    ''' outcome sets the date range for the next run or raises the shared er flag, and the controls
    ''' are unlocked afterwards.
    ''' </summary>
    Private Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & _
                "TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", , LogIcons.Info)
            End If
        End If

        ' Clearing old Tags here means the SaveLog inside OrderExport archives only this run's
        ' entries.
        ResetLog()
        grpStart.Enabled = False
        GroupBox1.Enabled = False
        grpOrders.Enabled = False
        grpArtikel.Enabled = False
        grpClients.Enabled = False

        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True

        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        ' barFiles advances once per FixTable call, and Maximum is set to 6.
        frmMain.barFiles.Maximum = 6

        ' Only the folder read under ExportDir is logged here; the export itself writes to the
        ' profile's ExportpathExportmodul.
        AddLog(rw.Read("ExportDir", GetFolderPath(SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\") & " wird verwendet", , LogIcons.Info)

        ' d is taken before the export. The queries format dateFrom as yyyy-MM-dd 00:00:00, so
        ' only the date part of d affects the next run.
        Dim d As DateTime = Now
        If OrderExport(FixTable(GetOrders()), selectedProfile.ExportpathExportmodul) Then
            AddLog("Aufträge wurden erfolgreich exportiert", , LogIcons.Success)
            ' These assignments fire the date handlers, which save the values and recount against
            ' the new range before the explicit saves below.
            dateFrom.Value = d
            dateTo.Value = Now.Date.AddYears(1)
            rw.Save("ExportOrderTimeEnd", dateTo.Value)
            rw.Save("ExportOrderTimeStart", dateFrom.Value)
            ' Called only to rebind cmbAuftragsNr for the new range; the returned count is not
            ' used.
            GetOrderCount()
        Else
            AddLog("Aufträge wurden nicht exportiert", , LogIcons.Error)
            ' tExport_Tick clears er before PerformClick and reads it afterwards to decide whether
            ' to move the start date.
            er = True
        End If

        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
        grpStart.Enabled = True
        GroupBox1.Enabled = True
        grpOrders.Enabled = True
        grpArtikel.Enabled = True
        grpClients.Enabled = True
    End Sub

    ''' <summary>
    ''' A Nothing table (GetOrders for an unsupported mode) returns False. Otherwise all rows go
    ''' into a single auftrag.xml, which is uploaded when the target is FTP. Each exported order
    ''' then gets bStatus_exportiert = 1, which removes it from later counts and queries. An empty
    ''' table only logs a message and returns True.
    ''' </summary>
    Private Function OrderExport(ByVal orders As DataTable, ByVal foldername As String) As Boolean
        Dim err As Boolean = False

        Dim ftp As String = ""
        Dim ofile As String = ""
        If orders Is Nothing Then Return False
        'Wenn der Exportordner FTP ist zwischenspeichern und tmp nehmen
        If foldername.Contains("ftp://") Then
            ftp = foldername
            foldername = GetFolderPath(SpecialFolder.ApplicationData) & _
            "\TormeLio\" & Application.ProductName & "\" & "tmp"
            AddLog("temporäres Verzeichnis: " & foldername, , LogIcons.Info)
        End If
        If orders.Rows.Count > 0 Then
            ofile = "auftrag.xml"
            ' cs.Close runs only after a successful write; a failed write returns False before any
            ' order is marked.
            If cs.WriteOrders(orders, foldername & "\" & ofile) Then
                cs.Close()
            Else
                AddLog("Fehler beim Export der Daten", , LogIcons.Error)
                Return False
            End If
            If Not String.IsNullOrEmpty(ftp) Then
                Try
                    Dim file As New FTP
                    file.connectionString = ftp
                    file.Open()
                    ' An auftrag.xml still on the server blocks the upload and returns False with
                    ' the orders unmarked, so they are picked up again next time.
                    If file.GetFileList.Contains(ofile) Then
                        AddLog("auf dem Server befindet sich noch eine einzulesende Datei, neue Aufträge können noch nicht exportiert werden", , LogIcons.Error)
                        file.CloseConnection()
                        Return False
                    Else
                        AddLog(foldername & "\" & ofile & " wird übertragen...", , LogIcons.Info)
                        file.Upload_Local(foldername & "\" & ofile, ofile)
                        file.CloseConnection()
                        ' SaveLog moves the uploaded local file into the timestamped archive
                        ' folder together with the log.
                        SaveLog("export.log", foldername & "\" & ofile)
                        AddLog(foldername & "\" & ofile & " erfolgreich übertragen und in Ablage verschoben", , LogIcons.Success)
                    End If
                    ' In the customer branch each row is one order position, so an order with
                    ' three positions runs the same update three times.
                    For Each order As DataRow In orders.Rows
                        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_exportiert = 1 WHERE AuftragsNr = '" & order("AuftragsNr") & "' AND AuftragsKennung = '" & order("AuftragsKennung") & "'")
                    Next
                Catch ex As Exception
                    AddLog(ex.Message, , LogIcons.Error)
                    AddLog("Datei " & foldername & "\" & ofile & " konnte nicht auf den ftp Server geladen werden", , LogIcons.Error)
                    Return False
                End Try
            Else
                ' For a local folder no SaveLog runs, so the file stays where it was written and
                ' no log file is created.
                For Each order As DataRow In orders.Rows
                    lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_exportiert = 1 WHERE AuftragsNr = '" & order("AuftragsNr") & "' AND AuftragsKennung = '" & order("AuftragsKennung") & "'")
                Next
            End If
        Else
            AddLog("keine Aufträge zum Exportieren vorhanden", , LogIcons.Info)
        End If

        Return True
    End Function

    Private Function GetOrderCount() As Integer  'DO NOT TOUCH, THIS WORKS AS DESIGNED......DO NOT TOUCH
        Dim sql As String
        ' For a customer order type the count uses KundenNr equality, and the number list shows
        ' only when at least one order exists. Every other type is treated as supplier, matched
        ' with LIKE, and extra filters are added for special codes 1029, 1030 and 1056.
        Select Case cmborderType.SelectedItem("Kennung")
            Case "(0)", "(1)", "(2)", "(3)", "(8)", "(0,1,2,3,8)"
                sql = "SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_exportiert = 0 AND AuftragsKennung IN " & _
                cmborderType.SelectedItem("Kennung") & _
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND Datum_erfassung <= '" & _
                dateTo.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND KundenNr = '" & cmbClient.SelectedItem("KundenNr") & "'"

                Dim count As Integer = lc.GetValue(sql)

                sql = "SELECT AuftragsNr FROM FK_Auftrag WHERE bStatus_exportiert = 0 AND AuftragsKennung IN " & _
                cmborderType.SelectedItem("Kennung") & _
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND Datum_erfassung <= '" & _
                dateTo.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND KundenNr = '" & cmbClient.SelectedItem("KundenNr") & "'"
                sql &= " ORDER BY AuftragsNr"
                Dim orders As DataTable = lc.GetTable(sql)

                ' With two or more orders, a separator and "alle Aufträge" are appended and the
                ' last row selected, so the default exports all; GetOrders treats that text as no
                ' order-number filter. A single order is selected directly.
                If count > 1 Then
                    orders.Rows.Add(New Object() {"---------------------------------------------------------------------------------------------------------------------------------------------------------------"})
                    orders.Rows.Add(New Object() {"alle Aufträge"})
                End If
                ' In this branch a zero count leaves cmbAuftragsNr bound to its previous list.
                If count > 0 Then
                    cmbAuftragsNr.DataSource = orders
                    cmbAuftragsNr.DisplayMember = "AuftragsNr"
                    cmbAuftragsNr.SelectedIndex = orders.Rows.Count - 1
                End If

                Return count
            Case Else 'Lieferanten
                clbAuftrag.Visible = False
                cmbAuftragsNr.Visible = True

                sql = "SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_exportiert = 0 AND AuftragsKennung IN " & _
                cmborderType.SelectedItem("Kennung") & _
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND Datum_erfassung <= '" & _
                dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & _
                "' AND LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                ' The special-code filters are appended identically to the count and the list
                ' query so both describe the same orders.
                If selectedProfile.SpecialCode.Contains("1029") Then
                    sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    ' With 1030 only orders whose szUserdefined1 equals the profile's
                    ' TimerExportKennungFF are included.
                    sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    sql = sql.Replace("System_created", "System_updated")
                End If
                If selectedProfile.SpecialCode.Contains("1056") Then
                    ' With 1056 the orders are limited to the numbers GetAuftragsNrs1056 returns.
                    sql = sql & " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
                Dim count As Integer = lc.GetValue(sql)

                sql = "SELECT AuftragsNr FROM FK_Auftrag WHERE bStatus_exportiert = 0 AND AuftragsKennung IN " & _
                cmborderType.SelectedItem("Kennung") & _
                " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                "' AND Datum_erfassung <= '" & _
                dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & _
                "' AND LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                If selectedProfile.SpecialCode.Contains("1029") Then
                    sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                End If
                If selectedProfile.SpecialCode.Contains("1030") Then
                    sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                    sql = sql.Replace("System_created", "System_updated")
                End If
                If selectedProfile.SpecialCode.Contains("1056") Then
                    sql = sql & " AND AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                End If
                sql &= " ORDER BY AuftragsNr"
                Dim orders As DataTable = lc.GetTable(sql)
                If count > 1 Then
                    orders.Rows.Add(New Object() {"---------------------------------------------------------------------------------------------------------------------------------------------------------------"})
                    orders.Rows.Add(New Object() {"alle Aufträge"})
                End If
                cmbAuftragsNr.DataSource = orders
                cmbAuftragsNr.DisplayMember = "AuftragsNr"
                cmbAuftragsNr.SelectedIndex = orders.Rows.Count - 1
                Return count
        End Select
    End Function

    ''' <summary>
    ''' Groups the positions of orders in the date range for the selected partner by order number
    ''' and keeps orders with exactly one position. The result is a quoted comma list for an IN
    ''' clause, e.g. order 100 with one position and 101 with three give '100'. When none qualify,
    ''' '' keeps IN ('') valid SQL while matching no order.
    ''' </summary>
    Private Function GetAuftragsNrs1056() As String
        Dim res As String = String.Empty
        Dim partner As String
        Select Case cmborderType.SelectedItem("Kennung")
            Case "(0)", "(1)", "(2)", "(3)", "(8)", "(0,1,2,3,8)"
                ' The fragment starts by closing the preceding date literal and leaves its own
                ' value open; the "' GROUP BY" below closes it.
                partner = "' AND a.KundenNr = '" & cmbClient.SelectedItem("KundenNr")
            Case Else
                partner = "' AND a.LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr")
        End Select
        Dim sql As String = "SELECT p.AuftragsNr, COUNT(p.AuftragsNr) AS Anzahl " & _
             "FROM FK_Auftragpos p, FK_Auftrag a " & _
             "WHERE a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND a.Datum_erfassung >= '" & _
             dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & _
             dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & partner & _
             "' GROUP BY p.AuftragsNr"
        Dim t As DataTable = lc.GetTable(sql)
        For Each r As DataRow In t.Rows
            If r("Anzahl") = 1 Then
                If Not String.IsNullOrEmpty(res) Then res &= ","
                res &= "'" & r("AuftragsNr") & "'"
            End If
        Next
        If String.IsNullOrEmpty(res) Then res = "''"
        Return res
    End Function

    ''' <summary>
    ''' Returns the SQL tail placed after a.AuftragsNr. With special code 1030 that is an IN list of
    ''' the items checked in clbAuftrag, or IN ('') when none are checked; otherwise it is = 'src'.
    ''' E.g. checked 7 and 9 give IN ('7','9'). The result is never an empty string.
    ''' </summary>
    Private Function GetAuftragsNrListFomCLB(src As String) As String
        Dim res As String = String.Empty
        If selectedProfile.SpecialCode.Contains("1030") Then
            For Each s In clbAuftrag.CheckedItems
                If Not String.IsNullOrEmpty(res) Then res &= ","
                res &= "'" & s & "'"
            Next
            If String.IsNullOrEmpty(res) Then res = "''"
            res = "IN (" & res & ")"
        Else
            res = "= '" & src & "'"
        End If
        Return res
    End Function

    ''' <summary>
    ''' Only the mode where OrderItemAbstand is 0 is handled; any other value logs that the export
    ''' type isn't supported and returns Nothing, which OrderExport turns into False. The customer
    ''' branch joins positions to headers, so each row is one position. The supplier branch returns
    ''' header rows only.
    ''' </summary>
    Private Function GetOrders() As DataTable
        Dim sql As String
        If selectedProfile.OrderItemAbstand = 0 Then
            Select Case cmborderType.SelectedItem("Kennung")
                Case "(0)", "(1)", "(2)", "(3)", "(8)", "(0,1,2,3,8)"
                    sql = "SELECT * FROM FK_Auftrag a, FK_AuftragPos ap WHERE a.bStatus_exportiert = 0 AND a.AuftragsKennung = ap.AuftragsKennung AND a.AuftragsNr = ap.AuftragsNr AND a.AuftragsKennung IN " & _
                    cmborderType.SelectedItem("Kennung") & _
                    " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                    "' AND a.Datum_erfassung <= '" & _
                    dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & _
                    "' AND a.KundenNr = '" & cmbClient.SelectedItem("KundenNr") & "'"
                    ' When a single order is chosen, its number filter is added here; with 1030
                    ' the filter from GetAuftragsNrListFomCLB is appended again below.
                    If cmbAuftragsNr.Text <> "alle Aufträge" Then sql &= " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                    If selectedProfile.SpecialCode.Contains("1029") Then
                        sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                    End If
                    If selectedProfile.SpecialCode.Contains("1030") Then
                        sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                        sql = sql.Replace("System_created", "System_updated")
                        If Not String.IsNullOrEmpty(GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)) Then sql = sql & " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                    End If
                    If selectedProfile.SpecialCode.Contains("1056") Then
                        sql = sql & " AND a.AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                    End If
                    Return lc.GetTable(sql)
                Case Else 'Lieferanten
                    sql = "SELECT * FROM FK_Auftrag a WHERE a.bStatus_exportiert = 0 AND a.AuftragsKennung IN " & _
                    cmborderType.SelectedItem("Kennung") & _
                    " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & _
                    "' AND a.Datum_erfassung <= '" & _
                    dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & _
                    "' AND a.LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                    ' The supplier branch filters on the combo text directly;
                    ' GetAuftragsNrListFomCLB is used only when special code 1030 applies.
                    If cmbAuftragsNr.Text <> "alle Aufträge" Then sql = sql & " AND a.AuftragsNr = '" & cmbAuftragsNr.Text & "'"
                    If selectedProfile.SpecialCode.Contains("1029") Then
                        sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                    End If
                    If selectedProfile.SpecialCode.Contains("1030") Then
                        sql = sql & " AND isnull(szUserdefined1,'',szUserdefined1) = '" & selectedProfile.TimerExportKennungFF & "'"
                        If Not String.IsNullOrEmpty(GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)) Then sql = sql & " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                    End If
                    If selectedProfile.SpecialCode.Contains("1056") Then
                        sql = sql & " AND a.AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                    End If
                    Return lc.GetTable(sql)
            End Select
        End If

        AddLog("Diese Exportart wird momentan nicht unterstützt", , LogIcons.Error)
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts articles whose group is in lstWarengrp.Tag, which must hold at least one quoted group
    ''' number; internetOnly additionally requires the web-shop flag and matching web-article and
    ''' web-tax rows.
    ''' </summary>
    Private Function GetItemCount(Optional internetOnly As Boolean = True) As Integer
        If internetOnly Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st WHERE a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
    End Function

    Private Function GetClientCount() As Integer
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
    End Function

    ''' <summary>
    ''' Unlike GetOrders, this uses the pickers' full timestamps and orders the rows by
    ''' System_created.
    ''' </summary>
    Private Function GetOrder() As DataTable
        Dim sql As String = "SELECT * FROM FK_Auftrag a, FK_AuftragPos b WHERE a.bStatus_exportiert = 0 AND a.AuftragsKennung IN " & _
        cmborderType.SelectedItem("Kennung") & _
        " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & _
        "' AND a.Datum_erfassung <= '" & _
        dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & _
        "' AND a.KundenNr = '" & cmbClient.SelectedItem("KundenNr") & _
        "' AND a.AuftragsNr = b.AuftragsNr AND a.AuftragsKennung = b.AuftragsKennung"
        If cmbAuftragsNr.Text <> "alle Aufträge" Then
            sql &= " AND a.AuftragsNr = '" & cmbAuftragsNr.Text & "'  ORDER BY System_created"
        Else
            sql &= "  ORDER BY System_created"
        End If

        Return lc.GetTable(sql)
    End Function

    ''' <summary>
    ''' The non-internet branch renames group columns to ID, NameDt and Parent-ID, quoting the
    ''' hyphenated alias with backticks.
    ''' </summary>
    Private Function GetProduktgruppen(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            Return lc.GetTable("SELECT * FROM FK_Produktgruppe")
        Else
            Return lc.GetTable("SELECT WarengrpNr AS ID, Bezeichnung AS NameDt, Parent AS `Parent-ID` FROM FK_Warengruppe")
        End If
    End Function

    ''' <summary>
    ''' Takes quantity row 1 of the profile's export price group; the group number is appended
    ''' unquoted.
    ''' </summary>
    Private Function GetVK() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = " & selectedProfile.PreisgruppeExport)
    End Function

    Private Function GetEK() As DataTable
        Return lc.GetTable("SELECT * FROM FK_ArtikelBezugsQ WHERE LieferPrio = 1")
    End Function

    Private Function GetFK_ArtikelBezugsQ() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Lieferant l, FK_ArtikelBezugsQ b WHERE l.LieferantenNr = b.LieferantenNr AND b.LieferPrio = 1")
    End Function

    Private Function GetFK_Warengruppe() As DataTable
        ' The subquery takes the latest datGueltigAb over all group tax mappings, so only tax rows
        ' valid from that single date join.
        Return lc.GetTable("SELECT * FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer AND s.datGueltigAb = (SELECT MAX(s.datGueltigAb) FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer)")
    End Function

    Private Function GetFK_Lieferant() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Lieferant")
    End Function

    Private Function GetBarcoce() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Barcode")
    End Function

    Private Function GetFK_Artikel(ByVal internetOnly As Boolean) As DataTable
        Dim t As DataTable
        If internetOnly Then
            t = lc.GetTable("SELECT * FROM FK_Artikel WHERE " & _
                                " WarengrpNr IN (" & lstWarengrp.Tag & ") " & _
                                "AND bStatus_WebShop = 1 ORDER BY ArtikelNr")
        Else
            t = lc.GetTable("SELECT * FROM FK_Artikel WHERE " & _
                                "WarengrpNr IN (" & lstWarengrp.Tag & ") " & _
                                "ORDER BY ArtikelNr")
        End If
        Return t
    End Function

    Private Function GetItems(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            Return lc.GetTable("SELECT * FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st, FK_Artikel_Produktgruppe ap WHERE ap.ArtikelID = b.ArtikelID AND a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            ' Unlike GetFK_Warengruppe, the correlated subquery picks the latest validity date per
            ' account, and Steuersatz comes from the linked tax key's percentage.
            Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, a.Beschreibung AS DescriptDt, a.Einheit, a.WarengrpNr AS `Produktgruppe-ID`, a.szHauptbarcode, ss.dftProzent AS Steuersatz FROM FK_Artikel a, FK_Warengruppe wgrp, BH_STEUERAUTOMATIK sa, BH_STEUERSCHLUESSEL ss WHERE a.WarengrpNr = wgrp.WarengrpNr AND wgrp.Kontierung_inland = sa.lKonto AND sa.datGueltigAb = (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK WHERE lKonto = sa.lKonto) AND sa.lSteuer = ss.lNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
    End Function

    Private Function GetVertreter() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Vertreter")
    End Function

    Private Function GetClients() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Kunde")
    End Function

    Private Function GetZahlungsbedingungen() As DataTable
        ' FixTable replaces nulls with type defaults before the table is returned.
        Return FixTable(lc.GetTable("SELECT * FROM FK_Zahlungsbed"))
    End Function

    Private Function GetPricelist(ByVal internetOnly As Boolean) As DataTable
        Dim t As DataTable
        If internetOnly Then
            ' Prices are divided by the article's Vk_Preisfaktor, e.g. 12.00 with factor 10 gives
            ' 1.20, and only positive prices are returned.
            t = lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a, FK_Artikel_WEB aw WHERE aw.ArtikelNr = a.ArtikelNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr AND a.bStatus_WebShop = 1")
        Else
            t = lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a WHERE m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
        Return t
    End Function

    Private Function GetPriceTypeDesc() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Preisgruppe")
    End Function

    ''' <summary>
    ''' Replaces DBNull values in place through FixRow and returns the same table, advancing
    ''' barLines once per row and barFiles once per table. Progress-bar exceptions, such as
    ''' exceeding Maximum, are swallowed so they cannot stop the cleanup.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        If dt Is Nothing Then Return Nothing
        With frmMain
            .barLines.Maximum = dt.Rows.Count
            .barLines.Value = 0
            For Each row As DataRow In dt.Rows
                Try
                    .barLines.Value += 1
                Catch ex As Exception
                End Try

                row = FixRow(row)
            Next
            Try
                .barFiles.Value += 1
            Catch ex As Exception
            End Try
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Fills each null column by its type name with "System." removed (e.g. System.Int32 becomes
    ''' Int32): DateTime gets the fixed date literal, numeric types get 0, Boolean gets 0 (stored as
    ''' False), and every other type gets an empty string.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(i)) Then
                Dim t As String = row.Table.Columns(i).DataType.ToString
                t = t.Replace("System.", "")
                Select Case t
                    Case "DateTime"
                        row(i) = #1/1/1970#
                    Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row(i) = 0
                    Case Else
                        row(i) = ""
                End Select
            End If
        Next
        Return row
    End Function

    ''' <summary>
    ''' Re-runs the export-type handler to log a fresh count and saves the checkbox state under
    ''' internetitemsonly.
    ''' </summary>
    Private Sub chkExpNurInternetartikel_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkExpNurInternetartikel.CheckedChanged
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
        rw.Save("internetitemsonly", chkExpNurInternetartikel.Checked)
    End Sub

    ''' <summary>
    ''' Rebuilds Tag from the current selection including all descendants; with nothing selected Tag
    ''' stays empty.
    ''' </summary>
    Private Sub lstWarengrp_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles lstWarengrp.SelectedIndexChanged
        lstWarengrp.Tag = ""
        For Each item In lstWarengrp.SelectedItems
            If Not String.IsNullOrEmpty(lstWarengrp.Tag) Then lstWarengrp.Tag &= ","
            lstWarengrp.Tag &= GetSubGroup(item.Item("WarengrpNr").ToString)
        Next
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Adding 86399 seconds and formatting to midnight sets dateTo to the next day's start. E.g. at
    ''' 10:00 it becomes 00:00 of tomorrow, and that assignment fires dateTo_ValueChanged, which
    ''' saves and recounts.
    ''' </summary>
    Private Sub tExport_Tick(sender As System.Object, e As System.EventArgs) Handles tExport.Tick
        Dim zeit As Date = Now
        dateTo.Value = zeit.AddSeconds(86399).ToString("yyyy-MM-dd 00:00:00.000")
        dateTo.Refresh()
        Dim cnt As Integer = GetOrderCount()
        ' The export runs only when orders are found. er is cleared first so that only a failure
        ' inside btnExport_Click keeps the start date from moving.
        If cnt > 0 Then
            er = False
            AddLog("automatischer Export wird ausgeführt, " & cnt & " Aufträge erkannt", , LogIcons.Info)
            btnExport.PerformClick()
            If er = False Then
                ' On success this overrides the start date set by btnExport_Click with midnight of
                ' the tick's day, firing dateFrom_ValueChanged again.
                dateFrom.Value = zeit.ToString("yyyy-MM-dd 00:00:00.000")
                dateFrom.Refresh()
            End If
        End If
    End Sub
End Class
