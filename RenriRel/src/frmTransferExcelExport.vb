' Exports master data (clients, articles, Lohnleistungen) and orders from the database into copies
' of a chosen Excel template, and keeps a word-wrapped log in lstLog. Filter controls such as
' order type, client, date range and the checkboxes save each change through rw. They also log
' fresh counts via GetOrderCount and the other count queries, and GetOrderCount also rebinds
' cmbOrderNumber. On export, btnExport_Click checks the demo licence and then runs either
' AuftragsExportExcel1 or, for profiles whose special code contains "1063",
' AuftragsExportExcel1063. Each copies the template, opens it through the shared ex object, writes
' rows and saves. SetImportTypes must run before LoadUserSets, because LoadUserSets selects items
' in combo boxes that SetImportTypes fills.
Imports System.IO
Public Class frmTransferExcelExport

#Region "Deklarationen"
    ''' <summary>
    ''' Inside this class the name Type resolves to the nested enum below, not System.Type, so this
    ''' field holds an export-type enum value; cmbExportType_SelectedIndexChanged stores the
    ''' selected row's Kennung column in it.
    ''' </summary>
    Dim oType As Type
    ''' <summary>
    ''' Values 0 to 3 double as image indexes for lstLog items and as indexes into the status array
    ''' in SaveLog; NoIcon (-1) makes AddLog leave ImageIndex unset.
    ''' </summary>
    Public Enum LogIcons
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum
    ''' <summary>
    ''' Values match the AuftragsKennung numbers used in the queries and in the cmborderType lists;
    ''' the member names become file-name prefixes in AuftragsExportExcel1, e.g. Kennung 1 and order
    ''' "1005" give "AB1005".
    ''' </summary>
    Public Enum Kennung As Integer
        AG = 0
        AB = 1
        LS = 2
        RG = 3
        IA = 8
    End Enum
    ''' <summary>
    ''' Compared directly against cmbExportType.SelectedIndex in cmbExportType_SelectedIndexChanged,
    ''' so the enum values stand for list positions, not for the Kennung column of the bound table.
    ''' </summary>
    Public Enum Type As Integer
        Orderexport = 0
        Artikelexport = 1
        Kundenexport = 2
    End Enum
