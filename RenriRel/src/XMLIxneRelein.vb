' Reads one XML file as either an order document or a warehouse status report and turns its
' entries into plugin orders. Open parses the same file twice, once for each root type and its
' namespace, and keeps whichever parse succeeds in the two private fields. ImportOrders then maps
' each loaded entry through GetAuftragOrder or GetStatusOrder into a single collection and raises
' Message for every entry. The classes after XMLIxneRel give the XML shapes that XmlSerializer
' maps element by element; stapel and Data describe further order layouts as nested structures.
Imports System.Xml.Serialization
Imports System.IO

Public Class XMLIxneRel
    ''' <summary>
    ''' Raised once per imported entry and once for an unknown order type, for the caller to log.
    ''' Every raise in this class passes an empty string for zeile.
    ''' </summary>
    Public Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)

    ''' <summary>
    ''' Holds the parsed order document. It stays Nothing until an order-shaped file has been
    ''' parsed, and ImportOrders skips it while it is Nothing.
    ''' </summary>
    Private AuftragData As AuftragData
    Private StatusData As StatusData

    ''' <summary>
    ''' Drops both parsed documents, so ImportOrders returns an empty collection until Open succeeds
    ''' again.
    ''' </summary>
    Sub close()
        AuftragData = Nothing
        StatusData = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when at least one of the two parses succeeds. A failed parse leaves its field
    ''' untouched, so close must run before opening the next file, or entries from an earlier file
    ''' are imported again.
    ''' </summary>
    Function Open(file As String) As Boolean
        Dim bRet As Boolean
        ' The namespace passed here is the default namespace, so the root element and its children
        ' must be in it for the parse to succeed.
        Dim serializer As New XmlSerializer(GetType(AuftragData), "http://tempuri.org/AuftragImport.xsd")

        'http://localhost:53537/AuftragImport.xml
        Dim reader As System.IO.TextReader = New System.IO.StreamReader(file)

        Try
            ' Deserialize throws when the root element does not match. The empty Catch swallows
            ' that, so bRet keeps its previous value.
            AuftragData = DirectCast(serializer.Deserialize(reader), AuftragData)
            bRet = True
        Catch ex As Exception

        End Try
        ' Runs after the Try block, so the file handle is released whether or not the parse
        ' succeeded.
        reader.Close()

        ' The file is read a second time from the start with a fresh reader. A status file fails
        ' the first parse and succeeds here, and an order file does the opposite.
        Dim serializer1 As New XmlSerializer(GetType(StatusData), "http://tempuri.org/AuftragStatus.xsd")

        'http://localhost:53537/AuftragStatus.xml
        Dim reader1 As System.IO.TextReader = New System.IO.StreamReader(file)
        Try

            StatusData = DirectCast(serializer1.Deserialize(reader1), StatusData)
            bRet = True
        Catch ex As Exception

        End Try
        reader1.Close()
        Return bRet
    End Function
    ''' <summary>
    ''' Order entries are added first, then status entries, into one 1-based VB Collection. A
    ''' Nothing mapping result sets the shared Main.er flag and logs an info message instead of
    ''' adding the entry.
    ''' </summary>
    Function ImportOrders() As Collection
        Dim col As New Collection
        Dim x As Object
        If AuftragData IsNot Nothing Then
            For i As Integer = 0 To AuftragData.Auftrag.Length - 1
                x = GetAuftragOrder(AuftragData.Auftrag(i))
                If x IsNot Nothing Then
                    RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                    col.Add(x)
                Else
                    Main.er = True
                    RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                End If
            Next
        End If
        If StatusData IsNot Nothing Then
            For i As Integer = 0 To StatusData.Status.Length - 1
                x = GetStatusOrder(StatusData.Status(i))
                If x IsNot Nothing Then
                    RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                    col.Add(x)
                Else
                    Main.er = True
                    RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                End If
            Next
        End If
        Return col
    End Function
    ''' <summary>
    ''' The delivery note number becomes the order ID. A Liefertermin absent from the XML leaves
    ''' Date.MinValue, so the order falls back to the current time.
    ''' </summary>
    Private Function GetAuftragOrder(Auftrag As ATAuftrag) As Object
        Dim o As New IPlugin.Order
        o.ID = Auftrag.AuftragLieferscheinNummer
        ' IIf evaluates both branches and returns Object, which is converted back to a Date on
        ' assignment.
        o.OrderDeliveryDate = IIf(Auftrag.AuftragLiefertermin <> Date.MinValue, Auftrag.AuftragLiefertermin, Now)
        ' The match is exact and case-sensitive. "Auslagerung" gives an order confirmation with
        ' the file's customer number, and "Einlagerung" gives a purchase order. Any other value,
        ' "auslagerung" included, leaves CustomerID unset, asks for a type choice and sets
        ' Main.er.
        Select Case Auftrag.AuftragArt
            Case "Auslagerung"
                o.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
                o.CustomerID = Auftrag.Kundennummer
            Case "Einlagerung"
                o.Ordertype = IPlugin.Ordertype.Bestellung

                ' An Einlagerung entry carries no customer number that is read, so the selected
                ' profile's default client ID fills it.
                o.CustomerID = Main.selectedProfile.OrderClientIdDefault
            Case Else
                o.Ordertype = IPlugin.Ordertype.AuswahlCombobox
                RaiseEvent Message("Auftragsart unbekannt", "", frmTransferImport.LogIcons.Error)
                Main.er = True
        End Select

        o.ShippingAddress = GetAdress(Auftrag.AuftragEmpfaenger)
        ' Lieferart and Paketdienst are copied as text without checks. The parcel service ends up
        ' in OrderInfoNach.
        o.OrderLieferart = Auftrag.AuftragLieferart
        o.OrderInfoNach = Auftrag.Paketdienst
        o.Items = GetItems(Auftrag.AuftragArtikel)
        Return o
    End Function

    ''' <summary>
    ''' A status report names no document type, so the type chosen on the page is used. Its
    ''' stock movements become the items.
    ''' </summary>
    Private Function GetStatusOrder(Auftrag As ATStatus) As Object
        Dim o As New IPlugin.Order
        ' Unlike order documents, a status report fills both ID (delivery note) and OrderNumber.
        o.ID = Auftrag.Lieferschein
        o.OrderNumber = Auftrag.AuftragNummer
        ' Kunde names the partner's own client; the customer number is the Referenz, else the
        ' VorgangReferenz of the first stock movement.
        o.CustomerID = If(String.IsNullOrEmpty(Auftrag.Referenz), Auftrag.Lagerbewegung(0).VorgangReferenz, Auftrag.Referenz)
        o.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        o.OrderInfoNach = Auftrag.Sendungsnummer
        o.Items = New Collection
        ' Each stock movement becomes one item, in document order. Its quantity is VorgangMenge.
        For Each b In Auftrag.Lagerbewegung
            Dim i As New IPlugin.Item
            i.ItemNo = b.VorgangArtikel
            i.OrderQuantity = b.VorgangMenge
            ' Lexware keeps a batch or a serial number in one field: the serial number if given,
            ' else the first batch given.
            i.Charge = If(String.IsNullOrEmpty(b.VorgangSeriennummer), If(String.IsNullOrEmpty(b.VorgangCharge1), b.VorgangCharge2, b.VorgangCharge1), b.VorgangSeriennummer)
            o.Items.Add(i)
        Next
        Return o
    End Function

    ''' <summary>
    ''' Name1 becomes the company and Name3 the middle name. Name2 is split into first and last
    ''' name.
    ''' </summary>
    Private Function GetAdress(Adresse As ATAdresse) As IPlugin.Address
        Dim adr As New IPlugin.Address
        adr.Company = Adresse.Name1
        adr.MiddleName = Adresse.Name3
        adr.Country = Adresse.Lkz
        Dim names() As String

        ' Splits only when the trimmed Name2 contains a space. With a limit of 2, "X Y Z" gives
        ' FirstName "X" and LastName "Y Z".
        If Not String.IsNullOrEmpty(Adresse.Name2) AndAlso Adresse.Name2.Trim.Contains(" ") Then
            names = Split(Adresse.Name2.Trim, " ", 2)
            adr.FirstName = names(0)
            adr.LastName = names(1)

        Else
            ' A Name2 without an inner space becomes the last name as is, untrimmed, and may be
            ' Nothing.
            adr.LastName = Adresse.Name2
        End If
        adr.City = Adresse.Ort
        adr.PostCode = Adresse.Plz
        adr.Street = Adresse.Strasse
        Return adr
    End Function
    ''' <summary>
    ''' Copies only the customer article number and quantity. The batch, serial and value fields of
    ''' ATAuftragArtikel are not carried over, unlike status items.
    ''' </summary>
    Private Function GetItems(Positionen() As ATAuftragArtikel) As Collection
        Dim coll As New Collection
        For Each pos In Positionen
            Dim i As New IPlugin.Item
            i.ItemNo = pos.ArtikelNummerKunde
            i.OrderQuantity = pos.Menge
            coll.Add(i)
        Next
        Return coll
    End Function
