Imports System.Xml
Imports RenriRel.IPlugin

''' <summary>
''' Reads Aldavel order files (FileType.AldavelXML), in the pattern of XMLSob. Expected layout: any
''' number of Auftrag elements, each with Auftragsnummer, Datum (yyyy-MM-dd), Kundennummer,
''' Bemerkung, Rechnungsadresse and Lieferadresse (Firma, Vorname, Name, Strasse, PLZ, Ort, Land,
''' Email) and Position elements (Artikelnummer, EAN, Bezeichnung, Menge, Einzelpreis, Steuer;
''' numbers with a decimal point). The document type is left to cmbImportType.
''' </summary>
Public Class XMLAldavel

    ''' <summary>
    ''' Set by Open and cleared by Close; ImportOrders needs Open first.
    ''' </summary>
    Dim doc As XmlDocument
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)

    Public Function Open(ByVal file As String) As Boolean
        doc = New XmlDocument
        ' Load throws on a missing file or malformed XML; the caller logs that.
        doc.Load(file)
        Return True
    End Function

    Public Sub Close()
        doc = Nothing
    End Sub

    Public Function ImportOrders() As Collection
        Dim Orders As New Collection
        Dim OrderNodes As XmlNodeList = doc.GetElementsByTagName("Auftrag")
        frmMain.barLines.Maximum = OrderNodes.Count
        For Each OrderNode As XmlElement In OrderNodes
            frmMain.barLines.Value += 1
            Dim d = GetOrder(OrderNode)
            If Not d Is Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                Orders.Add(d)
            Else
                Main.er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return Orders
    End Function

    ''' <summary>
    ''' Returns Nothing for an order without positions.
    ''' </summary>
    Private Function GetOrder(ByVal OrderNode As XmlElement) As Object
        Dim order As New IPlugin.Order
        order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        order.ID = GetNodeValue(OrderNode, "Auftragsnummer")
        order.OrderNumber = order.ID
        order.CustomerID = GetNodeValue(OrderNode, "Kundennummer")
        order.OrderInfoVor = GetNodeValue(OrderNode, "Bemerkung")
        Dim datum As String = GetNodeValue(OrderNode, "Datum")
        order.OrderDate = If(datum = "", Now, XmlConvert.ToDateTime(datum, XmlDateTimeSerializationMode.Local))
        order.OrderDeliveryDate = order.OrderDate
        order.BillingAddress = GetAdress(OrderNode("Rechnungsadresse"))
        ' Without a Lieferadresse element the goods go to the billing address.
        order.ShippingAddress = If(OrderNode("Lieferadresse") Is Nothing, order.BillingAddress, GetAdress(OrderNode("Lieferadresse")))

        order.Items = New Collection
        For Each ItemNode As XmlElement In OrderNode.GetElementsByTagName("Position")
            Dim item As New IPlugin.Item
            item.ItemNo = GetNodeValue(ItemNode, "Artikelnummer")
            item.EAN = GetNodeValue(ItemNode, "EAN")
            item.Name = GetNodeValue(ItemNode, "Bezeichnung")
            item.OrderQuantity = XmlConvert.ToDouble(GetNodeValue(ItemNode, "Menge", "1"))
            item.Einzelpreis = XmlConvert.ToDouble(GetNodeValue(ItemNode, "Einzelpreis", "0"))
            item.Tax = If(GetNodeValue(ItemNode, "Steuer") = "", selectedProfile.Standardsteuer, XmlConvert.ToDouble(GetNodeValue(ItemNode, "Steuer")))
            item.EinzelpreisAusLexware = selectedProfile.ItemEinzelpreisChk
            order.Items.Add(item)
        Next
        If order.Items.Count = 0 Then Return Nothing
        Return order
    End Function

    Private Function GetAdress(ByVal AdrNode As XmlElement) As IPlugin.Address
        Dim adr As New IPlugin.Address
        adr.Company = GetNodeValue(AdrNode, "Firma")
        adr.FirstName = GetNodeValue(AdrNode, "Vorname")
        adr.LastName = GetNodeValue(AdrNode, "Name")
        adr.Street = GetNodeValue(AdrNode, "Strasse")
        adr.PostCode = GetNodeValue(AdrNode, "PLZ")
        adr.City = GetNodeValue(AdrNode, "Ort")
        adr.Country = GetNodeValue(AdrNode, "Land")
        adr.eMail = GetNodeValue(AdrNode, "Email")
        adr.SteuerbareUmsaetze = True
        Return adr
    End Function

    ''' <summary>
    ''' Trimmed text of the first child element of that name, or defaultreturn when it is missing
    ''' or empty.
    ''' </summary>
    Private Function GetNodeValue(ByVal node As XmlElement, ByVal name As String, Optional ByVal defaultreturn As String = "") As String
        If node Is Nothing OrElse node(name) Is Nothing OrElse Trim(node(name).InnerText) = "" Then Return defaultreturn
        Return Trim(node(name).InnerText)
    End Function

End Class
