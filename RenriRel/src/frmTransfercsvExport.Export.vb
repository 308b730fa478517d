' Runs the export button: after a demo-licence usage check, it locks the form's option groups,
' shows the main window's two progress bars, and then branches on the licence type and on the
' export kind chosen in the combo box. For one licence type, order, item or client data is read,
' passed through FixTable and handed to iDeal several times, once per iDealType, so that each call
' writes one output file. Other licences use ArtikelExportCSV, ArtikelExportKasse, ClientExportCSV
' and OrderExportCSV, print order PDFs through frmTransferImport, or build storage-rent orders
' from batch journal entries. Unless noted otherwise, the target folder is the "ExportDir"
' setting, falling back to a tmp folder under the user's application-data directory.
' AutoExportError is cleared at the start and set on each reported failure, and the Finally block
' re-enables the groups and hides the bars even when an exception escapes.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports LexCom.Base
Imports LexCom.CommonData
Imports LexCom.XSD
Imports Renci

Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Most failures are not caught here. Only the translog deletion has its own Catch, so any
    ''' other exception leaves the handler after the Finally block has restored the UI.
    ''' </summary>
    Private Sub btnExport_Click(sender As System.Object, e As System.EventArgs) Handles btnExport.Click
        'Export
        Dim Sql As String
        ' newtbl is used only in the special-code 1090 branch, where it holds the rows keyed by
        ' article number. tmptbl holds the barcode-keyed rows in that branch, or the shared client
        ' table in the client export.
        Dim newtbl As DataTable
        Dim tmptbl As DataTable
        'Reset
        AutoExportError = False
        ' The licence name is compared after ToUpper, so any spelling of the prefix "demo" counts.
        ' This check runs before the Try, and nothing has been disabled yet at this point, so
        ' exiting here needs no UI restore.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            ' Reads a stored counter, defaulting to "0", and compares it with the licence's
            ' UseCounter. Example: with UseCounter 10, a stored value of 10 or more blocks the
            ' export. This handler only reads the counter and never increases it.
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                ' Deletes the licence file named by the licence GUID from the Licenses folder.
                ' Because this call sits outside the Try, an error raised while deleting leaves
                ' the handler before the message box is shown.
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                ' For demo licences that are still valid, logs the allowed number of imports and
                ' then continues with the normal export.
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", "", LogIcons.Info)
            End If
        End If
        ' Disables every option group for the whole run so the settings cannot change mid-export
        ' and the button cannot start a second run. The Finally block undoes this.
        grpStart.Enabled = False
        GroupBox1.Enabled = False
        grpOrders.Enabled = False
        grpArtikel.Enabled = False
        grpClients.Enabled = False
        ' The bars belong to frmMain. barFiles counts files; each branch sets its Maximum and then
        ' steps Value by 1 per file it writes.
        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        ' This is Try/Finally with no Catch: exceptions still propagate to the caller, but only
        ' after the UI has been restored.
        Try
        ' The licence type is stored as a string, so the number is converted with CStr before
        ' comparing. Only this licence type takes the iDeal path; every other licence falls
        ' through to the CSV and PDF branch.
        If lic.License.LicenseType = CStr(14) Then
            'Kassensystem
            If chkExportSysFiles.Checked Then
                ' The system configuration is passed Nothing instead of a table. It always goes to
                ' the tmp folder rather than to ExportDir, and it runs before the export-type
                ' switch.
                iDeal(Nothing, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", iDealType.SystemConfiguration)
            End If
            ' Combo items are read late-bound by their "Kennung" column and compared against the
            ' Type values. When no case matches, nothing is exported, but the Finally block still
            ' runs.
            Select Case cmbExportType.SelectedItem("Kennung")
                Case Type.Orderexport
                    'Orderexport III
                    frmMain.barFiles.Maximum = 4
                    AddLog(txtExportDir.Text & " wird verwendet", Now.ToString("HH:mm:ss"), LogIcons.Info)
                    ' GetOrder is called again for each file, so the orders and invoice files each
                    ' come from their own query rather than from one shared table.
                    iDeal(FixTable(GetOrder, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Orders)
                    frmMain.barFiles.Value += 1
                    iDeal(FixTable(GetOrder, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Invoice)
                    frmMain.barFiles.Value += 1
                    AddLog("Dateien für den Orderimport wurden erfolgreich exportiert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                Case Type.Artikelexport
                    'Artikelexport III
                    '1 Artikel
                    '2 Preis
                    '3 Preisgruppe
                    '4 Beschreibung
                    frmMain.barFiles.Maximum = 8
                    ' Unlike the order case, this log line and the final summary carry no time
                    ' stamp. Only the per-file lines log Now.
                    AddLog(txtExportDir.Text & " wird verwendet", "", LogIcons.Info)
                    ' The web-shop-only checkbox is passed to both GetItems calls. This keeps
                    ' items.csv and ItemDescription.csv built from the same article selection.
                    iDeal(FixTable(GetItems(chkExpNurInternetartikel.Checked), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Items)
                    frmMain.barFiles.Value += 1
                    AddLog("Artikel wurden in die Datei items.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    ' The price list honours the same web-shop filter, so prices are written only
                    ' for articles that can also appear in items.csv.
                    iDeal(FixTable(GetPricelist(chkExpNurInternetartikel.Checked), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Pricelist)
                    frmMain.barFiles.Value += 1
                    AddLog("Artikelpreise wurden in die Datei pricelist.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    ' Price-group descriptions take no filter because they do not depend on the
                    ' article selection.
                    iDeal(FixTable(GetPriceTypeDesc(), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.PriceTypeDesc)
                    frmMain.barFiles.Value += 1
                    AddLog("Preisgruppen wurden in die Datei PriceTypeDesc.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    iDeal(FixTable(GetItems(chkExpNurInternetartikel.Checked), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.ItemDescription)
                    frmMain.barFiles.Value += 1
                    AddLog("Artikelbeschreibungen wurden in die Datei ItemDescription.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    AddLog("Dateien für den Artikelimport wurden erfolgreich exportiert", "", LogIcons.Info)
                Case Type.Kundenexport
                    'Kundenexport III
                    'person.csv
                    'address.csv
                    'communication.csv
                    'company.csv
                    frmMain.barFiles.Maximum = 8
                    AddLog(txtExportDir.Text & " wird verwendet", "", LogIcons.Info)
                    ' Clients are read once and reused for four files. This keeps person, address,
                    ' communication and company data from one snapshot, so their rows stay
                    ' consistent with each other.
                    tmptbl = FixTable(GetClients, True)
                    iDeal(tmptbl, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Person)
                    frmMain.barFiles.Value += 1
                    AddLog("Kunden wurden in die Datei person.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    iDeal(tmptbl, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Adress)
                    frmMain.barFiles.Value += 1
                    AddLog("Addressdaten wurden in die Datei address.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    iDeal(tmptbl, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Communication)
                    frmMain.barFiles.Value += 1
                    AddLog("Kommunikationsdaten wurden in die Datei communication.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    iDeal(tmptbl, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Company)
                    frmMain.barFiles.Value += 1
                    AddLog("Firmen wurden in die Datei company.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    ' Payment terms and staff tables are passed straight to iDeal without going
                    ' through FixTable, unlike the other tables here.
                    iDeal(GetZahlungsbedingungen, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Paymentterms)
                    frmMain.barFiles.Value += 1
                    AddLog("Firmen wurden in die Datei company.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    iDeal(GetVertreter, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), iDealType.Staff)
                    frmMain.barFiles.Value += 1
                    AddLog("Vertreter wurden in die Datei Staff.csv gespeichert", Now.ToString("HH:mm:ss"), LogIcons.Success)
                    ' A modal warning that blocks the handler until the user confirms. Only after
                    ' that is the local translog file removed.
                    MessageBox.Show("Bitte sofort die exportierten Daten in i-Deal importieren, da sonst ein reibungsloser Arbeitsablauf nicht gewährleistet werden kann", "wichtiger Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' After a client export, the translog.sqlite file under AppDataPath is
                    ' deleted.
                    If IO.File.Exists(AppDataPath & "\translog.sqlite") Then
                        ' A failed delete is shown as a warning and does not abort the handler, so
                        ' the success log lines already written stay valid.
                        Try
                            IO.File.Delete(AppDataPath & "\translog.sqlite")
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Warnung", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End Try
                    End If
            End Select
        Else
            Select Case cmbExportType.SelectedItem("Kennung")
                Case Type.Artikelexport
                    ' Becomes the SQL IN list for bStatus_WebShop. Checked gives "1" (web-shop
                    ' articles only); unchecked gives "0,1", which accepts both flag values, i.e.
                    ' all articles.
                    Dim NurInternetartikel As String = IIf(chkExpNurInternetartikel.Checked, "1", "0,1")
                    ' Tag is pasted unquoted into IN (...). It is expected to hold a
                    ' comma-separated list of product group numbers.
                    Dim Warengruppe As String = lstWarengrp.Tag
                    'Artikel exportieren
                    frmMain.barFiles.Maximum = 6
                    AddLog(txtExportDir.Text & " wird verwendet", "", LogIcons.Info)
                    ' SpecialCode is tested with Contains, i.e. as a substring. Within this group,
                    ' 1040 is checked first, 1035 applies only without 1041, and 1041 otherwise.
                    ' Example: a profile containing both 1035 and 1041 reaches
                    ' ArtikelMengenExportKasse.
                    If selectedProfile.SpecialCode.Contains("1035") Or selectedProfile.SpecialCode.Contains("1040") Or selectedProfile.SpecialCode.Contains("1041") Then
                        If selectedProfile.SpecialCode.Contains("1040") Then
                            ' The six tables are articles, supply sources, product groups,
                            ' barcodes, purchase prices and sales prices, each normalised with
                            ' FixTable. Only the articles query honours the web-shop checkbox.
                            ArtikelExportKasse(FixTable(GetFK_Artikel(chkExpNurInternetartikel.Checked), True), FixTable(GetFK_ArtikelBezugsQ, True), FixTable(GetFK_Warengruppe, True), FixTable(GetBarcoce, True), FixTable(GetEK, True), FixTable(GetVK, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""))
                        ElseIf selectedProfile.SpecialCode.Contains("1035") And Not selectedProfile.SpecialCode.Contains("1041") Then
                            ' This is the same call as the 1040 case, reached when 1035 is present
                            ' without 1041.
                            ArtikelExportKasse(FixTable(GetFK_Artikel(chkExpNurInternetartikel.Checked), True), FixTable(GetFK_ArtikelBezugsQ, True), FixTable(GetFK_Warengruppe, True), FixTable(GetBarcoce, True), FixTable(GetEK, True), FixTable(GetVK, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""))
                        ElseIf selectedProfile.SpecialCode.Contains("1041") Then
                            'verschiedene Mengen, Preise, standard Justel als Verpackungseinheit
                            ArtikelMengenExportKasse(FixTable(GetFK_Artikel(chkExpNurInternetartikel.Checked), True), FixTable(GetFK_ArtikelBezugsQ, True), FixTable(GetFK_Warengruppe, True), FixTable(GetBarcoce, True), FixTable(GetEK, True), FixTable(GetVK, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""))
                        End If
                    ElseIf selectedProfile.SpecialCode.Contains("1066") Then
                        ' Writes artikel.csv with one row per serial-number entry. The storage
                        ' place is the text before the first '#' in szSerienNr, and the batch
                        ' number is the text after it. Only entries with a serial number and a
                        ' free quantity above zero are kept, and the quantity is cast to an
                        ' integer.
                        ArtikelExportCSV(FixTable(lc.GetTable("SELECT a.ArtikelNr AS Artikelnummer, SUBSTRING(s.szSerienNr,0,CHARINDEX('#',s.szSerienNr)) AS Lagerplatz, SUBSTRING(s.szSerienNr,CHARINDEX('#',s.szSerienNr)+1) AS Chargennummer, CAST(ifnull(s.dftMengeFrei,(SELECT SUM(Bestand) FROM FK_LagerBestand WHERE lArtikelId = a.SheetNr),s.dftMengeFrei) AS INT) AS Menge FROM FK_Artikel a LEFT JOIN FK_SerienNr s ON a.SheetNr = s.lArtikelID WHERE s.szSerienNr IS NOT NULL AND s.dftMengeFrei>0 ORDER BY a.ArtikelNr"), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), "artikel.csv")
                    ElseIf selectedProfile.SpecialCode.Contains("1078") Then
                        If chkExpNurInternetartikel.Checked = True Then
                            ' Builds one text column of the form "description | total stock".
                            ' Total stock is the sum of all stock rows for the article, rounded to
                            ' 4 places and converted with STR and TRIM. This variant also
                            ' restricts to web-shop articles.
                            Sql = "SELECT ArtikelNr AS Artikelnummer, Bezeichnung + ' | ' + TRIM( STR((SELECT ROUND(SUM(Bestand),4) FROM FK_LagerBestand WHERE lArtikelId = SheetNr))) AS Menge FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ") AND bStatus_WebShop = 1 ORDER BY ArtikelNr"
                        Else
                            ' Same query without the web-shop restriction. Both variants filter by
                            ' the product groups in lstWarengrp.Tag.
                            Sql = "SELECT ArtikelNr AS Artikelnummer, Bezeichnung + ' | ' + TRIM( STR((SELECT ROUND(SUM(Bestand),4) FROM FK_LagerBestand WHERE lArtikelId = SheetNr))) AS Menge FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ") ORDER BY ArtikelNr"
                        End If
                        ' Writes info.txt rather than a .csv, through the three-argument
                        ' ArtikelExportCSV form (table, folder, file name).
                        ArtikelExportCSV(FixTable(lc.GetTable(Sql), True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), "info.txt")
                    ElseIf selectedProfile.SpecialCode.Contains("1090") Then
                        'Artikelexport mit Bestand, Lagerort, Stückpreis, Barcode etc. für Mobilager Smartphonewebsite
                        'lagerbestand, lagerort, preis1, preis2, preis3,
                        If cmbExpLager.SelectedItem("lID") = 0 Then
                            ' Each enabled profile flag appends " | " plus one value to the
                            ' description, in a fixed order. Example: with only stock and price 1
                            ' enabled, Text becomes "Bezeichnung | 12 | 4.50". Prices come from
                            ' quantity tier 1 of groups 1 to 3, formatted with two decimals.
                            Sql = "SELECT a.ArtikelNr AS Artikel, a.Bezeichnung" & vbNewLine _
                                & IIf(selectedProfile.MobilagerMatchcode, "+' | '+a.Matchcode", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerBestand, "+' | '+TRIM(STR(b.Bestand))", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerReservierung, "+' | '+ISNULL((SELECT TRIM(STR( b.Bestand - SUM(r.dftResMenge))) FROM FK_Artikelreservierung r WHERE r.fAbgeschlossen = 0 AND r.lArtikelID = a.SheetNr),'0')", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagerort, "+' | '+(SELECT Lagerort FROM FK_ArtikelBestandOptionen o WHERE o.lArtikelId = a.SheetNr AND o.lLagerId = b.lLagerId)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis1, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 1)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis2, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 2)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis3, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 3)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagername, "+' | '+l.Name", "") & vbNewLine _
                                & "AS Text FROM FK_Artikel a, FK_LagerBestand b, FK_Lager l WHERE l.lID = b.lLagerId AND a.bStatus_lager = 1 AND b.lArtikelId = a.SheetNr AND a.WarengrpNr IN (" & Warengruppe & ") AND a.bStatus_WebShop IN (" & NurInternetartikel & ") ORDER BY a.ArtikelNr"
                            ' The first table is keyed by article number, with one row per article
                            ' and stock row that passes the store, status, group and web-shop
                            ' filters.
                            newtbl = FixTable(lc.GetTable(Sql), True)
                            ' The second query builds the same Text, but the Artikel column holds
                            ' a barcode, so an article with several barcodes yields several rows.
                            ' The combined file can then be searched by either key.
                            Sql = "SELECT c.szBarcode AS Artikel, a.Bezeichnung" & vbNewLine _
                                & IIf(selectedProfile.MobilagerMatchcode, "+' | '+a.Matchcode", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerBestand, "+' | '+TRIM(STR(b.Bestand))", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerReservierung, "+' | '+ISNULL((SELECT TRIM(STR( b.Bestand - SUM(r.dftResMenge))) FROM FK_Artikelreservierung r WHERE r.fAbgeschlossen = 0 AND r.lArtikelID = a.SheetNr),'0')", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagerort, "+' | '+(SELECT Lagerort FROM FK_ArtikelBestandOptionen o WHERE o.lArtikelId = a.SheetNr AND o.lLagerId = b.lLagerId)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis1, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 1)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis2, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 2)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis3, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 3)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagername, "+' | '+l.Name", "") & vbNewLine _
                                & "AS Text FROM FK_Artikel a, FK_LagerBestand b, FK_Barcode c, FK_Lager l WHERE l.lID = b.lLagerId AND a.bStatus_lager = 1 AND c.lArtikelID = a.SheetNr AND b.lArtikelId = a.SheetNr AND a.WarengrpNr IN (" & Warengruppe & ") AND a.bStatus_WebShop IN (" & NurInternetartikel & ") ORDER BY a.ArtikelNr"
                            tmptbl = FixTable(lc.GetTable(Sql), True)
                        Else
                            ' For a single store, stock rows are limited to that store's lID. The
                            ' store-name part is left out because FK_Lager is not joined here.
                            Sql = "SELECT a.ArtikelNr AS Artikel, a.Bezeichnung" & vbNewLine _
                                & IIf(selectedProfile.MobilagerMatchcode, "+' | '+a.Matchcode", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerBestand, "+' | '+TRIM(STR(b.Bestand))", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerReservierung, "+' | '+ISNULL((SELECT TRIM(STR( b.Bestand - SUM(r.dftResMenge))) FROM FK_Artikelreservierung r WHERE r.fAbgeschlossen = 0 AND r.lArtikelID = a.SheetNr),'0')", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagerort, "+' | '+(SELECT Lagerort FROM FK_ArtikelBestandOptionen o WHERE o.lArtikelId = a.SheetNr AND o.lLagerId = b.lLagerId)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis1, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 1)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis2, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 2)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis3, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 3)", "") & vbNewLine _
                                & "AS Text FROM FK_Artikel a, FK_LagerBestand b WHERE a.bStatus_lager = 1 AND b.lArtikelId = a.SheetNr AND b.lLagerId IN (" & cmbExpLager.SelectedItem("lID") & ") AND a.WarengrpNr IN (" & Warengruppe & ") AND a.bStatus_WebShop IN (" & NurInternetartikel & ") ORDER BY a.ArtikelNr"
                            newtbl = FixTable(lc.GetTable(Sql), True)
                            ' This uses "= lID" where the article-number query uses "IN (lID)".
                            ' For a single id both select the same stock rows.
                            Sql = "SELECT c.szBarcode AS Artikel, a.Bezeichnung" & vbNewLine _
                                & IIf(selectedProfile.MobilagerMatchcode, "+' | '+a.Matchcode", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerBestand, "+' | '+TRIM(STR(b.Bestand))", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerReservierung, "+' | '+ISNULL((SELECT TRIM(STR( b.Bestand - SUM(r.dftResMenge))) FROM FK_Artikelreservierung r WHERE r.fAbgeschlossen = 0 AND r.lArtikelID = a.SheetNr),'0')", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerLagerort, "+' | '+(SELECT Lagerort FROM FK_ArtikelBestandOptionen o WHERE o.lArtikelId = a.SheetNr AND o.lLagerId = b.lLagerId)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis1, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 1)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis2, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 2)", "") & vbNewLine _
                                & IIf(selectedProfile.MobilagerPreis3, "+' | '+(SELECT TRIM(STR(m.Vk_preis_eur,10,2)) FROM FK_Preismatrix m WHERE m.ArtikelNr = a.ArtikelNr AND m.MengeNr = 1 AND m.PreisgrpNr = 3)", "") & vbNewLine _
                                & "AS Text FROM FK_Artikel a, FK_LagerBestand b, FK_Barcode c WHERE a.bStatus_lager = 1 AND c.lArtikelID = a.SheetNr AND b.lArtikelId = a.SheetNr AND b.lLagerId = " & cmbExpLager.SelectedItem("lID") & " AND a.WarengrpNr IN (" & Warengruppe & ") AND a.bStatus_WebShop IN (" & NurInternetartikel & ") ORDER BY a.ArtikelNr"
                            tmptbl = FixTable(lc.GetTable(Sql), True)
                        End If
                        ' Appends the barcode rows after the article-number rows. ImportRow copies
                        ' each row into newtbl, so the column layout of both queries must match
                        ' (Artikel, Text).
                        If newtbl IsNot Nothing Then
                            For Each tmpRow As DataRow In tmptbl.Rows
                                newtbl.ImportRow(tmpRow)
                            Next
                        End If
                        ' Both key variants end up in one info.txt in the export folder.
                        ArtikelExportCSV(newtbl, rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""), "info.txt")
                    Else
                        ' This is the default article export for profiles with none of the special
                        ' codes above. It uses the six-table ArtikelExportCSV form with the same
                        ' tables as the register export.
                        ArtikelExportCSV(FixTable(GetFK_Artikel(chkExpNurInternetartikel.Checked), True), FixTable(GetFK_ArtikelBezugsQ, True), FixTable(GetFK_Warengruppe, True), FixTable(GetBarcoce, True), FixTable(GetEK, True), FixTable(GetVK, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""))
                    End If
                    ' Special code 1080 adds a second file after whichever branch above ran, so
                    ' the files bar maximum is raised from 6 to 7. The file goes to
                    ' SpecialCodeInfoString, not to ExportDir.
                    If selectedProfile.SpecialCode.Contains("1080") Then
                        frmMain.barFiles.Maximum = 7
                        ' The doubled quotes in the VB literal produce one '"' in SQL, so the
                        ' article number and the user-defined fields leave the query already
                        ' wrapped in double quotes. Tier quantities come from FK_Menge numbers 2
                        ' to 4. Each price is Vk_preis_eur for one quantity tier and price group;
                        ' for example "Preis II/2" is tier 2 of group 2.
                        Sql = "SELECT '""' + ArtikelNr + '""' AS Artikelnummer, " _
                            & "'""' + szUserdefined5 + '""' AS 'Benutzerdefiniert 5', " _
                            & "'""' + szUserdefined3 + '""' AS 'Benutzerdefiniert 3', " _
                            & "'""' + szUserdefined1 + '""' AS 'Benutzerdefiniert 1', " & vbNewLine _
                            & "(SELECT Menge FROM FK_Menge WHERE MengenNr = 2 AND ArtikelNr = a.ArtikelNr) AS 'Staffelmenge 1'," & vbNewLine _
                            & "(SELECT Menge FROM FK_Menge WHERE MengenNr = 3 AND ArtikelNr = a.ArtikelNr) AS 'Staffelmenge 2'," & vbNewLine _
                            & "(SELECT Menge FROM FK_Menge WHERE MengenNr = 4 AND ArtikelNr = a.ArtikelNr) AS 'Staffelmenge 3'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = 1 AND ArtikelNr = a.ArtikelNr) AS 'Preis 1'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 2 AND PreisgrpNr = 1 AND ArtikelNr = a.ArtikelNr) AS 'Preis II/1'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 3 AND PreisgrpNr = 1 AND ArtikelNr = a.ArtikelNr) AS 'Preis III/1'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = 2 AND ArtikelNr = a.ArtikelNr) AS 'Preis 2'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 2 AND PreisgrpNr = 2 AND ArtikelNr = a.ArtikelNr) AS 'Preis II/2'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 3 AND PreisgrpNr = 2 AND ArtikelNr = a.ArtikelNr) AS 'Preis III/2'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = 3 AND ArtikelNr = a.ArtikelNr) AS 'Preis 3'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 2 AND PreisgrpNr = 3 AND ArtikelNr = a.ArtikelNr) AS 'Preis II/3'," & vbNewLine _
                            & "(SELECT Vk_preis_eur FROM FK_Preismatrix WHERE MengeNr = 3 AND PreisgrpNr = 3 AND ArtikelNr = a.ArtikelNr) AS 'Preis III/3'" & vbNewLine _
                            & "FROM FK_Artikel a WHERE WarengrpNr IN (" & lstWarengrp.Tag & ")"
                        ' The WHERE clause already exists, so the web-shop filter is appended with
                        ' AND.
                        If chkExpNurInternetartikel.Checked = True Then
                            Sql = Sql & " AND bStatus_WebShop = 1"
                        End If
                        ArtikelExportCSV(FixTable(lc.GetTable(Sql), True), selectedProfile.SpecialCodeInfoString, "artikel.csv")
                    End If
                    AddLog("Artikel wurden erfolgreich exportiert", "", LogIcons.Info)
                Case Type.Kundenexport
                    ' The client CSV export is a single call; the bar maximum of 6 is left to
                    ' ClientExportCSV's own progress steps.
                    frmMain.barFiles.Maximum = 6
                    'Kunden exportieren
                    AddLog(txtExportDir.Text & " wird verwendet", "", LogIcons.Info)
                    ClientExportCSV(FixTable(GetClients, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", ""))
                    AddLog("Kunden wurden erfolgreich exportiert", "", LogIcons.Info)
                Case Type.Orderexport
                    frmMain.barFiles.Maximum = 6
                    'Aufträge exportieren
                    AddLog(rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", "") & " wird verwendet", "", LogIcons.Info)
                    ' With createPDF set, orders are printed to PDF instead of being exported to
                    ' CSV. The target folder is stored in AuftragsExPDFDir before any order is
                    ' printed.
                    If selectedProfile.createPDF Then
                        selectedProfile.AuftragsExPDFDir = rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", "")
                        ' The "Kennung" of the order-type combo is pasted directly after IN, so
                        ' that value must already contain the parentheses. The date range covers
                        ' whole days from 00:00:00 to 23:59:59. Quotes in the client number are
                        ' doubled before it is used as a LIKE pattern.
                        Sql = "Select * FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " And Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND KundenNr LIKE '" & Convert.ToString(cmbClient.SelectedItem("KundenNr")).Replace("'", "''") & "'"
                        If cmbAuftragsNr.Text <> "alle Aufträge" Then
                            Sql = Sql & " AND AuftragsNr = '" & cmbAuftragsNr.Text.Replace("'", "''") & "'"
                        End If
                        For Each orderrow As DataRow In FixTable(lc.GetTable(Sql), True).Rows
                            ' An order is printed when it has a BestellNr and is either still
                            ' unprinted or was picked by number. Example: an already printed order
                            ' is skipped in a bulk run but printed again when chosen explicitly.
                            ' And, not AndAlso, is used, so both sides are always evaluated.
                            If Not String.IsNullOrEmpty(orderrow.Item("BestellNr")) And (orderrow.Item("bStatus_gedruckt") = 0 Or Sql.Contains(" AND AuftragsNr ")) Then
                                Select Case orderrow.Item("AuftragsKennung")
                                    ' Each order type uses its own template from the profile.
                                    ' After a successful print the order is flagged as printed, so
                                    ' later bulk runs skip it.
                                    Case IPlugin.Ordertype.Lieferschein
                                        If frmTransferImport.PrintWithFOP(orderrow.Item("AuftragsNr"), orderrow.Item("AuftragsKennung"), selectedProfile.FOPLieferscheinVorlage, selectedProfile.LexwareDatabase, "") Then
                                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gedruckt = 1 WHERE AuftragsKennung = '" & orderrow.Item("AuftragsKennung") & "' AND AuftragsNr = '" & Convert.ToString(orderrow.Item("AuftragsNr")).Replace("'", "''") & "'")
                                            AddLog("PDF zu Auftrag " & orderrow.Item("AuftragsNr") & " erzeugt", "", LogIcons.Success)
                                        Else
                                            AutoExportError = True
                                            AddLog("Fehler bei Erzeugung der PDF, Auftrag " & orderrow.Item("AuftragsNr"), "", LogIcons.Error)
                                        End If
                                    Case IPlugin.Ordertype.Rechnung
                                        If frmTransferImport.PrintWithFOP(orderrow.Item("AuftragsNr"), orderrow.Item("AuftragsKennung"), selectedProfile.FOPRechnungVorlage, selectedProfile.LexwareDatabase, "") Then
                                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gedruckt = 1 WHERE AuftragsKennung = '" & orderrow.Item("AuftragsKennung") & "' AND AuftragsNr = '" & Convert.ToString(orderrow.Item("AuftragsNr")).Replace("'", "''") & "'")
                                            AddLog("PDF zu Auftrag " & orderrow.Item("AuftragsNr") & " erzeugt", "", LogIcons.Success)
                                        Else
                                            AutoExportError = True
                                            AddLog("Fehler bei Erzeugung der PDF, Auftrag " & orderrow.Item("AuftragsNr"), "", LogIcons.Error)
                                        End If
                                    Case IPlugin.Ordertype.Rechnungskorrektur
                                        If frmTransferImport.PrintWithFOP(orderrow.Item("AuftragsNr"), orderrow.Item("AuftragsKennung"), selectedProfile.FOPRechnungskorrekturVorlage, selectedProfile.LexwareDatabase, "") Then
                                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gedruckt = 1 WHERE AuftragsKennung = '" & orderrow.Item("AuftragsKennung") & "' AND AuftragsNr = '" & Convert.ToString(orderrow.Item("AuftragsNr")).Replace("'", "''") & "'")
                                            AddLog("PDF zu Auftrag " & orderrow.Item("AuftragsNr") & " erzeugt", "", LogIcons.Success)
                                        Else
                                            AutoExportError = True
                                            AddLog("Fehler bei Erzeugung der PDF, Auftrag " & orderrow.Item("AuftragsNr"), "", LogIcons.Error)
                                        End If
                                    ' Any other order type counts as an error, and no PDF is made.
                                    Case Else
                                        AutoExportError = True
                                        AddLog("Erstellung einer PDF dieses Auftragstyps ist nicht implementiert", "", LogIcons.Error)
                                End Select
                            ElseIf orderrow.Item("bStatus_gedruckt") = 0 Then
                                AutoExportError = True
                                AddLog("Bestellnummer im Auftrag " & orderrow.Item("AuftragsNr") & " ist nicht angegeben", "", LogIcons.Error)
                            End If
                        Next
                    Else
                        ' OrderExportCSV returns whether the export succeeded. The date range is
                        ' saved only on success, so a failed run keeps the previous saved range.
                        If OrderExportCSV(FixTable(GetOrders, True), rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", "")) Then
                            rw.Save("ExportOrderTimeEnd", dateTo.Value, "")
                            rw.Save("ExportOrderTimeStart", dateFrom.Value, "")
                            AddLog("Aufträge wurden erfolgreich exportiert", "", LogIcons.Info)
                            ' For special codes 1029 and 1030 the pickers are reset after saving,
                            ' to January 1 of the current year through today at 23:59:59. That end
                            ' time is 86399 seconds after midnight, one second before the next
                            ' day.
                            If selectedProfile.SpecialCode.Contains("1029") Or selectedProfile.SpecialCode.Contains("1030") Then
                                dateFrom.Value = New DateTime(Now.Year, 1, 1)
                                dateTo.Value = Now.Date.AddSeconds(86399)
                            End If
                            ' Called after the range is saved and possibly reset, so the figure it
                            ' produces follows the current picker values.
                            GetOrderCount()
                        Else
                            AutoExportError = True
                            AddLog("Aufträge wurden nicht exportiert", "", LogIcons.Error)
                        End If

                    End If
                Case Type.Lagermiete
                    ' Saves the order-type index and the billing article number, so the rent
                    ' export reopens with the same choices.
                    rw.Save("CmbAuftragsartMiete", CmbAuftragsartMiete.SelectedIndex, "")
                    rw.Save("txtArtikelNrMiete", txtArtikelNrMiete.Text, "")
                    ' Looks up the selected supplier together with the customer whose number
                    ' equals the supplier's KundenNr_beim_Lieferanten. Each matching row yields at
                    ' most one order.
                    For Each kunde As DataRow In lc.GetTable("SELECT l.LieferantenNr, k.KundenNr FROM FK_Lieferant l, FK_Kunde k WHERE l.KundenNr_beim_Lieferanten = k.KundenNr AND l.LieferantenNr = '" & Convert.ToString(CmbKundeLieferantMiete.SelectedItem("LieferantenNr")).Replace("'", "''") & "'").Rows
                        Dim Auftrag As IPlugin.Order = Nothing
                        ' The order type is the combo's SelectedIndex, so the item order in that
                        ' combo must match the Ordertype numbering.
                        Auftrag.Ordertype = CmbAuftragsartMiete.SelectedIndex
                        Auftrag.CustomerID = kunde("KundenNr")
                        Auftrag.Items = New Collection
                        ' Lists the distinct article numbers that have batch journal entries tied
                        ' to this supplier's orders of kind 16.
                        Dim dtChargenartikel As DataTable = FixTable(lc.GetTable("SELECT DISTINCT(j.szArtikelNr) AS szArtikelNr FROM FK_SerienNr s, FK_LagerjournalSerienNr js, FK_LagerJournal j, FK_Auftrag a WHERE a.AuftragsKennung = j.lAuftragsKennung AND a.AuftragsNr = j.szAuftragNr AND js.lLagerjournalID = j.lNr AND s.lID = js.lSerienNrID AND a.AuftragsKennung = 16 AND a.LieferantenNr = '" & Convert.ToString(kunde("LieferantenNr")).Replace("'", "''") & "'"), False)
                        AddLog("Lieferant " & kunde("LieferantenNr") & ", " & dtChargenartikel.Rows.Count & " Chargenartikel mit Wareneingängen", "", LogIcons.Info)
                        For Each artikelRow As DataRow In dtChargenartikel.Rows
                            Dim Artikel As IPlugin.Item = Nothing
                            ' Every rented article is billed under the one article number from
                            ' txtArtikelNrMiete. The real article number and the pallet periods go
                            ' into Desc.
                            Artikel.ItemNo = txtArtikelNrMiete.Text
                            Artikel.Desc = "Artikel: " & artikelRow("szArtikelNr") & vbNewLine
                            ' Collects every batch number journaled for this article. Each batch
                            ' is treated as one pallet below.
                            Dim dtChargen As DataTable = FixTable(lc.GetTable("SELECT DISTINCT(s.szSerienNr) FROM FK_SerienNr s, FK_LagerjournalSerienNr js, FK_LagerJournal j WHERE js.lLagerjournalID = j.lNr AND s.lID = js.lSerienNrID AND j.szArtikelNr = '" & Convert.ToString(artikelRow("szArtikelNr")).Replace("'", "''") & "'"), False)
                            For Each Charge As DataRow In dtChargen.Rows
                                ' Sorting by tsAktion makes the first row the pallet's first
                                ' movement and the last row its latest one.
                                Dim dtPalettenJournal As DataTable = FixTable(lc.GetTable("SELECT * FROM FK_SerienNr s, FK_LagerjournalSerienNr js, FK_LagerJournal j WHERE js.lLagerjournalID = j.lNr AND s.lID = js.lSerienNrID AND j.szArtikelNr = '" & Convert.ToString(artikelRow("szArtikelNr")).Replace("'", "''") & "' AND s.szSerienNr = '" & Convert.ToString(Charge("szSerienNr")).Replace("'", "''") & "' ORDER BY s.szSerienNr, j.tsAktion"), False)
                                If dtPalettenJournal IsNot Nothing AndAlso dtPalettenJournal.Rows.Count > 0 Then
                                    Dim DatumStart As Date = CDate(dtPalettenJournal.Rows(0).Item("tsAktion")).Date
                                    Dim DatumEnde As Date = CDate(dtPalettenJournal.Rows(dtPalettenJournal.Rows.Count - 1).Item("tsAktion")).Date
                                    ' The free quantity on the last journal row tells whether the
                                    ' pallet is still in stock. If any remains, the stay is
                                    ' counted up to the end of the chosen period.
                                    Dim RestMenge As Double = dtPalettenJournal.Rows(dtPalettenJournal.Rows.Count - 1).Item("dftMengeFrei")
                                    If RestMenge > 0 Then
                                        'Wenn Rest vorhanden, für das neue Datum die Tage berechnen
                                        DatumEnde = DateTimePickerTo.Value.Date
                                    End If
                                    ' Clips the stay to the chosen period. Example: pallet from
                                    ' 03.05 to 20.05 with period 01.05–31.05 gives 03.05–20.05,
                                    ' and 17 + 1 = 18 days.
                                    Dim dtTo As Date = {DatumEnde, DateTimePickerTo.Value.Date}.Min()
                                    Dim dtFrom As Date = {DatumStart, DateTimePickerFrom.Value.Date}.Max()
                                    Dim ZaehlTage As Integer = DateDiff(DateInterval.Day, dtFrom, dtTo) + 1
                                    ' A pallet that left before the period started gives dtTo
                                    ' before dtFrom. Example: 20.04 against 01.05 gives -11 + 1 =
                                    ' -10, and the pallet is skipped.
                                    If ZaehlTage > 0 Then
                                        AddLog("Artikel " & artikelRow("szArtikelNr") & ",Tage: " & ZaehlTage & ", Palette: " & Charge("szSerienNr") & ", Lieferant: " & kunde("LieferantenNr"), "", LogIcons.Info)
                                        Artikel.Desc += dtFrom.ToString("dd.MM.yyyy") & " - " & dtTo.ToString("dd.MM.yyyy") & ", Tage: " & ZaehlTage & ", Palette: " & Charge("szSerienNr") & vbNewLine
                                        ' Days are summed over all pallets of the article, so the
                                        ' order quantity is in pallet-days.
                                        Artikel.OrderQuantity += ZaehlTage
                                    End If
                                End If
                            Next
                            ' Articles with no counted days are not added, which keeps
                            ' zero-quantity lines out of the order.
                            If Artikel.OrderQuantity > 0 Then
                                Artikel.EinzelpreisAusLexware = True
                                AddLog("Artikel: " & artikelRow("szArtikelNr") & ", für Artikel " & Artikel.ItemNo & " resultierende Gesamtmenge: " & Artikel.OrderQuantity, "", LogIcons.Info)
                                Auftrag.Items.Add(Artikel)
                            End If
                        Next
                        ' Only orders with at least one line are passed on. They are handed to
                        ' frmTransferImport.Order with the Standard status.
                        If Auftrag.Items.Count > 0 Then
                            'Auftrag übergeben
                            frmTransferImport.Order(Auftrag, 0, frmTransferImport.Statustypes.Standard, "")
                        End If
                    Next
            End Select
        End If
        Finally
        ' This runs on success, on early end and on exceptions inside the Try alike, hiding both
        ' bars and re-enabling the groups that were disabled before the Try.
        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
        grpStart.Enabled = True
        GroupBox1.Enabled = True
        grpOrders.Enabled = True
        grpArtikel.Enabled = True
        grpClients.Enabled = True
        End Try

    End Sub

End Class