End Class
''' <summary>
''' Sets the root element name. Open adds the namespace.
''' </summary>
<System.Xml.Serialization.XmlRootAttribute("AuftragData")>
Public Class AuftragData
    ''' <summary>
    ''' With no name given, each Auftrag element is a direct, repeated child of the root rather than
    ''' wrapped in an array element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute()>
    Public Auftrag() As ATAuftrag

End Class
Public Class ATAuftrag
    Public AuftragKunde As String
    Public AuftragArt As String
    ''' <summary>
    ''' A Date field, so an absent element leaves Date.MinValue, which GetAuftragOrder replaces with
    ''' the current time.
    ''' </summary>
    Public AuftragLiefertermin As Date

    Public AuftragLieferscheinNummer As String
    Public Kundennummer As String
    Public AuftragLieferart As String
    Public Paketdienst As String

    ''' <summary>
    ''' A nested element whose children map to ATAdresse by field name.
    ''' </summary>
    Public AuftragEmpfaenger As ATAdresse

    <System.Xml.Serialization.XmlElementAttribute()>
    Public AuftragArtikel() As ATAuftragArtikel
End Class
Public Class ATAdresse
    Public Name1 As String
    Public Name2 As String
    Public Name3 As String
    Public Strasse As String
    Public Lkz As String 'Land
    Public Plz As String 'PLZ
    Public Ort As String 'Ort
End Class
Public Class ATAuftragArtikel
    Public PosNummer As String

    Public ArtikelNummerKunde As String
    Public ArtikelCharge1 As String
    Public ArtikelCharge2 As String
    Public ArtikelSeriennummer As String
    ''' <summary>
    ''' Parsed as numbers, so a non-numeric value makes the whole order-document parse fail.
    ''' </summary>
    Public ArtikelWarenwert As Double
    Public Menge As Double
