' Builds and runs the import window: it loads settings, fills the document-type lists, shows or
' hides controls by licence and profile, routes messages from the import modules to the log, and
' turns scanner keystrokes into delimited input. Load runs the demo and file-limit checks first,
' then LoadUserSets, SetImportTypes and the file list, and last derives oType from the selected
' import type. Settings go through rw, which stores combo positions by index rather than Kennung
' value. Handlers are detached while lists are filled so that filling does not write settings
' back. The zeile and spalte fields carry the scanner parser's position between keystrokes.
Imports System.IO
Imports System.Linq


Partial Public Class frmTransferImport
    Inherits Form

#Region "Init"
    ''' <summary>
    ''' Fills the five document-type combos, restores each saved selection and reattaches the change
    ''' handlers at the end. The selection handlers are detached first because assigning DataSource
    ''' and SelectedIndex raises SelectedIndexChanged. Without that, the handlers would save index 0
    ''' over the stored value before it is read, and the import-type handler would log a switch.
    ''' </summary>
    Public Sub SetImportTypes()
        RemoveHandler cmbImportType.SelectedIndexChanged, AddressOf cmbImportType_SelectedIndexChanged
        RemoveHandler cmbAutoImportKennungWA.SelectedIndexChanged, AddressOf cmbAutoImportKennungWA_SelectedIndexChanged
        RemoveHandler cmbAutoImportKennungWE.SelectedIndexChanged, AddressOf cmbAutoImportKennungWE_SelectedIndexChanged
        RemoveHandler cmbAutoImportDatKennungWA.SelectedIndexChanged, AddressOf cmbAutoImportDatKennungWA_SelectedIndexChanged
        RemoveHandler cmbAutoImportDatKennungWE.SelectedIndexChanged, AddressOf cmbAutoImportDatKennungWE_SelectedIndexChanged

        ' Columns added by name alone are String columns, so each Kennung is stored as text, for
        ' example "8", and callers convert it with CInt.
        Dim Dt As DataTable = New DataTable
        Dim DtWA As DataTable = New DataTable
        Dim DtWe As DataTable = New DataTable
        Dim DatDtWA As DataTable = New DataTable
        Dim DatDtWE As DataTable = New DataTable


        ' Outgoing document types with their numeric Kennung. Rows are added in display order, so
        ' a saved index of 5 selects Kennung 8.
        DtWA.Columns.Add("Kennung")
        DtWA.Columns.Add("Bezeichnung")
        DtWA.Rows.Add(0, "Angebot")
        DtWA.Rows.Add(1, "Auftragsbestätigung")
        DtWA.Rows.Add(2, "Lieferschein")
        DtWA.Rows.Add(3, "Rechnung")
        DtWA.Rows.Add(4, "Rechnungskorrektur")
        DtWA.Rows.Add(8, "Internetauftrag")
        DtWA.Rows.Add(13, "Proformarechnung")

        cmbAutoImportKennungWA.DataSource = DtWA
        cmbAutoImportKennungWA.DisplayMember = "Bezeichnung"

        ' The stored value is an index. A non-numeric value makes CInt throw, and an index past
        ' the list end (for example 7 for this seven-row list) makes SelectedIndex throw, so
        ' either case falls back to the first row.
        Try
            cmbAutoImportKennungWA.SelectedIndex = CInt(rw.Read("cmbAutoImportKennungWA", "0", ""))
        Catch ex As Exception
            Me.cmbAutoImportKennungWA.SelectedIndex = 0
        End Try

        DtWe.Columns.Add("Kennung")
        DtWe.Columns.Add("Bezeichnung")
        DtWe.Rows.Add(15, "Bestellanfrage")
        DtWe.Rows.Add(5, "Bestellung")
        DtWe.Rows.Add(16, "Wareneingang")
        DtWe.Rows.Add(18, "Eingangsrechnung")
        DtWe.Rows.Add(19, "Lieferantengutschrift")
        DtWe.Rows.Add(34, "Gutschrift")

        cmbAutoImportKennungWE.DataSource = DtWe
        cmbAutoImportKennungWE.DisplayMember = "Bezeichnung"

        Try
            cmbAutoImportKennungWE.SelectedIndex = CInt(rw.Read("cmbAutoImportKennungWE", "0", ""))
        Catch ex As Exception
            Me.cmbAutoImportKennungWE.SelectedIndex = 0
        End Try

        ' Same outgoing types as DtWA plus a final "none" row with Kennung -1, which sits at index
        ' 7.
        DatDtWA.Columns.Add("Kennung")
        DatDtWA.Columns.Add("Bezeichnung")
        DatDtWA.Rows.Add(0, "Angebot")
        DatDtWA.Rows.Add(1, "Auftragsbestätigung")
        DatDtWA.Rows.Add(2, "Lieferschein")
        DatDtWA.Rows.Add(3, "Rechnung")
        DatDtWA.Rows.Add(4, "Rechnungskorrektur")
        DatDtWA.Rows.Add(8, "Internetauftrag")
        DatDtWA.Rows.Add(13, "Proformarechnung")
        DatDtWA.Rows.Add(-1, "keinen WA verwenden")

        cmbAutoImportDatKennungWA.DataSource = DatDtWA
        cmbAutoImportDatKennungWA.DisplayMember = "Bezeichnung"

        ' Reads the saved key of the non-Dat WA combo, not a key of its own, so this combo opens
        ' at the same position as cmbAutoImportKennungWA.
        Try
            cmbAutoImportDatKennungWA.SelectedIndex = CInt(rw.Read("cmbAutoImportKennungWA", "0", ""))
        Catch ex As Exception
            Me.cmbAutoImportDatKennungWA.SelectedIndex = 0
        End Try

        DatDtWE.Columns.Add("Kennung")
        DatDtWE.Columns.Add("Bezeichnung")
        DatDtWE.Rows.Add(15, "Bestellanfrage")
        DatDtWE.Rows.Add(5, "Bestellung")
        DatDtWE.Rows.Add(16, "Wareneingang")
        DatDtWE.Rows.Add(18, "Eingangsrechnung")
        DatDtWE.Rows.Add(19, "Lieferantengutschrift")
        DatDtWE.Rows.Add(34, "Gutschrift")
        ' The "none" row for incoming types uses Kennung -2 and sits at index 6.
        DatDtWE.Rows.Add(-2, "keinen WE verwenden")

        cmbAutoImportDatKennungWE.DataSource = DatDtWE
        cmbAutoImportDatKennungWE.DisplayMember = "Bezeichnung"

        ' Also restored from the non-Dat WE key, the same way as the WA pair above.
        Try
            cmbAutoImportDatKennungWE.SelectedIndex = CInt(rw.Read("cmbAutoImportKennungWE", "0", ""))
        Catch ex As Exception
            Me.cmbAutoImportDatKennungWE.SelectedIndex = 0
        End Try

        ' The import-type list depends on the licence. Its content, and so the meaning of the
        ' saved SelectedImportType index, changes with the branch taken below.
        Dt.Columns.Add("Kennung")
        Dt.Columns.Add("Bezeichnung")

        ' Branches on the character at index 12 of the licence code: "A" lists both outgoing and
        ' incoming types, "B" only incoming ones, and any other value only outgoing ones.
        Select Case Main.lic.License.Code(12)
            Case "A"c
                Dt.Rows.Add(0, "Angebot")
                Dt.Rows.Add(1, "Auftragsbestätigung")
                Dt.Rows.Add(2, "Lieferschein")
                Dt.Rows.Add(3, "Rechnung")
                Dt.Rows.Add(4, "Rechnungskorrektur")
                Dt.Rows.Add(8, "Internetauftrag")
                Dt.Rows.Add(13, "Proformarechnung")

                Dt.Rows.Add(15, "Bestellanfrage")
                Dt.Rows.Add(5, "Bestellung")
                Dt.Rows.Add(16, "Wareneingang")
                Dt.Rows.Add(18, "Eingangsrechnung")
                Dt.Rows.Add(19, "Lieferantengutschrift")
                Dt.Rows.Add(34, "Gutschrift")
                ' The four auto-import combos are enabled only when the profile's SpecialCode
                ' contains "1086". The Dat pair can be switched again later by
                ' chkImportautomatik_CheckedChanged.
                If Main.selectedProfile.SpecialCode.Contains("1086") Then
                    cmbAutoImportKennungWA.Enabled = True
                    cmbAutoImportDatKennungWA.Enabled = True
                    cmbAutoImportKennungWE.Enabled = True
                    cmbAutoImportDatKennungWE.Enabled = True
                End If
            ' Only incoming types are offered, so the outgoing combos and their labels are hidden.
            Case "B"c
                Dt.Rows.Add(15, "Bestellanfrage")
                Dt.Rows.Add(5, "Bestellung")
                Dt.Rows.Add(16, "Wareneingang")
                Dt.Rows.Add(18, "Eingangsrechnung")
                Dt.Rows.Add(19, "Lieferantengutschrift")
                Dt.Rows.Add(34, "Gutschrift")
                cmbAutoImportKennungWA.Visible = False
                cmbAutoImportDatKennungWA.Visible = False
                Label1.Visible = False
                Label4.Visible = False
            ' Only outgoing types are offered, so the incoming combos and their labels are hidden.
            Case Else
                Dt.Rows.Add(0, "Angebot")
                Dt.Rows.Add(1, "Auftragsbestätigung")
                Dt.Rows.Add(2, "Lieferschein")
                Dt.Rows.Add(3, "Rechnung")
                Dt.Rows.Add(4, "Rechnungskorrektur")
                Dt.Rows.Add(8, "Internetauftrag")
                Dt.Rows.Add(13, "Proformarechnung")

                cmbAutoImportKennungWE.Visible = False
                cmbAutoImportDatKennungWE.Visible = False
                Label2.Visible = False
                Label3.Visible = False
        End Select

        cmbImportType.DataSource = Dt
        cmbImportType.DisplayMember = "Bezeichnung"

        ' Same fallback as above. Because the list length differs per licence branch, an index
        ' saved under one branch may be out of range under another, which gives 0.
        Try
            cmbImportType.SelectedIndex = CInt(rw.Read("SelectedImportType", "0", ""))
        Catch ex As Exception
            Me.cmbImportType.SelectedIndex = 0
        End Try

        ' The default is the text "False", which CBool turns back into False when nothing is
        ' stored.
        chkautomatischerImportEndtag.Checked = CBool(rw.Read("ScannerAutoimportEndtag", CStr(False), ""))
        txtautomatischerImportEndtag.Text = rw.Read("ScannerAutoimportEndtagKey", "", "")
        ' Handlers are reattached only after every selection has been restored, so later user
        ' changes are saved again.
        AddHandler cmbImportType.SelectedIndexChanged, AddressOf cmbImportType_SelectedIndexChanged
        AddHandler cmbAutoImportKennungWA.SelectedIndexChanged, AddressOf cmbAutoImportKennungWA_SelectedIndexChanged
        AddHandler cmbAutoImportKennungWE.SelectedIndexChanged, AddressOf cmbAutoImportKennungWE_SelectedIndexChanged
        AddHandler cmbAutoImportDatKennungWA.SelectedIndexChanged, AddressOf cmbAutoImportDatKennungWA_SelectedIndexChanged
        AddHandler cmbAutoImportDatKennungWE.SelectedIndexChanged, AddressOf cmbAutoImportDatKennungWE_SelectedIndexChanged
    End Sub
