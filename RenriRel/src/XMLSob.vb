' Reads purchase orders from an XML file into IPlugin order records for import. Open loads the
' document into the shared doc field, and ImportOrders walks every Order element and hands each
' one to GetOrder. GetOrder pulls header values, dates, addresses, delivery-note lines and line
' items through the GetNodeValue, GetAttributeValue and GetAttributeNode helpers. Progress goes to
' frmMain.barLines and status text goes out through the Message event, while failed reads set the
' shared er flag instead of throwing. Open must run before ImportOrders, and Close drops the
' document.
Imports RenriRel.Main
Imports System.IO
Imports RenriRel.frmTransferImport
Imports RenriRel.IPlugin
Imports System.Xml
Imports System.Text
Imports System.Web.HttpUtility

Public Class XMLSob

    ''' <summary>
    ''' Used by every method; Open sets it and Close clears it, so ImportOrders needs a prior Open.
    ''' </summary>
    Dim doc As XmlDocument
    ''' <summary>
    ''' Raised for each order read or rejected and for lookup problems; every call here passes an
    ''' empty second argument.
    ''' </summary>
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As LogIcons)

    ''' <summary>
    ''' Load exceptions, such as a missing file or malformed XML, reach the caller, so True comes
    ''' back only once the document has loaded.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        doc = New XmlDocument
        doc.Load(file)
        Return True
    End Function

    Public Sub Close()
        doc = Nothing
    End Sub

    Public Function ImportOrders() As Collection
        Dim Orders As New Collection
        ' GetElementsByTagName searches the whole document, so Order elements at any depth are
        ' collected in document order.
        Dim OrderNodes As XmlNodeList = doc.GetElementsByTagName("Order")
        ' The bar's maximum is the order count, and its value rises by one per order whether or
        ' not the order is read.
        frmMain.barLines.Maximum = OrderNodes.Count
        For Each OrderNode As XmlElement In OrderNodes
            frmMain.barLines.Value += 1
            Dim d
            d = GetOrder(OrderNode)
            ' GetOrder returns Nothing when a date fails to parse; that order is left out of the
            ' result and er is set, while the remaining orders are still read.
            If Not d Is Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", LogIcons.Success)
                Orders.Add(d)
            Else
                Main.er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", LogIcons.Info)
            End If
        Next


        Return Orders
    End Function

    Private Function GetOrder(ByVal OrderNode As XmlElement)
        Dim order As IPlugin.Order
        Dim OrderItem As IPlugin.Item
        ' Only the first Header element inside the order is read.
        Dim header As XmlElement = OrderNode.GetElementsByTagName("Header")(0)
        Dim OrderItems As XmlNodeList = OrderNode.GetElementsByTagName("LineItem")

        order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        ' GetAttributeValue picks the DocumentNumber element whose first attribute has the value
        ' PurchaseOrder; ID and OrderNumber get the same number.
        order.ID = GetAttributeValue(header, "PurchaseOrder", "DocumentNumber")
        order.OrderNumber = GetAttributeValue(header, "PurchaseOrder", "DocumentNumber")

        order.Bearbeiter = GetNodeValue(header.GetElementsByTagName("DocumentReference")(0), "DocumentProcessor")

        order.OrderLieferart = GetNodeValue(header, "ShippingTerms")

        ' An order whose date is missing or not exactly eight digits in yyyyMMdd form is not
        ' read: ImportOrders reports it and sets er, so the file is not imported.
        If Not DateTime.TryParseExact(GetAttributeValue(header, "PurchaseOrder", "DateStamp"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, order.OrderDate) Then Return Nothing

        ' The profile flag is set before the delivery date is parsed, so it stays True even when
        ' this order is then rejected.
        selectedProfile.OrderDeliveryDateChk = True
        If Not DateTime.TryParseExact(GetAttributeValue(header, "Delivery", "DateStamp"), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, order.OrderDeliveryDate) Then Return Nothing

        ' The PartnerDescription marked DeliveryParty is passed whole to GetAdress; if none is
        ' found, every address field gets its empty default.
        Dim deliveryParty As XmlElement = GetAttributeNode(header, "DeliveryParty", "PartnerDescription")
        order.ShippingAddress = GetAdress(deliveryParty)

        Dim Services As XmlElement = OrderNode.GetElementsByTagName("Services")(0)
        Dim Distributions As XmlElement = OrderNode.GetElementsByTagName("Distribution")(0)
        Dim DeliveryNotes As XmlElement = OrderNode.GetElementsByTagName("DeliveryNoteData")(0)

        ' The Information lines are not taken in sequence: Line4 and Line5 fill OrderInfo3 and
        ' OrderInfo4, and Line3 fills OrderInfo5.
        order.OrderInfo = GetAttributeValue(DeliveryNotes, "Line1", "Information")
        order.OrderInfo2 = GetAttributeValue(DeliveryNotes, "Line2", "Information")
        order.OrderInfo3 = GetAttributeValue(DeliveryNotes, "Line4", "Information")
        order.OrderInfo4 = GetAttributeValue(DeliveryNotes, "Line5", "Information")
        order.OrderInfo5 = GetAttributeValue(DeliveryNotes, "Line3", "Information")
        order.OrderInfo6 = GetAttributeValue(DeliveryNotes, "Line6", "Information")

        order.OrderInfoVor = GetAttributeValue(Distributions, "Delivery", "Comments")
        Dim Rech As XmlElement = GetAttributeNode(header, "Buyer", "PartnerDescription")
        ' The customer number is the Distributor PartnerNumber inside the Buyer
        ' PartnerDescription; a missing Buyer block gives Nothing.
        order.CustomerID = GetAttributeValue(Rech, "Distributor", "PartnerNumber")

        order.Items = New Collection
        ' LineItem elements are found at any depth under the order, and each becomes one Item in
        ' document order.
        For Each OrderItemNode As XmlElement In OrderItems
            OrderItem = GetOrderItem(OrderItemNode)
            order.Items.Add(OrderItem)
        Next


        Return order
    End Function

    ''' <summary>
    ''' Missing text gives an empty string, except for BankCode and MethodType, which default to 0,
    ''' and Einzugsermaechtigung, which defaults to False.
    ''' </summary>
    Private Function GetPayment(ByVal pm As XmlElement) As PaymentMethod

        Dim bankdata As New PaymentMethod
        bankdata.BankAccount = GetNodeValue(pm, "KtoNr")
        bankdata.BankCode = GetNodeValue(pm, "BLZ", 0)
        bankdata.BankName = GetNodeValue(pm, "Bankname")
        bankdata.BankOwner = GetNodeValue(pm, "Inhaber")
        bankdata.BankIBAN = GetNodeValue(pm, "IBAN")
        bankdata.BankBIC = GetNodeValue(pm, "BIC")
        bankdata.MethodType = GetNodeValue(pm, "Zahlunsart", 0)
        bankdata.Einzugsermaechtigung = GetNodeValue(pm, "Bankeinzug", False)

        Return bankdata
    End Function

    ''' <summary>
    ''' Title and Key both come from Nebenleistungen_Text with the prefix "zzgl. " removed. The tax
    ''' comes from the first Steuersatz whose SteuernAusgabeNBL text contains both Nebenleistungen
    ''' and a percent sign.
    ''' </summary>
    Private Function GetNL(ByVal nl As XmlElement, ByVal Steuer As XmlElement)
        Dim itm As New Perk
        itm.Title = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        itm.Key = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        itm.Amount = GetNodeValue(nl, "Nebenleistungen_Betrag")
        If Not Steuer Is Nothing Then
            Dim s As String
            Dim Steuersatzarten As XmlNodeList = Steuer.GetElementsByTagName("Steuersatz")
            For Each sa As XmlElement In Steuersatzarten
                If GetNodeValue(sa, "SteuernAusgabeNBL").ToString.Contains("Nebenleistungen") Then
                    s = GetNodeValue(sa, "SteuernAusgabeNBL")
                    If s.Contains("%") Then
                        ' The first space-separated token that IsNumeric accepts becomes the rate:
                        ' "Nebenleistungen 19 %" splits into Nebenleistungen, 19 and %, giving 19.
                        ' With no numeric token the search moves on to the next Steuersatz, and
                        ' Tax stays unset if none matches.
                        For Each c As String In Split(s, " ")
                            If IsNumeric(c) Then
                                itm.Tax = CDbl(c)
                                Return itm
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Return itm

    End Function

    Private Function GetOrderItem(ByVal itemNode As XmlElement)

        Dim data As New IPlugin.Item
        If itemNode Is Nothing Then Return Nothing

        data.OrderQuantity = GetAttributeValue(itemNode, "Request", "Quantity")
        data.ItemNo = GetAttributeValue(itemNode, "Distributor", "ProductNumber")
        data.Matchcode = GetAttributeValue(itemNode, "Distributor", "ProductNumber")
        data.LagerID = GetAttributeValue(itemNode, "Distributor", "StorageLocationId")
        data.Lager = GetAttributeValue(itemNode, "Distributor", "StorageLocation")
        ' The unit price is the line's NetCustomer amount divided by the quantity and rounded to
        ' four places: 100 for 3 pieces gives 33.3333.
        data.Einzelpreis = Math.Round(Val(GetAttributeValue(itemNode, "NetCustomer", "MonetaryAmount")) / data.OrderQuantity, 4)
        data.Tax = selectedProfile.Standardsteuer
        If selectedProfile.Preisangaben = Profile.preise.Brutto Then

            ' With gross prices in the profile, the standard tax is taken out afterwards without
            ' rounding again: 33.3333 at 19 percent becomes 33.3333 / 1.19, about 28.0112.
            data.Einzelpreis = data.Einzelpreis / (1 + (selectedProfile.Standardsteuer / 100))

        End If

        data.EinzelpreisAusLexware = selectedProfile.ItemEinzelpreisChk


        Return data
    End Function

    Private Function GetAdress(ByVal adrEl As XmlElement)
        Dim address As New Address
        address.Title = GetNodeValue(adrEl, "PartnerName0")
        address.Company = GetNodeValue(adrEl, "PartnerName1")
        address.LastName = GetNodeValue(adrEl, "PartnerName2")
        address.FirstName = GetNodeValue(adrEl, "PartnerName3")
        address.MiddleName = GetNodeValue(adrEl, "PartnerName4")
        address.Ansprech = GetNodeValue(adrEl, "PartnerName5")
        ' Street and house number are joined by one space, so "Hauptstr" and "5" give "Hauptstr
        ' 5", and a missing number leaves a trailing space.
        address.Street = GetNodeValue(adrEl, "PartnerAddress") & " " & GetNodeValue(adrEl, "PartnerAddressNumber")
        address.PostCode = GetNodeValue(adrEl, "PartnerPostalCode")
        address.City = GetNodeValue(adrEl, "PartnerCity")
        address.Country = GetNodeValue(adrEl, "PartnerCountry")
        Return address
    End Function

    ''' <summary>
    ''' Returns the trimmed text of the single element called name anywhere below orderNode. It
    ''' returns defaultreturn when the node is Nothing, the tag is absent or its text is blank.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As XmlElement, ByVal name As String, Optional ByVal defaultreturn As Object = "", Optional maxlength As Integer = -1)
        If orderNode Is Nothing Then Return defaultreturn

        ' GetElementsByTagName counts descendants at every depth, so a same-named tag inside a
        ' nested element also counts as a duplicate.
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' Entities such as &amp; are decoded; text that is empty or only whitespace
                ' returns the default instead.
                Dim s As String = HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                If Trim(s) = "" Then Return defaultreturn
                If maxlength = -1 Then Return Trim(s)
                ' The cut is made on the untrimmed text, and the Message event reports the full
                ' original value.
                If s.Length > maxlength Then
                    RaiseEvent Message(s & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", LogIcons.Info)
                    Return s.Substring(0, maxlength)
                Else
                    Return Trim(s)
                End If
            ' A tag found more than once marks the run as failed and returns the default rather
            ' than picking one.
            Case Else
                Er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", LogIcons.Error)
                Return defaultreturn

        End Select
    End Function

    ''' <summary>
    ''' Returns the InnerText of the first TagName element whose first attribute value equals
    ''' Attribute, or Nothing if none matches. If reading that attribute throws, the search stops
    ''' and GetNodeValue's plain lookup of TagName is returned instead.
    ''' </summary>
    Private Function GetAttributeValue(ByVal orderNode As XmlElement, ByVal Attribute As String, ByVal TagName As String)
        If orderNode Is Nothing Then Return Nothing
        For i As Integer = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
            Try
                If orderNode.GetElementsByTagName(TagName)(i).Attributes(0).Value = Attribute Then
                    Return orderNode.GetElementsByTagName(TagName)(i).InnerText
                End If
            Catch
                Return GetNodeValue(orderNode, TagName)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like GetAttributeValue but returns the element itself; when the attribute read throws,
    ''' the element at that position is returned without a check.
    ''' </summary>
    Private Function GetAttributeNode(ByVal orderNode As XmlElement, ByVal Attribute As String, ByVal TagName As String)
        If orderNode Is Nothing Then Return Nothing
        For i As Integer = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
            Try
                If orderNode.GetElementsByTagName(TagName)(i).Attributes(0).Value = Attribute Then
                    Return orderNode.GetElementsByTagName(TagName)(i)
                End If
            Catch
                Return orderNode.GetElementsByTagName(TagName)(i)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the ISO-8859-1 bytes of txt, converts them to UTF-8 bytes and reads those back with
    ''' Encoding.Default, so the result depends on the machine's default encoding rather than on
    ''' UTF-8.
    ''' </summary>
    Private Function decode(ByVal txt As String) As String
        Dim utf8Bytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding("ISO-8859-1"),
                                                       System.Text.Encoding.UTF8,
                                                       System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(txt))
        Return System.Text.Encoding.Default.GetString(utf8Bytes)
    End Function

End Class
