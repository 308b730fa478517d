' Converts between a stundenbericht XML time-report format and the program's order, customer and
' article data, in both directions. For import, Open loads the file into doc, ImportOrders walks
' every stundenbericht element, and GetOrder builds an Order with addresses, material positions
' and per-activity travel and work positions, reading all values through GetNodeValue; Close
' releases the document. For export, ExportOrders writes one stundenbericht file per order row
' using the tag names the import reads, and ExportKunden writes all customers as vCard-style XML.
' ExportArtikel writes a semicolon-separated article list whose tax rates are cached per product
' group in colTaxByWrGrp. Progress and results are reported through the Message and ProgressBar
' events.
Imports RenriRel.IPlugin
Imports System.Xml

Public Class XMLMeiapps

    ''' <summary>
    ''' Raised for every log entry. text is the message, icon selects success, info or error, and
    ''' zeile is an extra column that only ExportArtikel fills, with a time stamp and a code.
    ''' </summary>
    Public Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' The export routines raise it once with inc 0 and the row count as max, then once per row
    ''' with inc 1, so a handler can treat inc as a step to add.
    ''' </summary>
    Public Event ProgressBar(max As Integer, inc As Integer)

    ''' <summary>
    ''' Cache of tax percentages keyed by product group number. taxByWarengrpNr fills it on demand
    ''' and it lives as long as the instance, so repeated exports reuse earlier lookups.
    ''' </summary>
    Dim colTaxByWrGrp As New Collection

    ''' <summary>
    ''' Parsed import file. Open sets it, Close clears it, and ImportOrders needs it loaded.
    ''' </summary>
    Dim doc As XmlDocument

    ''' <summary>
    ''' Loads the whole file into memory. A missing file or malformed XML surfaces as an exception
    ''' from XmlDocument.Load rather than as False, so the return value is True whenever the call
    ''' returns.
    ''' </summary>
    Public Function Open(file As String) As Boolean
        doc = New XmlDocument
        doc.Load(file)
        Return True
    End Function

    ''' <summary>
    ''' Only drops the reference; ImportOrders must not run again until Open has loaded a new file.
    ''' </summary>
    Public Sub Close()
        doc = Nothing
    End Sub

    ''' <summary>
    ''' Returns one Order per stundenbericht element, in document order; a file without such
    ''' elements yields an empty collection.
    ''' </summary>
    Public Function ImportOrders() As Collection

        Dim colOrders As New Collection

        ' GetElementsByTagName searches all descendants, so reports nested anywhere below the root
        ' are found, not only direct children.
        Dim nl As XmlNodeList = doc.GetElementsByTagName("stundenbericht")
        ' The main form's progress bar is sized to the report count here and advanced once per
        ' report, independently of the ProgressBar event.
        frmMain.barLines.Maximum = nl.Count
        Dim order
        For Each el As XmlElement In nl
            frmMain.barLines.Value += 1
            order = GetOrder(el)
            If order IsNot Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                colOrders.Add(order)
            Else
                ' er is also set by GetNodeValue when a tag repeats; the loop carries on with the
                ' next report.
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next

        Return colOrders
    End Function

    ''' <summary>
    ''' Builds an order from one stundenbericht element in a fixed sequence: addresses, then header
    ''' and footer texts, number and date, then item positions, and finally the customer number. The
    ''' customer number comes last because its fallback depends on the billing address already being
    ''' filled.
    ''' </summary>
    Private Function GetOrder(OrderNode As XmlElement)

        Dim neworder As New Order

        ' The (0) index takes the first matching entry. If there is none, the XmlNodeList indexer
        ' yields Nothing and GetAdress returns Nothing for that address.
        neworder.BillingAddress = GetAdress(OrderNode.GetElementsByTagName("rechnungsadresseAdressbucheintrag")(0))
        neworder.ShippingAddress = GetAdress(OrderNode.GetElementsByTagName("ausfuehrungsortAdressbucheintrag")(0))

        ' The free-text billing address sits in its own tag "rechnungsadresse".
        ' GetElementsByTagName matches whole names, so the "rechnungsadresseAdressbucheintrag"
        ' entry doesn't count as a duplicate. The text becomes a labelled prefix above the work
        ' description, separated from it by a blank line.
        If Not String.IsNullOrEmpty(GetNodeValue(OrderNode, "rechnungsadresse", "")) Then
            neworder.OrderInfoVor = "Rechnungsadresse: " & vbCrLf & GetNodeValue(OrderNode, "rechnungsadresse", "") & vbCrLf & vbCrLf
        End If
        neworder.OrderInfoVor &= GetNodeValue(OrderNode, "arbeiten", "")
        neworder.OrderInfoNach = GetNodeValue(OrderNode, "fussnote", "")

        ' The report number serves as both ID and order number.
        neworder.ID = GetNodeValue(OrderNode, "berichtNr", "")
        neworder.OrderNumber = GetNodeValue(OrderNode, "berichtNr", "")

        neworder.Ordertype = Ordertype.AuswahlCombobox
        ' The direct child "datum" is used when IsDate accepts its text, otherwise the current
        ' time; the delivery date receives the same choice.
        neworder.OrderDate = IIf(IsDate(OrderNode("datum").InnerText), OrderNode("datum").InnerText, Now)
        neworder.OrderDeliveryDate = IIf(IsDate(OrderNode("datum").InnerText), OrderNode("datum").InnerText, Now)
        neworder.Items = New Collection

        'Manifeste
        Dim NS As XmlNodeList = OrderNode.GetElementsByTagName("materialeintrag")
        Dim newitem
        ' Material entries keep their XML order. GetOrderItem returns Nothing for heading entries,
        ' and those are skipped.
        For Each item As XmlElement In NS
            newitem = GetOrderItem(item)
            If newitem IsNot Nothing Then
                neworder.Items.Add(newitem)
            End If
        Next

        'Arbeitszeiten
        NS = OrderNode.GetElementsByTagName("taetigkeit")
        ' Each activity can yield up to three positions in the fixed order outward travel, working
        ' time, return travel. Any of them with quantity zero comes back as Nothing and is left
        ' out.
        For Each item As XmlElement In NS
            newitem = GetOrderLohnItemAnfahrt(item)
            If newitem IsNot Nothing Then
                neworder.Items.Add(newitem)
            End If
            newitem = GetOrderLohnItem(item)
            If newitem IsNot Nothing Then
                neworder.Items.Add(newitem)
            End If
            newitem = GetOrderLohnItemAbfahrt(item)
            If newitem IsNot Nothing Then
                neworder.Items.Add(newitem)
            End If
        Next

        ' With the default-customer option on, the number from the billing entry's "nr" tag wins.
        ' The profile default applies only when that number is empty and company, first name, last
        ' name and city of the billing address are all empty. Concatenating the four fields and
        ' testing the result for empty checks them all at once.
        If selectedProfile.OrderClientIdDefaultChk Then
            neworder.CustomerID = GetNodeValue(OrderNode.GetElementsByTagName("rechnungsadresseAdressbucheintrag")(0), "nr", "")
            If String.IsNullOrEmpty(neworder.CustomerID) And
                String.IsNullOrEmpty(neworder.BillingAddress.City + neworder.BillingAddress.Company + neworder.BillingAddress.FirstName + neworder.BillingAddress.LastName) Then
                'Falls keine Rechnungsadresse angegeben ist, wird die Standard-KundenId verwendet
                neworder.CustomerID = selectedProfile.OrderClientIdDefault
            End If

        Else
            ' Without the option, the number comes from the billing entry alone and may stay
            ' empty.
            neworder.CustomerID = GetNodeValue(OrderNode.GetElementsByTagName("rechnungsadresseAdressbucheintrag")(0), "nr", "")
        End If

        Return neworder
    End Function


    ''' <summary>
    ''' Builds the outward travel position of one activity. The quantity comes from nurZiffern and
    ''' the unit from keineZiffern applied to "fahrzeit", so "2,5 h" gives quantity 2.5 and unit
    ''' "h".
    ''' </summary>
    Private Function GetOrderLohnItemAnfahrt(itemNode As XmlElement)

        If itemNode Is Nothing Then Return Nothing

        Dim newitem As New Item
        newitem.Name = "Anfahrt " & GetNodeValue(itemNode, "name", "")
        newitem.OrderQuantity = Val(nurZiffern(GetNodeValue(itemNode, "fahrzeit", "")).ToString.Replace(",", "."))
        newitem.Einheit = keineZiffern(GetNodeValue(itemNode, "fahrzeit", ""))
        newitem.Tax = selectedProfile.Standardsteuer


        ' Without a flat travel fee, the price is the hourly rate times the quantity plus the
        ' distance flat rate, both grossed up by the tax percentage and rounded to four decimals.
        ' Example with rate 40, distance flat rate 10, tax 19 and 2.5 hours: unit price 40*1.19 +
        ' 10*1.19 = 59.5, and total 40*1.19*2.5 + 11.9 = 130.9. Val of an empty tag is 0, so
        ' missing amounts contribute nothing.
        If Val(GetNodeValue(itemNode, "anfahrtpauschale", "")) = 0 Then
            newitem.Einzelpreis = Math.Round(Val(GetNodeValue(itemNode, "fahrzeitStundensatz", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100)) _
                                + Math.Round(Val(GetNodeValue(itemNode, "fahrstreckePauschale", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100)), 4), 4)

            newitem.OrderPrice = Math.Round(Val(GetNodeValue(itemNode, "fahrzeitStundensatz", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100)) * newitem.OrderQuantity _
                                + Math.Round(Val(GetNodeValue(itemNode, "fahrstreckePauschale", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100)), 4), 4)
        Else
            ' With a flat travel fee, the fee text is appended to the name and the position
            ' becomes one unit of "Pauschale"; no price is set in this branch.
            newitem.Name += ", " & GetNodeValue(itemNode, "anfahrtpauschale", "")
            newitem.Name += ", " & GetNodeValue(itemNode, "anfahrtpauschale", "")
            newitem.OrderQuantity = 1
            newitem.Einheit = "Pauschale"
        End If


        newitem.PosTyp = PosTyp.Manuelle_Position

        ' A zero quantity, as from an empty "fahrzeit" with no flat fee, drops the position by
        ' returning Nothing.
        If newitem.OrderQuantity = 0 Then Return Nothing
        Return newitem

    End Function

    ''' <summary>
    ''' Return-trip counterpart that reads "fahrzeitAb". It sets no prices at all, and the flat fee
    ''' replaces quantity and unit only when its value is greater than zero.
    ''' </summary>
    Private Function GetOrderLohnItemAbfahrt(itemNode As XmlElement)

        If itemNode Is Nothing Then Return Nothing

        Dim newitem As New Item
        newitem.Name = "Abfahrt " & GetNodeValue(itemNode, "name", "")
        newitem.OrderQuantity = Val(nurZiffern(GetNodeValue(itemNode, "fahrzeitAb", "")).ToString.Replace(",", "."))
        newitem.Einheit = keineZiffern(GetNodeValue(itemNode, "fahrzeitAb", ""))
        newitem.Tax = selectedProfile.Standardsteuer


        ' Val reads leading numeric text, so "15 EUR" counts as 15. Text that starts with letters
        ' counts as 0 and keeps the time-based quantity.
        If Val(GetNodeValue(itemNode, "abfahrtpauschale", "")) > 0 Then
            newitem.Name &= GetNodeValue(itemNode, "abfahrtpauschale", "")
            newitem.Name &= GetNodeValue(itemNode, "abfahrtpauschale", "")
            newitem.OrderQuantity = 1
            newitem.Einheit = "Pauschale"
        End If

        newitem.PosTyp = PosTyp.Manuelle_Position

        If newitem.OrderQuantity = 0 Then Return Nothing
        Return newitem

    End Function

    ''' <summary>
    ''' Working-time position. Quantity and unit are split from "arbeitszeit" as in the travel
    ''' positions. Prices are the hourly rate grossed up by the profile's standard tax, given per
    ''' hour and as a total for the quantity, without rounding. Example: rate 50, tax 19 and 3 hours
    ''' give 59.5 and 178.5.
    ''' </summary>
    Private Function GetOrderLohnItem(itemNode As XmlElement)

        If itemNode Is Nothing Then Return Nothing

        Dim newitem As New Item
        newitem.Name = "Arbeitszeit " & GetNodeValue(itemNode, "name", "")
        newitem.OrderQuantity = Val(nurZiffern(GetNodeValue(itemNode, "arbeitszeit", "")).ToString.Replace(",", "."))
        newitem.Einheit = keineZiffern(GetNodeValue(itemNode, "arbeitszeit", ""))
        newitem.Tax = selectedProfile.Standardsteuer


        newitem.Einzelpreis = Val(GetNodeValue(itemNode, "arbeitszeitStundensatz", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100))
        newitem.OrderPrice = Val(GetNodeValue(itemNode, "arbeitszeitStundensatz", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100)) * newitem.OrderQuantity

        newitem.PosTyp = PosTyp.Manuelle_Position

        If newitem.OrderQuantity = 0 Then Return Nothing
        Return newitem
    End Function

    ''' <summary>
    ''' Material position from one materialeintrag. An entry with a non-empty "ueberschrift" is
    ''' treated as a heading and yields Nothing.
    ''' </summary>
    Private Function GetOrderItem(itemNode As XmlElement)

        Dim newitem As New Item

        If itemNode Is Nothing Then Return Nothing

        If Not String.IsNullOrEmpty(GetNodeValue(itemNode, "ueberschrift")) Then Return Nothing


        newitem.Name = GetNodeValue(itemNode, "bezeichnung")
        newitem.Matchcode = GetNodeValue(itemNode, "artikelnr")
        newitem.ItemNo = GetNodeValue(itemNode, "artikelnr")
        ' Decimal commas become dots because Val only accepts the dot, so "1,5" becomes 1.5.
        newitem.OrderQuantity = Val(GetNodeValue(itemNode, "menge", "").ToString.Replace(",", "."))
        newitem.Einheit = GetNodeValue(itemNode, "verpackungseinheit")
        ' An empty tax tag falls back to the profile's standard rate; otherwise the entry's own
        ' rate grosses up the prices below.
        If GetNodeValue(itemNode, "steuersatz", "") = "" Then
            newitem.Tax = selectedProfile.Standardsteuer
        Else
            newitem.Tax = Val(GetNodeValue(itemNode, "steuersatz", "").ToString.Replace(",", "."))
        End If


        ' Both prices arrive net and are grossed up, so 10.00 at 7 percent gives 10.7. gesamtpreis
        ' is taken as given and not recomputed from the quantity.
        newitem.Einzelpreis = Val(GetNodeValue(itemNode, "einzelpreis", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100))
        newitem.OrderPrice = Val(GetNodeValue(itemNode, "gesamtpreis", "").ToString.Replace(",", ".")) * (1 + (newitem.Tax / 100))

        Return newitem

    End Function

    ''' <summary>
    ''' Maps one address-book entry to an Address. Absent tags become empty strings through
    ''' GetNodeValue's default, and a Nothing element gives Nothing.
    ''' </summary>
    Private Function GetAdress(el As XmlElement)

        If el Is Nothing Then Return Nothing

        Dim adress As New Address

        adress.Company = GetNodeValue(el, "firma")
        adress.Title = GetNodeValue(el, "anrede")
        adress.FirstName = GetNodeValue(el, "vorname")
        adress.LastName = GetNodeValue(el, "name")
        adress.Street = GetNodeValue(el, "strasseHausnr")
        adress.PostCode = GetNodeValue(el, "plz")
        adress.City = GetNodeValue(el, "ort")
        adress.Country = GetNodeValue(el, "land")
        adress.Telephone = GetNodeValue(el, "telefon")
        adress.Telefax = GetNodeValue(el, "telefax")
        adress.eMail = GetNodeValue(el, "mail")
        adress.Web = GetNodeValue(el, "web")
        ' The taxable flag is only set to True here, never cleared; the export always writes 1
        ' into this tag.
        If GetNodeValue(el, "mwst") > 0 Then
            adress.SteuerbareUmsaetze = True
        End If

        Return adress
    End Function

    ''' <summary>
    ''' Reads the text of tag name below orderNode. Every missing, empty or ambiguous case returns
    ''' defaultreturn, so callers can test against "" without knowing which case occurred.
    ''' </summary>
    Private Function GetNodeValue(orderNode As XmlElement, name As String, Optional defaultreturn As Object = "", Optional maxlength As Integer = -1)

        If orderNode Is Nothing Then Return defaultreturn

        ' The count includes nested descendants, so a single match is read wherever it sits.
        Select Case orderNode.GetElementsByTagName(name).Count
            Case 0
                Return defaultreturn
            Case 1
                ' InnerXml keeps escaped entities, which HtmlDecode turns back into characters, so
                ' "&amp;" becomes "&".
                Dim txt As String = System.Web.HttpUtility.HtmlDecode(orderNode.GetElementsByTagName(name)(0).InnerXml)
                ' Whitespace-only text counts as empty.
                If Trim(txt) = "" Then
                    Return defaultreturn
                ElseIf maxlength = -1 Then
                    Return Trim(txt)
                Else
                    ' When maxlength is given and exceeded, the untrimmed text is cut to maxlength
                    ' characters and a notice is logged. Shorter text is trimmed as in the
                    ' unlimited case. No call in this class passes maxlength.
                    If txt.Length > maxlength Then
                        RaiseEvent Message(txt & " ist für Lexware zu lang, wird auf " & maxlength & " gekürzt", "", frmTransferImport.LogIcons.Info)
                        Return txt.Substring(0, maxlength)
                    Else
                        Return Trim(txt)
                    End If
                End If
            ' More than one match logs an error and returns the default.
            Case Else
                er = True
                RaiseEvent Message(name & " ist " & orderNode.GetElementsByTagName(name).Count & "x vorhanden", "", frmTransferImport.LogIcons.Error)
                Return defaultreturn
        End Select

    End Function

    ''' <summary>
    ''' Writes one order as a stundenbericht file, using the tag names that ImportOrders and
    ''' GetOrder read. Header values come from rowOrder, then one materialeintrag per row of
    ''' dtOrderitems, then the totals and the date.
    ''' </summary>
    Public Sub ExportOrders(rowOrder As DataRow, dtOrderitems As DataTable, FirmaAdress As String)

        Dim xml As New XmlDocument
        Dim xmlDec As XmlDeclaration
        Dim rootNode As XmlNode
        Dim positionnr As Integer = 1

        xmlDec = xml.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        ' CreateNode with an empty namespace URI gives a plain element without a namespace.
        rootNode = xml.CreateNode("element", "stundenbericht", "")

        rootNode.AppendChild(CreateNodetext(xml, "applikation", "org.meiapps.Montagebericht"))
        rootNode.AppendChild(CreateNodetext(xml, "auftragnehmerAdresse", FirmaAdress))
        ' The contractor contact tags and the footnote are written empty.
        rootNode.AppendChild(CreateNodetext(xml, "auftragnehmerTelefon", ""))
        rootNode.AppendChild(CreateNodetext(xml, "auftragnehmerFax", ""))
        rootNode.AppendChild(CreateNodetext(xml, "auftragnehmerMail", ""))
        rootNode.AppendChild(CreateNodetext(xml, "auftragnehmerWWW", ""))
        rootNode.AppendChild(CreateNodetext(xml, "fussnote", ""))
        ' The billing address goes out twice: as one line of text in "rechnungsadresse" and as a
        ' structured address-book entry.
        rootNode.AppendChild(CreateNodetext(xml, "rechnungsadresse", CreateAdressText(rowOrder, "Anschrift")))
        rootNode.AppendChild(CreateNodetext(xml, "rechnungsadresseMail", rowOrder("Anschrift_Email")))
        rootNode.AppendChild(CreateRechnungsadresseNode(xml, rowOrder))
        rootNode.AppendChild(CreateNodetext(xml, "ausfuehrungsort", CreateAdressText(rowOrder, "Liefer")))
        rootNode.AppendChild(CreateAusfuehrungsortNode(xml, rowOrder))

        rootNode.AppendChild(CreateSingleNode(xml, rowOrder, "berichtNr", "AuftragsNr"))
        rootNode.AppendChild(CreateNodetext(xml, "arbeiten", rowOrder("Texte_Kopftext")))
        ' The header text goes to "arbeiten" and the footer text to "material".
        rootNode.AppendChild(CreateNodetext(xml, "material", rowOrder("Texte_Fusstext")))

        ' Position numbers count only rows whose PosTyp is not 9; such rows get an empty
        ' "position" tag. A PosTyp sequence 1, 9, 1 gives "Pos. 1", empty, "Pos. 2".
        For Each r As DataRow In dtOrderitems.Rows
            rootNode.AppendChild(CreateOrderitemNode(xml, r, positionnr))
            If r("PosTyp") <> 9 Then positionnr += 1
        Next

        rootNode.AppendChild(CreateSingleNode(xml, rowOrder, "gesamtpreisNetto", "Summen_netto_haupt"))
        rootNode.AppendChild(CreateSingleNode(xml, rowOrder, "steuer", "Summen_ust_gesamt"))
        rootNode.AppendChild(CreateSingleNode(xml, rowOrder, "gesamtpreisBrutto", "Summen_brutto_haupt"))
        rootNode.AppendChild(CreateSingleNode(xml, rowOrder, "datum", "Datum_erfassung"))


        Dim newItem As XmlNode
        Dim el As XmlElement
        ' The new document has no root yet, so DocumentElement is Nothing, and InsertBefore with a
        ' Nothing reference appends the declaration. The root is appended after it, which keeps
        ' the declaration first as XML requires.
        el = xml.DocumentElement
        'inserts XML Declaration in Xml before root element.
        newItem = xml.InsertBefore(xmlDec, el)
        xml.AppendChild(rootNode)

        ' Looks up the short label of the order's number range. Single quotes are doubled so the
        ' value stays one SQL string literal.
        Dim kennungKurz As String = lc.GetValue("SELECT Bezeichnung_Kurz FROM FK_Nummerkreis WHERE Kennung = '" & rowOrder("AuftragsKennung").ToString.Replace("'", "''") & "'")


        ' The file name is the short label directly followed by the order number plus ".xml",
        ' inside the configured export directory. An existing file of that name is overwritten.
        xml.Save(rw.Read("ExportDir") & "\" & kennungKurz & rowOrder("AuftragsNr") & ".xml")
        RaiseEvent Message("Auftrag " & rowOrder("AuftragsNr") & " erfolgreich in Datei '" & kennungKurz & rowOrder("AuftragsNr") & ".xml' exportiert", "", frmTransferImport.LogIcons.Success)

    End Sub
    ''' <summary>
    ''' A DBNull or an empty string counts as no value. Other objects are converted to text for
    ''' String.IsNullOrEmpty, so a numeric zero still counts as a value.
    ''' </summary>
    Private Function HasValue(o)

        If IsDBNull(o) Then
            Return False
        ElseIf String.IsNullOrEmpty(o) Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Joins the present address parts of the column group praefix ("Anschrift" or "Liefer") into
    ''' one line, in the order company, first name, name, street, house number, postcode, city. Each
    ''' part is followed by a space and the house number also gets one in front, so street
    ''' "Hauptstr." and number "5" give "Hauptstr.  5". The final Trim removes only the outer
    ''' spaces.
    ''' </summary>
    Function CreateAdressText(row As DataRow, praefix As String) As String
        Dim s As String = ""
        If HasValue(row(praefix & "_Firma")) Then
            s &= row(praefix & "_Firma") & " "
        End If
        If HasValue(row(praefix & "_Vorname")) Then
            s &= row(praefix & "_Vorname") & " "
        End If
        If HasValue(row(praefix & "_Name")) Then
            s &= row(praefix & "_Name") & " "
        End If
        If HasValue(row(praefix & "_Strasse")) Then
            s &= row(praefix & "_Strasse") & " "
        End If
        If HasValue(row(praefix & "_HausNr")) Then
            s &= " " & row(praefix & "_HausNr") & " "
        End If
        If HasValue(row(praefix & "_Plz")) Then
            s &= row(praefix & "_Plz") & " "
        End If
        If HasValue(row(praefix & "_Ort")) Then
            s &= row(praefix & "_Ort") & " "
        End If

        s = Trim(s)

        Return s
    End Function

    ''' <summary>
    ''' Empty or Nothing text leaves an empty element. Setting InnerText escapes markup characters,
    ''' which the import's HtmlDecode reverses.
    ''' </summary>
    Function CreateNodetext(xml As XmlDocument, elementname As String, nodetext As String) As XmlNode

        Dim newItem As XmlNode
        newItem = xml.CreateNode("element", elementname, "")
        If Not String.IsNullOrEmpty(nodetext) Then
            newItem.InnerText = nodetext
        End If

        Return newItem
    End Function

    ''' <summary>
    ''' Copies column rowname into a new element, leaving it empty for DBNull or an empty value.
    ''' Non-string values are converted to text implicitly, so numbers and dates take the current
    ''' culture's format.
    ''' </summary>
    Function CreateSingleNode(xml As XmlDocument, row As DataRow, elementname As String, rowname As String) As XmlNode

        Dim newItem As XmlNode
        newItem = xml.CreateNode("element", elementname, "")

        If HasValue(row(rowname)) Then
            newItem.InnerText = row(rowname)
        End If


        Return newItem

    End Function

    ''' <summary>
    ''' Writes one order item with the child tags GetOrderItem reads, plus "position" and an
    ''' always-empty "ort". The description prefers the article name and falls back to the position
    ''' text.
    ''' </summary>
    Function CreateOrderitemNode(xml As XmlDocument, row As DataRow, pos As Int32) As XmlNode


        Dim newItem As XmlNode
        Dim childitem As XmlNode

        newItem = xml.CreateNode("element", "materialeintrag", "")

        childitem = xml.CreateNode("element", "bezeichnung", "")
        If HasValue(row("Artikel_Bezeichnung")) Then
            childitem.InnerText = row("Artikel_Bezeichnung")
        ElseIf HasValue(row("PosText")) Then
            childitem.InnerText = row("PosText")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "artikelnr", "")
        If HasValue(row("ArtikelNr")) Then
            childitem.InnerText = row("ArtikelNr")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "menge", "")
        If HasValue(row("Artikel_Menge")) Then
            childitem.InnerText = row("Artikel_Menge")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "verpackungseinheit", "")
        If HasValue(row("Artikel_Einheit")) Then
            childitem.InnerText = row("Artikel_Einheit")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "einzelpreis", "")
        If HasValue(row("Summen_preis")) Then
            ' The net unit price and net line total are written as stored; the import grosses them
            ' up using "steuersatz".
            childitem.InnerText = row("Summen_preis")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "gesamtpreis", "")
        If HasValue(row("Summen_netto")) Then
            childitem.InnerText = row("Summen_netto")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "steuersatz", "")
        If HasValue(row("Summen_ust_proz")) Then
            childitem.InnerText = row("Summen_ust_proz")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "position", "")
        If row("PosTyp") <> 9 Then
            childitem.InnerText = "Pos. " & pos
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "ort", "")
        newItem.AppendChild(childitem)

        Return newItem
    End Function

    ''' <summary>
    ''' Structured address of the place of work. The delivery columns are used when any of company,
    ''' name, first name, postcode or city is filled; otherwise the whole entry comes from the
    ''' billing columns, so fields from the two groups are never mixed.
    ''' </summary>
    Function CreateAusfuehrungsortNode(xml As XmlDocument, row As DataRow) As XmlNode

        Dim newItem As XmlNode
        Dim childitem As XmlNode

        Dim prefix As String
        If String.IsNullOrEmpty(row("Liefer_Firma") &
                                row("Liefer_Name") &
                                row("Liefer_Vorname") &
                                row("Liefer_Plz") &
                                row("Liefer_Ort")) Then
            prefix = "Anschrift"
        Else
            prefix = "Liefer"
        End If


        ' "nr" and "matchcode" stay empty here, unlike in the billing entry.
        newItem = xml.CreateNode("element", "ausfuehrungsortAdressbucheintrag", "")

        childitem = xml.CreateNode("element", "nr", "")
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "matchcode", "")
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "firma", "")
        If HasValue(row(prefix & "_Firma")) Then
            childitem.InnerText = row(prefix & "_Firma")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "anrede", "")
        If HasValue(row(prefix & "_Anrede")) Then
            childitem.InnerText = row(prefix & "_Anrede")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "vorname", "")
        If HasValue(row(prefix & "_Vorname")) Then
            childitem.InnerText = row(prefix & "_Vorname")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "name", "")
        If HasValue(row(prefix & "_Name")) Then
            childitem.InnerText = row(prefix & "_Name")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "strasseHausnr", "")
        If HasValue(row(prefix & "_Strasse")) Then
            childitem.InnerText = row(prefix & "_Strasse")
        End If
        ' The house number is appended after a space, so a row with only a house number gives " 5"
        ' with a leading space.
        If HasValue(row(prefix & "_HausNr")) Then
            childitem.InnerText &= " " & row(prefix & "_HausNr")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "plz", "")
        If HasValue(row(prefix & "_Plz")) Then
            childitem.InnerText = row(prefix & "_Plz")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "ort", "")
        If HasValue(row(prefix & "_Ort")) Then
            childitem.InnerText = row(prefix & "_Ort")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "land", "")
        If HasValue(row(prefix & "_Land")) Then
            childitem.InnerText = row(prefix & "_Land")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "telefon", "")
        If HasValue(row(prefix & "_Tel1")) Then
            childitem.InnerText = row(prefix & "_Tel1")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "telefax", "")
        If HasValue(row(prefix & "_Fax")) Then
            childitem.InnerText = row(prefix & "_Fax")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "mail", "")
        If HasValue(row(prefix & "_Email")) Then
            childitem.InnerText = row(prefix & "_Email")
        End If
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "web", "")
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "mwst", "")
        ' "mwst" is always 1, which GetAdress reads as taxable.
        childitem.InnerText = 1
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "zahlungszielTageMitSkonto", "")
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "zahlungszielTageOhneSkonto", "")
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "zahlungszielSkontosatz", "")
        newItem.AppendChild(childitem)

        Return newItem
    End Function

    ''' <summary>
    ''' Structured billing entry. It also carries the customer number and matchcode, and GetOrder
    ''' reads the "nr" tag back as the customer ID.
    ''' </summary>
    Function CreateRechnungsadresseNode(xml As XmlDocument, row As DataRow) As XmlNode

        Dim newItem As XmlNode
        Dim childitem As XmlNode

        newItem = xml.CreateNode("element", "rechnungsadresseAdressbucheintrag", "")

        childitem = xml.CreateNode("element", "nr", "")
        If HasValue(row("KundenNr")) Then
            childitem.InnerText = row("KundenNr")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "matchcode", "")
        If HasValue(row("KundenMatchcode")) Then
            childitem.InnerText = row("KundenMatchcode")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "firma", "")
        If HasValue(row("Anschrift_Firma")) Then
            childitem.InnerText = row("Anschrift_Firma")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "anrede", "")
        If HasValue(row("Anschrift_Anrede")) Then
            childitem.InnerText = row("Anschrift_Anrede")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "vorname", "")
        If HasValue(row("Anschrift_Vorname")) Then
            childitem.InnerText = row("Anschrift_Vorname")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "name", "")
        If HasValue(row("Anschrift_Name")) Then
            childitem.InnerText = row("Anschrift_Name")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "strasseHausnr", "")
        If HasValue(row("Anschrift_Strasse")) Then
            childitem.InnerText = row("Anschrift_Strasse")
        End If
        If HasValue(row("Anschrift_HausNr")) Then
            childitem.InnerText &= " " & row("Anschrift_HausNr")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "plz", "")
        If HasValue(row("Anschrift_Plz")) Then
            childitem.InnerText = row("Anschrift_Plz")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "ort", "")
        If HasValue(row("Anschrift_Ort")) Then
            childitem.InnerText = row("Anschrift_Ort")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "land", "")
        If HasValue(row("Anschrift_Land")) Then
            childitem.InnerText = row("Anschrift_Land")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "telefon", "")
        If HasValue(row("Anschrift_Tel1")) Then
            childitem.InnerText = row("Anschrift_Tel1")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "telefax", "")
        If HasValue(row("Anschrift_Fax")) Then
            childitem.InnerText = row("Anschrift_Fax")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "mail", "")
        If HasValue(row("Anschrift_Email")) Then
            childitem.InnerText = row("Anschrift_Email")
        End If
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "web", "")
        newItem.AppendChild(childitem)

        childitem = xml.CreateNode("element", "mwst", "")
        childitem.InnerText = 1
        newItem.AppendChild(childitem)

        ' The payment-term tags are written empty.
        childitem = xml.CreateNode("element", "zahlungszielTageMitSkonto", "")
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "zahlungszielTageOhneSkonto", "")
        newItem.AppendChild(childitem)
        childitem = xml.CreateNode("element", "zahlungszielSkontosatz", "")
        newItem.AppendChild(childitem)

        Return newItem

    End Function


    ''' <summary>
    ''' Writes every customer row as one vcard under a "vcards" root that carries the vCard 4.0
    ''' namespace URI. The file is saved as "adressbuch", without an extension, in the export
    ''' directory. Returns True once saved; errors while building or saving propagate as exceptions.
    ''' </summary>
    Public Function ExportKunden(dt As DataTable) As Boolean

        RaiseEvent Message("Exportiere Kundendaten", "", frmTransferImport.LogIcons.Info)
        RaiseEvent ProgressBar(dt.Rows.Count, 0)

        Dim xml As New XmlDocument
        Dim xmlDec As XmlDeclaration
        Dim rootNode As XmlNode

        xmlDec = xml.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        rootNode = xml.CreateNode("element", "vcards", "urn:ietf:params:xml:ns:vcard-4.0")

        For Each r As DataRow In dt.Rows
            rootNode.AppendChild(CreateVcardNode(r, xml))
            RaiseEvent ProgressBar(dt.Rows.Count, 1)
        Next

        Dim newItem As XmlNode
        Dim el As XmlElement
        ' Same ordering as in ExportOrders: the declaration goes in first, then the root.
        el = xml.DocumentElement
        'inserts XML Declaration in Xml before root element.
        newItem = xml.InsertBefore(xmlDec, el)
        xml.AppendChild(rootNode)
        xml.Save(rw.Read("ExportDir") & "\adressbuch")

        RaiseEvent Message("Kundendaten erfolgreich exportiert", "", frmTransferImport.LogIcons.Success)

        Return True
    End Function

    ''' <summary>
    ''' Builds one vcard element. "n", "adr", "x-nr", "categories" and "x-steuer" are always
    ''' present, possibly with empty children. Organisation, phone, email, payment-term and
    ''' matchcode entries appear only when their column has a value.
    ''' </summary>
    Private Function CreateVcardNode(row As DataRow, xml As XmlDocument) As XmlNode

        Dim rootnode As XmlNode
        Dim maincode As XmlNode
        Dim drittnode As XmlNode
        Dim viertnode As XmlNode

        rootnode = xml.CreateNode("element", "vcard", "")

        maincode = xml.CreateNode("element", "n", "")
        drittnode = xml.CreateNode("element", "surname", Nothing)
        If HasValue(row("Anschrift_Name")) Then
            drittnode.InnerText = row("Anschrift_Name")
        End If
        maincode.AppendChild(drittnode)
        drittnode = xml.CreateNode("element", "given", "")
        If HasValue(row("Anschrift_Vorname")) Then
            ' When a salutation is present, it goes in front of the given name, separated by a
            ' space.
            drittnode.InnerText = IIf(
                String.IsNullOrEmpty(row("Anschrift_Anrede")), "", row("Anschrift_Anrede") & " ") & row("Anschrift_Vorname")
        End If
        maincode.AppendChild(drittnode)
        rootnode.AppendChild(maincode)

        If HasValue(row("Anschrift_Firma")) Then
            maincode = xml.CreateNode("element", "org", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("Anschrift_Firma")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If


        maincode = xml.CreateNode("element", "adr", "")
        drittnode = xml.CreateNode("element", "street", "")
        If HasValue(row("Anschrift_Strasse")) Then
            drittnode.InnerText = row("Anschrift_Strasse") & IIf(
                String.IsNullOrEmpty(row("Anschrift_HausNr")), "", " " & row("Anschrift_HausNr"))
        End If
        maincode.AppendChild(drittnode)
        drittnode = xml.CreateNode("element", "locality", "")
        If HasValue(row("Anschrift_Ort")) Then
            drittnode.InnerText = row("Anschrift_Ort")
        End If
        maincode.AppendChild(drittnode)
        drittnode = xml.CreateNode("element", "code", "")
        If HasValue(row("Anschrift_Plz")) Then
            drittnode.InnerText = row("Anschrift_Plz")
        End If
        maincode.AppendChild(drittnode)
        rootnode.AppendChild(maincode)

        ' Each phone kind becomes its own "tel" entry, with a type parameter (voice, cell or fax)
        ' and the number prefixed by a label inside "uri".
        If HasValue(row("Anschrift_Tel1")) Then
            maincode = xml.CreateNode("element", "tel", "")
            drittnode = xml.CreateNode("element", "parameters", "")
            viertnode = xml.CreateNode("element", "type", "")
            viertnode.InnerText = "voice"
            drittnode.AppendChild(viertnode)
            maincode.AppendChild(drittnode)
            drittnode = xml.CreateNode("element", "uri", "")
            drittnode.InnerText = "Tel: " & row("Anschrift_Tel1")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        If HasValue(row("Anschrift_MobilTel")) Then
            maincode = xml.CreateNode("element", "tel", "")
            drittnode = xml.CreateNode("element", "parameters", "")
            viertnode = xml.CreateNode("element", "type", "")
            viertnode.InnerText = "cell"
            drittnode.AppendChild(viertnode)
            maincode.AppendChild(drittnode)
            drittnode = xml.CreateNode("element", "uri", "")
            drittnode.InnerText = "Mobil: " & row("Anschrift_MobilTel")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        If HasValue(row("Anschrift_Fax")) Then
            maincode = xml.CreateNode("element", "tel", "")
            drittnode = xml.CreateNode("element", "parameters", "")
            viertnode = xml.CreateNode("element", "type", "")
            viertnode.InnerText = "fax"
            drittnode.AppendChild(viertnode)
            maincode.AppendChild(drittnode)
            drittnode = xml.CreateNode("element", "uri", "")
            drittnode.InnerText = "Fax: " & row("Anschrift_Fax")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        If HasValue(row("Anschrift_Email")) Then
            maincode = xml.CreateNode("element", "email", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("Anschrift_Email")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        maincode = xml.CreateNode("element", "x-nr", "")
        drittnode = xml.CreateNode("element", "text", "")
        If HasValue(row("KundenNr")) Then
            drittnode.InnerText = row("KundenNr")
        End If
        maincode.AppendChild(drittnode)
        rootnode.AppendChild(maincode)

        maincode = xml.CreateNode("element", "categories", "")
        drittnode = xml.CreateNode("element", "text", "")
        ' Every exported customer gets the fixed category "Rechnungsanschrift" and, below,
        ' "x-steuer" 1, matching the fixed "mwst" value in the order export.
        drittnode.InnerText = "Rechnungsanschrift"
        maincode.AppendChild(drittnode)
        rootnode.AppendChild(maincode)

        If HasValue(row("Skonto_Tage")) Then
            maincode = xml.CreateNode("element", "x-zahlungszieltagemitskonto", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("Skonto_Tage")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        If HasValue(row("ZahlungszielTage")) Then
            maincode = xml.CreateNode("element", "x-zahlungszieltageohneskonto", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("ZahlungszielTage")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        maincode = xml.CreateNode("element", "x-steuer", "")
        drittnode = xml.CreateNode("element", "text", "")
        drittnode.InnerText = "1"
        maincode.AppendChild(drittnode)
        rootnode.AppendChild(maincode)


        If HasValue(row("Skonto_Proz")) Then
            maincode = xml.CreateNode("element", "x-zahlungszielskonto", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("Skonto_Proz")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        If HasValue(row("Matchcode")) Then
            maincode = xml.CreateNode("element", "x-matchcode", "")
            drittnode = xml.CreateNode("element", "text", "")
            drittnode.InnerText = row("Matchcode")
            maincode.AppendChild(drittnode)
            rootnode.AppendChild(maincode)
        End If

        Return rootnode
    End Function

    ''' <summary>
    ''' Writes all article rows as semicolon-separated lines into the file "Material" in the export
    ''' directory, overwriting it, using Encoding.Default. Only a failure to open the file is caught
    ''' and reported with False; later errors propagate.
    ''' </summary>
    Public Function ExportArtikel(dt As DataTable) As Boolean

        Dim zeile As String = ""

        RaiseEvent Message("Exportiere Artikeldaten", "", frmTransferImport.LogIcons.Info)
        RaiseEvent ProgressBar(dt.Rows.Count, 0)

        Dim sr As System.IO.StreamWriter
        Try
            sr = New System.IO.StreamWriter(rw.Read("ExportDir") & "\Material", False, System.Text.Encoding.Default)
        Catch ex As Exception
            RaiseEvent Message("Fehler beim Öffnen der Datei 'Material'", Now.ToString("HH:mm:ss") & " Error 1221", frmTransferImport.LogIcons.Error)
            Return False
        End Try

        ' The line layout is name; article number; unit; price; empty field; tax percentage. A
        ' name or unit containing a semicolon is wrapped in double quotes so the separator
        ' survives: Bolt;M6 is written as "Bolt;M6".
        For Each r As DataRow In dt.Rows
            zeile = ""
            If r("Bezeichnung").ToString.Contains(";") Then
                zeile &= """" & r("Bezeichnung") & """" & ";"
            Else
                zeile &= r("Bezeichnung") & ";"
            End If
            zeile &= r("ArtikelNr") & ";"
            If Not String.IsNullOrEmpty(r("Einheit")) Then
                If r("Einheit").ToString.Contains(";") Then
                    zeile &= """" & r("Einheit") & """" & ";"
                Else
                    zeile &= r("Einheit") & ";"
                End If
            Else
                zeile &= ";"
            End If

            ' The price is rounded to four decimals and any decimal comma is replaced by a dot, so
            ' 12.345678 becomes 12.3457.
            zeile &= Math.Round(r("Vk_preis_eur"), 4).ToString.Replace(",", ".") & ";"
            zeile &= ";"
            ' The last field has no trailing semicolon.
            zeile &= taxByWarengrpNr(r("WarengrpNr"))

            sr.WriteLine(zeile)
            RaiseEvent ProgressBar(dt.Rows.Count, 1)
        Next

        sr.Close()

        RaiseEvent Message("Artikeldaten erfolgreich exportiert", "", frmTransferImport.LogIcons.Info)
        Return True

    End Function

    ''' <summary>
    ''' Resolves a product group's tax percentage once and caches it. The group's inland account
    ''' leads to the newest tax-automation entry valid from now or earlier, and that entry's
    ''' percentage is read. The Double is converted to Integer on return, so a fractional rate comes
    ''' out as a whole number.
    ''' </summary>
    Private Function taxByWarengrpNr(WarengrpNr As String) As Integer
        ' The group number is the Collection key, so repeated calls for the same group skip the
        ' query.
        If Not colTaxByWrGrp.Contains(WarengrpNr) Then
            ' The group number is quoted with doubled single quotes, and Nothing is treated as an
            ' empty group number in the query.
            Dim valtax As Double = lc.GetValue("SELECT dftProzent FROM BH_STEUERSCHLUESSEL s WHERE lNr = (SELECT FIRST(lSteuer) FROM BH_STEUERAUTOMATIK WHERE lKonto = (SELECT Kontierung_inland FROM FK_Warengruppe w WHERE WarengrpNr = '" & If(WarengrpNr, "").Replace("'", "''") & "') AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC)")
            colTaxByWrGrp.Add(valtax, WarengrpNr)
        End If

        Return colTaxByWrGrp(WarengrpNr)

    End Function

    ''' <summary>
    ''' A character is kept when its code is at most that of "9" and the first character of txt
    ''' codes at or above "0". Comma, dot and space code below "0", so "2,5 h" becomes "2,5 ", which
    ''' the callers' Replace and Val turn into 2.5. If txt starts with a character below "0",
    ''' nothing is kept.
    ''' </summary>
    Private Function nurZiffern(txt As String) As String
        Dim erg As String = ""
        For x As Integer = 1 To Len(txt)
            If Asc(Mid$(txt, 1)) >= 48 And Asc(Mid$(txt, x, 1)) <= 57 Then
                erg = erg & Mid$(txt, x, 1)
            End If
        Next
        Return erg
    End Function
    ''' <summary>
    ''' The reverse test: a character is kept when its code is above "9" or the first character of
    ''' txt codes below "0". For "2,5 h" only "h" is kept, which callers use as the unit.
    ''' </summary>
    Private Function keineZiffern(txt As String) As String
        Dim erg As String = ""
        For x As Integer = 1 To Len(txt)
            If Asc(Mid$(txt, 1)) < 48 Or Asc(Mid$(txt, x, 1)) > 57 Then
                erg = erg & Mid$(txt, x, 1)
            End If
        Next
        Return erg
    End Function


End Class