End Class

''' <summary>
''' Has no XmlRoot attribute, so the root element must carry the class name StatusData.
''' </summary>
Public Class StatusData
    <System.Xml.Serialization.XmlElementAttribute()>
    Public Status() As ATStatus
End Class

''' <summary>
''' DatumUhrzeit and StatusKz stay strings and are not read when orders are built.
''' </summary>
Public Class ATStatus
    Public Kunde As String
    Public Lieferschein As String
    Public Referenz As String
    Public AuftragNummer As String
    Public AuftragArtKunde As String
    Public DatumUhrzeit As String
    ''' <summary>
    ''' Kept as text. No status code is checked before a report is imported.
    ''' </summary>
    Public StatusKz As String
    Public Sendungsnummer As String

    <System.Xml.Serialization.XmlElementAttribute()>
    Public Lagerbewegung() As AtLagerbewegung

End Class
''' <summary>
''' One stock movement. The timestamp stays a string, and only VorgangMenge is parsed as a number.
''' </summary>
Public Class AtLagerbewegung
    Public VorgangId As String 'numerisch
    Public VorgangArt As String 'Auslagerung
    Public VorgangLieferschein As String
    Public VorgangReferenz As String 'ist Kundennummer
    Public VorgangArtikel As String
    Public VorgangPosition As String
    Public VorgangZeitstempel As String '"2016-01-18 14:08:46"
    ''' <summary>
    ''' A value that cannot be parsed makes the whole status-file parse fail in Open.
    ''' </summary>
    Public VorgangMenge As Double
    Public VorgangCharge1 As String 'kann auch leer sein
    Public VorgangCharge2 As String 'kann auch leer sein
    Public VorgangSeriennummer As String 'kann auch leer sein
End Class

''' <summary>
''' A batch order layout: each auft holds header data, delivery and invoice addresses of type
''' anschrift, and its positions.
''' </summary>
Public Class stapel
    Structure anschrift
        Public anrede As String
        Public name1 As String
        Public name2 As String
        Public name3 As String
        Public strasse As String
        Public land_kz As String
        Public plz As String
        Public ort As String
    End Structure
    ''' <summary>
    ''' One order line with quantity, packing unit, price and price unit as Double, and its date as
    ''' Date.
    ''' </summary>
    Structure position
        Public kunde As String
        Public kundenbestellnr As String
        Public referenznr As String
        Public posnr As Integer
        Public artikelnr As String
        Public katalognr As String
        Public artikeltext As String
        Public auftragsmenge As Double
        Public ve As Double
        Public vk As Double
        Public preiseinheit As Double
        Public datum As Date
        Public bemerkung As String
    End Structure

    Structure auft
        Public kunde As String
        Public kundenbestellnr As String
        Public modus As String
        Public referenznr As String
        Public lieferbedingungen As String
        Public lieferkunde As String
        Public rechnungskunde As String
        Public ustid As String
        Public lieferanschrift As anschrift
        Public rechnungsanschrift As anschrift
        Public spediteur_kz As String
        Public datum As Date
        Public lieferdatum As Date
        Public bemerkung As String
        ''' <summary>
        ''' The position array is wrapped in the pos structure, so lines sit inside a single
        ''' positionen element.
        ''' </summary>
        Public positionen As pos
    End Structure
    Structure pos
        <System.Xml.Serialization.XmlElementAttribute()>
        Public position() As position
    End Structure
    <System.Xml.Serialization.XmlElementAttribute()>
    Public auftrag() As auft
End Class

''' <summary>
''' A printed-order layout: customer and delivery addresses, an info block, positions, discounts,
''' extra charges and tax lines. Amounts are held as strings.
''' </summary>
Public Class Data

#Region "Auftrag et al"

    Structure Auftragxml
        Public Absender As String
        Public Adresse As Adresse
        Public Lieferart As String
        Public Auftragsnummer As String
        Public Bestellnummer As String
        Public Lieferadresse As Lieferadresse
        Public Infoblock As Infoblock
        Public Betreff_NR As String
        Public Bezug As String
        Public Auftragsbeschreibung As String
        Public Betreffbezug As String
        ''' <summary>
        ''' The positions array takes the PosNr layout, one element per line.
        ''' </summary>
        Public Auftragspos() As PosNr
        Public RabattaufHauptleistung As RabattaufHauptleistung
        Public AUFTR_IST_GES_RAB_BETRAG_Text As AUFTR_IST_GES_RAB_BETRAG_Text
        ''' <summary>
        ''' Extra charges, one Nebenleistungen entry per text and amount pair.
        ''' </summary>
        Public NBL() As Nebenleistungen
        Public GesamtNettoText As String
        Public GesamtNetto As String
        ''' <summary>
        ''' Holds Steuersatz entries directly, so the SteuerAusgabe wrapper structure below is not
        ''' used for this field.
        ''' </summary>
        Public SteuerAusgabe() As Steuersatz
        Public Gesamtbetragtext As String
        Public Gesamtbetrag As String
        Public Gesamtgewicht As String
        Public Auftr_Etikettenanzahl As String
        Public KundenNr As String
        Public NVENr() As String
        Public AFF1 As String
        Public AFF2 As String
        Public AFF3 As String
        Public AFF4 As String
        Public AFF5 As String
        Public AFF6 As String
        Public Nachbemerkungen As String
        Public Zahlungsbedingung As String
        Public BestellNr As String
        Public AuftragsNr As String
        Public Auftragsart As String
        Public Auftragsart_kurz As String
    End Structure

    ''' <summary>
    ''' The single instance of the order layout that a Data object carries.
    ''' </summary>
    Public Auftrag As Auftragxml