#End Region
    ''' <summary>
    ''' Each cleanup sits in its own Try, so a failure closing the FTP connection does not stop
    ''' Excel from being closed.
    ''' </summary>
    Private Sub frmTransfer_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        Try
            ftpserver.CloseConnection()
        Catch exc As Exception
        End Try
        Try
            xlsImport.CloseApp()
        Catch exc As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Handles VisibleChanged without checking Me.Visible, so it reapplies the profile settings
    ''' whenever the form is shown and again when it is hidden.
    ''' </summary>
    Private Sub frmTransfer_VisibleChangedProfile(sender As Object, e As EventArgs) Handles Me.VisibleChanged

        ' Only the csv-without-Excel file type is affected. The direct-import csv types show the
        ' input group in place of the file list.
        Select Case Main.Lictype.FileType
            Case FileType.csvOhneExcelImport

                Select Case Main.selectedProfile.csvType
                    Case Profile.csvTypelist.direktimport_komma, Profile.csvTypelist.direktimport_komma_kunde, Profile.csvTypelist.direktimport_komma_lieferant, Profile.csvTypelist.direktimport_semikolon, Profile.csvTypelist.direktimport_semikolon_kunde, Profile.csvTypelist.direktimport_semikolon_lieferant, Profile.csvTypelist.direktimport_semikolon_projekt, Profile.csvTypelist.direktimport_komma_projekt
                        Me.grpFiles.Visible = False
                        Me.grpInput.Visible = True
                    Case Else
                        Me.grpFiles.Visible = True
                        Me.grpInput.Visible = False
                End Select

        End Select

        ' Each extra button is shown only when the profile's SpecialCode contains the matching
        ' code string.
        If Main.selectedProfile.SpecialCode.Contains("1024") Then
            Me.btnExtraPosTxt.Visible = True
        Else
            Me.btnExtraPosTxt.Visible = False
        End If

        If Main.selectedProfile.SpecialCode.Contains("1025") Then
            Me.btnExtraPosmP.Visible = True
        Else
            Me.btnExtraPosmP.Visible = False
        End If

        ' The menu item lives on frmMain, so this form also changes the main window's menu.
        If Main.selectedProfile.SpecialCode.Contains("1028") Then
            My.Forms.frmMain.BestellanfragenGenerierenToolStripMenuItem.Visible = True
            Me.BestTimer.Enabled = True
        Else
            ' Without the special code, the timer is switched off along with the menu item.
            Me.BestTimer.Enabled = False
            My.Forms.frmMain.BestellanfragenGenerierenToolStripMenuItem.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Checks the demo and file limits before anything else is set up. An expired demo exits early,
    ''' so no settings, lists, timers or oType are loaded.
    ''' </summary>
    Private Sub frmTransfer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A licence counts as a demo when its name starts with "DEMO" in any letter case.
        If Main.lic.License.Name.ToUpper.StartsWith("DEMO") = True Then
            ' The stored counter "lf" is compared with UseCounter. For example, UseCounter 10 and
            ' a stored "10" means the demo has expired.
            If CInt(rw.ReadC("lf", "0")) >= Main.lic.License.UseCounter Then

                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                ' The licence file is deleted from the user's application-data folder, at the path
                ' made from the product name and the licence GUID.
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) _
                                 & "\TormeLio\" & Application.ProductName & "\Licenses\" & Main.lic.License.GUID & ".lxlic")

                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            AddLog("Sie haben in der Demo " & Main.lic.License.UseCounter & " Dateiimporte frei", "", LogIcons.Info)
        End If
        If Main.lic.License.UseLimit > 0 Then
            ' Remaining files are UseLimit minus the count from rw. For example, 50 - 12 logs 38
            ' free file licences.
            AddLog("Sie haben noch " & Main.lic.License.UseLimit - rw.GetUserCount() & " Dateilizenzen frei", "", LogIcons.Info)
        End If

        ' User settings are loaded before SetImportTypes, which then reads its own saved
        ' selections through rw.
        LoadUserSets()
        SetImportTypes()

        ' The watcher path is set only for an existing folder, because FileSystemWatcher.Path
        ' rejects a directory that does not exist.
        If IO.Directory.Exists(Main.selectedProfile.Importpath) = True Then
            fswFiles.Path = Main.selectedProfile.Importpath
        End If

        UpdateFileList()
        ' Restored before any keystroke arrives, so txtInput_KeyPress knows from the start whether
        ' to restart the scanner idle timer.
        chkautomatischerImportScanner.Checked = CBool(rw.Read("ScannerAutoimport", CStr(False), ""))

        AddLog("Lexware Version: " & My.Forms.frmMain.LexwareCheck() & " ", "", LogIcons.Info)
        ' Logs which import module the licence uses. Some branches also change the layout.
        Select Case Main.Lictype.FileType
            Case FileType.ExcelCSVImport

                ' The detected Excel version is only logged here and is not otherwise acted on in
                ' this method.
                Select Case xlsImport.Version
                    Case Excel.ExcelVersion.keinExcel
                        AddLog("Auf diesem System ist kein Excel installiert", "", LogIcons.Error)
                    Case Excel.ExcelVersion.Excel2016
                        AddLog("Ihr System verwendet Excel 2016", "", LogIcons.Info)
                    Case Excel.ExcelVersion.Excel2013
                        AddLog("Ihr System verwendet Excel 2013", "", LogIcons.Info)
                    Case Excel.ExcelVersion.Excel2010
                        AddLog("Ihr System verwendet Excel 2010", "", LogIcons.Info)
                    Case Excel.ExcelVersion.Excel2007
                        AddLog("Ihr System verwendet Excel 2007", "", LogIcons.Info)
                    Case Excel.ExcelVersion.Excel2003
                        AddLog("Ihr System verwendet Excel  2003", "", LogIcons.Info)
                    Case Excel.ExcelVersion.Lower2003
                        AddLog("Ihr System verwendet Excel 2000/2002", "", LogIcons.Info)
                End Select

            Case FileType.StratoXMLImport, FileType.epagesXML
                AddLog("Epages XML Import", "", LogIcons.Info)
            Case FileType.OpentransXMLImport
                AddLog("Opentrans XML Import", "", LogIcons.Info)
            Case FileType.iDeal
                AddLog("iDeal csv Import", "", LogIcons.Info)
            Case FileType.csvOhneExcelImport
                AddLog("csv/txt Import", "", LogIcons.Info)

                Select Case Main.selectedProfile.csvType
                    ' Same switch as in frmTransfer_VisibleChangedProfile, applied once while loading.
                    Case Profile.csvTypelist.direktimport_komma, Profile.csvTypelist.direktimport_komma_kunde, Profile.csvTypelist.direktimport_komma_lieferant, Profile.csvTypelist.direktimport_semikolon, Profile.csvTypelist.direktimport_semikolon_kunde, Profile.csvTypelist.direktimport_semikolon_lieferant, Profile.csvTypelist.direktimport_semikolon_projekt, Profile.csvTypelist.direktimport_komma_projekt
                        Me.grpFiles.Visible = False
                        Me.grpInput.Visible = True
                    Case Else
                        Me.grpFiles.Visible = True
                        Me.grpInput.Visible = False
                End Select

            Case FileType.Shopfactory
                AddLog("Shopfactory XML Import", "", LogIcons.Info)
            Case FileType.Invoice2go
                AddLog("invoice2go Import / Export", "", LogIcons.Info)
                ' invoice2go does not use the import-type selector, so the combo and its label are
                ' hidden.
                cmbImportType.Visible = False
                Label.Visible = False
            Case FileType.Afterbuy
                AddLog("Afterbuy XML Import", "", LogIcons.Info)
            Case FileType.LexMOBIL
                AddLog("LexMOBIL XML Import / Export", "", LogIcons.Info)
            Case FileType.LexwareXML
                AddLog("Lexware XML Import", "", LogIcons.Info)
            Case FileType.ZooPlusXML
                AddLog("XML Import für Zoo+", "", LogIcons.Info)
            Case FileType.MeiappsXML
                AddLog("XML Import für MEiAPPS", "", LogIcons.Info)
            Case FileType.ebayCSV
                AddLog("csv Import für exportierte ebay Auftragslisten", "", LogIcons.Info)
            Case FileType.EDI
                AddLog("Edifact Dateimodul geladen", "", LogIcons.Info)
            Case FileType.TelvoliaXML
                AddLog("XML Typ 23 Importmodul geladen", "", LogIcons.Info)
            Case FileType.IxneReleservice
                AddLog("XML AT Frischeservice Importmodul geladen", "", LogIcons.Info)
        End Select
        AddLog("Bitte vor Import alle zu importierenden Dateien schließen!", "", LogIcons.Info)
        ' Setting Checked raises chkImportautomatik_CheckedChanged only if the value actually
        ' changes. That handler then enables the Dat combos, may start ImportTimer and saves the
        ' value back.
        chkImportautomatik.Checked = CBool(rw.Read("Automatik", CStr(False), ""))
        ' The daily import checks the licence type on each tick.
        timerImport1XamTag.Start()

        ' SetImportTypes had the import-type handler detached, so oType is derived here from the
        ' Kennung of the restored selection, for example "3" gives Type 3.
        oType = CType(CInt(cmbImportType.SelectedItem("Kennung")), Type)
    End Sub
    ''' <summary>
    ''' Refreshes the file list each time the form becomes visible. The hide event is ignored.
    ''' </summary>
    Private Sub frmTransfer_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible = True Then UpdateFileList()
    End Sub
    ''' <summary>
    ''' FTP messages are logged inside a Try, so a logging failure never reaches the FTP component.
    ''' </summary>
    Private Sub ftpserver_Message(message As String, zeile As String, icon As LogIcons) Handles ftpserver.Message

        Try
            AddLog(message, zeile, icon)
        Catch exc As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The FTP, Excel, Shopfactory and Strato handlers pass the row text on to the log. The
    ''' handlers below log an empty string in its place.
    ''' </summary>
    Private Sub Excel_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles xlsImport.Message
        AddLog(message, zeile, icon)
    End Sub
    Private Sub Shopfactory_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles xmlShopfactory.Message
        AddLog(message, zeile, icon)
    End Sub
    Private Sub Strato_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles xmlStrato.Message
        AddLog(message, zeile, icon)
    End Sub
    ''' <summary>
    ''' The Lexware event has no row parameter, so an empty string is logged in its place.
    ''' </summary>
    Private Sub Lexware_Message(ByVal message As String, ByVal icon As LogIcons) Handles lx.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub Opentrans_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles xmlOpentrans.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub csvohneexcel_Message(ByVal message As String, zeile As String, ByVal icon As LogIcons) Handles csv.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub afterbuy_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles afterbuy.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub LexMOBIL_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles LexMOBIL.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub LexwareXML_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles LexwareXML.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub ZooXML_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles ZooXML.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub MeiappsXML_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles MeiappsXML.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub ebayCsv_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles ebay.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub EDI_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles EDI.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub iDeal_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles ideal.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub invoice2go_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles invoice2go.Message
        AddLog(message, "", icon)
    End Sub
    Private Sub vda_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles vda.Message
        AddLog(message, "", icon)
    End Sub
    ''' <summary>
    ''' One handler serves five modules whose Message events share this signature.
    ''' </summary>
    Private Sub IxneRel_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles IxneRel.Message, SobXML.Message, TelvoliaXML.Message, cofakt.Message, AldavelXML.Message
        AddLog(message, "", icon)
    End Sub

