' Converts between an XML order and article exchange format and the program's plugin objects and
' database tables. Open loads a file into the shared XmlDocument, ImportItems and ImportOrders
' walk its artikel and auftrag elements, and Close drops the document, so Open must run first and
' both imports fail after Close. Each element is mapped by a Get* helper that reads child values
' through GetNodeValue or GetAttributeValue, which deal with missing, duplicate and over-long
' values and report through the Message event. WriteOrders goes the other way: it builds a stapel
' structure from a DataTable of orders plus database queries and serializes it to a file,
' returning False on the first unresolved order.
Imports System.Windows.Forms
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Web

Public Class XMLOpencofakt
    ''' <summary>
    ''' Set by GetOrderItem for each position from that item's Tax, and copied onto the billing
    ''' address at the end of GetOrder, replacing the value derived there from ustid and country. It
    ''' lives on the instance, so it holds the value of the most recently read position, also across
    ''' orders.
    ''' </summary>
    Dim steuer_vorhanden As Boolean = False

    ''' <summary>
    ''' Reports progress and problems to the import form: text is the message and icon its level,
    ''' and every raise in this class passes an empty zeile.
    ''' </summary>
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)

    ''' <summary>
    ''' Set by Open and cleared by Close; ImportItems and ImportOrders read it, so either one needs
    ''' a preceding Open.
    ''' </summary>
    Private doc As XmlDocument

    ''' <summary>
    ''' Changes only the encoding attribute of the XML declaration when the document starts with
    ''' one, and leaves a document without a declaration untouched. The in-memory text is not
    ''' re-encoded; the new value only changes what the document declares when it is saved. The same
    ''' instance is returned.
    ''' </summary>
    Private Function ChangeXmlEncoding(ByVal xmlDoc As XmlDocument, ByVal newEncoding As String) As XmlDocument

        If xmlDoc.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then

            CType(xmlDoc.FirstChild, XmlDeclaration).Encoding = newEncoding

        End If

        Return xmlDoc

    End Function

    ''' <summary>
    ''' Parses the whole file into doc and replaces any earlier document. Success returns True; an
    ''' unreadable file or malformed XML raises the exception from XmlDocument.Load, so False is
    ''' never returned.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        doc = New XmlDocument()
        doc.Load(file)
        Return True
    End Function

    ''' <summary>
    ''' After this, any import call fails until Open runs again.
    ''' </summary>
    Public Sub Close()
        doc = Nothing
    End Sub

    ''' <summary>
    ''' Converts each artikel element into an item, collects the items in document order and
    ''' advances the main form's progress bar by one per element.
    ''' </summary>
    Public Function ImportItems() As Collection

        Dim items As New Collection
        ' GetElementsByTagName matches at any depth, so artikel elements nested below other
        ' elements are imported as well.
        Dim selectedItems = doc.GetElementsByTagName("artikel")

        ' Value is only ever increased in the loop and never reset, so it must start low enough
        ' that Count further increments stay within Maximum; a ProgressBar throws once Value
        ' passes Maximum. The same holds for ImportOrders.
        frmMain.barLines.Maximum = selectedItems.Count

        For Each selectedItem As XmlElement In selectedItems
            frmMain.barLines.Value += 1
            Dim it = GetItem(selectedItem)
            If it IsNot Nothing Then
                items.Add(it)
            Else

                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next

        Return items

    End Function

    ''' <summary>
    ''' Maps one artikel element onto a new item. Prices and weight arrive with a dot as decimal
    ''' separator and are rewritten with a comma before the late-bound numeric conversions, which
    ''' use the current culture, so 12.50 is read as 12,50 where comma is the decimal separator.
    ''' ItemNo and Matchcode both take katalognr, while artikelnr and ean go to FF1 and FF2.
    ''' </summary>
    Private Function GetItem(ByVal node As XmlElement) As Object

        Dim item As New IPlugin.Item
        item.IsDiscount = False

        item.ItemNo = GetNodeValue(node, "katalognr")
        item.Matchcode = GetNodeValue(node, "katalognr")
        item.EAN = GetNodeValue(node, "ean")
        item.Einheit = GetNodeValue(node, "masseinheit")
        item.Tax = GetNodeValue(node, "mwst")
        ' Doubling single quotes turns O'Neil into O''Neil.
        item.Name = GetNodeValue(node, "artikeltext").ToString.Replace("'", "''")

        ' gewicht is divided by 1000 and rounded to four decimals: 1250 gives 1,25 and 75 gives
        ' 0,075. A value that fails to convert leaves Weight at 0, and that includes a missing
        ' element, which yields an empty string.
        Try
            item.Weight = Math.Round(GetNodeValue(node, "gewicht").ToString.Replace(".", ",") / 1000, 4)
        Catch ex As Exception
            item.Weight = 0
        End Try

        ' Prices are tried in this order. First comes the special price vkw, when it is positive
        ' and Now lies between vkw_start and vkw_ende inclusive. Next comes vk1 with its tier
        ' prices, when vk1 is positive, and last comes plain vk. Because of AndAlso the two dates
        ' are converted only when vkw is positive, and both must then be valid dates or CDate
        ' throws. Missing vkw, vk1, vk2, vk3 and vk4 default to 0, which skips their branch.
        If GetNodeValue(node, "vkw", , 0) > 0 AndAlso CDate(GetNodeValue(node, "vkw_start")) <= Now AndAlso CDate(GetNodeValue(node, "vkw_ende")) >= Now Then
            item.Einzelpreis = GetNodeValue(node, "vkw").ToString.Replace(".", ",")
        ElseIf GetNodeValue(node, "vk1", , 0).ToString.Replace(".", ",") > 0 Then

            item.Einzelpreis = GetNodeValue(node, "vk1").ToString.Replace(".", ",")

            ' Tiers 2 to 4 are filled together. With only vk2 present, tiers 3 and 4 repeat the
            ' vk2 price at one and two units above min_vk2, so min_vk2 = 10 gives quantities 10,
            ' 11 and 12 at the same price. The + 1 and + 2 convert the quantity string to a number
            ' before adding.
            If GetNodeValue(node, "vk2", , 0).ToString.Replace(".", ",") > 0 Then
                item.Staffelpreis_aktiv = True
                item.Staffelpreise.Preis2 = GetNodeValue(node, "vk2").ToString.Replace(".", ",")
                item.Staffelpreise.Menge2 = GetNodeValue(node, "min_vk2").ToString.Replace(".", ",")

                item.Staffelpreise.Preis3 = GetNodeValue(node, "vk2").ToString.Replace(".", ",")
                item.Staffelpreise.Menge3 = GetNodeValue(node, "min_vk2").ToString.Replace(".", ",") + 1

                item.Staffelpreise.Preis4 = GetNodeValue(node, "vk2").ToString.Replace(".", ",")
                item.Staffelpreise.Menge4 = GetNodeValue(node, "min_vk2").ToString.Replace(".", ",") + 2

                ' A positive vk3 overwrites tiers 3 and 4 with vk3 at min_vk3 and min_vk3 + 1. A
                ' positive vk4 then overwrites tier 4 alone, so each later tier replaces the
                ' filler copies left by the one before.
                If GetNodeValue(node, "vk3", , 0).ToString.Replace(".", ",") > 0 Then

                    item.Staffelpreise.Preis3 = GetNodeValue(node, "vk3").ToString.Replace(".", ",")
                    item.Staffelpreise.Menge3 = GetNodeValue(node, "min_vk3").ToString.Replace(".", ",")

                    item.Staffelpreise.Preis4 = GetNodeValue(node, "vk3").ToString.Replace(".", ",")
                    item.Staffelpreise.Menge4 = GetNodeValue(node, "min_vk3").ToString.Replace(".", ",") + 1

                    If GetNodeValue(node, "vk4", , 0).ToString.Replace(".", ",") > 0 Then

                        item.Staffelpreise.Preis4 = GetNodeValue(node, "vk4").ToString.Replace(".", ",")
                        item.Staffelpreise.Menge4 = GetNodeValue(node, "min_vk4").ToString.Replace(".", ",")

                    End If
                End If
            End If
        Else
            item.Einzelpreis = GetNodeValue(node, "vk").ToString.Replace(".", ",")
        End If

        item.FF1 = GetNodeValue(node, "artikelnr")
        item.FF2 = GetNodeValue(node, "ean")
        item.Warengruppe_kurz = "Ixbevel"

        ' Desc gets one line per field that is present, each ending in CRLF: pznnr, a
        ' Sprechstundenbedarf marker when sprechstdbedarf is 1, VE when verpackgroesse is
        ' positive, and katalogseite. With only pznnr 123 and katalogseite 45 present, the result
        ' is the two lines PZNNr: 123 and Katalogseite: 45. Appending with &= also works while
        ' Desc is still Nothing.
        If Not String.IsNullOrEmpty(GetNodeValue(node, "pznnr")) Then
            item.Desc = "PZNNr: " & GetNodeValue(node, "pznnr") & vbCrLf
        End If
        If GetNodeValue(node, "sprechstdbedarf", , 0) = 1 Then
            item.Desc &= "Sprechstundenbedarf" & vbCrLf
        End If
        If GetNodeValue(node, "verpackgroesse", , 0) > 0 Then
            item.Desc &= "VE = " & GetNodeValue(node, "verpackgroesse") & vbCrLf
        End If
        If Not String.IsNullOrEmpty(GetNodeValue(node, "katalogseite")) Then
            item.Desc &= "Katalogseite: " & GetNodeValue(node, "katalogseite") & vbCrLf
        End If

        ' Trim removes the trailing CRLF of the last line. The check skips items to which no field
        ' contributed.
        If Not String.IsNullOrEmpty(item.Desc) Then
            item.Desc = item.Desc.Trim
        End If

        ' Lets the form process pending window messages between articles, so the progress bar
        ' repaints during long imports.
        Application.DoEvents()

        Return item


    End Function

    ''' <summary>
    ''' Uses the same loop and progress-bar rule as ImportItems, applied to auftrag elements, and
    ''' logs one success message for each order that GetOrder returns.
    ''' </summary>
    Public Function ImportOrders() As Collection

        Dim orders As New Collection
        Dim selectedorders As XmlNodeList

        selectedorders = doc.GetElementsByTagName("auftrag")

        frmMain.barLines.Maximum = selectedorders.Count

        For Each selectedorder As XmlElement In selectedorders
            frmMain.barLines.Value += 1
            Dim Ord = GetOrder(selectedorder)

            If Ord IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                orders.Add(Ord)
            Else

                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next

        Return orders

    End Function

    ''' <summary>
    ''' Builds one order from an auftrag element in fixed steps: header values, then the billing
    ''' address with country and tax mapping, then the shipping address, then the positions. The
    ''' lieferanschrift and rechnungsanschrift lookups take the first such element at any depth and
    ''' give Nothing when none exists.
    ''' </summary>
    Private Function GetOrder(ByVal OrderNode As XmlElement) As Object

        Dim ord As New IPlugin.Order
        Dim AddEl As XmlElement
        AddEl = OrderNode.GetElementsByTagName("lieferanschrift").ItemOf(0)

        Dim RechEl As XmlElement
        RechEl = OrderNode.GetElementsByTagName("rechnungsanschrift").ItemOf(0)

        ord.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        Dim liefer As Object
        Dim rechn As Object
        Dim Items As XmlNodeList
        Dim orderItem As XmlElement

        RaiseEvent Message("Bestelldaten lesen", "", frmTransferImport.LogIcons.Info)

        ' erstesElement is set because positions can repeat kundenbestellnr, datum and bemerkung,
        ' and those written by WriteOrders do. GetElementsByTagName counts these repeats too, so
        ' without the flag an order with positions would be reported as a duplicate and get
        ' Nothing. With the flag, the direct child of auftrag is read.
        ord.ID = GetNodeValue(OrderNode, "kundenbestellnr", True)

        ord.OrderNumber = ord.ID
        ' GetNodeValue has already HTML-decoded the text once, and this second pass resolves
        ' double escaping: a remark stored as &amp;amp; ends up as &. Profiles whose SpecialCode
        ' contains 1013 get the remark as OrderInfoVor, and all others get it as OrderInfoNach.
        If selectedProfile.SpecialCode.Contains("1013") Then
            ord.OrderInfoVor = HttpUtility.HtmlDecode(GetNodeValue(OrderNode, "bemerkung", True))
        Else
            ord.OrderInfoNach = HttpUtility.HtmlDecode(GetNodeValue(OrderNode, "bemerkung", True))
        End If

        ' The string is converted to a date on assignment. A year before 1990 or more than 100
        ' years ahead, such as the year 1 of an uninitialised Date, counts as invalid: it is
        ' replaced by Now and logged as an error.
        ord.OrderDate = GetNodeValue(OrderNode, "datum", True)

        If ord.OrderDate.Year < 1990 Or ord.OrderDate.Year > Now.Year + 100 Then
            er = True
            ord.OrderDate = Now
            RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
        End If

        ord.OrderDeliveryDate = GetNodeValue(OrderNode, "lieferdatum")

        RaiseEvent Message("Adressdaten lesen", "", frmTransferImport.LogIcons.Info)

        ' Address handling runs only when a rechnungsanschrift element exists; without one, this
        ' block sets neither address nor Geozone.
        If RechEl IsNot Nothing Then

            rechn = GetAdress(RechEl)

            If rechn IsNot Nothing Then

                ord.BillingAddress = CType(rechn, IPlugin.Address)

                ' The VAT id is read from the auftrag element, not from the address. An empty or
                ' missing ustid marks the billing address as taxable, and any value marks it as
                ' not taxable. The country switch below can still clear the flag, and the end of
                ' GetOrder overwrites it with steuer_vorhanden.
                ord.BillingAddress.Umsatzsteuerident = GetNodeValue(OrderNode, "ustid")
                If ord.BillingAddress.Umsatzsteuerident = "" Then
                    ord.BillingAddress.SteuerbareUmsaetze = True
                Else
                    ord.BillingAddress.SteuerbareUmsaetze = False
                End If

                ' land_kz arrives as an ISO alpha-2 code and is matched case-insensitively because
                ' of ToUpper. Empty and DE count as domestic, and the listed EU codes get
                ' AuslandEGsteuerfrei; both keep the taxable flag from ustid. CH and every
                ' unlisted code get Ausland and become not taxable. Unlisted codes keep the code
                ' itself as Country.
                Select Case ord.BillingAddress.Country.ToUpper
                    Case ""
                        ord.BillingAddress.Country = "Deutschland"
                        ord.Geozone = IPlugin.GeoZoneType.Inland
                    Case "DE"
                        ord.BillingAddress.Country = "Deutschland"
                        ord.Geozone = IPlugin.GeoZoneType.Inland
                    Case "AT"
                        ord.BillingAddress.Country = "Österreich"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "CH"
                        ord.BillingAddress.Country = "Schweiz"
                        ord.Geozone = IPlugin.GeoZoneType.Ausland
                        ord.BillingAddress.SteuerbareUmsaetze = False
                    Case "NL"
                        ord.BillingAddress.Country = "Niederlande"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "PT"
                        ord.BillingAddress.Country = "Portugal"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "SK"
                        ord.BillingAddress.Country = "Slovakia (Slovak Republic)"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "SI"
                        ord.BillingAddress.Country = "Slovenia"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "ES"
                        ord.BillingAddress.Country = "Spain"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "SE"
                        ord.BillingAddress.Country = "Sweden"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "GB"
                        ord.BillingAddress.Country = "United Kingdom"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "PL"
                        ord.BillingAddress.Country = "Poland"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "CY"
                        ord.BillingAddress.Country = "Cyprus"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "CZ"
                        ord.BillingAddress.Country = "Czech Republic"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "DK"
                        ord.BillingAddress.Country = "Denmark"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "EE"
                        ord.BillingAddress.Country = "Estonia"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "GR"
                        ord.BillingAddress.Country = "Greece"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "HU"
                        ord.BillingAddress.Country = "Hungary"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "IT"
                        ord.BillingAddress.Country = "Italy"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "LV"
                        ord.BillingAddress.Country = "Latvia"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "LT"
                        ord.BillingAddress.Country = "Lithuania"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "LU"
                        ord.BillingAddress.Country = "Luxembourg"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "MT"
                        ord.BillingAddress.Country = "Malta"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "FR"
                        ord.BillingAddress.Country = "France"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "IE"
                        ord.BillingAddress.Country = "Ireland"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case "BE"
                        ord.BillingAddress.Country = "Belgium"
                        ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    Case Else
                        ord.Geozone = IPlugin.GeoZoneType.Ausland
                        ord.BillingAddress.SteuerbareUmsaetze = False
                End Select
            End If

            ' When there is no lieferanschrift, or the profile's SpecialCode contains 1046, the
            ' billing address result is reused as the shipping address, and Geozone stays as the
            ' billing country set it.
            If AddEl Is Nothing Or selectedProfile.SpecialCode.Contains("1046") Then

                ord.ShippingAddress = CType(rechn, IPlugin.Address)

            Else

                ' A separate delivery address gets the same country mapping. Because it runs after
                ' the billing switch, its Geozone replaces the billing one, so the delivery
                ' country decides the zone.
                liefer = GetAdress(AddEl)

                If liefer IsNot Nothing Then

                    ord.ShippingAddress = CType(liefer, IPlugin.Address)

                    Select Case ord.ShippingAddress.Country.ToUpper
                        Case ""
                            ord.ShippingAddress.Country = "Deutschland"
                            ord.Geozone = IPlugin.GeoZoneType.Inland
                        Case "DE"
                            ord.ShippingAddress.Country = "Deutschland"
                            ord.Geozone = IPlugin.GeoZoneType.Inland
                        Case "AT"
                            ord.ShippingAddress.Country = "Österreich"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CH"
                            ord.ShippingAddress.Country = "Schweiz"
                            ord.Geozone = IPlugin.GeoZoneType.Ausland
                            ord.ShippingAddress.SteuerbareUmsaetze = False

                        Case "NL"
                            ord.ShippingAddress.Country = "Niederlande"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "PT"
                            ord.ShippingAddress.Country = "Portugal"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SK"
                            ord.ShippingAddress.Country = "Slovakia (Slovak Republic)"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SI"
                            ord.ShippingAddress.Country = "Slovenia"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "ES"
                            ord.ShippingAddress.Country = "Spain"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "SE"
                            ord.ShippingAddress.Country = "Sweden"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "GB"
                            ord.ShippingAddress.Country = "United Kingdom"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "PL"
                            ord.ShippingAddress.Country = "Poland"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CY"
                            ord.ShippingAddress.Country = "Cyprus"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "CZ"
                            ord.ShippingAddress.Country = "Czech Republic"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "DK"
                            ord.ShippingAddress.Country = "Denmark"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "EE"
                            ord.ShippingAddress.Country = "Estonia"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "GR"
                            ord.ShippingAddress.Country = "Greece"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "HU"
                            ord.ShippingAddress.Country = "Hungary"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "IT"
                            ord.ShippingAddress.Country = "Italy"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LV"
                            ord.ShippingAddress.Country = "Latvia"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LT"
                            ord.ShippingAddress.Country = "Lithuania"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "LU"
                            ord.ShippingAddress.Country = "Luxembourg"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "MT"
                            ord.ShippingAddress.Country = "Malta"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "FR"
                            ord.ShippingAddress.Country = "France"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "IE"
                            ord.ShippingAddress.Country = "Ireland"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case "BE"
                            ord.ShippingAddress.Country = "Belgium"
                            ord.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        Case Else
                            ord.Geozone = IPlugin.GeoZoneType.Ausland
                            ord.ShippingAddress.SteuerbareUmsaetze = False
                    End Select

                End If
            End If
        End If

        RaiseEvent Message("Adressdaten gelesen", "", frmTransferImport.LogIcons.Success)

        RaiseEvent Message("Positionen lesen", "", frmTransferImport.LogIcons.Info)

        ' Positions are collected at any depth below auftrag and added in document order.
        ' GetElementsByTagName returns an empty list rather than Nothing, so an order without
        ' positions gets an empty Items collection.
        Items = OrderNode.GetElementsByTagName("position")

        If Items IsNot Nothing Then

            ord.Items = New Collection

            For Each orderItem In Items

                ' The billing address's taxable flag is read here, so a BillingAddress must have
                ' been set before this loop runs.
                Dim item = GetOrderItem(orderItem, ord.BillingAddress.SteuerbareUmsaetze)

                ord.Items.Add(CType(item, IPlugin.Item))

            Next

            RaiseEvent Message("Positionen gelesen", "", frmTransferImport.LogIcons.Success)

            RaiseEvent Message("Zusatzdaten lesen", "", frmTransferImport.LogIcons.Info)

        End If

        ord.BillingAddress.SteuerbareUmsaetze = steuer_vorhanden

        Return ord

    End Function

    ''' <summary>
    ''' Maps one position element onto an item. Here artikelnr feeds ItemNo and Matchcode and
    ''' katalognr feeds Name, which matches WriteOrders: it writes FK_Artikel.szUserdefined1 to
    ''' artikelnr and ArtikelNr to katalognr. The text fields are cut to 20, 35, 100 and 5000
    ''' characters, and GetNodeValue logs each cut.
    ''' </summary>
    Private Function GetOrderItem(ByVal itemNode As XmlElement, ByVal steuer As Boolean) As Object

        Dim item As New IPlugin.Item

        If itemNode Is Nothing Then
            Return Nothing
        End If

        ' Val reads up to the first character it cannot use and treats the dot as decimal point
        ' whatever the culture, so 2.5 gives 2.5, 2,5 gives 2 and an empty value gives 0.
        item.OrderQuantity = Val(GetNodeValue(itemNode, "auftragsmenge"))
        item.ItemNo = GetNodeValue(itemNode, "artikelnr", , , 20)
        item.Matchcode = GetNodeValue(itemNode, "artikelnr", , , 35)
        item.Name = GetNodeValue(itemNode, "katalognr", , , 100)
        item.Desc = GetNodeValue(itemNode, "artikeltext", , , 5000)
        ' vk is the price for preiseinheit units, so the unit price is their quotient: vk 25.00
        ' with preiseinheit 100 gives 0.25. A missing preiseinheit reads as 0, and the Double
        ' division then yields Infinity, or NaN when vk is 0 too.
        item.Einzelpreis = Val(GetNodeValue(itemNode, "vk")) / Val(GetNodeValue(itemNode, "preiseinheit"))
        If item.Tax > 0.0 Then
            steuer_vorhanden = True
        Else
            steuer_vorhanden = False
        End If

        item.EinzelpreisAusLexware = False

        Return item

    End Function

    ''' <summary>
    ''' Builds a shipping surcharge from REMARK elements, each picked by the value of its first
    ''' attribute: shipping_fee holds the amount, and delivery_method holds the title and the key.
    ''' It returns Nothing when there is no element or no shipping_fee remark, and also when the
    ''' title is empty and the amount is 0. The tax is copied as given. Title passes through
    ''' ConvertString and Key does not, so the two can differ for non-ASCII methods.
    ''' </summary>
    Private Function GetShipping(ByVal ShipEl As XmlElement, ByVal tax As Double) As Object

        If ShipEl Is Nothing Then
            Return Nothing
        End If

        If GetAttributeValue(ShipEl, "shipping_fee", "REMARK") Is Nothing Then
            Return Nothing
        End If

        Dim Perk As New IPlugin.Perk

        Perk.Amount = Val(GetAttributeValue(ShipEl, "shipping_fee", "REMARK"))
        Perk.Title = ConvertString(GetAttributeValue(ShipEl, "delivery_method", "REMARK"))
        Perk.Key = GetAttributeValue(ShipEl, "delivery_method", "REMARK")

        Perk.Tax = tax

        If String.IsNullOrEmpty(Perk.Title) And Perk.Amount = 0 Then Return Nothing

        Return Perk

    End Function

    ''' <summary>
    ''' Builds payment data in rising precedence: the profile's default type, then the payment-terms
    ''' code from the PAYMENT_TERM element whose first attribute is unece, then a CARD element, then
    ''' an ACCOUNT element. A CARD returns at once, so card data wins over bank data when both
    ''' exist.
    ''' </summary>
    Private Function GetPaymentMethod(ByVal PayEl As XmlElement) As Object

        If PayEl Is Nothing Then
            Return Nothing
        End If

        Dim pay As New IPlugin.PaymentMethod
        Dim node As XmlElement
        Dim Cardvalid As String

        node = CType(PayEl.GetElementsByTagName("PAYMENT").ItemOf(0), XmlElement)

        ' In the code switch below, codes 10 and 54 change the type to Ueberweisung and 56 changes
        ' it to Barzahlung. Every other code only sets MethodText. A missing or unknown code
        ' leaves MethodText unset and keeps the profile type.
        pay.MethodType = CType(selectedProfile.OrderGrundzahlart, IPlugin.PaymentMethodType)

        ' https://www.w3.org/2005/Incubator/model-based-ui/wiki/CodeTable_PaymentTerms
        Select Case CStr(GetAttributeValue(PayEl, "unece", "PAYMENT_TERM"))
            Case "1"
                pay.MethodText = "Basic"
            Case "2"
                pay.MethodText = "End of month"
            Case "3"
                pay.MethodText = "Fixed date"
            Case "4"
                pay.MethodText = "Deferred"
            Case "5"
                pay.MethodText = "Discount not applicable"
            Case "6"
                pay.MethodText = "Mixed"
            Case "7"
                pay.MethodText = "Extended"
            Case "8"
                pay.MethodText = "Basic discount offered"
            Case "9"
                pay.MethodText = "Proximo"
            Case "10"
                pay.MethodText = "Überweisung"
                pay.MethodType = IPlugin.PaymentMethodType.Ueberweisung
            Case "11"
                pay.MethodText = "Elective"
            Case "12"
                pay.MethodText = "10 days after end of month"
            Case "13"
                pay.MethodText = "Seller to advise buyer"
            Case "14"
                pay.MethodText = "Paid against statement"
            Case "15"
                pay.MethodText = "No charge"
            Case "16"
                pay.MethodText = "Not yet defined"
            Case "17"
                pay.MethodText = "Ultimo"""
            Case "18"
                pay.MethodText = "Previously agreed upon"
            Case "19"
                pay.MethodText = "United States funds"
            Case "20"
                pay.MethodText = "Penalty terms"
            Case "21"
                pay.MethodText = "Payment by instalment"
            Case "22"
                pay.MethodText = "Discount"
            Case "23"
                pay.MethodText = "Available by sight payment"
            Case "24"
                pay.MethodText = "Available by deferred payment"
            Case "25"
                pay.MethodText = "Available by acceptance"
            Case "26"
                pay.MethodText = "Available by negotiation with any bank"
            Case "27"
                pay.MethodText = "Available by negotiation with any bank in ..."
            Case "28"
                pay.MethodText = "Available by negotiation by named bank"
            Case "29"
                pay.MethodText = "Available by negotiation"
            Case "30"
                pay.MethodText = "Adjustment payment"
            Case "31"
                pay.MethodText = "Late payment"
            Case "32"
                pay.MethodText = "Advanced payment"
            Case "33"
                pay.MethodText = "Payment by instalments according to progress (as agreed)"
            Case "34"
                pay.MethodText = "Payment by instalments according to progress (to be agreed)"
            Case "35"
                pay.MethodText = "Nonstandard"
            Case "36"
                pay.MethodText = "Tenor payment terms"
            Case "37"
                pay.MethodText = "Complete payment"
            Case "38"
                pay.MethodText = "Payment terms defined in consolidated invoice"
            Case "39"
                pay.MethodText = "Payment upon completion"
            Case "40"
                pay.MethodText = "Partial advance"
            Case "41"
                pay.MethodText = "Consignment"
            Case "42"
                pay.MethodText = "Inter-company account"
            Case "43"
                pay.MethodText = "Sell by note"
            Case "44"
                pay.MethodText = "Supplier floor plan"
            Case "45"
                pay.MethodText = "Contract basis"
            Case "46"
                pay.MethodText = "Credit controlled"
            Case "47"
                pay.MethodText = "Dating given"
            Case "48"
                pay.MethodText = "Trade acceptance"
            Case "49"
                pay.MethodText = "Cost plus"
            Case "50"
                pay.MethodText = "Letter of credit"
            Case "51"
                pay.MethodText = "Lease agreement"""
            Case "52"
                pay.MethodText = "Cash On Delivery (COD)"
            Case "53"
                pay.MethodText = "Cash by state law"
            Case "54"
                pay.MethodText = "Bank transfer"
                pay.MethodType = IPlugin.PaymentMethodType.Ueberweisung
            Case "55"
                pay.MethodText = "Cash on arrival"
            Case "56"
                pay.MethodText = "Barzahlung"
                pay.MethodType = IPlugin.PaymentMethodType.Barzahlung
            Case "57"
                pay.MethodText = "Cash discount terms apply"
            Case "58"
                pay.MethodText = "Cash with order"
            Case "59"
                pay.MethodText = "Cash per vendor request"
            Case "60"
                pay.MethodText = "Irrevocable letter of credit"
            Case "61"
                pay.MethodText = "Documents against acceptance"
            Case "62"
                pay.MethodText = "Charge card"
            Case "63"
                pay.MethodText = "Documents against payment"
            Case "64"
                pay.MethodText = "Usance bill"
            Case "65"
                pay.MethodText = "Letter of credit at sight"
            Case "66"
                pay.MethodText = "Secured account"
            Case "67"
                pay.MethodText = "Basic commission terms"
            Case "68"
                pay.MethodText = "Deposit required"
            Case "69"
                pay.MethodText = "Discount with prompt pay"
            Case "70"
                pay.MethodText = "Discount with advance payment"
            Case "71"
                pay.MethodText = "Certified cheque"
            Case "72"
                pay.MethodText = "Cash against documents"
            Case "73"
                pay.MethodText = "Bill of exchange"
            Case "74"
                pay.MethodText = "Progressive discount"
            Case "75"
                pay.MethodText = "Lump sum"
            Case "76"
                pay.MethodText = "Fixed fee"
            Case "ZZZ"
                pay.MethodText = "Mutually defined"
        End Select

        ' A CARD element switches the type to Kreditkarte. CARD_TYPE is matched case-insensitively
        ' against six brands; other or missing values leave CreditCard unset.
        node = CType(PayEl.GetElementsByTagName("CARD").ItemOf(0), XmlElement)
        If node IsNot Nothing Then

            pay.MethodType = IPlugin.PaymentMethodType.Kreditkarte

            Select Case GetNodeValue(node, "CARD_TYPE", False).ToString.ToUpper
                Case "AMEX"
                    pay.CreditCard = IPlugin.CreditCardType.AmericanExpress
                Case "VISA"
                    pay.CreditCard = IPlugin.CreditCardType.Visa
                Case "MC"
                    pay.CreditCard = IPlugin.CreditCardType.MasterCard
                Case "DISCOVER"
                    pay.CreditCard = IPlugin.CreditCardType.Dixcover
                Case "DINERS"
                    pay.CreditCard = IPlugin.CreditCardType.DinersClub
                Case "JCB"
                    pay.CreditCard = IPlugin.CreditCardType.JCB
            End Select

            pay.CreditCardNo = GetNodeValue(node, "CARD_NUM", False)
            pay.CreditCardOwner = GetNodeValue(node, "CARD_HOLDER_NAME", False)

            ' An expiry of exactly six characters in yyyyMM form is rewritten as yyyy-MM and
            ' converted on assignment; any other length falls back to Now.
            Cardvalid = GetNodeValue(node, "CARD_EXPIRATION_DATE", False)
            If Cardvalid.Length = 6 Then
                pay.CreditValidDate = Cardvalid.Substring(0, 4) & "-" & Cardvalid.Substring(4, 2)
            Else
                pay.CreditValidDate = Now
            End If

            pay.MethodText = "Kreditkarte"

            Return pay

        End If

        ' Without a card, an ACCOUNT element turns the payment into a direct debit, with the bank
        ' fields copied as read. Without either element, pay is returned with the type and text
        ' from the terms code.
        node = CType(PayEl.GetElementsByTagName("ACCOUNT").ItemOf(0), XmlElement)
        If node IsNot Nothing Then

            pay.MethodType = IPlugin.PaymentMethodType.Lastschrift

            pay.MethodText = "Lastschrift"

            pay.BankAccount = GetNodeValue(node, "BANK_ACCOUNT", False)
            pay.BankCode = GetNodeValue(node, "BANK_CODE", False)

            pay.BankName = GetNodeValue(node, "BANK_NAME", False)
            pay.BankOwner = GetNodeValue(node, "HOLDER", False)

            Return pay

        End If

        Return pay

    End Function

    ''' <summary>
    ''' Builds a payment surcharge from the REMARK element whose first attribute is
    ''' additional_costs. The amount is treated as gross and the profile's standard tax is removed:
    ''' 11.90 with Standardsteuer 19 gives 11.90 / 1.19 = 10.00. A missing remark gives Amount 0.
    ''' Title and Key come from the PAYMENT_TERM element marked other inside PAYMENT. Both fall back
    ''' to Zahlungszuschlag when that element is absent, including when there is no PAYMENT element
    ''' at all.
    ''' </summary>
    Private Function GetPayment(ByVal PayEl As XmlElement) As Object

        If PayEl Is Nothing Then
            Return Nothing
        End If

        Dim Perk As New IPlugin.Perk
        Perk.Amount = Val(GetAttributeValue(PayEl, "additional_costs", "REMARK")) / ((100 + selectedProfile.Standardsteuer) / 100)

        Dim node As XmlElement
        node = CType(PayEl.GetElementsByTagName("PAYMENT").ItemOf(0), XmlElement)
        Perk.Title = GetAttributeValue(node, "other", "PAYMENT_TERM")
        If Perk.Title Is Nothing Then Perk.Title = "Zahlungszuschlag"

        Perk.Key = GetAttributeValue(node, "other", "PAYMENT_TERM")
        If Perk.Key Is Nothing Then Perk.Key = "Zahlungszuschlag"

        Perk.Tax = selectedProfile.Standardsteuer

        Return Perk

    End Function

    ''' <summary>
    ''' Turns a discount element into one voucher item with quantity 1. OrderPrice and Einzelpreis
    ''' both hold TotalPrice as read by Val, so the sign stays as it is in the file. Desc carries
    ''' the Id.
    ''' </summary>
    Private Function GetDiscount(ByVal DiscEl As XmlElement) As Object

        If DiscEl Is Nothing Then
            Return Nothing
        End If

        Dim item As New IPlugin.Item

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

    ''' <summary>
    ''' Copies the address fields one to one, and name2 fills both FirstName and LastName. A name2
    ''' that WriteOrders wrote as first name, space and last name therefore appears in full in both
    ''' fields. land_kz stays a raw code here and is mapped to a country name by GetOrder.
    ''' </summary>
    Private Function GetAdress(ByVal adrEl As XmlElement) As Object

        Dim Adr As New IPlugin.Address

        Adr.Title = GetNodeValue(adrEl, "anrede")
        Adr.Company = GetNodeValue(adrEl, "name1")
        Adr.FirstName = GetNodeValue(adrEl, "name2")
        Adr.LastName = GetNodeValue(adrEl, "name2")
        Adr.MiddleName = GetNodeValue(adrEl, "name3")
        Adr.Street = GetNodeValue(adrEl, "strasse")
        Adr.PostCode = GetNodeValue(adrEl, "plz")
        Adr.City = GetNodeValue(adrEl, "ort")
        Adr.Country = GetNodeValue(adrEl, "land_kz")

        Return Adr

    End Function

    ''' <summary>
    ''' Joins every TagName element below orderNode into lines made of the first attribute value, a
    ''' colon and the text, each ending in CRLF: REMARK type=a with text x and REMARK type=b with
    ''' text y give a: x and b: y. An element without attributes lands in the Catch, which appends
    ''' the GetNodeValue result for the tag instead; that adds nothing when there are several
    ''' matches. A Nothing orderNode gives an empty string.
    ''' </summary>
    Private Function GetAttributesAndValues(ByVal orderNode As XmlElement, ByVal TagName As String) As Object

        Dim text As Object = ""
        If orderNode Is Nothing Then
            Return ""
        End If

        For i As Integer = 0 To orderNode.GetElementsByTagName(TagName).Count - 1

            Try
                text = text & orderNode.GetElementsByTagName(TagName).Item(i).Attributes(0).Value + ": " + orderNode.GetElementsByTagName(TagName).Item(i).InnerText + vbCrLf
            Catch
                text = text & GetNodeValue(orderNode, TagName)
            End Try
        Next

        Return text

    End Function

    ''' <summary>
    ''' Returns the text of the first TagName element, at any depth, whose first attribute has the
    ''' given value, whatever that attribute is called, and passes the text through decode. It
    ''' returns Nothing when no element matches or when orderNode is Nothing. An element without
    ''' attributes makes the attribute access throw, and the scan ends with the GetNodeValue result
    ''' for the tag, which is Nothing when there is more than one match.
    ''' </summary>
    Private Function GetAttributeValue(ByVal orderNode As XmlElement, ByVal Attribute As String, ByVal TagName As String) As Object

        If orderNode Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To orderNode.GetElementsByTagName(TagName).Count - 1

            Try
                If orderNode.GetElementsByTagName(TagName).Item(i).Attributes(0).Value = Attribute Then
                    Return decode(orderNode.GetElementsByTagName(TagName).Item(i).InnerText)
                End If

            Catch
                Return GetNodeValue(orderNode, TagName)
            End Try

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Counts matching elements at any depth and reads the value from the first direct child of
    ''' that name, or from the first match at any depth when there is no such child. Zero matches
    ''' return defaultreturn, which is an empty
    ''' string unless a caller passes something else. One match returns its HTML-decoded InnerXml.
    ''' Child markup therefore stays in the text, and entities are resolved: "Müller &amp;amp; Sohn"
    ''' gives "Müller &amp; Sohn".
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As XmlElement, ByVal name As String, Optional ByVal erstesElement As Boolean = False, Optional ByVal defaultreturn As Object = "", Optional ByVal maxlength As Integer = -1) As Object
        Dim result As String

        ' Do we have one or several nodes that match the node name?
        Select Case orderNode.GetElementsByTagName(name).Count

            Case 0
                Return defaultreturn
            Case 1 ' only one. retrieve this one

                result = HttpUtility.HtmlDecode(If(orderNode(name), orderNode.GetElementsByTagName(name).ItemOf(0)).InnerXml)
                ' Length is measured before Trim, and the truncation path returns untrimmed text.
                ' With maxlength 20, a 25-character value is logged and cut to its first 20
                ' characters, leading spaces included. Shorter values come back trimmed.
                If maxlength = -1 Then
                    Return Trim(result)
                ElseIf result.Length > maxlength Then
                    RaiseEvent Message(result & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                    Return result.Substring(0, maxlength)
                Else
                    Return Trim(result)
                End If

            ' Duplicates are accepted only when erstesElement is set, and then the first direct
            ' child wins, or the first match at any depth when no direct child exists. Otherwise
            ' an error is logged and Nothing comes back, so a caller that
            ' calls ToString on the result throws.
            Case Else ' several nodes.
                If erstesElement Then
                    result = HttpUtility.HtmlDecode(If(orderNode(name), orderNode.GetElementsByTagName(name).ItemOf(0)).InnerXml)
                    If maxlength = -1 Then
                        Return Trim(result)
                    ElseIf result.Length > maxlength Then
                        RaiseEvent Message(result & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return result.Substring(0, maxlength)
                    Else
                        Return Trim(result)
                    End If
                Else
                    er = True
                    RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                    Return Nothing
                End If

        End Select

    End Function


    ''' <summary>
    ''' Replaces every occurrence of one fixed two-character sequence with ü and leaves all other
    ''' text as it is; a Nothing argument throws.
    ''' </summary>
    Private Function ConvertString(ByVal str As String) As String
        Return str.Replace("Ã¼", "ü")

    End Function

    ''' <summary>
    ''' Sends text through two encodings: the characters become ISO-8859-1 bytes, those bytes are
    ''' re-encoded as UTF-8, and the result is read back with Encoding.Default. ASCII text comes
    ''' back unchanged. Other characters come back as sequences whose form depends on the default
    ''' code page of the runtime and system.
    ''' </summary>
    Private Function decode(ByVal txt As String) As String

        Dim utf8Bytes As Byte()
        Dim latin1Bytes As Byte()

        latin1Bytes = System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(txt)
        utf8Bytes = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding("ISO-8859-1"), _
                    System.Text.Encoding.UTF8, latin1Bytes)

        Return System.Text.Encoding.Default.GetString(utf8Bytes)

    End Function

    ''' <summary>
    ''' Prepares a value for a quoted SQL literal. Nothing and DBNull become an empty string, and
    ''' anything else becomes text with single quotes doubled, so O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds one auftrag for each row of orders, resolves delivery address, billing address and
    ''' positions through database queries, and serializes the batch to file. An unresolved
    ''' customer, delivery address or billing customer returns False before the serializer runs, and
    ''' so does any exception while building. GetIsoCode failures are only logged.
    ''' </summary>
    Public Function WriteOrders(ByVal orders As DataTable, ByVal file As String) As Boolean

        Dim stap As New stapel

        Try
            ' One slot per row. With no rows the upper bound is -1, which VB accepts as an empty
            ' array.
            ReDim stap.auftrag((orders.Rows.Count - 1))
            For i As Integer = 0 To orders.Rows.Count - 1
                ' kunde and rechnungskunde are fixed to 083. modus is H when the customer number
                ' in szUserdefined1 is that same 083 and E otherwise.
                stap.auftrag(i).kunde = "083"

                If orders.Rows(i).Item("szUserdefined1") = "083" Then
                    stap.auftrag(i).modus = "H"
                Else
                    stap.auftrag(i).modus = "E"
                End If
                stap.auftrag(i).referenznr = orders.Rows(i).Item("SheetNr")
                stap.auftrag(i).lieferbedingungen = ""
                stap.auftrag(i).kundenbestellnr = orders.Rows(i).Item("AuftragsNr")
                stap.auftrag(i).lieferkunde = orders.Rows(i).Item("szUserdefined1")
                stap.auftrag(i).rechnungskunde = "083"
                stap.auftrag(i).ustid = orders.Rows(i).Item("Kontierung_EG_ID_Nr")

                ' szUserdefined1 must match a KundenNr in FK_Kunde. Otherwise the order is logged
                ' as unresolvable and the whole batch returns False.
                Dim adrRow As DataRow

                '/**** Lieferanschrift ****/

                If Lc.CheckExistance("SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & SqlValue(orders.Rows(i).Item("szUserdefined1")) & "'") Then
                    ' The first choice for the delivery address is an FK_Anschrift row of that
                    ' customer whose LieferantenNr_beim_Kunden equals the order's LieferantenNr.
                    ' The count of all the customer's FK_Anschrift rows is kept for the fallback
                    ' below.
                    adrRow = Lc.GetRow("SELECT * FROM FK_Anschrift WHERE lKundeID = (SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & SqlValue(orders.Rows(i).Item("szUserdefined1")) & "') AND LieferantenNr_beim_Kunden = '" & SqlValue(orders.Rows(i).Item("LieferantenNr")) & "'")
                    Dim Anzahl_Lieferadressen As Integer = CInt(Lc.GetValue("SELECT COUNT(*) FROM FK_Anschrift WHERE lKundeID = (SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & SqlValue(orders.Rows(i).Item("szUserdefined1")) & "')"))

                    ' With no matching FK_Anschrift row, the customer row is used instead. Its
                    ' main Anschrift_* address applies when RA_LieferantenNr_beim_Kunden matches,
                    ' or when the customer has neither delivery city nor delivery street. Its
                    ' Liefer_* address applies when LieferantenNr_beim_Kunden matches or when no
                    ' FK_Anschrift rows exist. Otherwise the batch is rejected. Or evaluates both
                    ' sides of each test.
                    If adrRow Is Nothing Then

                        adrRow = Lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & SqlValue(orders.Rows(i).Item("szUserdefined1")) & "'")

                        If (adrRow("RA_LieferantenNr_beim_Kunden") = orders.Rows(i).Item("LieferantenNr") Or
                            String.IsNullOrEmpty(adrRow("Liefer_Ort") & adrRow("Liefer_Strasse"))) Then

                            stap.auftrag(i).lieferanschrift.anrede = adrRow("Anschrift_Anrede")
                            Try
                                ' A country that GetIsoCode cannot map is only logged and leaves
                                ' land_kz unset; the order is still exported.
                                stap.auftrag(i).lieferanschrift.land_kz = GetIsoCode(adrRow("Anschrift_Land"), isocode.ISO_3166_ALPHA_2)
                            Catch ex As Exception
                                RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                            End Try
                            stap.auftrag(i).lieferanschrift.name1 = adrRow("Anschrift_Firma")
                            ' name2 joins first and last name with a space, and strasse joins
                            ' street and house number the same way, so an empty part leaves a
                            ' leading or trailing space.
                            stap.auftrag(i).lieferanschrift.name2 = adrRow("Anschrift_Vorname") & " " & adrRow("Anschrift_Name")
                            stap.auftrag(i).lieferanschrift.name3 = adrRow("Anschrift_Zusatz")
                            stap.auftrag(i).lieferanschrift.ort = adrRow("Anschrift_Ort")
                            stap.auftrag(i).lieferanschrift.plz = adrRow("Anschrift_Plz")
                            stap.auftrag(i).lieferanschrift.strasse = adrRow("Anschrift_Strasse") & " " & adrRow("Anschrift_HausNr")

                        ElseIf (adrRow("LieferantenNr_beim_Kunden") = orders.Rows(i).Item("LieferantenNr") Or
                            Anzahl_Lieferadressen = 0) Then

                            stap.auftrag(i).lieferanschrift.anrede = adrRow("Liefer_Anrede")
                            Try
                                stap.auftrag(i).lieferanschrift.land_kz = GetIsoCode(adrRow("Liefer_Land"), isocode.ISO_3166_ALPHA_2)
                            Catch ex As Exception
                                RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                            End Try
                            stap.auftrag(i).lieferanschrift.name1 = adrRow("Liefer_Firma")
                            stap.auftrag(i).lieferanschrift.name2 = adrRow("Liefer_Vorname") & " " & adrRow("Liefer_Name")
                            stap.auftrag(i).lieferanschrift.name3 = adrRow("Liefer_Zusatz")
                            stap.auftrag(i).lieferanschrift.ort = adrRow("Liefer_Ort")
                            stap.auftrag(i).lieferanschrift.plz = adrRow("Liefer_Plz")
                            stap.auftrag(i).lieferanschrift.strasse = adrRow("Liefer_Strasse") & " " & adrRow("Liefer_HausNr")
                        Else
                            RaiseEvent Message("Fehler beim Bestimmen der Lieferadresse in Auftrag " & orders.Rows(i).Item("AuftragsNr") & " Lieferantennummer beim Kd wurde nicht gefunden", "", frmTransferImport.LogIcons.Error)
                            er = True
                            Return False
                        End If
                    Else
                        ' A matching FK_Anschrift row supplies its own Anschrift_* columns.
                        stap.auftrag(i).lieferanschrift.anrede = adrRow("Anschrift_Anrede")
                        Try
                            stap.auftrag(i).lieferanschrift.land_kz = GetIsoCode(adrRow("Anschrift_Land"), isocode.ISO_3166_ALPHA_2)
                        Catch ex As Exception
                            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                        End Try
                        stap.auftrag(i).lieferanschrift.name1 = adrRow("Anschrift_Firma")
                        stap.auftrag(i).lieferanschrift.name2 = adrRow("Anschrift_Vorname") & " " & adrRow("Anschrift_Name")
                        stap.auftrag(i).lieferanschrift.name3 = adrRow("Anschrift_Zusatz")
                        stap.auftrag(i).lieferanschrift.ort = adrRow("Anschrift_Ort")
                        stap.auftrag(i).lieferanschrift.plz = adrRow("Anschrift_Plz")
                        stap.auftrag(i).lieferanschrift.strasse = adrRow("Anschrift_Strasse") & " " & adrRow("Anschrift_HausNr")
                    End If

                    '/**** Rechnungsanschrift ****/
                    adrRow = Lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '083'")
                    ' The billing address is taken from customer 083 for every order; if that row
                    ' is missing, the whole batch is rejected.
                    If adrRow IsNot Nothing Then
                        stap.auftrag(i).rechnungsanschrift.anrede = adrRow("Anschrift_Anrede")
                        Try
                            stap.auftrag(i).rechnungsanschrift.land_kz = GetIsoCode(adrRow("Anschrift_Land"), isocode.ISO_3166_ALPHA_2)
                        Catch ex As Exception
                            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                        End Try
                        stap.auftrag(i).rechnungsanschrift.name1 = adrRow("Anschrift_Firma")
                        stap.auftrag(i).rechnungsanschrift.name2 = adrRow("Anschrift_Vorname") & " " & adrRow("Anschrift_Name")
                        stap.auftrag(i).rechnungsanschrift.name3 = adrRow("Anschrift_Zusatz")
                        stap.auftrag(i).rechnungsanschrift.ort = adrRow("Anschrift_Ort")
                        stap.auftrag(i).rechnungsanschrift.plz = adrRow("Anschrift_Plz")
                        stap.auftrag(i).rechnungsanschrift.strasse = adrRow("Anschrift_Strasse") & " " & adrRow("Anschrift_HausNr")
                    Else
                        RaiseEvent Message("Kunde 083 für die Rechnungsanschrift wurde nicht gefunden", "", frmTransferImport.LogIcons.Error)
                        er = True
                        Return False
                    End If
                Else
                    RaiseEvent Message("Fehler beim Bestimmen des Kunden mit der Kundennummer '" & orders.Rows(i).Item("szUserdefined1") & "' aus Freifeld 1 in Auftrag " & orders.Rows(i).Item("AuftragsNr"), "", frmTransferImport.LogIcons.Error)
                    er = True
                    Return False
                End If

                ' spediteur_kz comes from the order's footer text Texte_Fusstext, and datum and
                ' lieferdatum come from Datum_erfassung and tsLieferTermin.
                stap.auftrag(i).spediteur_kz = orders.Rows(i).Item("Texte_Fusstext")

                stap.auftrag(i).datum = orders.Rows(i).Item("Datum_erfassung")
                stap.auftrag(i).lieferdatum = orders.Rows(i).Item("tsLieferTermin")

                '/*************************** Positionen *************************/
                Dim items As DataTable
                ' Only positions with PosTyp 0 for this AuftragsNr and AuftragsKennung are
                ' exported. An order without such positions gets an empty position array through
                ' the same -1 bound as above.
                items = Lc.GetTable("SELECT * FROM FK_AuftragPos WHERE PosTyp = 0 AND AuftragsNr = '" & SqlValue(orders.Rows(i).Item("AuftragsNr")) & "' AND AuftragsKennung = '" & SqlValue(orders.Rows(i).Item("AuftragsKennung")) & "'")

                ReDim stap.auftrag(i).positionen.position(items.Rows.Count - 1)

                ' Each position repeats kunde, kundenbestellnr, datum and the order's head text as
                ' bemerkung, which is why GetOrder reads those names with erstesElement set. posnr
                ' counts from 1 in query order, and ve and preiseinheit are fixed at 1. artikelnr
                ' is looked up as FK_Artikel.szUserdefined1 for the position's ArtikelNr, and
                ' katalognr keeps ArtikelNr itself.
                For j As Integer = 0 To items.Rows.Count - 1
                    'Positionen einlesen
                    stap.auftrag(i).positionen.position(j).kunde = "083"
                    stap.auftrag(i).positionen.position(j).kundenbestellnr = orders.Rows(i).Item("AuftragsNr")
                    stap.auftrag(i).positionen.position(j).referenznr = items.Rows(j).Item("LNr")
                    stap.auftrag(i).positionen.position(j).posnr = j + 1
                    stap.auftrag(i).positionen.position(j).artikelnr = Lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & SqlValue(items.Rows(j).Item("ArtikelNr")) & "'")
                    stap.auftrag(i).positionen.position(j).katalognr = items.Rows(j).Item("ArtikelNr")
                    stap.auftrag(i).positionen.position(j).artikeltext = items.Rows(j).Item("Artikel_Bezeichnung")
                    stap.auftrag(i).positionen.position(j).auftragsmenge = items.Rows(j).Item("Artikel_Menge")
                    stap.auftrag(i).positionen.position(j).bemerkung = orders.Rows(i).Item("Texte_Kopftext")

                    stap.auftrag(i).positionen.position(j).ve = 1.0
                    stap.auftrag(i).positionen.position(j).preiseinheit = 1.0
                    stap.auftrag(i).positionen.position(j).datum = orders.Rows(i).Item("Datum_erfassung")
                Next

            Next
        Catch ex As Exception
            ' Any exception while building, such as a missing column or a failed conversion, is
            ' logged and stops the batch before anything is serialized.
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
            Return False
        End Try


        Try
            ' The filled stapel is handed to Serializer.SerializeProfile together with its type,
            ' the target file and UTF-8; a failure there is logged and reported as False.
            Serializer.SerializeProfile(stap, file, GetType(stapel), "", "", "", System.Text.Encoding.UTF8)
        Catch ex As Exception
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
            Return False
        End Try
        Return True

    End Function

End Class