#Region "Unternehmen"
    Structure Infoblock
        Public Kundennr As String
        Public SteuerNr As String
        Public Bezugsnummer As String
        Public USTIDNR As String
        Public Lieferdatum As String
        Public Belegdatum As String
        Public Belegzeit As String
        Public Fax As String
        Public KdUSTIDNR As String
        Public Bearbeiter As String
    End Structure
#End Region

#Region "Adresse"
    Structure Adresse
        Public KundeAnrede As String
        Public KundeFirma As String
        Public KundeNameVorname As String
        Public KundeZusatz As String
        Public KundeAnsprech As String
        Public KundeStrasse As String
        Public KundePLZ_ORT As String
        Public KundeLand As String
        Public KundeTelefon1 As String
        Public fSteuerbar As String
    End Structure
    Structure Lieferadresse
        Public LieferAnrede As String
        Public LieferFirma As String
        Public LieferNameVorname As String
        Public LieferZusatz As String
        Public LieferAnsprech As String
        Public LieferStrasse As String
        Public LieferPLZ_ORT As String
        Public LieferLand As String
        Public LieferTelefon1 As String
    End Structure
#End Region

#Region "Positionen -- Artikel  (Leistungen)"
    ''' <summary>
    ''' One order line, with every value as text. AuftragsNr and both Auftragsart fields repeat
    ''' values from the order header on each line.
    ''' </summary>
    Structure PosNr
        Public PositionNr As String
        Public Menge As String
        Public Einheit As String
        Public Artikel_NR As String
        Public Artikel_Text As String
        Public Artikel_Text2 As String
        Public Artikel_EZP As String
        Public Artikel_EZPbrutto As String
        Public Artikel_Rabatt As String
        Public Artikel_GSP As String
        Public Artikel_GSPbrutto As String
        Public Zwischensumme As String
        Public Uebertrag As String
        Public Ust_Proz As String
        Public Pos_Gesamt_UST As String
        Public Pos_Gesamt_Gewicht As String
        Public Pos_MHD As String
        Public Pos_EAN As String
        Public Pos_Etikettenanzahl As String
        Public Pos_Bezugsnummer As String 'neu 2015-10-22
        Public AFF1 As String
        Public AFF2 As String
        Public AFF3 As String
        Public AFF4 As String
        Public AFF5 As String
        Public AFF6 As String
        Public Erstellungsdatum As String 'AFF2
        Public Matchcode As String 'AFF1
        Public LieferantenNr As String 'AFF3
        Public LieferantFirma As String 'AFF4
        Public KundenNr As String 'AFF5
        Public Artikel_Text3 As String
        Public Artikel_Kurzbez As String
        Public Artikel_Charge As String
        Public Lagerort As String
        Public Pos_Charge As String
        Public Pos_Eingang As String

        Public AuftragsNr As String 'von wurzel
        Public Auftragsart As String 'von Auftrag
        Public Auftragsart_kurz As String 'von Auftrag

    End Structure