#End Region

    ''' <summary>
    ''' One Excel instance is shared by every export. WithEvents routes its Message and ProgressBar
    ''' events to the handlers below, and each export file is opened, saved and closed on this same
    ''' object.
    ''' </summary>
    Private WithEvents ex As New Excel

    Private Sub frmTransfer_FormClosed(sender As Object, e As System.EventArgs) Handles Me.FormClosed
        ' Releases the Excel application held by ex when the form goes away; the per-file Close
        ' calls in the export functions only close workbooks.
        ex.CloseApp()
    End Sub

    Private Sub frmTransfer_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' A demo licence is limited by the stored counter "lf". Once that counter reaches
        ' UseCounter, the licence file is deleted and loading stops before SetImportTypes, so the
        ' combo boxes stay empty.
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
        If lic.License.UseLimit > 0 Then
            ' Remaining file licences are UseLimit minus rw.GetUserCount, e.g. 50 - 12 gives "noch
            ' 38".
            AddLog("Sie haben noch " & lic.License.UseLimit - rw.GetUserCount & " Dateilizenzen frei", "", LogIcons.Info)
        End If
        ' SetImportTypes fills the combo boxes with their handlers detached; LoadUserSets then
        ' applies profile-specific selections to those filled lists.
        SetImportTypes()
        LoadUserSets()
        ' Assigning a value Checked already holds raises no CheckedChanged, so the panels and
        ' counts are refreshed explicitly.
        chkExpNurInternetartikel.Checked = CBool(rw.Read("internetitemsonly", False, ""))
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub Excel_Message(message As String, zeile As String, icon As LogIcons) Handles ex.Message
        AddLog(message, zeile, icon)
    End Sub

    Private Sub Excel_ProgressBar(max As Integer, inc As Integer) Handles ex.ProgressBar
        ' A zero max leaves the current Maximum alone, so the event can signal a step without
        ' resetting the range; e.g. (120, 0) sets the range to 120 and resets Value, then (0, 1)
        ' adds one step.
        If max > 0 Then
            frmMain.barLines.Maximum = max
        End If
        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If

    End Sub

    ''' <summary>
    ''' Splits msg at spaces and packs words into rows of at most about 70 characters, adding one
    ''' ListView row per chunk with the icon, the text and either the given row text or the current
    ''' time.
    ''' </summary>
    Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        Dim words As String() = Split(msg, " ")
        Dim tmpstring As String = ""
        Dim lvitem As ListViewItem
        For Each word As String In words
            ' Each word is stored with a trailing space, so a chunk can exceed 70 by that space.
            ' If the first word alone is longer than 70, an empty row is flushed first, and that
            ' row gets no icon because tmpstring is still "".
            If tmpstring.Length + word.Length > 70 Then
                lvitem = lstLog.Items.Add("")
                If tmpstring <> "" And icon > LogIcons.NoIcon Then lvitem.ImageIndex = icon
                lvitem.SubItems.Add(tmpstring)
                If row = "" Then
                    lvitem.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    lvitem.SubItems.Add(row)
                End If
                ' Only rows flushed inside this loop get a timestamp Tag, and only when the word
                ' that caused the wrap is not made of dashes alone; SaveLog writes only tagged
                ' rows.
                If word.Replace("-", "") <> "" Then
                    lvitem.Tag = Now
                End If
                lstLog.TopItem = lvitem
                tmpstring = word & " "
            Else
                tmpstring += word & " "
            End If
        Next
        ' The last chunk is always added, even when msg is empty, so every call adds at least one
        ' row.
        lvitem = lstLog.Items.Add("")
        If tmpstring <> "" And icon > LogIcons.NoIcon Then lvitem.ImageIndex = icon
        lvitem.SubItems.Add(tmpstring)
        If row = "" Then
            lvitem.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            lvitem.SubItems.Add(row)
        End If
        If lstLog.Items.Count > 0 Then lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        ' Forces a repaint so log rows appear while long exports keep the UI thread busy.
        Me.Update()
    End Sub

    ''' <summary>
    ''' Clearing every Tag makes a later SaveLog skip all rows logged so far.
    ''' </summary>
    Sub ResetLog()
        For Each item As ListViewItem In lstLog.Items
            item.Tag = Nothing
        Next
    End Sub

    Sub SaveLog(ByVal fileName As String)
        Dim sw As New StreamWriter(fileName)
        ' Indexed by ImageIndex, so the order must follow LogIcons: 0 Success, 1 Exclamation, 2
        ' Error, 3 Info.
        Dim status() As String = {"Erfolgreich", "Warnung", "Error", "Information"}
        sw.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        sw.WriteLine(Space(100).Replace(" ", "-"))

        ' Writes only rows that still carry a timestamp Tag, then clears that Tag, so saving twice
        ' writes each entry only once.
        For Each Item As ListViewItem In lstLog.Items
            If Not Item.Tag Is Nothing Then
                sw.WriteLine()
                If Item.ImageIndex >= 0 Then
                    sw.WriteLine(CDate(Item.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & status(Item.ImageIndex) & "]")
                    sw.WriteLine(Item.SubItems(1).Text)
                    sw.WriteLine("Zeile: " & Item.SubItems(2).Text)
                Else
                    sw.WriteLine(CDate(Item.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    sw.WriteLine(Item.SubItems(1).Text)
                    sw.WriteLine("Zeile: " & Item.SubItems(2).Text)
                End If
                Item.Tag = Nothing
            End If
        Next
        sw.Close()
    End Sub

#Region "Init- und Steuerfunktionen"

    Sub SetImportTypes()
        ' Handlers are detached while the lists and checkboxes are filled from saved settings, so
        ' those assignments neither write settings back nor run the database count queries for
        ' each intermediate value.
        RemoveHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        RemoveHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        RemoveHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        RemoveHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        RemoveHandler chkExpNurInternetartikel.CheckedChanged, AddressOf chkExpNurInternetartikel_CheckedChanged
        RemoveHandler chkInternetonlyTyp1.CheckedChanged, AddressOf chkInternetonlyTyp1_CheckedChanged
        RemoveHandler chkClientExportAktivOnly.CheckedChanged, AddressOf chkClientExportAktivOnly_CheckedChanged
        RemoveHandler chkClientExportAktivOnly2.CheckedChanged, AddressOf chkClientExportAktivOnly2_CheckedChanged

        Dim dt As DataTable = New DataTable
        dt.Columns.Add("Kennung")
        dt.Columns.Add("Bezeichnung")
        ' Characters at positions 21 and 22 of the licence code decide which export types are
        ' offered: "AA" gives all three, an "A" at 21 only master data, and an "A" at 22 only
        ' order export. The Kennung column is stored here, but the export code reads the list
        ' position.
        If lic.License.Code.Substring(21, 2) = "AA" Then
            dt.Rows.Add(0, "Stammdatenexport")
            dt.Rows.Add(2, "Auftragsexport")
            dt.Rows.Add(1, "Auftrags & Stammdatenexport")
        ElseIf lic.License.Code.Substring(21, 1) = "A" Then
            dt.Rows.Add(0, "Stammdatenexport")
        ElseIf lic.License.Code.Substring(22, 1) = "A" Then
            dt.Rows.Add(2, "Auftragsexport")
        End If
        cmbExportType.DataSource = dt
        cmbExportType.DisplayMember = "Bezeichnung"

        dt = New DataTable
        dt.Columns.Add("Kennung")
        dt.Columns.Add("Bezeichnung")
        ' Each Kennung here is a ready-made parenthesised list that the queries append directly
        ' after "AuftragsKennung IN".
        dt.Rows.Add("(0,1,2,3,8)", "alle Auftragsarten")
        dt.Rows.Add("(0)", "Angebot")
        dt.Rows.Add("(1)", "Auftragsbestätigung")
        dt.Rows.Add("(2)", "Lieferschein")
        dt.Rows.Add("(3)", "Rechnung")
        dt.Rows.Add("(8)", "Internetauftrag")
        cmborderType.DataSource = dt
        cmborderType.DisplayMember = "Bezeichnung"
        Try
            ' A saved index outside the list throws, and the empty Catch then keeps the default
            ' selection.
            cmborderType.SelectedIndex = CInt(rw.Read("SelectedExportOrderType", "0", ""))
        Catch ex As Exception

        End Try

        dt = lc.GetTable("SELECT KundenNr, Matchcode FROM FK_Kunde ORDER BY Matchcode")
        ' Two rows are appended after the clients: a dashed separator with an empty KundenNr and
        ' "%" for all clients. Selecting the last row makes the LIKE filters match every client
        ' number, while the separator's empty value matches only an empty KundenNr.
        dt.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------")
        dt.Rows.Add("%", "alle Kunden")
        cmbClient.DataSource = dt
        cmbClient.DisplayMember = "Matchcode"
        cmbClient.SelectedIndex = dt.Rows.Count - 1

        dateFrom.Value = CDate(rw.Read("ExportOrderTimeStart", Now, ""))
        dateTo.Value = CDate(rw.Read("ExportOrderTimeEnd", Now, ""))
        ' Profiles whose special code contains "1021" swap the filter checkboxes for the option to
        ' open the exported file.
        If selectedProfile.SpecialCode.Contains("1021") Then
            chkInternetonlyTyp1.Visible = False
            chkClientExportAktivOnly.Visible = False
            chkLLExportAktivOnly.Visible = False
            chkExOpenfile.Visible = True
        Else
            chkInternetonlyTyp1.Visible = True
            chkClientExportAktivOnly.Visible = True
            chkLLExportAktivOnly.Visible = True
            chkExOpenfile.Visible = False
        End If

        chkExOpenfile.Checked = CBool(rw.Read("ExOpenfile", False, ""))
        chkInternetonlyTyp1.Checked = CBool(rw.Read("internetitemsonly", False, ""))
        chkExpNurInternetartikel.Checked = CBool(rw.Read("internetitemsonly", False, ""))
        chkClientExportAktivOnly.Checked = CBool(rw.Read("activeclientsonly", False, ""))
        chkClientExportAktivOnly2.Checked = CBool(rw.Read("activeclientsonly", False, ""))
        chkLLExportAktivOnly.Checked = CBool(rw.Read("activeLLonly", False, ""))
        chkLLExportAktivOnly2.Checked = CBool(rw.Read("activeLLonly", False, ""))

        ' Handlers are reattached before the saved export type is applied, so that assignment runs
        ' cmbExportType_SelectedIndexChanged when it changes the index and updates the panels and
        ' the log.
        AddHandler chkClientExportAktivOnly.CheckedChanged, AddressOf chkClientExportAktivOnly_CheckedChanged
        AddHandler chkClientExportAktivOnly2.CheckedChanged, AddressOf chkClientExportAktivOnly2_CheckedChanged
        AddHandler chkExpNurInternetartikel.CheckedChanged, AddressOf chkExpNurInternetartikel_CheckedChanged
        AddHandler chkInternetonlyTyp1.CheckedChanged, AddressOf chkInternetonlyTyp1_CheckedChanged
        AddHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        AddHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        AddHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged

        Try
            cmbExportType.SelectedIndex = CInt(rw.Read("SelectedExportType", "0", ""))
        Catch
        End Try

    End Sub

    Private Sub btnExportDirBox_Click(sender As System.Object, e As System.EventArgs) Handles btnExportDirBox.Click
        If FolderBrowserDialog.ShowDialog = Windows.Forms.DialogResult.OK Then txtExportDir.Text = FolderBrowserDialog.SelectedPath
    End Sub

    Private Sub btnExcelVorlageBox_Click(sender As System.Object, e As System.EventArgs) Handles btnExcelVorlageBox.Click
        If OpenFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtExcelVorlage.Text = OpenFileDialog.FileName
        End If
    End Sub

    Private Sub txtExcelVorlage_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtExcelVorlage.TextChanged
        rw.Save("ExcelVorlage", txtExcelVorlage.Text, "")
    End Sub

    Private Sub txtExportDir_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtExportDir.TextChanged
        rw.Save("ExportDir", txtExportDir.Text, "")
    End Sub

    Private Sub cmbClient_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbClient.SelectedIndexChanged
        ' The client filter feeds GetOrderCount, which rebinds cmbOrderNumber and resets it to
        ' "alle Aufträge" as well as returning the count.
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub cmborderType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmborderType.SelectedIndexChanged
        rw.Save("SelectedExportOrderType", cmborderType.SelectedIndex, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub dateFrom_ValueChanged(sender As System.Object, e As System.EventArgs) Handles dateFrom.ValueChanged
        rw.Save("ExportOrderTimeStart", dateFrom.Value, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub dateTo_ValueChanged(sender As System.Object, e As System.EventArgs) Handles dateTo.ValueChanged
        rw.Save("ExportOrderTimeEnd", dateTo.Value, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        ' Same demo check as in frmTransfer_Load, repeated here so an expired demo cannot export
        ' from a form that is already open.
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
        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        AddLog(txtExportDir.Text & " wird verwendet", "", LogIcons.Info)

        ' The special code of the selected profile picks the export routine; the 1063 routine logs
        ' its own success message, so only failure is logged here.
        If selectedProfile.SpecialCode.Contains("1063") Then
            If AuftragsExportExcel1063() = False Then
                AddLog("Daten wurden nicht exportiert", "", LogIcons.Error)
            End If
        Else
            If AuftragsExportExcel1() Then
                AddLog("Daten wurden erfolgreich exportiert", "", LogIcons.Info)
            Else
                AddLog("Daten wurden nicht exportiert", "", LogIcons.Error)
            End If
        End If

        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
    End Sub

#End Region

    ''' <summary>
    ''' Dispatches on cmbExportType.SelectedIndex. Index 0 writes clients, articles and
    ''' Lohnleistungen into one Stammdaten file. Index 1 writes one file per order. Index 2 writes
    ''' one file per order and also adds the master data to each. Returns False if the template is
    ''' missing or a copied file cannot be opened.
    ''' </summary>
    Private Function AuftragsExportExcel1() As Boolean
        Dim ar As DataRow()
        Dim Extension As String

        ' The file extension follows the template: only a name ending in "xlsx" keeps ".xlsx", and
        ' anything else, e.g. "vorlage.xlsm", produces ".xls".
        If txtExcelVorlage.Text.EndsWith("xlsx") Then
            Extension = ".xlsx"
        Else
            Extension = ".xls"
        End If

        If File.Exists(txtExcelVorlage.Text) Then
            Select Case cmbExportType.SelectedIndex
                Case 0
                    Try
                        ' FileCopy overwrites an existing Stammdaten file; it fails mainly when
                        ' that file is still open in Excel, which the log text asks the user to
                        ' close.
                        FileCopy(txtExcelVorlage.Text, txtExportDir.Text & "\Stammdaten" & Extension)
                    Catch ex As Exception
                        AddLog(txtExportDir.Text & "\Stammdaten" & Extension & " kann nicht erstellt werden, Datei erst schließen", "", LogIcons.Error)
                        Exit Select
                    End Try
                    If ex.Open(txtExportDir.Text & "\Stammdaten" & Extension, False, "") Then
                        AddLog("Excelvorlage geöffnet", , LogIcons.Success)
                        AddLog("Kunden werden exportiert", , LogIcons.Info)
                        ' The filters come from the saved settings rather than from the
                        ' checkboxes, and each checkbox handler has already written its setting.
                        ex.ExportClients(GetClients(CBool(rw.Read("activeclientsonly", False, ""))), 4)
                        AddLog("Kunden exportiert", , LogIcons.Success)
                        AddLog("Artikel werden exportiert", , LogIcons.Info)
                        ex.ExportItems(GetFK_Artikel(CBool(rw.Read("internetitemsonly", False, ""))), 2)
                        AddLog("Artikel exportiert", , LogIcons.Success)
                        AddLog("Lohnleistungen werden exportiert", , LogIcons.Info)
                        ex.ExportLLs(GetLL(CBool(rw.Read("activeLLonly", False, ""))), 3)
                        AddLog("Lohnleistungen exportiert", , LogIcons.Success)
                        ex.Save()
                        ex.Close()
                    Else
                        AddLog("Excelvorlage konnte nicht geöffnet werden", "", LogIcons.Error)
                        Return False
                    End If
                Case 1
                    ' GetOrder runs once here for the progress maximum and again for the loop, so
                    ' both read the same filter state from the controls.
                    ar = GetOrder()
                    frmMain.barFiles.Maximum = ar.Count
                    For Each row As DataRow In GetOrder()
                        frmMain.barLines.Value = 0
                        Try
                            ' File name is the Kennung member name plus the order number in the
                            ' export directory, e.g. Kennung 3 with order "2001" gives
                            ' "RG2001.xls".
                            FileCopy(txtExcelVorlage.Text, txtExportDir.Text & "\" & [Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension)
                        Catch ex As Exception
                            AddLog([Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension & " kann nicht erstellt werden, Datei erst schließen", "", LogIcons.Error)
                            ' A file that cannot be copied skips only this order, but a copied
                            ' file that fails to open ends the whole export with False.
                            Continue For
                        End Try
                        If ex.Open(txtExportDir.Text & "\" & [Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension, False, "") Then
                            AddLog("Excelvorlage geöffnet", , LogIcons.Success)
                            AddLog("Aufträge werden exportiert", , LogIcons.Info)
                            ex.ExportOrder(row, GetOrderPos(row("AuftragsNr"), row("AuftragsKennung")))
                            AddLog("Aufträge exportiert", , LogIcons.Success)
                            ex.Save()
                            ex.Close()
                            ' Opens the result only when a single order was chosen, matching
                            ' cmbOrderNumber_SelectedIndexChanged, which disables the checkbox for
                            ' "alle Aufträge".
                            If cmbOrderNumber.Text <> "alle Aufträge" And chkExOpenfile.Checked = True Then
                                Process.Start(txtExportDir.Text & "\" & [Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension)
                            End If
                        Else
                            AddLog("Excelvorlage konnte nicht geöffnet werden", "", LogIcons.Error)
                            Return False
                        End If
                        frmMain.barFiles.Value += 1
                    Next
                Case 2
                    ar = GetOrder()
                    frmMain.barFiles.Maximum = ar.Count
                    For Each row As DataRow In GetOrder()
                        frmMain.barLines.Value = 0
                        Try
                            FileCopy(txtExcelVorlage.Text, txtExportDir.Text & "\" & [Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension)
                        Catch ex As Exception
                            AddLog([Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension & " kann nicht erstellt werden, Datei erst schließen", "", LogIcons.Error)
                            Continue For
                        End Try
                        If ex.Open(txtExportDir.Text & "\" & [Enum].GetName(GetType(Kennung), row("AuftragsKennung")) & row("AuftragsNr") & Extension, False, "") Then
                            AddLog("Excelvorlage geöffnet", , LogIcons.Success)
                            AddLog("Aufträge werden exportiert", , LogIcons.Info)
                            ex.ExportOrder(row, GetOrderPos(row("AuftragsNr"), row("AuftragsKennung")))
                            AddLog("Aufträge exportiert", , LogIcons.Success)
                            AddLog("Kunden werden exportiert", , LogIcons.Info)
                            ex.ExportClients(GetClients(CBool(rw.Read("activeclientsonly", False, ""))), 4)
                            AddLog("Kunden exportiert", , LogIcons.Success)
                            AddLog("Artikel werden exportiert", , LogIcons.Info)
                            ex.ExportItems(GetFK_Artikel(CBool(rw.Read("internetitemsonly", False, ""))), 2)
                            AddLog("Artikel exportiert", , LogIcons.Success)
                            AddLog("Lohnleistungen werden exportiert", , LogIcons.Info)
                            ex.ExportLLs(GetLL(CBool(rw.Read("activeLLonly", False, ""))), 3)
                            AddLog("Lohnleistungen exportiert", , LogIcons.Success)
                            ex.Save()
                            ex.Close()
                        Else
                            AddLog("Excelvorlage konnte nicht geöffnet werden", "", LogIcons.Error)
                            Return False
                        End If
                        frmMain.barFiles.Value += 1
                    Next
            End Select
        Else
            AddLog("Excelvorlage " & txtExcelVorlage.Text & " nicht gefunden", "", LogIcons.Error)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes all rows from GetOrder1063 into one dated file named "Lieferrückstand-" plus
    ''' yyyyMMdd. Rows arrive sorted by KundenNr, so a client header is written each time the client
    ''' number changes, followed by that client's rows.
    ''' </summary>
    Private Function AuftragsExportExcel1063() As Boolean
        Dim ar As DataRow()
        Dim Extension As String

        If txtExcelVorlage.Text.EndsWith("xlsx") Then
            Extension = ".xlsx"
        Else
            Extension = ".xls"
        End If

        If File.Exists(txtExcelVorlage.Text) Then
            Select Case cmbExportType.SelectedIndex
                Case 1
                    ar = GetOrder1063()
                    ' An empty result writes no file and is logged as an error, but the function
                    ' still ends by returning True.
                    If ar.Count > 0 Then
                        AddLog(ar.Count & " Positionen mit Lieferrückständen im angegebenen Zeitraum gefunden", "", LogIcons.Info)
                        frmMain.barFiles.Maximum = ar.Count
                        frmMain.barLines.Value = 0
                        Try
                            FileCopy(txtExcelVorlage.Text, txtExportDir.Text & "\Lieferrückstand-" & Now.ToString("yyyyMMdd") & Extension)
                        Catch ex As Exception
                            AddLog(txtExportDir.Text & "\Lieferrückstand-" & Now.ToString("yyyyMMdd") & Extension & " kann nicht erstellt werden, Exceldatei muss vorher geschlossen werden", "", LogIcons.Error)
                            Return False
                        End Try
                        If ex.Open(txtExportDir.Text & "\Lieferrückstand-" & Now.ToString("yyyyMMdd") & Extension, False, "") Then
                            ' Posnr carries the current position through ExportKunde1063 and
                            ' Export1063; each call returns the position the next call should use.
                            Dim Posnr As Integer = 1
                            Dim Kunde As String = String.Empty
                            AddLog("Excelvorlage geöffnet", , LogIcons.Success)
                            For Each Row As DataRow In GetOrder1063()
                                ' Kunde starts empty, so the first row whose KundenNr is not empty
                                ' always starts a client block.
                                If Row("KundenNr") <> Kunde Then
                                    AddLog("Lieferrückstände für Kunde " & Row("KundenNr") & " werden exportiert", , LogIcons.Info)
                                    Kunde = Row("KundenNr")
                                    Posnr = ex.ExportKunde1063(Row, Posnr, dateFrom.Value, dateTo.Value)
                                    AddLog("Lieferrückstände für Kunde " & Row("KundenNr") & " exportiert", , LogIcons.Success)
                                End If
                                Posnr = ex.Export1063(Row, Posnr)
                                frmMain.barFiles.Value += 1
                            Next
                            AddLog("alle Daten wurden erfolgreich exportiert", , LogIcons.Success)
                            ex.Save()
                            ex.Close()
                            If chkExOpenfile.Checked Then Process.Start(txtExportDir.Text & "\Lieferrückstand-" & Now.ToString("yyyyMMdd") & Extension)
                        Else
                            AddLog("Excelvorlage konnte nicht geöffnet werden", "", LogIcons.Error)
                            Return False
                        End If
                    Else
                        AddLog("in den Aufträgen des angegebenen Zeitraums sind keine Lieferrückstände vorhanden", "", LogIcons.Error)
                    End If
                ' Only list position 1 is supported here; LoadUserSets fixes cmbExportType to
                ' index 1 and disables it for these profiles.
                Case Else
                    AddLog("Exporteinstellungen passen nicht zum Exporttype", "", LogIcons.Info)
                    Return False
            End Select
        Else
            AddLog("Excelvorlage " & txtExcelVorlage.Text & " nicht gefunden", "", LogIcons.Error)
            Return False
        End If
        Return True
    End Function


