' Reads orders from an XML file into IPlugin.Order objects, reporting progress on a bar in frmMain
' and each outcome through the Message event. Open must run before ImportOrders, because the
' loaded document is kept in doc and read by every later step; Close drops it again. ImportOrders
' walks the Order elements and hands each one to GetOrder. GetOrder builds the header, the billing
' address from the customer Partner and the items, and GetAttributeValue supplies nearly every
' value. Failed orders set Main.er, so the caller can tell that something was skipped.
Imports System.Web
Imports System.Xml

Public Class iDeal

    ''' <summary>
    ''' Set by Open and cleared by Close; ImportOrders dereferences it, so it needs a prior Open.
    ''' </summary>
    Private doc As XmlDocument

    Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)

    Public Function Open(file As String) As Boolean
        doc = New XmlDocument
        ' With no resolver, external resources the file refers to, such as an external DTD, are
        ' not fetched during Load.
        doc.XmlResolver = Nothing
        ' A missing file or malformed XML throws here, so Open either returns True or throws.
        doc.Load(file)
        Return True

    End Function
    Public Sub Close()
        doc = Nothing
    End Sub
    Public Function ImportOrders(Optional Bearbeiter As String = "") As Collection
        Dim orders As New Collection
        Dim OrderList As XmlNodeList
        Dim OrderNode As XmlElement

        OrderList = doc.GetElementsByTagName("Order")

        ' The loop adds one to the bar per Order, so it reaches Maximum after the last one.
        frmMain.barLines.Maximum = OrderList.Count

        Dim data As Object

        For Each OrderNode In OrderList
            frmMain.barLines.Value += 1

            ' CheckBearbeiterIDeal returns True for every id, so each order goes to GetOrder.
            If CheckBearbeiterIDeal(GetAttributeValue(OrderNode, "id", "")) Then
                data = GetOrder(OrderNode)
                ' GetOrder returns Nothing when item ids repeat or an item is not reached by the
                ' numeric rebuild.
                If Not data Is Nothing Then
                    ' data is an Object, so Bearbeiter is set through late binding on the returned
                    ' Order.
                    data.Bearbeiter = Bearbeiter
                    RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                    orders.Add(data)
                Else
                    Main.er = True
                    RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                End If
            Else
                RaiseEvent Message("keine Lizenz für ID " & GetAttributeValue(OrderNode, "id", ""), "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

        Next
        Return orders
    End Function

    Private Function GetOrder(OrderNode As XmlElement)
        Dim ord As New IPlugin.Order
        Dim orderItem As IPlugin.Item

        ord.ID = GetAttributeValue(OrderNode, "orderNo", "")
        ' A missing Delivery element or an unparsable date gives Nothing or text that IsDate
        ' rejects, so the current time is used. IIf evaluates both arms before choosing.
        ord.OrderDeliveryDate = IIf(IsDate(GetAttributeValue(OrderNode.GetElementsByTagName("Delivery")(0), "deliveryDate", "")), GetAttributeValue(OrderNode.GetElementsByTagName("Delivery")(0), "deliveryDate", ""), Now)
        ord.OrderDate = IIf(IsDate(GetAttributeValue(OrderNode, "orderDate", "")), GetAttributeValue(OrderNode, "orderDate", ""), Now)
        ord.Ordertype = IPlugin.Ordertype.AuswahlCombobox

        ' If there is no Note, this is Nothing and GetInnerText returns an empty string.
        Dim note As XmlElement = OrderNode.GetElementsByTagName("Note")(0)
        ord.OrderInfoNach = GetInnerText(note)

        Dim customerNodeList As XmlNodeList = OrderNode.GetElementsByTagName("Partner")

        ' Every Partner of type customer overwrites the fields, so the last one in the document
        ' wins.
        For Each customerNodeElement As XmlElement In customerNodeList
            If GetAttributeValue(customerNodeElement, "type", "") = "customer" Then
                ' A fixed client id from the selected profile replaces the companyno from the
                ' file.
                If Main.selectedProfile.OrderClientIDStaticChk Then
                    ord.CustomerID = Main.selectedProfile.OrderClientIDStatic
                Else
                    ord.CustomerID = GetAttributeValue(customerNodeElement, "companyno", "")
                End If

                If Main.selectedProfile.DebitorenkontoFestChk = True Then ord.DebitID = Main.selectedProfile.DebitorenkontoFest

                ' Without a MailAddress element, GetAddress gets Nothing and fills the text fields
                ' with empty strings.
                ord.BillingAddress = GetAddress(customerNodeElement.GetElementsByTagName("MailAddress")(0))
                ' A missing EmailAddress leaves eMail unchanged instead of failing the order.
                Try
                    ord.BillingAddress.eMail = customerNodeElement.GetElementsByTagName("EmailAddress")(0).InnerText
                Catch ex As Exception

                End Try
                ord.BillingAddress.Company = GetAttributeValue(customerNodeElement, "name", "")
                ' Checks the type attribute of each child of the partner; a later phone or fax
                ' entry replaces an earlier one.
                For Each contact As XmlElement In customerNodeElement
                    If GetAttributeValue(contact, "type", "") = "phone" Then
                        ord.BillingAddress.Telephone = GetAttributeValue(contact, "data", "")
                    End If
                    If GetAttributeValue(contact, "type", "") = "fax" Then
                        ord.BillingAddress.Telefax = GetAttributeValue(contact, "data", "")
                    End If
                Next
            End If
        Next

        Dim itemNodes As XmlNodeList
        Dim itemNode As XmlElement
        itemNodes = OrderNode.GetElementsByTagName("Item")

        'Im weiteren Verlaufe wird den Items die Nummer als key zugewiesen und dann das jeweilige Item auch unter dieser Nummer an XML Collection übergeben
        Dim itemsById As New Collection
        Dim MaxItemNum As Integer
        For Each itemNode In itemNodes
            orderItem = GetOrderItem(itemNode, ord.BillingAddress.SteuerbareUmsaetze)
            ' The key is the id's number, so "01" and " 1" both give "1". A repeated id rejects
            ' the whole order.
            If itemsById.Contains(CStr(Val(GetAttributeValue(itemNode, "id", "")))) Then Return Nothing
            itemsById.Add(orderItem, CStr(Val(GetAttributeValue(itemNode, "id", ""))))
            ' Val of a missing id is 0, so items without an id share key "0" and only one such
            ' item is accepted.
            MaxItemNum = Math.Max(Val(GetAttributeValue(itemNode, "id", "")), MaxItemNum)
        Next
        ord.Items = New Collection

        ' Rebuilds the item order by numeric id from 0 up to the highest id. With ids 3, 1, 2 the
        ' items are added as 1, 2, 3. A number with no matching key throws and is skipped by the
        ' Catch. An order with an item that no number reaches, such as a negative id, is rejected.
        For i = 0 To MaxItemNum
            Try
                ord.Items.Add(itemsById(CStr(i)))
                ' Gross adds the tax share to the net price: a net price of 10 with Tax 0.19 adds
                ' 11.9.
                ord.SubTotalNetto += itemsById(CStr(i)).OrderPrice
                ord.SubTotalBrutto += itemsById(CStr(i)).OrderPrice * (1 + itemsById(CStr(i)).Tax)
            Catch ex As Exception

            End Try
        Next
        If ord.Items.Count < itemsById.Count Then Return Nothing

        Return ord

    End Function
    Private Function GetAddress(el As XmlElement) As IPlugin.Address

        Dim adr As New IPlugin.Address

        adr.City = Convert.ToString(GetAttributeValue(el, "city", "")).Trim
        adr.Country = Convert.ToString(GetAttributeValue(el, "country", "")).Trim
        ' The zone and taxability are fixed for every address, whatever the country says.
        adr.Geozone = IPlugin.GeoZoneType.Inland
        adr.PostCode = Convert.ToString(GetAttributeValue(el, "postalcode", "")).Trim
        adr.SteuerbareUmsaetze = True
        adr.Street = Convert.ToString(GetAttributeValue(el, "street", "")).Trim
        Return adr

    End Function
    Private Function GetOrderItem(el As XmlElement, Optional isTaxable As Boolean = True) As IPlugin.Item
        Dim ite As New IPlugin.Item


        ' A percentage above 1 is read as a whole number: "19" becomes 0.19, while "0.19" is kept
        ' as is.
        ite.Tax = Val(GetAttributeValue(el.GetElementsByTagName("Tax")(0), "percentage", ""))
        If ite.Tax > 1 Then ite.Tax /= 100
        ite.TaxAmount = Val(GetAttributeValue(el.GetElementsByTagName("Tax")(0), "total", ""))


        ite.Desc = GetAttributeValue(el, "description", "").ToString.Trim
        ite.Einheit = GetAttributeValue(el, "unit", "").ToString.Trim
        ' The unit price is stored gross: a price of 10 with Tax 0.19 gives 11.9.
        ite.Einzelpreis = Val(GetAttributeValue(el, "price", "")) * (1 + ite.Tax)
        ite.EinzelpreisAusLexware = False
        ite.ItemNo = GetAttributeValue(el, "itemno", "").ToString.Trim
        ite.Matchcode = GetAttributeValue(el, "itemno", "").ToString.Trim
        ite.Name = GetAttributeValue(el, "name", "").ToString.Trim
        ite.OrderPrice = Val(GetAttributeValue(el, "netto", ""))
        ite.OrderQuantity = Val(GetAttributeValue(el, "quantity", ""))
        ite.PosTyp = IPlugin.PosTyp.Standard
        ite.RowTotal = Val(GetAttributeValue(el, "brutto", ""))


        Return ite
    End Function

    ''' <summary>
    ''' Returns an empty string when el is Nothing, because the failed InnerText access is caught.
    ''' </summary>
    Private Function GetInnerText(el As XmlElement)
        Try
            Return el.InnerText
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Counts descendants named name. None gives the default, one gives its decoded, trimmed text,
    ''' and more than one sets Main.er, logs the count and returns Nothing.
    ''' </summary>
    Private Function GetNodeValue(orderNode As XmlElement, name As String, Optional defaultreturn As Object = "", Optional maxlength As Integer = -1)

        If orderNode Is Nothing Then Return defaultreturn
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' Entities are decoded, so "&amp;" becomes "&".
                Dim str As String = HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                If Trim(str) = "" Then
                    Return defaultreturn

                ElseIf maxlength = -1 Then
                    Return Trim(str)
                Else
                    If str.Length > maxlength Then
                        RaiseEvent Message(str & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        ' With maxlength 5, "Hamburg" becomes "Hambu"; this branch does not trim.
                        Return str.Substring(0, maxlength)
                    Else
                        Return Trim(str)
                    End If
                End If
        End Select

        Main.er = True
        RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
        Return Nothing

    End Function
    ''' <summary>
    ''' With an empty TagName it reads an attribute of orderNode. Otherwise it returns the decoded
    ''' text of the first TagName descendant whose first attribute value equals Attribute. Every
    ''' call in this class passes an empty TagName.
    ''' </summary>
    Private Function GetAttributeValue(orderNode As XmlElement, Attribute As String, Optional TagName As String = "" _
                                      ) As Object
        If orderNode Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(TagName) Then
            Try
                ' A missing attribute makes the indexer return Nothing, and the resulting
                ' exception is caught, so the caller gets an empty string. A missing element gives
                ' Nothing on the line above.
                Return orderNode.Attributes(Attribute).InnerText
            Catch ex As Exception
                Return ""
            End Try
        Else
            For i = 0 To orderNode.GetElementsByTagName(TagName).Count - 1
                Try
                    If orderNode.GetElementsByTagName(TagName).Item(i).Attributes.Item(0).Value = Attribute Then
                        Return decode(orderNode.GetElementsByTagName(TagName).Item(i).InnerText)
                    End If
                Catch
                    ' A matching element with no attributes throws on Item(0), which falls back to
                    ' reading the element's text through GetNodeValue.
                    Return GetNodeValue(orderNode, TagName)
                End Try
            Next
        End If
        Return Nothing
    End Function

    Private Function decode(txt As String) As String
        ' Encodes the text as ISO-8859-1 bytes and converts them to UTF-8 bytes, which are then
        ' read back with the system's default encoding.
        Dim bytes As Byte() = Text.Encoding.Convert(Text.Encoding.GetEncoding("ISO-8859-1"),
                                            Text.Encoding.UTF8,
                                            Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(txt))
        Return Text.Encoding.Default.GetString(bytes)
    End Function
    Private Function CheckBearbeiterIDeal(filename As String) As Boolean
        Dim ret As Boolean = True
        Return ret
    End Function

End Class