#End Region

    Structure RabattaufHauptleistung
        Public ZWS_AUFTR_GESAUFTR_DEM As String
        Public AUFTR_GESAMT_HAUPTL_NET As String
    End Structure
    ''' <summary>
    ''' Wraps exactly one Steuersatz.
    ''' </summary>
    Structure SteuerAusgabe
        Public Steuersatz As Steuersatz
    End Structure
    Structure Steuersatz
        Public SteuernAusgabeNBL As String
        Public SteuernAusgabeSatz As String
        Public SteuernAusgabe As String
        Public SteuernAusgabeArt As String
        Public AusgabeSteuerBetrag As String
        Public SteuernAusgabeBrutto As String
    End Structure
    Structure Nebenleistungen
        Public Nebenleistungen_Text As String
        Public Nebenleistungen_Betrag As String
    End Structure
#End Region

    ''' <summary>
    ''' Holds the discount amount on the whole order and the net main-service amount after the
    ''' discount, with an accompanying text.
    ''' </summary>
    Structure AUFTR_IST_GES_RAB_BETRAG_Text
        Public ah As String
        Public AUFTR_RAB_GESAUFTR_DEM As String
        Public AUFTR_NET_HAUPTL_NACH_RAB_ABZUG As String
        Public szText As String
    End Structure
End Class
