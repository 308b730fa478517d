''' <summary>
''' Reads order XML built from ORDER, ORDER_HEADER, ORDER_ITEM and related elements into
''' IPlugin.Order objects. Open loads the file into the shared doc field and must run before
''' ImportOrders, which walks every ORDER element, calls GetOrder for each and collects the results
''' while raising Message events and advancing frmMain.barLines. GetOrder reads header data and
''' customer IDs itself, addresses through GetAdress and items through GetOrderItem, and shipping,
''' payment surcharge and payment method through GetShipping, GetPayment and GetPaymentMethod.
''' Element reads go through helpers that search descendants at any depth and differ in how they
''' treat repeated elements. Special codes in Main.selectedProfile and the license name switch
''' behaviour, and problems are flagged through Main.er.
''' </summary>
Public Class XMLOpentrans
    ''' <summary>
    ''' Set by every GetOrderItem call from that item's rate, so after an order it reflects only the
    ''' last item read; GetOrder copies it into the billing address at the end. Being a field, it
    ''' keeps the previous order's value when an order has no items.
    ''' </summary>
    Dim steuer_vorhanden As Boolean = False
    ''' <summary>
    ''' Log channel for progress and problems: the message text, a second string that every call
    ''' here passes empty, and the icon level.
    ''' </summary>
    Public Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Filled by Open and read by ImportOrders; it holds one loaded file at a time.
    ''' </summary>
    Private doc As New Xml.XmlDocument
    ''' <summary>
    ''' Changes only the encoding attribute of the XML declaration when the document starts with
    ''' one; the nodes are not re-encoded, and the same document object is returned.
    ''' </summary>
    Private Function ChangeXmlEncoding(ByVal xmlDoc As Xml.XmlDocument, ByVal newEncoding As String) As Xml.XmlDocument
        If xmlDoc.FirstChild.NodeType = Xml.XmlNodeType.XmlDeclaration Then DirectCast(xmlDoc.FirstChild, Xml.XmlDeclaration).Encoding = newEncoding
        Return xmlDoc
    End Function
    ''' <summary>
    ''' XmlDocument.Load throws on a missing or malformed file, so this either returns True or
    ''' raises.
    ''' </summary>
    Public Function Open(file As String) As Boolean
        doc.Load(file)
        Return True
    End Function
    Public Sub Close()
    End Sub


    ''' <summary>
    ''' GetElementsByTagName finds ORDER elements at any depth, and each is parsed on its own. An
    ''' exception thrown inside GetOrder is not caught here, so it ends the whole import and no
    ''' collection is returned.
    ''' </summary>
    Public Function ImportOrders() As Collection
        Dim ordercoll As New Collection
        Dim ordernodes As Xml.XmlNodeList = doc.GetElementsByTagName("ORDER")
        ' The caller's progress bar is sized to the order count and advanced once per order below;
        ' its Value is not reset here.
        frmMain.barLines.Maximum = ordernodes.Count
        Dim obj


        For Each orderNode As Xml.XmlElement In ordernodes
            frmMain.barLines.Value += 1
            obj = GetOrder(orderNode)
            If obj IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                ordercoll.Add(obj)
            Else
                ' Main.er is a shared error flag that this class only sets to True.
                Main.er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return ordercoll

    End Function
    ''' <summary>
    ''' Builds one order in a fixed sequence: header data, customer ID, addresses and tax zone,
    ''' items with per-rate sums, then shipping, payment surcharge and payment method, then discount
    ''' and license-specific extras. Later steps depend on earlier ones: shipping uses the billing
    ''' country and the item sums, and the final tax flag comes from the items.
    ''' </summary>
    Private Function GetOrder(ByVal OrderNode As Xml.XmlElement)

        Dim itemNodes As Xml.XmlNodeList
        Dim orderItemNodes As Xml.XmlNodeList
        Dim itemNode As Xml.XmlElement
        Dim headerNode As Xml.XmlElement
        Dim summaryNode As Xml.XmlElement
        Dim orderInfoNode As Xml.XmlElement
        Dim partyNode As Xml.XmlElement
        Dim Ordervar As New IPlugin.Order
        Dim Itemvar As New IPlugin.Item
        Dim address
        Dim tmpItems
        Dim BillingNode As Xml.XmlElement = Nothing
        Dim ShippingNode As Xml.XmlElement


        ' ORDER_HEADER, ORDER_SUMMARY and ORDER_INFO must exist, because GetNodeValue and
        ' GetNodeLastValue call methods on the element without a Nothing check. Only the first
        ' match of each is used.
        headerNode = OrderNode.GetElementsByTagName("ORDER_HEADER")(0)
        summaryNode = OrderNode.GetElementsByTagName("ORDER_SUMMARY")(0)

        orderInfoNode = headerNode.GetElementsByTagName("ORDER_INFO")(0)
        Ordervar.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        '-------------------------Hauptdaten-------------------------------------------------------------
        RaiseEvent Message("Bestelldaten lesen", "", frmTransferImport.LogIcons.Info)

        ' GetNodeLastValue keeps the text of the last ORDER_ID found at any depth, so with two
        ' ORDER_ID elements reading A1 and B2 the ID is B2; with none it is an empty string.
        Ordervar.ID = GetNodeLastValue(orderInfoNode, "ORDER_ID")
        Ordervar.OrderNumber = Ordervar.ID
        ' Val reads only a leading number with a dot as decimal separator, so 12.50 gives 12.5 but
        ' 12,50 gives 12; a missing total gives 0.
        Ordervar.GrandTotal = Val(GetNodeValue(summaryNode, "TOTAL_AMOUNT"))

        If Main.selectedProfile.SpecialCode.Contains("1013") Then
            ' Every REMARK under ORDER_INFO is joined as its first attribute value, a colon and
            ' its text, one per line, and HTML entities in the result are decoded.
            Ordervar.OrderInfoVor = Web.HttpUtility.HtmlDecode(GetAttributesAndValues(orderInfoNode, "REMARK"))
        End If
        If Main.selectedProfile.SpecialCode.Contains("1015") Then
            ' Special code 1015 takes the date from CONTROL_INFO/GENERATION_DATE and drops the
            ' time part; otherwise ORDER_DATE is used as is. CDate parses with the current culture
            ' and throws on an empty string, so a missing date element raises instead of reaching
            ' the range check below.
            Ordervar.OrderDate = CDate(GetNodeValue(headerNode.GetElementsByTagName("CONTROL_INFO")(0), "GENERATION_DATE")).Date
        Else
            Ordervar.OrderDate = CDate(GetNodeValue(orderInfoNode, "ORDER_DATE"))
        End If
        ' Dates before 1990 or more than 100 years ahead are replaced by the current time and
        ' flagged as an error, and the order is still returned.
        If Ordervar.OrderDate.Year < 1990 Or Ordervar.OrderDate.Year > Now.Year + 100 Then
            Main.er = True
            Ordervar.OrderDate = Now
            RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
        End If

        '------------------------------------------------------------------------------------------------
        ''------------------------Rechnungskunde-------------------------------------------------------
        partyNode = orderInfoNode.GetElementsByTagName("ORDER_PARTIES")(0)
        ' Customer ID: the PARTY_ID under BUYER_PARTY wins, and INVOICE_PARTY is read second and
        ' only fills an ID that is still empty. When either party element is absent, the first
        ' PARTY anywhere under ORDER_PARTIES is used instead. The party searches run over all of
        ' ORDER_INFO, not only ORDER_PARTIES.
        If Not partyNode Is Nothing Then
            If Not orderInfoNode.GetElementsByTagName("BUYER_PARTY")(0) Is Nothing Then
                partyNode = orderInfoNode.GetElementsByTagName("BUYER_PARTY")(0)
            End If
            If Not partyNode Is Nothing Then
                partyNode = partyNode.GetElementsByTagName("PARTY")(0)
                ' The default indexer returns only a direct child element named PARTY_ID, or
                ' Nothing.
                Dim PartyId As Xml.XmlElement = partyNode("PARTY_ID")
                If Not PartyId Is Nothing Then
                    Ordervar.CustomerID = PartyId.InnerText
                    RaiseEvent Message("Kundennummer: " & Ordervar.CustomerID & " gelesen", "", frmTransferImport.LogIcons.Success)
                End If
            End If


            partyNode = orderInfoNode.GetElementsByTagName("ORDER_PARTIES")(0)
            If Not orderInfoNode.GetElementsByTagName("INVOICE_PARTY")(0) Is Nothing Then
                partyNode = orderInfoNode.GetElementsByTagName("INVOICE_PARTY")(0)
            End If
            If Not partyNode Is Nothing Then
                partyNode = partyNode.GetElementsByTagName("PARTY")(0)
                Dim PartyId As Xml.XmlElement = partyNode("PARTY_ID")
                If Not PartyId Is Nothing And String.IsNullOrEmpty(Ordervar.CustomerID) Then
                    Ordervar.CustomerID = PartyId.InnerText
                    RaiseEvent Message("Kundennummer: " & Ordervar.CustomerID & " gelesen", "", frmTransferImport.LogIcons.Success)
                End If
            End If

        End If

        RaiseEvent Message("Bestelldaten Nr.:" & Ordervar.ID & " gelesen", "", frmTransferImport.LogIcons.Success)
        RaiseEvent Message("Adressdaten lesen", "", frmTransferImport.LogIcons.Info)

        ' Addresses: billing comes from INVOICE_PARTY with a fallback to BUYER_PARTY, and shipping
        ' comes from BUYER_PARTY. Both set the tax zone, and when a separate shipping address is
        ' read its country decides Ordervar.Geozone last.
        partyNode = orderInfoNode.GetElementsByTagName("ORDER_PARTIES")(0)
        If Not partyNode Is Nothing Then

            BillingNode = partyNode.GetElementsByTagName("INVOICE_PARTY")(0)


            address = GetAdress(BillingNode)

            ' And binds tighter than Or, so the fallback fires when company, first and last name
            ' are all empty, or when street and city are both empty. Example: an invoice address
            ' with a company name but no street and no city still switches to BUYER_PARTY.
            If address Is Nothing OrElse (String.IsNullOrEmpty(address.Company) And String.IsNullOrEmpty(address.FirstName) And
                String.IsNullOrEmpty(address.LastName) Or
                String.IsNullOrEmpty(address.Street) And
                String.IsNullOrEmpty(address.City)) Then
                BillingNode = partyNode.GetElementsByTagName("BUYER_PARTY")(0)
                address = GetAdress(BillingNode)
            End If

            If Not address Is Nothing Then
                Ordervar.BillingAddress = address

                With Ordervar.BillingAddress
                    ' GetIsoCode turns the country text into an ISO 3166 alpha-2 code, and an
                    ' empty code counts as Germany. Listed EU codes get a fixed country name and
                    ' the EU tax-free zone but keep the SteuerbareUmsaetze value GetAdress derived
                    ' from VAT_ID; CH and every unlisted code become Ausland with
                    ' SteuerbareUmsaetze False, and unlisted codes keep the original country text.
                    Select Case GetIsoCode(Ordervar.BillingAddress.Country, Main.isocode.ISO_3166_ALPHA_2)
                        Case "DE", ""
                            .Country = "Deutschland"
                            Ordervar.Geozone = IPlugin.GeoZoneType.Inland
                        Case "AT"
                            .Country = "Österreich"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CH"
                            .Country = "Schweiz"
                            Ordervar.Geozone = IPlugin.GeoZoneType.Ausland
                            .SteuerbareUmsaetze = False
                        Case "NL"
                            .Country = "Niederlande"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "PT"
                            .Country = "Portugal"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SK"
                            .Country = "Slovakia (Slovak Republic)"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SI"
                            .Country = "Slovenia"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "ES"
                            .Country = "Spain"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SE"
                            .Country = "Sweden"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "GB"
                            .Country = "United Kingdom"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "PL"
                            .Country = "Poland"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CY"
                            .Country = "Cyprus"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CZ"
                            .Country = "Czech Republic"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "DK"
                            .Country = "Denmark"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "EE"
                            .Country = "Estonia"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "GR"
                            .Country = "Greece"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "HU"
                            .Country = "Hungary"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "IT"
                            .Country = "Italy"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LV"
                            .Country = "Latvia"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LT"
                            .Country = "Lithuania"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LU"
                            .Country = "Luxembourg"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "MT"
                            .Country = "Malta"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "FR"
                            .Country = "France"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "IE"
                            .Country = "Ireland"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "BE"
                            .Country = "Belgium"
                            Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case Else
                            Ordervar.Geozone = IPlugin.GeoZoneType.Ausland
                            .SteuerbareUmsaetze = False
                    End Select
                End With
            End If
            ShippingNode = partyNode.GetElementsByTagName("BUYER_PARTY")(0)
            ' With no BUYER_PARTY, or with special code 1046, the shipping address is the billing
            ' address and the billing country's zone stands; if billing is Nothing, so is
            ' shipping. Or evaluates both operands, which does no harm here.
            If ShippingNode Is Nothing Or Main.selectedProfile.SpecialCode.Contains("1046") Then
                Ordervar.ShippingAddress = address
            Else
                ' When BUYER_PARTY has no PARTY/ADDRESS, GetAdress returns Nothing and
                ' ShippingAddress is left unset.
                address = GetAdress(ShippingNode)
                If Not address Is Nothing Then
                    Ordervar.ShippingAddress = address

                    With Ordervar.ShippingAddress
                        ' Same mapping as for the billing address; running second, it overwrites
                        ' the Geozone chosen from the billing country.
                        Select Case GetIsoCode(Ordervar.ShippingAddress.Country, Main.isocode.ISO_3166_ALPHA_2)
                            Case "DE", ""
                                .Country = "Deutschland"
                                Ordervar.Geozone = IPlugin.GeoZoneType.Inland
                            Case "AT"
                                .Country = "Österreich"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CH"
                                .Country = "Schweiz"
                                Ordervar.Geozone = IPlugin.GeoZoneType.Ausland
                                .SteuerbareUmsaetze = False
                            Case "NL"
                                .Country = "Niederlande"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "PT"
                                .Country = "Portugal"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SK"
                                .Country = "Slovakia (Slovak Republic)"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SI"
                                .Country = "Slovenia"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "ES"
                                .Country = "Spain"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SE"
                                .Country = "Sweden"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "GB"
                                .Country = "United Kingdom"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "PL"
                                .Country = "Poland"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CY"
                                .Country = "Cyprus"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CZ"
                                .Country = "Czech Republic"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "DK"
                                .Country = "Denmark"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "EE"
                                .Country = "Estonia"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "GR"
                                .Country = "Greece"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "HU"
                                .Country = "Hungary"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "IT"
                                .Country = "Italy"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LV"
                                .Country = "Latvia"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LT"
                                .Country = "Lithuania"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LU"
                                .Country = "Luxembourg"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "MT"
                                .Country = "Malta"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "FR"
                                .Country = "France"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "IE"
                                .Country = "Ireland"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "BE"
                                .Country = "Belgium"
                                Ordervar.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case Else
                                Ordervar.Geozone = IPlugin.GeoZoneType.Ausland
                                .SteuerbareUmsaetze = False
                        End Select
                    End With

                End If
            End If
        Else
            ' Without ORDER_PARTIES, parties come from a PARTIES list, each PARTY identified by
            ' its PARTY_ROLE. Only the buyer role fills data, writing straight into the existing
            ' BillingAddress; other roles are skipped, no shipping address is set and Geozone is
            ' not changed in this branch.
            If Not orderInfoNode.GetElementsByTagName("PARTIES")(0) Is Nothing Then
                Dim partyNodes As Xml.XmlNodeList = orderInfoNode.GetElementsByTagName("PARTY")
                Dim partyElement As Xml.XmlElement
                For Each partyElement In partyNodes
                    Select Case GetNodeValue(partyElement, "PARTY_ROLE")
                        Case "marketplace", "delivery", "supplier"
                        Case "buyer"
                            Ordervar.CustomerID = GetNodeValue(partyElement, "PARTY_ID")
                            Dim addressnode1 As Xml.XmlElement = partyElement.GetElementsByTagName("ADDRESS")(0)
                            ' The contact person is the first name and CONTACT_NAME joined by a
                            ' space; Trim removes the space when either part is empty.
                            Ordervar.BillingAddress.Ansprech = (GetNodeValue(addressnode1, "FIRST_NAME") & " " & GetNodeValue(addressnode1, "CONTACT_NAME")).trim
                            Ordervar.BillingAddress.City = GetNodeValue(addressnode1, "CITY")
                            ' GetNodeAllValue tolerates several NAME elements and keeps any inner
                            ' markup, where GetNodeValue would return an empty string for repeats.
                            Ordervar.BillingAddress.Company = GetNodeAllValue(addressnode1, "NAME")
                            Ordervar.BillingAddress.Country = GetNodeValue(addressnode1, "COUNTRY")
                            Ordervar.BillingAddress.eMail = GetNodeValue(addressnode1, "EMAIL")
                            Ordervar.BillingAddress.FirstName = GetNodeValue(addressnode1, "FIRST_NAME")
                            Ordervar.BillingAddress.LastName = GetNodeValue(addressnode1, "PARTY_ROLE")
                            Ordervar.BillingAddress.PostCode = GetNodeValue(addressnode1, "ZIP")
                            Ordervar.BillingAddress.Street = GetNodeValue(addressnode1, "STREET")
                            Ordervar.BillingAddress.Telephone = GetNodeValue(addressnode1, "PHONE")
                    End Select
                Next
            End If
        End If
        RaiseEvent Message("Adressdaten gelesen", "", frmTransferImport.LogIcons.Success)
        '------------------------------------------------------------------------------------------------
        'Erstellt die Item-Collection

        RaiseEvent Message("Positionen lesen", "", frmTransferImport.LogIcons.Info)
        ' Every ORDER_ITEM_LIST in the order is read, and items from all lists go into one
        ' collection in document order. The five sums collect OrderPrice per normalized rate for
        ' the shipping split below.
        itemNodes = OrderNode.GetElementsByTagName("ORDER_ITEM_LIST")
        If Not itemNodes Is Nothing Then
            Ordervar.Items = New Collection
            Dim maxtax As Double
            Dim taxAmount, sum19, sum16, sum7, sum5, sum0 As Double
            For Each itemListNode As Xml.XmlElement In itemNodes

                orderItemNodes = itemListNode.GetElementsByTagName("ORDER_ITEM")
                For Each itemNode In orderItemNodes
                    Itemvar = GetOrderItem(itemNode, Ordervar.BillingAddress.SteuerbareUmsaetze)
                    ' Rates below 1 are taken as fractions and turned into percent, e.g. 0.19
                    ' becomes 19 and 0.07 becomes 7, while 0 stays 0. This also converts the
                    ' fractional rate GetOrderItem derives from TAX_AMOUNT.
                    If Itemvar.Tax < 1 Then Itemvar.Tax = Math.Round(Itemvar.Tax * 100, 4)
                    ' Matching is exact on the normalized rate: 19 is summed, while a rate such as
                    ' 19.6 only logs a warning, is left out of every sum and still counts toward
                    ' maxtax.
                    Select Case Itemvar.Tax
                        Case 0
                            sum0 += Itemvar.OrderPrice
                        Case 5
                            sum5 += Itemvar.OrderPrice
                        Case 7
                            sum7 += Itemvar.OrderPrice
                        Case 16
                            sum16 += Itemvar.OrderPrice
                        Case 19
                            sum19 += Itemvar.OrderPrice
                        Case Else
                            RaiseEvent Message("Steuersatz entspricht nicht dem dt. Standardsatz", "", frmTransferImport.LogIcons.Exclamation)
                    End Select
                    ' maxtax starts at 0 and ends as the highest item rate, which the single-line
                    ' shipping path uses; with items at 7 and 19 it is 19.
                    maxtax = Math.Max(maxtax, Itemvar.Tax)
                    Ordervar.Items.Add(Itemvar)

                Next
            Next
            RaiseEvent Message("Positionen gelesen", "", frmTransferImport.LogIcons.Success)
            RaiseEvent Message("Zusatzdaten lesen", "", frmTransferImport.LogIcons.Info)


            ' Perks starts empty here and then receives up to four shipping lines and at most one
            ' surcharge line.
            Ordervar.Perks = New Collection
            ' The prompt overwrites the profile's Standardsteuer for this and every later order.
            ' It runs after the items, so items that took the default rate keep the old value,
            ' while the surcharge and discount lines below use the new one.
            If Main.selectedProfile.AskNLSteuer Then
                Main.selectedProfile.Standardsteuer = frmAskSteuer.GetInput("Steuer für Auftrag " & Ordervar.ID)
            End If
            ' Only with special code 1060 and no item at 0 % is the shipping fee split by the item
            ' sums per rate. sum0 is 0 here, so the 5 % and 16 % shares are each
            ' taken over the 5 % plus 16 % sums, and the 7 % and 19 % shares over the 7 % plus 19
            ' % sums. Example: items of 30 at 7 % and 70 at 19 % with a fee of 10 yield shipping
            ' lines of 3 and 7.
            If Main.selectedProfile.SpecialCode.Contains("1060") And sum0 = 0 Then 'Sonderlösung 7 + 19%
                If sum5 > 0 Then
                    tmpItems = GetShipping(orderInfoNode, 5, Ordervar.BillingAddress.Country, sum5 / (sum0 + sum5 + sum16))
                    If Not tmpItems Is Nothing Then
                        Ordervar.Perks.Add(tmpItems)
                    End If
                End If
                If sum7 > 0 Then
                    tmpItems = GetShipping(orderInfoNode, 7, Ordervar.BillingAddress.Country, sum7 / (sum0 + sum7 + sum19))
                    If Not tmpItems Is Nothing Then
                        Ordervar.Perks.Add(tmpItems)
                    End If
                End If
                If sum16 > 0 Then
                    tmpItems = GetShipping(orderInfoNode, 16, Ordervar.BillingAddress.Country, sum16 / (sum0 + sum5 + sum16))
                    If Not tmpItems Is Nothing Then
                        Ordervar.Perks.Add(tmpItems)
                    End If
                End If
                If sum19 > 0 Then
                    tmpItems = GetShipping(orderInfoNode, 19, Ordervar.BillingAddress.Country, sum19 / (sum0 + sum7 + sum19))
                    If Not tmpItems Is Nothing Then
                        Ordervar.Perks.Add(tmpItems)
                    End If
                End If
            Else
                ' Without code 1060, or when some item is at 0 %, the full fee becomes one
                ' shipping line taxed at maxtax; e.g. a fee of 10 with items at 7 and 19 gives one
                ' line of 10 at 19.
                tmpItems = GetShipping(orderInfoNode, maxtax, Ordervar.BillingAddress.Country)
                If Not tmpItems Is Nothing Then
                    Ordervar.Perks.Add(tmpItems)
                End If
            End If
            ' The surcharge line is added only when its net amount is positive.
            tmpItems = GetPayment(orderInfoNode)
            If Not tmpItems Is Nothing Then
                If tmpItems.Amount > 0 Then
                    Ordervar.Perks.Add(tmpItems)
                End If
            End If

            ' GetPaymentMethod returns an object whenever ORDER_INFO exists, so the profile's
            ' default payment type otherwise ends up on the order.
            tmpItems = GetPaymentMethod(orderInfoNode)
            If Not tmpItems Is Nothing Then
                Ordervar.PaymentMethod = tmpItems
            End If

            RaiseEvent Message("Zusatzdaten gelesen", "", frmTransferImport.LogIcons.Success)
        End If
        ' A REMARK whose first attribute value is discount adds one negative line at the standard
        ' rate; e.g. a value of 5 gives a single item priced -5. It is added after the shipping
        ' split, so it does not affect the per-rate sums.
        If Val(GetAttributeValue(orderInfoNode, "discount", "REMARK")) <> 0 Then
            Dim discountItem As New IPlugin.Item
            With discountItem
                .Name = "Rabatt"
                .ItemNo = "Rabatt"
                .Matchcode = "Rabatt"
                .OrderQuantity = 1
                .Einzelpreis = -Val(GetAttributeValue(orderInfoNode, "discount", "REMARK"))
                .Tax = Main.selectedProfile.Standardsteuer
                .OrderPrice = -Val(GetAttributeValue(orderInfoNode, "discount", "REMARK"))
            End With
            Ordervar.Items.Add(discountItem)
        End If
        ' Extras for one license name: an IC_PAYMENT_COSTS amount added as a positive line, the
        ' external order number as order info, the payment text from IC_PAYMENT_METHODE, and the
        ' customer ID from IC_CUSTNR.
        If Main.lic.License.Name = "LFOTSN01" Then 'Sonderlösung
            If Val(GetNodeValue(orderInfoNode, "IC_PAYMENT_COSTS", 0)) <> 0 Then
                Dim paymentCostItem As New IPlugin.Item
                With paymentCostItem
                    .Name = "Rabatt"
                    .ItemNo = "Rabatt"
                    .Matchcode = "Rabatt"
                    .OrderQuantity = 1
                    .Einzelpreis = Val(GetNodeValue(orderInfoNode, "IC_PAYMENT_COSTS", 0))
                    .Tax = Main.selectedProfile.Standardsteuer
                    .OrderPrice = Val(GetNodeValue(orderInfoNode, "IC_PAYMENT_COSTS", 0))
                End With
                Ordervar.Items.Add(paymentCostItem)
            End If
            Ordervar.OrderInfoVor = GetNodeValue(orderInfoNode, "IC_EXTERNAL_ORDERNR")
            ' This replaces the MethodText GetPaymentMethod chose, including the credit card and
            ' direct debit texts, with the file's value or an empty string.
            Ordervar.PaymentMethod.MethodText = GetNodeValue(orderInfoNode, "IC_PAYMENT_METHODE")

            ' BillingNode is the party the billing address was read from, INVOICE_PARTY or the
            ' BUYER_PARTY fallback; it is only assigned in the ORDER_PARTIES branch, so this step
            ' expects that element to exist.
            BillingNode = BillingNode.GetElementsByTagName("PARTY")(0)
            If Not BillingNode Is Nothing Then
                BillingNode = BillingNode.GetElementsByTagName("ADDRESS")(0)
                If Not BillingNode Is Nothing Then
                    ' IC_CUSTNR overwrites the ID read from PARTY_ID even when it is missing,
                    ' which leaves an empty string.
                    Ordervar.CustomerID = GetNodeValue(BillingNode, "IC_CUSTNR")

                End If

            End If
        End If
        ' The final flag comes from the last item's rate and replaces what GetAdress and the
        ' country mapping set; e.g. if the last item has rate 0, SteuerbareUmsaetze is False even
        ' for a German address.
        Ordervar.BillingAddress.SteuerbareUmsaetze = steuer_vorhanden
        Return Ordervar
    End Function
    ''' <summary>
    ''' Reads one ORDER_ITEM: quantity, unit, EAN, article number and texts from ARTICLE_ID, and
    ''' prices and tax from ARTICLE_PRICE. Numeric fields go through Val, so missing or unreadable
    ''' values become 0. It also sets the class field steuer_vorhanden from this item's rate.
    ''' </summary>
    Private Function GetOrderItem(ByVal itemNode As Xml.XmlElement, steuer As Boolean)
        Dim ArticleNode As Xml.XmlElement
        Dim retvar As New IPlugin.Item

        If itemNode Is Nothing Then Return Nothing
        retvar.OrderQuantity = Val(GetNodeValue(itemNode, "QUANTITY"))
        If Main.selectedProfile.ItemEinheitChk Then retvar.Einheit = GetNodeValue(itemNode, "ORDER_UNIT")
        ' EAN is the decoded text of the INTERNATIONAL_AID whose first attribute value is EAN;
        ' with none it is Nothing.
        retvar.EAN = GetAttributeValue(itemNode, "EAN", "INTERNATIONAL_AID")
        ArticleNode = itemNode.GetElementsByTagName("ARTICLE_ID")(0)
        ' One SUPPLIER_AID feeds both fields with different limits: a 25-character ID gives an
        ' ItemNo of its first 20 characters and an unchanged Matchcode, and the cut logs an info
        ' message.
        retvar.ItemNo = GetNodeValue(ArticleNode, "SUPPLIER_AID", "", 20)
        retvar.Matchcode = GetNodeValue(ArticleNode, "SUPPLIER_AID", "", 35)
        retvar.Name = GetNodeValue(ArticleNode, "DESCRIPTION_SHORT", "", 100)
        retvar.Desc = GetNodeValue(ArticleNode, "DESCRIPTION_LONG", "", 5000)

        '--- Preis
        ArticleNode = itemNode.GetElementsByTagName("ARTICLE_PRICE")(0)
        ' FULL_PRICE is the unit price when positive, else PRICE_AMOUNT. IIf evaluates both
        ' branches, so both lookups always run and either could log a duplicate-element error.
        retvar.Einzelpreis = IIf(Val(GetNodeValue(ArticleNode, "FULL_PRICE", 0)) > 0, Val(GetNodeValue(ArticleNode, "FULL_PRICE", 0)), Val(GetNodeValue(ArticleNode, "PRICE_AMOUNT", 0)))
        retvar.DiscountAmount = Val(GetNodeValue(ArticleNode, "DISCOUNT_VALUE", 0))
        retvar.OrderPrice = Val(GetNodeValue(ArticleNode, "PRICE_LINE_AMOUNT", 0))
        If retvar.Einzelpreis > 0 Then

            ' The discount becomes a fraction of the unit price rounded to 4 places, e.g. 5 off a
            ' unit price of 50 gives 0.1; the Else branch avoids dividing by zero.
            retvar.Discount = Math.Round(retvar.DiscountAmount / retvar.Einzelpreis, 4)

        Else
            retvar.Discount = 0
        End If
        retvar.TaxAmount = Val(GetNodeValue(ArticleNode, "TAX_AMOUNT", 0))
        ' GetNodeValue returns an empty string both when TAX is missing and when it appears more
        ' than once, and either case takes the profile's standard rate if ItemSteuerChk is set.
        If String.IsNullOrEmpty(GetNodeValue(ArticleNode, "TAX")) And Main.selectedProfile.ItemSteuerChk Then
            retvar.Tax = Main.selectedProfile.Standardsteuer
        Else
            retvar.Tax = Val(GetNodeValue(ArticleNode, "TAX", 0))
            ' With no rate but a positive tax amount and line total, the rate is recovered as a
            ' fraction, taking OrderPrice as including the tax. Example: 119 with tax 19 gives
            ' 1/(100/119) - 1 = 0.19, which GetOrder then turns into 19.
            If retvar.Tax = 0 And retvar.TaxAmount > 0 And retvar.OrderPrice > 0 Then
                retvar.Tax = Math.Round((1 / ((retvar.OrderPrice - retvar.TaxAmount) / retvar.OrderPrice) - 1), 2)
            End If
        End If
        ' Overwritten for each item, so only the last item's rate is left when GetOrder reads the
        ' field.
        If retvar.Tax > 0 Then
            steuer_vorhanden = True
        Else
            steuer_vorhanden = False
        End If


        retvar.EinzelpreisAusLexware = False
        Return retvar
    End Function
    ''' <summary>
    ''' Builds a shipping Perk from REMARK elements under ORDER_INFO: shipping_fee gives the amount
    ''' and delivery_method the title and key. Anteil scales the fee for the per-rate split and
    ''' defaults to the full fee. Returns Nothing when no shipping_fee remark exists, or when there
    ''' is neither a title nor an amount.
    ''' </summary>
    Private Function GetShipping(ShipEl As Xml.XmlElement, tax As Double, country As String, Optional Anteil As Double = 1) As Object

        If ShipEl Is Nothing Then Return Nothing

        ' GetAttributeValue returns Nothing only when no REMARK matches; a matching remark with
        ' empty text goes on to the checks below.
        If GetAttributeValue(ShipEl, "shipping_fee", "REMARK") Is Nothing Then Return Nothing
        ' Remark
        Dim retvar As New IPlugin.Perk
        ' Example: a fee of 10 with Anteil 1/3 gives 3.3333 after rounding to 4 places.
        retvar.Amount = Math.Round(Val(GetAttributeValue(ShipEl, "shipping_fee", "REMARK")) * Anteil, 4)
        ' Only Title passes through ConvertString; Key keeps the raw remark text.
        retvar.Title = ConvertString(GetAttributeValue(ShipEl, "delivery_method", "REMARK"))
        retvar.Key = GetAttributeValue(ShipEl, "delivery_method", "REMARK")
        retvar.Tax = tax
        If String.IsNullOrEmpty(retvar.Title) And retvar.Amount = 0 Then
            Return Nothing
        End If
        ' Special code 1060 replaces title and key with fixed labels for rates 0, 7 and 19, while
        ' lines at 5 or 16 keep the delivery method text. At rate 0 the billing country is
        ' compared with German country names: Schweiz matches the text the CH mapping sets,
        ' Norwegen matches only if the country text itself reads so, and all others get the IB
        ' label.
        If Main.selectedProfile.SpecialCode.Contains("1060") Then
            Select Case tax
                Case 0
                    Select Case country
                        Case "Norwegen", "Schweiz"
                            retvar.Title = "Versandkosten steuerfrei, (Ausland nicht EU)"
                            retvar.Key = "Versandkosten steuerfrei, (Ausland nicht EU)"
                        Case Else
                            retvar.Title = "Versandkosten steuerfrei, IB"
                            retvar.Key = "Versandkosten steuerfrei, IB"
                    End Select
                Case 7
                    retvar.Title = "Versandkosten GB 7%"
                    retvar.Key = "Versandkosten GB 7%"

                Case 19
                    retvar.Title = "Versandkosten GB 19%"
                    retvar.Key = "Versandkosten GB 19%"

            End Select

        End If
        Return retvar

    End Function
    ''' <summary>
    ''' Starts from the profile's default payment type and a text chosen by the first attribute
    ''' value of the first PAYMENT_TERM, then lets payment details override it: a CARD element makes
    ''' it a credit card and returns, else an ACCOUNT element makes it direct debit and returns.
    ''' Otherwise the code-based text stays, and with special code 1060 a CASH element sets the type
    ''' to bank transfer.
    ''' </summary>
    Private Function GetPaymentMethod(ByVal PayEl As Xml.XmlElement)
        Dim retvar As New IPlugin.PaymentMethod
        Dim ExpDate As String

        If PayEl Is Nothing Then Return Nothing

        Dim TempEl As Xml.XmlElement = PayEl.GetElementsByTagName("PAYMENT")(0)
        retvar.MethodType = Main.selectedProfile.OrderGrundzahlart
        ' unece
        Select Case GetAttributeValue(PayEl, "unece", "PAYMENT_TERM")
            Case "1"
                retvar.MethodText = "Basic"
            Case "2"
                retvar.MethodText = "End of month"
            Case "3"
                retvar.MethodText = "Fixed date"
            Case "4"
                retvar.MethodText = "Deferred"
            Case "5"
                retvar.MethodText = "Discount not applicable"
            Case "6"
                retvar.MethodText = "Mixed"
            Case "7"
                retvar.MethodText = "Extended"
            Case "8"
                retvar.MethodText = "Basic discount offered"
            Case "9"
                retvar.MethodText = "Proximo"
            Case "10"
                retvar.MethodText = "Überweisung"
                retvar.MethodType = IPlugin.PaymentMethodType.Ueberweisung
            Case "11"
                retvar.MethodText = "Elective"
            Case "12"
                retvar.MethodText = "10 days after end of month"
            Case "13"
                retvar.MethodText = "Seller to advise buyer"
            Case "14"
                retvar.MethodText = "Paid against statement"
            Case "15"
                retvar.MethodText = "No charge"
            Case "16"
                retvar.MethodText = "Not yet defined"
            Case "17"
                retvar.MethodText = "Ultimo"""
            Case "18"
                retvar.MethodText = "Previously agreed upon"
            Case "19"
                retvar.MethodText = "United States funds"
            Case "20"
                retvar.MethodText = "Penalty terms"
            Case "21"
                retvar.MethodText = "Payment by instalment"
            Case "22"
                retvar.MethodText = "Discount"
            Case "23"
                retvar.MethodText = "Available by sight payment"
            Case "24"
                retvar.MethodText = "Available by deferred payment"
            Case "25"
                retvar.MethodText = "Available by acceptance"
                retvar.MethodType = IPlugin.PaymentMethodType.Barzahlung
            Case "26"
                retvar.MethodText = "Available by negotiation with any bank"
            Case "27"
                retvar.MethodText = "Available by negotiation with any bank in ..."
            Case "28"
                retvar.MethodText = "Available by negotiation by named bank"
            Case "29"
                retvar.MethodText = "Available by negotiation"
            Case "30"
                retvar.MethodText = "Adjustment payment"
            Case "31"
                retvar.MethodText = "Late payment"
            Case "32"
                retvar.MethodText = "Advanced payment"
            Case "33"
                retvar.MethodText = "Payment by instalments according to progress (as agreed)"
            Case "34"
                retvar.MethodText = "Payment by instalments according to progress (to be agreed)"
            Case "35"
                retvar.MethodText = "Nonstandard"
            Case "36"
                retvar.MethodText = "Tenor payment terms"
            Case "37"
                retvar.MethodText = "Complete payment"
            Case "38"
                retvar.MethodText = "Payment terms defined in consolidated invoice"
            Case "39"
                retvar.MethodText = "Payment upon completion"
            Case "40"
                retvar.MethodText = "Partial advance"
            Case "41"
                retvar.MethodText = "Consignment"
            Case "42"
                retvar.MethodText = "Inter-company account"
            Case "43"
                retvar.MethodText = "Sell by note"
            Case "44"
                retvar.MethodText = "Supplier floor plan"
            Case "45"
                retvar.MethodText = "Contract basis"
            Case "46"
                retvar.MethodText = "Credit controlled"
            Case "47"
                retvar.MethodText = "Dating given"
            Case "48"
                retvar.MethodText = "Trade acceptance"
            Case "49"
                retvar.MethodText = "Cost plus"
            Case "50"
                retvar.MethodText = "Letter of credit"
            Case "51"
                retvar.MethodText = "Lease agreement"""
            Case "52"
                retvar.MethodText = "Cash On Delivery (COD)"
            Case "53"
                retvar.MethodText = "Cash by state law"
            Case "54"
                retvar.MethodText = "Bank transfer"
                retvar.MethodType = IPlugin.PaymentMethodType.Lastschrift
            Case "55"
                retvar.MethodText = "Cash on arrival"
            Case "56"
                retvar.MethodText = "Barzahlung"
                retvar.MethodType = IPlugin.PaymentMethodType.Barzahlung
            Case "57"
                retvar.MethodText = "Cash discount terms apply"
            Case "58"
                retvar.MethodText = "Cash with order"
            Case "59"
                retvar.MethodText = "Cash per vendor request"
            Case "60"
                retvar.MethodText = "Irrevocable letter of credit"
            Case "61"
                retvar.MethodText = "Documents against acceptance"
            Case "62"
                retvar.MethodText = "Charge card"
            Case "63"
                retvar.MethodText = "Documents against payment"
            Case "64"
                retvar.MethodText = "Usance bill"
            Case "65"
                retvar.MethodText = "Letter of credit at sight"
            Case "66"
                retvar.MethodText = "Secured account"
            Case "67"
                retvar.MethodText = "Basic commission terms"
            Case "68"
                retvar.MethodText = "Deposit required"
            Case "69"
                retvar.MethodText = "Discount with prompt pay"
            Case "70"
                retvar.MethodText = "Discount with advance payment"
            Case "71"
                retvar.MethodText = "Certified cheque"
            Case "72"
                retvar.MethodText = "Cash against documents"
            Case "73"
                retvar.MethodText = "Bill of exchange"
            Case "74"
                retvar.MethodText = "Progressive discount"
            Case "75"
                retvar.MethodText = "Lump sum"
            Case "76"
                retvar.MethodText = "Fixed fee"
            Case "4170"
                retvar.MethodText = "PayPal"
            Case "ZZZ"
                retvar.MethodText = "Mutually defined"
            Case Else
                retvar.MethodText = "not defined"
        End Select
        'Kreditkarte
        TempEl = PayEl.GetElementsByTagName("CARD")(0)
        If Not TempEl Is Nothing Then
            retvar.MethodType = IPlugin.PaymentMethodType.Kreditkarte
            ' CARD_TYPE is compared in upper case; an unlisted type leaves CreditCard at its
            ' default while the method still becomes credit card.
            Select Case GetNodeValue(TempEl, "CARD_TYPE", "", -1).ToString.ToUpper
                Case "AMEX"
                    retvar.CreditCard = IPlugin.CreditCardType.AmericanExpress
                Case "VISA"
                    retvar.CreditCard = IPlugin.CreditCardType.Visa
                Case "MC"
                    retvar.CreditCard = IPlugin.CreditCardType.MasterCard
                Case "DISCOVER"
                    retvar.CreditCard = IPlugin.CreditCardType.Dixcover
                Case "DINERS"
                    retvar.CreditCard = IPlugin.CreditCardType.DinersClub
                Case "JCB"
                    retvar.CreditCard = IPlugin.CreditCardType.JCB
            End Select
            retvar.CreditCardNo = GetNodeValue(TempEl, "CARD_NUM", "", -1)
            retvar.CreditCardOwner = GetNodeValue(TempEl, "CARD_HOLDER_NAME", "", -1)
            ExpDate = GetNodeValue(TempEl, "CARD_EXPIRATION_DATE", "", -1)
            ' Six characters are read as a four-digit year and a two-digit month, joined with a
            ' dash and parsed by CDate as the first day of that month; any other length uses the
            ' current time, and six characters CDate cannot parse throw.
            If ExpDate.Length = 6 Then
                retvar.CreditValidDate = CDate(ExpDate.Substring(0, 4) & "-" & ExpDate.Substring(4, 2))
            Else
                retvar.CreditValidDate = Now
            End If
            retvar.MethodText = "Kreditkarte"
            Return retvar
        End If
        'Bankeinzug
        TempEl = PayEl.GetElementsByTagName("ACCOUNT")(0)
        If Not TempEl Is Nothing Then
            retvar.MethodType = IPlugin.PaymentMethodType.Lastschrift
            retvar.MethodText = "Lastschrift"
            If Main.selectedProfile.SpecialCode.Contains("1060") Then
            End If
            ' BANK_ACCOUNT is stored as the IBAN and BANK_CODE as the BIC exactly as read, with no
            ' format check.
            retvar.BankIBAN = GetNodeValue(TempEl, "BANK_ACCOUNT", "", -1)
            retvar.BankName = GetNodeValue(TempEl, "BANK_NAME", "", -1)
            retvar.BankBIC = GetNodeValue(TempEl, "BANK_CODE", "", -1)
            retvar.BankOwner = GetNodeValue(TempEl, "HOLDER", "", -1)
            Return retvar
        End If
        TempEl = PayEl.GetElementsByTagName("CASH")(0)
        If Not TempEl Is Nothing Then
            If Main.selectedProfile.SpecialCode.Contains("1060") Then
                retvar.MethodType = IPlugin.PaymentMethodType.Ueberweisung
            End If
        End If

        Return retvar
    End Function
    ''' <summary>
    ''' Builds the payment surcharge Perk. The additional_costs remark is taken as a gross amount
    ''' and converted to net at the standard rate, e.g. 11.90 at 19 % gives 11.90 / 1.19 = 10.
    ''' </summary>
    Private Function GetPayment(PayEl As Xml.XmlElement) As Object
        If PayEl Is Nothing Then Return Nothing
        Dim payvar As New IPlugin.Perk

        payvar.Amount = Val(GetAttributeValue(PayEl, "additional_costs", "REMARK")) / ((100 + Main.selectedProfile.Standardsteuer) / 100)
        ' Title and key come from the first PAYMENT_TERM under PAYMENT whose first attribute value
        ' is other; with no PAYMENT element or no such term both fall back to Zahlungszuschlag.
        Dim TempEl As Xml.XmlElement = PayEl.GetElementsByTagName("PAYMENT")(0)

        payvar.Title = GetAttributeValue(TempEl, "other", "PAYMENT_TERM")
        If payvar.Title Is Nothing Then
            payvar.Title = "Zahlungszuschlag"
        End If
        payvar.Key = GetAttributeValue(TempEl, "other", "PAYMENT_TERM")
        If payvar.Key Is Nothing Then
            payvar.Key = "Zahlungszuschlag"
        End If
        payvar.Tax = Main.selectedProfile.Standardsteuer
        Return payvar
    End Function
    ''' <summary>
    ''' Builds a voucher item from the Id and TotalPrice children: quantity 1, unit and line price
    ''' both equal to TotalPrice with its sign unchanged, and IsDiscount set. Returns Nothing for a
    ''' missing element.
    ''' </summary>
    Private Function GetDiscount(DiscEl As Xml.XmlElement) As Object

        If DiscEl Is Nothing Then Return Nothing
        Dim itemvar As New IPlugin.Item
        itemvar.ItemNo = "Gutschein"
        itemvar.IsDiscount = True
        itemvar.Name = "Gutschein"
        itemvar.Desc = GetNodeValue(DiscEl, "Id")
        itemvar.Matchcode = "Gutschein"
        itemvar.OrderQuantity = 1
        itemvar.OrderPrice = Val(GetNodeValue(DiscEl, "TotalPrice"))
        itemvar.Einzelpreis = Val(GetNodeValue(DiscEl, "TotalPrice"))
        itemvar.EinzelpreisAusLexware = False
        Return itemvar
    End Function
    ''' <summary>
    ''' Reads the first PARTY, then its first ADDRESS, under the given party element and returns
    ''' Nothing if any step is missing. NAME fills the company, NAME3 the first name, NAME2 the last
    ''' name and ZIPBOX the middle name. Empty contact fields are then filled from a CONTACT element
    ''' under ADDRESS when one exists.
    ''' </summary>
    Private Function GetAdress(adrEl As Xml.XmlElement)

        Dim retvar As New IPlugin.Address

        If adrEl Is Nothing Then Return Nothing

        adrEl = adrEl.GetElementsByTagName("PARTY")(0)
        If adrEl Is Nothing Then Return Nothing
        adrEl = adrEl.GetElementsByTagName("ADDRESS")(0)
        If adrEl Is Nothing Then Return Nothing

        Try
            retvar.Title = GetNodeValue(adrEl, "TITLE")
        Catch ex As Exception

        End Try
        retvar.Company = GetNodeValue(adrEl, "NAME")
        retvar.FirstName = GetNodeValue(adrEl, "NAME3")
        retvar.LastName = GetNodeValue(adrEl, "NAME2")
        retvar.MiddleName = GetNodeValue(adrEl, "ZIPBOX")
        retvar.Street = GetNodeValue(adrEl, "STREET")
        retvar.PostCode = GetNodeValue(adrEl, "ZIP")
        retvar.City = GetNodeValue(adrEl, "CITY")
        retvar.Country = GetNodeValue(adrEl, "COUNTRY")
        retvar.Umsatzsteuerident = GetNodeValue(adrEl, "VAT_ID")
        retvar.Telefax = GetNodeValue(adrEl, "FAX")
        ' The office phone is preferred; without it the private phone becomes the main number,
        ' otherwise the private phone goes to Telephone2.
        retvar.Telephone = GetAttributeValue(adrEl, "office", "PHONE")
        If String.IsNullOrEmpty(retvar.Telephone) Then
            retvar.Telephone = GetAttributeValue(adrEl, "private", "PHONE")
        Else
            retvar.Telephone2 = GetAttributeValue(adrEl, "private", "PHONE")
        End If
        retvar.Mobil = GetAttributeValue(adrEl, "mobile", "PHONE")
        retvar.eMail = GetNodeValue(adrEl, "EMAIL")

        ' No VAT ID, which includes a missing or repeated VAT_ID element, marks the customer as
        ' taxable; GetOrder may later change this flag by country and finally by item tax.
        If retvar.Umsatzsteuerident = "" Then
            retvar.SteuerbareUmsaetze = True
        Else
            retvar.SteuerbareUmsaetze = False
        End If

        ' For this license IC_ANREDE replaces TITLE, leaving an empty title when IC_ANREDE is
        ' missing.
        If Main.lic.License.Name = "LFOTSN01" Then 'Sonderlösung
            retvar.Title = GetNodeValue(adrEl, "IC_ANREDE")
        End If

        adrEl = adrEl.GetElementsByTagName("CONTACT")(0)
        If adrEl Is Nothing Then Return retvar

        ' Only a contact name of two or more space-separated words sets Ansprech, and only to its
        ' first word; a one-word name leaves it unset.
        If Split(GetNodeValue(adrEl, "CONTACT_NAME"), " ").Count > 1 Then
            retvar.Ansprech = Split(GetNodeValue(adrEl, "CONTACT_NAME"), " ")(0)
        End If
        If retvar.eMail Is Nothing Or retvar.eMail = "" Then
            retvar.eMail = GetNodeValue(adrEl, "EMAIL")
        End If
        If retvar.Telefax Is Nothing Or retvar.Telefax = "" Then
            retvar.Telefax = GetNodeValue(adrEl, "FAX")
        End If
        If retvar.Telephone Is Nothing Or retvar.Telephone = "" Then
            retvar.Telephone = GetAttributeValue(adrEl, "office", "PHONE")
        End If

        ' Web has no address-level source, so it is only filled from the contact.
        If retvar.Web Is Nothing Or retvar.Web = "" Then
            retvar.Web = GetNodeValue(adrEl, "URL")
        End If
        If retvar.Mobil Is Nothing Or retvar.Mobil = "" Then
            retvar.Mobil = GetAttributeValue(adrEl, "mobile", "PHONE")
        End If
        Return retvar
    End Function
    ''' <summary>
    ''' Lists every descendant with the tag, at any depth, as its first attribute value, a colon and
    ''' its text, each ending in a line break; a missing element gives an empty string.
    ''' </summary>
    Private Function GetAttributesAndValues(orderNode As Xml.XmlElement, TagName As String) As Object
        Dim Retvar
        If orderNode Is Nothing Then Return ""
        Retvar = ""
        Dim i As Integer
        For i = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
            Try
                Retvar = Retvar & orderNode.GetElementsByTagName(TagName)(i).Attributes(0).Value & ": " & orderNode.GetElementsByTagName(TagName)(i).InnerText & vbCrLf

            Catch
                ' An element without attributes throws on Attributes(0) and lands here, appending
                ' GetNodeValue for the tag instead: the single element's text when there is
                ' exactly one, or an empty string plus an error log when there are several.
                Retvar = Retvar & GetNodeValue(orderNode, TagName)
            End Try

        Next
        Return Retvar
    End Function
    ''' <summary>
    ''' Returns the decoded text of the first descendant with the tag whose first attribute value,
    ''' whatever that attribute's name, equals Attribute in a case-sensitive match, and Nothing when
    ''' none matches. Callers test for Nothing to tell a missing remark from an empty one.
    ''' </summary>
    Private Function GetAttributeValue(ByVal orderNode As Xml.XmlElement, Attribute As String, TagName As String) As Object
        If orderNode Is Nothing Then Return Nothing
        Dim i As Integer
        For i = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
            Try
                If orderNode.GetElementsByTagName(TagName)(i).Attributes(0).Value = Attribute Then
                    Return decode(orderNode.GetElementsByTagName(TagName)(i).InnerText)
                End If

            Catch
                ' An element without attributes ends the search here, returning GetNodeValue for
                ' the tag even if a later element would have matched.
                Return GetNodeValue(orderNode, TagName)
            End Try
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Unlike GetNodeValue it accepts repeated elements and keeps the last one's text. A maxlength
    ''' other than -1 cuts the text and logs an info message.
    ''' </summary>
    Private Function GetNodeLastValue(ByVal orderNode As Xml.XmlElement, name As String, Optional defaultreturn As Object = "", Optional maxlength As Integer = -1) As Object
        Dim Retvar As String
        Dim i As Integer

        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case Else 'größer 1


                Try
                    ' Each pass overwrites Retvar, so only the last match survives; the appended
                    ' space is removed by Trim.
                    For i = 0 To orderNode.GetElementsByTagName(name).Count - 1
                        Retvar = orderNode.GetElementsByTagName(name).Item(i).InnerText & " "
                    Next
                    Retvar = Retvar.Trim
                Catch ex As Exception
                    Try
                        ' The fallback reads the first direct child with the name, inner markup
                        ' included and entities decoded; if that fails too, the default is
                        ' returned.
                        Retvar = Web.HttpUtility.HtmlDecode(orderNode(name).InnerXml)
                    Catch ex1 As Exception
                        Return defaultreturn
                    End Try
                End Try
                If maxlength = -1 Then
                    Return Trim(Retvar)
                Else
                    If Retvar.Length > maxlength Then
                        RaiseEvent Message(Retvar & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return Retvar.Substring(0, maxlength)
                    Else
                        Return Trim(Retvar)
                    End If
                End If
        End Select
    End Function
    ''' <summary>
    ''' Counts descendants and reads the first direct child of that name, or the first match at any
    ''' depth when there is no such child. It uses the inner XML with entities decoded, so any child
    ''' markup stays in the result.
    ''' </summary>
    Private Function GetNodeAllValue(ByVal orderNode As Xml.XmlElement, name As String, Optional defaultreturn As Object = "", Optional maxlength As Integer = -1) As Object
        Dim Retvar As String
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case Else
                Retvar = Web.HttpUtility.HtmlDecode(If(orderNode(name), orderNode.GetElementsByTagName(name)(0)).InnerXml)
                If maxlength = -1 Then
                    Return Trim(Retvar)
                Else
                    ' The length check runs on the untrimmed text, and a cut result is returned
                    ' without trimming.
                    If Retvar.Length > maxlength Then
                        RaiseEvent Message(Retvar & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return Retvar.Substring(0, maxlength)
                    Else
                        Return Trim(Retvar)
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Exactly one matching descendant gives its trimmed text, and none gives defaultreturn. More
    ''' than one also gives defaultreturn, logs an error and sets Main.er. Callers rely on the ""
    ''' default to detect a missing element, e.g. TAX.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As Xml.XmlElement, name As String, Optional defaultreturn As Object = "", Optional maxlength As Integer = -1) As Object
        Dim Retvar As String
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                Try
                    Retvar = orderNode.GetElementsByTagName(name).Item(0).InnerText
                Catch ex As Exception
                    Try
                        ' The fallback uses the first direct child's inner XML with entities
                        ' decoded; with no such direct child the lookup throws and the default is
                        ' returned.
                        Retvar = Web.HttpUtility.HtmlDecode(orderNode(name).InnerXml)
                    Catch ex1 As Exception
                        Return defaultreturn
                    End Try
                End Try

                If maxlength = -1 Then
                    Return Trim(Retvar)
                Else
                    ' Example: maxlength 20 and a 25-character text return the first 20 characters
                    ' untrimmed and log the cut; at -1 the text is only trimmed.
                    If Retvar.Length > maxlength Then

                        RaiseEvent Message(Retvar & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return Retvar.Substring(0, maxlength)
                    Else
                        Return Trim(Retvar)
                    End If
                End If

            Case Else
                Main.er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                Return defaultreturn
        End Select
    End Function

    ''' <summary>
    ''' Replaces only the two-character sequence Ã¼ with ü; other characters pass through unchanged
    ''' and Nothing stays Nothing.
    ''' </summary>
    Private Function ConvertString(str As String) As String
        If str Is Nothing Then Return Nothing
        Return str.Replace("Ã¼", "ü")
    End Function
    ''' <summary>
    ''' Takes the text's ISO-8859-1 bytes, re-encodes them as UTF-8 and reads those bytes back with
    ''' the platform's default encoding, so the result depends on that setting. Characters outside
    ''' ISO-8859-1 are replaced during the first GetBytes.
    ''' </summary>
    Private Function decode(txt As String) As String
        Dim conv As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding("ISO-8859-1"), System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(txt))

        Return System.Text.Encoding.Default.GetString(conv)
    End Function

End Class