#Region "Functions for Export"

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its SQL string literal, e.g. O'Neil becomes
    ''' O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Besides returning the count, this rebinds cmbOrderNumber with the matching order numbers
    ''' plus a final "alle Aufträge" row, which it selects. Every filter change therefore resets the
    ''' chosen order to all orders, and GetOrder then takes its all-orders branch.
    ''' </summary>
    Private Function GetOrderCount() As Integer
        ' Both date bounds are inclusive and use the full time of day from the pickers, e.g. a
        ' "to" value of 14:30 leaves out orders recorded later that same day.
        Dim dt As DataTable = lc.GetTable("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND KundenNr LIKE '" & SqlText(cmbClient.SelectedItem("KundenNr")) & "'")
        ' The text lands in the first column, AuftragsNr, which is also the DisplayMember, so
        ' cmbOrderNumber.Text compares equal to "alle Aufträge".
        If Not dt Is Nothing Then dt.Rows.Add("alle Aufträge")
        cmbOrderNumber.DataSource = dt
        cmbOrderNumber.DisplayMember = "AuftragsNr"
        cmbOrderNumber.SelectedIndex = dt.Rows.Count - 1
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND KundenNr LIKE '" & SqlText(cmbClient.SelectedItem("KundenNr")) & "'")
    End Function

    Private Function GetLLCount(ByVal activeonly As Boolean) As Integer
        If activeonly Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Lohnleistung WHERE fInaktiv = 0")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Lohnleistung")
        End If
    End Function

    ''' <summary>
    ''' The internet-only count joins the web article tables, which is a different filter from
    ''' GetFK_Artikel's bStatus_WebShop condition used for the export itself.
    ''' </summary>
    Private Function GetItemCount(Optional ByVal internetOnly As Boolean = True) As Integer
        If internetOnly Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st, FK_Artikel_Produktgruppe ap WHERE ap.ArtikelID = b.ArtikelID AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel")
        End If
    End Function

    Private Function GetClientCount(ByVal activeonly As Boolean) As Integer
        If activeonly Then
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE bInaktiv = 0")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
        End If
    End Function

    Private Function GetLL(ByVal activeonly As Boolean) As DataTable
        If activeonly Then
            Return lc.GetTable("SELECT * FROM FK_Lohnleistung WHERE fInaktiv = 0")
        Else
            Return lc.GetTable("SELECT * FROM FK_Lohnleistung")
        End If
    End Function

    ''' <summary>
    ''' Joins each order with FK_Nummerkreis on its Kennung, applies the same type, date and client
    ''' filters as GetOrderCount, and narrows to one order number unless "alle Aufträge" is
    ''' selected; rows come back in System_created order.
    ''' </summary>
    Private Function GetOrder() As DataRow()
        If cmbOrderNumber.Text = "alle Aufträge" Then
            Return lc.GetTable("SELECT * FROM FK_Auftrag a, FK_Nummerkreis b WHERE a.AuftragsKennung = b.Kennung AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & SqlText(cmbClient.SelectedItem("KundenNr")) & "' ORDER BY a.System_created").Select
        Else
            Return lc.GetTable("SELECT * FROM FK_Auftrag a, FK_Nummerkreis b WHERE a.AuftragsNr = '" & SqlText(cmbOrderNumber.Text) & "' AND a.AuftragsKennung = b.Kennung AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & SqlText(cmbClient.SelectedItem("KundenNr")) & "' ORDER BY a.System_created").Select
        End If
    End Function

    Private Function GetOrder1063() As DataRow()
        ' Takes positions with a set tsLieferRueckstand, PosTyp 0 and Kennung 1 from orders
        ' recorded in the date range. Restmenge is ordered minus delivered quantity, e.g. 10 - 4 =
        ' 6. The sort by KundenNr is what lets AuftragsExportExcel1063 group rows by client.
        Return lc.GetTable("SELECT a.szUserdefined2, a.KundenNr, a.AuftragsNr, p.ArtikelNr, a.Anschrift_Ort, a.Anschrift_Firma + ' ' + a.Anschrift_Plz + ' ' + a.Anschrift_Ort AS Anschrift, p.Artikel_Bezeichnung, a.tsLieferTermin, p.Artikel_Menge - p.Saldo_Menge_geliefert AS Restmenge, p.lArtikelID FROM FK_AuftragPos p, FK_Auftrag a WHERE p.tsLieferRueckstand IS NOT NULL AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND p.PosTyp = 0 AND p.auftragskennung = 1 AND p.AuftragsKennung = a.AuftragsKennung AND p.AuftragsNr = a.AuftragsNr ORDER BY a.KundenNr, a.AuftragsNr, p.ArtikelNr").Select
    End Function

    Private Function GetOrderPos(ByVal AuftragsNr As String, ByVal AuftragsKennung As String) As DataTable
        ' Profiles with "1021" get only PosTyp 0 positions joined to their article rows, while all
        ' others get positions of PosTyp 0 and 9 without the article join.
        If selectedProfile.SpecialCode.Contains("1021") Then
            Return lc.GetTable("SELECT * FROM FK_AuftragPos p, FK_Artikel a WHERE p.PosTyp = 0 AND a.ArtikelNr = p.ArtikelNr AND p.AuftragsKennung = '" & SqlText(AuftragsKennung) & "' AND p.AuftragsNr = '" & SqlText(AuftragsNr) & "'")
        Else
            Return lc.GetTable("SELECT * FROM FK_AuftragPos WHERE PosTyp IN (0,9) AND AuftragsKennung = '" & SqlText(AuftragsKennung) & "' AND AuftragsNr = '" & SqlText(AuftragsNr) & "'")
        End If
    End Function

    Private Function GetProduktgruppen() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Produktgruppe")
    End Function

    Private Function GetVK() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = 1")
    End Function

    Private Function GetEK() As DataTable
        Return lc.GetTable("SELECT * FROM FK_ArtikelBezugsQ WHERE LieferPrio = 1")
    End Function

    Private Function GetFK_ArtikelBezugsQ() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Lieferant l, FK_ArtikelBezugsQ b WHERE l.LieferantenNr = b.LieferantenNr AND b.LieferPrio = 1")
    End Function

    Private Function GetFK_Warengruppe() As DataTable
        ' The subquery sorts tax automation dates not after the current time in descending order
        ' and takes the FIRST one, and only rows with that datGueltigAb are joined.
        Return lc.GetTable("SELECT * FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer AND s.datGueltigAb = (SELECT FIRST(s.datGueltigAb) FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE s.datGueltigAb<= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' AND w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer ORDER BY s.datGueltigAb DESC)")
    End Function

    Private Function GetFK_Lieferant() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Lieferant")
    End Function

    Private Function GetBarcoce() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Barcode")
    End Function

    Private Function GetFK_Artikel(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            ' Price comes from the price matrix entry MengeNr 1 and PreisgrpNr 1. dftProzent comes
            ' from the tax key that the goods group's domestic account points to, for the newest
            ' datGueltigAb not after now. Both branches are identical except for the
            ' bStatus_WebShop = 1 filter.
            Return lc.GetTable("SELECT a.ArtikelNr, Matchcode, a.Bezeichnung, Einheit, b.Vk_preis_eur, dftProzent FROM FK_Artikel a, FK_Preismatrix b, FK_Warengruppe c, BH_STEUERAUTOMATIK d, BH_STEUERSCHLUESSEL e WHERE e.lNr = d.lSteuer AND c.Kontierung_inland = d.lKonto AND c.WarengrpNr = a.WarengrpNr AND a.ArtikelNr = b.ArtikelNr AND b.MengeNr = 1 AND b.PreisgrpNr = 1 AND datGueltigAb = (SELECT FIRST(datGueltigAb) FROM BH_STEUERAUTOMATIK WHERE datGueltigAb<= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' AND lKonto = c.Kontierung_inland ORDER BY datGueltigAb DESC) AND bStatus_WebShop = 1 ORDER BY a.ArtikelNr")
        Else
            Return lc.GetTable("SELECT a.ArtikelNr, Matchcode, a.Bezeichnung, Einheit, b.Vk_preis_eur, dftProzent FROM FK_Artikel a, FK_Preismatrix b, FK_Warengruppe c, BH_STEUERAUTOMATIK d, BH_STEUERSCHLUESSEL e WHERE e.lNr = d.lSteuer AND c.Kontierung_inland = d.lKonto AND c.WarengrpNr = a.WarengrpNr AND a.ArtikelNr = b.ArtikelNr AND b.MengeNr = 1 AND b.PreisgrpNr = 1 AND datGueltigAb = (SELECT FIRST(datGueltigAb) FROM BH_STEUERAUTOMATIK WHERE datGueltigAb<= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' AND lKonto = c.Kontierung_inland ORDER BY datGueltigAb DESC) ORDER BY a.ArtikelNr")
        End If
    End Function

    Private Function GetItems() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st, FK_Artikel_Produktgruppe ap WHERE ap.ArtikelID = b.ArtikelID AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID")
    End Function

    Private Function GetVertreter() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Vertreter")
    End Function

    Private Function GetClients(ByVal activeonly As Boolean) As DataTable
        If activeonly Then
            Return lc.GetTable("SELECT * FROM FK_Kunde WHERE bInaktiv=0")
        Else
            Return lc.GetTable("SELECT * FROM FK_Kunde")
        End If
    End Function

    Private Function GetZahlungsbedingungen() As DataTable
        Return FixTable(lc.GetTable("SELECT * FROM FK_Zahlungsbed"))
    End Function

    Private Function GetPricelist() As DataTable
        ' The exported price is the matrix price divided by the article's Vk_Preisfaktor, e.g.
        ' 25.00 with factor 10 gives 2.50 per unit; only positive prices of articles with a web
        ' entry are listed.
        Return lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a, FK_Artikel_WEB aw WHERE aw.ArtikelNr = a.ArtikelNr AND m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr")
    End Function

    Private Function GetPriceTypeDesc() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Preisgruppe")
    End Function

    ''' <summary>
    ''' FixRow changes each row in place, so the assignment to the loop variable is not needed for
    ''' the result. barLines tracks rows within the table, and barFiles moves one step per table.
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

    Private Function FixRow(ByVal row As DataRow) As DataRow
        ' ItemArray.Count equals the column count, so i indexes both row.Item and
        ' row.Table.Columns.
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row.Item(i)) Then
                ' Nulls are replaced according to the column type. Dates get the fixed epoch
                ' value, and numbers and Booleans get 0. Any other type receives an empty string,
                ' which the column must be able to accept.
                Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row.Item(i) = #1/1/1970#
                    Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row.Item(i) = 0
                    Case Else
                        row.Item(i) = ""
                End Select
            End If
        Next
        Return row
    End Function

