Imports RenriRel.My

Public Class ImportCsvTests
    ''' <summary>
    ''' Ten columns, indices 0 to 9 in order; the profiles address them by index, and column 9 takes
    ''' a different meaning test by test: batch, tax amount, country, street or shipping.
    ''' </summary>
    Private Const Head = "Nr;Firma;Name;Ort;Mail;Art;Bez;Menge;Preis;Charge"

    ''' <summary>
    ''' A profile reading one order position per row, columns as in Head, the first row a header.
    ''' </summary>
    Private Shared Function CsvProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        With p
            ' Start row 2 skips the Head line.
            .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile : .ImportStartZeile = 2
            .CreateClient = True : .CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : .Standardsteuer = 19
            ' Indices follow Head: Nr 0, Firma 1, Name 2, Ort 3, Mail 4, and below Art 5, Bez 6,
            ' Menge 7, Preis 8, while Charge (9) stays unmapped.
            .OrderNumberChk = True : .OrderNumberIdx = 0 : .AdresseFirma = True : .AdresseFirmaIdx = 1 : .AdresseName = True : .AdresseNameIdx = 2
            .AdresseOrt = True : .AdresseOrtIdx = 3 : .AdresseEmail = True : .AdresseEmailIdx = 4
            .OrderItemNoChk = True : .OrderItemNoIdx = 5 : .ItemBezeichnungChk = True : .ItemBezeichnungIdx = 6
            .OrderItemQtyChk = True : .OrderItemQtyIdx = 7 : .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 8
        End With
        Return p
    End Function

    ''' <summary>
    ''' A profile for i-Deal cashier files (Bon_…csv): order number, customer number, article, quantity
    ''' and unit price in the columns 0 to 4, no header.
    ''' </summary>
    Private Shared Function IDealProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        With p
            ' Start row 1, because the cashier files have no header line.
            .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile : .ImportStartZeile = 1
            .CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : .Standardsteuer = 19
            ' Column 1 is read as the customer number; CreateClient is left to each test.
            .OrderNumberChk = True : .OrderNumberIdx = 0 : .OrderClientIdChk = True : .OrderClientIdIdx = 1 : .AdresseFirma = True
            .OrderItemNoChk = True : .OrderItemNoIdx = 2 : .OrderItemQtyChk = True : .OrderItemQtyIdx = 3 : .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 4
        End With
        Return p
    End Function

    ''' <summary>
    ''' The argument is prefixed with "SELECT COUNT(*) FROM ", so it is a table with an optional
    ''' WHERE, e.g. Count("FK_Auftrag WHERE AuftragsKennung = 1").
    ''' </summary>
    Private Shared Function Count(sql As String) As Integer
        Return CInt(lc.GetValue("SELECT COUNT(*) FROM " & sql))
    End Function

    <Fact>
    Public Sub ACsvFileWithoutExcelBecomesDocumentsAndIsArchivedWithItsLog()
        Dim profile = CsvProfile()
        ' Two rows with order numbers 7 and 8 for the same company and email, with quantities 3
        ' and 2.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "o.csv", Head & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50" & vbLf &
                           "8;Muster GmbH;Max Muster;Berlin;m@example.org;X2;Mutter;2;0,50" & vbLf, importType:=1)

        Assert.Equal(2, Count("FK_Auftrag WHERE AuftragsKennung = 1"))
        Assert.Equal(5.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos")))
        ' The second row finds the customer made by the first instead of creating another.
        Assert.Equal(1, Count("FK_Kunde WHERE Anschrift_Firma = 'Muster GmbH'"))
        ' Single also fails if the run left more than one archive folder; the folder's name is the
        ' run's date and time, checked by the pattern below.
        Dim archive = IO.Directory.GetDirectories(profile.Exportpath).Single
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d\.\d\d\.\d\d$", IO.Path.GetFileName(archive))
        Assert.True(IO.File.Exists(IO.Path.Combine(archive, "o.csv")))
        ' The import log is written into the same archive folder as the file.
        Assert.Contains("öffne Datei: o.csv", IO.File.ReadAllText(IO.Path.Combine(archive, "ImportLog.txt")))
        Assert.Empty(IO.Directory.GetFiles(profile.Importpath))
    End Sub

    <Fact>
    Public Sub AnExcelWorkbookAndACsvFileBecomeDocumentsUnderTheExcelModule()
        Dim profile = CsvProfile()
        ' No file name is given, so prepare places both files itself; 1 is the document type.
        Dim page = TestProgram.Import(Main.FileType.ExcelCSVImport, profile, Nothing, Nothing, 1,
            Sub()
                Using wb As New ClosedXML.Excel.XLWorkbook
                    Dim ws = wb.AddWorksheet("Bestellung")
                    Dim rows = {Head, "21;Tabelle AG;Eva Zell;Hamburg;t@example.org;T1;Tisch;4;20,00"}
                    ' Head and one data row become worksheet rows 1 and 2; ClosedXML cells are
                    ' 1-based, hence r + 1 and c + 1, and every value stays a string, e.g. "20,00"
                    ' with its comma.
                    For r = 0 To rows.Length - 1
                        Dim f = rows(r).Split(";"c)
                        For c = 0 To f.Length - 1
                            ws.Cell(r + 1, c + 1).Value = f(c)
                        Next
                    Next
                    wb.SaveAs(profile.Importpath & "t.xlsx")
                End Using
                ' A CSV file lies beside the workbook, so one run has to take both kinds.
                IO.File.WriteAllText(profile.Importpath & "c.csv", Head & vbLf & "22;Text KG;Udo Text;Köln;k@example.org;C1;Stuhl;6;5,00" & vbLf)
            End Sub)

        Assert.Equal(4.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsNr = '21'")))
        Assert.Equal(6.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsNr = '22'")))
        Assert.Equal(1, Count("FK_Kunde WHERE Anschrift_Firma = 'Tabelle AG'"))
        ' The run under the Excel module reports an Excel version in its log.
        Assert.Contains("Ihr System verwendet Excel 2016", TestProgram.Log(page, ""))
    End Sub

    <Fact>
    Public Sub ScannedInputIsWrittenToAFileAndImportedAsOneOrder()
        Dim profile = TestProgram.ImportProfile()
        With profile
            ' Comma-separated lines with no header, so start row 1; by the test's name the lines
            ' together become one order.
            .csvType = Profile.csvTypelist.direktimport_komma : .TableFormat = Profile.tblFormat.AuftragProExcelDatei : .ImportStartZeile = 1
            .CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : .Standardsteuer = 19
            ' With no customer column every order goes to the default customer D1, which prepare
            ' creates because CreateClient is not set here.
            .OrderClientIdDefaultChk = True : .OrderClientIdDefault = "D1"
            .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .OrderItemQtyChk = True : .OrderItemQtyIdx = 1
        End With
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, Nothing, Nothing, 1,
            Sub()
                lc.ExecuteNonQuery("INSERT INTO FK_Kunde (KundenNr, Anschrift_Firma, bKontierung_Umsaetze_Steuerbar) VALUES ('D1', 'Laden', 1)")
                ' Two scanned lines of article and quantity, S1 × 2 and S2 × 5, typed into the
                ' input box instead of being put in a file.
                MyProject.Forms.frmTransferImport.txtInput.Text = "S1,2" & vbCrLf & "S2,5" & vbCrLf
            End Sub)

        Assert.True(page.grpInput.Visible)
        ' 2 + 5 = 7 units end up under D1's orders.
        Assert.Equal(7.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos p, FK_Auftrag a WHERE p.AuftragsNr = a.AuftragsNr AND a.KundenNr = 'D1'")))
        ' The typed lines were written to one CSV file, which is archived like any import file.
        Assert.Single(IO.Directory.GetFiles(profile.Exportpath, "*.csv", IO.SearchOption.AllDirectories))
        ' The input box is emptied once its lines are imported.
        Assert.Equal("", page.txtInput.Text)
    End Sub

    <Fact>
    Public Sub AManualPositionEnteredWithTheMpButtonIsImportedWithItsQuantity()
        Dim profile = TestProgram.ImportProfile()
        With profile
            ' Special code 1025 is added to those already set; the format is the same as in the
            ' scanning test, plus a description in column 2 and a unit price in column 3.
            .SpecialCode &= " 1025" : .csvType = Profile.csvTypelist.direktimport_komma : .TableFormat = Profile.tblFormat.AuftragProExcelDatei : .ImportStartZeile = 1
            .CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : .Standardsteuer = 19 : .OrderClientIdDefaultChk = True : .OrderClientIdDefault = "D1"
            .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .OrderItemQtyChk = True : .OrderItemQtyIdx = 1
            .ItemBeschreibungChk = True : .ItemBeschreibungIdx = 2 : .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 3
        End With
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, Nothing, Nothing, 1,
            Sub()
                lc.ExecuteNonQuery("INSERT INTO FK_Kunde (KundenNr, Anschrift_Firma, bKontierung_Umsaetze_Steuerbar) VALUES ('D1', 'Laden', 1)")
                ' The user types the position into the MP button's box as its label asks and confirms it.
                Using t As New Timer With {.Interval = 50}
                    AddHandler t.Tick, Sub()
                                           For Each box In Application.OpenForms.OfType(Of frmMPInputBox).ToList
                                               ' Split by the profile, this gives article Montage,
                                               ' quantity 3, an empty description and unit price
                                               ' 45.
                                               box.txtMP.Text = "Montage,3,,45"
                                               box.btnOK.PerformClick()
                                           Next
                                       End Sub
                    ' The timer starts before the click, so its ticks can fill and confirm every
                    ' open frmMPInputBox even while the click handler waits on it; leaving Using
                    ' stops and frees the timer.
                    t.Start()
                    MyProject.Forms.frmTransferImport.btnExtraPosmP.PerformClick()
                End Using
            End Sub)

        Assert.Equal(3.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE PosTyp = 1 AND szArtikel_Kurzbezeichnung = 'Montage'")))
    End Sub

    <Fact>
    Public Sub ArticlesAreCreatedTheirPricesUpdatedAndTheirStockBooked()
        Dim profile = TestProgram.ImportProfile()
        With profile
            ' Articles only, no orders, no header: number in column 0, name 1, goods-group short
            ' name 2, net unit price 3, quantity 4.
            .ImportOrders = False : .ImportItems = True : .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile
            .CreateArtikel = True : .ItemUpdateItemPrice = True : .ItemLagerstatus = True : .Standardsteuer = 19 : .Preisangaben = Profile.preise.netto
            .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .ItemBezeichnungChk = True : .ItemBezeichnungIdx = 1 : .ItemWrGrpkurzChk = True : .ItemWrGrpkurzIdx = 2
            .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 3 : .OrderItemQtyChk = True : .OrderItemQtyIdx = 4
        End With
        ' All three imports work on article A1: it is created at 10,00, then repriced to 12,00,
        ' and only the third file, with stock import on, books its quantity 4.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "a.csv", "A1;Hammer;STD;10,00;0" & vbLf)
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "b.csv", "A1;Hammer;STD;12,00;0" & vbLf)
        profile.ItemLagerdatenimport = True
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "c.csv", "A1;Hammer;STD;12,00;4" & vbLf)

        Assert.Equal("Hammer", lc.GetValue("SELECT Bezeichnung FROM FK_Artikel WHERE ArtikelNr = 'A1'"))
        ' Price group 1 at quantity level 1 holds the 12 from the second file.
        Assert.Equal(12.0, CDbl(lc.GetValue("SELECT Vk_preis_eur FROM FK_Preismatrix WHERE ArtikelNr = 'A1' AND PreisgrpNr = 1 AND MengeNr = 1")))
        ' The first two files carry quantity 0 and ran without stock import, so the total is the 4
        ' of the third.
        Assert.Equal(4.0, CDbl(lc.GetValue("SELECT SUM(Bestand) FROM FK_LagerBestand")))
    End Sub

    ''' <summary>
    ''' Of three known articles at 12.00, A1's incomplete matrix (one row, 10.00) is updated; A2, whose
    ''' full matrix holds 12.00, is not; A3 without any stored price is, though A2 before it held 12.00.
    ''' </summary>
    <Fact>
    Public Sub OnlyArticlesWithAnotherPriceOrAnIncompleteMatrixGetTheirPriceUpdated()
        Dim profile = TestProgram.ImportProfile()
        With profile
            .ImportOrders = False : .ImportItems = True : .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile
            .ItemUpdateItemPrice = True : .Standardsteuer = 19 : .Preisangaben = Profile.preise.netto
            .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .ItemEinzelpreisChk = True : .ItemEinzelpreisIdx = 1
        End With
        ' -1 is passed as the document type, and all three rows ask for 12,00.
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "p.csv", "A1;12,00" & vbLf & "A2;12,00" & vbLf & "A3;12,00" & vbLf, -1,
            Sub()
                For Each nr In {"A1", "A2", "A3"}
                    TestProgram.Insert("FK_Artikel", "ArtikelNr", nr)
                Next
                ' A1 gets a single matrix row at 10.
                TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "PreisgrpNr", 1, "MengeNr", 1, "Vk_preis_eur", 10)
                ' A2 gets the full matrix of 3 price groups × 4 quantity levels = 12 rows, all at
                ' 12; A3 gets none.
                For group = 1 To 3
                    For level = 1 To 4
                        TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A2", "PreisgrpNr", group, "MengeNr", level, "Vk_preis_eur", 12)
                    Next
                Next
            End Sub)

        Dim log = TestProgram.Log(page)
        Assert.Contains("Artikel A1, Preis aktualisiert", log)
        Assert.DoesNotContain("Artikel A2, Preis aktualisiert", log)
        Assert.Contains("Artikel A3, Preis aktualisiert", log)
    End Sub

    <Fact>
    Public Sub AnArticleCsvFileIsImportedUnderTheExcelModule()
        Dim profile = TestProgram.ImportProfile()
        With profile
            .ImportOrders = False : .ImportItems = True : .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile
            .CreateArtikel = True : .Standardsteuer = 19 : .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .ItemBezeichnungChk = True : .ItemBezeichnungIdx = 1
        End With
        TestProgram.Import(Main.FileType.ExcelCSVImport, profile, "a.csv", "A1;Hammer" & vbLf)

        Assert.Equal("Hammer", lc.GetValue("SELECT Bezeichnung FROM FK_Artikel WHERE ArtikelNr = 'A1'"))
        Assert.Single(IO.Directory.GetFiles(profile.Exportpath, "a.csv", IO.SearchOption.AllDirectories))
        Assert.Empty(IO.Directory.GetFiles(profile.Importpath))
    End Sub

    <Fact>
    Public Sub StockIsBookedIntoTheWarehouseOfTheGivenName()
        Dim profile = TestProgram.ImportProfile()
        With profile
            .ImportOrders = False : .ImportItems = True : .ItemLagerdatenimport = True : .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile
            ' Columns: article 0, quantity 1, warehouse name 2; stock import is on and orders are
            ' off.
            .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .OrderItemQtyChk = True : .OrderItemQtyIdx = 1 : .ItemLagernameChk = True : .ItemLagernameIdx = 2
        End With
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "l.csv", "A1;4;Nebenlager" & vbLf, prepare:=
            Sub()
                TestProgram.Insert("FK_Artikel", "ArtikelNr", "A1", "Bezeichnung", "Hammer", "bStatus_lager", 1)
                ' A warehouse with id 2 named Nebenlager is added; the name in column 2 has to
                ' lead to this id.
                TestProgram.Insert("FK_Lager", "lId", 2, "Name", "Nebenlager")
            End Sub)

        ' No "unbekannt" in the log means the warehouse name was matched.
        Assert.DoesNotContain("unbekannt", TestProgram.Log(page, ""))
        ' Both the journal entry and the stock row point to warehouse 2.
        Assert.Equal(2, CInt(lc.GetValue("SELECT lLagerId FROM FK_Lagerjournal WHERE szArtikelNr = 'A1'")))
        Assert.Equal(2, CInt(lc.GetValue("SELECT lLagerId FROM FK_Lagerbestand")))
    End Sub

    <Fact>
    Public Sub AnAddressFileCreatesCustomers()
        Dim profile = CsvProfile()
        With profile
            ' Orders are off and the article, quantity and price columns are dropped, so each row
            ' only feeds an address; empty orders are allowed.
            .ImportOrders = False : .ImportAdress = True : .OrderEmptyOrdersAllowed = True : .OrderItemNoChk = False : .OrderItemQtyChk = False : .ItemEinzelpreisChk = False
            ' With no order number column, the customer number comes from column 0, here K7.
            .OrderNumberChk = False : .OrderClientIdChk = True : .OrderClientIdIdx = 0
        End With
        ' The data row has only the five address columns.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "k.csv", Head & vbLf & "K7;Adress GmbH;Ida Adress;Bonn;i@example.org" & vbLf)

        Assert.Equal("Adress GmbH", lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr = 'K7'"))
        ' No order is written for the address row.
        Assert.Equal(0, Count("FK_Auftrag"))
    End Sub

    <Fact>
    Public Sub IDealTransactionLogsFeedTheCustomersOfTheCashierOrderFiles()
        Dim profile = IDealProfile()
        profile.CreateClient = True
        TestProgram.Import(Main.FileType.iDeal, profile, Nothing, Nothing, 1,
            Sub()
                ' The cashier list maps K1 to Kasse 1; the suffix _K1 of both file names ties them
                ' to it.
                globalProfile.Bearbeiterliste.Add("K1;Kasse 1")
                ' One transaction-log line: a quoted record with doubled quotes inside, followed
                ' by 0, which inserts company C9 named Kiosk Nord.
                IO.File.WriteAllText(profile.Importpath & "TransactionLog_K1.csv", """<record Table=""""company"""" rowid=""""5"""" action=""""INSERT""""><companyNo>C9</companyNo><companyName>Kiosk Nord</companyName></record>""0" & vbLf)
                ' One cashier line: order B1 for customer C9, article I1, quantity 2, unit price
                ' 3,00.
                IO.File.WriteAllText(profile.Importpath & "Bon_K1.csv", "B1;C9;I1;2;3,00" & vbLf)
            End Sub)

        Assert.Equal("Kiosk Nord", lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr = 'C9'"))
        ' The order carries customer C9 and, as Bearbeiter, the cashier's name from the list.
        Assert.Equal("C9 Kasse 1", lc.GetValue("SELECT KundenNr || ' ' || Bearbeiter FROM FK_Auftrag WHERE AuftragsNr = 'B1'"))
        ' Both the transaction log and the cashier file are archived.
        Assert.Equal(2, IO.Directory.GetFiles(profile.Exportpath, "*.csv", IO.SearchOption.AllDirectories).Length)
    End Sub

    <Fact>
    Public Sub AnIDealFileWithoutKnownCashierIsRefused()
        Dim profile = TestProgram.ImportProfile()
        ' X9 is not in the cashier list.
        Dim page = TestProgram.Import(Main.FileType.iDeal, profile, "Bon_X9.csv", "B1;C9;I1;2;3,00" & vbLf)

        Assert.Contains("Der Bearbeiter der Datei Bon_X9.csv wurde noch nicht erstellt, Datei kann nicht importiert werden", TestProgram.Log(page, ""))
        ' The refused file stays in the import folder.
        Assert.True(IO.File.Exists(profile.Importpath & "Bon_X9.csv"))
    End Sub

    <Fact>
    Public Sub AnEbayOrderListBecomesADocument()
        Dim profile = CsvProfile()
        ' Column 6 now fills the description as well, and column 9, read through OrderNL, holds
        ' 4,90, which becomes the PosTyp 3 position checked below.
        profile.ItemBeschreibungIdx = 6
        profile.OrderNLChk = True : profile.OrderNLIdx = 9
        ' The company is empty and the name column holds Karl Kauf.
        TestProgram.Import(Main.FileType.ebayCSV, profile, "e.csv", Head & vbLf & "E5;;Karl Kauf;Essen;kk@example.org;B7;Buch;2;9,90;4,90" & vbLf)

        ' PosTyp <> 3 leaves out the position built from column 9, so only the article's 2
        ' remains.
        Assert.Equal(2.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsNr = 'E5' AND PosTyp <> 3")))
        ' The name is split at the space into first name Karl and last name Kauf.
        Assert.Equal("Karl", lc.GetValue("SELECT Anschrift_Vorname FROM FK_Kunde WHERE Anschrift_Name = 'Kauf'"))
        ' The gross-price profile stores the gross shipping net once: 4.90 / 1.19.
        Assert.Equal(4.12, CDbl(lc.GetValue("SELECT Summen_preis FROM FK_AuftragPos WHERE PosTyp = 3")), 2)
    End Sub

    <Fact>
    Public Sub GallatecPacksAreVerifiedAtTheSecurPharmServerBeforeTheyAreWritten()
        ' The test runs its own SecurPharmServer on a free port and points the profile at it.
        Dim port = TestProgram.FreePort()
        Using srv As New SecurPharmServer(port)
            ' AddPack registers one pack with the values G1, L1, 271231 and S1, the same ones the
            ' row's column 9 carries.
            srv.AddPack("G1", "L1", "271231", "S1")
            Dim profile = CsvProfile()
            profile.ItemChargeChk = True : profile.ItemChargeIdx = 9
            profile.securPharmauthServer = srv.AuthServer : profile.securPharmAPIServer = srv.APIServer
            Dim page = TestProgram.Import(Main.FileType.gallatec, profile, Nothing, Nothing, 1,
                Sub()
                    lc.ExecuteNonQuery("INSERT INTO FK_Artikel (ArtikelNr, Bezeichnung, szUserdefined1, SheetNr) VALUES ('G1', 'Tabletten', '01234567', 1)")
                    ' Column 9 holds a GS1 element string: AI 01 with a 14-digit code, AI 17 with
                    ' 271231, AI 10 with batch L1, then ChrW(29), the group separator ending the
                    ' variable-length batch, and AI 21 with serial S1.
                    IO.File.WriteAllText(profile.Importpath & "g.csv", Head & vbLf & "31;Apotheke;Anna Apo;Ulm;a@example.org;G1;Tabletten;1;4,00;010401234567890417271231" & "10L1" & ChrW(29) & "21S1" & vbLf)
                End Sub)

            ' The log confirms the check for G1 with 271231, L1 and S1 joined by |.
            Assert.Contains("Prüfung PC: G1, Ch./SN 271231|L1|S1 erfolgreich", TestProgram.Log(page, ""))
            ' The verified pack's position is written with quantity 1.
            Assert.Equal(1.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsNr = '31'")))
        End Using
    End Sub

    ''' <summary>
    ''' Under special code 1024 a row holds its positions side by side, every four columns; "TP" as the
    ''' second position's number makes it a text position of that position's description.
    ''' </summary>
    <Fact>
    Public Sub ATextPositionBesideAnArticleInTheSameRowTakesItsOwnDescription()
        Dim profile = CsvProfile()
        ' Positions repeat every 4 columns, so the second starts at column 5 + 4 = 9 with TP, and
        ' column 6 + 4 = 10, Bitte liefern, gives its text.
        profile.SpecialCode &= " 1024" : profile.OrderItemAbstand = 4 : profile.ItemBezeichnungChk = False
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "o.csv", Head & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50;TP;Bitte liefern;;" & vbLf, importType:=1)

        ' The position with PosTyp 2 holds the text from column 10.
        Assert.Equal("Bitte liefern", lc.GetValue("SELECT PosText FROM FK_AuftragPos WHERE PosTyp = 2"))
    End Sub

    ''' <summary>The tax column holds the line's tax amount; a free line with no tax gets rate 0, not 0 / 0.</summary>
    <Fact>
    Public Sub TheTaxRateOfAPositionIsWorkedBackFromItsTaxAmount()
        Dim profile = CsvProfile()
        ' Column 9 is read as the line's tax amount in euros, not as a rate.
        profile.ItemSteuerEURChk = True : profile.ItemSteuerIdx = 9
        ' For X1, 3 × 1.19 = 3.57 with 0.57 tax, and 0.57 / (3.57 − 0.57) = 0.19 gives 19; X2 is a
        ' free line with price 0 and tax 0.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "o.csv", Head & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,19;0,57" & vbLf &
                           "8;Muster GmbH;Max Muster;Berlin;m@example.org;X2;Zugabe;1;0;0" & vbLf, importType:=1)

        ' The X2 query skips rows of that text whose rate is NULL; both rates are compared as
        ' strings.
        Assert.Equal({"19", "0"}, {CStr(lc.GetValue("SELECT Summen_ust_proz FROM FK_AuftragPos WHERE PosText LIKE 'X1%'")), CStr(lc.GetValue("SELECT Summen_ust_proz FROM FK_AuftragPos WHERE PosText LIKE 'X2%' AND Summen_ust_proz IS NOT NULL"))})
    End Sub

    <Fact>
    Public Sub AMalformedRowIsReportedAndTheFileIsNotImported()
        Dim profile = CsvProfile()
        ' The second data row has only two fields where Head has ten.
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "f.csv", Head & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50" & vbLf & "8;kaputt" & vbLf)

        Dim text = TestProgram.Log(page, "")
        Assert.Contains("Zeile nicht erfolgreich gelesen, wird übersprungen", text)
        Assert.Contains("Es wurden Fehler beim Einlesen der Datei f.csv festgestellt, Datei kann nicht importiert werden", text)
        ' The whole file is refused, so even the complete row 7 yields no order.
        Assert.Equal(0, Count("FK_Auftrag"))
        ' The file is left in the import folder rather than archived.
        Assert.True(IO.File.Exists(profile.Importpath & "f.csv"))
    End Sub

    <Fact>
    Public Sub TheOrdersOfACustomerShareOneBillingAndOneDeliveryAddress()
        Dim profile = CsvProfile()
        With profile
            ' The delivery fields reuse columns 1 to 3, and column 9 carries the delivery street
            ' Lagerweg 2.
            .Anschrift2Vorgang = True : .LieferAnschrift = True : .LieferFirma = True : .LieferFirmaIdx = 1 : .LieferName = True : .LieferNameIdx = 2
            .LieferOrt = True : .LieferOrtIdx = 3 : .LieferStrasse = True : .LieferStrasseIdx = 9
        End With
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "a.csv", Head & vbLf & "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50;Lagerweg 2" & vbLf &
                           "8;Muster GmbH;Max Muster;Berlin;m@example.org;X2;Mutter;2;0,50;Lagerweg 2" & vbLf, importType:=1, prepare:=
            Sub()
                ' Insert takes alternating column names and values; K1 has the rows' email, with
                ' its streets and house numbers split into Hauptstr. / 5 and Lagerweg / 2.
                Dim k As New List(Of Object) From {"SheetNr", 1, "KundenNr", "K1", "Anschrift_EMail", "m@example.org", "bKontierung_Umsaetze_Steuerbar", 1, "Anschrift_Strasse", "Hauptstr.", "Anschrift_HausNr", "5", "Liefer_Strasse", "Lagerweg", "Liefer_HausNr", "2"}
                ' Firma, Name, Vorname and Ort are set alike for billing and delivery, so the
                ' rows' addresses match K1's.
                For Each p In {"Anschrift_", "Liefer_"}
                    k.AddRange({p & "Firma", "Muster GmbH", p & "Name", "Muster", p & "Vorname", "Max", p & "Ort", "Berlin"})
                Next
                TestProgram.Insert("FK_Kunde", k.ToArray)
            End Sub)

        ' Both orders find the existing K1 instead of creating a customer.
        Assert.Equal(2, Count("FK_Auftrag WHERE AuftragsKennung = 1 AND KundenNr = 'K1'"))
        ' Address kinds 1 and 2 each exist once, so the two orders share them.
        Assert.Equal(1, Count("FK_Anschrift WHERE lAnschriftArt = 1"))
        Assert.Equal(1, Count("FK_Anschrift WHERE lAnschriftArt = 2"))
    End Sub

    <Fact>
    Public Sub AGreekPrivateCustomerIsMarkedForTheOneStopShop()
        Dim profile = CsvProfile()
        With profile
            ' Special code 1000 is added, and column 9 gives the country for both the billing and
            ' the delivery address.
            .SpecialCode &= " 1000" : .AdresseLand = True : .AdresseLandIdx = 9
            .LieferAnschrift = True : .LieferName = True : .LieferNameIdx = 2 : .LieferOrt = True : .LieferOrtIdx = 3 : .LieferLand = True : .LieferLandIdx = 9
        End With
        ' The company is empty, and the country column holds Griechenland.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "g.csv", Head & vbLf & "9;;Nikos Papas;Athen;n@example.org;X1;Schraube;1;1,00;Griechenland" & vbLf, importType:=1,
                           prepare:=Sub() lc.ExecuteNonQuery("UPDATE FK_Firma SET bOneStopShopVerwenden = 1 WHERE lID_Firma = 1"))

        ' The country name from column 9 is stored as the code GR, and the customer is flagged as
        ' private in the EU.
        Assert.Equal("GR", lc.GetValue("SELECT szOneStopShopCountryCode FROM FK_Kunde WHERE Anschrift_Name = 'Papas'"))
        Assert.Equal(1, CInt(lc.GetValue("SELECT bIsPrivateEU FROM FK_Kunde WHERE Anschrift_Name = 'Papas'")))
    End Sub

    <Fact>
    Public Sub AnArticleWithAOneCharacterNumberGetsTheGoodsGroupOfThatShortName()
        Dim profile = TestProgram.ImportProfile()
        With profile
            ' Special code 1016 is added; there is no header, with the number in column 0 and the
            ' name in column 1.
            .ImportOrders = False : .ImportItems = True : .SpecialCode &= " 1016" : .csvType = Profile.csvTypelist.semikolongetrennt : .TableFormat = Profile.tblFormat.AuftragProExcelZeile
            .CreateArtikel = True : .Standardsteuer = 19 : .OrderItemNoChk = True : .OrderItemNoIdx = 0 : .ItemBezeichnungChk = True : .ItemBezeichnungIdx = 1
        End With
        ' The goods group with short name 7 and number 70 exists before the import; the article
        ' number 7 is one character long.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "a.csv", "7;Hammer" & vbLf, prepare:=
            Sub() TestProgram.Insert("FK_Warengruppe", "WarengrpNr", 70, "Bezeichnung", "Werkzeug", "Bezeichnung_kurz", "7"))

        ' The one-character number 7 picked the group whose short name is 7.
        Assert.Equal(70, CInt(lc.GetValue("SELECT WarengrpNr FROM FK_Artikel WHERE ArtikelNr = '7'")))
    End Sub

    <Fact>
    Public Sub AnIDealTransactionLogUpdateAndNewStreetUpdateTheKnownCustomer()
        Dim profile = IDealProfile()
        ' UpdateClient and AdresseStrasse let the log's changes reach the existing customer's name
        ' and street.
        profile.UpdateClient = True : profile.AdresseStrasse = True
        TestProgram.Import(Main.FileType.iDeal, profile, Nothing, Nothing, 1,
            Sub()
                globalProfile.Bearbeiterliste.Add("K1;Kasse 1")
                ' C41 already exists as Kiosk at Alter Weg 3.
                lc.ExecuteNonQuery("INSERT INTO FK_Kunde (KundenNr, Anschrift_Firma, Anschrift_Strasse, Anschrift_HausNr, bKontierung_Umsaetze_Steuerbar) VALUES ('C41', 'Kiosk', 'Alter Weg', '3', 1)")
                ' The update names only the new company name; the address moves to a new street.
                IO.File.WriteAllText(profile.Importpath & "TransactionLog_K1.csv",
                    """<record Table=""""company"""" rowid=""""41"""" action=""""INSERT""""><companyNo>C41</companyNo><companyName>Kiosk Nord</companyName></record>""0" & vbLf &
                    """<record Table=""""company"""" rowid=""""41"""" action=""""UPDATE""""><companyName>Kiosk Süd</companyName></record>""0" & vbLf &
                    """<record Table=""""address"""" rowid=""""41"""" action=""""INSERT""""><companyRefNo>C41</companyRefNo><street>Neuer Weg 7</street></record>""0" & vbLf)
                ' The cashier file orders for C41, the customer the log refers to.
                IO.File.WriteAllText(profile.Importpath & "Bon_K1.csv", "B41;C41;I1;2;3,00" & vbLf)
            End Sub)

        ' The UPDATE's name wins over the INSERT's, and Neuer Weg 7 is split into street Neuer Weg
        ' and house number 7.
        Assert.Equal("Kiosk Süd|Neuer Weg|7", lc.GetValue("SELECT Anschrift_Firma || '|' || Anschrift_Strasse || '|' || Anschrift_HausNr FROM FK_Kunde WHERE KundenNr = 'C41'"))
    End Sub

    <Fact>
    Public Sub ASepaMandateNeverRevokedIsImportedWithItsOrder()
        Dim profile = CsvProfile()
        With profile
            ' Bank and mandate fields take columns 10 to 16, after column 9, which stays empty.
            .Bank = True : .BankIBAN = True : .BankIBANIdx = 10 : .SEPAMandatUpdate = True : .MandateNr = True : .MandateNrIdx = 11
            .MandatdatCreated = True : .MandatdatCreatedIdx = 12 : .MandatlRecurrent = True : .MandatlRecurrentIdx = 13 : .MandatlStatus = True : .MandatlStatusIdx = 14
            .MandatlType = True : .MandatlTypeIdx = 15 : .MandatdatRevokedAt = True : .MandatdatRevokedAtIdx = 16
        End With
        ' The revocation date is empty, and the other mandate dates have no column.
        TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "s.csv", Head & ";IBAN;Mandat;Angelegt;Wiederkehrend;Status;Art;Widerrufen" & vbLf &
                           "7;Muster GmbH;Max Muster;Berlin;m@example.org;X1;Schraube;3;1,50;;DE02120300000000202051;M7;01.12.2026;1;1;0;" & vbLf)

        ' The row yields one order despite the empty revocation date.
        Assert.Equal(1, Count("FK_Auftrag"))
        ' The mandate M7 is stored once, along with the order.
        Assert.Equal(1, Count("FK_SEPAMandat WHERE szMandateNr = 'M7'"))
    End Sub

    ''' <summary>A goods receipt brings a new batch of an article found by its user-defined field.</summary>
    <Fact>
    Public Sub AGoodsReceiptOfANewBatchOfAnArticleFoundByItsFreeFieldIsImported()
        Dim profile = CsvProfile()
        ' Column 9 carries the batch, here NEU-1.
        profile.ItemChargeChk = True : profile.ItemChargeIdx = 9 : profile.ItemNrFreifeldChk = True : profile.ItemNrFreifeldIdx = 1
        ' Every receipt goes to supplier L1, which has no column.
        profile.OrderClientIdDefaultChk = True : profile.OrderClientIdDefault = "L1"
        ' Document type 9 is used for the goods receipt, and the address columns stay empty.
        Dim page = TestProgram.Import(Main.FileType.csvOhneExcelImport, profile, "we.csv", Head & vbLf & "7;;;;;X1;Schraube;3;1,50;NEU-1" & vbLf, importType:=9, prepare:=
            Sub()
                TestProgram.Insert("FK_Lieferant", "LieferantenNr", "L1", "Matchcode", "Lieferant")
                ' A1 holds X1 in szUserdefined1, the value the row gives as its article number,
                ' and has fSerienChargenNr set.
                TestProgram.Insert("FK_Artikel", "SheetNr", 1, "ArtikelNr", "A1", "Bezeichnung", "Schraube", "szUserdefined1", "X1", "fSerienChargenNr", 1)
            End Sub)

        ' The row's 3 units land under A1, not under X1.
        Assert.Equal(3.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos WHERE ArtikelNr = 'A1'")))
    End Sub

End Class
