''' <summary>
''' Everything below is nested in the class, so outside it the types are referenced as
''' IPlugin.Order, IPlugin.Item and so on.
''' </summary>
Public Class IPlugin

    ''' <summary>
    ''' Bestellstruktur
    ''' </summary>
    Structure Order
        Dim ID As String
        Dim CustomerID As String
        Dim DebitID As String
        ''' <summary>
        ''' Items is an untyped Collection, but the DiscountAmount getter casts every element to
        ''' Item, so under the special code it must hold only Item values and must not be Nothing.
        ''' </summary>
        Dim Items As Collection
        Dim Perks As Collection
        Dim OrderDate As Date
        Dim OrderDeliveryDate As Date
        Dim OrderStatusBezahlt As Boolean
        Dim OrderKostenstelle As String
        Dim OrderKostenträger As String
        Dim OrderNumber As String
        Dim OrderInfoVor As String
        Dim OrderInfoNach As String
        Dim OrderInfo As String
        Dim OrderInfo2 As String
        Dim OrderInfo3 As String
        Dim OrderInfo4 As String
        Dim OrderInfo5 As String
        Dim OrderInfo6 As String
        Dim OrderProjektNr As String
        Dim OrderProjektName As String
        Dim VorgangNr As Integer
        Dim VerweisVonAuftragsNr As String
        Dim VerweisZuAuftragsNr As String
        Dim VertreterID As Integer
        Dim Vertretername As String
        Dim Bearbeiter As String
        Dim TotalNetto As Double
        Dim TotalBrutto As Double
        Dim SubTotalNetto As Double
        Dim SubTotalBrutto As Double
        Dim GrandTotal As Double
        Dim Abschlag As Double
        Dim TaxAmount As Double
        Dim Tax As Double
        Dim Discount As Double
        ''' <summary>
        ''' When selectedProfile.SpecialCode contains "1103", the getter ignores any value given to
        ''' the setter and returns the sum of the items' DiscountAmount, also writing that sum into
        ''' _DiscountAmount; otherwise it returns whatever was last set. Example: two items with 2.5
        ''' and 1.5 give 4.0 under that code.
        ''' </summary>
        Public Property DiscountAmount As Double
            Get
                If selectedProfile.SpecialCode.Contains("1103") Then
                    _DiscountAmount = 0
                    For Each i As Item In Items
                        _DiscountAmount += i.DiscountAmount
                    Next
                End If
                Return _DiscountAmount
            End Get
            Set(value As Double)
                _DiscountAmount = value
            End Set
        End Property
        ''' <summary>
        ''' Backing field of DiscountAmount; as a structure field it starts at 0, so an order never
        ''' given a discount reads 0 when the special code is absent.
        ''' </summary>
        Dim _DiscountAmount As Double
        Dim ClientInfos As CInfo
        Dim BillingAddress As Address
        Dim ResellerAddress As Address
        Dim ShippingAddress As Address
        Dim Geozone As GeoZoneType
        Dim Ordertype As Ordertype
        Dim OrderLieferart As String
        Dim PaymentMethod As PaymentMethod
        Dim WEBPaymentMethod As String
        Dim OrderInternalInfo As internals
        Dim Notizen As List(Of Notiz)

        Private _Mandant As String
        ''' <summary>
        ''' Writing and reading the same value go through two separate properties, SetMandant and
        ''' GetMandant, rather than one.
        ''' </summary>
        WriteOnly Property SetMandant As String
            Set(value As String)
                _Mandant = value
            End Set
        End Property
        ReadOnly Property GetMandant As String
            Get
                ' Nothing and an empty value both count as unset, so without a prior SetMandant
                ' call the result is selectedProfile.LexwareDatabase, read fresh at each call
                ' rather than stored.
                If String.IsNullOrEmpty(_Mandant) Then Return selectedProfile.LexwareDatabase
                Return _Mandant
            End Get
        End Property

    End Structure
    ''' <summary>Interne Zuordnung im Programm</summary>
    Structure internals
        Dim line As Integer
        Dim EDIOrderType As String
    End Structure

    ''' <summary>
    ''' Strukutr für Adresse
    ''' </summary>
    Structure Address
        ''' <summary>
        ''' The setter stores any text here unchecked; the getter decides whether to keep it.
        ''' </summary>
        Private _CountryISOCode2 As String
        Dim ID As String
        ''' <summary>
        ''' Only a stored value of exactly two characters is returned as is; Nothing, empty or any
        ''' other length is replaced by GetIsoCode's result for Country and cached in the field.
        ''' Example: set "DEU" and the next read derives the code from Country instead. Because
        ''' Address is a value type, the cached code lands only in the copy the getter was called
        ''' on.
        ''' </summary>
        Property CountryISOCode2 As String
            Get
                If String.IsNullOrEmpty(_CountryISOCode2) Then
                    ' Country must be filled before the first read, since the derived code depends
                    ' on it alone.
                    _CountryISOCode2 = GetIsoCode(Me.Country, isocode.ISO_3166_ALPHA_2)
                Else
                    If _CountryISOCode2.Length = 2 Then
                        Return _CountryISOCode2
                    Else
                        _CountryISOCode2 = GetIsoCode(Me.Country, isocode.ISO_3166_ALPHA_2)
                    End If
                End If
                Return _CountryISOCode2
            End Get
            Set(value As String)
                _CountryISOCode2 = value
            End Set
        End Property
        Dim Company As String
        Dim Title As String
        Dim FirstName As String
        Dim MiddleName As String
        Dim LastName As String
        Dim Ansprech As String
        Dim Street As String
        Dim PostCode As String
        Dim City As String
        Dim Country As String
        Dim eMail As String
        Dim eMail2 As String
        Dim Telephone As String
        Dim Telephone2 As String
        Dim Telephone3 As String
        Dim Mobil As String
        Dim Telefax As String
        Dim Geozone As GeoZoneType
        Dim Web As String
        Dim Umsatzsteuerident As String
        Dim FreifeldText1 As String
        ''' <summary>
        ''' True or False as the file says; Nothing when it says nothing, then the country rules decide.
        ''' </summary>
        Dim SteuerbareUmsaetze As Object
        Dim GLN As String
        ''' <summary>
        ''' OSS ist nach Umsatzliste B und kein Dienstleistungsgeschäft
        ''' </summary>
        ReadOnly Property isOSS As Boolean
            Get
                ' The leading and trailing commas make Contains match whole codes only, so ",AT,"
                ' hits while a fragment like "T" does not. Both EL and GR are listed and DE is
                ' not, so an address in DE never counts. The result is True only when the country
                ' is listed and SteuerbareUmsaetze also compares equal to True.
                If ",BE,BG,DK,EE,FI,FR,EL,GR,IE,IT,HR,LV,LT,LU,MT,NL,AT,PL,PT,RO,SE,SK,SI,ES,CZ,HU,CY,".Contains("," & Me.CountryISOCode2 & ",") And SteuerbareUmsaetze = True Then Return True
                Return False
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Enumeratonswert der bestimmt welcher Bestellungstype in lexware angelegt werden soll. 
    ''' Standard ist   Rechnung=3
    ''' </summary>
    ''' <remarks> X für Lexware Menue, wird nicht in DB geschrieben aber übermittelt. 
    ''' Nur diesen übergeben wenn XLS oder manuelle Auswahl verwendet wird</remarks>
    Enum Ordertype
        AuswahlCombobox = -1
        ''' <summary>
        ''' A new Order's Ordertype field starts at 0, which is Angebot, until it is assigned.
        ''' </summary>
        Angebot = 0
        Auftragsbestätigung = 1
        Lieferschein = 2
        Rechnung = 3
        ''' <summary>
        ''' Members keep their explicit numbers wherever they stand, so Internetauftrag (8) listed
        ''' before Rechnungskorrektur (4) changes neither value; when editing, the numbers, not the
        ''' order, must be preserved.
        ''' </summary>
        Internetauftrag = 8
        Rechnungskorrektur = 4
        Bestellanfrage = 15
        Bestellung = 5
        Wareneingang = 16
        Eingangsrechnung = 18
        Lieferantengutschrift = 19
        Gutschrift = 34
        Projekt = 100
    End Enum

    ''' <summary>
    ''' Members carry implicit values 0 to 2, so a new Order or Address has Inland in its Geozone
    ''' field until set.
    ''' </summary>
    Enum GeoZoneType
        Inland
        Ausland
        AuslandEGsteuerfrei
    End Enum
    ''' <summary>
    ''' Numbers are explicit and not in declaration order; since 0 is Barzahlung, a new
    ''' PaymentMethod reads as Barzahlung until MethodType is set.
    ''' </summary>
    Enum PaymentMethodType
        Barzahlung = 0
        Kreditkarte = 6
        Datentraeger = 3
        Lastschrift = 5
        Online = 4 'paypal
        Scheck = 1
        Ueberweisung = 2
    End Enum

    ''' <summary>
    ''' Bank, card and SEPA details sit side by side in one value; nothing in the structure ties
    ''' which group is filled to MethodType.
    ''' </summary>
    Structure PaymentMethod
        Dim MethodType As PaymentMethodType
        Dim MethodText As String

        Dim BankCode As String
        Dim BankAccount As String
        Dim BankName As String
        Dim BankOwner As String
        Dim BankIBAN As String
        Dim BankBIC As String

        Dim CreditCard As CreditCardType
        Dim CreditCardOwner As String
        Dim CreditCardNo As String
        Dim CreditCheckDigit As String
        Dim CreditValidDate As Date

        Dim Einzugsermaechtigung As Boolean
        Dim SEPA As Sepa
    End Structure

    ''' <summary>
    ''' Others is 0, so it is the card type of any PaymentMethod whose CreditCard was never set.
    ''' </summary>
    Enum CreditCardType
        Others
        AmericanExpress
        DinersClub
        Dixcover
        JCB
        MasterCard
        Visa
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a new Notiz has Art 0, which matches no member.
    ''' </summary>
    Enum Art
        Persönlich = 1
        Notiz = 2
        Telefon = 3
    End Enum

    Structure CInfo
        Dim CustomerDebitID As Integer
        Dim Rabatt As Double
        Dim Matchcode As String
        Dim Bemerkungen As String
        Dim Preisgruppe As Integer 'Preisgruppe
        Dim Vertreter As String
        Dim Kundengruppe As String
        Dim Branche As String
        Dim UstID As String
        Dim Info1 As String
        Dim Info2 As String
        Dim Info3 As String
    End Structure
    ''' <summary>
    ''' Standard (-1) and Notizfile (-2) sit below the other codes; a new Item's PosTyp field is 0,
    ''' Stammartikel, not Standard.
    ''' </summary>
    Enum PosTyp
        Standard = -1
        Stammartikel = 0
        Manuelle_Position = 1
        Textposition = 2
        Lohnleistungen = 9
        Alternativposition = 5
        Notizfile = -2
    End Enum
    ''' <summary>
    ''' Bestellposition
    ''' </summary>
    Structure Item
        Dim ItemNo As String
        Dim ItemNoLief As String
        Dim ItemNoLief2 As String
        Dim ItemNoLief3 As String
        Dim Charge As String
        Dim Chargenliste As Collection
        Dim Lieferantennummer As String
        Dim Lieferantennummer2 As String
        Dim Lieferantennummer3 As String
        Dim EAN As String
        Dim Name As String
        Dim Desc As String
        Dim ShortDesc As String
        Dim Matchcode As String
        Dim PosNr As String
        Dim PosText As String
        Dim PosTextMischen As String
        Dim Einheit As String
        Dim Weight As Double
        Dim RowWeight As Double
        Dim TaxAmount As Double
        Dim Tax As Double
        Dim StockQuantity As Double
        Dim StockQuantityMin As Double
        Dim Lagerort As String
        Dim LagerID As Integer
        Dim Lager As String
        Dim Einzelpreis As Double
        Dim Einzelpreis2 As Double
        Dim Einzelpreis3 As Double
        ''' <summary>
        ''' Staffelpreise is a value type and so is always present, with zero prices and quantities
        ''' when unused; this flag alone says whether its tiers apply.
        ''' </summary>
        Dim Staffelpreis_aktiv As Boolean
        Dim Staffelpreise As Staffel
        Dim PreisPro As Double
        Dim EKpreisNetto As Double
        Dim EKpreisNetto2 As Double
        Dim EKpreisNetto3 As Double
        Dim EinzelpreisAusLexware As Boolean
        Dim IsDiscount As Boolean
        Dim Warengruppe_kurz As String
        Dim Warengruppe As String
        Dim FF1 As String 'Freifelder
        Dim FF2 As String
        Dim FF3 As String
        Dim FF4 As String
        Dim FF5 As String
        Dim FF6 As String
        Dim Lagerdatum As Date
        Dim MHD As Date
        ''' <summary>
        ''' A Date field cannot be empty, so each issetZeit flag records whether its matching Zeit
        ''' value was actually given.
        ''' </summary>
        Dim issetZeit1 As Boolean
        Dim Zeit1 As Date 'zeitpunkt
        Dim issetZeit2 As Boolean
        Dim Zeit2 As Date 'zeitpunkt
        Dim OrderQuantity As Double
        Dim OrderQuantityGift As Double
        Dim OrderPrice As Double
        Dim RowTotal As Double
        Dim ShippingAmount As Double
        Dim Discount As Double 'Prozentualer Rabatt
        ''' <summary>
        ''' Order.DiscountAmount sums this field over Items when the special code "1103" is active.
        ''' </summary>
        Dim DiscountAmount As Double 'Betragsrabatt
        Dim PosTyp As PosTyp
        Dim itemDeliverydate As Date
        Dim InternalInfo As internals

    End Structure

    ''' <summary>
    ''' Leistung oder Gebühr
    ''' </summary>
    Structure Perk
        Dim Title As String
        Dim Key As String
        Dim Tax As Double
        Dim Amount As Double
    End Structure

    Structure Notiz
        Dim Art As Art
        Dim Bezeichnung As String
        Dim Bearbeiter As String
        Dim Text As String
        Dim Dokument As String
    End Structure

    ''' <summary>
    ''' Charge mit Menge
    ''' </summary>
    Structure Charge
        Dim Menge As Double
        Dim ChargenNr As String
    End Structure
    ''' <summary>
    ''' Holds price and quantity pairs for tiers 2 to 4 only; each unused pair stays at zero.
    ''' </summary>
    Structure Staffel
        Dim Preis2 As Double
        Dim Menge2 As Double
        Dim Preis3 As Double
        Dim Menge3 As Double
        Dim Preis4 As Double
        Dim Menge4 As Double
    End Structure

    Enum gender
        male
        female
    End Enum
    ''' <summary>
    ''' Public here gives the same access as the Dim fields elsewhere, since Dim in a structure is
    ''' Public.
    ''' </summary>
    Structure Sepa
        Public MandateNr As String
        Public datCreated As Date
        Public datValidTo As Date
        Public datFirstUse As Date
        Public datLastUse As Date
        ''' <summary>
        ''' A never-set date here equals Date.MinValue rather than Nothing, as Date is a value type.
        ''' </summary>
        Public datRevokedAt As Date
        Public datReception As Date 'Empfangsdatum
        Public datExpiration As Date 'Ablaufdatum
        Public lStatus As Integer
        Public lRecurrent As Integer 'FRST oder RCUR
        Public lType As Integer 'SEPA_TYPE_CORE
    End Structure
    ''' <summary>
    ''' Street and house number are kept apart (Strasse, HausNr), unlike Address, which has one
    ''' Street field.
    ''' </summary>
    Structure client
        Dim Anrede As String
        Dim Firstname As String
        Dim Firma As String
        Dim Lastname As String
        Dim Zusatz As String
        Dim Ansprech As String
        Dim Strasse As String
        Dim HausNr As String
        Dim Ort As String
        Dim PLZ As String
        Dim Land As String
        Dim Telefon As String
        Dim Fax As String
        Dim email As String
        Dim Webseite As String
        Dim Kundengruppe As String
        ''' <summary>
        ''' Defaults to male, the first member, when not assigned.
        ''' </summary>
        Dim gender As gender
        Dim Umsatzsteuerident As String
        Dim TimeUpdated As Date
        Dim TimeCreated As Date
    End Structure


End Class
