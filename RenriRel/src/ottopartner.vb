' Defines, for XmlSerializer, the layout of a product-feed XML document. An ottopartner root holds
' a country code and a list of styles. Each style carries classification attributes, an editorial
' link and one item, whose variants are SKUs with prices, dates and dimensions. Everything below
' the root is a Structure, so nested values are copied on assignment and are never Nothing, though
' arrays and strings may be. Arrays marked XmlElement appear as repeated elements in place, while
' unmarked arrays sit inside a wrapper element named after the field.
Imports System.Xml.Serialization

Public Class ottopartner
    Public LKZ As String
    ''' <summary>
    ''' This array has no XmlElement, so style entries are expected inside a Styles wrapper element.
    ''' </summary>
    Public Styles() As Style
    Public Structure Style
        Public StyleNo As String
        Public ClassOfGoods As String

        Public ClusterAttribute1 As String
        Public ClusterAttribute2 As String
        Public ClusterAttribute3 As String
        Public ClusterAttribute4 As String
        Public ClusterAttribute5 As String
        Public ClusterAttribute6 As String
        Public ClusterAttribute7 As String
        Public ClusterAttribute8 As String
        Public ClusterAttribute9 As String
        Public ClusterAttribute10 As String
        Public Manufacturer As String
        Public EcoFact As String
        Public EditorialLink As EditorialLink

        Public Item As Item
    End Structure
    Public Structure StyleRecommendatiOn
        Public StyleRecommType As String
        Public ClassOfGoods As String

        Public ClusterAttribute1 As String
        Public ClusterAttribute2 As String
        Public ClusterAttribute3 As String
        Public ClusterAttribute4 As String
        Public ClusterAttribute5 As String
        Public ClusterAttribute6 As String
        Public ClusterAttribute7 As String
        Public ClusterAttribute8 As String
        Public ClusterAttribute9 As String
        Public ClusterAttribute10 As String
        Public Manufacturer As String
        Public EcoFact As String

    End Structure

    Public Structure EditorialLink
        Public EditorialNodeCode As String
        ''' <summary>
        ''' Repeated EditorialAttributeValue elements sit directly inside EditorialLink.
        ''' </summary>
        <XmlElement()> Public EditorialAttributeValue() As EditorialAttributeValue
    End Structure

    Public Structure EditorialAttributeValue
        Public Code As String
        Public Value As String
    End Structure

    Public Structure Item
        Public OrderQuantityMin As String
        Public OrderQuantityMax As String
        Public VAT As VAT
        Public NoOfParts As String
        Public DeliveryTimeDays As String
        Public ShopDelivery As String
        Public IndividualDeliveryAddress As String
        Public LargeItem As String
        Public ItemNo As String
        Public Ranking As String

        Public Images As Images
        ''' <summary>
        ''' Unlike the array in EditorialLink, this one sits inside its own EditorialAttributeValue
        ''' wrapper element within Item.
        ''' </summary>
        Public EditorialAttributeValue() As EditorialAttributeValue
        ''' <summary>
        ''' Each SKU element directly inside Item becomes one entry.
        ''' </summary>
        <XmlElement()> Public SKU() As SKU
    End Structure

    Public Structure Images
        Public MasterImage As Image
        ''' <summary>
        ''' MasterImage is a single child element, while the other Image elements repeat directly
        ''' inside Images.
        ''' </summary>
        <XmlElement()> Public Image() As Image
    End Structure
    Public Structure Image
        Public FileName As String
    End Structure


    Public Structure VAT
        ''' <summary>
        ''' The country code comes from an attribute and the rate from the element's text. For
        ''' example, a VAT element with CountryIsoCode "DE" and text "19" fills both fields.
        ''' </summary>
        <XmlAttribute(DataType:="string", AttributeName:="CountryIsoCode")>
        Public CountryIsoCode As String
        <XmlText()>
        Public value As String
    End Structure


    Public Structure SKU
        ''' <summary>
        ''' XmlSerializer parses these dates and doubles in XML schema format, so prices need a dot
        ''' as the decimal separator. An absent element leaves Date.MinValue or 0.
        ''' </summary>
        Public InvoicingStartDate As Date
        Public InvoicingEndDate As Date
        Public SellingPrice As Double
        Public SellingPriceOld As Double
        Public Size As String
        Public EAN As String
        Public Targetgroup As String
        Public Weight As Double
        Public Width As Double
        Public Height As Double
        Public Depth As Double
        Public NoOfParcelUnits As String
        Public EditorialAttributeValue() As EditorialAttributeValue
    End Structure

    Public Structure MetaInformation
        ''' <summary>
        ''' Has the same attribute-plus-text shape as VAT, keyed by a Name attribute.
        ''' </summary>
        <XmlAttribute(DataType:="string", AttributeName:="Name")>
        Public Name As String
        <XmlText()>
        Public value As String
    End Structure


End Class
