' Turns an XML export into a Collection of IPlugin.Order objects. Open must be called first: it
' loads the file into doc, which every other method reads until Close clears it. ImportOrders
' walks each "order" element, advancing frmMain's progress bar and raising Message with each
' outcome. GetOrder builds the header, the shipping address and the items from nested parcel
' elements. GetNodeValue does every single-field lookup, falls back to a default, and sets the
' shared er flag when a tag is duplicated.
Imports System.Web

Public Class XMLZoo
    Private doc As Xml.XmlDocument
    Delegate Sub MessageEventHandler(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    Public Event Message As MessageEventHandler

    ''' <summary>
    ''' Load throws on a missing or malformed file instead of returning False.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        doc = New Xml.XmlDocument
        doc.Load(file)
        Return True
    End Function
    Public Sub Close()
        doc = Nothing
    End Sub

    Public Function ImportOrders() As Collection
        Dim Auftraege As Collection = New Collection
        Dim orderNodes As Xml.XmlNodeList = doc.GetElementsByTagName("order")

        ' The bar is sized to the order count, and the loop below adds one step per order.
        frmMain.barLines.Maximum = orderNodes.Count
        For Each element As Xml.XmlElement In orderNodes
            frmMain.barLines.Value += 1
            Dim a = GetOrder(element)
            If a IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                Auftraege.Add(a)
            Else
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return Auftraege
    End Function

    Private Function GetOrder(ByVal OrderNode As Xml.XmlElement)
        Dim x As IPlugin.Order = New IPlugin.Order()
        x.ID = GetNodeValue(OrderNode, "orderId")
        x.OrderNumber = GetNodeValue(OrderNode, "orderId")
        x.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        ' When the profile's checkbox is set, one default customer replaces the customerId found
        ' in the file.
        If selectedProfile.OrderClientIdDefaultChk Then
            x.CustomerID = selectedProfile.OrderClientIdDefault
        Else
            x.CustomerID = GetNodeValue(OrderNode, "customerId")
        End If
        ' IIf evaluates both branches, so orderDate is read twice. A missing or non-date value
        ' gives the current time.
        x.OrderDate = CDate(IIf(IsDate(GetNodeValue(OrderNode, "orderDate")), GetNodeValue(OrderNode, "orderDate"), Now))

        ' Only the first shippingAddress is used. If there is none, the indexer yields Nothing and
        ' GetAdress returns Nothing.
        x.ShippingAddress = GetAdress(OrderNode.GetElementsByTagName("shippingAddress")(0))
        Dim i As IPlugin.Item
        x.Items = New Collection
        Dim parcelNodes As Xml.XmlNodeList = OrderNode.GetElementsByTagName("parcel")
        Dim parcelCount = 0

        For Each parcelEl As Xml.XmlElement In parcelNodes
            ' Each parcel overwrites OrderDeliveryDate, so the last parcel's cutOffTime wins. With
            ' no parcels the field stays unset.
            x.OrderDeliveryDate = CDate(IIf(IsDate(GetNodeValue(parcelEl, "cutOffTime")), GetNodeValue(parcelEl, "cutOffTime"), Now))
            Dim articles = GetOrderItem(parcelEl)

            If articles IsNot Nothing Then
                For Each article In articles
                    Dim pushitem As IPlugin.Item = article
                    x.Items.Add(pushitem)
                Next
            End If
            parcelCount += 1
        Next

        'Pseudoartikel
        i = New IPlugin.Item()
        ' This extra item carries the parcel count as its quantity. For example, three parcel
        ' elements give a "pp" line with quantity 3, and no parcels give quantity 0.
        i.ItemNo = "pp"
        i.OrderQuantity = parcelCount
        x.Items.Add(i)

        Return x
    End Function
    ''' <summary>
    ''' Collects every parcelItem below the parcel. A missing or blank quantity becomes 0, and an
    ''' empty collection comes back when there are none.
    ''' </summary>
    Private Function GetOrderItem(ByVal itemNode As Xml.XmlElement)
        Dim parcelItemNodes As Xml.XmlNodeList = itemNode.GetElementsByTagName("parcelItem")
        Dim i As IPlugin.Item
        Dim it As Collection = New Collection
        For Each parcelItemEl As Xml.XmlElement In parcelItemNodes
            i = New IPlugin.Item()
            i.ItemNo = GetNodeValue(parcelItemEl, "articleId")
            i.OrderQuantity = GetNodeValue(parcelItemEl, "quantity", 0)
            it.Add(i)
        Next
        Return it
    End Function

    Private Function GetAdress(ByVal el As Xml.XmlElement)
        If el Is Nothing Then Return Nothing
        Dim i As IPlugin.Address = New IPlugin.Address
        i.Title = GetNodeValue(el, "salutation")
        i.FirstName = GetNodeValue(el, "firstName")
        i.LastName = GetNodeValue(el, "lastName")


        i.Street = GetNodeValue(el, "street")
        ' The house number is appended after a space, so "Hauptstr." and "12" give "Hauptstr. 12".
        If GetNodeValue(el, "houseNumber") <> "" Then
            i.Street &= " " & GetNodeValue(el, "houseNumber")
        End If
        i.PostCode = GetNodeValue(el, "postalcode")
        i.City = GetNodeValue(el, "town")

        i.Country = GetNodeValue(el, "country")
        i.Telephone = GetNodeValue(el, "phoneNumber")
        i.eMail = GetNodeValue(el, "eMailAddress")
        Return i
    End Function
    ''' <summary>
    ''' GetElementsByTagName searches all descendants, so a same-named element nested deeper also
    ''' counts. Exactly one match returns the HTML-decoded, trimmed inner XML, or the default if
    ''' that is blank. Several matches set er and return Nothing.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As Xml.XmlElement, ByVal name As String, Optional ByVal defaultreturn As Object = "", Optional maxlength As Integer = -1)
        If orderNode Is Nothing Then Return defaultreturn
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                Dim text As String = HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                If Trim(text) = "" Then
                    Return defaultreturn
                Else
                    If maxlength = -1 Then
                        Return Trim(text)
                    Else
                        ' The cut is taken from the untrimmed text. With maxlength 5, "Abcdefg"
                        ' becomes "Abcde".
                        If text.Length > maxlength Then
                            RaiseEvent Message(text & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                            Return text.Substring(0, maxlength)
                        Else
                            Return Trim(text)
                        End If

                    End If

                End If
            Case Else
                er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                Return Nothing
        End Select
    End Function
End Class