#Region "Things"

    ''' <summary>
    ''' Refreshes the list first, so changes made while unsubscribed are picked up before watching
    ''' resumes.
    ''' </summary>
    Private Sub AddHandle()
        UpdateFileList()
        ' Renamed, Deleted and Changed are watched; Created is not subscribed here. Calls must be
        ' paired with RemoveHandle, because each AddHandler adds one more subscription.
        AddHandler fswFiles.Renamed, AddressOf fswFiles_ImportantChanges
        AddHandler fswFiles.Deleted, AddressOf fswFiles_ImportantChanges
        AddHandler fswFiles.Changed, AddressOf fswFiles_ImportantChanges
    End Sub
    Private Sub RemoveHandle()
        RemoveHandler fswFiles.Renamed, AddressOf fswFiles_ImportantChanges
        RemoveHandler fswFiles.Deleted, AddressOf fswFiles_ImportantChanges
        RemoveHandler fswFiles.Changed, AddressOf fswFiles_ImportantChanges
    End Sub

#End Region

#Region "Buttons"

    ''' <summary>
    ''' Checks every file in the list. With an empty list the loop body never runs.
    ''' </summary>
    Private Sub cmdCheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCheckAll.Click
        Dim i As Integer

        For i = 0 To lstFiles.Items.Count - 1
            lstFiles.SetItemChecked(i, True)
        Next

    End Sub
    Private Sub cmdUncheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUncheckAll.Click
        Dim i As Integer

        For i = 0 To lstFiles.Items.Count - 1
            lstFiles.SetItemChecked(i, False)
        Next
    End Sub
    ''' <summary>
    ''' Stores the position rather than the Kennung, so the saved value depends on the list order
    ''' chosen by the licence branch in SetImportTypes.
    ''' </summary>
    Private Sub cmbImportType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbImportType.SelectedIndexChanged
        rw.Save("SelectedImportType", CStr(cmbImportType.SelectedIndex), "")

        ' SelectedItem is a DataRowView, so its Kennung text is read by column name and converted
        ' to the Type enum.
        oType = CType(CInt(cmbImportType.SelectedItem("Kennung")), Type)

        AddLog(CStr("Importumstellung als " & cmbImportType.SelectedItem("Bezeichnung")), "", LogIcons.Info)
    End Sub
    ''' <summary>
    ''' The Dat combos follow the automation checkbox, and the change is persisted under
    ''' "Automatik".
    ''' </summary>
    Private Sub chkImportautomatik_CheckedChanged(sender As Object, e As EventArgs) Handles chkImportautomatik.CheckedChanged
        cmbAutoImportDatKennungWA.Enabled = chkImportautomatik.Checked
        cmbAutoImportDatKennungWE.Enabled = chkImportautomatik.Checked

        ' Only the iDeal file type drives ImportTimer from this checkbox.
        If Main.Lictype.FileType = Main.FileType.iDeal Then ImportTimer.Enabled = chkImportautomatik.Checked 'Import automatisch aktivieren'

        rw.Save("Automatik", CStr(chkImportautomatik.Checked), "")
    End Sub
    ''' <summary>
    ''' Saves the index, which SetImportTypes also uses to restore the matching Dat combo.
    ''' </summary>
    Private Sub cmbAutoImportKennungWA_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoImportKennungWA.SelectedIndexChanged
        rw.Save("cmbAutoImportKennungWA", CStr(cmbAutoImportKennungWA.SelectedIndex), "")
    End Sub

    Private Sub cmbAutoImportKennungWE_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAutoImportKennungWE.SelectedIndexChanged
        rw.Save("cmbAutoImportKennungWE", CStr(cmbAutoImportKennungWE.SelectedIndex), "")
    End Sub

    ''' <summary>
    ''' Handles input typed or scanned into txtInput and turns line breaks into column commas
    ''' according to the profile. zeile counts lines and spalte counts columns within a record.
    ''' </summary>
    Private Sub txtInput_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtInput.KeyPress

        ' Every keystroke stops the idle timer. It is restarted further down, so it can only
        ' elapse once input pauses.
        timerScannerimport10s.Stop()

        ' An empty box means a new scan, so the line and column counters start again from 0.
        If String.IsNullOrEmpty(txtInput.Text) = True Then
            zeile = 0
            spalte = 0
        End If

        ' When the profile says the scanner does not use the German character set, each character
        ' is mapped to the key at the same position on the other layout. For example, "ü" becomes
        ' "[" and "z" and "y" swap.
        If Main.selectedProfile.ScannerzeichensatzDE = False Then
            'Keystrokes für Scanner ergänzen/umstellen da andere Sonderzeichen als Deutsch eingestellt sind im Windows
            Select Case e.KeyChar
                Case "^"c
                    e.KeyChar = "`"c
                Case "ß"c
                    e.KeyChar = "-"c
                Case "´"c
                    e.KeyChar = "="c
                Case "°"c
                    e.KeyChar = "~"c
                Case """"c
                    e.KeyChar = "@"c
                Case "§"c
                    e.KeyChar = "#"c
                Case "&"c
                    e.KeyChar = "^"c
                Case "/"c
                    e.KeyChar = "&"c
                Case "("c
                    e.KeyChar = "*"c
                Case ")"c
                    e.KeyChar = "("c
                Case "="c
                    e.KeyChar = ")"c
                Case "?"c
                    e.KeyChar = "_"c
                Case "`"c
                    e.KeyChar = "+"c
                Case "ü"c
                    e.KeyChar = "["c
                Case "+"c
                    e.KeyChar = "]"c
                Case "ö"c
                    e.KeyChar = ";"c
                Case "ä"c
                    e.KeyChar = "'"c
                Case "#"c
                    e.KeyChar = "\"c
                Case "-"c
                    e.KeyChar = "/"c
                Case "Ü"c
                    e.KeyChar = "{"c
                Case "*"c
                    e.KeyChar = "}"c
                Case "Ö"c
                    e.KeyChar = ":"c
                Case "Ä"c
                    e.KeyChar = """"c
                Case "z"c
                    e.KeyChar = "y"c
                Case "y"c
                    e.KeyChar = "z"c
                Case "Z"c
                    e.KeyChar = "Y"c
                Case "Y"c
                    e.KeyChar = "Z"c
                Case ";"c
                    e.KeyChar = "<"c
                Case ":"c
                    e.KeyChar = ">"c
                Case "_"c
                    e.KeyChar = "?"c
            End Select
        End If

        ' Enter is handled only when the profile enables line-break detection for direct csv
        ' input.
        If (e.KeyChar = Chr(13) And Main.selectedProfile.csvTypeDirektCRLFdetect = True) Then
            ' With an item number or EAN at index 0, the first Enter of a scan starts the counter
            ' at 1, or at 2 when mixed description and client id are both enabled.
            If (Main.selectedProfile.OrderItemNoChk = True Or Main.selectedProfile.ItemEANChk = True) And Main.selectedProfile.OrderItemNoIdx = 0 Then
                If Main.selectedProfile.ItemBeschreibungZusatzMischen = True And Main.selectedProfile.OrderClientIdChk = True Then
                    If zeile = 0 Then zeile = 2
                Else
                    If zeile = 0 Then zeile = 1
                End If
            End If
            ' Worked case: with only item number (index 0) and quantity index 1 set, the first
            ' Enter moves zeile from 0 to 1 and then to 2, and spalte from 0 to 1, so Enter
            ' becomes ",". The next Enter gives zeile 3, and spalte 1 is not below 1, so spalte
            ' resets and the Enter stays.
            zeile += 1
            ' The first line of a record is never rewritten. The client-id line at zeile 2 resets
            ' the column count.
            If zeile > 1 Then
                If Main.selectedProfile.OrderClientIdChk = True And zeile = 2 Then
                    spalte = 0
                ElseIf Main.selectedProfile.OrderItemQtyChk = True And Main.selectedProfile.OrderItemQtyIdx > 0 Then
                    ' While fewer than OrderItemQtyIdx columns have passed, Enter is turned into a
                    ' comma so item and quantity share one csv line. When the count is reached,
                    ' the Enter ends the line.
                    If spalte < Main.selectedProfile.OrderItemQtyIdx Then
                        spalte += 1
                        e.KeyChar = ","c
                    Else
                        spalte = 0
                    End If

                End If

            End If

        End If


        ' The idle timer restarts only when scanner auto-import is on.
        If chkautomatischerImportScanner.Checked = True Then
            timerScannerimport10s.Start()
        End If

        ' Compared after remapping and comma conversion, so the end tag must be given as the
        ' resulting character.
        If chkautomatischerImportEndtag.Checked = True Then
            ' A character's text is always one character long, so only a one-character end tag can
            ' match, and an empty tag never does.
            If e.KeyChar.ToString = txtautomatischerImportEndtag.Text Then
                ' The end-tag character is replaced by ChrW(0) before the import button is
                ' clicked.
                e.KeyChar = ChrW(0)
                btnImport.PerformClick()

            End If
        End If
    End Sub
#End Region


End Class
