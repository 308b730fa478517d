Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports RenriRel.My

''' <summary>
''' The export pages: each opens in frmMain for its FileType, reads the company's documents
''' and writes its file from its button.
''' </summary>
Public Class ExportPagesTests

    ''' <summary>
    ''' Customers K1 (EU VAT ID) and 083, supplier L1, article A1 with goods number and packs S1/S2,
    ''' labour L1; invoice RG 1001, confirmation AB 1002, purchase order B 2001 and delivery note
    ''' LS 3001 (pack S2), each with 2 × A1 of which 0.5 delivered.
    ''' </summary>
    Private Sub Documents()
        Dim jetzt = Now.ToString("yyyy-MM-dd HH:mm:ss")
        For Each k In {({1, "K1", "Muster GmbH", "ATU1234567"}), ({2, "083", "Zentrale AG", ""})}
            TestProgram.Insert("FK_Kunde", "SheetNr", k(0), "KundenNr", k(1), "Matchcode", k(1), "Anschrift_Firma", k(2), "Kontierung_EG_ID_Nr", k(3), "Anschrift_Anrede", "", "Anschrift_Vorname", "Max", "Anschrift_Name", "Meier", "Anschrift_Zusatz", "", "Anschrift_Strasse", "Weg", "Anschrift_HausNr", "1", "Anschrift_Plz", "1010", "Anschrift_Ort", "Wien", "Konditionen_Zahlungsbedingung", If(k(1) = "K1", "sofort", ""), "Anschrift_Land", "Österreich")
        Next
        TestProgram.Insert("FK_Lieferant", "LieferantenNr", "L1", "Matchcode", "Lieferant")
        TestProgram.Insert("FK_Zahlungsbed", "Name", "sofort", "ZahlungszielTage", 10)
        TestProgram.Insert("FK_Artikel", "SheetNr", 7, "ArtikelNr", "A1", "Bezeichnung", "Tabletten", "Einheit", "Stk", "WarengrpNr", 1, "fSerienChargenNr", 1, "szUserdefined1", "30049000")
        TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "MengeNr", 1, "PreisgrpNr", 1, "Vk_preis_eur", 9.5)
        TestProgram.Insert("FK_Lohnleistung", "szNr", "L1", "szBezeichnung", "Montage", "dftPreis", 50)
        For Each d In {({3, "1001", 11, "K1"}), ({1, "1002", 14, "K1"}), ({5, "2001", 12, "K1"}), ({2, "3001", 13, "x"})}
            TestProgram.Insert("FK_Auftrag", "AuftragsKennung", d(0), "AuftragsNr", d(1), "SheetNr", d(2), "szUserdefined1", d(3), "KundenNr", "K1", "LieferantenNr", "L1", "Anschrift_Firma", "Muster GmbH", "Anschrift_Name", "Meier", "Datum_erfassung", jetzt, "System_created", jetzt, "tsLieferTermin", jetzt, "Verweis_weiter_in_nr", 0, "Texte_Kopftext", "Kopf", "Texte_Fusstext", "DHL")
            TestProgram.Insert("FK_AuftragPos", "AuftragsKennung", d(0), "AuftragsNr", d(1), "LNr", 1, "PosTyp", 0, "ArtikelNr", "A1", "Artikel_Bezeichnung", "Tabletten", "Artikel_Menge", 2, "Artikel_kg_Einheit", 0.75, "Summen_netto_nach_Aufrab", 19, "Summen_ust_proz", 19, "Saldo_Menge_geliefert", 0.5, "tsLieferRueckstand", jetzt)
        Next
        TestProgram.Insert("FK_SerienNr", "lID", 1, "lArtikelID", 7, "szSerienNr", "251231|L1|S1")
        TestProgram.Insert("FK_SerienNr", "lID", 2, "lArtikelID", 7, "szSerienNr", "251231|L1|S2")
        TestProgram.Insert("FK_SerNrAuftPos", "lID", 1, "lSerienNrID", 2, "szAuftragsNr", "3001", "lAuftragsKennung", 2)
    End Sub

    ''' <summary>Starts the program for ft on a new company with the documents and shows the export page.</summary>
    Private Function Open(ft As Main.FileType, Optional p As Profile = Nothing) As frmMain
        p = If(p, New Profile)
        p.LexwareDatabase = "Exp" & Guid.NewGuid.ToString("N")
        Dim frm = TestProgram.Start(ft, p)
        Documents()
        frm.ExportToolStripMenuItem.PerformClick()
        Assert.True(Lictype.FormExport.Visible)
        Return frm
    End Function

    Private Function Log(lst As ListView) As String
        Return String.Join(" ", lst.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
    End Function

    ''' <summary>Answers the next file dialog with file, as a user who types it and clicks OK.</summary>
    Private Sub Answer(dialog As FileDialog, file As String)
        dialog.FileName = file
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal)
                               If f Is Nothing Then Return
                               t.Dispose()
                               If f.AcceptButton Is Nothing Then f.Close() Else f.AcceptButton.PerformClick()
                           End Sub
        t.Start()
    End Sub

    Private Function Value(ws As IXLWorksheet, column As String, Optional headRow As Integer = 1) As String
        Return ws.Row(headRow).CellsUsed(Function(c) c.GetString = column).First.CellBelow.GetString
    End Function

    Private Function Vorlage(dir As String) As String
        Vorlage = Path.Combine(dir, "Vorlage.xlsx")
        Using wb As New XLWorkbook
            For i = 1 To 4 : wb.AddWorksheet("T" & i) : Next
            wb.SaveAs(Vorlage)
        End Using
    End Function

    <Fact>
    Public Sub ExcelExportWritesMasterDataAndAnOrderIntoCopiesOfTheTemplate()
        Dim dir = TestProgram.NewFolder()
        Dim frm = Open(Main.FileType.ExcelCSVImport)
        Dim page = MyProject.Forms.frmTransferExcelExport
        Try
            Assert.Same(page, Lictype.FormExport)
            page.txtExcelVorlage.Text = Vorlage(dir) : page.txtExportDir.Text = dir
            page.cmbExportType.SelectedIndex = 0
            page.btnExport.PerformClick()
            page.dateFrom.Value = Today : page.dateTo.Value = Today.AddDays(1)
            page.cmborderType.SelectedIndex = 4
            page.cmbExportType.SelectedIndex = 1
            page.btnExport.PerformClick()
            Using wb As New XLWorkbook(Path.Combine(dir, "Stammdaten.xlsx"))
                Assert.Equal("A1", Value(wb.Worksheet(2), "ArtikelNr"))
                Assert.Equal("9.5", Value(wb.Worksheet(2), "Vk_preis_eur").Replace(",", "."))
                Assert.Equal("Montage", Value(wb.Worksheet(3), "szBezeichnung"))
                Assert.Equal("K1", Value(wb.Worksheet(4), "KundenNr"))
            End Using
            Using wb As New XLWorkbook(Path.Combine(dir, "RG1001.xlsx"))
                Assert.Equal("1001", Value(wb.Worksheet(1), "AuftragsNr"))
                Assert.Equal("A1", Value(wb.Worksheet(1), "ArtikelNr", 4))
            End Using
            Assert.DoesNotContain("nicht exportiert", Log(page.lstLog))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DeliveryBacklogWorkbookListsTheOpenQuantitiesOfConfirmedOrdersPerCustomer()
        Dim dir = TestProgram.NewFolder()
        Dim frm = Open(Main.FileType.ExcelCSVImport, New Profile With {.SpecialCode = "1063"})
        Dim page = MyProject.Forms.frmTransferExcelExport
        Try
            page.txtExcelVorlage.Text = Vorlage(dir) : page.txtExportDir.Text = dir
            page.dateFrom.Value = Today : page.dateTo.Value = Today.AddDays(1)
            page.btnExport.PerformClick()
            Using wb As New XLWorkbook(Path.Combine(dir, "Lieferrückstand-" & Today.ToString("yyyyMMdd") & ".xlsx"))
                Dim ws = wb.Worksheet(1)
                Assert.Equal("K1", ws.Cell(1, 1).GetString)
                Assert.Equal({"1002", "A1", "1.5"}, {ws.Cell(2, 1).GetString, ws.Cell(2, 3).GetString, ws.Cell(2, 6).GetString.Replace(",", ".")})
            End Using
        Finally
            frm.Close()
        End Try
    End Sub

    ''' <summary>Sets the IDEV page and exports the month into file from btnImport.</summary>
    Private Function IDEV(freifeld As Integer, file As String) As frmTransferIDEVExport
        Dim page = MyProject.Forms.frmTransferIDEVExport
        Assert.Same(page, Lictype.FormExport)
        page.cmbFinAmt.SelectedIndex = 4 : page.txtSteuerNr.Text = "5133081508159" : page.txtUnterscheidungsnummer.Text = "001"
        page.cmbUrsprung.SelectedIndex = 8 : page.cmbArtdGesch.SelectedIndex = 0 : page.cmbVerkehrszweig.SelectedIndex = 2
        page.cmbWarenNrFreifeld.SelectedIndex = freifeld : page.DateTimePickerFrom.Value = Today : page.cmbEA.SelectedIndex = 0
        Answer(page.SaveFileDialog, file)
        page.btnImport.PerformClick()
        Return page
    End Function

    <Fact>
    Public Sub IntrastatFileListsTheMonthsInvoicePositionsToCustomersWithAnEUVatId()
        Dim file = Path.Combine(TestProgram.NewFolder(), "idev.csv")
        Dim frm = Open(Main.FileType.IDEV)
        Try
            IDEV(0, file)
            Dim lines = IO.File.ReadAllLines(file, Encoding.Default)
            Assert.Equal(2, lines.Length)
            Assert.Equal(Today.ToString("MM;yyyy") & ";05;5133081508159;001;30049000;11;3;AT;09;ATU1234567;2;19", lines(1))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub IntrastatWithAnEmptyGoodsNumberFieldLogsTheArticleAndDeletesTheFile()
        Dim file = Path.Combine(TestProgram.NewFolder(), "idev.csv")
        Dim frm = Open(Main.FileType.IDEV)
        Try
            Dim page = IDEV(1, file)
            Assert.Contains("Artikel A1 hat keine Warennummer", Log(page.lstLog))
            Assert.Contains("Datei wird gelöscht", Log(page.lstLog))
            Assert.False(IO.File.Exists(file))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub MeiappsExportWritesArticlesCustomersAndOrdersAsXml()
        Dim dir = TestProgram.NewFolder()
        Dim frm = Open(Main.FileType.MeiappsXML)
        Dim page = MyProject.Forms.frmTransferMeiappsExport
        Try
            Assert.Same(page, Lictype.FormExport)
            page.txtExportDir.Text = dir
            page.cmbExportType.SelectedIndex = 0 : page.btnExport.PerformClick()
            page.cmbExportType.SelectedIndex = 1 : page.btnExport.PerformClick()
            page.dateFrom.Value = Today : page.dateTo.Value = Today.AddDays(1) : page.cmborderType.SelectedIndex = 4
            page.cmbExportType.SelectedIndex = 2 : page.btnExport.PerformClick()
            Assert.Equal({"Tabletten;A1;Stk;9.5;;19"}, IO.File.ReadAllLines(Path.Combine(dir, "Material")))
            Dim vcards = XDocument.Load(Path.Combine(dir, "adressbuch")).Descendants.Where(Function(e) e.Name.LocalName = "vcard")
            Assert.Equal("K1", Assert.Single(vcards).Elements.First(Function(e) e.Name.LocalName = "x-nr").Value)
            Dim bericht = XDocument.Load(Path.Combine(dir, "RG1001.xml")).Root
            Assert.Equal("1001", bericht.Element("berichtNr").Value)
            Assert.Equal("A1", bericht.Element("materialeintrag").Element("artikelnr").Value)
        Finally
            frm.Close()
        End Try
    End Sub

    Private Function Table(file As String, sql As String) As DataTable
        Using c As New SQLiteConnection("Data Source=" & file), a As New SQLiteDataAdapter(sql, c)
            Dim t As New DataTable
            a.Fill(t)
            Return t
        End Using
    End Function

    <Fact>
    Public Sub Invoice2goDatabaseGetsArticlesOrdersAndCustomersInTheIOSTables()
        Dim file = Path.Combine(TestProgram.NewFolder(), "i2g.sqlite")
        Dim frm = Open(Main.FileType.Invoice2go)
        Dim page = MyProject.Forms.frmTransferSQLiteExport
        Try
            Assert.Same(page, Lictype.FormExport)
            page.chkExportItems.Checked = True : page.chkOrderExport.Checked = True : page.chkClientExport.Checked = True
            page.chkRG.Checked = True : page.chkAG.Checked = False : page.chkAB.Checked = False : page.chkGS.Checked = False
            page.cmbItemPriceGroup.SelectedIndex = 0 : page.DateTimePicker.Value = Today.AddDays(-1)
            TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 3, "AuftragsNr", "9", "SheetNr", 15, "BestellNr", "9", "KundenNr", "K1", "System_created", Now, "Verweis_weiter_in_nr", 0)
            TestProgram.Insert("FK_AuftragPos", "AuftragsKennung", 3, "AuftragsNr", "9", "LNr", 2, "PosTyp", 3, "PosText", "Hinweis", "Artikel_Menge", 0, "Summen_netto_nach_Aufrab", 0)
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET BestellNr = '10' WHERE AuftragsNr = '1001'")
            Answer(page.SaveFileDialog, file)
            page.btnImport.PerformClick()
            Assert.Contains("Datenbankexport für Invoice2go erfolgreich abgeschlossen", Log(page.lstLog))
            Assert.Equal(9.5, Table(file, "SELECT rate FROM product WHERE code = 'A1'").Rows(0)(0))
            Assert.Equal("inv", Table(file, "SELECT type FROM document WHERE documentNumber = 1001").Rows(0)(0))
            Assert.Equal(2.0, Table(file, "SELECT quantity FROM item WHERE code = 'A1'").Rows(0)(0))
            Assert.Equal(2, Table(file, "SELECT * FROM contact").Rows.Count)
            ' Invoices 9 and 1001 carry the order numbers 9 and 10: the device counts on from 10, not
            ' from 9; the text position without a quantity gets rate 0.
            Assert.Equal("11", Table(file, "SELECT value FROM keyValue WHERE keyID = 'invCounter'").Rows(0)(0))
            Assert.Equal(1L, Table(file, "SELECT rate = 0 FROM item WHERE code = 'NL'").Rows(0)(0))
        Finally
            frm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' frmTransferMobilExport exports only under licence type 5 (Invoice2go), whose page is
    ''' frmTransferSQLiteExport, so LexMOBIL offers no export.
    ''' </summary>
    <Fact>
    Public Sub LexMobilOffersNoExportPage()
        Dim frm = TestProgram.Start(Main.FileType.LexMOBIL)
        Try
            Assert.False(frm.ExportToolStripMenuItem.Available)
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OpencofaktExportWritesThePurchaseOrdersAndMarksThemExported()
        Dim dir = TestProgram.NewFolder()
        Dim frm = Open(Main.FileType.opencofakt)
        Dim page = MyProject.Forms.frmTransferCSExport
        Try
            Assert.Same(page, Lictype.FormExport)
            page.txtExportDir.Text = dir
            page.dateFrom.Value = Today
            page.cmbClient.SelectedIndex = 0
            page.btnExport.PerformClick()
            Dim auftrag = XDocument.Load(Path.Combine(dir, "auftrag.xml")).Root.Element("auftrag")
            Assert.Equal("2001", auftrag.Element("kundenbestellnr").Value)
            Assert.Equal("K1", auftrag.Element("lieferkunde").Value)
            Assert.Equal("Muster GmbH", auftrag.Element("lieferanschrift").Element("name1").Value)
            Assert.Equal("Zentrale AG", auftrag.Element("rechnungsanschrift").Element("name1").Value)
            Assert.Equal("30049000", auftrag.Element("positionen").Element("position").Element("artikelnr").Value)
            Assert.Equal(1L, lc.GetValue("SELECT bStatus_exportiert FROM FK_Auftrag WHERE AuftragsKennung = 5"))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SecurPharmStatusIsSetForOnePackAndForTheSerialRowsOfADeliveryNote()
        Dim port = TestProgram.FreePort()
        Using server As New SecurPharmServer(port)
            server.AddPack("A1", "L1", "251231", "S1") : server.AddPack("A1", "L1", "251231", "S2")
            Dim frm = Open(Main.FileType.gallatec, New Profile With {.securPharmauthServer = server.AuthServer, .securPharmAPIServer = server.APIServer, .SpecialCodeInfoString = "1", .Exportpath = TestProgram.NewFolder()})
            Dim page = MyProject.Forms.frmTransferExportgallatec
            Try
                Assert.Same(page, Lictype.FormExport)
                page.cmbSN.SelectedIndex = 0 : page.cmbPharmStatusPack.SelectedIndex = 0
                page.btnStatusSetzen.PerformClick()
                Assert.Equal("DISPENSE", server.State("A1", "S1"))
                page.btnRefresh.PerformClick()
                page.cmbPharmStatus.SelectedIndex = 2
                page.btnExport.PerformClick()
                Assert.Equal("EXPORT", server.State("A1", "S2"))
                Assert.StartsWith("gemeldet", lc.GetValue("SELECT szUserdefined1 FROM FK_Auftrag WHERE AuftragsNr = '3001'"))
                Assert.True(lc.CheckExistance("SELECT * FROM FK_AuftragNotizKontakt WHERE lAuftragID = 13"))
            Finally
                frm.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' An opencofakt export whose FTP server is down reports that the orders were not exported and
    ''' keeps the start date, so the next export still finds them.
    ''' </summary>
    <Fact>
    Public Sub OpencofaktExportToAnFtpServerThatIsDownIsNotReportedAsDone()
        Dim port = TestProgram.FreePort()
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TormeLio", System.Windows.Forms.Application.ProductName, "tmp"))
        Dim frm = Open(Main.FileType.opencofakt)
        Dim page = MyProject.Forms.frmTransferCSExport
        Try
            page.txtExportDir.Text = $"ftp://renri:geheim@127.0.0.1:{port}/"
            page.dateFrom.Value = Today
            page.cmbClient.SelectedIndex = 0
            page.btnExport.PerformClick()
            Assert.Contains("Aufträge wurden nicht exportiert", Log(page.lstLog))
            Assert.Equal(Today, page.dateFrom.Value)
            Assert.Equal(0L, lc.GetValue("SELECT bStatus_exportiert FROM FK_Auftrag WHERE AuftragsKennung = 5"))
        Finally
            frm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The gallatec statistics list the delivery notes reported today in the profile's marker field
    ''' (here szUserdefined3), up to and including the end day.
    ''' </summary>
    <Fact>
    Public Sub GallatecStatisticsListTodaysReportedDeliveryNotesFromTheProfilesMarkerField()
        Dim dir = TestProgram.NewFolder(), file = Path.Combine(dir, "ngda_" & Today.ToString("yyyy_MM_dd") & "-" & Today.ToString("yyyy_MM_dd") & ".csv")
        rw.Save("SaveDir", dir, "")
        Dim frm = Open(Main.FileType.gallatec, New Profile With {.SpecialCodeInfoString = "3", .Exportpath = TestProgram.NewFolder()})
        Dim page = MyProject.Forms.frmTransferExportgallatec
        Try
            lc.ExecuteNonQuery("UPDATE FK_Artikel SET szUserdefined5 = 'PC7' WHERE ArtikelNr = 'A1'")
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined3 = 'gemeldet, " & Today.ToString("yyyy-MM-dd") & "' WHERE AuftragsNr = '3001'")
            page.dateFrom.Value = Today : page.dateTo.Value = Today
            Answer(page.SaveFileDialog, file)
            page.btnStatistikExport.PerformClick()
            Assert.Contains(IO.File.ReadAllLines(file), Function(line) line.StartsWith("3001;A1;PC7;"))
        Finally
            frm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' An EDI profile that exports by customer group lists, with the order-number filter set, only
    ''' the group's invoice that carries that order number.
    ''' </summary>
    <Fact>
    Public Sub EdiExportByCustomerGroupListsOnlyTheOrdersOfTheChosenOrderNumber()
        Dim settings = {"akennung", "2", "cmbExportartEDI", "0", "ExportOrderTimeStart", Today.ToString, "chkGLNonly", "False"}
        For i = 0 To settings.Length - 1 Step 2
            rw.Save(settings(i), settings(i + 1), "")
        Next
        Dim p As New Profile With {.LexwareDatabase = "Exp" & Guid.NewGuid.ToString("N"), .OrderEDIExportBearbeiter = True, .chkExport_nach_Kundengruppen = True, .Export_nach_Kundengruppen = {4}, .OrderExportmarkierungsfreifeld = 5}
        Dim frm = TestProgram.Start(Main.FileType.EDI, p)
        TestProgram.Insert("FK_Kunde", "KundenNr", "K1", "lKundengruppenID", 4)
        For Each n In {"1000", "1001"}
            TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 3, "AuftragsNr", n, "KundenNr", "K1", "BestellNr", "B-" & n, "Anschrift_Ort", "Ort", "Datum_erfassung", Now)
        Next
        frm.ExportToolStripMenuItem.PerformClick()
        Dim page = MyProject.Forms.frmTransferEDIExport
        Try
            page.chkEDIVorauswahlBestellnummer.Checked = True
            page.txtEDIVorauswahlBestellnummer.Text = "B-1001"
            Assert.Equal({"1001"}, page.cmbEDIAuftragsnummer.Items.Cast(Of DataRowView).Select(Function(r) CStr(r("AuftragsNr"))))
        Finally
            frm.Close()
        End Try
    End Sub
End Class
