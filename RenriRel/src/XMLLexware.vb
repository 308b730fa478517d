' Reads an XML order export and turns each "Auftrag" element into an IPlugin.Order with addresses,
' payment data, line items, extra charges and a discount ratio. Open must run first to fill the
' shared doc field; ImportOrders then walks the order elements, moves the main form's progress bar
' and hands each element to GetOrder. GetOrder builds its parts through GetAdress, GetPayment,
' GetOrderItem and GetNL. Every field read goes through GetNodeValue, which decodes, trims, falls
' back to defaults and reports duplicate tags through the Message event. Close releases the loaded
' document.
Imports System.Web
Public Class XMLLexware
    Public Event Message(ByVal text As String, ByVal zeile As String, icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Holds the document loaded by Open until Close clears it; ImportOrders reads from it, so it
    ''' needs Open to have succeeded first.
    ''' </summary>
    Private doc As Xml.XmlDocument


    Public Function Open(ByVal file As String) As Boolean
        doc = New Xml.XmlDocument
        ' With no resolver, the parser resolves no external DTDs or entities while loading.
        doc.XmlResolver = Nothing
        ' Load throws on a missing file or malformed XML, and the exception reaches the caller, so
        ' True is returned only after a successful load.
        doc.Load(file)
        Return True
    End Function

    Public Sub Close()
        doc = Nothing
    End Sub

    Public Function ImportOrders() As Collection
        Dim result As New Collection
        ' GetElementsByTagName searches all descendants, so order elements are found at any depth.
        Dim orders = doc.GetElementsByTagName("Auftrag")
        frmMain.barLines.Maximum = orders.Count

        ' The bar's Maximum is the order count and Value rises by one for each order, whether or
        ' not it could be read.
        For Each order As Xml.XmlElement In orders
            frmMain.barLines.Value += 1

            Dim ord = GetOrder(order)
            If Not ord Is Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                result.Add(ord)
            Else
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return result
    End Function

    Private Function GetOrder(ByVal OrderNode As Xml.XmlElement)
        Dim result As IPlugin.Order = Nothing
        Dim Item As IPlugin.Item = Nothing
        Dim Perk As IPlugin.Perk = Nothing
        ' Each lookup takes the first matching descendant; when there is none, the node list's
        ' indexer yields Nothing, and GetNodeValue then returns its default for every field read
        ' from it.
        Dim BillEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Adresse")(0)
        Dim ShipEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Lieferadresse")(0)
        Dim InfoEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Infoblock")(0)
        Dim ItemEl As Xml.XmlElement = OrderNode.GetElementsByTagName("Auftragspos")(0)
        Dim RabEl As Xml.XmlElement = OrderNode.GetElementsByTagName("RabattaufHauptleistung")(0)
        Dim TotEl As Xml.XmlElement = OrderNode.GetElementsByTagName("AUFTR_IST_GES_RAB_BETRAG_Text")(0)

        Dim NLEl As Xml.XmlElement = OrderNode.GetElementsByTagName("NBL")(0)
        Dim SteuerEl As Xml.XmlElement = OrderNode.GetElementsByTagName("SteuerAusgabe")(0)

        result.OrderInfoVor = GetNodeValue(OrderNode, "Auftragsbeschreibung")
        result.OrderInfoNach = GetNodeValue(OrderNode, "Nachbem")

        If selectedProfile.OrderNumberChk Then result.OrderNumber = GetNodeValue(OrderNode, "Auftrags_Nr")
        ' This is the fallback when the profile skips Auftrags_Nr or that tag is empty: the text
        ' after the first "Nr. " is used, so "Auftrag Nr. 4711 " gives "4711". Without "Nr. ",
        ' Split returns one element, index 1 throws, and the order number stays empty.
        If String.IsNullOrEmpty(result.OrderNumber) Then
            Try
                result.OrderNumber = Split(GetNodeValue(OrderNode, "Betreff_NR"), "Nr. ", 2)(1).Trim
            Catch ex As Exception
            End Try
        End If
        result.OrderLieferart = GetNodeValue(OrderNode, "Lieferart")
        result.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        result.ID = GetNodeValue(InfoEl, "Bestellnr")

        If selectedProfile.OrderClientIdDefaultChk Then
            result.CustomerID = selectedProfile.OrderClientIdDefault
        Else
            result.CustomerID = GetNodeValue(InfoEl, "Kundennr")
        End If
        ' The defaults 0 and 1 apply when the tag is missing or blank; otherwise the trimmed
        ' string is converted on assignment.
        result.ClientInfos.CustomerDebitID = GetNodeValue(InfoEl, "Debitorenkonto", 0)
        result.ClientInfos.Bemerkungen = GetNodeValue(InfoEl, "KdBemerkung")
        result.ClientInfos.Info1 = GetNodeValue(InfoEl, "FreifeldKd1")
        result.ClientInfos.Info2 = GetNodeValue(InfoEl, "FreifeldKd2")
        result.ClientInfos.Info3 = GetNodeValue(InfoEl, "FreifeldKd3")
        result.ClientInfos.Rabatt = GetNodeValue(InfoEl, "Kundenrabatt", 0)
        result.ClientInfos.Matchcode = GetNodeValue(InfoEl, "KdMatchcode")
        result.ClientInfos.Preisgruppe = GetNodeValue(InfoEl, "Kundenpreisgruppe", 1)
        result.ClientInfos.Kundengruppe = GetNodeValue(InfoEl, "Kundengruppe")
        result.ClientInfos.Vertreter = GetNodeValue(InfoEl, "Vertreter")
        result.ClientInfos.Branche = GetNodeValue(InfoEl, "Branche")

        result.Bearbeiter = GetNodeValue(InfoEl, "Bearbeiter")

        ' IIf always evaluates both branches. A value that IsDate rejects falls back to the
        ' current date and time. When the profile check is off, OrderDate gets today at midnight
        ' instead.
        result.OrderDeliveryDate = CDate(IIf(IsDate(GetNodeValue(InfoEl, "Lieferdatum")), GetNodeValue(InfoEl, "Lieferdatum"), Now()))
        If selectedProfile.OrderDateChk Then
            result.OrderDate = CDate(IIf(IsDate(GetNodeValue(InfoEl, "Belegdatum")), GetNodeValue(InfoEl, "Belegdatum"), Now()))
        Else
            result.OrderDate = Now.Date
        End If

        result.OrderInfo = GetNodeValue(InfoEl, "FreifeldAuf1")
        result.OrderInfo2 = GetNodeValue(InfoEl, "FreifeldAuf2")
        result.OrderInfo3 = GetNodeValue(InfoEl, "FreifeldAuf3")
        result.OrderInfo4 = GetNodeValue(InfoEl, "FreifeldAuf4")
        result.OrderInfo5 = GetNodeValue(InfoEl, "FreifeldAuf5")
        result.OrderInfo6 = GetNodeValue(InfoEl, "FreifeldAuf6")


        result.OrderProjektNr = GetNodeValue(InfoEl, "ProjektNr")
        result.PaymentMethod = GetPayment(InfoEl)
        ' The payment text is read from anywhere in the order, not from Infoblock, and replaces
        ' whatever GetPayment set.
        result.PaymentMethod.MethodText = GetNodeValue(OrderNode, "Zahlungsbedingung")
        result.OrderStatusBezahlt = GetNodeValue(InfoEl, "bezahlt", False)

        result.BillingAddress = GetAdress(BillEl)
        ' The VAT ID and fax come from Infoblock, not from the address element.
        result.BillingAddress.Umsatzsteuerident = GetNodeValue(InfoEl, "USTIDNR")
        result.BillingAddress.Telefax = GetNodeValue(InfoEl, "Fax")

        ' If Lieferadresse is missing or has no children, the billing address is used for
        ' shipping.
        If Not ShipEl Is Nothing AndAlso ShipEl.HasChildNodes Then
            result.ShippingAddress = GetAdress(ShipEl)
        Else
            result.ShippingAddress = result.BillingAddress
        End If

        ' Each PosNr element becomes one item. Alternative positions are listed but left out of
        ' both subtotals. The net part removes the item tax: OrderPrice 23.8 with Tax 0.19 adds
        ' 23.8 / 1.19 = 20.
        Dim Positionen = OrderNode.GetElementsByTagName("PosNr")
        result.Items = New Collection
        For Each Ps As Xml.XmlElement In Positionen
            Item = GetOrderItem(Ps, result.BillingAddress.SteuerbareUmsaetze)
            result.Items.Add(Item)
            If Item.PosTyp <> IPlugin.PosTyp.Alternativposition Then
                result.SubTotalNetto += Item.OrderPrice / (1 + Item.Tax)
                result.SubTotalBrutto += Item.OrderPrice
            End If
        Next Ps
        result.Perks = New Collection
        ' Perks are read only when an NBL element exists, and then one is read per Nebenleistungen
        ' element beneath it.
        If Not NLEl Is Nothing Then
            Dim NLs = NLEl.GetElementsByTagName("Nebenleistungen")
            For Each NL As Xml.XmlElement In NLs
                Perk = GetNL(NL, SteuerEl)
                result.Perks.Add(Perk)
            Next
        End If

        ' Stripping "-" turns a negative amount such as "-5.00" into "5.00".
        result.DiscountAmount = GetNodeValue(TotEl, "AUFTR_RAB_GESAUFTR_DEM", 0).ToString.Replace("-", "")
        ' The discount is a ratio to the net or gross subtotal, depending on the Lexware setting:
        ' 5 over a subtotal of 50 gives 0.1. Any exception in the conversion or division leaves
        ' Discount at its prior value.
        Try
            If Lexware.ConfigUseNetto Then
                result.Discount = result.DiscountAmount / result.SubTotalNetto
            Else
                result.Discount = result.DiscountAmount / result.SubTotalBrutto
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads bank and payment fields from the Infoblock element. Bank code and method type default
    ''' to 0, and direct debit defaults to False.
    ''' </summary>
    Private Function GetPayment(ByVal pm As Xml.XmlElement) As IPlugin.PaymentMethod
        Return New IPlugin.PaymentMethod With {
            .BankAccount = GetNodeValue(pm, "KtoNr"),
            .BankCode = GetNodeValue(pm, "BLZ", 0),
            .BankName = GetNodeValue(pm, "Bankname"),
            .BankOwner = GetNodeValue(pm, "Inhaber"),
            .BankIBAN = GetNodeValue(pm, "IBAN"),
            .BankBIC = GetNodeValue(pm, "BIC"),
            .MethodType = GetNodeValue(pm, "Zahlunsart", 0),
            .Einzugsermaechtigung = GetNodeValue(pm, "Bankeinzug", False)
        }
    End Function

    ''' <summary>
    ''' Title and Key both hold the charge text without its "zzgl. " prefix, so "zzgl. Fracht"
    ''' becomes "Fracht". For the tax, the first Steuersatz whose SteuernAusgabeNBL contains
    ''' "Nebenleistungen" and "%" is split on spaces, and the first numeric token is used. For
    ''' example, "19 % Nebenleistungen" gives 19, kept as written and not divided by 100 as for
    ''' items. If nothing matches, Tax keeps its default.
    ''' </summary>
    Private Function GetNL(ByVal nl As Xml.XmlElement, ByVal Steuer As Xml.XmlElement)
        Dim Perk As IPlugin.Perk

        Perk.Title = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        Perk.Key = GetNodeValue(nl, "Nebenleistungen_Text").ToString.Replace("zzgl. ", "")
        Perk.Amount = GetNodeValue(nl, "Nebenleistungen_Betrag")
        If Not Steuer Is Nothing Then
            Dim st As String = ""
            Dim Steuers = Steuer.GetElementsByTagName("Steuersatz")
            For Each sw As Xml.XmlElement In Steuers
                If GetNodeValue(sw, "SteuernAusgabeNBL").ToString.Contains("Nebenleistungen") Then
                    st = GetNodeValue(sw, "SteuernAusgabeNBL")
                    If st.Contains("%") Then
                        For Each s As String In Split(st, " ")
                            If IsNumeric(s) Then
                                Perk.Tax = s
                                Return Perk
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return Perk
    End Function


    Private Function GetOrderItem(ByVal itemNode As Xml.XmlElement, steuer As Boolean)
        Dim Item As IPlugin.Item

        If itemNode Is Nothing Then
            Return Nothing
        End If
        ' Only a PositionNr of exactly "A" marks an alternative position; otherwise PosTyp keeps
        ' its default.
        If GetNodeValue(itemNode, "PositionNr") = "A" Then
            Item.PosTyp = IPlugin.PosTyp.Alternativposition
        End If
        Item.OrderQuantity = GetNodeValue(itemNode, "Menge", 0)
        Item.Einheit = GetNodeValue(itemNode, "Einheit")
        Item.ItemNo = GetNodeValue(itemNode, "Artikel_NR")
        Item.Matchcode = Item.ItemNo
        Item.Name = GetNodeValue(itemNode, "Artikel_Bezeichnung")
        Item.Desc = GetNodeValue(itemNode, "Artikel_Text")
        If String.IsNullOrEmpty(Item.Name) Then Item.Name = Item.Desc

        ' A percent string becomes a fraction: "19%" gives 19 / 100 = 0.19, rounded to four
        ' places. A missing tag gives 0.
        Item.Tax = Math.Round(CDbl(GetNodeValue(itemNode, "Ust-Proz", 0).ToString.Replace("%", "")) / 100, 4)
        Item.TaxAmount = GetNodeValue(itemNode, "Pos_Gesamt_UST", 0)
        Try
            ' Gross line price is the net line total, with parentheses removed, plus the line tax:
            ' "(20.00)" and 3.80 give 23.80. If the conversion fails, OrderPrice stays at its
            ' default.
            Item.OrderPrice = CDbl(GetNodeValue(itemNode, "Artikel_GSP", 0).ToString.Replace("(", "").Replace(")", "")) + Item.TaxAmount
        Catch ex As Exception

        End Try

        ' Gross unit price from the net one: 10 * (1 + 0.19) = 11.9.
        Item.Einzelpreis = GetNodeValue(itemNode, "Artikel_EZP", 0) * (1 + Item.Tax)


        ' Example: unit 11.9, quantity 2 and OrderPrice 21.42 give 23.8 - 21.42
        ' = 2.38.
        Item.DiscountAmount = Math.Round(Item.Einzelpreis * Item.OrderQuantity - Item.OrderPrice, 4)
        Item.EinzelpreisAusLexware = False

        Return Item
    End Function

    ''' <summary>
    ''' Each field first tries the separate tag and then a combined Kunde* variant.
    ''' </summary>
    Private Function GetAdress(ByVal adrEl As Xml.XmlElement)
        Dim result As IPlugin.Address


        result.Title = GetNodeValue(adrEl, "Anrede")
        If String.IsNullOrEmpty(result.Title) Then result.Title = GetNodeValue(adrEl, "KundeAnrede")

        result.Company = GetNodeValue(adrEl, "Firma")
        If String.IsNullOrEmpty(result.Company) Then result.Company = GetNodeValue(adrEl, "KundeFirma")

        result.FirstName = GetNodeValue(adrEl, "Vorname")
        result.LastName = GetNodeValue(adrEl, "Name")
        If String.IsNullOrEmpty(result.FirstName & result.LastName) Then
            Try
                ' The combined name is split at the first space: "X Y Z" gives first name "X" and
                ' last name "Y Z". With no space, index 1 throws, so the first name is set and the
                ' last name stays empty.
                result.FirstName = Split(GetNodeValue(adrEl, "KundeNameVorname"), " ", 2)(0)
                result.LastName = Split(GetNodeValue(adrEl, "KundeNameVorname"), " ", 2)(1)

            Catch ex As Exception

            End Try
        End If


        result.MiddleName = GetNodeValue(adrEl, "Zusatz")
        result.Ansprech = GetNodeValue(adrEl, "Ansprech")

        result.Street = GetNodeValue(adrEl, "Strasse")
        ' A house number is appended after a space when present.
        If GetNodeValue(adrEl, "Nr") <> "" Then result.Street &= " " & GetNodeValue(adrEl, "Nr")

        If String.IsNullOrEmpty(result.Street) Then result.Street = GetNodeValue(adrEl, "KundeStrasse")

        result.PostCode = GetNodeValue(adrEl, "PLZ")
        result.City = GetNodeValue(adrEl, "ORT")

        If String.IsNullOrEmpty(result.PostCode & result.City) Then
            Try
                ' Split the same way: "12345 Town" gives post code "12345" and city "Town". With
                ' no space, only the post code is filled.
                result.PostCode = Split(GetNodeValue(adrEl, "KundePLZ_ORT"), " ", 2)(0)
                result.City = Split(GetNodeValue(adrEl, "KundePLZ_ORT"), " ", 2)(1)

            Catch ex As Exception

            End Try
        End If
        result.Country = GetNodeValue(adrEl, "Land")
        result.Telephone = GetNodeValue(adrEl, "Telefon")
        result.eMail = GetNodeValue(adrEl, "Email")

        ' Only the value "JA" yields True; a missing tag reads as "" and gives False.
        result.SteuerbareUmsaetze = IIf(GetNodeValue(adrEl, "fSteuerbar") = "JA", True, False)

        Return result
    End Function

    ''' <summary>
    ''' Returns an Object: either defaultreturn or the decoded string. A missing element, no
    ''' matching tag or blank content returns the default. A single match returns its trimmed text.
    ''' With maxlength set, longer text is cut to that length and reported. More than one match logs
    ''' an error and returns the default.
    ''' </summary>
    Private Function GetNodeValue(ByVal orderNode As Xml.XmlElement, ByVal name As String, Optional ByVal defaultreturn As Object = "", Optional ByVal maxlength As Integer = -1)
        If orderNode Is Nothing Then
            Return defaultreturn
        End If
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' InnerXml keeps XML escapes such as "&amp;", and HtmlDecode turns them back, so
                ' "A &amp; B" gives "A & B". Child markup, if any, stays in the text.
                Dim res = HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                If Trim(res) = "" Then
                    Return defaultreturn
                Else
                    If maxlength = -1 Then
                        Return Trim(res)
                    Else
                        ' The length check and the cut use the untrimmed text, so the shortened
                        ' result is not trimmed.
                        If res.Length > maxlength Then
                            RaiseEvent Message(res & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                            Return res.Substring(0, maxlength)
                        Else
                            Return Trim(res)
                        End If
                    End If

                End If
            ' The count includes matches at any depth below the node, so the same tag in nested
            ' elements counts as a duplicate.
            Case Else
                er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                Return defaultreturn
        End Select

    End Function

End Class
