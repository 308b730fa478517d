Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' The imports of Invoice2go databases, EDIFACT and VDA files, opencofakt, Telvolia and AT
''' Frischeservice XML: each file goes from its reader to the rows in the company database.
''' </summary>
Public Class ImportOtherTests
    ''' <summary>
    ''' Gln is put into customer K1's szUserdefined1 and named as the buyer in the EDIFACT tests.
    ''' Ean is put into article A1's szHauptbarcode and named in each LIN segment, so matches in
    ''' those files resolve to K1 and A1.
    ''' </summary>
    Const Gln = "4000000000024", Ean = "4012345678901"

    ''' <summary>A profile of its own company that takes unknown articles as manual positions.</summary>
    Private Shared Function NewProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        ' These two settings let a file name article numbers the company lacks (X9 in the
        ' Invoice2go test) without the document being refused.
        p.OrderItemNoChk = True : p.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        Return p
    End Function

    ''' <summary>Puts customer K1 (GLN in szUserdefined1) and article A1 (barcode Ean) into the company.</summary>
    Private Shared Sub Known()
        ' Only the customer number, company name and GLN field are set, so fields such as
        ' Liefer_Ort start out as the database leaves them; the refused-order test relies on
        ' Liefer_Ort still being empty.
        TestProgram.Insert("FK_Kunde", "KundenNr", "K1", "Anschrift_Firma", "Kunde eins", "szUserdefined1", Gln)
        TestProgram.Insert("FK_Artikel", "ArtikelNr", "A1", "Bezeichnung", "Artikel eins", "szHauptbarcode", Ean)
    End Sub

    ''' <summary>Asserts a document of that Kennung for that customer, the quantity of article A1 and the archived file.</summary>
    Private Sub AssertWritten(page As frmTransferImport, p As Profile, fileName As String, kennung As Integer, menge As Double, Optional kunde As String = "K1")
        ' The page log and every dialog text are joined into one message, so a failed assertion
        ' shows what the import reported.
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        ' Only the existence of a document with this Kennung is checked, not how many documents
        ' were written.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = " & kennung), log)
        ' GetValue has no WHERE here, so it reads the first document; callers pass Nothing when
        ' the import creates a customer whose number the test cannot know.
        If kunde IsNot Nothing Then Assert.Equal(kunde, CStr(lc.GetValue("SELECT KundenNr FROM FK_Auftrag")))
        ' The sum covers all article positions (PosTyp 0) of A1 in every document. In the
        ' two-group VDA test, 12 is therefore the total over both orders.
        Assert.Equal(menge, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos WHERE ArtikelNr = 'A1' AND PosTyp = 0")))
        Assert.False(File.Exists(Path.Combine(p.Importpath, fileName)), log)
        Assert.NotEmpty(Directory.GetFiles(p.Exportpath, fileName, SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub AnInvoice2goDatabaseOfAKnownDeviceBecomesItsDocumentsWithTheDevicesBearbeiter()
        Dim p = NewProfile()
        ' The setup lambda puts the known data and the zipped database in place before the import
        ' runs.
        Dim page = TestProgram.Import(Main.FileType.Invoice2go, p, Nothing, Nothing, 0,
            Sub()
                Known()
                ' The device's backup: a zip file holding the database.
                Dim folder = TestProgram.NewFolder(), f = Path.Combine(folder, "i2g.sqlite")
                ' The database's device key dev1 is known and assigned to Anna.
                globalProfile.Bearbeiterliste.Add("dev1;Anna")
                Using c As New SQLiteConnection("Data Source=" & f)
                    c.Open()
                    ' Document d1 has no fromdevicename and is the one expected to import. Its
                    ' items are A1 with quantity 2 and the unknown X9. Doubled quotes ('O''Hara',
                    ' 'Kinder''s') are the SQL way to write one apostrophe inside a literal.
                    Using cmd As New SQLiteCommand("CREATE TABLE keyValue(keyID TEXT, value TEXT); INSERT INTO keyValue VALUES('renrirel','dev1');" &
                        "CREATE TABLE document(documentID TEXT, type TEXT, documentNumber INTEGER, documentDate INTEGER, fromdevicename TEXT, contactName TEXT, addressLine1 TEXT, addressLine2 TEXT, addressLine3 TEXT, emailRecipient TEXT, shippingAddressLine1 TEXT, shippingAddressLine2 TEXT, shippingAddressLine3 TEXT);" &
                        "INSERT INTO document VALUES('d1','po',17,9831,NULL,'Muster GmbH','Max Muster','O''Hara-Weg 1','12345 Berlin','m@example.org','Max Muster','Weg 1','12345 Berlin');" &
                        "INSERT INTO document VALUES('d0','inv',16,9830,'Lexware','x','','','','','','','');" &
                        "CREATE TABLE contact(listID TEXT, billingaddress1 TEXT, billingaddress2 TEXT, billingaddress3 TEXT, phone TEXT, mobile TEXT, fax TEXT, website TEXT); INSERT INTO contact VALUES('K1','Max Muster','O''Hara-Weg 1','12345 Berlin','030 1',NULL,NULL,NULL);" &
                        "CREATE TABLE item(documentID TEXT, code TEXT, description TEXT, rate REAL, quantity REAL, checktax1 TEXT, checktax2 TEXT); INSERT INTO item VALUES('d1','A1','Artikel eins',10,2,'Y','N');INSERT INTO item VALUES('d1','X9','Kinder''s Tasse',5,1,'N','N');", c)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' Pooled SQLite connections can keep the file open after Using ends; clearing the
                ' pools releases it before the folder is zipped.
                SQLiteConnection.ClearAllPools()
                ' The whole folder is zipped straight into the profile's import path as i2g.zip,
                ' which AssertWritten then expects to have moved to the export path.
                IO.Compression.ZipFile.CreateFromDirectory(folder, Path.Combine(p.Importpath, "i2g.zip"))
            End Sub)

        ' Only d1's A1 line counts toward the quantity: 2.
        AssertWritten(page, p, "i2g.zip", 1, 2)
        ' The document the Lexware export wrote into the database (fromdevicename) is not imported again.
        Assert.Equal("17", CStr(lc.GetValue("SELECT BestellNr FROM FK_Auftrag")))
        ' Anna comes from the Bearbeiterliste entry "dev1;Anna", which matches the value stored
        ' under keyID 'renrirel' in the database's keyValue table.
        Assert.Equal("Anna", CStr(lc.GetValue("SELECT Bearbeiter FROM FK_Auftrag")))
        ' Texts with an apostrophe find the customer and are stored as they are.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_AuftragPos WHERE PosText LIKE '%Kinder''s Tasse%'"), TestProgram.Log(page))
    End Sub

    <Fact>
    Public Sub AnEdifactOrderFindsItsBuyerByGlnAndItsArticleByEan()
        Dim p = NewProfile()
        ' The EDIFACT tests set OrderClientIdChk with index 1, and customer K1 is then found from
        ' the NAD+BY segment's GLN.
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1
        Dim edi = "UNB+UNOC:3+" & Gln & ":14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96A:UN:EAN008'BGM+220+PO-4711+9'DTM+137:20261201:102'DTM+2:20261210:102'" &
                  "NAD+BY+" & Gln & "::9++Muster GmbH+Weg 1+Berlin++12345+DE'NAD+DP+4000000000048::9++Lager Muster+Hof 2+Hamburg++20095+DE'" &
                  "LIN+1++" & Ean & ":EN'QTY+21:3'PRI+AAA:2.5'UNS+S'UNT+10+1'UNZ+1+1'"

        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", edi, 1, AddressOf Known)

        AssertWritten(page, p, "order.edi", 1, 3)
        Assert.Equal("PO-4711", CStr(lc.GetValue("SELECT BestellNr FROM FK_Auftrag")))
        Assert.Equal(2.5, CDbl(lc.GetValue("SELECT dftArtikelpreisNetto FROM FK_AuftragPos")))
    End Sub

    ''' <summary>The order from AnEdifactOrderFindsItsBuyerByGlnAndItsArticleByEan, of 3 × A1 to a store in Hamburg.</summary>
    Private Const EdiOrder = "UNB+UNOC:3+" & Gln & ":14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96A:UN:EAN008'BGM+220+PO-4711+9'DTM+137:20261201:102'" &
                          "NAD+BY+" & Gln & "::9'NAD+DP+4000000000048::9++Lager Muster+Hof 2+Hamburg++20095+DE'LIN+1++" & Ean & ":EN'QTY+21:3'UNS+S'UNT+9+1'UNZ+1+1'"

    ''' <summary>The company refuses every new document: the order's delivery address does not reach its customer either.</summary>
    <Fact>
    Public Sub AnOrderTheCompanyRefusesLeavesItsCustomerAsItWas()
        Dim p = NewProfile()
        ' UpdateLieferadresse is switched on so that the NAD+DP address would reach customer K1 if
        ' the document were stored.
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1 : p.UpdateLieferadresse = True
        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", EdiOrder, 1,
            Sub()
                Known()
                ' The trigger aborts every insert into FK_Auftrag, so writing the document must
                ' fail.
                lc.ExecuteNonQuery("CREATE TRIGGER gesperrt BEFORE INSERT ON FK_Auftrag BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
            End Sub)

        ' The failure has to appear in the log as Error 1216.
        Assert.Contains("Error 1216", TestProgram.Log(page, ""))
        ' Liefer_Ort must stay empty: the Hamburg delivery address may not be written to the
        ' customer when its document is refused.
        Assert.Equal("", lc.GetValue("SELECT Liefer_Ort FROM FK_Kunde WHERE KundenNr = 'K1'"))
    End Sub

    ''' <summary>With reservations on, a reservation the company refuses leaves the position unreserved.</summary>
    <Fact>
    Public Sub APositionWhoseReservationIsRefusedIsNotMarkedReserved()
        Dim p = NewProfile()
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1 : p.OrderLagerbuchung = True
        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", EdiOrder, 1,
            Sub()
                Known()
                lc.ExecuteNonQuery("UPDATE FK_Config SET lState = 1 WHERE szName = 'fArtikelReservierung'")
                ' The trigger makes every reservation insert fail while the order itself can still
                ' be written.
                lc.ExecuteNonQuery("CREATE TRIGGER gesperrt BEFORE INSERT ON FK_Artikelreservierung BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
            End Sub)

        Assert.True(TestProgram.Log(page, "").Contains("Error 1220"), TestProgram.Log(page))
        Assert.Equal(0, CInt(lc.GetValue("SELECT fReserviert FROM FK_AuftragPos WHERE ArtikelNr = 'A1'")))
    End Sub

    ''' <summary>
    ''' With delivery addresses kept per document, a delivery party whose GLN no address or customer
    ''' holds gets the address the order gives for it.
    ''' </summary>
    <Fact>
    Public Sub AnEdifactOrderToANewDeliveryPartyGetsThatPartysAddress()
        Dim p = NewProfile()
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1 : p.Anschrift2Vorgang = True
        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", EdiOrder, 1,
            Sub()
                Known()
                ' Every customer gets the city Berlin, which differs from Hamburg, the city of the
                ' NAD+DP party.
                lc.ExecuteNonQuery("UPDATE FK_Kunde SET Anschrift_Ort = 'Berlin'")
            End Sub)

        AssertWritten(page, p, "order.edi", 1, 3)
        ' The Hamburg row of lAnschriftArt 2 can only come from the NAD+DP segment of EdiOrder.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE lAnschriftArt = 2 AND Anschrift_Ort = 'Hamburg'"), TestProgram.Log(page))
    End Sub

    ''' <summary>
    ''' A line amount (MOA+66) before the line's quantity gives no unit price, and a new buyer from
    ''' Finland, a member of the EU, is created with taxable turnover.
    ''' </summary>
    <Fact>
    Public Sub AnEdifactOrderOfANewFinnishBuyerWithTheLineAmountBeforeTheQuantityIsImported()
        Dim p = NewProfile()
        ' CreateClient lets the unknown GLN in NAD+BY produce a new customer instead of a refusal.
        p.CreateClient = True
        ' MOA+66:30 comes before QTY+21:12 on the same line.
        Dim edi = "UNB+UNOC:3+4000000000055:14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96A:UN:EAN008'BGM+220+PO-4714+9'DTM+137:20261201:102'" &
                  "NAD+BY+4000000000055::9++Oy Suomi+Katu 1+Helsinki++00100+FI'" &
                  "LIN+1++" & Ean & ":EN'MOA+66:30'QTY+21:12'UNS+S'UNT+8+1'UNZ+1+1'"

        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", edi, 1, AddressOf Known)

        Dim log = TestProgram.Log(page)
        Assert.Equal(12.0, CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos")))
        Dim price = CDbl(lc.GetValue("SELECT dftArtikelpreisNetto FROM FK_AuftragPos"))
        ' Double division of 30 by 0 gives Infinity, and 0 by 0 gives NaN. The price must be
        ' neither, so a line amount read before any quantity must not turn into a unit price.
        Assert.False(Double.IsInfinity(price) OrElse Double.IsNaN(price), log)
        ' The new customer is found by its city, Helsinki, because the test does not know the
        ' number it was given.
        Assert.Equal(1, CInt(lc.GetValue("SELECT bKontierung_Umsaetze_Steuerbar FROM FK_Kunde WHERE Anschrift_Ort = 'Helsinki'")))
    End Sub

    ''' <summary>A 128-character VDA record of that type, with texts at the given offsets: offset, text, ….</summary>
    Private Shared Function Vda(type As String, ParamArray f() As Object) As String
        ' The record starts with the type followed by "01" and is padded with spaces to 128
        ' characters. For example, Vda("519") is "51901" and 123 spaces.
        Dim s = (type & "01").PadRight(128).ToCharArray
        ' The arguments come in pairs of offset and text. An odd count runs past the array, and a
        ' text reaching beyond character 128 makes CopyTo throw.
        For i = 0 To f.Length - 1 Step 2
            ' Each text overwrites the padding from its offset. Vda("511", 5, "K1", 14, "L7") puts
            ' K1 at characters 5–6 and L7 at 14–15.
            CStr(f(i + 1)).CopyTo(0, s, CInt(f(i)), CStr(f(i + 1)).Length)
        Next
        ' CRLF closes each record, so the records can simply be concatenated into a file.
        Return New String(s) & vbCrLf
    End Function

    ''' <summary>A VDA profile: customer number from 511, call-off number and supplier article number from 512.</summary>
    Private Function VdaProfile() As Profile
        Dim p = NewProfile()
        ' The customer number is taken from the 511 record, where the tests put K1 at offset 5.
        p.OrderClientIdChk = True : p.OrderClientIdIdx = EDIVDA.CombotToRecordtypes.Type_511 : p.OrderClientIdZIdx = EDIVDA.itemtypes.CustomerNumber
        ' The call-off number is taken from the 512 record (LAB-1 at offset 8 in the tests) and
        ' becomes the document's BestellNr.
        p.OrderIDChk = True : p.OrderIDIdx = EDIVDA.CombotToRecordtypes.Type_512 : p.OrderIDLIdx = EDIVDA.itemtypes.DeliveryCallOffnumberNEW
        ' The supplier article number is also taken from 512, where the tests write A1 at offset
        ' 60.
        p.OrderItemNoChk = True : p.OrderItemNoIdx = EDIVDA.CombotToRecordtypes.Type_512 : p.OrderItemNoLIdx = EDIVDA.itemtypes.ArticlenumberSupplier
        Return p
    End Function

    <Fact>
    Public Sub AVdaDeliveryScheduleBecomesOnePositionPerCallOff()
        Dim p = VdaProfile()
        ' One 511 header, one 512 call-off, one 513 record holding two call-offs from offset 47,
        ' and a closing 519.
        Dim vdaFile = Vda("511", 5, "K1", 14, "L7") & Vda("512", 8, "LAB-1", 60, "A1") & Vda("513", 47, "261215000000005261222000000007") & Vda("519")

        Dim page = TestProgram.Import(Main.FileType.EDIVDA, p, "abruf.vda", vdaFile, 1, AddressOf Known)

        ' The two call-offs of the 513 record must add up to 12 pieces of A1.
        AssertWritten(page, p, "abruf.vda", 1, 12)
        ' Each call-off becomes its own position, so there are exactly two A1 positions rather
        ' than one combined line.
        Assert.Equal(2, CInt(lc.GetValue("SELECT COUNT(*) FROM FK_AuftragPos WHERE ArtikelNr = 'A1'")))
        Assert.Equal("LAB-1", CStr(lc.GetValue("SELECT BestellNr FROM FK_Auftrag")))
    End Sub

    <Fact>
    Public Sub AnOpencofaktOrderCreatesItsCustomerAndPricesPerPriceUnit()
        Dim p = NewProfile()
        ' No customer matches the file, so CreateClient must produce one from the
        ' rechnungsanschrift block.
        p.CreateClient = True
        Dim xml = "<auftraege><auftrag><kundenbestellnr>OC-1</kundenbestellnr><datum>2026-12-01</datum><lieferdatum>2026-12-10</lieferdatum><bemerkung>bitte klingeln</bemerkung>" &
                  "<rechnungsanschrift><name1>Muster GmbH</name1><name2>Muster</name2><strasse>Weg 1</strasse><plz>12345</plz><ort>Berlin</ort><land_kz>DE</land_kz></rechnungsanschrift>" &
                  "<positionen><position><artikelnr>A1</artikelnr><katalognr>K-1</katalognr><artikeltext>Schraube</artikeltext><auftragsmenge>4</auftragsmenge><vk>250</vk><preiseinheit>100</preiseinheit></position></positionen></auftrag></auftraege>"

        Dim page = TestProgram.Import(Main.FileType.opencofakt, p, "auftrag.xml", xml, 1, AddressOf Known)

        ' Nothing skips the customer check in AssertWritten because the created customer's number
        ' is not known in advance.
        AssertWritten(page, p, "auftrag.xml", 1, 4, Nothing)
        Assert.Equal("Muster GmbH", CStr(lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr <> 'K1'")))
        ' The vk 250 applies per preiseinheit 100, so the unit price is 250 / 100 = 2.5 for each
        ' of the 4 pieces.
        Assert.Equal(2.5, CDbl(lc.GetValue("SELECT dftArtikelpreisNetto FROM FK_AuftragPos")))
    End Sub

    <Fact>
    Public Sub ATelvoliaPrintJobBecomesItsArticleAndTwoAddressTexts()
        Dim p = NewProfile()
        ' The Telvolia file carries no customer number, so the default customer K1 is used and
        ' AssertWritten's K1 check holds.
        p.OrderClientIdDefaultChk = True : p.OrderClientIdDefault = "K1"
        ' The same address block fills the invoice, delivery and sender addresses.
        Dim adr = "<Firma>Muster GmbH</Firma><Name>Max Muster</Name><Strasse>Weg 1</Strasse><PLZ>12345</PLZ><Ort>Berlin</Ort><Land>DE</Land>"
        Dim xml = "<daten><Auftrag><Auftragsnummer>T-1</Auftragsnummer><Artikelnummer>A1</Artikelnummer><Produktbezeichnung>Flyer A5</Produktbezeichnung>" &
                  "<Freigabedatum>01.12.2026</Freigabedatum><Versanddatum>10.12.2026</Versanddatum><Menge>500</Menge>" &
                  "<Rechnungsadresse>" & adr & "</Rechnungsadresse><Lieferadresse>" & adr & "</Lieferadresse><Absendeadresse>" & adr & "</Absendeadresse>" &
                  "<Preise><VK>0,10</VK><Zahlart>Rechnung</Zahlart></Preise></Auftrag></daten>"

        Dim page = TestProgram.Import(Main.FileType.TelvoliaXML, p, "job.xml", xml, 1, AddressOf Known)

        AssertWritten(page, p, "job.xml", 1, 500)
        Assert.Equal(0.1, CDbl(lc.GetValue("SELECT dftArtikelpreisNetto FROM FK_AuftragPos WHERE PosTyp = 0")))
        ' Only two text positions (PosTyp 2) are expected, ordered by PosNr. Their first lines, up
        ' to the first vbCr, read "Lieferadresse" and then "Absender"; the invoice address adds no
        ' text position.
        Assert.Equal({"Lieferadresse", "Absender"}, lc.GetTable("SELECT PosText FROM FK_AuftragPos WHERE PosTyp = 2 ORDER BY PosNr").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)).Split(vbCr)(0)))
    End Sub

    <Fact>
    Public Sub AnAtFrischeserviceStockOutOrderBecomesAnOrderConfirmationOfItsCustomer()
        Dim p = NewProfile()
        ' The root element carries the AuftragImport.xsd namespace, and its Auftrag has AuftragArt
        ' Auslagerung for customer K1.
        Dim xml = "<AuftragData xmlns=""http://tempuri.org/AuftragImport.xsd""><Auftrag><AuftragArt>Auslagerung</AuftragArt><AuftragLiefertermin>2026-12-10T00:00:00</AuftragLiefertermin>" &
                  "<AuftragLieferscheinNummer>LS-9</AuftragLieferscheinNummer><Kundennummer>K1</Kundennummer>" &
                  "<AuftragEmpfaenger><Name1>Muster GmbH</Name1><Name2>Max Muster</Name2><Strasse>Weg 1</Strasse><Lkz>DE</Lkz><Plz>12345</Plz><Ort>Berlin</Ort></AuftragEmpfaenger>" &
                  "<AuftragArtikel><PosNummer>1</PosNummer><ArtikelNummerKunde>A1</ArtikelNummerKunde><Menge>6</Menge></AuftragArtikel></Auftrag></AuftragData>"

        Dim page = TestProgram.Import(Main.FileType.IxneReleservice, p, "auftrag.xml", xml, 0, AddressOf Known)

        ' The order is expected as Kennung 1 with 6 pieces of A1, for customer K1 by
        ' AssertWritten's default.
        AssertWritten(page, p, "auftrag.xml", 1, 6)
    End Sub

    <Fact>
    Public Sub AnAtFrischeserviceStatusBecomesADeliveryNoteOfTheMovedBatch()
        Dim p = NewProfile()
        ' ItemChargeChk brings in the batch from VorgangCharge1, and OrderNumberChk the order
        ' number 4711.
        p.ItemChargeChk = True : p.OrderNumberChk = True
        Dim xml = "<StatusData xmlns=""http://tempuri.org/AuftragStatus.xsd""><Status><Kunde>AT-100</Kunde><Lieferschein>LS-7</Lieferschein><Referenz>K1</Referenz><AuftragNummer>4711</AuftragNummer><Sendungsnummer>SN-0815</Sendungsnummer>" &
                  "<Lagerbewegung><VorgangArt>Auslagerung</VorgangArt><VorgangReferenz>K1</VorgangReferenz><VorgangArtikel>A1</VorgangArtikel><VorgangMenge>4</VorgangMenge><VorgangCharge1>L-1</VorgangCharge1></Lagerbewegung></Status></StatusData>"

        ' A1 is kept in batches; a position without its batch is refused.
        Dim page = TestProgram.Import(Main.FileType.IxneReleservice, p, "status.xml", xml, 2,
            Sub()
                Known()
                ' This marks A1 as kept in batches, so its position needs the batch named in the
                ' status.
                lc.ExecuteNonQuery("UPDATE FK_Artikel SET fSerienChargenNr = 1 WHERE ArtikelNr = 'A1'")
                ' Batch L-1 is created for A1 through the article's SheetNr, with 10 free, which
                ' is more than the 4 the status moves out.
                lc.ExecuteNonQuery("INSERT INTO FK_SerienNr (lID, lArtikelID, szSerienNr, fChargenNr, dftMengeFrei) SELECT 1, SheetNr, 'L-1', 1, 10 FROM FK_Artikel WHERE ArtikelNr = 'A1'")
            End Sub)

        ' The status file is expected to write a Kennung 2 document of 4 pieces of A1.
        AssertWritten(page, p, "status.xml", 2, 4)
        ' AuftragsNr and BestellNr are joined with a space in SQL, so one query checks both 4711
        ' and LS-7.
        Assert.Equal("4711 LS-7", CStr(lc.GetValue("SELECT AuftragsNr || ' ' || BestellNr FROM FK_Auftrag")))
        ' The Sendungsnummer SN-0815 has to appear somewhere in the document's footer text.
        Assert.Contains("SN-0815", CStr(lc.GetValue("SELECT Texte_Fusstext FROM FK_Auftrag")))
    End Sub

    ''' <summary>
    ''' A file whose segments end in bare line feeds, with a UNB without qualifiers and a document number holding an
    ''' escaped plus ("?+"), is read as EDIFACT: the order is imported with its number whole.
    ''' </summary>
    <Fact>
    Public Sub AnEdifactOrderWithLineFeedsAPlainUnbAndAnEscapedPlusIsReadWhole()
        Dim p = NewProfile()
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1
        ' The UNB names both parties without a ":14" qualifier, and every segment ends in an
        ' apostrophe followed by a bare vbLf. In "PO?+4711", the "?" releases the plus so that it
        ' is not read as a separator.
        Dim edi = "UNB+UNOC:3+" & Gln & "+4000000000017+261201:1200+1'" & vbLf & "UNH+1+ORDERS:D:96A:UN:EAN008'" & vbLf & "BGM+220+PO?+4711+9'" & vbLf & "DTM+137:20261201:102'" & vbLf &
                  "NAD+BY+" & Gln & "::9'" & vbLf & "LIN+1++" & Ean & ":EN'" & vbLf & "QTY+21:3'" & vbLf & "UNS+S'" & vbLf & "UNT+8+1'" & vbLf & "UNZ+1+1'" & vbLf

        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", edi, 1, AddressOf Known)

        AssertWritten(page, p, "order.edi", 1, 3)
        ' The release character is dropped and the plus kept, so the whole number reads PO+4711.
        Assert.Equal("PO+4711", CStr(lc.GetValue("SELECT BestellNr FROM FK_Auftrag")))
    End Sub

    ''' <summary>A D96B order whose delivery party is unknown is refused, though a valid currency follows the party.</summary>
    <Fact>
    Public Sub AnEdifactD96bOrderWithAnUnknownDeliveryPartyIsNotImported()
        Dim p = NewProfile()
        ' OrderGLNWarenempfängerfreifeldChk makes the NAD+DP party's GLN matter, and no customer
        ' or address holds 4000000000048.
        p.OrderClientIdChk = True : p.OrderClientIdIdx = 1 : p.OrderGLNWarenempfängerfreifeldChk = True
        ' The CUX segment follows NAD+DP, so reading a valid currency after the party must not
        ' clear the unknown-party refusal.
        Dim edi = "UNB+UNOC:3+" & Gln & ":14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96B:UN'BGM+220+PO-4712+9'DTM+137:20261201:102'" &
                  "NAD+BY+" & Gln & "::9'NAD+DP+4000000000048::9++Lager Muster+Hof 2+Hamburg++20095+DE'CUX+2:EUR:9'" &
                  "LIN+1++" & Ean & ":EN'QTY+21:3'UNS+S'UNT+10+1'UNZ+1+1'"

        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", edi, 1, AddressOf Known)

        Dim log = TestProgram.Log(page)
        Assert.Contains("Warenempfänger zu GLN 4000000000048", log)
        Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"), log)
    End Sub

    ''' <summary>
    ''' A VDA file with two call-off groups, each closed by its 519, becomes two orders; a call-off dated 000000
    ''' (backlog) is due at once.
    ''' </summary>
    <Fact>
    Public Sub AVdaFileWithTwoCallOffGroupsBecomesTwoOrders()
        Dim p = VdaProfile()
        ' Each 512 call-off group ends in its own 519. The second group's 513 starts with the date
        ' 000000, which the summary calls a backlog due at once.
        Dim vdaFile = Vda("511", 5, "K1", 14, "L7") & Vda("512", 8, "LAB-1", 60, "A1") & Vda("513", 47, "261215000000005") & Vda("519") &
                      Vda("512", 8, "LAB-2", 60, "A1") & Vda("513", 47, "000000000000007") & Vda("519")

        Dim page = TestProgram.Import(Main.FileType.EDIVDA, p, "abruf.vda", vdaFile, 1, AddressOf Known)

        ' AssertWritten's quantity sum covers both orders, 12 in all, and its customer check reads
        ' the first document, which is K1 in both cases.
        AssertWritten(page, p, "abruf.vda", 1, 12)
        ' One document per group, with the call-off numbers LAB-1 and LAB-2 as BestellNr, sorted
        ' to make the comparison independent of insert order.
        Assert.Equal({"LAB-1", "LAB-2"}, lc.GetTable("SELECT BestellNr FROM FK_Auftrag ORDER BY BestellNr").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
    End Sub
End Class
