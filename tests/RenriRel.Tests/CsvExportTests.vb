Imports PdfSharp.Pdf.IO
Imports System.IO
Imports RenriRel.My

''' <summary>
''' The CSV export page (frmTransfercsvExport) on a company filled through the program's own
''' writers: article A1 (Lexware.CreateItem), customer 10000 (Lexware.CreateClient) and invoice 1000
''' (frmTransferImport.Order).
''' </summary>
Public Class CsvExportTests
    Implements IDisposable
    Private frm As frmMain, page As frmTransfercsvExport, dir As String, kd As String

    ''' <summary>Starts frmMain with the FileType, fills the company, opens the export page by its menu.</summary>
    Private Sub Open(ft As Main.FileType, Optional p As Profile = Nothing, Optional more As Action = Nothing)
        rw.Save("SelectedExportType", 0, "") : rw.Save("SelectedExportOrderType", 4, "") : rw.Save("SelectedExportOrderTypeZusatz", 0, "")
        rw.Save("ExportOrderTimeStart", Now.Date, "") : rw.Save("ExportOrderTimeEnd", Now.Date.AddSeconds(86399), "")
        p = If(p, New Profile)
        p.LexwareDatabase = "Csv" & Guid.NewGuid.ToString("N") : p.Standardsteuer = 19 : p.ItemWrGrpkurzChk = True : p.OrderItemNoChk = True
        p.TableFormat = Profile.tblFormat.AuftragProExcelZeile : p.csvType = Profile.csvTypelist.semikolongetrennt
        frm = TestProgram.Start(ft, p)
        Dim lx As New Lexware
        For Each a In {"A1", "MIETE"}
            lx.CreateItem(New IPlugin.Item With {.ItemNo = a, .Name = "Schraube", .Matchcode = a, .Einzelpreis = 11.9, .Einheit = "Stk", .Warengruppe_kurz = "STD", .Desc = "lang;text"})
        Next
        Dim adr As New IPlugin.Address With {.Company = "Muster GmbH", .LastName = "Muster", .Street = "Weg 1", .PostCode = "12345", .City = "Ort", .Country = "Deutschland", .Telephone = "0123", .eMail = "m@example.test", .SteuerbareUmsaetze = True}
        kd = lx.CreateClient(adr, adr, Nothing, Nothing)
        For Each t In {IPlugin.Ordertype.Rechnung, IPlugin.Ordertype.Angebot}
            Dim o As New IPlugin.Order With {.CustomerID = kd, .Ordertype = t, .BillingAddress = adr, .ShippingAddress = adr, .Items = New Collection, .OrderDate = Now}
            o.Items.Add(New IPlugin.Item With {.ItemNo = "A1", .OrderQuantity = 2, .Einzelpreis = 11.9})
            MyProject.Forms.frmTransferImport.Order(o, 1)
        Next
        If more IsNot Nothing Then more()
        frm.ExportToolStripMenuItem.PerformClick()
        page = MyProject.Forms.frmTransfercsvExport
        Assert.True(page.Visible AndAlso page.Parent Is frm.pnlPage, "Exportseite nicht in frmMain geöffnet")
        dir = TestProgram.NewFolder()
        page.txtExportDir.Text = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frm?.Close()
    End Sub

    Private Function Export(kennung As Integer) As String
        page.cmbExportType.SelectedIndex = kennung
        page.btnExport.PerformClick()
        Return String.Join(vbLf, page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text.Trim))
    End Function

    Private Function Csv(name As String) As String()
        Return File.ReadAllLines(Path.Combine(dir, name))
    End Function

    <Fact>
    Public Sub ArticleExportWritesArtikelCsvAndOnlyWebShopArticlesWhenAsked()
        Open(Main.FileType.csvOhneExcelImport)
        Assert.Contains("Artikel wurden erfolgreich exportiert", Export(0))
        Assert.Equal({"Artikelnummer;Barcode;Bezeichnung;Einheit;Warengruppe;MwSt;VK;EK;Lieferant", "A1;;Schraube;Stk;Standard;19;10,00;0,00;", "MIETE;;Schraube;Stk;Standard;19;10,00;0,00;"}, Csv("artikel.csv"))
        page.chkExpNurInternetartikel.Checked = True
        Export(0)
        Assert.Single(Csv("artikel.csv"))
    End Sub

    ''' <summary>Bücher (article B1) is deselected; subgroup Kleinteile of Standard (K1) stays with it.</summary>
    <Fact>
    Public Sub ArticleExportWritesOnlyTheArticlesOfTheSelectedGoodsGroups()
        Open(Main.FileType.csvOhneExcelImport, more:=
             Sub()
                 TestProgram.Insert("FK_Warengruppe", "WarengrpNr", 2, "Bezeichnung", "Bücher", "Bezeichnung_kurz", "BUCH", "Kontierung_inland", 8400)
                 TestProgram.Insert("FK_Warengruppe", "WarengrpNr", 3, "Bezeichnung", "Kleinteile", "Bezeichnung_kurz", "KLEIN", "Parent", 1, "Kontierung_inland", 8400)
                 Dim lx As New Lexware
                 For Each a In {({"B1", "BUCH"}), ({"K1", "KLEIN"})}
                     lx.CreateItem(New IPlugin.Item With {.ItemNo = a(0), .Name = "Teil", .Matchcode = a(0), .Einzelpreis = 11.9, .Einheit = "Stk", .Warengruppe_kurz = a(1)})
                 Next
             End Sub)
        page.lstWarengrp.SetSelected(page.lstWarengrp.FindStringExact("Bücher"), False)
        Export(0)
        Assert.Equal({"Artikelnummer", "A1", "K1", "MIETE"}, Csv("artikel.csv").Select(Function(l) l.Split(";"c)(0)))
    End Sub

    <Fact>
    Public Sub CustomerExportWritesKundenCsv()
        Open(Main.FileType.iDeal)
        Assert.Contains("Kunden wurden erfolgreich exportiert", Export(1))
        Dim rows = Csv("kunden.csv"), head = rows(0).Split(";"c).ToList, kunde = rows(1).Split(";"c)
        Assert.Equal(2, rows.Length)
        Assert.Equal({kd, "Muster GmbH", "Ort", "m@example.test"}, {kunde(head.IndexOf("KundenNr")), kunde(head.IndexOf("Anschrift_Firma")), kunde(head.IndexOf("Anschrift_Ort")), kunde(head.IndexOf("Anschrift_EMail"))})
    End Sub

    ''' <summary>Invoice 1000 only: the offer of the same customer is another order type.</summary>
    <Fact>
    Public Sub OrderExportWritesThePositionsOfTheChosenOrderType()
        Open(Main.FileType.csvOhneExcelImport)
        Assert.Contains("Aufträge wurden erfolgreich exportiert", Export(2))
        Dim rows = Csv("orders.csv"), head = rows(0).Split(";"c).ToList, pos = rows(1).Split(";"c)
        Assert.Equal(2, rows.Length)
        Assert.Equal({"3", "1000", kd, "A1", "2"}, {pos(head.IndexOf("AuftragsKennung")), pos(head.IndexOf("AuftragsNr")), pos(head.IndexOf("KundenNr")), pos(head.IndexOf("ArtikelNr")), pos(head.IndexOf("Artikel_Menge"))})
    End Sub

    ''' <summary>The folder cannot be made: a file of its name's parent is in the way.</summary>
    <Fact>
    Public Sub OrderExportIntoAFolderThatCannotBeMadeLogsThatNothingWasExported()
        Open(Main.FileType.csvOhneExcelImport)
        File.WriteAllText(Path.Combine(dir, "datei"), "")
        page.txtExportDir.Text = Path.Combine(dir, "datei", "fehlt")
        Assert.EndsWith("Aufträge wurden nicht exportiert", Export(2))
        Assert.Equal(CInt(frmTransfercsvExport.LogIcons.Error), page.lstLog.Items(page.lstLog.Items.Count - 1).ImageIndex)
    End Sub

    ''' <summary>On a new installation nothing has made %AppData%\TormeLio\RenriRel\tmp yet.</summary>
    <Fact>
    Public Sub IDealSystemConfigurationIsWrittenIntoTheTmpFolderOfANewInstallation()
        Dim tmp = Path.Combine(AppDataPath, "tmp")
        If Directory.Exists(tmp) Then Directory.Delete(tmp, True)
        Open(Main.FileType.iDealXML)
        page.chkExportSysFiles.Checked = True
        Export(0)
        Assert.Contains("taxRate;19", File.ReadAllLines(Path.Combine(tmp, "SystemConfiguration.csv")))
    End Sub

    ''' <summary>orders.csv goes back through the i-Deal order import (csvImport.ImportOrdersiDeal).</summary>
    <Fact>
    Public Sub IDealExportWritesArticleAndOrderFilesThatTheIDealOrderImportReads()
        Open(Main.FileType.iDealXML)
        Export(0)
        Assert.Equal({"ArtikelNr;Bezeichnung;Einheit;szHauptbarcode;Steuersatz;Produktgruppe-ID;NameDt", "A1;Schraube;Stk;;19;1;Standard"}, Csv("items.csv").Take(2))
        Assert.Equal({"ArtikelNr;DescriptDt", "A1;""lang;text"""}, Csv("ItemDescription.csv").Take(2))
        Assert.Contains("A1;10;Stk;0;1", Csv("pricelist.csv"))
        Assert.True(File.Exists(Path.Combine(dir, "PriceTypeDesc.csv")))
        Assert.Contains("Dateien für den Orderimport wurden erfolgreich exportiert", Export(2))
        Assert.Equal({"1000;3;" & Now.Date.ToString & ";" & kd & ";20;3,8;23,8"}, Csv("invoices.csv").Skip(1))
        selectedProfile.OrderClientIdChk = True : selectedProfile.OrderClientIdIdx = 3 : selectedProfile.OrderItemNoIdx = 5
        selectedProfile.OrderItemQtyChk = True : selectedProfile.OrderItemQtyIdx = 7 : selectedProfile.ImportStartZeile = 2
        Dim imp As New csvImport
        imp.Open(Path.Combine(dir, "orders.csv"))
        Dim o As IPlugin.Order = imp.ImportOrdersiDeal()(1), i As IPlugin.Item = o.Items(1)
        Assert.Equal({kd, "A1", "2"}, {o.CustomerID, i.ItemNo, CStr(i.OrderQuantity)})
    End Sub

    ''' <summary>
    ''' The i-Deal customer export ends with a notice (OK only) that the files must be imported into
    ''' i-Deal at once; the test confirms it like the user and checks its text.
    ''' </summary>
    <Fact>
    Public Sub IDealCustomerExportWritesTheCustomerFilesRemovesTheTransactionLogAndAsksForTheImport()
        Open(Main.FileType.iDealXML)
        Dim notice As String = Nothing
        Directory.CreateDirectory(AppDataPath)
        File.WriteAllText(AppDataPath & "\translog.sqlite", "")
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                       notice = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f) : f.Close()
                                   Next
                               End Sub
            t.Start()
            Assert.Contains("Vertreter wurden in die Datei Staff.csv gespeichert", Export(1))
        End Using
        Assert.StartsWith("Bitte sofort die exportierten Daten in i-Deal importieren", notice)
        Assert.False(File.Exists(AppDataPath & "\translog.sqlite"))
        Assert.Equal({"companyRefNo;salutation;firstName;lastName", kd & ";;;Muster"}, Csv("person.csv"))
        Assert.Equal({"companyRefNo;addressNo;street;postalCode;city;country", kd & ";1;Weg 1;12345;Ort;Deutschland"}, Csv("address.csv"))
        Assert.Equal({"companyRefNo;type;data", kd & ";tel;0123", kd & ";email;m@example.test"}, Csv("communication.csv"))
        Assert.Equal({"companyNo;companyName;vatIDValue", kd & ";Muster GmbH;"}, Csv("company.csv"))
        Assert.True(File.Exists(Path.Combine(dir, "paymentterms.csv")) AndAlso File.Exists(Path.Combine(dir, "Staff.csv")))
    End Sub

    ''' <summary>
    ''' Goods receipt WE1 of supplier 70000 (whose customer number there is ours) brought pallet P1
    ''' (03.05.-10.05., gone) and P2 (since 20.03., still in stock); May 2026 gives 8 + 31 days.
    ''' </summary>
    <Fact>
    Public Sub StorageRentCreatesAnInvoiceOverThePalletDaysOfThePeriod()
        rw.Save("txtArtikelNrMiete", "MIETE", "") : rw.Save("CmbAuftragsartMiete", 3, "")
        Open(Main.FileType.csvOhneExcelImport, New Profile With {.SpecialCode = "1082", .ItemBeschreibungChk = True},
             Sub()
                 TestProgram.Insert("FK_Lieferant", "LieferantenNr", "70000", "Matchcode", "Lager GmbH", "KundenNr_beim_Lieferanten", kd)
                 TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 16, "AuftragsNr", "WE1", "LieferantenNr", "70000")
                 For Each j In {({1, "2026-05-03", 1, 0}), ({2, "2026-05-10", 1, 0}), ({3, "2026-03-20", 2, 5})}
                     TestProgram.Insert("FK_Lagerjournal", "lNr", j(0), "szArtikelNr", "A1", "lAuftragsKennung", 16, "szAuftragNr", "WE1", "tsAktion", j(1))
                     If j(0) <> 2 Then TestProgram.Insert("FK_SerienNr", "lID", j(2), "szSerienNr", "P" & j(2), "dftMengeFrei", j(3), "lArtikelID", 1)
                     TestProgram.Insert("FK_LagerjournalSerienNr", "lID", j(0), "lLagerjournalID", j(0), "lSerienNrID", j(2))
                 Next
             End Sub)
        page.DateTimePickerFrom.Value = #5/1/2026# : page.DateTimePickerTo.Value = #5/31/2026#
        Assert.Contains("für Artikel MIETE resultierende Gesamtmenge: 39", Export(0))
        Dim pos = lc.GetRow("SELECT * FROM FK_Auftrag a, FK_AuftragPos p WHERE a.AuftragsKennung = 3 AND a.AuftragsNr = p.AuftragsNr AND p.AuftragsKennung = 3 AND p.ArtikelNr = 'MIETE'")
        Assert.Equal({kd, "39"}, {pos("KundenNr"), CStr(pos("Artikel_Menge"))})
        Assert.Equal("Artikel: A1|03.05.2026 - 10.05.2026, Tage: 8, Palette: P1|01.05.2026 - 31.05.2026, Tage: 31, Palette: P2|", pos("PosText").Replace(vbCrLf, "|"))
    End Sub

    ''' <summary>With createPDF the order export prints the unprinted invoice with a BestellNr by FOP and marks it printed.</summary>
    <Fact>
    Public Sub OrderExportWithPdfPrintsTheInvoiceByFopAndMarksItPrinted()
        Dim cwd = Environment.CurrentDirectory
        Try
            Open(Main.FileType.csvOhneExcelImport, New Profile With {.FOPRechnungVorlage = AfterImportTests.FopFolder()},
                 Sub() lc.ExecuteNonQuery("UPDATE FK_Auftrag SET BestellNr = 'B-1'"))
            selectedProfile.createPDF = True ' after Open, whose documents would be printed as they are written
            Dim log = Export(2)
            Assert.Contains("PDF zu Auftrag 1000 erzeugt", log)
            Using doc = PdfReader.Open(Path.Combine(dir, "1000.pdf"), PdfDocumentOpenMode.Import)
                Assert.Equal(1, doc.PageCount)
            End Using
            Assert.Equal(1, CInt(lc.GetValue("SELECT bStatus_gedruckt FROM FK_Auftrag WHERE AuftragsKennung = 3")))
        Finally
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

    ''' <summary>An FTP export folder gets the whole article and customer files.</summary>
    <Fact>
    Public Sub ArticleAndCustomerExportToAnFtpFolderUploadTheWholeFiles()
        Dim server = EdiTests.StartFtpServer()
        Try
            Open(Main.FileType.csvOhneExcelImport)
            page.txtExportDir.Text = $"ftp://renri:geheim@127.0.0.1:{CType(server.LocalEndpoint, Net.IPEndPoint).Port}{dir}"
            Export(0)
            Export(1)
            Assert.Equal(3, Csv("artikel.csv").Length)
            Assert.Equal(2, Csv("kunden.csv").Length)
        Finally
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Special code 1080 also sends the article list to the FTP folder of its setting; that server
    ''' refuses every connection, so the export gives up after a few tries and reports it.
    ''' </summary>
    <Fact>
    Public Sub ArticleListForAnFtpServerThatIsDownIsGivenUp()
        Dim port = TestProgram.FreePort()
        Open(Main.FileType.csvOhneExcelImport, New Profile With {.SpecialCode = "1080", .SpecialCodeInfoString = $"ftp://renri:geheim@127.0.0.1:{port}/liste"})
        Dim log = Export(0)
        Assert.Contains("konnte nicht auf den ftp geladen werden", log)
        Assert.Contains("Artikel wurden erfolgreich exportiert", log)
    End Sub

    ''' <summary>
    ''' Special code 1030 lists the orders of the timer's free-field mark by their last change: the
    ''' invoice entered long ago but changed today is offered for the export.
    ''' </summary>
    <Fact>
    Public Sub OrderExportUnderCode1030ListsTheOrdersChangedInThePeriod()
        Open(Main.FileType.csvOhneExcelImport, New Profile With {.SpecialCode = "1030", .TimerExportKennungFF = "x"},
             Sub() lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined1 = 'x', Datum_erfassung = '2020-01-02 10:00:00', System_updated = '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "'"))
        page.cmbExportType.SelectedIndex = 2
        Assert.Equal({"1000"}, page.clbAuftrag.Items.Cast(Of Object).Select(Function(i) CStr(i)))
    End Sub

End Class
