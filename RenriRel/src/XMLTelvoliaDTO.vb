' Describes, for XmlSerializer, the XML layout that XMLTelvolia.Open reads: a daten root holding
' repeated Auftrag elements. Each Auftrag has nested address, price, remark and product-part
' blocks. Public fields map to child elements of the same name. Every value is kept as text, so
' all date and number parsing happens in the importer.
Imports System.Xml.Serialization

<XmlRootAttribute("daten")> _
Public Class daten
    ''' <summary>
    ''' Because of XmlElement there is no wrapper, so each Auftrag element directly under daten
    ''' becomes one array entry.
    ''' </summary>
    <XmlElement()> Public Auftrag As SHAuftrag()
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create the root object.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

''' <summary>
''' The importer reads only the order number, article number, product name, quantity, dates,
''' shipping mode, addresses and prices. The other fields are parsed and then left unused by it.
''' </summary>
Public Class SHAuftrag
    Public Auftragsnummer As String
    Public Jobnummer As String
    Public Artikelnummer As String
    Public Artikelbeschreibung As String
    Public Freigabedatum As String
    Public Produktionszeit As String
    Public Versanddatum As String
    Public Reseller As String
    Public Produktbezeichnung As String
    Public Material As String
    Public Farbigkeit As String
    Public Format As String
    Public Sortenanzahl As String
    Public Produktionstyp As String
    Public Menge As String
    Public Stichwort As String
    Public Motivanzahl As String
    Public Produktteil As Produktteil
    Public Verarbeitungen As Verarbeitungen
    Public Verpackungsart As String
    Public Probedruck As String
    Public Proof As String
    Public Rechnungsadresse As SHAdresse
    Public Lieferadresse As SHAdresse
    Public Absendeadresse As SHAdresse
    Public Preise As SHPreise
    Public Versandart As String
    Public Samstagszustellung As String
    Public NeurtalerVersand As String
    Public Zusatzkosten As String
    Public Bemerkungen As SHBemerkungen
End Class

Public Class SHBemerkungen
    ''' <summary>
    ''' These attributes map the hyphenated XML element names, which cannot be VB identifiers.
    ''' </summary>
    <XmlElement("Bemerkung-Warenkorb")> Public BemerkungWarenkorb As String
    <XmlElement("Bemerkung-Intern")> Public BemerkungIntern As String
End Class

Public Class SHPreise
    Public EK As String
    Public VK As String
    Public Satzmehrarbeit As String
    Public Lieferkosten As String
    Public Zahlart As String
End Class

Public Class SHAdresse
    Public Firma As String
    Public Name As String
    Public Strasse As String
    Public PLZ As String
    Public Ort As String
    Public Land As String
    Public Tel As String
    Public Email As String
    Public Webseite As String
End Class

Public Class Verarbeitungen
    ''' <summary>
    ''' Without XmlElement, this array is read from a Verarbeitung wrapper element holding one child
    ''' element per entry.
    ''' </summary>
    Public Verarbeitung As String()
End Class

Public Class Produktteil
    Public Produktteilbezeichnung As String
    Public Papier As String
    Public Farbigkeit As String
    Public offenesFormat As String
    Public Endformat As String
    Public Seitenzahl As String
    Public Veredelung As String
End Class
