' Loads an XML order export into one shared XmlDocument, either from a local path (Open) or by
' downloading it from a shop endpoint with the profile's credentials and a starting order number
' (OpenURL). ImportOrders then walks every order element and passes it to GetOrder, which builds
' an IPlugin.Order from its header, custom fields, addresses, product lines, shipping and payment
' charges and voucher discount, using the helper methods below. All helpers read element text
' through GetNodeValue, which falls back to a default for missing nodes and HTML-decodes what it
' finds. Open or OpenURL must run before ImportOrders, since ImportOrders reads the document they
' fill; Close can afterwards write that document back to disk. Progress and failures are reported
' through the Message event, and OpenURL turns every exception into False.
Imports RenriRel.IPlugin
Imports Renci.SshNet.Messages
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class XMLShopfactory
    ''' <summary>
    ''' Every raise in this class passes an empty second argument; the icon marks each message as
    ''' info, success or error.
    ''' </summary>
    Public Event Message(ByVal text As String, zeile As String, icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Filled by Open or OpenURL and read by ImportOrders and Close; each Load replaces the
    ''' previous content, so only the last loaded export is imported.
    ''' </summary>
    Private doc As New System.Xml.XmlDocument()
    ''' <summary>
    ''' Sets the encoding attribute of the XML declaration in place when the document's first node
    ''' is such a declaration; in all other cases the document is returned as it came.
    ''' </summary>
    Private Function ChangeXmlEncoding(ByVal xmlDoc As XmlDocument, ByVal newEncoding As String) As XmlDocument
        If xmlDoc.FirstChild.NodeType <> XmlNodeType.XmlDeclaration Then
        Else
            CType(xmlDoc.FirstChild, XmlDeclaration).Encoding = newEncoding
        End If
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Errors from XmlDocument.Load, such as a missing file or malformed XML, propagate to the
    ''' caller, so a return always means True.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        doc.Load(file)
        Return True
    End Function

    ''' <summary>
    ''' Returns False and logs messages when the stored order number is not numeric or when anything
    ''' in building the address, downloading or parsing throws.
    ''' </summary>
    Public Function OpenURL() As Boolean
        Dim orderID As String
        Dim url As String
        Dim tmpFile As String
        Dim reader As StreamReader
        Try

            ' Read passes "0" as its fallback, and the stored value must be numeric before it is
            ' sent as start_orderno.
            If IsNumeric(rw.Read("maxOrderID", CType(0, String))) Then
                orderID = rw.Read("maxOrderID")
            Else
                RaiseEvent Message("OrderID ist keine Zahl, öffnen der Verbindung fehlgeschlagen", "", frmTransferImport.LogIcons.[Error])
                Return False
            End If

            ' The shop's address is the setting ShopfactoryURL of the program's .config, read from the file:
            ' under Mono, System.Web (HtmlDecode below) takes ConfigurationManager.AppSettings over.
            url = If(System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None).AppSettings.Settings("ShopfactoryURL")?.Value, "https://www.globecharge.com/webshop/sale_manager_xml.cgi") & "?username=" & selectedProfile.ShopfactoryUsername & "&password=" & selectedProfile.ShopfactoryPassword & "&start_orderno=" & orderID
            With New System.Net.WebClient()
                ' The response is saved to a temporary file first, parsed from there and then
                ' deleted.
                tmpFile = System.IO.Path.GetTempFileName()
                .DownloadFile(url, tmpFile)
                ' UTF-8 is assumed, but with detectEncodingFromByteOrderMarks set to True a byte
                ' order mark in the file overrides it; 4096 is the buffer size.
                reader = New StreamReader(tmpFile, Encoding.UTF8, True, 4096)
                doc.Load(reader)
                reader.Close()
                ' The reader must be closed before the delete, because it keeps the temporary file
                ' open while it reads.
                File.Delete(tmpFile)
            End With
        Catch ex As Exception
            ' The generic text is logged first, followed by the exception's own message as a
            ' second entry.
            RaiseEvent Message("Download der Shopfactory Daten fehlgeschlagen", "", frmTransferImport.LogIcons.[Error])
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.[Error])
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With the default empty name nothing is written; otherwise the shared document is saved under
    ''' the given path.
    ''' </summary>
    Public Sub Close(Optional filename As String = "")
        If filename <> "" Then doc.Save(filename)

    End Sub

    ''' <summary>
    ''' GetElementsByTagName finds order elements at any depth, in document order, so the returned
    ''' collection keeps that order.
    ''' </summary>
    Public Function ImportOrders() As Collection
        Dim orders As New Collection

        Dim orderNodes As XmlNodeList = doc.GetElementsByTagName("order")
        Dim newOrder As Object

        For Each orderNode As XmlElement In orderNodes
            newOrder = GetOrder(orderNode)
            ' A Nothing result is skipped with an info message and is not added to the collection.
            If newOrder IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                orders.Add(newOrder)
            Else
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return orders
    End Function

    ''' <summary>
    ''' Builds one order in a fixed sequence: header values, profile-selected info fields,
    ''' addresses, shipping token, product lines, then shipping, payment and voucher extras. The
    ''' lines depend on the billing address, and the extras depend on the tax rate prompt, so these
    ''' steps must keep their order.
    ''' </summary>
    Private Function GetOrder(ByVal OrderNode As XmlElement)
        Dim Bestellung As IPlugin.Order
        Dim Detail As XmlElement
        Dim Payment As XmlElement
        Dim Shipping As XmlElement
        Dim Customer As XmlElement
        Dim Produkte As XmlNodeList
        Dim addr As XmlNodeList

        ' Only the first matching element of each section is used; XmlNodeList returns Nothing for
        ' index 0 when nothing matches.
        Detail = CType(OrderNode.GetElementsByTagName("details")(0), XmlElement)
        Payment = CType(OrderNode.GetElementsByTagName("payment")(0), XmlElement)
        Shipping = CType(OrderNode.GetElementsByTagName("shipping")(0), XmlElement)
        Customer = CType(OrderNode.GetElementsByTagName("customer")(0), XmlElement)
        Produkte = OrderNode.GetElementsByTagName("product")

        Bestellung.Ordertype = Ordertype.AuswahlCombobox

        RaiseEvent Message("Bestelldaten lesen", "", frmTransferImport.LogIcons.Info)
        ' The order_id attribute serves as both the ID and the order number.
        Bestellung.ID = OrderNode.Attributes("order_id").Value
        Bestellung.OrderNumber = Bestellung.ID

        ' A customer number is taken from value2 of the first customer_fields element only when
        ' that value is not the form's placeholder text and label2 contains Kundennummer.
        If GetNodeValue(CType(Customer.GetElementsByTagName("customer_fields")(0), XmlElement), "value2") <> "Wenn bereits Kunde?" Then
            If GetNodeValue(CType(Customer.GetElementsByTagName("customer_fields")(0), XmlElement), "label2").ToString.Contains("Kundennummer") Then
                Bestellung.CustomerID = GetNodeValue(CType(Customer.GetElementsByTagName("customer_fields")(0), XmlElement), "value2")
            End If
        End If

        ' Val reads leading numeric text with a period as the decimal point and returns 0 for text
        ' that is not numeric, so "119.90" gives 119.9.
        Bestellung.GrandTotal = Val(GetNodeValue(Detail, "total_price_inc_tax"))
        Dim subtotal As Double = Val(GetNodeValue(Detail, "subtotals"))
        ' The payment surcharge is stored negated, and the default of 0 gives 0 when the element
        ' is missing.
        Bestellung.DiscountAmount = -Val(GetNodeValue(CType(Payment.GetElementsByTagName("payment_data")(0), XmlElement), "surcharge", 0))
        ' Discount is the ratio of that amount to the subtotal: a surcharge of 5 on a subtotal of
        ' 100 gives -5 / 100 = -0.05.
        Bestellung.Discount = Bestellung.DiscountAmount / subtotal
        Bestellung.OrderDate = GetNodeValue(Detail, "order_date")
        ' Dates before 1990 or more than 100 years ahead count as invalid; the order then gets the
        ' current time and an error is logged.
        If Bestellung.OrderDate.Year < 1990 Or Bestellung.OrderDate.Year > Now.Year + 100 Then
            er = True
            Bestellung.OrderDate = Now
            RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
        End If
        ' For each enabled info field, the profile index picks the source: 1 is the payment
        ' method, 2 is the payment status and 3 is the notice of the first address element. Index
        ' 0 and any other value leave the field untouched.
        If selectedProfile.OrderInfoChk Then

            Select Case selectedProfile.OrderInfoIdx
                Case 0

                Case 1
                    Bestellung.OrderInfo = GetNodeValue(Payment, "payment_method")
                Case 2
                    Bestellung.OrderInfo = GetNodeValue(Payment, "status")
                Case 3
                    Bestellung.OrderInfo = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
            End Select
        End If
        If selectedProfile.OrderInfo2Chk Then

            Select Case selectedProfile.OrderInfo2Idx
                Case 0

                Case 1
                    Bestellung.OrderInfo2 = GetNodeValue(Payment, "payment_method")
                Case 2
                    Bestellung.OrderInfo2 = GetNodeValue(Payment, "status")
                Case 3
                    Bestellung.OrderInfo2 = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
            End Select
        End If
        If selectedProfile.OrderInfo3Chk Then

            Select Case selectedProfile.OrderInfo3Idx
                Case 0

                Case 1
                    Bestellung.OrderInfo3 = GetNodeValue(Payment, "payment_method")
                Case 2
                    Bestellung.OrderInfo3 = GetNodeValue(Payment, "status")
                Case 3
                    Bestellung.OrderInfo3 = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
            End Select
        End If
        ' The fourth to sixth info fields are considered only when lexV is above 2011; below that
        ' they are never filled from the export.
        If lexV > 2011 Then
            If selectedProfile.OrderInfo4Chk Then

                Select Case selectedProfile.OrderInfo4Idx
                    Case 0

                    Case 1
                        Bestellung.OrderInfo4 = GetNodeValue(Payment, "payment_method")
                    Case 2
                        Bestellung.OrderInfo4 = GetNodeValue(Payment, "status")
                    Case 3
                        Bestellung.OrderInfo4 = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
                End Select
            End If
            If selectedProfile.OrderInfo5Chk Then

                Select Case selectedProfile.OrderInfo5Idx
                    Case 0

                    Case 1
                        Bestellung.OrderInfo5 = GetNodeValue(Payment, "payment_method")
                    Case 2
                        Bestellung.OrderInfo5 = GetNodeValue(Payment, "status")
                    Case 3
                        Bestellung.OrderInfo5 = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
                End Select
            End If
            If selectedProfile.OrderInfo6Chk Then

                Select Case selectedProfile.OrderInfo6Idx
                    Case 0

                    Case 1
                        Bestellung.OrderInfo6 = GetNodeValue(Payment, "payment_method")
                    Case 2
                        Bestellung.OrderInfo6 = GetNodeValue(Payment, "status")
                    Case 3
                        Bestellung.OrderInfo6 = GetNodeValue(CType(Customer.GetElementsByTagName("address")(0), XmlElement), "notice")
                End Select
            End If
        End If

        RaiseEvent Message("Bestelldaten Nr.:" & Bestellung.ID & " gelesen", "", frmTransferImport.LogIcons.Success)

        RaiseEvent Message("Adressdaten lesen", "", frmTransferImport.LogIcons.Info)
        ' Addresses are told apart by their type attribute, and a later address of the same type
        ' overwrites an earlier one.
        addr = Customer.GetElementsByTagName("address")

        Dim Adr As XmlElement
        For Each Adr In addr
            If Adr.Attributes("type").Value = "billing" Then
                '    Rechnungsadresse

                Bestellung.BillingAddress = CType(GetAdress(Adr), Address)
                With Bestellung.BillingAddress

                    ' The billing country code is upper-cased and mapped to a display name and a
                    ' geo zone. Empty or DE is Inland, CH is Ausland, and every other listed code
                    ' is AuslandEGsteuerfrei, so "at" becomes Österreich.
                    Select Case .Country.ToUpper
                        Case "", "DE"

                            .Country = "Deutschland"
                            Bestellung.Geozone = GeoZoneType.Inland

                        Case "AT"

                            .Country = "Österreich"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei
                        Case "CH"

                            .Country = "Schweiz"
                            Bestellung.Geozone = GeoZoneType.Ausland
                        Case "NL"

                            .Country = "Niederlande"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "PT"

                            .Country = "Portugal"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "SK"

                            .Country = "Slovakia (Slovak Republic)"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "SI"

                            .Country = "Slovenia"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "ES"

                            .Country = "Spain"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "SE"

                            .Country = "Sweden"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "GB"

                            .Country = "United Kingdom"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "PL"

                            .Country = "Poland"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "CY"

                            .Country = "Cyprus"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "CZ"

                            .Country = "Czech Republic"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "DK"

                            .Country = "Denmark"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "EE"

                            .Country = "Estonia"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "GR"

                            .Country = "Greece"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "HU"

                            .Country = "Hungary"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "IT"

                            .Country = "Italy"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "LV"

                            .Country = "Latvia"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "LT"

                            .Country = "Lithuania"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "LU"

                            .Country = "Luxembourg"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "MT"

                            .Country = "Malta"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "FR"

                            .Country = "France"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "IE"

                            .Country = "Ireland"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei

                        Case "BE"

                            .Country = "Belgium"
                            Bestellung.Geozone = GeoZoneType.AuslandEGsteuerfrei
                        Case Else

                            ' Codes not listed take their name from the address's country element
                            ' rather than from the code, and fall in the Ausland zone.
                            .Country = GetNodeValue(Adr, "country")
                            Bestellung.Geozone = GeoZoneType.Ausland
                    End Select

                End With
            End If
            If Adr.Attributes("type").Value = "shipping" Then
                Bestellung.ShippingAddress = CType(GetAdress(Adr), Address)
            End If
        Next

        If selectedProfile.OrderVersandtokenChk Then
            ' Only the billing country is renamed above, so the shipping country is still the raw
            ' countrycode text here. The check therefore accepts "de" and empty as well as the
            ' spelled-out names.
            If Bestellung.ShippingAddress.Country.ToLower = "de" Or Bestellung.ShippingAddress.Country.ToLower = "" Or Bestellung.ShippingAddress.Country.ToLower = "germany" Or Bestellung.ShippingAddress.Country.ToLower = "deutschland" Then

                ' Freifeld values 1 to 6 choose the info field that receives the token,
                ' overwriting any value set earlier from payment or address data; any other value
                ' sets nothing.
                Select Case selectedProfile.OrderVersandtokenFreifeld

                    Case 1
                        Bestellung.OrderInfo = selectedProfile.OrderVersandtokenInland
                    Case 2
                        Bestellung.OrderInfo2 = selectedProfile.OrderVersandtokenInland
                    Case 3
                        Bestellung.OrderInfo3 = selectedProfile.OrderVersandtokenInland
                    Case 4
                        Bestellung.OrderInfo4 = selectedProfile.OrderVersandtokenInland
                    Case 5
                        Bestellung.OrderInfo5 = selectedProfile.OrderVersandtokenInland
                    Case 6
                        Bestellung.OrderInfo6 = selectedProfile.OrderVersandtokenInland
                End Select
            Else

                Select Case selectedProfile.OrderVersandtokenFreifeld

                    Case 1
                        Bestellung.OrderInfo = selectedProfile.OrderVersandtokenAusland
                    Case 2
                        Bestellung.OrderInfo2 = selectedProfile.OrderVersandtokenAusland
                    Case 3
                        Bestellung.OrderInfo3 = selectedProfile.OrderVersandtokenAusland
                    Case 4
                        Bestellung.OrderInfo4 = selectedProfile.OrderVersandtokenAusland
                    Case 5
                        Bestellung.OrderInfo5 = selectedProfile.OrderVersandtokenAusland
                    Case 6
                        Bestellung.OrderInfo6 = selectedProfile.OrderVersandtokenAusland
                End Select
            End If
        End If

        RaiseEvent Message("Adressdaten gelesen", "", frmTransferImport.LogIcons.Success)

        RaiseEvent Message("Positionen lesen", "", frmTransferImport.LogIcons.Info)
        ' Each line gets the billing address's SteuerbareUmsaetze flag, which GetAdress always
        ' sets to True, so the billing address must already be read at this point.
        Bestellung.Items = New Collection
        For Each Art As XmlElement In Produkte
            Dim Artikel As IPlugin.Item = CType(GetOrderItem(Art, Bestellung.BillingAddress.SteuerbareUmsaetze), Item)
            Bestellung.Items.Add(Artikel)
        Next

        RaiseEvent Message("Positionen gelesen", "", frmTransferImport.LogIcons.Success)

        RaiseEvent Message("Zusatzdaten lesen", "", frmTransferImport.LogIcons.Info)
        Bestellung.Perks = New Collection

        If selectedProfile.AskNLSteuer Then

            ' The prompt replaces the profile's standard tax rate before GetShipping, GetPayment
            ' and GetRabatt read it, and the new rate stays in the profile for the orders that
            ' follow.
            selectedProfile.Standardsteuer = frmAskSteuer.GetInput("Steuer für Auftrag " & Bestellung.ID)
        End If

        Dim tmpObj As Object
        ' Unlike the payment charge, the shipping perk is added whatever its amount, including 0.
        tmpObj = GetShipping(Shipping)
        If tmpObj IsNot Nothing Then Bestellung.Perks.Add(tmpObj)
        tmpObj = GetPayment(Payment)
        If tmpObj IsNot Nothing Then
            ' The payment charge is added only when its amount is above 0. The method text is
            ' set in every case.
            If tmpObj.Amount > 0 Then
                Bestellung.Perks.Add(tmpObj)
            End If
            Bestellung.PaymentMethod.MethodText = tmpObj.Title
        End If
        ' The voucher discount is added to Items rather than Perks, and it is left out when its
        ' price is 0.
        tmpObj = GetRabatt(Detail)

        If tmpObj IsNot Nothing Then Bestellung.Items.Add(tmpObj)

        RaiseEvent Message("Zusatzdaten gelesen", "", frmTransferImport.LogIcons.Success)

        Return Bestellung
    End Function


    ''' <summary>
    ''' Turns discount_amount into a negative one-piece item priced gross at the current standard
    ''' rate: a discount of 10 at 19 percent gives -10 * 1.19 = -11.9.
    ''' </summary>
    Private Function GetRabatt(ByVal itemNode As XmlElement)
        Dim art As New IPlugin.Item()
        art.Name = GetNodeValue(itemNode, "voucher_name")


        art.OrderQuantity = 1
        art.Einzelpreis = -Val(GetNodeValue(itemNode, "discount_amount")) * (1 + selectedProfile.Standardsteuer / 100)
        art.Tax = selectedProfile.Standardsteuer


        If art.Einzelpreis = 0 Then Return Nothing
        Return art
    End Function

    ''' <summary>
    ''' When the first option has an item_number, that number becomes the item number and match
    ''' code; otherwise catelog_num is used for both.
    ''' </summary>
    Private Function GetOrderItem(ByVal itemNode As XmlElement, ByVal steuer As Boolean)
        Dim art As New IPlugin.Item()
        If itemNode Is Nothing Then Return Nothing
        art.OrderQuantity = Val(GetNodeValue(itemNode, "quantity"))
        art.Weight = Val(GetNodeValue(itemNode, "weight"))
        If String.IsNullOrEmpty(GetNodeValue(CType(itemNode.GetElementsByTagName("option")(0), XmlElement), "item_number")) Then
            art.ItemNo = GetNodeValue(itemNode, "catelog_num")
            art.Matchcode = GetNodeValue(itemNode, "catelog_num")
        Else
            art.ItemNo = GetNodeValue(CType(itemNode.GetElementsByTagName("option")(0), XmlElement), "item_number")
            art.Matchcode = GetNodeValue(CType(itemNode.GetElementsByTagName("option")(0), XmlElement), "item_number")
            ' The first option's name and value start the description, and the loop below then
            ' appends every option again, the first one included.
            art.Desc = GetNodeValue(CType(itemNode.GetElementsByTagName("option")(0), XmlElement), "name") & ": " & GetNodeValue(CType(itemNode.GetElementsByTagName("option")(0), XmlElement), "value")
        End If
        art.Name = GetNodeValue(itemNode, "name")
        ' A positive discounted_to value replaces the list price; 0, missing or non-numeric text
        ' falls back to price.
        If Val(GetNodeValue(itemNode, "discounted_to")) > 0 Then
            art.Einzelpreis = Val(GetNodeValue(itemNode, "discounted_to"))
        Else
            art.Einzelpreis = Val(GetNodeValue(itemNode, "price"))
        End If
        ' The line total is taken as given in subtotal and is not computed from quantity times
        ' unit price.
        art.OrderPrice = Val(GetNodeValue(itemNode, "subtotal"))


        Dim opt As XmlElement
        Dim options As XmlNodeList = itemNode.GetElementsByTagName("option")
        If options IsNot Nothing Then
            For Each opt In options
                ' A line break is added before each option once a description exists, even for
                ' options whose name starts with Verbrauchsrechner, because those add no text of
                ' their own.
                If art.Desc <> "" Then art.Desc += vbCrLf
                If Not GetNodeValue(opt, "name").ToString.StartsWith("Verbrauchsrechner") Then
                    art.Desc &= GetNodeValue(opt, "name") & ": " & GetNodeValue(opt, "value") & "; Katalognummer " & GetNodeValue(opt, "item_number")

                End If

            Next
        End If

        ' Tax amount and rate come from the first taxes element, and a missing element or value
        ' gives 0 through the default.
        Dim taxes As XmlElement = CType(itemNode.GetElementsByTagName("taxes")(0), XmlElement)
        art.TaxAmount = Val(GetNodeValue(taxes, "value", 0))
        art.Tax = Val(GetNodeValue(taxes, "rate", 0))


        art.EinzelpreisAusLexware = False

        Return art
    End Function


    ''' <summary>
    ''' The title goes through ConvertString while the key keeps the raw method text; the amount is
    ''' total_costs rounded to four decimals and is taxed at the standard rate.
    ''' </summary>
    Private Function GetShipping(ByVal ShipEl As XmlElement)
        If ShipEl Is Nothing Then Return Nothing
        Dim perk As New IPlugin.Perk()

        perk.Amount = Math.Round(Val(GetNodeValue(ShipEl, "total_costs")), 4)
        perk.Title = ConvertString(GetNodeValue(ShipEl, "method"))
        perk.Key = GetNodeValue(ShipEl, "method")
        perk.Tax = selectedProfile.Standardsteuer

        Return perk
    End Function


    ''' <summary>
    ''' A perk is returned even when payment_data is missing; in that case Tax and Amount are not
    ''' set here.
    ''' </summary>
    Private Function GetPayment(ByVal PayEl As XmlElement)
        If PayEl Is Nothing Then Return Nothing
        Dim perk As New IPlugin.Perk()
        perk.Title = GetNodeValue(PayEl, "payment_method")
        perk.Key = GetNodeValue(PayEl, "payment_method")

        Dim paydataEl As XmlElement
        paydataEl = CType(PayEl.GetElementsByTagName("payment_data")(0), XmlElement)

        If paydataEl IsNot Nothing Then
            perk.Tax = selectedProfile.Standardsteuer
            Try
                ' The surcharge is gross and is passed as given; AddPerk nets it under a gross-price
                ' profile.
                perk.Amount = Val(GetNodeValue(paydataEl, "surcharge", 0))
            Catch ex As Exception
                ' A failed read of the surcharge leaves a charge of 0, which GetOrder then does
                ' not add as a perk.
                perk.Amount = 0
            End Try
        End If

        Return perk
    End Function


    ''' <summary>
    ''' Builds a voucher item whose unit price and line price both equal TotalPrice, with the Id
    ''' text as its description.
    ''' </summary>
    Private Function GetDiscount(ByVal DiscEl As XmlElement)
        If DiscEl Is Nothing Then Return Nothing
        Dim item As New IPlugin.Item()
        item.ItemNo = "Gutschein"
        item.IsDiscount = True
        item.Name = "Gutschein"
        item.Desc = GetNodeValue(DiscEl, "Id")
        item.Matchcode = "Gutschein"
        item.OrderQuantity = 1
        item.OrderPrice = Val(GetNodeValue(DiscEl, "TotalPrice"))
        item.Einzelpreis = Val(GetNodeValue(DiscEl, "TotalPrice"))
        item.EinzelpreisAusLexware = False

        Return item
    End Function


    Private Function GetAdress(ByVal adrEl As XmlElement)
        Dim adr As New IPlugin.Address
        ' The department is appended to the organisation with no separator between them.
        adr.Company = GetNodeValue(adrEl, "organization") & IIf(GetNodeValue(adrEl, "department") = "", "", GetNodeValue(adrEl, "department"))

        adr.FirstName = GetNodeValue(adrEl, "first_name")
        adr.LastName = GetNodeValue(adrEl, "last_name")
        adr.Street = GetNodeValue(adrEl, "street")
        ' The house number follows the street after a single space only when present, so
        ' "Hauptstr" and "5" give "Hauptstr 5".
        If Not String.IsNullOrEmpty(GetNodeValue(adrEl, "house_number")) Then adr.Street &= " " & GetNodeValue(adrEl, "house_number")
        adr.PostCode = GetNodeValue(adrEl, "postal_code")
        adr.City = GetNodeValue(adrEl, "locality")
        ' Country holds the raw countrycode text here; GetOrder renames it only for billing
        ' addresses.
        adr.Country = GetNodeValue(adrEl, "countrycode")
        adr.SteuerbareUmsaetze = True
        adr.eMail = GetNodeValue(adrEl, "email")
        adr.Telefax = GetNodeValue(adrEl, "fax")
        adr.Telephone = GetNodeValue(adrEl, "phone")

        ' With the salutation option on, adrEl is replaced by the address's first customer_fields
        ' element, and the title comes from its value2 when that element exists.
        If selectedProfile.AdresseAnrede Then
            adrEl = CType(adrEl.GetElementsByTagName("customer_fields")(0), XmlElement)
            If adrEl IsNot Nothing Then
                adr.Title = GetNodeValue(adrEl, "value2")
            End If
        End If

        Return adr

    End Function

    ''' <summary>
    ''' Returns the decoded text of the first element with the tag name whose first attribute,
    ''' whatever its name, equals the given value. It returns Nothing when no element matches.
    ''' </summary>
    Private Function GetAttributeValue(ByVal orderNode As XmlElement, ByVal Attribute As String, ByVal TagName As String)


        For i As Integer = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
            If orderNode.GetElementsByTagName(TagName)(i).Attributes(0).Value = Attribute Then
                Return decode(orderNode.GetElementsByTagName(TagName)(i).InnerText)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns defaultreturn when the element is Nothing or has no descendant with the name;
    ''' otherwise it returns the decoded text of the match.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As XmlElement, ByVal name As String, Optional ByVal defaultreturn As Object = "")
        If orderNode Is Nothing Then Return defaultreturn
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' The count covers descendants at any depth, so the single match is read wherever
                ' it sits. When there are several matches, only the first direct child is used.
                ' HtmlDecode turns entities in InnerXml back into characters.
                Return System.Web.HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
            Case Else
                Return System.Web.HttpUtility.HtmlDecode(orderNode(name).InnerXml)

        End Select
    End Function

    ''' <summary>
    ''' Replaces each occurrence of the two-character sequence with ü; every other character is left
    ''' as it is.
    ''' </summary>
    Private Function ConvertString(ByVal str As String) As String
        Return str.Replace("Ã¼", "ü")
    End Function

    ''' <summary>
    ''' Encodes the text as ISO-8859-1 bytes, converts those bytes to UTF-8 and reads the result
    ''' with the system default encoding. Characters outside ISO-8859-1 already become ? in the
    ''' first step, so the result also depends on Encoding.Default.
    ''' </summary>
    Private Function decode(ByVal txt As String) As String
        Dim latin1Bytes, utf8Bytes As [Byte]()

        latin1Bytes = Encoding.GetEncoding("ISO-8859-1").GetBytes(txt)
        utf8Bytes = Encoding.Convert(Encoding.GetEncoding("ISO-8859-1"), Encoding.UTF8, latin1Bytes)

        Return Encoding.Default.GetString(utf8Bytes)

    End Function

End Class
