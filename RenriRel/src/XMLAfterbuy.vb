' Loads an XML export with XmlDocument and turns each Artikel element into an IPlugin.Order with
' billing and shipping addresses, one item, and shipping and payment perks. ImportOrders drives
' the loop and merges orders from the same customer. GetOrder builds one order through GetAddress,
' GetOrderItem, GetShipping and GetPayment, and all of these read fields through GetNodeValue.
' Progress goes out through the Message event, and problems set the shared er flag. Open must run
' first so that doc holds the document; Close does nothing.
Imports System.Xml
Imports System.IO
Imports System.Web

Public Class XMLAfterbuy
    Private doc As New XmlDocument
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    Public Function Open(ByVal file As String) As Boolean
        ' XmlDocument.Load throws on a missing or malformed file and the exception reaches the
        ' caller, so True is the only value this returns.
        doc.Load(file)
        Return True
    End Function
    Public Sub Close()

    End Sub
    Public Function ImportOrders() As Collection
        ' liest alle Bestellungen aus einem XML-Dokument in eine Collection

        Dim cOrders As New Collection
        Dim orders As XmlNodeList
        Dim order As Object

        ' Each Artikel element is treated as a separate order, and the progress bar on frmMain
        ' advances once per element, including elements that fail.
        orders = doc.GetElementsByTagName("Artikel")
        frmMain.barLines.Maximum = orders.Count
        For Each OrderNode As XmlElement In orders
            frmMain.barLines.Value += 1
            ' Exceptions are caught per element, so a bad element sets er and is logged, and the
            ' loop moves on to the next element.
            Try
                order = GetOrder(OrderNode)
                If order IsNot Nothing Then
                    ' Orders with an empty CustomerID are never merged.
                    If order.CustomerID <> "" Then

                        ' zusammenfassen der Aufträge bei eBay
                        For x As Integer = 1 To cOrders.Count
                            ' A later order whose CustomerID matches an order already collected
                            ' only adds its items to that earlier order; Exit Try then skips
                            ' adding it separately and skips the success message.
                            If cOrders(x).CustomerID = order.CustomerID Then
                                RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & order.CustomerID, "", frmTransferImport.LogIcons.Info)
                                For Each item As IPlugin.Item In order.Items
                                    cOrders(x).Items.Add(item)
                                Next
                                RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & order.CustomerID, "", frmTransferImport.LogIcons.Success)
                                Exit Try
                            End If
                        Next
                    End If
                    RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                    cOrders.Add(order)
                Else
                    er = True
                    RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                End If

            Catch ex As Exception
                er = True
                RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
            End Try
        Next
        Return cOrders
    End Function
    Private Function GetOrder(ByVal OrderNode As XmlElement)
        Dim myItem As Object
        Dim order As New IPlugin.Order
        RaiseEvent Message("Bestelldaten lesen", "", frmTransferImport.LogIcons.Info)

        order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        order.CustomerID = GetNodeValue(OrderNode, "Kundennummer")
        order.GrandTotal = GetNodeValue(OrderNode, "Gruppensumme")
        order.OrderNumber = GetNodeValue(OrderNode, "EbayTransID")

        ' The value is assigned to a Date; a year before 1990, or more than 100 years ahead,
        ' counts as invalid and is replaced by the current time, with er set.
        order.OrderDate = GetNodeValue(OrderNode, "EndeDerAuktion")
        If order.OrderDate.Year < 1990 Or order.OrderDate.Year > Now.Year + 100 Then
            er = True
            order.OrderDate = Now
            RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
        End If
        RaiseEvent Message("Bestelldaten Nr.:" & order.ID & " gelesen", "", frmTransferImport.LogIcons.Success)

        ' Rechnungsadresse auslesen
        RaiseEvent Message("Adressdaten lesen", "", frmTransferImport.LogIcons.Info)
        Dim Adresse = GetAddress(OrderNode)
        If Adresse IsNot Nothing Then
            order.BillingAddress = CType(Adresse, IPlugin.Address)
        End If
        ' Delivery fields carry an L prefix, so this reads LVorname, LNachname and the other
        ' L-prefixed tags.
        Dim DeliveryAddress = GetAddress(OrderNode, "L")
        ' Only name, street, postcode, city and email are checked; if all of them are empty, the
        ' billing address is used for shipping even when LLand or LTelefon hold values.
        If DeliveryAddress.FirstName & DeliveryAddress.LastName & DeliveryAddress.Street & DeliveryAddress.PostCode & DeliveryAddress.City & DeliveryAddress.eMail = "" Then
            'es wird Adresse als Versandadresse gesetzt, wenn die Lieferadresse leer ist
            order.ShippingAddress = CType(Adresse, IPlugin.Address)
        Else
            order.ShippingAddress = CType(DeliveryAddress, IPlugin.Address)
        End If

        RaiseEvent Message("Adressdaten gelesen", "", frmTransferImport.LogIcons.Success)
        ' Positionen auslesen
        order.Items = New Collection
        ' The whole Artikel element is passed in, so each order starts with exactly one item;
        ' further items arrive only through merging in ImportOrders.
        myItem = GetOrderItem(OrderNode)
        If myItem IsNot Nothing Then
            order.Items.Add(myItem)
        End If
        RaiseEvent Message("Positionen gelesen", "", frmTransferImport.LogIcons.Success)
        RaiseEvent Message("Zusatzdaten lesen", "", frmTransferImport.LogIcons.Info)
        order.Perks = New Collection
        ' Versandkosten auslesen
        myItem = GetShipping(OrderNode)
        If myItem IsNot Nothing Then
            order.Perks.Add(myItem)
        End If
        myItem = GetPayment(OrderNode)
        If myItem IsNot Nothing Then
            ' A payment surcharge of zero or less is not added as a perk, but its Zahlart title
            ' still becomes the payment method text.
            If myItem.Amount > 0 Then
                order.Perks.Add(myItem)
            End If
            order.PaymentMethod.MethodText = myItem.Title
        End If
        RaiseEvent Message("Zusatzdaten gelesen", "", frmTransferImport.LogIcons.Success)
        Return order
    End Function
    Private Function GetOrderItem(ByVal itemNode As XmlElement)
        Dim singleItem As New IPlugin.Item
        If itemNode Is Nothing Then
            Return Nothing
        Else
            singleItem.ItemNo = GetNodeValue(itemNode, "BestandANR")
            ' ItemNo and Matchcode both come from BestandANR.
            singleItem.Matchcode = GetNodeValue(itemNode, "BestandANR")
            ' The description is read only when the selected profile enables it; otherwise Name is
            ' not set here.
            If selectedProfile.ItemBezeichnungChk Then
                singleItem.Name = GetNodeValue(itemNode, "Artikelbeschreibung")
            End If
            singleItem.Einzelpreis = GetNodeValue(itemNode, "Epreis")
            singleItem.OrderPrice = GetNodeValue(itemNode, "Gruppensumme")
            singleItem.OrderQuantity = GetNodeValue(itemNode, "Menge")
            singleItem.Tax = GetNodeValue(itemNode, "MwSt")
            ' Values above 1 are taken as percentages: 19 becomes 0.19, while 0.19 is kept as it
            ' is.
            If singleItem.Tax > 1 Then
                singleItem.Tax = Math.Round(singleItem.Tax / 100, 6)
            End If
            ' Val reads the leading number with a period as decimal separator, so "1.5" gives 1.5,
            ' "1,5" gives 1, and a missing tag gives 0.
            singleItem.Weight = Val(GetNodeValue(itemNode, "Gewicht"))
        End If
        Return singleItem
    End Function
    ''' <summary>
    ''' Each of the eight tag names gets Praefix in front, and a missing tag leaves an empty string,
    ''' because GetNodeValue defaults to "".
    ''' </summary>
    Private Function GetAddress(ByVal itemNode As XmlElement, Optional Praefix As String = "") As Object
        Dim singleAddress As New IPlugin.Address
        singleAddress.FirstName = GetNodeValue(itemNode, Praefix & "Vorname")
        singleAddress.LastName = GetNodeValue(itemNode, Praefix & "Nachname")
        singleAddress.Street = GetNodeValue(itemNode, Praefix & "Strasse")
        singleAddress.PostCode = GetNodeValue(itemNode, Praefix & "PLZ")
        singleAddress.City = GetNodeValue(itemNode, Praefix & "Ort")
        singleAddress.Country = GetNodeValue(itemNode, Praefix & "Land")
        singleAddress.Telephone = GetNodeValue(itemNode, Praefix & "Telefon")
        singleAddress.eMail = GetNodeValue(itemNode, Praefix & "Email")
        Return singleAddress
    End Function
    Private Function GetShipping(ByVal ShipEl As XmlElement) As Object
        Dim singlePerk As New IPlugin.Perk
        If ShipEl Is Nothing Then
            Return Nothing
        Else
            singlePerk.Title = GetNodeValue(ShipEl, "Versandart")
            ' Key and Title both come from Versandart.
            singlePerk.Key = GetNodeValue(ShipEl, "Versandart")
            singlePerk.Tax = GetNodeValue(ShipEl, "MwSt")
            ' The export gives gross costs; they are passed as given and AddPerk nets them under a
            ' gross-price profile.
            singlePerk.Amount = GetNodeValue(ShipEl, "Versandkosten")
            Return singlePerk
        End If
    End Function
    Private Function GetPayment(ByVal PayEl As XmlElement) As Object
        Dim singlePerk As New IPlugin.Perk
        If PayEl Is Nothing Then
            Return Nothing
        Else
            singlePerk.Title = GetNodeValue(PayEl, "Zahlart")
            singlePerk.Key = GetNodeValue(PayEl, "Zahlart")
            singlePerk.Tax = GetNodeValue(PayEl, "MwSt")
            ' GetOrder keeps this perk only when the amount read here is above zero.
            singlePerk.Amount = GetNodeValue(PayEl, "Zahlartenaufschlag")
            Return singlePerk
        End If
    End Function
    ''' <summary>
    ''' Returns the trimmed text of the single descendant element with this name, or defaultreturn
    ''' when there is none; when there are several, it logs an error, sets er and returns Nothing.
    ''' Every call in this class uses the default "" and no length limit.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As XmlElement, ByVal name As String, Optional ByVal defaultreturn As Object = "", Optional ByVal maxlength As Integer = -1) As Object

        ' The count covers descendants at any depth, so a single match is read wherever it sits.
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' Entities are decoded, so "&amp;" in the markup becomes "&"; any nested child
                ' elements would still appear here as markup.
                Dim myTag As String = HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                ' If a CDATA section survives decoding, InnerText is used instead, which yields
                ' its content without the wrapper.
                If myTag.Contains("![CDATA[") Then
                    myTag = orderNode.GetElementsByTagName(name)(0).InnerText
                End If
                If maxlength = -1 Then
                    Return Trim(myTag)
                Else
                    ' Text longer than maxlength is cut and reported, and the cut text is returned
                    ' without trimming.
                    If myTag.Length > maxlength Then
                        RaiseEvent Message(myTag & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return myTag.Substring(0, maxlength)
                    Else
                        Return Trim(myTag)
                    End If
                End If
            Case Else
                ' Several matches are treated as ambiguous: er is set, and control falls through
                ' to return Nothing.
                er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
        End Select
        Return Nothing
    End Function
End Class
