' Turns an XML order export into IPlugin order objects, reporting progress through the Message
' event as it goes. Open must load the file into the shared doc before ImportOrders is called.
' ImportOrders then hands each Order element to GetOrder. GetOrder fills header fields, addresses,
' line items, shipping, payment and discount by calling the smaller Get* helpers. Every helper
' reads its text through GetNodeValue, which yields an empty string for a missing tag, so absent
' data becomes "" or, after Val, 0.
Imports System.Xml

Public Class XMLStratoBusiness
    ''' <summary>
    ''' Raised for every progress step and for each problem found; all raises in this class pass an
    ''' empty string as the second argument.
    ''' </summary>
    Public Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Shared by Open and ImportOrders; it is empty until Open has loaded a file.
    ''' </summary>
    Dim doc As New XmlDocument
    Function Open(file As String) As Boolean

        ' With no resolver, Load does not fetch external resources such as DTDs or external
        ' entities that the file refers to.
        doc.XmlResolver = Nothing
        ' A missing file or malformed XML throws here, so the function either returns True or does
        ' not return at all.
        doc.Load(file)
        Return True

    End Function
    Sub Close()



    End Sub

    ''' <summary>
    ''' Returns a VB Collection, indexed from 1, with one entry per Order element; a file with no
    ''' Order elements gives an empty collection.
    ''' </summary>
    Function ImportOrders() As Collection
        Dim col As New Collection
        ' Matches Order elements at any depth in the document, not only those directly under the
        ' root.
        Dim nodes As XmlNodeList = doc.GetElementsByTagName("Order")
        For Each el As XmlElement In nodes
            Dim order As Object = GetOrder(el)
            If order IsNot Nothing Then

                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                col.Add(order)

            Else
                ' er is set when an order is not usable; the loop still carries on with the
                ' remaining orders.
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)


            End If
        Next


        Return col
    End Function

    ''' <summary>
    ''' Builds one IPlugin.Order from an Order element. It reads header values first, then
    ''' Addresses, then LineItems. A missing Addresses or LineItems block is skipped rather than
    ''' failing, so the order comes back with those parts unset.
    ''' </summary>
    Private Function GetOrder(orderNode As XmlElement) As Object
        Dim Auftrag As New IPlugin.Order
        Auftrag.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        RaiseEvent Message("Bestelldaten lesen", "", frmTransferImport.LogIcons.Info)
        Auftrag.ID = GetNodeValue(orderNode, "OrderNumber")
        ' The profile value decides which field receives the customer number. For example, 0
        ' stores it in CustomerID and 3 stores it in OrderInfo3. Any value outside 0 to 6 drops
        ' it.
        Select Case selectedProfile.VerwendungKundennummer
            Case 0
                Auftrag.CustomerID = GetNodeValue(orderNode, "CustomerNumber")
            Case 1
                Auftrag.OrderInfo = GetNodeValue(orderNode, "CustomerNumber")
            Case 2
                Auftrag.OrderInfo2 = GetNodeValue(orderNode, "CustomerNumber")
            Case 3
                Auftrag.OrderInfo3 = GetNodeValue(orderNode, "CustomerNumber")
            Case 4
                Auftrag.OrderInfo4 = GetNodeValue(orderNode, "CustomerNumber")
            Case 5
                Auftrag.OrderInfo5 = GetNodeValue(orderNode, "CustomerNumber")
            Case 6
                Auftrag.OrderInfo6 = GetNodeValue(orderNode, "CustomerNumber")
        End Select
        ' Val reads the leading number using a period as the decimal separator, whatever the
        ' culture. So "119.00" gives 119, and a missing tag ("") gives 0.
        Auftrag.GrandTotal = Val(GetNodeValue(orderNode, "GrandTotal"))
        Auftrag.SubTotalNetto = Val(GetNodeValue(orderNode, "TotalBeforeTax"))
        Auftrag.TaxAmount = Val(GetNodeValue(orderNode, "TotalTax"))
        ' The comment goes to OrderInfo unless the customer number was routed there.
        If selectedProfile.VerwendungKundennummer <> 1 Then Auftrag.OrderInfo = GetNodeValue(orderNode, "CustomerComment")
        ' CDate parses with the current culture's date rules, so the export's date format has to
        ' be one that culture accepts.
        Auftrag.OrderDate = CDate(GetNodeValue(orderNode, "CreationDate"))
        ' Dates before 1990, or more than 100 years past the current year, are replaced with the
        ' current time and logged as an error, and er is set.
        If Auftrag.OrderDate.Year < 1990 Or Auftrag.OrderDate.Year > Now.Year + 100 Then
            er = True
            Auftrag.OrderDate = Now
            RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
        End If

        RaiseEvent Message("Bestelldaten Nr.:" & Auftrag.ID & " gelesen", "", frmTransferImport.LogIcons.Success)
        Dim adress As Object
        Dim Artikel As IPlugin.Item
        RaiseEvent Message("Adressdaten lesen", "", frmTransferImport.LogIcons.Info)
        ' Only the first Addresses element is used; indexing an empty node list returns Nothing,
        ' so the If below covers a missing block.
        Dim Adressnode As XmlElement = CType(orderNode.GetElementsByTagName("Addresses")(0), XmlElement)
        If Adressnode IsNot Nothing Then
            'Rechnungsadresse abrufen

            Dim BillNode As XmlElement = CType(Adressnode.GetElementsByTagName("BillingAddress")(0), XmlElement)
            ' GetAdress returns Nothing only when BillingAddress is absent. In that case the
            ' billing address and geozone stay unset.
            adress = GetAdress(BillNode)
            If adress IsNot Nothing Then
                    Auftrag.BillingAddress = adress
                    With Auftrag.BillingAddress
                        ' The country code is matched without regard to case, so "de" and "DE"
                        ' behave the same. An empty country is treated as Germany.
                        Select Case Auftrag.BillingAddress.Country.ToUpper
                            ' Germany is the only code mapped to Inland. The listed EU and GB
                            ' codes get a full country name and AuslandEGsteuerfrei.
                            Case "", "DE"
                                .Country = "Deutschland"
                                Auftrag.Geozone = IPlugin.GeoZoneType.Inland
                            Case "AT"
                                .Country = "Österreich"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CH"
                                .Country = "Schweiz"
                                Auftrag.Geozone = IPlugin.GeoZoneType.Ausland
                            Case "NL"
                                .Country = "Niederlande"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "PT"
                                .Country = "Portugal"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SK"
                                .Country = "Slovakia (Slovak Republic)"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SI"
                                .Country = "Slovenia"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "ES"
                                .Country = "Spain"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "SE"
                                .Country = "Sweden"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "GB"
                                .Country = "United Kingdom"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "PL"
                                .Country = "Poland"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CY"
                                .Country = "Cyprus"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "CZ"
                                .Country = "Czech Republic"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "DK"
                                .Country = "Denmark"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "EE"
                                .Country = "Estonia"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "GR"
                                .Country = "Greece"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "HU"
                                .Country = "Hungary"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "IT"
                                .Country = "Italy"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LV"
                                .Country = "Latvia"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LT"
                                .Country = "Lithuania"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "LU"
                                .Country = "Luxembourg"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "MT"
                                .Country = "Malta"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "FR"
                                .Country = "France"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "IE"
                                .Country = "Ireland"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            Case "BE"
                                .Country = "Belgium"
                                Auftrag.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                            ' Unlisted codes keep their raw value as Country and are set to
                            ' Ausland, the same zone CH gets.
                            Case Else
                                Auftrag.Geozone = IPlugin.GeoZoneType.Ausland
                        End Select
                    End With

            End If
            'Lieferadresse abrufen
            Dim shipnode As XmlElement = CType(Adressnode.GetElementsByTagName("ShippingAddress")(0), XmlElement)
            ' Without a ShippingAddress element, the billing address object is reused as the
            ' shipping address, or Nothing if there was no billing address either.
            If shipnode Is Nothing Then
                Auftrag.ShippingAddress = adress
            Else
                adress = GetAdress(shipnode)
                If adress IsNot Nothing Then
                    Auftrag.ShippingAddress = adress

                End If

            End If

        End If
        RaiseEvent Message("Adressdaten gelesen", "", frmTransferImport.LogIcons.Success)
        ' Line items, shipping, payment and discount are all read only when a LineItems element
        ' exists; otherwise Items and Perks stay unset.
        Dim Posnode As XmlElement = CType(orderNode.GetElementsByTagName("LineItems")(0), XmlElement)
        If Posnode IsNot Nothing Then
            RaiseEvent Message("Positionen lesen", "", frmTransferImport.LogIcons.Info)
            Dim itemnodes As XmlNodeList = Posnode.GetElementsByTagName("LineItem")
            ' Items is created here, so the discount added further down always has a collection to
            ' join.
            Auftrag.Items = New Collection

            ' Items keep document order, and each LineItem element adds exactly one entry.
            For Each itemel As XmlElement In itemnodes
                Artikel = GetOrderItem(itemel)
                Auftrag.Items.Add(Artikel)

            Next
            RaiseEvent Message("Positionen gelesen", "", frmTransferImport.LogIcons.Success)
            RaiseEvent Message("Zusatzdaten lesen", "", frmTransferImport.LogIcons.Info)
            ' The shipping cost is the only thing ever added to Perks.
            Auftrag.Perks = New Collection

            ' The variable adress is reused here, and below, to hold whatever the next helper
            ' returns, not only addresses.
            Dim SHCostNode As XmlElement = CType(Posnode.GetElementsByTagName("LineItemShipping")(0), XmlElement)
            adress = GetShipping(SHCostNode)
            If adress IsNot Nothing Then
                Auftrag.Perks.Add(adress)

            End If

            Dim paymentnode As XmlElement = CType(Posnode.GetElementsByTagName("LineItemPayment")(0), XmlElement)
            ' The payment method is set only when a LineItemPayment element exists.
            adress = GetPaymentMethod(paymentnode)
            If adress IsNot Nothing Then
                Auftrag.PaymentMethod = adress
            End If

            Dim rabNode As XmlElement = CType(Posnode.GetElementsByTagName("LineItemSalesDiscount")(0), XmlElement)
            adress = GetDiscount(rabNode)
            If adress IsNot Nothing Then
                ' The discount is added to Items, after all real line items, rather than to Perks.
                Auftrag.Items.Add(adress)
            End If

            RaiseEvent Message("Zusatzdaten gelesen", "", frmTransferImport.LogIcons.Success)
        End If

        Return Auftrag

    End Function
    ''' <summary>
    ''' Maps one LineItem element to an IPlugin.Item. Prices and quantities pass through Val, and
    ''' text fields are copied as given.
    ''' </summary>
    Private Function GetOrderItem(itemNode As XmlElement) As Object

        Dim Item As New IPlugin.Item
        If itemNode Is Nothing Then Return Nothing
        ' The same Id value serves as both the item number and the match code.
        Item.ItemNo = GetNodeValue(itemNode, "Id")
        Item.Matchcode = GetNodeValue(itemNode, "Id")
        Item.Name = GetNodeValue(itemNode, "Name")
        Item.OrderQuantity = Val(GetNodeValue(itemNode, "Quantity"))

        Item.Einzelpreis = Val(GetNodeValue(itemNode, "UnitPrice"))

        Item.Einheit = GetNodeValue(itemNode, "OrderUnit")
        Try
            ' Any unit starting with "piece" in any case, such as "Pieces" or "PIECE", becomes
            ' "Stück"; every other unit is kept as it is.
            If Item.Einheit.ToLower.StartsWith("piece") Then
                Item.Einheit = "Stück"
            End If
        Catch ex As Exception

        End Try
        ' TotalPrice and UnitPrice are both taken from the file, so OrderPrice is not recomputed
        ' from quantity and unit price.
        Item.OrderPrice = Val(GetNodeValue(itemNode, "TotalPrice"))
        Item.DiscountAmount = Val(GetNodeValue(itemNode, "Discount"))
        Item.Tax = Val(GetNodeValue(itemNode, "TaxRate"))
        ' Marks the unit price as coming from this import rather than from Lexware.
        Item.EinzelpreisAusLexware = False

        Return Item

    End Function
    ''' <summary>
    ''' Builds the shipping-cost perk, with Amount from TotalPrice and Title and Key from Name and
    ''' Id.
    ''' </summary>
    Private Function GetShipping(ShipEl As XmlElement) As Object
        If ShipEl Is Nothing Then Return Nothing
        Dim Perk As New IPlugin.Perk
        Perk.Amount = Val(GetNodeValue(ShipEl, "TotalPrice"))
        Perk.Title = GetNodeValue(ShipEl, "Name")
        Perk.Key = GetNodeValue(ShipEl, "Id")
        ' A rate inside a TaxComponent child takes precedence over a TaxRate read from the
        ' shipping element itself.
        If ShipEl.GetElementsByTagName("TaxComponent")(0) IsNot Nothing Then
            Perk.Tax = Val(GetNodeValue(CType(ShipEl.GetElementsByTagName("TaxComponent")(0), XmlElement), "TaxRate"))
        Else
            Perk.Tax = Val(GetNodeValue(ShipEl, "TaxRate"))

        End If
        ' Rates given as fractions are turned into percentages. For example, 0.19 becomes 19,
        ' while 19 stays 19. A missing rate (0) also stays 0.
        If Perk.Tax < 1.0 Then Perk.Tax = Perk.Tax * 100


        Return Perk
    End Function

    ''' <summary>
    ''' The content of the payment element is not read; its presence alone yields a method with
    ''' MethodType -1.
    ''' </summary>
    Private Function GetPaymentMethod(PayEl As XmlElement) As Object
        If PayEl Is Nothing Then Return Nothing
        Return New IPlugin.PaymentMethod With {
            .MethodType = -1
        }
    End Function
    ''' <summary>
    ''' Turns a LineItemSalesDiscount element into a single item named "Gutschein", marked with
    ''' IsDiscount.
    ''' </summary>
    Private Function GetDiscount(DiscEl As XmlElement) As Object
        If DiscEl Is Nothing Then Return Nothing
        ' Quantity is fixed at 1, so both the unit price and the order price equal the element's
        ' TotalPrice. The element's Id goes into Desc.
        Return New IPlugin.Item With {
            .ItemNo = "Gutschein",
            .IsDiscount = True,
            .Name = "Gutschein",
            .Desc = GetNodeValue(DiscEl, "Id"),
            .Matchcode = "Gutschein",
            .OrderQuantity = 1,
            .OrderPrice = Val(GetNodeValue(DiscEl, "TotalPrice")),
            .Einzelpreis = Val(GetNodeValue(DiscEl, "TotalPrice")),
            .EinzelpreisAusLexware = False
            }
    End Function
    ''' <summary>
    ''' Copies the address fields as plain text. Country is left as the raw code for GetOrder to
    ''' map.
    ''' </summary>
    Private Function GetAdress(adrEl As XmlElement) As Object
        If adrEl Is Nothing Then Return Nothing
        Dim Address As New IPlugin.Address

        Address.Company = GetNodeValue(adrEl, "Company")
        Address.FirstName = GetNodeValue(adrEl, "FirstName")
        Address.LastName = GetNodeValue(adrEl, "LastName")
        Address.Ansprech = GetNodeValue(adrEl, "Salutation")
        ' AddressExtension is stored in MiddleName, and Salutation in Ansprech.
        Address.MiddleName = GetNodeValue(adrEl, "AddressExtension")
        Address.Street = GetNodeValue(adrEl, "Street")
        Address.PostCode = GetNodeValue(adrEl, "Zipcode")
        Address.City = GetNodeValue(adrEl, "City")
        Address.eMail = GetNodeValue(adrEl, "EMail")
        Address.Country = GetNodeValue(adrEl, "Country")

        Return Address

    End Function
    ''' <summary>
    ''' The count includes matches at any depth; a single match is read wherever it sits, while
    ''' several matches give the first direct child of that name.
    ''' </summary>
    Private Function GetNodeValue(orderNode As XmlElement, name As String) As Object
        ' GetElementsByTagName searches all descendants. A name that also appears in nested
        ' children therefore counts more than once. For instance, an Id inside a nested element
        ' plus the item's own Id gives a count of 2.
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                ' Returning "" rather than Nothing lets callers use ToUpper, ToLower and Val on
                ' the result without a null check.
                Return ""
            Case 1
                Return orderNode.GetElementsByTagName(name)(0).InnerText
            Case Else

                ' The default indexer of an XmlElement returns the first direct child element with
                ' this name.
                Return orderNode(name).InnerText

        End Select
    End Function

End Class
