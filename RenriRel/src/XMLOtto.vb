' Moves data in two directions: item rows become an ottopartner object graph that is serialized to
' XML, and order XML loaded by Open is read into IPlugin orders with items, perks, addresses and
' payment data. On export, ExportOttoArtikel takes dimensions, prices and target group from
' GetSKU, image names from the image folder and selling-point texts from the product-group path.
' On import, Open must run before ImportOrders, which passes each Auftrag element to GetOrder;
' GetOrder and its helpers read every field through GetNodeValue. Many problems are reported
' through the Message event, so a run can continue past a bad field.
Imports RenriRel.ottopartner
Public Class XMLOtto

    ''' <summary>
    ''' Raised for every log entry; every call in this class passes an empty zeile.
    ''' </summary>
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)

    ''' <summary>
    ''' Set by Open and read during import; Close sets it to Nothing, so import works only between
    ''' Open and Close.
    ''' </summary>
    Private doc As Xml.XmlDocument

    ''' <summary>
    ''' Loads the whole file into memory; unreadable or malformed XML surfaces as an exception from
    ''' Load, so True means the document is in place.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        doc = New Xml.XmlDocument
        doc.Load(file)
        Return True
    End Function

    Public Sub Close()
        doc = Nothing
    End Sub

#Region "Artikelimport"

    ''' <summary>
    ''' Writes one Style per item row (GetItemsOTTO) as ottopartner XML. Warengruppe is the class of
    ''' goods; the selling points come from the product-group path of the row.
    ''' </summary>
    Public Function ExportOttoArtikel(ByVal items As DataTable, ByVal file As String) As Boolean
        ' The product-group table is read once per export and reused for every row's path lookup.
        Dim partner As New ottopartner
        Dim Produktgruppen As DataTable = lc.GetTable("SELECT * FROM FK_Produktgruppe")
        partner.LKZ = rw.Read("LKZ", "", "")
        ' One Style per row; with an empty table the upper bound is -1, giving an empty array and
        ' an export with no styles.
        ReDim partner.Styles(items.Rows.Count - 1)
        For i As Integer = 0 To items.Rows.Count - 1
            Dim row As DataRow = items.Rows(i)
            ' Selects the groups on the row's path, e.g. path "4,7" gives the filter ID IN (4,7).
            Dim gruppen() As DataRow = Produktgruppen.Select("ID IN (" & Produktgruppenebenen(Produktgruppen, row("Produktgruppe-ID")) & ")")
            partner.Styles(i).StyleNo = row("ArtikelNr")
            partner.Styles(i).ClassOfGoods = row("WGBezeichnung")
            partner.Styles(i).Item.ItemNo = row("ArtikelNr")
            ' The master image is the file named exactly like the item number; additional images
            ' carry an underscore after it.
            partner.Styles(i).Item.Images.MasterImage.FileName = FindMainfile(row("ArtikelNr"))
            partner.Styles(i).Item.Images.Image = FindFiles(row("ArtikelNr"))
            partner.Styles(i).Item.SKU = GetSKU(row, partner.Styles(i).ClassOfGoods)
            Dim punkte As New List(Of EditorialAttributeValue)
            For Each text As String In GetSellingpointTexte(gruppen, "DescriptDt")
                ' Blank entries are dropped here, such as an unfilled first slot from
                ' GetSellingpointTexte.
                If Not String.IsNullOrEmpty(text) Then punkte.Add(New EditorialAttributeValue With {.Code = "Sellingpoint", .Value = text.Trim})
            Next
            partner.Styles(i).Item.EditorialAttributeValue = punkte.ToArray
        Next
        ' Serialization happens once after all rows are built.
        Serializer.SerializeProfile(partner, file, GetType(ottopartner))
        Return True
    End Function

    ''' <summary>
    ''' Builds a single-element SKU array from the row; a missing or malformed field is logged and
    ''' left unset, so one bad article does not stop the export.
    ''' </summary>
    Private Function GetSKU(ByVal row As DataRow, ClassOfGoods As String) As SKU()
        Dim sku(0) As SKU
        ' szUserdefined3 holds dimensions as depth x height x width, e.g. "30x20x10" gives Depth
        ' 30, Height 20, Width 10; fewer than three parts makes an index throw, which is caught
        ' and logged.
        If Not String.IsNullOrEmpty(row("szUserdefined3")) Then
            If row("szUserdefined3").ToString.Contains("x") Then
                Dim parts() As String = Split(row("szUserdefined3"), "x")
                Try
                    sku(sku.Count - 1).Depth = parts(0)
                    sku(sku.Count - 1).Height = parts(1)
                    sku(sku.Count - 1).Width = parts(2)
                Catch ex As Exception
                    RaiseEvent Message("Abmessungen in Artikel " & row("ArtikelNr") & " sind fehlerhaft angegeben ", "", frmTransferImport.LogIcons.Error)
                End Try
            Else
                RaiseEvent Message("Abmessungen in Artikel " & row("ArtikelNr") & " sind fehlerhaft angegeben ", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            RaiseEvent Message("Abmessungen in Artikel " & row("ArtikelNr") & " sind fehlerhaft angegeben ", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(row("szHauptbarcode")) Then
            sku(sku.Count - 1).EAN = row("szHauptbarcode")
        Else
            RaiseEvent Message("EAN Code fehlt in Artikel " & row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
        End If
        ' A blocked article gets an end date of tomorrow; any other article gets an end date five
        ' years from today.
        If row("fGesperrt") = 1 Then
            sku(sku.Count - 1).InvoicingEndDate = DateAdd(DateInterval.Day, 1, Now.Date)
        Else
            sku(sku.Count - 1).InvoicingEndDate = DateAdd(DateInterval.Year, 5, Now.Date)
        End If
        sku(sku.Count - 1).InvoicingStartDate = row("System_created")
        sku(sku.Count - 1).NoOfParcelUnits = 1
        ' The stored price-group selection is offset by one, so a stored 0 queries PreisgrpNr 1;
        ' only quantity tier MengeNr 1 is used, and quotes in the item number are doubled to keep
        ' the SQL literal intact.
        sku(sku.Count - 1).SellingPrice = lc.GetValue("SELECT Vk_preis_eur FROM FK_Preismatrix WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "' AND MengeNr = 1 AND PreisgrpNr = " & rw.Read("cmbPrice", 0, "") + 1)
        ' Same lookup for the old price, using its own stored price-group selection.
        sku(sku.Count - 1).SellingPriceOld = lc.GetValue("SELECT Vk_preis_eur FROM FK_Preismatrix WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "' AND MengeNr = 1 AND PreisgrpNr = " & rw.Read("cmbPriceold", 0, "") + 1)
        sku(sku.Count - 1).Size = "none"
        ' Handbags always get the neutral target group. Other classes map szUserdefined2
        ' case-insensitively, so "Female" becomes "female"; unknown values or any exception give
        ' neutral.
        If ClassOfGoods = "Handtaschen (Fashion)" Then
            sku(sku.Count - 1).Targetgroup = "neutral"
        Else
            Try
                Select Case row("szUserdefined2").ToString.ToLower
                    Case "adult" : sku(sku.Count - 1).Targetgroup = "adult"
                    Case "boy" : sku(sku.Count - 1).Targetgroup = "boy"
                    Case "child" : sku(sku.Count - 1).Targetgroup = "child"
                    Case "female" : sku(sku.Count - 1).Targetgroup = "female"
                    Case "girl" : sku(sku.Count - 1).Targetgroup = "girl"
                    Case "male" : sku(sku.Count - 1).Targetgroup = "male"
                    Case Else : sku(sku.Count - 1).Targetgroup = "neutral"
                End Select
            Catch ex As Exception
                sku(sku.Count - 1).Targetgroup = "neutral"
            End Try
        End If
        ' Weight is set only for positive values, so zero leaves it at its default.
        If row("Gewicht") > 0 Then
            sku(sku.Count - 1).Weight = row("Gewicht")
        End If
        Return sku
    End Function

    ''' <summary>
    ''' Collects selling-point texts only from groups below the top level (Parent-ID above 1). A
    ''' text containing "&lt;BR&gt;" is split into one entry per non-empty piece, e.g.
    ''' "Leicht&lt;BR&gt;Robust" gives "Leicht" and "Robust".
    ''' </summary>
    Private Function GetSellingpointTexte(rows() As DataRow, column As String) As String()
        Dim texte(0) As String
        For Each row As DataRow In rows
            If row("Parent-ID") > 1 Then
                If row("DescriptDt").ToString.Contains("<BR>") Then
                    For Each text As String In Split(row(column).ToString, "<BR>")
                        If Not String.IsNullOrEmpty(text) Then
                            ' Each piece gets a new slot at the end of the array.
                            ReDim Preserve texte(texte.Count)
                            texte(texte.Count - 1) &= text
                        End If
                    Next
                Else
                    ' Without a break marker the whole text is appended to the last slot, and the
                    ' array size stays the same.
                    ReDim Preserve texte(texte.Count - 1)
                    texte(texte.Count - 1) &= row(column)
                End If
            End If
        Next
        Return texte
    End Function

    ''' <summary>
    ''' Returns the text of the group whose Parent-ID is 1, with line breaks removed; if no row
    ''' qualifies, the result is Nothing.
    ''' </summary>
    Private Function HauptProduktgruppenText(rows() As DataRow, column As String) As String
        For Each row As DataRow In rows
            If row("Parent-ID") = 1 Then
                Return row(column).ToString.Replace(vbCrLf, "").Trim
            End If
        Next
    End Function

    ''' <summary>
    ''' Walks up the Parent-ID chain recursively and returns the IDs from the top down as a comma
    ''' list; an ID of 1 or below ends the recursion and adds nothing. Example: 7 has parent 4 and 4
    ''' has parent 1, so the call for 4 yields "4" and the call for 7 yields "4,7".
    ''' </summary>
    Private Function Produktgruppenebenen(Produktgruppen As DataTable, ProduktgruppenID As Integer) As String
        If ProduktgruppenID > 1 Then
            ' Precondition: every ID on the chain must exist in the table, since the first row of
            ' the Select result is taken.
            Dim PGrow As DataRow = Produktgruppen.Select("ID='" & ProduktgruppenID & "'")(0)
            Produktgruppenebenen = Produktgruppenebenen(Produktgruppen, PGrow("Parent-ID"))
            If Not String.IsNullOrEmpty(Produktgruppenebenen) Then Produktgruppenebenen &= ","
            Produktgruppenebenen &= PGrow("ID")
        End If
    End Function

    ''' <summary>
    ''' Returns the bare file name of the first file in the image folder named after the item number
    ''' with any extension. With no match the index throws, the case is logged, and the result stays
    ''' Nothing.
    ''' </summary>
    Private Function FindMainfile(artikel As String) As String
        Try
            FindMainfile = IO.Directory.GetFiles(rw.Read("ImagePath", "C:", ""), artikel & ".*")(0)
            If Not String.IsNullOrEmpty(FindMainfile) Then FindMainfile = IO.Path.GetFileName(FindMainfile)
        Catch ex As Exception
            RaiseEvent Message("zu Artikel " & artikel & " ist kein Hauptbild vorhanden", "", frmTransferImport.LogIcons.Error)
        End Try
    End Function

    ''' <summary>
    ''' Collects every file named item number, underscore, anything (e.g. "A1_2.jpg" for item "A1")
    ''' and grows the array by one per match. Returns Nothing when there is none; both outcomes are
    ''' logged at Info level.
    ''' </summary>
    Private Function FindFiles(artikel As String) As Image()
        Dim bilder() As Image
        For Each datei As String In IO.Directory.GetFiles(rw.Read("ImagePath", "C:", ""), artikel & "_*")
            If bilder Is Nothing Then
                ReDim bilder(0)
                bilder(0).FileName = IO.Path.GetFileName(datei)
            Else
                ReDim Preserve bilder(bilder.Count)
                bilder(bilder.Count - 1).FileName = IO.Path.GetFileName(datei)
            End If
        Next
        If bilder Is Nothing Then
            RaiseEvent Message("zu Artikel " & artikel & " sind keine weiteren Produktbilder vorhanden", "", frmTransferImport.LogIcons.Info)
        Else
            RaiseEvent Message("zu Artikel " & artikel & " sind " & bilder.Count & " weiteren Produktbilder vorhanden", "", frmTransferImport.LogIcons.Info)
        End If
        Return bilder
    End Function

#End Region

#Region "Orderimport"

    ''' <summary>
    ''' Keeps the last digits characters, e.g. "123456" with 4 gives "3456"; shorter, empty or
    ''' Nothing input is returned unchanged.
    ''' </summary>
    Private Function Trimleft(src As String, digits As Integer) As String
        If Not String.IsNullOrEmpty(src) Then
            If src.Length > digits Then
                src = src.Substring(src.Length - digits)
            End If
        End If
        Return src
    End Function

    ''' <summary>
    ''' Reads every Auftrag element of the loaded document into a Collection; Open must have been
    ''' called first.
    ''' </summary>
    Public Function ImportOrders() As Collection
        Dim sammlung As New Collection
        Dim liste As Xml.XmlNodeList = Me.doc.GetElementsByTagName("Auftrag")
        ' The bar's Value is raised by one per order up to this count.
        frmMain.barLines.Maximum = liste.Count
        For Each order As Xml.XmlElement In liste
            frmMain.barLines.Value += 1
            Dim Auftrag As Object = GetOrder(order)
            ' A Nothing result is not added; it sets er and is logged instead.
            If Auftrag IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                sammlung.Add(Auftrag)
            Else
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return sammlung
    End Function

    ''' <summary>
    ''' Builds one order from an Auftrag element. Each sub-element is the first match at any depth
    ''' below the order; a missing one is Nothing, and GetNodeValue then returns defaults for its
    ''' fields.
    ''' </summary>
    Private Function GetOrder(OrderNode As Xml.XmlElement)
        Dim Auftrag As IPlugin.Order
        Dim OrderItem As IPlugin.Item
        Dim OrderPerk As IPlugin.Perk
        Dim BillEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Adresse")(0)
        Dim LSEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Lieferadresse")(0)
        Dim InfoEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Infoblock")(0)
        Dim Positions As Xml.XmlElement = OrderNode.GetElementsByTagName("Auftragspos")(0)
        Dim RabattGesamtpreis As Xml.XmlElement = OrderNode.GetElementsByTagName("RabattaufHauptleistung")(0)
        Dim GesamtRabattbetrag As Xml.XmlElement = OrderNode.GetElementsByTagName("AUFTR_IST_GES_RAB_BETRAG_Text")(0)
        Dim Perknode As Xml.XmlElement = OrderNode.GetElementsByTagName("NBL")(0)
        Dim Steuernode As Xml.XmlElement = OrderNode.GetElementsByTagName("SteuerAusgabe")(0)

        Auftrag.OrderInfoVor = GetNodeValue(OrderNode, "Auftragsbeschreibung", "")
        Auftrag.OrderInfoNach = GetNodeValue(OrderNode, "Nachbem", "")
        ' Without Auftrags_Nr, the number is taken from Betreff_NR after the first "Nr. ", e.g.
        ' "Rechnung Nr. 4711" gives "4711". Without that marker the index throws, the error is
        ' ignored, and the number stays empty.
        Auftrag.OrderNumber = GetNodeValue(OrderNode, "Auftrags_Nr")
        If String.IsNullOrEmpty(Auftrag.OrderNumber) Then
            Try
                Auftrag.OrderNumber = Split(GetNodeValue(OrderNode, "Betreff_NR"), "Nr. ", 2)(1).Trim
            Catch ex As Exception

            End Try
        End If
        Auftrag.OrderLieferart = GetNodeValue(OrderNode, "Lieferart", "")
        Auftrag.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        Auftrag.ID = GetNodeValue(InfoEl, "Bestellnr", "")
        Auftrag.CustomerID = GetNodeValue(InfoEl, "Kundennr", "")
        Auftrag.ClientInfos.CustomerDebitID = GetNodeValue(InfoEl, "Debitorenkonto", 0)
        Auftrag.ClientInfos.Bemerkungen = GetNodeValue(InfoEl, "KdBemerkung", "")
        Auftrag.ClientInfos.Info1 = GetNodeValue(InfoEl, "FreifeldKd1", "")
        Auftrag.ClientInfos.Info2 = GetNodeValue(InfoEl, "FreifeldKd2", "")
        Auftrag.ClientInfos.Info3 = GetNodeValue(InfoEl, "FreifeldKd3", "")
        Auftrag.ClientInfos.Rabatt = GetNodeValue(InfoEl, "Kundenrabatt", 0)
        Auftrag.ClientInfos.Matchcode = GetNodeValue(InfoEl, "KdMatchcode", "")
        Auftrag.ClientInfos.Preisgruppe = GetNodeValue(InfoEl, "Kundenpreisgruppe", 1)
        Auftrag.ClientInfos.Kundengruppe = GetNodeValue(InfoEl, "Kundengruppe", "")
        Auftrag.ClientInfos.Vertreter = GetNodeValue(InfoEl, "Vertreter", "")
        Auftrag.ClientInfos.Branche = GetNodeValue(InfoEl, "Branche", "")
        Auftrag.Bearbeiter = GetNodeValue(InfoEl, "Bearbeiter", "")
        ' A missing or unparsable delivery or document date falls back to the current time.
        Auftrag.OrderDeliveryDate = CDate(IIf(IsDate(GetNodeValue(InfoEl, "Lieferdatum")), GetNodeValue(InfoEl, "Lieferdatum"), Now))
        Auftrag.OrderDate = CDate(IIf(IsDate(GetNodeValue(InfoEl, "Belegdatum")), GetNodeValue(InfoEl, "Belegdatum"), Now))
        Auftrag.OrderInfo = GetNodeValue(InfoEl, "FreifeldAuf1", "")
        Auftrag.OrderInfo2 = GetNodeValue(InfoEl, "FreifeldAuf2", "")
        Auftrag.OrderInfo3 = GetNodeValue(InfoEl, "FreifeldAuf3", "")
        Auftrag.OrderInfo4 = GetNodeValue(InfoEl, "FreifeldAuf4", "")
        Auftrag.OrderInfo5 = GetNodeValue(InfoEl, "FreifeldAuf5", "")
        Auftrag.OrderInfo6 = GetNodeValue(InfoEl, "FreifeldAuf6", "")
        Auftrag.OrderProjektNr = GetNodeValue(InfoEl, "ProjektNr", "")
        Auftrag.PaymentMethod = Me.GetPayment(InfoEl)
        ' GetPayment leaves MethodText alone, so it is filled here from the order level.
        Auftrag.PaymentMethod.MethodText = GetNodeValue(OrderNode, "Zahlungsbedingung")
        Auftrag.OrderStatusBezahlt = GetNodeValue(InfoEl, "bezahlt", False)
        Auftrag.BillingAddress = GetAdress(BillEl)
        ' VAT ID and fax sit in the Infoblock rather than in the address element, so they are
        ' added after GetAdress.
        Auftrag.BillingAddress.Umsatzsteuerident = GetNodeValue(InfoEl, "USTIDNR", "")
        Auftrag.BillingAddress.Telefax = GetNodeValue(InfoEl, "Fax", "")
        ' An absent or empty Lieferadresse means shipping goes to the billing address.
        If LSEl IsNot Nothing AndAlso LSEl.HasChildNodes Then
            Auftrag.ShippingAddress = GetAdress(LSEl)
        Else
            Auftrag.ShippingAddress = Auftrag.BillingAddress
        End If
        ' Items are all PosNr elements at any depth below the order.
        Dim items As Xml.XmlNodeList = OrderNode.GetElementsByTagName("PosNr")
        Auftrag.Items = New Collection
        For Each ItemNode As Xml.XmlElement In items
            OrderItem = GetOrderItem(ItemNode, Auftrag.BillingAddress.SteuerbareUmsaetze)
            Auftrag.Items.Add(OrderItem)
            ' Alternative positions are kept as items but left out of the subtotals. Net is gross
            ' divided by 1 plus the rate: a price of 119 at 0.19 adds 100 net and 119 gross.
            If Not OrderItem.PosTyp = IPlugin.PosTyp.Alternativposition Then
                Auftrag.SubTotalNetto += OrderItem.OrderPrice / (1 + OrderItem.Tax)
                Auftrag.SubTotalBrutto += OrderItem.OrderPrice
            End If
        Next

        Auftrag.Perks = New Collection
        If Perknode IsNot Nothing Then
            ' Each Nebenleistungen element becomes a perk, whose tax rate GetNL reads from the
            ' order's SteuerAusgabe block.
            Dim Perks As Xml.XmlNodeList = Perknode.GetElementsByTagName("Nebenleistungen")
            For Each PerkItem As Xml.XmlElement In Perks
                OrderPerk = GetNL(PerkItem, Steuernode)
                Auftrag.Perks.Add(OrderPerk)
            Next
        End If

        ' Minus signs are stripped, so the discount is stored as a positive amount, e.g. "-12.50"
        ' becomes "12.50".
        Auftrag.DiscountAmount = GetNodeValue(GesamtRabattbetrag, "AUFTR_RAB_GESAUFTR_DEM", 0).ToString.Replace("-", "")
        Try
            ' The rate relates the discount to the net or gross subtotal, chosen by
            ' Lexware.ConfigUseNetto, e.g. 10 on 200 gives 0.05. Any exception here is swallowed,
            ' and Discount stays as it was.
            If Lexware.ConfigUseNetto Then
                Auftrag.Discount = Auftrag.DiscountAmount / Auftrag.SubTotalNetto
            Else
                Auftrag.Discount = Auftrag.DiscountAmount / Auftrag.SubTotalBrutto
            End If
        Catch ex As Exception

        End Try

        Return Auftrag
    End Function

    ''' <summary>
    ''' Reads bank and payment data from the Infoblock; when an element is missing, BankCode and
    ''' MethodType default to 0 and Einzugsermaechtigung to False.
    ''' </summary>
    Private Function GetPayment(pm As Xml.XmlElement) As IPlugin.PaymentMethod
        Dim zahlung As New IPlugin.PaymentMethod
        With zahlung
            .BankAccount = GetNodeValue(pm, "KtoNr")
            .BankCode = GetNodeValue(pm, "BLZ", 0)
            .BankName = GetNodeValue(pm, "Bankname")
            .BankOwner = GetNodeValue(pm, "Inhaber")
            .BankIBAN = GetNodeValue(pm, "IBAN")
            .BankBIC = GetNodeValue(pm, "BIC")
            .MethodType = CInt(GetNodeValue(pm, "Zahlunsart", 0))
            .Einzugsermaechtigung = GetNodeValue(pm, "Bankeinzug", False)
        End With
        Return zahlung
    End Function

    ''' <summary>
    ''' Title and Key are both the perk text without a "zzgl. " prefix, e.g. "zzgl. Versand" gives
    ''' "Versand".
    ''' </summary>
    Private Function GetNL(nl As Xml.XmlElement, Steuer As Xml.XmlElement)
        Dim cache As String
        Dim content As New IPlugin.Perk
        content.Title = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        content.Key = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        content.Amount = GetNodeValue(nl, "Nebenleistungen_Betrag")
        If Steuer IsNot Nothing Then
            ' The rate comes from the first Steuersatz whose text names Nebenleistungen and
            ' contains a percent sign: its first numeric space-separated token, e.g.
            ' "Nebenleistungen 19 %" gives 19. Otherwise Tax is left unset.
            Dim taxElements As Xml.XmlNodeList = Steuer.GetElementsByTagName("Steuersatz")
            For Each taxElement As Xml.XmlElement In taxElements
                If GetNodeValue(taxElement, "SteuernAusgabeNBL").ToString.Contains("Nebenleistungen") Then
                    cache = GetNodeValue(taxElement, "SteuernAusgabeNBL")
                    If cache.Contains("%") Then
                        For Each part As String In Split(cache, " ")
                            If IsNumeric(part) Then
                                content.Tax = part
                                Return content
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return content
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing node; otherwise reads one position.
    ''' </summary>
    Private Function GetOrderItem(itemNode As Xml.XmlElement, steuer As Boolean)
        Dim item As New IPlugin.Item
        If itemNode Is Nothing Then Return Nothing
        ' PositionNr "A" marks an alternative position, which GetOrder leaves out of the
        ' subtotals.
        If GetNodeValue(itemNode, "PositionNr") = "A" Then
            item.PosTyp = IPlugin.PosTyp.Alternativposition
        End If
        item.OrderQuantity = GetNodeValue(itemNode, "Menge", 0)
        item.Einheit = GetNodeValue(itemNode, "Einheit")
        item.ItemNo = GetNodeValue(itemNode, "Artikel_NR")
        item.Matchcode = item.ItemNo
        item.Name = GetNodeValue(itemNode, "Artikel_Bezeichnung")
        item.Desc = GetNodeValue(itemNode, "Artikel_Text")
        If String.IsNullOrEmpty(item.Name) Then item.Name = item.Desc
        ' The percentage text becomes a fraction rounded to four places, e.g. "19%" gives 0.19.
        item.Tax = Math.Round(GetNodeValue(itemNode, "Ust-Proz", 0).ToString.Replace("%", "") / 100, 4)
        item.TaxAmount = GetNodeValue(itemNode, "Pos_Gesamt_UST", 0)
        Try
            ' Artikel_GSP may be wrapped in parentheses. They are removed and the position tax is
            ' added, e.g. "(100)" plus 19 gives 119 gross. A conversion failure is ignored, and
            ' OrderPrice stays unset.
            item.OrderPrice = GetNodeValue(itemNode, "Artikel_GSP", 0).ToString.Replace("(", "").Replace(")", "") + item.TaxAmount
        Catch ex As Exception

        End Try
        ' The unit price is made gross with the position rate, e.g. 10 at 0.19 gives 11.9.
        item.Einzelpreis = GetNodeValue(itemNode, "Artikel_EZP", 0) * (1 + item.Tax)
        ' The gross list total minus the gross order price gives the discount. For
        ' example, 11.9 * 2 - 21.42 = 2.38.
        item.DiscountAmount = Math.Round(item.Einzelpreis * item.OrderQuantity - item.OrderPrice, 4)
        item.EinzelpreisAusLexware = False
        Return item
    End Function

    ''' <summary>
    ''' Fills an address from the plain field names and falls back to the Kunde-prefixed variants
    ''' for each group of fields left empty.
    ''' </summary>
    Private Function GetAdress(adrEl As Xml.XmlElement) As Object
        Dim addr As New IPlugin.Address
        addr.Title = GetNodeValue(adrEl, "Anrede")
        If String.IsNullOrEmpty(addr.Title) Then
            addr.Title = GetNodeValue(adrEl, "KundeAnrede")
        End If
        addr.Company = GetNodeValue(adrEl, "Firma")
        If String.IsNullOrEmpty(addr.Company) Then
            addr.Company = GetNodeValue(adrEl, "KundeFirma")
        End If
        addr.FirstName = GetNodeValue(adrEl, "Vorname")
        addr.LastName = GetNodeValue(adrEl, "Name")
        If String.IsNullOrEmpty(addr.FirstName & addr.LastName) Then
            Try
                ' The combined name is split at the first space, so "A B C" gives first name "A"
                ' and last name "B C". With no space, the second index throws after FirstName is
                ' already set; the whole text stays in FirstName and LastName stays empty.
                addr.FirstName = Split(GetNodeValue(adrEl, "KundeNameVorname"), " ", 2)(0)
                addr.LastName = Split(GetNodeValue(adrEl, "KundeNameVorname"), " ", 2)(1)
            Catch ex As Exception

            End Try
        End If
        addr.MiddleName = GetNodeValue(adrEl, "Zusatz")
        addr.Ansprech = GetNodeValue(adrEl, "Ansprech")
        addr.Street = GetNodeValue(adrEl, "Strasse")
        ' A house number is appended after a space; when both Strasse and Nr are empty,
        ' KundeStrasse is used instead.
        If GetNodeValue(adrEl, "Nr") <> "" Then
            addr.Street &= " " & GetNodeValue(adrEl, "Nr")
        End If
        If String.IsNullOrEmpty(addr.Street) Then
            addr.Street = GetNodeValue(adrEl, "KundeStrasse")
        End If
        addr.PostCode = GetNodeValue(adrEl, "PLZ")
        addr.City = GetNodeValue(adrEl, "ORT")
        If String.IsNullOrEmpty(addr.PostCode & addr.City) Then
            Try
                ' The same split applies to "PLZ ORT", e.g. "12345 Musterstadt"; with no space,
                ' only PostCode is filled.
                addr.PostCode = Split(GetNodeValue(adrEl, "KundePLZ_ORT"), " ", 2)(0)
                addr.City = Split(GetNodeValue(adrEl, "KundePLZ_ORT"), " ", 2)(1)
            Catch ex As Exception

            End Try
        End If
        addr.Country = GetNodeValue(adrEl, "Land")
        addr.Telephone = GetNodeValue(adrEl, "Telefon")
        addr.eMail = GetNodeValue(adrEl, "Email")
        ' Taxable only for the exact text "JA"; any other value, including a missing element,
        ' gives False.
        addr.SteuerbareUmsaetze = IIf(GetNodeValue(adrEl, "fSteuerbar") = "JA", True, False)
        Return addr
    End Function

    ''' <summary>
    ''' Reads the text of a uniquely named descendant of orderNode, HTML-decoded and trimmed. A
    ''' Nothing node, a missing element or blank text returns defaultreturn, so callers get either a
    ''' string or a value of the default's type.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As Xml.XmlElement, ByVal name As String, Optional defaultreturn As Object = "", Optional ByVal maxlength As Integer = -1) As Object
        Dim value As String
        If orderNode Is Nothing Then Return defaultreturn
        ' The name must be unique below the node. A duplicate sets er, logs an error and returns
        ' the default.
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' InnerXml keeps entity references, which HtmlDecode turns back into characters,
                ' e.g. "&amp;" into "&".
                value = System.Web.HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                If Trim(value) = "" Then Return defaultreturn
                If maxlength = -1 Then
                    GetNodeValue = Trim(value)
                Else
                    ' An overlong value is cut to maxlength before any trimming, and the cut is
                    ' logged.
                    If value.Length > maxlength Then
                        RaiseEvent Message(value & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        GetNodeValue = value.Substring(0, maxlength)
                    Else
                        GetNodeValue = Trim(value)
                    End If
                End If
            Case Else
                er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                Return defaultreturn
        End Select
    End Function

#End Region

End Class