#End Region

    Private Sub LoadUserSets()
        ' Assigning these text boxes raises their TextChanged handlers, which save the same values
        ' straight back through rw.
        txtExportDir.Text = rw.Read("ExportDir", "", "")
        txtExcelVorlage.Text = rw.Read("ExcelVorlage", "", "")
        ' For "1063" profiles the filters are fixed. cmborderType index 2 is the "(1)" row,
        ' because "alle Auftragsarten" sits at index 0, and cmbExportType index 1 is the only case
        ' AuftragsExportExcel1063 accepts. Since handlers are attached again by now, these
        ' assignments also save settings and refresh the log.
        If selectedProfile.SpecialCode.Contains("1063") Then
            cmbClient.Enabled = False
            cmborderType.SelectedIndex = 2
            cmborderType.Enabled = False
            cmbOrderNumber.Enabled = False
            cmbExportType.SelectedIndex = 1
            cmbExportType.Enabled = False
            chkClientExportAktivOnly.Visible = False
            chkLLExportAktivOnly.Visible = False
        End If
    End Sub

    Private Sub cmbExportType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbExportType.SelectedIndexChanged
        oType = cmbExportType.SelectedItem("Kennung")
        rw.Save("SelectedExportType", cmbExportType.SelectedIndex, "")
        ' Branches on list position via the Type enum. Position 0 shows the article panel and logs
        ' article, Lohnleistung and client counts. Position 1 shows the orders panel with the
        ' order count. Position 2 shows the orders panel and logs all four counts.
        Select Case cmbExportType.SelectedIndex
            Case Type.Artikelexport
                chkInternetonlyTyp1.Visible = False
                grpOrders.BringToFront()
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
            Case Type.Orderexport
                grpArtikel.BringToFront()
                AddLog(GetItemCount(CBool(rw.Read("internetitemsonly", False, ""))) & " Artikel ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                AddLog(GetLLCount(CBool(rw.Read("activeLLonly", False, ""))) & " Lohnleistungen ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                AddLog(GetClientCount(CBool(rw.Read("activeclientsonly", False, ""))) & " Kunden ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
            Case Type.Kundenexport
                chkInternetonlyTyp1.Visible = True
                grpOrders.BringToFront()
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                AddLog(GetItemCount(CBool(rw.Read("internetitemsonly", False, ""))) & " Artikel ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                AddLog(GetLLCount(CBool(rw.Read("activeLLonly", False, ""))) & " Lohnleistungen ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
                AddLog(GetClientCount(CBool(rw.Read("activeclientsonly", False, ""))) & " Kunden ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
        End Select
    End Sub

    Private Sub chkExpNurInternetartikel_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkExpNurInternetartikel.CheckedChanged
        ' chkExpNurInternetartikel and chkInternetonlyTyp1 share the "internetitemsonly" setting,
        ' so the last one changed decides the filter; the other checkbox is not updated to match.
        rw.Save("internetitemsonly", chkExpNurInternetartikel.Checked, "")
        ' Passing Nothing runs the export-type refresh again, so the logged counts reflect the new
        ' filter.
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub chkInternetonlyTyp1_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkInternetonlyTyp1.CheckedChanged
        rw.Save("internetitemsonly", chkInternetonlyTyp1.Checked, "")
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub chkClientExportAktivOnly_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkClientExportAktivOnly.CheckedChanged
        ' The two client checkboxes share "activeclientsonly", in the same way as the two
        ' Lohnleistung checkboxes below share "activeLLonly".
        rw.Save("activeclientsonly", chkClientExportAktivOnly.Checked, "")
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub chkClientExportAktivOnly2_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkClientExportAktivOnly2.CheckedChanged
        rw.Save("activeclientsonly", chkClientExportAktivOnly2.Checked, "")
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub chkLLExportAktivOnly_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkLLExportAktivOnly.CheckedChanged
        rw.Save("activeLLonly", chkLLExportAktivOnly.Checked, "")
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub chkLLExportAktivOnly2_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkLLExportAktivOnly2.CheckedChanged
        rw.Save("activeLLonly", chkLLExportAktivOnly2.Checked, "")
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub cmbOrderNumber_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbOrderNumber.SelectedIndexChanged
        ' Opening the exported file is offered only for a single order, because
        ' AuftragsExportExcel1 starts the file only when cmbOrderNumber.Text is not "alle
        ' Aufträge".
        If cmbOrderNumber.Text = "alle Aufträge" Then
            chkExOpenfile.Enabled = False
        Else
            chkExOpenfile.Enabled = True
        End If
    End Sub

    Private Sub chkExOpenfile_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkExOpenfile.CheckedChanged
        rw.Save("ExOpenfile", chkExOpenfile.Checked, "")
    End Sub
End Class
