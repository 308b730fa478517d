Imports RenriRel.My

''' <summary>One import per XML reader: the file becomes an Auftragsbestätigung in the company and is archived.</summary>
Public Class ImportXmlTests
    ''' <summary>
    ''' Imports the file as an Auftragsbestätigung, with new customers and unknown articles as manual
    ''' positions (PosText = number and name), after seeding an existing customer if given, with net prices if asked and the
    ''' further settings of setup. Returns the log.
    ''' </summary>
    Private Function Run(fileType As Main.FileType, fileName As String, xml As String, Optional customer As String = Nothing, Optional archived As Boolean = True, Optional netto As Boolean = False, Optional setup As Action(Of Profile) = Nothing) As String
        ' Every call starts from a fresh TestProgram.ImportProfile, and the lines below set it the
        ' same way each time, so tests differ only in file type, file content and the optional
        ' arguments.
        Dim profile = TestProgram.ImportProfile()
        profile.CreateClient = True
        ' With unbekannte_als_manuelle_Position the tests need no article master data. Qty then
        ' finds each position by its PosText, which begins with the article number.
        profile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        profile.Standardsteuer = 19
        profile.ItemBezeichnungChk = True
        ' The price mode changes only when netto is asked for. Otherwise the ImportProfile default
        ' stays, and the other tests treat that default as gross, e.g. shipping 4.90 stored as
        ' 4.12.
        If netto Then profile.Preisangaben = Profile.preise.netto
        ' setup runs after the defaults, so a test can override any of them, e.g.
        ' VerwendungKundennummer. A missing setup is skipped by the null-conditional call.
        setup?.Invoke(profile)
        ' Only the known-customer tests pass a number (20001, 20002). It must equal the customer
        ' number inside their file, so the order is written to that existing KundenNr.
        If customer IsNot Nothing Then
            ' Company is set to the profile's LexwareDatabase before ConnectToCompany, so the
            ' INSERT goes to the same company the import writes into.
            lc.Company = profile.LexwareDatabase
            lc.ConnectToCompany()
            lc.ExecuteNonQuery("INSERT INTO FK_Kunde (KundenNr, Anschrift_Firma) VALUES ('" & customer & "', 'Handel AG')")
        End If
        ' importType:=1 is the same value the tax-prompt test selects through
        ' cmbImportType.SelectedIndex = 1.
        Dim page = TestProgram.Import(fileType, profile, fileName, xml, importType:=1)
        ' The page log and every recorded dialog text are joined by line feeds, so a message shown
        ' only in a dialog can still be found with Contains.
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        ' If archived is True, the file must be gone from Importpath. If archived is False, it
        ' must still be there, as for a refused i-Deal or SOB file. The log is the failure
        ' message.
        Assert.True(archived <> IO.File.Exists(IO.Path.Combine(profile.Importpath, fileName)), log)
        Return log
    End Function

    ''' <summary>Whether an Auftragsbestätigung matching the condition was written.</summary>
    Private Function Written(where As String) As Boolean
        ' The condition is ANDed after AuftragsKennung = 1, so callers pass only the extra column
        ' tests, e.g. BestellNr and Anschrift_Ort.
        Return lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 1 AND " & where)
    End Function

    ''' <summary>The quantity of the positions whose text starts with the given one.</summary>
    Private Function Qty(posText As String) As Double
        ' The trailing % matches every position whose text begins with posText, and SUM adds them,
        ' so split positions of one article still count together. "AB-A" does not match "AB-B".
        Return CDbl(lc.GetValue("SELECT SUM(Artikel_Menge) FROM FK_AuftragPos WHERE PosText LIKE '" & posText & "%'"))
    End Function

    <Fact>
    Public Sub AStratoOrderBecomesAnOrderWithItsPositionsAndShipping()
        ' The item gives TaxRate as 19, while the shipping line gives 0.19. The net shipping check
        ' below depends on 0.19 being read as 19 %.
        Dim xml = "<Orders><Order><OrderNumber>S-1</OrderNumber><CreationDate>2026-12-01</CreationDate>" &
                  "<Addresses><BillingAddress><Company>Stern GmbH</Company><FirstName>Eva</FirstName><LastName>Stern</LastName><Street>Weg 2</Street><Zipcode>10115</Zipcode><City>Berlin</City><EMail>e@example.org</EMail><Country>DE</Country></BillingAddress></Addresses>" &
                  "<LineItems><LineItem><Id>ST-1</Id><Name>Tasse</Name><Quantity>2</Quantity><UnitPrice>5.00</UnitPrice><TotalPrice>10.00</TotalPrice><TaxRate>19</TaxRate><OrderUnit>piece</OrderUnit></LineItem>" &
                  "<LineItemShipping><Id>DHL</Id><Name>DHL</Name><TotalPrice>4.90</TotalPrice><TaxRate>0.19</TaxRate></LineItemShipping></LineItems></Order></Orders>"
        Dim log = Run(Main.FileType.epagesXML, "s.xml", xml)
        Assert.True(Written("BestellNr = 'S-1' AND Anschrift_Ort = 'Berlin'"), log)
        ' Quantity 2 of ST-1 becomes the summed Artikel_Menge. The shipping check after it
        ' compares exactly: 4.90 / 1.19 = 4.1176, expected as 4.12.
        Assert.Equal(2.0, Qty("ST-1"))
        ' The customer is taxable, so the gross shipping costs are stored net: 4.90 / 1.19.
        Assert.Equal(4.12, CDbl(lc.GetValue("SELECT Summen_preis FROM FK_AuftragPos WHERE PosText LIKE 'DHL%'")))
    End Sub

    ''' <summary>A Strato order of one Tasse at 10.00 for a new German customer of that company name.</summary>
    Private Shared Function StratoXml(company As String) As String
        ' The order number is fixed at S-2 and only the company varies, so tests read results by
        ' BestellNr or by company name. The company text is inserted raw, so callers escape
        ' entities themselves.
        Return "<Orders><Order><OrderNumber>S-2</OrderNumber><CreationDate>2026-12-01</CreationDate>" &
               "<Addresses><BillingAddress><Company>" & company & "</Company><LastName>Stern</LastName><Street>Weg 2</Street><Zipcode>10115</Zipcode><City>Berlin</City><Country>DE</Country></BillingAddress></Addresses>" &
               "<LineItems><LineItem><Id>ST-1</Id><Name>Tasse</Name><Quantity>1</Quantity><UnitPrice>10.00</UnitPrice><TotalPrice>10.00</TotalPrice><TaxRate>19</TaxRate></LineItem></LineItems></Order></Orders>"
    End Function

    ''' <summary>The file does not say whether the customer is taxable, so the country (DE) decides.</summary>
    <Fact>
    Public Sub ANewGermanCustomerOfAFileWithoutTaxFlagIsTaxableAndItsOrderCarriesVat()
        ' The total VAT checked below is the part contained in the gross 10.00: 10.00 / 1.19 =
        ' 8.40 net, 10.00 - 8.40 = 1.60. Assert.Equal with precision 2 absorbs 1.5966.
        Run(Main.FileType.epagesXML, "s.xml", StratoXml("Stern GmbH"))
        ' No tax flag is in the file, so bKontierung_Umsaetze_Steuerbar = 1 on the new customer
        ' shows the country DE decided it.
        Assert.Equal(1, CInt(lc.GetValue("SELECT bKontierung_Umsaetze_Steuerbar FROM FK_Kunde WHERE Anschrift_Firma = 'Stern GmbH'")))
        ' 19 % of the gross 10.00.
        Assert.Equal(1.6, CDbl(lc.GetValue("SELECT Summen_ust_gesamt FROM FK_Auftrag WHERE BestellNr = 'S-2'")), 2)
    End Sub

    ''' <summary>The customer number, set to go to free field 1, is not overwritten by the order's comment.</summary>
    <Fact>
    Public Sub AStratoCustomerNumberMeantForTheFirstFreeFieldStaysThere()
        ' Both elements are inserted in front of CreationDate by replacing its opening tag. The
        ' comment is present so that both values compete for the same free field.
        Dim xml = StratoXml("Stern GmbH").Replace("<CreationDate>", "<CustomerNumber>KD-9</CustomerNumber><CustomerComment>Bitte klingeln</CustomerComment><CreationDate>")
        Dim log = Run(Main.FileType.epagesXML, "s.xml", xml, setup:=Sub(p) p.VerwendungKundennummer = 1)
        ' szUserdefined1 must hold KD-9. If the comment Bitte klingeln had been written last, this
        ' condition fails.
        Assert.True(Written("szUserdefined1 = 'KD-9'"), log)
    End Sub

    <Fact>
    Public Sub AStratoCompanyNameWithAnEntityIsStoredAsItsText()
        ' The ampersand is written as &amp; because StratoXml puts the company into the XML
        ' unescaped.
        Run(Main.FileType.epagesXML, "s.xml", StratoXml("Müller &amp; Söhne GmbH"))
        ' The query has no filter. It returns the first Anschrift_Firma and expects the decoded
        ' "&" in it.
        Assert.Equal("Müller & Söhne GmbH", lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde"))
    End Sub

    <Fact>
    Public Sub AnOpentransOrderBecomesAnOrderWithItsPositionsAndShipping()
        ' NAME and NAME2 carry the company and the last name. CITY Dresden is what the assertion
        ' below matches.
        Dim party = "<PARTY><ADDRESS><NAME>Kunde AG</NAME><NAME2>Berg</NAME2><STREET>Allee 4</STREET><ZIP>01067</ZIP><CITY>Dresden</CITY><COUNTRY>DE</COUNTRY><EMAIL>b@example.org</EMAIL></ADDRESS></PARTY>"
        ' The shipping amount comes from REMARK shipping_fee and its name from REMARK
        ' delivery_method. There is no separate shipping element in this format.
        Dim xml = "<ORDER><ORDER_HEADER><ORDER_INFO><ORDER_ID>OT-1</ORDER_ID><ORDER_DATE>2026-12-01</ORDER_DATE>" &
                  "<ORDER_PARTIES><BUYER_PARTY>" & party & "</BUYER_PARTY></ORDER_PARTIES>" &
                  "<REMARK type=""shipping_fee"">5.00</REMARK><REMARK type=""delivery_method"">DHL</REMARK></ORDER_INFO></ORDER_HEADER>" &
                  "<ORDER_ITEM_LIST><ORDER_ITEM><ARTICLE_ID><SUPPLIER_AID>OT-A</SUPPLIER_AID><DESCRIPTION_SHORT>Kabel</DESCRIPTION_SHORT></ARTICLE_ID><QUANTITY>4</QUANTITY>" &
                  "<ARTICLE_PRICE><PRICE_AMOUNT>2.50</PRICE_AMOUNT><PRICE_LINE_AMOUNT>10.00</PRICE_LINE_AMOUNT><TAX>0.19</TAX></ARTICLE_PRICE></ORDER_ITEM></ORDER_ITEM_LIST>" &
                  "<ORDER_SUMMARY><TOTAL_AMOUNT>16.85</TOTAL_AMOUNT></ORDER_SUMMARY></ORDER>"
        Dim log = Run(Main.FileType.OpentransXMLImport, "o.xml", xml)
        Assert.True(Written("BestellNr = 'OT-1' AND Anschrift_Ort = 'Dresden'"), log)
        Assert.Equal(4.0, Qty("OT-A"))
        ' The shipping position is named after the delivery_method DHL and written with quantity
        ' 1.
        Assert.Equal(1.0, Qty("DHL"))
    End Sub

    ''' <summary>A Shopfactory order of two vases, shipping by Post and payment Vorkasse with that gross surcharge.</summary>
    Private Shared Function ShopfactoryXml(surcharge As String) As String
        ' The amounts add up: 2 × 10.00 = 20.00, plus 3.80 tax (19 %), plus 4.00 shipping, gives
        ' total_price_inc_tax 27.80. The surcharge argument does not change that total.
        Return "<orders><order order_id=""SF-1""><customer><customer_fields><label2>Kundennummer</label2><value2>Wenn bereits Kunde?</value2></customer_fields>" &
                  "<address type=""billing""><organization>Blume OHG</organization><first_name>Ida</first_name><last_name>Rose</last_name><street>Gasse</street><house_number>7</house_number><postal_code>04109</postal_code><locality>Leipzig</locality><countrycode>DE</countrycode><email>i@example.org</email></address></customer>" &
                  "<details><order_date>2026-12-01</order_date><subtotals>20.00</subtotals><total_price_inc_tax>27.80</total_price_inc_tax></details>" &
                  "<product><name>Vase</name><catelog_num>SF-A</catelog_num><quantity>2</quantity><price>10.00</price><subtotal>20.00</subtotal><taxes><rate>19</rate><value>3.80</value></taxes></product>" &
                  "<shipping><method>Post</method><total_costs>4.00</total_costs></shipping><payment><payment_method>Vorkasse</payment_method><payment_data><surcharge>" & surcharge & "</surcharge></payment_data></payment></order></orders>"
    End Function

    <Fact>
    Public Sub AShopfactoryFileBecomesAnOrderWithItsPositionsAndShipping()
        ' The surcharge "0" keeps this test to products and shipping. The Vorkasse surcharge is
        ' checked separately.
        Dim log = Run(Main.FileType.Shopfactory, "sf.xml", ShopfactoryXml("0"))
        Assert.True(Written("BestellNr = 'SF-1' AND Anschrift_Ort = 'Leipzig'"), log)
        Assert.Equal(2.0, Qty("SF-A"))
        ' Shipping becomes one position whose text starts with the method name Post.
        Assert.Equal(1.0, Qty("Post"))
    End Sub

    ''' <summary>The gross surcharge 5.95 is read with its decimal point whatever the locale and the gross-price profile stores it net once: 5.95 / 1.19.</summary>
    <Fact>
    Public Sub AShopfactoryPaymentSurchargeIsStoredNet()
        ' The surcharge is passed as text, so "5.95" reaches the file exactly as written, decimal
        ' point included.
        Run(Main.FileType.Shopfactory, "sf.xml", ShopfactoryXml("5.95"))
        ' The position is found by the payment_method Vorkasse. 5.95 / 1.19 = 5.00, so dividing
        ' twice or not at all would miss 5.0 at two decimals.
        Assert.Equal(5.0, CDbl(lc.GetValue("SELECT Summen_preis FROM FK_AuftragPos WHERE PosText LIKE 'Vorkasse%'")), 2)
    End Sub

    ''' <summary>
    ''' With ShopfactoryUseURL "Import starten" downloads the shop's orders from the address of the
    ''' setting ShopfactoryURL; a later run fetches only the orders after the last one written.
    ''' </summary>
    <Fact>
    Public Sub AShopfactoryDownloadWritesEachOrderOfTheShopOnce()
        Dim profile = TestProgram.ImportProfile()
        ' These are the same import defaults Run sets, repeated because this test calls
        ' TestProgram.Import itself without a file.
        profile.CreateClient = True : profile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : profile.Standardsteuer = 19
        ' The username and password are the same ones given to the ShopfactoryServer below.
        profile.ShopfactoryUseURL = True : profile.ShopfactoryUsername = "shop" : profile.ShopfactoryPassword = "geheim"
        ' Nothing is passed as file name and XML because the orders come from the download. The
        ' lambda returns the written BestellNr values, sorted and comma-joined, then a line feed
        ' and the log. StartsWith therefore checks the exact list.
        Dim importRun = Function()
                          Dim page = TestProgram.Import(Main.FileType.Shopfactory, profile, Nothing, Nothing, importType:=1)
                          Return String.Join(",", lc.GetTable("SELECT BestellNr FROM FK_Auftrag WHERE AuftragsKennung = 1 ORDER BY BestellNr").Rows.Cast(Of DataRow).Select(Function(r) r(0))) & vbLf & TestProgram.Log(page)
                      End Function
        ' One free port serves both the ShopfactoryURL setting and the local server, so the import
        ' reaches only that server.
        Dim port = TestProgram.FreePort()
        ' The setting goes into the .config of the running program (here the tests') as a user writes it there.
        Dim config = Configuration.ConfigurationManager.OpenExeConfiguration(Configuration.ConfigurationUserLevel.None)
        ' The config file's text is kept so Finally can restore it even when an assertion fails.
        ' config.Save writes the added setting to disk.
        Dim original = IO.File.ReadAllText(config.FilePath)
        config.AppSettings.Settings.Add("ShopfactoryURL", "http://127.0.0.1:" & port & "/webshop/sale_manager_xml.cgi")
        config.Save()
        ' maxOrderID is reset to 0, so the first run starts without a remembered last order and
        ' must fetch both 1001 and 1002.
        rw.Save("maxOrderID", 0)
        Try
            ' The Using block disposes the server before Finally restores the config.
            Using server As New ShopfactoryServer(port, "shop", "geheim")
                server.AddOrder(1001, "Rose", "rose@example.org", "Leipzig", "SF-A", 2, 10D)
                server.AddOrder(1002, "Klee", "klee@example.org", "Halle", "SF-B", 1, 5D)
                Dim log As String = importRun()
                Assert.True(log.StartsWith("1001,1002" & vbLf), log)
                ' The second run finds no new order. The list must stay 1001,1002; a duplicate
                ' would show up as 1001,1001,1002,1002.
                log = importRun()
                Assert.True(log.StartsWith("1001,1002" & vbLf), log)
                ' A third order is added only after two runs, so the next run must add 1003 alone.
                server.AddOrder(1003, "Mohn", "mohn@example.org", "Jena", "SF-C", 3, 4D)
                log = importRun()
                Assert.True(log.StartsWith("1001,1002,1003" & vbLf), log)
            End Using
        Finally
            ' The saved text is written back in full instead of removing the key, which also
            ' undoes anything else config.Save changed.
            IO.File.WriteAllText(config.FilePath, original)
        End Try
    End Sub

    <Fact>
    Public Sub AfterbuyArticlesOfBuyersWithoutCustomerNumberBecomeOrdersOfTheirOwnWithNetShipping()
        ' The amounts use decimal commas. Gruppensumme 11,90 is 2 × 5,95. Kundennummer is present
        ' but empty.
        Dim art = "<Artikel><Kundennummer></Kundennummer><EbayTransID>AB-1</EbayTransID><EndeDerAuktion>01.12.2026</EndeDerAuktion><Gruppensumme>11,90</Gruppensumme>" &
                  "<Vorname>Max</Vorname><Nachname>Mohn</Nachname><Strasse>Feld 9</Strasse><PLZ>20095</PLZ><Ort>Hamburg</Ort><Land>DE</Land><Email>m@example.org</Email>" &
                  "<BestandANR>AB-A</BestandANR><Artikelbeschreibung>Kerze</Artikelbeschreibung><Menge>2</Menge><Epreis>5,95</Epreis><MwSt>19</MwSt>" &
                  "<Versandart>DHL</Versandart><Versandkosten>4,90</Versandkosten><Zahlart>PayPal</Zahlart><Zahlartenaufschlag>1,19</Zahlartenaufschlag></Artikel>"
        ' A second buyer, Eva Linde, whose Kundennummer is missing altogether, buys one AB-B.
        Dim eva = art.Replace("<Kundennummer></Kundennummer>", "").Replace("AB-1", "AB-2").Replace("Max</Vorname><Nachname>Mohn", "Eva</Vorname><Nachname>Linde")
        ' eva is art without the Kundennummer element, with transaction AB-2 and buyer Linde. Here
        ' it also gets another e-mail, article AB-B and quantity 1, so the two buyers differ.
        Dim xml = "<Afterbuy>" & art & eva.Replace("m@example.org", "e@example.org").Replace("AB-A", "AB-B").Replace("<Menge>2", "<Menge>1") & "</Afterbuy>"
        Dim log = Run(Main.FileType.Afterbuy, "ab.xml", xml)
        Assert.True(Written("Anschrift_Name = 'Mohn' AND Anschrift_Ort = 'Hamburg'"), log)
        Assert.Equal(2.0, Qty("AB-A"))
        ' The position of AB-B is joined to its order, and that order must carry Linde. This shows
        ' the second buyer got an order of her own.
        Assert.Equal("Linde", lc.GetValue("SELECT a.Anschrift_Name FROM FK_AuftragPos p, FK_Auftrag a WHERE p.AuftragsNr = a.AuftragsNr AND p.PosText LIKE 'AB-B%'"))
        ' Two distinct KundenNr means each buyer got a separate customer. The check after it sums
        ' positions with PosTyp 3: 4.90 / 1.19 = 4.1176 and 1.19 / 1.19 = 1.00, twice gives
        ' 10.235, which rounds to 10.24.
        Assert.Equal(2, CInt(lc.GetValue("SELECT COUNT(DISTINCT KundenNr) FROM FK_Auftrag")))
        ' The gross-price profile stores each order's gross shipping and surcharge net once: 2 * (4.90 / 1.19 + 1.19 / 1.19).
        Assert.Equal(10.24, CDbl(lc.GetValue("SELECT SUM(Summen_preis) FROM FK_AuftragPos WHERE PosTyp = 3")), 2)
    End Sub

    ''' <summary>An article whose auction end is no date is reported, not dropped in silence.</summary>
    <Fact>
    Public Sub AnAfterbuyArticleWithoutADateIsReported()
        ' EndeDerAuktion holds "bald", which is no date, while everything else needed for an order
        ' is present.
        Dim xml = "<Afterbuy><Artikel><Kundennummer>K7</Kundennummer><EbayTransID>AB-3</EbayTransID><Gruppensumme>5,95</Gruppensumme><EndeDerAuktion>bald</EndeDerAuktion><Nachname>Mohn</Nachname>" &
                  "<BestandANR>AB-A</BestandANR><Menge>1</Menge><Epreis>5,95</Epreis><MwSt>19</MwSt></Artikel></Afterbuy>"
        ' archived:=False asserts that the file stays in Importpath.
        Dim log = Run(Main.FileType.Afterbuy, "ab.xml", xml, archived:=False)
        ' The log must name the bad value itself, so a user can find the article.
        Assert.True(log.Contains("bald"), log)
    End Sub

    <Fact>
    Public Sub ALexMobilFileIsReadAndArchivedWithoutAnOrder()
        ' The file holds a single row_A01 with field f0103. The default archived:=True requires it
        ' to be moved even though no order results.
        Dim log = Run(Main.FileType.LexMOBIL, "lm.xml", "<data><row_A01><f0103>Anna</f0103></row_A01></data>")
        Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"), log)
        ' The end message proves the import ran to completion rather than failing silently.
        Assert.Contains("Datenübertragung beendet", log)
    End Sub

    <Fact>
    Public Sub ALexwareXmlDocumentBecomesAnOrderWithItsPositions()
        ' Ust-Proz carries a percent sign. Pos_Gesamt_UST 5,70 is 19 % of Artikel_GSP 30,00, which
        ' is 3 × 10,00. Lieferadresse and NBL are present but empty.
        Dim xml = "<Auftraege><Auftrag><Betreff_NR>Auftrag Nr. 4711</Betreff_NR><Infoblock><Bestellnr>B-9</Bestellnr><Kundennr></Kundennr><Belegdatum>01.12.2026</Belegdatum></Infoblock>" &
                  "<Adresse><Firma>Holz KG</Firma><Vorname>Jan</Vorname><Name>Holz</Name><Strasse>Wald</Strasse><Nr>3</Nr><PLZ>80331</PLZ><ORT>München</ORT><Land>Deutschland</Land></Adresse><Lieferadresse/>" &
                  "<PosNr><PositionNr>1</PositionNr><Menge>3</Menge><Einheit>Stück</Einheit><Artikel_NR>LX-1</Artikel_NR><Artikel_Bezeichnung>Brett</Artikel_Bezeichnung><Ust-Proz>19%</Ust-Proz>" &
                  "<Artikel_EZP>10,00</Artikel_EZP><Artikel_GSP>30,00</Artikel_GSP><Pos_Gesamt_UST>5,70</Pos_Gesamt_UST></PosNr><NBL/></Auftrag></Auftraege>"
        Dim log = Run(Main.FileType.LexwareXML, "lx.xml", xml)
        Assert.True(Written("BestellNr = 'B-9' AND Anschrift_Name = 'Holz' AND Anschrift_Ort = 'München'"), log)
        Assert.Equal(3.0, Qty("LX-1"))
    End Sub

    <Fact>
    Public Sub AZooplusOrderForAKnownCustomerGetsItsArticlesAndAParcelLine()
        ' The order has no prices and no billing address, only a shipping address and one parcel
        ' of four ZA-1.
        Dim xml = "<orders><order><orderId>Z-1</orderId><customerId>20001</customerId><orderDate>2026-12-01</orderDate>" &
                  "<shippingAddress><salutation>Frau</salutation><firstName>Lea</firstName><lastName>Hund</lastName><street>Pfad</street><houseNumber>8</houseNumber><postalcode>50667</postalcode><town>Köln</town><country>DE</country></shippingAddress>" &
                  "<parcel><cutOffTime>2026-12-03</cutOffTime><parcelItem><articleId>ZA-1</articleId><quantity>4</quantity></parcelItem></parcel></order></orders>"
        ' customerId 20001 is seeded beforehand, so the order can attach to an existing customer.
        Dim log = Run(Main.FileType.ZooPlusXML, "z.xml", xml, customer:="20001")
        Assert.True(Written("BestellNr = 'Z-1' AND KundenNr = '20001'"), log)
        Assert.Equal(4.0, Qty("ZA-1"))
        ' The parcel line's text begins with pp, and it is written once for the one parcel.
        Assert.Equal(1.0, Qty("pp"))
    End Sub

    <Fact>
    Public Sub AMeiappsReportBecomesAnOrderWithMaterialAndLabour()
        ' The labour time is text, "2 Std". The material gives 3 × 2,00 = 6,00. mwst 1 sits in the
        ' billing address entry.
        Dim xml = "<stundenbericht><berichtNr>M-1</berichtNr><datum>01.12.2026</datum><arbeiten>Heizung gewartet</arbeiten>" &
                  "<rechnungsadresseAdressbucheintrag><nr></nr><firma>Haus AG</firma><name>Klein</name><strasseHausnr>Ring 3</strasseHausnr><plz>06108</plz><ort>Halle</ort><land>DE</land><mwst>1</mwst></rechnungsadresseAdressbucheintrag>" &
                  "<materialeintrag><bezeichnung>Dichtung</bezeichnung><artikelnr>D-1</artikelnr><menge>3</menge><einzelpreis>2,00</einzelpreis><gesamtpreis>6,00</gesamtpreis><steuersatz>19</steuersatz></materialeintrag>" &
                  "<taetigkeit><name>Wartung</name><arbeitszeit>2 Std</arbeitszeit><arbeitszeitStundensatz>40</arbeitszeitStundensatz></taetigkeit></stundenbericht>"
        Dim log = Run(Main.FileType.MeiappsXML, "m.xml", xml)
        Assert.True(Written("BestellNr = 'M-1' AND Anschrift_Ort = 'Halle'"), log)
        Assert.Equal(3.0, Qty("D-1"))
        ' The labour position is named Arbeitszeit plus the activity name. Its quantity is the 2
        ' read from "2 Std".
        Assert.Equal(2.0, Qty("Arbeitszeit Wartung"))
        ' Summen_preis is 40 for 2 hours at 40, so the field holds the hourly rate, not 80.
        Assert.Equal(40.0, CDbl(lc.GetValue("SELECT Summen_preis FROM FK_AuftragPos WHERE PosText LIKE 'Arbeitszeit%'")))
    End Sub

    ''' <summary>Imports an i-Deal XML file with the global profile's Bearbeiter list "K1;Anna".</summary>
    Private Function RunIDeal(fileName As String, archived As Boolean) As String
        ' The global profile file is named by the numeric value of FileType.iDealXML inside
        ' ProfilePath.
        Dim globalPath = Serializer.ProfilePath & "\" & CInt(Main.FileType.iDealXML)
        ' The entry "K1;Anna" pairs K1 with Anna. The Order id in the XML is always K1, so only
        ' the file name prefix differs between the two tests.
        Serializer.SerializeProfile(New ProfileGlobal With {.Bearbeiterliste = New ArrayList From {"K1;Anna"}}, globalPath, GetType(ProfileGlobal))
        Try
            ' Item amounts: 2 × 3.00 = 6.00 plus 1.14 (19 %) gives 7.14. 3 × 2.00 = 6.00 plus 0.42
            ' (7 %) gives 6.42. The ids "1" and "02" differ in form.
            Return Run(Main.FileType.iDealXML, fileName, "<Orders><Order id=""K1"" orderNo=""I-1"" orderDate=""2026-12-01""><Partner type=""customer"" companyno="""" name=""Kiosk Nord"">" &
                       "<MailAddress city=""Kiel"" country=""DE"" postalcode=""24103"" street=""Hafen 1""/><EmailAddress>k@example.org</EmailAddress></Partner>" &
                       "<Item id=""1"" itemno=""I-A"" name=""Kaffee"" quantity=""2"" price=""3.00"" netto=""6.00"" brutto=""7.14"" unit=""Stk""><Tax percentage=""19"" total=""1.14""/></Item>" &
                       "<Item id=""02"" itemno=""I-B"" name=""Tee"" quantity=""3"" price=""2.00"" netto=""6.00"" brutto=""6.42"" unit=""Stk""><Tax percentage=""7"" total=""0.42""/></Item><Note>Danke</Note></Order></Orders>", archived:=archived)
        Finally
            ' The global profile is deleted in Finally, so the Bearbeiter list does not leak into
            ' other tests even when Run's assertion fails.
            IO.File.Delete(globalPath)
        End Try
    End Function

    <Fact>
    Public Sub AnIDealOrderOfAKnownBearbeiterBecomesAnOrderOfThatBearbeiter()
        Dim log = RunIDeal("K1_orders.xml", True)
        Assert.True(Written("BestellNr = 'I-1' AND Anschrift_Ort = 'Kiel' AND Bearbeiter = 'Anna'"), log)
        Assert.Equal(2.0, Qty("I-A"))
        Assert.Equal(3.0, Qty("I-B"))
    End Sub

    <Fact>
    Public Sub AnIDealFileOfAnUnknownBearbeiterIsRefused()
        ' The content is unchanged and only the file name starts with X9, which is not in the
        ' list.
        Dim log = RunIDeal("X9_orders.xml", False)
        Assert.Contains("Der Bearbeiter der Datei X9_orders.xml wurde noch nicht erstellt", log)
        Assert.Contains("Datei kann nicht importiert werden", log)
        ' Refusing the file must leave no partial order behind.
        Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"))
    End Sub

    ''' <summary>
    ''' Dates are written as yyyyMMdd. The buyer is found by PartnerNumber 20002, the Bearbeiter
    ''' comes from DocumentProcessor, and the address from the DeliveryParty.
    ''' </summary>
    Private Const SobOrder = "<Orders><Order><Header><DocumentNumber type=""PurchaseOrder"">SOB-1</DocumentNumber><DateStamp type=""PurchaseOrder"">20261201</DateStamp><DateStamp type=""Delivery"">20261205</DateStamp>" &
                  "<DocumentReference><DocumentProcessor>Anna</DocumentProcessor></DocumentReference><ShippingTerms>frei Haus</ShippingTerms>" &
                  "<PartnerDescription type=""Buyer""><PartnerNumber type=""Distributor"">20002</PartnerNumber></PartnerDescription>" &
                  "<PartnerDescription type=""DeliveryParty""><PartnerName1>Laden KG</PartnerName1><PartnerAddress>Markt</PartnerAddress><PartnerAddressNumber>5</PartnerAddressNumber><PartnerPostalCode>80331</PartnerPostalCode><PartnerCity>Passau</PartnerCity><PartnerCountry>DE</PartnerCountry></PartnerDescription></Header>" &
                  "<LineItem><Quantity type=""Request"">5</Quantity><ProductNumber type=""Distributor"">SB-1</ProductNumber><MonetaryAmount type=""NetCustomer"">25.00</MonetaryAmount></LineItem></Order></Orders>"

    <Fact>
    Public Sub ASobOrderForAKnownBuyerBecomesAnOrderWithItsPositions()
        Dim log = Run(Main.FileType.SobXML, "sob.xml", SobOrder, customer:="20002")
        ' All three conditions must hold on one row: the file's order number, the seeded buyer and
        ' Anna from DocumentProcessor.
        Assert.True(Written("BestellNr = 'SOB-1' AND KundenNr = '20002' AND Bearbeiter = 'Anna'"), log)
        Assert.Equal(5.0, Qty("SB-1"))
    End Sub

    <Fact>
    Public Sub ASobOrderWithoutDeliveryDateIsReportedAndTheFileIsNotImported()
        ' Only the Delivery DateStamp is removed. The buyer is still seeded, so the missing date
        ' alone must cause the refusal.
        Dim log = Run(Main.FileType.SobXML, "sob.xml", SobOrder.Replace("<DateStamp type=""Delivery"">20261205</DateStamp>", ""), customer:="20002", archived:=False)
        Assert.Contains("Datei enthält nicht verwertbare Daten", log)
        Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"), log)
    End Sub

    ''' <summary>A position holding its tax rate twice is reported by that tag, and the file is not imported.</summary>
    <Fact>
    Public Sub ALexwareXmlPositionWithItsTaxRateTwiceIsReported()
        ' The Replace duplicates the one Ust-Proz element inside the position. archived:=False
        ' requires the file to stay.
        Dim log = Run(Main.FileType.LexwareXML, "lx.xml", LexwareXml("").Replace("<Ust-Proz>19%</Ust-Proz>", "<Ust-Proz>19%</Ust-Proz><Ust-Proz>19%</Ust-Proz>"), archived:=False)
        Assert.Contains("Ust-Proz ist 2x vorhanden", log)
        Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"), log)
    End Sub

    ''' <summary>
    ''' Runs the action while a user answers the tax-rate prompt (frmAskSteuer) with the rate and every other
    ''' modal dialog with its default button, as TestProgram.Answer does.
    ''' </summary>
    Private Sub AnswerTax(rate As String, action As Action)
        ' A WinForms Timer ticks on the UI message loop. It also fires while a modal dialog runs
        ' its own loop during action, checking every 100 ms.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   ' ToList takes a snapshot because clicking or closing a form
                                   ' changes Application.OpenForms during the loop.
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                       Dim ask = TryCast(f, frmAskSteuer)
                                       ' The tax prompt gets the rate text and Button1. Any other
                                       ' modal form gets its AcceptButton, or is closed if it has
                                       ' none, so the import never waits on a user.
                                       If ask IsNot Nothing Then ask.cmbTax.Text = rate : ask.Button1.PerformClick() Else If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() Else f.Close()
                                   Next
                               End Sub
            t.Start()
            action()
            ' DoEvents processes messages still queued after action returns, before the Using
            ' block disposes the timer.
            Application.DoEvents()
        End Using
    End Sub

    ''' <summary>With AskNLSteuer the user's 7 % becomes the standard rate and the payment surcharge's rate.</summary>
    <Fact>
    Public Sub AnOpentransOrderAsksForTheTaxRateOfItsSurchargeAndUsesTheAnswer()
        Dim p = TestProgram.ImportProfile()
        ' AskNLSteuer makes the import ask for the rate. Net prices mean the surcharge 10.70 is
        ' expected back as 10.00 through the 7 % answer.
        p.CreateClient = True : p.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : p.Standardsteuer = 19 : p.AskNLSteuer = True : p.Preisangaben = Profile.preise.netto
        ' The total adds up: 20 for the Buch plus 7 % (1.40), plus the additional_costs 10.70,
        ' gives 32.10. PAYMENT_TERM Nachnahme names the surcharge position.
        Dim xml = "<ORDER><ORDER_HEADER><ORDER_INFO><ORDER_ID>OT-7</ORDER_ID><ORDER_DATE>2026-12-01</ORDER_DATE><ORDER_PARTIES><BUYER_PARTY><PARTY><ADDRESS><NAME>Kunde AG</NAME><NAME2>Berg</NAME2><STREET>Allee 4</STREET><ZIP>01067</ZIP><CITY>Dresden</CITY><COUNTRY>DE</COUNTRY></ADDRESS></PARTY></BUYER_PARTY></ORDER_PARTIES>" &
                  "<PAYMENT><PAYMENT_TERM type=""other"">Nachnahme</PAYMENT_TERM></PAYMENT><REMARK type=""additional_costs"">10.70</REMARK></ORDER_INFO></ORDER_HEADER>" &
                  "<ORDER_ITEM_LIST><ORDER_ITEM><ARTICLE_ID><SUPPLIER_AID>OT-A</SUPPLIER_AID><DESCRIPTION_SHORT>Buch</DESCRIPTION_SHORT></ARTICLE_ID><QUANTITY>1</QUANTITY>" &
                  "<ARTICLE_PRICE><PRICE_AMOUNT>20</PRICE_AMOUNT><PRICE_LINE_AMOUNT>20</PRICE_LINE_AMOUNT><TAX>0.07</TAX></ARTICLE_PRICE></ORDER_ITEM></ORDER_ITEM_LIST><ORDER_SUMMARY><TOTAL_AMOUNT>32.10</TOTAL_AMOUNT></ORDER_SUMMARY></ORDER>"
        ' The program is started directly instead of through Run, because the import click must
        ' happen inside AnswerTax.
        TestProgram.Start(Main.FileType.OpentransXMLImport, p)
        ' The file is written after Start into the profile's Importpath, and UpdateFileList below
        ' picks it up.
        IO.File.WriteAllText(IO.Path.Combine(p.Importpath, "o.xml"), xml)
        Dim page = MyProject.Forms.frmTransferImport
        Try
            ' SelectedIndex 1 matches importType:=1 in Run.
            page.cmbImportType.SelectedIndex = 1
            page.UpdateFileList()
            AnswerTax("7", Sub() page.btnImport.PerformClick())
            ' The answer "7" replaces the 19 set above in the active profile's Standardsteuer.
            Assert.Equal(7.0, selectedProfile.Standardsteuer)
            Dim pos = lc.GetRow("SELECT * FROM FK_AuftragPos WHERE PosText LIKE 'Nachnahme%'")
            ' The log is only the failure message when no Nachnahme position was written.
            Assert.True(pos IsNot Nothing, TestProgram.Log(page))
            ' The surcharge carries the answered 7 %, and 10.70 / 1.07 = 10.00 after rounding.
            Assert.Equal({7.0, 10.0}, {CDbl(pos("Summen_ust_proz")), Math.Round(CDbl(pos("Summen_preis")), 2)})
        Finally
            ' frmMain is closed in Finally, even when an assertion fails.
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>A Lexware XML order of three Bretter at their list price 10,00 net each; extra goes inside the Auftrag.</summary>
    Private Shared Function LexwareXml(extra As String) As String
        ' extra is inserted after the position and before the end of the Auftrag, so a test can
        ' add Lieferadresse and NBL or leave both out.
        Return "<Auftraege><Auftrag><Betreff_NR>Auftrag Nr. 4711</Betreff_NR><Infoblock><Bestellnr>B-9</Bestellnr><Kundennr></Kundennr><Belegdatum>01.12.2026</Belegdatum></Infoblock>" &
               "<Adresse><Firma>Holz KG</Firma><Vorname>Jan</Vorname><Name>Holz</Name><Strasse>Wald</Strasse><Nr>3</Nr><PLZ>80331</PLZ><ORT>München</ORT><Land>Deutschland</Land></Adresse>" &
               "<PosNr><PositionNr>1</PositionNr><Menge>3</Menge><Einheit>Stück</Einheit><Artikel_NR>LX-1</Artikel_NR><Artikel_Bezeichnung>Brett</Artikel_Bezeichnung><Ust-Proz>19%</Ust-Proz>" &
               "<Artikel_EZP>10,00</Artikel_EZP><Artikel_GSP>30,00</Artikel_GSP><Pos_Gesamt_UST>5,70</Pos_Gesamt_UST></PosNr>" & extra & "</Auftrag></Auftraege>"
    End Function

    ''' <summary>Without a Lieferadresse the order ships to its Adresse; without NBL it has no side services.</summary>
    <Fact>
    Public Sub ALexwareXmlOrderWithoutDeliveryAddressAndSideServicesBecomesAnOrder()
        ' LexwareXml("") omits Lieferadresse and NBL entirely, unlike the XML of the earlier
        ' Lexware test, which has them empty.
        Dim log = Run(Main.FileType.LexwareXML, "lx.xml", LexwareXml(""))
        Assert.True(Written("BestellNr = 'B-9' AND Anschrift_Name = 'Holz' AND Anschrift_Ort = 'München'"), log)
        Assert.Equal(3.0, Qty("LX-1"))
    End Sub

    ''' <summary>3 x 11,90 gross list price against the gross line total 30,00 + 5,70: no discount.</summary>
    <Fact>
    Public Sub ALexwareXmlPositionAtItsListPriceCarriesNoDiscount()
        Run(Main.FileType.LexwareXML, "lx.xml", LexwareXml("<Lieferadresse/><NBL/>"))
        ' The discount must be 0 at two decimals: 10,00 × 1.19 = 11,90, and 3 × 11,90 = 35,70,
        ' which equals 30,00 + 5,70.
        Assert.Equal(0.0, CDbl(lc.GetValue("SELECT Summen_rabatt FROM FK_AuftragPos WHERE PosText LIKE 'LX-1%'")), 2)
    End Sub

    ''' <summary>
    ''' An opencofakt order as the program's own export writes it: the head text only as each
    ''' position's bemerkung. It becomes the order's closing text.
    ''' </summary>
    <Fact>
    Public Sub AnOpencofaktOrderWithItsRemarkOnlyInThePositionsBecomesAnOrder()
        ' Both positions are identical apart from posnr and carry the same bemerkung. The auftrag
        ' element itself has no remark.
        Dim position = "<position><kunde>083</kunde><kundenbestellnr>OC-2</kundenbestellnr><posnr>1</posnr><artikelnr>A1</artikelnr><katalognr>K-1</katalognr><artikeltext>Schraube</artikeltext>" &
                       "<auftragsmenge>4</auftragsmenge><vk>250</vk><preiseinheit>100</preiseinheit><datum>2026-12-01</datum><bemerkung>bitte klingeln</bemerkung></position>"
        Dim xml = "<stapel><auftrag><kunde>083</kunde><kundenbestellnr>OC-2</kundenbestellnr><datum>2026-12-01</datum><lieferdatum>2026-12-10</lieferdatum>" &
                  "<rechnungsanschrift><name1>Muster GmbH</name1><name2>Max Muster</name2><strasse>Weg 1</strasse><plz>12345</plz><ort>Berlin</ort><land_kz>DE</land_kz></rechnungsanschrift>" &
                  "<positionen>" & position & position.Replace("<posnr>1", "<posnr>2") & "</positionen></auftrag></stapel>"
        Dim log = Run(Main.FileType.opencofakt, "oc.xml", xml)
        Assert.True(Written("BestellNr = 'OC-2' AND Anschrift_Ort = 'Berlin'"), log)
        ' Contains only requires the remark to appear inside Texte_Fusstext, so other text around
        ' it does not fail the test.
        Assert.Contains("bitte klingeln", CStr(lc.GetValue("SELECT Texte_Fusstext FROM FK_Auftrag WHERE BestellNr = 'OC-2'")))
    End Sub
End Class
