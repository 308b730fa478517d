' Reads an XML export of print orders into memory and turns each order into a plugin order object.
' Open must run first: it deserializes the whole file into the shared XMLData field. ImportOrders
' then walks that field and passes each order to GetOrder, which uses GetAdress for the billing
' and delivery addresses. Each order gets one Message event as it is read. Close drops the parsed
' data, so ImportOrders needs a fresh Open after it.
Imports LexCom
Imports LexCom.clsLexCom
Imports System.IO
Imports RenriRel.IPlugin
Imports System.Windows.Forms

Public Class XMLTelvolia
    Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)
    Event ProgressBar(max As Integer, inc As Integer)
    Private XMLData As daten

    ''' <summary>
    ''' Returns False instead of throwing when the content does not match the daten layout, and the
    ''' reader is closed in both cases because the Catch swallows the error. A missing or unreadable
    ''' path still throws, since the StreamReader is created before the Try.
    ''' </summary>
    Public Function Open(ByVal file As String) As Boolean
        Dim erfolg As Boolean

        Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(daten))
        Dim reader As TextReader = New StreamReader(file)

        Try
            XMLData = serializer.Deserialize(reader)
            erfolg = True
        Catch ex As Exception
            erfolg = False
        End Try
        reader.Close()
        Return erfolg

    End Function

    ''' <summary>
    ''' Requires a successful Open, since it reads XMLData directly. Orders keep the file's order in
    ''' the returned Collection. A Nothing from GetOrder is logged and skipped, and the loop carries
    ''' on.
    ''' </summary>
    Function ImportOrders() As Collection
        Dim Auftraege As New Collection
        For i = 0 To XMLData.Auftrag.Length - 1
            Dim p = GetOrder(XMLData.Auftrag(i))
            If Not p Is Nothing Then
                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                Auftraege.Add(p)
            Else
                er = True
                RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
            End If
        Next
        Return Auftraege
    End Function
    ''' <summary>
    ''' Maps one order to an Order holding three items in this order: the product line, a text-only
    ''' item listing the delivery address, and one listing the sender address. Preise, Menge, VK,
    ''' Rechnungsadresse, Lieferadresse and Absendeadresse must be present, because their members
    ''' are read without checks.
    ''' </summary>
    Private Function GetOrder(Auftrag As SHAuftrag)
        Dim Order As New IPlugin.Order
        Dim Item As New IPlugin.Item

        Order.ID = Auftrag.Auftragsnummer
        Order.OrderNumber = Auftrag.Auftragsnummer

        ' IIf evaluates both branches. When the release or shipping date text cannot be parsed as
        ' a date, the current time is used instead.
        Order.OrderDate = IIf(IsDate(Auftrag.Freigabedatum), Auftrag.Freigabedatum, Now)
        Order.OrderDeliveryDate = IIf(IsDate(Auftrag.Versanddatum), Auftrag.Versanddatum, Now)
        ' The customer ID is set only when the selected profile asks for its default; otherwise it
        ' stays unset.
        If selectedProfile.OrderClientIdDefaultChk Then Order.CustomerID = selectedProfile.OrderClientIdDefault


        Order.BillingAddress = GetAdress(Auftrag.Rechnungsadresse)
        Order.ShippingAddress = GetAdress(Auftrag.Lieferadresse)
        Order.OrderLieferart = Auftrag.Versandart

        Order.PaymentMethod.MethodText = Auftrag.Preise.Zahlart
        Select Case Auftrag.Preise.Zahlart
            Case "Rechnung"
                Order.PaymentMethod.MethodType = IPlugin.PaymentMethodType.Ueberweisung
            Case Else
                Order.PaymentMethod.MethodType = IPlugin.PaymentMethodType.Ueberweisung
        End Select

        Order.Ordertype = IPlugin.Ordertype.AuswahlCombobox

        Order.Items = New Collection
        Item = New IPlugin.Item
        Item.ItemNo = Auftrag.Artikelnummer
        Item.Name = Auftrag.Artikelnummer
        Item.Desc = Auftrag.Produktbezeichnung
        ' The file writes decimals with a comma, and Val only reads a dot, so the comma is swapped
        ' first. Example: Menge "2,5" gives 2.5 and VK "12,50" gives 12.5, so OrderPrice is 31.25.
        ' Text that Val cannot read yields 0.
        Item.OrderQuantity = Val(Auftrag.Menge.Replace(",", "."))

        Item.OrderPrice = Val(Auftrag.Preise.VK.Replace(",", ".")) * Item.OrderQuantity
        Item.Einzelpreis = Val(Auftrag.Preise.VK.Replace(",", "."))
        Order.Items.Add(Item)
        Item = New IPlugin.Item
        ' Each line is built as the field plus CRLF and then stripped of a leading CR and LF. An
        ' empty or missing field therefore collapses to nothing and leaves no blank line. The
        ' postcode line always keeps at least its separating space, so it never vanishes this way.
        Item.Name = "Lieferadresse" + vbCrLf
        Item.Name += (Auftrag.Lieferadresse.Firma + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Lieferadresse.Name + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Lieferadresse.Strasse + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Lieferadresse.PLZ + " " + Auftrag.Lieferadresse.Ort + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Lieferadresse.Land + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)

        Order.Items.Add(Item)

        Item = New IPlugin.Item
        ' The sender address uses the same line building as the delivery address above.
        Item.Name = "Absender" + vbCrLf
        Item.Name += (Auftrag.Absendeadresse.Firma + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Absendeadresse.Name + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Absendeadresse.Strasse + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Absendeadresse.PLZ + " " + Auftrag.Absendeadresse.Ort + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Item.Name += (Auftrag.Absendeadresse.Land + vbCrLf).TrimStart(vbCr).TrimStart(vbLf)
        Order.Items.Add(Item)

        Return Order


    End Function

    ''' <summary>
    ''' Copies an address field by field; only the name is reshaped.
    ''' </summary>
    Private Function GetAdress(Adresse As SHAdresse) As IPlugin.Address
        Dim adr As New IPlugin.Address

        adr.eMail = Adresse.Email
        adr.Company = Adresse.Firma

        adr.Country = Adresse.Land

        ' A trimmed name that contains a space is split once, at the first space: "A B C" gives
        ' first name "A" and last name "B C". A single word goes untrimmed into LastName, and so
        ' does an empty or missing name.
        If Not String.IsNullOrEmpty(Adresse.Name) AndAlso Adresse.Name.Trim().Contains(" ") Then
            Dim Name = Split(Adresse.Name.Trim(), " ", 2)
            adr.FirstName = Name(0)
            adr.LastName = Name(1)
        Else
            adr.LastName = Adresse.Name
        End If

        adr.City = Adresse.Ort
        adr.PostCode = Adresse.PLZ


        adr.Street = Adresse.Strasse


        adr.Telephone = Adresse.Tel
        adr.Web = Adresse.Webseite
        Return adr
    End Function

    ''' <summary>
    ''' After this, ImportOrders fails until Open is called again.
    ''' </summary>
    Sub close()
        XMLData = Nothing
    End Sub

End Class
