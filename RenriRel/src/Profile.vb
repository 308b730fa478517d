''' <summary>
''' A profile is a flat set of public fields with defaults, and New gives exactly the defaults
''' below. Field initializers run for every instance, so the Desktop-based paths are resolved when
''' the profile is created.
''' </summary>
Public Class Profile

    Public Enum preise
        Brutto
        netto
    End Enum

    Public Enum DiscountInput
        Prozent
        BetragProStück
        BetragGesamt
        ctBetragProStück
        ctBetragGesamt
    End Enum
    ''' <summary>
    ''' Members are numbered from 0 in declaration order and come in pairs. The Stueckpreis variants
    ''' take the even values 0, 2, 4 and 6, and the matching Gesamtpreis variants take the odd
    ''' values 1, 3, 5 and 7. Inserting a member anywhere but the end breaks that pairing and
    ''' renumbers every later member.
    ''' </summary>
    Public Enum Artikelpreis
        Stueckpreis
        Gesamtpreis
        Stueckpreis_ct
        Gesamtpreis_ct
        Stueckpreis_10tel_ct
        Gesamtpreis_10tel_ct
        Stueckpreis_100tel_ct
        Gesamtpreis_100tel_ct
    End Enum

    ''' <summary>
    ''' This is a Structure, so reading an element of InputTabColumns into a variable copies it.
    ''' Changing the copy leaves the array entry as it was, so changes have to be assigned back
    ''' through the array index.
    ''' </summary>
    Public Structure Tabellenspalte
        Public Bezeichnung, Wert As String
        Public editierbar, numerisch, überspringen As Boolean
        Public sql As String
        Public SQLinSpalte As Integer
        Public füllenSpalten As String

        ''' <summary>
        ''' Windows Forms list controls show an item's ToString, so a Tabellenspalte added to one
        ''' displays its Bezeichnung. When Bezeichnung was never set, this returns Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Bezeichnung
        End Function
    End Structure

    Public Enum ZusammenfassenAuftraege
        Kundennummer
        Email
        Auftragsnummer
        Bestellnummer
        Adresse
        Projektnummer
        Debitorennummer
    End Enum
    Public Enum ZusammenfassenArtikel
        Artikelnummer
        EAN
        Beliebig
    End Enum

    Public Enum Gewichtsangaben
        Gramm
        Kilogramm
        Tonnen
    End Enum

    Public Enum tblFormat
        AuftragProExcelDatei
        AuftragProExcelZeile
    End Enum
    Public Enum OrderPosFormat
        nur_Stammartikel 'alle werden angelegt
        nur_manuelle_Positionen 'alle angelegt
        unbekannte_als_manuelle_Position 'alle angelegt
    End Enum

    ''' <summary>
    ''' Values follow declaration order: xls is 0, direktimport_komma 4, direktimport_semikolon 8,
    ''' direktimport_semikolon_projekt 15 and semikolongetrennt_Auftrag 18. Related variants are not
    ''' contiguous, so a numeric range such as 4 to 6 misses direktimport members 8 to 10, 15 and
    ''' 16. New members belong at the end so existing numbers keep their meaning.
    ''' </summary>
    Public Enum csvTypelist
        xls
        semikolongetrennt
        kommagetrennt
        tabgetrennt
        direktimport_komma
        direktimport_komma_kunde
        direktimport_komma_lieferant
        pipegetrennt
        direktimport_semikolon
        direktimport_semikolon_kunde
        direktimport_semikolon_lieferant
        semikolongetrennt_kunde
        kommagetrennt_kunde
        tabgetrennt_kunde
        pipegetrennt_kunde
        direktimport_semikolon_projekt
        direktimport_komma_projekt
        kommagetrennt_Auftrag
        semikolongetrennt_Auftrag
    End Enum

    ''' <summary>
    ''' Dim at class level makes this field Private, so outside the class it is reachable only
    ''' through LexwareDatabase.
    ''' </summary>
    Dim _LexwareDatabase As String

    ''' <summary>
    ''' A derived class can replace Get and Set. An override that does not call MyBase leaves
    ''' _LexwareDatabase unchanged, so code in this class reading the field sees a different value
    ''' than callers of the property.
    ''' </summary>
    Public Overridable Property LexwareDatabase As String
        Get
            Return _LexwareDatabase
        End Get
        Set(ByVal value As String)
            _LexwareDatabase = value
        End Set
    End Property
    ''' <summary>
    ''' Profilname, Profilbeschreibung and the company fields start as "", not Nothing, so String
    ''' methods on them work before anything is assigned.
    ''' </summary>
    Public Profilname As String = "" 'Dateiname der Datei.
    Public Profilbeschreibung As String = "" 'A3 Lexware Datenbankname
    Public watchExtDrives As Boolean = False 'Flag ob Externe drives überwacht werden sollen.
    Public chk2ndExportpath As Boolean = False 'flag ob ein zweiter Exportpfad verusht werden soll.
    Public secondExportpath As String = "" 'zweiter Exportpfaf für Backup
    ''' <summary>
    ''' The default ends with a backslash, as Exportpath does. A folder set without one needs a
    ''' separator before a file name, or the name merges into the last folder: "...\Import" &amp;
    ''' "a.csv" gives "...\Importa.csv".
    ''' </summary>
    Public Importpath As String = My.Computer.FileSystem.SpecialDirectories.Desktop & "\Import\" 'Importpfad.
    Public Importpath_ftpFile_delete As Boolean = True 'setting, ob FTP-Server die Dateien oder die lokal heruntergeladenen gelöscht werden.
    Public Exportpath As String = My.Computer.FileSystem.SpecialDirectories.Desktop & "\Ablage\" 'Exportpfad
    Public ExportpathExportmodul As String = "" 'Exportpfad für XMl, Excel und Pdf Dateien, wenn die Datei NICHT archiviert werden soll
    Public ShopfactoryUseURL As Boolean = False
    Public ShopfactoryUsername As String = "" 'Shopfactry Username
    Public ShopfactoryPassword As String = "" 'Shopfactory Pass
    ''' <summary>
    ''' Not initialized, so this starts as AuftragProExcelDatei, the member with value 0.
    ''' </summary>
    Public TableFormat As tblFormat 'Auftragstabelle pro Excel Datei oder pro Excel Zeile
    Public Lizenztyp As Integer = -1 'Lizenztyp aus Lexware Kunden/Lieferanten Export
    Public TimerBestellungStunde1, TimerBestellungStunde2 As Integer
    Public TimerExportSek As Integer = 0 'Timer für Export von Aufträgen.
    Public ImportTimer As Integer = 10 'Timer für Import Datein Standard 10 sekunden
    Public TimerExportKennungFF As String = "" 'Kennung in welcher Freifeldnummer die Timerkennung eingetragen ist für Export von Aufträgen.
    Public ChargeNeu_0CH_1CHSN_2Frage As Integer = 0
    Public NachkommastellenPreis As String = ""
    Public NachkommastellenMenge As String = ""
    Public Importfile2Notiz As Boolean = False 'soll Dateiname in Dateiinfo zu den Aufträge eingetragen werden?
    Public Ver2Iv As Boolean = False 'Soll eine Verbindlichkeit ausgegeben werden?
    ''' <summary>
    ''' Has no initializer, so this is Nothing, while most path fields here start as "". The =
    ''' operator and String.IsNullOrEmpty treat both as empty, but calling a String method such as
    ''' Trim on Nothing throws NullReferenceException.
    ''' </summary>
    Public csv_edi_Verzeichnis As String 'direktes Importverzeichnis, wenn der Flex EDI-Import die Dateien nicht verschiebt
    Public EDINVE As Boolean = False 'Soll ein NVE-Eintrag erzeugt werden?
    Public EDIDESADVPath As String = "" ' Import Verzeichnis für DESADV Exportgefiles
    Public EDIINVOICEPath As String = "" 'Import -""- Rechnungen
    Public EDIORDRSPPath As String = "" 'Import -""- ORDERSP
    Public CreateClient As Boolean = False
    Public CreateArtikel As Boolean = False 'setting, ob Artikel angelegt werden sollen
    ''' <summary>
    ''' Not initialized, so this starts as nur_Stammartikel, the member with value 0.
    ''' </summary>
    Public CreateOrderPosAs As OrderPosFormat 'Einstellung, ob alle Artikel mit Stamm und Artikel Nr überfüllt werden. 
    Public AK_ANr_aus_Dateiname As Boolean = False 'Soll die Anzahl der einzulesenden Aufträge auf die Verdichtung über die ersten beiden Characthers aus dem Dateiname geprüft werden?


    'Firmendaten
    Public Firmenname As String = ""
    Public Firmenanschrift1 As String = ""
    Public Firmenanschrift2 As String = ""
    Public Firmenanschrift3 As String = ""
    Public Firmenkontakt1 As String = ""
    Public Firmenkontakt2 As String = ""
    Public Firmenkontakt3 As String = ""
    Public Firmenkontakt4 As String = ""
    Public Firmenkontakt5 As String = ""
    Public Firmenbankname As String = ""
    Public FirmenbankBLZ As String = ""
    Public Firmenkontonummer As String = ""
    Public FirmenEigeneKundennummer As String = ""


    Public Flag As Boolean = True 'Firma aus Warenempfänger einlesen
    Public Anschrift2Vorgang As Boolean = False 'Vorgang Anschrift 2
    Public OrderGrundzahlart As Integer = 0 'Kontaktart Vorgangsdaten
    Public OrderGrundzahlartChk As Boolean = True  'Kontaktart Vorgangsdaten
    Public OrderZahlartKundenstammChk As Boolean = False  'Kontaktart Kundenstammdaten sind überschreibt Kontaktart Vorgangsdaten
    Public OrderZahlungsbedingungKundenstammChk As Boolean = False  'Kontaktart Kundenstammdaten sind überschreibt Kontaktart Vorgangsdaten = False
    Public OrderAuftragsartChk As Boolean = False 'Auftragsart
    Public OrderAuftragsartIdx As Integer
    Public OrderAuftragsartZIdx As Integer 'zusammengefasste Felder aus Auftragsart
    Public OrderAbsenderEDIChk As Boolean = False
    Public OrderAbsenderEDIFF As Integer = 1
    Public OrderBearbeiter As String = ""
    Public OrderBearbeiterChk As Boolean = False
    Public OrderBearbeiterIdx As Integer
    Public OrderBearbeiterLIdx As Integer
    Public OrderClientIdDefaultChk As Boolean = False  'Client Default als Bezeichnung verwenden
    Public OrderClientIdDefault As String
    Public OrderchkLLTicketsystem As Boolean = False
    Public OrderchkLLTicketNr As String
    Public OrderchkLLTicketZeit As Integer
    Public OrderchkLLEinheit As Integer 'Liegt als Liste vor
    Public OrderchkLLGesamtzeitAFF As Integer
    Public OrderItemQtyChk As Boolean = False 'Liegt als Liste vor
    Public OrderItemQtyIdx As Integer
    Public OrderItemQtyGiftChk As Boolean = False 'Liegt als Liste vor
    Public OrderItemQtyGiftIdx As Integer
    Public OrderLLZeitaus2PositionenChk As Boolean = False 'Menge bei Mengeneinheit Zeit aus 2 verschiedenen Feldern entnehmen
    Public OrderLLZeitaus2PositionenDatumChk As Boolean = False
    Public OrderLLPause1Chk As Boolean = False
    Public OrderLLPause1StartH As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLPause1StartMin As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLPause1LängeMin As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLPause2Chk As Boolean = False
    Public OrderLLPause2StartH As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLPause2StartMin As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLPause2LängeMin As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLQtyaus2PositionenBerechnenBeginIdx As Integer
    Public OrderLLQtyaus2PositionenBerechnenBeginDatumIdx As Integer
    Public OrderLLQtyBerechnenChk As Boolean = False 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLQtyBerechnenBeginIdx As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLQtyBerechnenEndeIdx As Integer 'Zeitanteil in AK in Stunden und 10 tel
    Public OrderLLAufrundenChk As Boolean = False  'Zeitanteil in AK in Stunden und 10 tel

    Public OrderItemAbstand As Integer 'immer 0


    Public ClientNoBeiLieferantChk As Boolean = False
    Public ClientNoAusDateiname As Boolean = False
    Public OrderClientIdChk As Boolean = False 'Import nach Nutzer mit der Bezeichnung der Client ID
    Public OrderClientIdIdx As Integer
    Public OrderClientIdZIdx As Integer
    Public OrderClientIDStaticChk As Boolean = False 'Client ID Einfügen 
    Public OrderClientIDStatic As String 'Client ID Einfügen

    Public OrdersZusammenfassen As Boolean = False
    ''' <summary>
    ''' Not initialized, so this starts as Kundennummer, the member with value 0.
    ''' </summary>
    Public OrdersZusammenfassenUeber As ZusammenfassenAuftraege
    Public OrdersShippingAddressInDescription As Boolean = False 'Soll die Auftragssatz in Zeile 10 bis 16 aufgenommen werden?
    Public OrdersEDI_Anschrift_in_Kopftext_entfernen As Boolean = False
    Public OrderDebitChk As Boolean = False 'Debitorkonto im Adressfeld
    Public OrderDebitIdx As Integer
    Public OrderDebitLIdx As Integer
    Public OrderItemDeliveryDateChk As Boolean = False 'Lieerdatum kommt in Postionsdaten
    Public OrderDeliveryDateIsEmpty As Boolean = False
    Public OrderDeliveryDateChk As Boolean = False
    Public OrderDeliveryDateIdx As Integer
    Public OrderDeliveryDateLIdx As Integer

    Public OrderEmptyOrdersAllowed As Boolean = False 'Flag ob leere Bestellungen angelegt werden dürfen.
    Public OrderEDIExportBearbeiter As Boolean = False 'EDI Auftragsdatei nach Bearbeiter ohne Kopftext ausgeben.
    Public OrderEDIAuftragsartAuswahl As Boolean = False 'im EDI Export erscheint eine Auswahlmaske für die Auswahlmaske

    Public OrderDateChk As Boolean = False 'Bestelldatum
    Public OrderDateIdx As Integer
    Public OrderDateLIdx As Integer

    Public OrderNLChk As Boolean = False  ' Nebenkosten
    Public OrderNLIdx As Integer
    Public OrderNLLIdx As Integer
    Public OrderNLBezeichnung As String = "Versand & Verpackung"
    Public OrderNLBetrag As Double = 0
    ''' <summary>
    ''' These are separate Booleans. The defaults take the amount from the table (True) and leave
    ''' the fixed amount off (False).
    ''' </summary>
    Public OrderNLBetrag_aus_Tabelle As Boolean = True
    Public OrderNLBetrag_fest As Boolean = False
    Public OrderNLTax As Boolean = False
    Public OrderNLTaxIdx As Integer
    Public OrderNLTaxLIdx As Integer
    Public OrderNLMischOffset As Integer = 0
    Public OrderNLZusammenfassen As Boolean = False

    ''' <summary>
    ''' Each mapping in this block is a Boolean switch followed by its Idx and LIdx integers. Those
    ''' integers have no initializer and start at 0, so a switch turned on with its Idx untouched
    ''' points at position 0.
    ''' </summary>
    Public OrderNumberChk As Boolean = False 'Ordernummer
    Public OrderNumberIdx As Integer
    Public OrderNumberLIdx As Integer
    Public OrderInfoVorChk As Boolean = False 'Info Vor
    Public OrderInfoVorIdx As Integer
    Public OrderInfoVorLIdx As Integer
    Public OrderInfoNachChk As Boolean = False 'Info Nach Positionen
    Public OrderInfoNachIdx As Integer
    Public OrderInfoNachLIdx As Integer
    Public OrderInfoChk As Boolean = False  'Information 1
    Public OrderInfoIdx As Integer
    Public OrderInfoLIdx As Integer 'Länge des Strings
    Public OrderInfo2Chk As Boolean = False  ' Kopftext:Info 2 (bisher keine Verwendung)
    Public OrderInfo2Idx As Integer
    Public OrderInfo2LIdx As Integer 'Länge des Strings
    Public OrderInfo3Chk As Boolean = False  'Information 3
    Public OrderInfo3Idx As Integer
    Public OrderInfo3LIdx As Integer 'Länge des Strings
    Public OrderInfo4Chk As Boolean = False  'Nachtext:Information
    Public OrderInfo4Idx As Integer
    Public OrderInfo4LIdx As Integer 'Länge des Strings
    Public OrderInfo5Chk As Boolean = False  ' Infofeld
    Public OrderInfo5Idx As Integer
    Public OrderInfo5LIdx As Integer 'Länge des Strings
    Public OrderInfo6Chk As Boolean = False  'Lefrist
    Public OrderInfo6Idx As Integer
    Public OrderInfo6LIdx As Integer 'Länge des Strings
    Public OrderBestellnummer As String
    Public OrderIDChk As Boolean = False  'Einlesen der ID
    Public OrderIDIdx As Integer
    Public OrderIDLIdx As Integer
    Public OrderIDExists As Boolean = False
    Public OrderItemsSortieren As Boolean = False 'Stellt die AK in Lexware Ursprungsreihenfolge her
    Public OrderKontakt As Boolean = False  'Kontakt
    Public OrderKostenstelle As String = ""
    Public OrderKostenstelleChk As Boolean = False  'Kostenstelle
    Public OrderKostenstelleIdx As Integer
    Public OrderKostenstelleZIdx As Integer
    Public OrderKostenträgerChk As Boolean = False 'Kostenträger ist immer in Lexware Projektnummer
    Public OrderKostenträgerIdx As Integer
    Public OrderKostenträgerZIdx As Integer
    Public OrderKundengruppeChk As Boolean = False 'Preisgruppe
    Public OrderKundengruppeIdx As Integer
    Public OrderKundengruppeZIdx As Integer
    ''' <summary>
    ''' OrderLagerbuchung and OrderLagerbuchungbeinegativ start True, while OrderLagerbuchungbeiIA
    ''' starts False.
    ''' </summary>
    Public OrderLagerbuchung As Boolean = True 'Lagerbuchung findet statt
    Public OrderLagerbuchungbeinegativ As Boolean = True
    Public OrderLagerbuchungbeiIA As Boolean = False
    Public OrderMandantChk As Boolean = False
    Public OrderMandantIdx As Integer
    Public OrderMandantZIdx As Integer
    Public OrderPaymentIdChk As Boolean = False  'Zahlungsbedingung aus Auftragsdaten
    Public OrderPaymentIdIdx As Integer
    Public OrderPaymentIdZIdx As Integer
    Public OrderProjektCreateChk As Boolean = True 'Projekte sollen im Zuge des Auftragsimports angelegt werden.
    Public OrderProjektNrChk As Boolean = False 'Projektnummer wird in Auftrag- und Projektdaten eingetragen
    Public OrderProjektNrIdx As Integer
    Public OrderProjektNrZIdx As Integer
    Public OrderProjektNameChk As Boolean = False 'Projektnamen
    Public OrderProjektNameIdx As Integer
    Public OrderProjektNameZIdx As Integer
    Public OrderProjektBeschreibungVerwenden As Boolean 'Projektbeschreibung aus Terminnotizen
    Public OrderPosMenge0Chk As Boolean = False  'Posmenge O mit Service Text
    Public OrderPosMengeMax As Integer = 0 ' int max bei 0 nicht checken größere Mengen auf ein FF legen
    Public OrderPosAnhängen As Boolean = False 'Auftragspositionen anhängen
    Public OrderPosAnhängenKennungBestellNr As String = "%" ' Kennung, das die neu eingelesenen Auftragspositionen angehangen werden sollen Aufträge anhängen.
    Public OrderPosAnhängen_inkl_QuellauftragPos As Boolean = False
    ''' <summary>
    ''' The defaults end with ": ", so a value appended directly reads as "Seriennummer: 123" or
    ''' "Chargennummer: 123".
    ''' </summary>
    Public OrderPostextZusatzbezeichnung_2_Menge1 As String = "Seriennummer: "
    Public OrderPostextZusatzbezeichnung_2_Mengeab2 As String = "Chargennummer: "
    Public OrderPostextZusatzbezeichnung_1 As String = "Lagerplatz: "
    Public OrderRabattEuroOhneSpalteChk As Boolean = False
    Public OrderRabattEuroChk As Boolean = False 'Rabatt in Euro
    Public OrderRabattEuroIdx As Integer
    Public OrderRabattEuroZIdx As Integer
    Public OrderRabattProzChk As Boolean = False 'Rabatt in Prozent
    Public OrderRabattProzIdx As Integer
    Public OrderRabattProzZIdx As Integer
    Public OrderRFFAFFChk As Boolean = False  'Auftragsdatenfeld in dem die LieferantenNUmmer abgespeichert wird
    Public OrderRFFAFFFreifeld As Integer = 1
    Public OrderSammelbestellnummerChk As Boolean = False 'Sammelbestellnummer
    Public OrderSammelbestellnummerFreifeld As Integer = 1
    Public OrderVersandtokenChk As Boolean = False  'Versandtoken
    Public OrderVersandtokenFreifeld As Integer = 1
    Public OrderVersandtokenInland As String
    Public OrderVersandtokenAusland As String
    Public OrderVertreterChk As Boolean = False 'Vertreter wird aus CSV oder Adressdaten übernommen werden
    Public OrderVertreterID As Integer = 0 'Vertretungsfeld
    Public OrderVertreterEinlesenChk = False  'Vertreter mit Nr kommt aus CSV
    Public OrderVertreterEinlesenIdx As Integer
    Public OrderVertreterEinlesenZIdx As Integer
    Public OrderVersandartChk = False  'Versandart ist wichtig bei Lexware
    Public OrderVersandartIdx As Integer
    Public OrderVersandartLIdx As Integer
    Public OrderZahlungsbed_in_AAFChk As Boolean = False  'Zahlungsbedingung im Auftragszusatzfeld
    Public OrderZahlungsbed_in_AAFNr As Integer = 1
    Public OrderGLNWarenempfängerfreifeldChk As Boolean = False
    Public OrderGLNWarenempfängerfreifeld As Integer = 1
    Public OrderGLNWarenendempfängerfreifeldChk As Boolean = False
    Public OrderGLNWarenendempfängerfreifeld As Integer = 1
    ''' <summary>
    ''' Starts at 0, while the other Freifeld numbers in this class start at 1.
    ''' </summary>
    Public OrderEDIExportKennungFreifeld As Integer = 0  'Freifeld in das die EDI Exportkennung eingetragen werden soll
    Public OrderNumberPräfix As String = "" 'Ausfüllen der Lexoffice BestellNummer. Lexoffice braucht für einen Import von Aufträgen eine Nummernkreis. Nummernkreis muss mit dem hier verwendeten Präfix erweitert werden
    Public OrderNumberSuffix As String = ""
    Public OrderNummernkreisRG As String = "0"
    Public OrderNummernkreisAG As String = "0"
    Public OrderNummernkreisGS As String = "0"
    Public OrderNummernkreisAB As String = "0"

    Public OrderExportmarkierungsfreifeldChk As Boolean = False 'Exportmakierung und Auftragsdatum zurück schreiben
    Public OrderExportXmarkierungsfreifeldChk As Boolean = False 'Exportmakierung und Auftragsdatum zurück schreiben
    Public OrderExportmarkierungsfreifeld As Integer = 1

    Public DeliveryDateChk As Boolean = False 'Lieferdatum
    Public DeliveryDateFreifeld As Integer = 1 'Freifeld in welchem das Lieferdatum steht

    Public DocumentAutoopen As Boolean = False
    Public PrintAuto As Boolean = False
    Public Printer As String = ""
    Public Adobereaderpath As String = ""
    Public createPDF As Boolean = False
    Public createPDFRGBon As Boolean = False
    Public createPDFRG As Boolean = False
    Public AuftragsExPDFDir As String = ""
    Public pdfDateinamemitAuftragsart As Boolean 'Dateiname um die AufträgsArt zu erweitern?
    Public pdfDateinamemitBestellnummer As Boolean 'Dateiname um die Bestellnummer zu erweitern?
    Public pdfVorlageVerwenden As Boolean = False 'Soll eine Vorlagedatei für pdf Belegausdruck verwendet werden
    Public pdfVorlage As String = "" 'Pfad der Vorlagedatei 
    Public PDFAbsenderAusblenden As Boolean = False
    Public PDFStartposition As Integer = 130
    Public pdfSpalteGewichtausblenden As Boolean = False
    Public pdfUnterschrift As Boolean = False
    Public pdfBelegBarcode As Boolean = False
    Public pdfFußtxt As Boolean = False
    Public pdfLieferart As Boolean = False
    Public pdfSummengewicht As Boolean = False

    Public ChkEDIArtikelNrOnly As Boolean = False
    Public ItemWarengruppe As String

    Public OrderItemNoChk As Boolean = False 'Artikelnummer
    Public OrderItemNoIdx As Integer
    Public OrderItemNoLIdx As Integer
    Public OrderItemNoStandardChk As Boolean = False
    Public OrderItemNoStandard As String = ""
    Public ItemChargeChk As Boolean = False  'Charge
    Public ItemChargeIdx As Integer
    Public ItemChargeLagerChk As Boolean = False  'Einlesen der Charge in die Lagerdaten
    Public ItemChargeLagerIdx As Integer
    Public ItemNoLiefChk As Boolean = False 'Einlesen von AK Lieferantenartikelnummern
    Public ItemNoLiefIdx As Integer
    Public ItemSteuerChk As Boolean = False 'steuerschlüssel
    Public ItemSteuerEURChk As Boolean = False
    Public ItemSteuerIdx As Integer
    Public ItemEANChk As Boolean = False 'EAN
    Public ItemEANIdx As Integer
    Public ItemGewichtChk As Boolean = False 'gewciht
    Public ItemGewichtIdx As Integer
    Public ItemGewichtsangaben As Integer
    Public ItemEinheitChk As Boolean = False  ' Maßeinheit
    Public ItemEinheitIdx As Integer
    Public ItemEinheitLIdx As Integer
    Public ItemLagerstatus As Boolean = False 'Lagerstatus muss als Boolean übergeben werden
    Public ItemLagernameChk As Boolean = False  'Lagername
    Public ItemLagernameIdx As Integer
    Public ItemLagerortChk As Boolean = False 'Lagerort
    Public ItemLagerortIdx As Integer
    Public ItemBestandChk As Boolean = False  'Bestand
    Public ItemBestandIdx As Integer
    Public ItemBestandMinChk As Boolean = False  'Mindestbestand
    Public ItemBestandMinIdx As Integer
    Public ItemMatchcodeChk As Boolean = False  'Matchcode
    Public ItemMatchcodeIdx As Integer
    Public ItemNrFreifeldChk As Boolean = False 'Freifeldt 1
    ''' <summary>
    ''' Starts at 1, while the other Idx fields here have no initializer and start at 0.
    ''' </summary>
    Public ItemNrFreifeldIdx As Integer = 1
    Public ItemBeschreibungVoll As Boolean = False 'immer but Checked?
    Public ItemBeschreibungLeer As Boolean = False  'Leere Beschreibungsfelder dürfen aufgefüllt werden.
    Public ItemBeschreibungChk As Boolean = False  'Beschreibung AK
    Public ItemBeschreibungText As String = ""
    Public ItemBeschreibungIdx As Integer
    Public ItemBeschreibungZusatz As Boolean = False  'Zusatzbeschreibung
    Public ItemBeschreibungZusatzText As String = ""
    Public ItemBeschreibungZusatzIdx As Integer
    Public ItemBeschreibungZusatz2 As Boolean = False  'Zusatzbeschreibung
    Public ItemBeschreibungZusatz2Text As String = ""
    Public ItemBeschreibungZusatz2Idx As Integer
    Public ItemBeschreibungZusatzMischen As Boolean = False
    Public ItemBeschreibungZusatzMischenIdx As Integer
    Public ItemBeschreibungZusatzMischenZIdx As Integer
    Public ItemKurzeschreibungChk As Boolean = False  'kurzbezeichnung AK -> wird in Bezeichnung in Lexware gespeichert
    Public ItemKurzeschreibungIdx As Integer
    Public ItemBezeichnungChk As Boolean = False  'Artikelbezeichnung
    Public ItemBezeichnungIdx As Integer
    Public EDIEinzelpreisAusLexware As Boolean = False  'EDI Einzelpreis nach extstierendem AK Preis befüllen.
    Public ItemPreisfaktorChk As Boolean = False 'Preisfaktor um welchen der Einzelpreis multipliziert wird
    Public ItemPreisfaktorIdx As Integer
    Public ItemEinzelpreisChk As Boolean = False  ' Einzelpreis des Artikels
    Public ItemEinzelpreisIdx As Integer
    Public ItemEKpreisNettoChk As Boolean = False  'EK Preis netto
    Public ItemEKpreisNettoIdx As Integer
    Public ItemRabattProzChk As Boolean = False  'Rabatt in Prozent kommt aus csv
    Public ItemRabattProzIdx As Integer
    ''' <summary>
    ''' Not initialized, so this starts as Prozent, the member with value 0.
    ''' </summary>
    Public ItemRabattangabeIn As DiscountInput
    Public ItemPosNrAusDatei As Boolean = False
    ''' <summary>
    ''' Not initialized, so this starts as Stueckpreis, the member with value 0.
    ''' </summary>
    Public ItemPreisePro As Artikelpreis
    Public ItemBeschreibungMischen As Boolean = False
    Public ItemTypeChk As Boolean = False  'Artikelart -> muss immer auf lagerartikel stehen
    Public ItemTypeIdx As Integer 'Artikelart -> muss immer auf lagerartikel stehen
    Public Einheitumrechnung As String = ""  'Einheitenumrechnung
    Public ItemWrGrpkurzChk As Boolean = False  'Warengruppe Kurz
    Public ItemWrGrpkurzIdx As Integer
    Public ItemWrGrpChk As Boolean = False  'Warengruppe AK
    Public ItemWrGrpIdx As Integer
    Public ItemsZusammenfassen As Boolean = False
    ''' <summary>
    ''' Not initialized, so this starts as Artikelnummer, the member with value 0.
    ''' </summary>
    Public ItemsZusammenfassenUeber As ZusammenfassenArtikel
    Public ItemFF1Chk As Boolean = False  'checkbox ob Freifeld1 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF1Idx As Integer
    Public ItemFF2Chk As Boolean = False  'checkbox ob Freifeld2 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF2Idx As Integer
    Public ItemFF3Chk As Boolean = False  'checkbox ob Freifeld3 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF3Idx As Integer
    Public ItemFF4Chk As Boolean = False  'checkbox ob Freifeld4 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF4Idx As Integer
    Public ItemFF5Chk As Boolean = False  'checkbox ob Freifeld5 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF5Idx As Integer
    Public ItemFF6Chk As Boolean = False  'checkbox ob Freifeld6 genutzt wird. Eintrag in Tabellenspalte. Wert 3 erste Vorgangsdatenfeld, Formatierung in Profile einlesen.
    Public ItemFF6Idx As Integer
    Public ItemUpdateItemPrice As Boolean = False   'setting, ob Artikel bei Importfile immer update wird.
    Public ItemUpdateItemEKPrice As Boolean = False 'setting, ob Artikel bei Importfile immer update wird. (Import aus Preisliste)
    Public ItemLagerdatenimport As Boolean 'Kontrollfeld ob Lagerdaten bei Item Import importiert werden sollen.
    Public ItemAuftragsdatumalsLagerdatum As Boolean
    Public Lagereintrag_nach_Datum_pruefen As Boolean = False 'Flag ob das Datum im csv Datum größer als die Lagerzubuchung liegt.
    Public PreisgruppeExport As Integer = 1
    ''' <summary>
    ''' All three price-group flags start True, so they are all switched on in a new profile.
    ''' </summary>
    Public Preisgruppe1Import As Boolean = True
    Public Preisgruppe2Import As Boolean = True
    Public Preisgruppe3Import As Boolean = True
    Public ItemPfandArtikelNr As String = ";;" 'Artikelnummer des Pfandartikels.
    Public chkOTZahlungausXML As Boolean = False
    Public Clientdiscount As Boolean = True
    Public GLNFirma As String = ""
    Public ClientFirstToUpper As Boolean = False
    Public UpdateLieferadresse As Boolean 'Update der Lieferadresse . Evt in EDIuser anpassen
    Public ClientUseClientdata As Boolean 'Kundendatenimport soll die Kundendaten aktualisieren.
    Public UpdateClient As Boolean = False ' Kundendaten z.B. Email überschreiben
    Public PaymentTermID As Integer = 0
    Public Branche As Integer = 0 'Precis-ID für Shopfactory Kunden
    Public Kundengruppe As Integer = 0
    Public KundenMatchcode As Boolean = False
    Public KundenMatchcodeIdx As Integer
    Public KundenMatchcodeZIdx As Integer
    Public USTID As Boolean = False
    Public USTIDIdx As Integer
    Public USTIDZIdx As Integer

    Public AdresseAnrede As Boolean = False
    Public AdresseAnredeIdx As Integer
    Public AdresseAnredeZIdx As Integer
    Public AdresseFirma As Boolean = False
    Public AdresseFirmaIdx As Integer
    Public AdresseFirmaZIdx As Integer
    Public AdresseName As Boolean = False
    Public AdresseNameIdx As Integer
    Public AdresseNameZIdx As Integer
    Public AdresseVorname As Boolean = False
    Public AdresseVornameIdx As Integer
    Public AdresseVornameZIdx As Integer
    Public AdresseZusatz As Boolean = False
    Public AdresseZusatzIdx As Integer
    Public AdresseZusatzZIdx As Integer
    Public AdresseAnsprech As Boolean = False
    Public AdresseAnsprechIdx As Integer
    Public AdresseAnsprechZIdx As Integer
    Public AdresseStrasse As Boolean = False
    Public AdresseStrasseIdx As Integer
    Public AdresseStrasseZIdx As Integer
    Public AdresseHausnummer As Boolean = False
    Public AdresseHausnummerIdx As Integer
    Public AdresseHausnummerZIdx As Integer
    Public AdresseOrt As Boolean = False
    Public AdresseOrtIdx As Integer
    Public AdresseOrtZIdx As Integer
    Public AdressePLZ As Boolean = False
    Public AdressePLZIdx As Integer
    Public AdressePLZZIdx As Integer
    Public AdresseLand As Boolean = False
    Public AdresseLandIdx As Integer
    Public AdresseLandZIdx As Integer
    Public AdresseTel1 As Boolean = False
    Public AdresseTel1Idx As Integer
    Public AdresseTel1ZIdx As Integer
    Public AdresseTel2 As Boolean = False
    Public AdresseTel2Idx As Integer
    Public AdresseTel2ZIdx As Integer
    Public AdresseTel3 As Boolean = False
    Public AdresseTel3Idx As Integer
    Public AdresseTel3ZIdx As Integer
    Public AdresseMobil As Boolean = False
    Public AdresseMobilIdx As Integer
    Public AdresseMobilZIdx As Integer
    Public AdresseFax As Boolean = False
    Public AdresseFaxIdx As Integer
    Public AdresseFaxZIdx As Integer
    Public AdresseEmail As Boolean = False
    Public AdresseEmailIdx As Integer
    Public AdresseEmailZIdx As Integer
    Public AdresseEmail2 As Boolean = False
    Public AdresseEmail2Idx As Integer
    Public AdresseEmail2ZIdx As Integer
    Public AdresseWeb As Boolean = False
    Public AdresseWebIdx As Integer
    Public AdresseWebZIdx As Integer
    Public AdresseFreifeldText1Chk As Boolean = False  'Soll 1. Freifeldtext überschrieben werden? Damit Update von Adressen mit leerem Eintrag nicht mit Freifeld übersbrieben wird.
    Public AdresseFreifeldText1Idx As Integer
    Public AdresseText1toFreifeld As Integer = 1

    Public LieferAnschrift As Boolean = False  'LieferAnschrift als UmbuchAnschrift anlegennpruefun
    Public LieferAnrede As Boolean = False
    Public LieferAnredeIdx As Integer
    Public LieferAnredeZIdx As Integer
    Public LieferFirma As Boolean = False
    Public LieferFirmaIdx As Integer
    Public LieferFirmaZIdx As Integer
    Public LieferName As Boolean = False
    Public LieferNameIdx As Integer
    Public LieferNameZIdx As Integer
    Public LieferVorname As Boolean = False
    Public LieferVornameIdx As Integer
    Public LieferVornameZIdx As Integer
    Public LieferZusatz As Boolean = False
    Public LieferZusatzIdx As Integer
    Public LieferZusatzZIdx As Integer
    Public LieferAnsprech As Boolean = False
    Public LieferAnsprechIdx As Integer
    Public LieferAnsprechZIdx As Integer
    Public LieferStrasse As Boolean = False
    Public LieferStrasseIdx As Integer
    Public LieferStrasseZIdx As Integer
    Public LieferHausnummer As Boolean = False
    Public LieferHausnummerIdx As Integer
    Public LieferHausnummerZIdx As Integer
    Public LieferOrt As Boolean = False
    Public LieferOrtIdx As Integer
    Public LieferOrtZIdx As Integer
    Public LieferPLZ As Boolean = False
    Public LieferPLZIdx As Integer
    Public LieferPLZZIdx As Integer
    Public LieferLand As Boolean = False
    Public LieferLandIdx As Integer
    Public LieferLandZIdx As Integer
    Public LieferTel1 As Boolean = False
    Public LieferTel1Idx As Integer
    Public LieferTel1ZIdx As Integer
    Public LieferTel2 As Boolean = False
    Public LieferTel2Idx As Integer
    Public LieferTel2ZIdx As Integer
    Public LieferTel3 As Boolean = False
    Public LieferTel3Idx As Integer
    Public LieferTel3ZIdx As Integer
    Public LieferMobil As Boolean = False
    Public LieferMobilIdx As Integer
    Public LieferMobilZIdx As Integer
    Public LieferFax As Boolean = False
    Public LieferFaxIdx As Integer
    Public LieferFaxZIdx As Integer
    Public LieferEmail As Boolean = False
    Public LieferEmailIdx As Integer
    Public LieferEmailZIdx As Integer
    Public LieferEmail2 As Boolean = False
    Public LieferEmail2Idx As Integer
    Public LieferEmail2ZIdx As Integer
    Public LieferWeb As Boolean = False
    Public LieferWebIdx As Integer
    Public LieferWebZIdx As Integer
    Public LieferVersand As Integer = 0

    ''' <summary>
    ''' Nothing until an array is assigned. Length and For Each throw on Nothing, so check before
    ''' use.
    ''' </summary>
    Public InputTabColumns() As Tabellenspalte
    Public ScannerzeichensatzDE As Boolean = True
    ''' <summary>
    ''' Nothing until an array is assigned. Nothing here ties it to chkExport_nach_Kundengruppen, so
    ''' it can still be Nothing when that flag is True.
    ''' </summary>
    Public Export_nach_Kundengruppen() As Integer
    Public chkExport_nach_Kundengruppen As Boolean
    ''' <summary>
    ''' All Mobilager flags start True, so each of them is switched on in a new profile.
    ''' </summary>
    Public MobilagerPreis1 As Boolean = True
    Public MobilagerPreis2 As Boolean = True
    Public MobilagerPreis3 As Boolean = True
    Public MobilagerLagername As Boolean = True
    Public MobilagerLagerort As Boolean = True
    Public MobilagerReservierung As Boolean = True
    Public MobilagerBestand As Boolean = True
    Public MobilagerMatchcode As Boolean = True

    Public Bank As Boolean = False
    Public BankabweichenderInhaber As Boolean = False  'Spaltenindex Bankinhaber
    Public BankKtoInhIdx As Integer
    Public BankKtoInhZIdx As Integer
    Public Bankname As Boolean = False
    Public BanknameIdx As Integer
    Public BanknameZIdx As Integer
    Public BankBLZ As Boolean = False
    Public BankBLZIdx As Integer
    Public BankBLZZIdx As Integer
    Public BankKtoNr As Boolean = False
    Public BankKtoNrIdx As Integer
    Public BankKtoNrZIdx As Integer
    Public BankIBAN As Boolean = False
    Public BankIBANIdx As Integer
    Public BankIBANZIdx As Integer
    Public BankBIC As Boolean = False
    Public BankBICIdx As Integer
    Public BankBICZIdx As Integer

    Public SEPAMandatUpdate As Boolean = False
    Public MandateNr As Boolean = False
    Public MandateNrIdx As Integer
    Public MandateNrZIdx As Integer
    Public MandatdatCreated As Boolean = False
    Public MandatdatCreatedIdx As Integer
    Public MandatdatCreatedZIdx As Integer
    Public MandatdatValidTo As Boolean = False
    Public MandatdatValidToIdx As Integer
    Public MandatdatValidToZIdx As Integer
    Public MandatdatFirstUse As Boolean = False
    Public MandatdatFirstUseIdx As Integer
    Public MandatdatFirstUseZIdx As Integer
    Public MandatdatLastUse As Boolean = False
    Public MandatdatLastUseIdx As Integer
    Public MandatdatLastUseZIdx As Integer
    Public MandatdatRevokedAt As Boolean = False
    Public MandatdatRevokedAtIdx As Integer
    Public MandatdatRevokedAtZIdx As Integer
    Public MandatdatReception As Boolean = False
    Public MandatdatReceptionIdx As Integer
    Public MandatdatReceptionZIdx As Integer
    Public MandatdatExpiration As Boolean = False
    Public MandatdatExpirationIdx As Integer
    Public MandatdatExpirationZIdx As Integer
    Public MandatlStatus As Boolean = False
    Public MandatlStatusIdx As Integer
    Public MandatlStatusZIdx As Integer
    Public MandatlRecurrent As Boolean = False
    Public MandatlRecurrentIdx As Integer
    Public MandatlRecurrentZIdx As Integer
    Public MandatlType As Boolean = False
    Public MandatlTypeIdx As Integer
    Public MandatlTypeZIdx As Integer

    Public WebOrdersUmsatzsteuerbar As Boolean = True

    Public Matchcodegenerierung As Integer = 0 'UserMatchcodeeingaben
    Public ImportOrders As Boolean = True
    Public ImportAdress As Boolean = False
    Public ImportItems As Boolean = False

    ''' <summary>
    ''' Not initialized, so this starts as xls, the member with value 0.
    ''' </summary>
    Public csvType As csvTypelist
    Public csvTypeDirektCRLFdetect As Boolean 'Flag ob beim Direktimport von csv Dateien der CRLF pro Zeile automatisc erkannt werden soll (Bei DKV und Lohnknecht Dateien)
    Public Standardsteuer As Double 'Standardsteuersatz bei Importfiles
    Public AskNLSteuer As Boolean = False 'Soll die Nebenkostensteuer gefragt werden?
    ''' <summary>
    ''' Not initialized, so this starts as Brutto, the member with value 0.
    ''' </summary>
    Public Preisangaben As preise 'KOmma bei den Währungsangaben
    Public ImportStartZeile As Integer = 1 'Zeile ab der der Excelimport starten soll
    Public DebitorenkontoFestChk As Boolean = False 'Setting ob ein festes Debitorenkonto für alle Aufträge verwendet werden soll.
    Public DebitorenkontoFest As String = ""
    Public CheckKundennummer As Boolean = False
    Public CheckArtikelnummer As Boolean = False
    Public CheckBestellnummer As Boolean = False
    Public CheckArtikelLagerbestand As Boolean = True
    Public CheckErsteZeileArtikeldaten As Boolean = False
    Public CheckArtikelIDFreifeld As Boolean = False
    Public CheckArtikelIDFreifeldNr As Integer = 1
    Public CheckKundenIDFreifeld As Boolean = False
    Public CheckKundenIDFreifeldNr As Integer = 1
    Public MobilAndroid As Boolean = False


    Public ExcelSkipHidden As Boolean = False 'VersteckteExcelblätter, Spalten und Zeilen beim Excel Import überspringen.

    Public Service As Boolean = False 'Servicekonto für Lexware
    Public StrasseNrInLexfeldStrasse As Boolean = False
    Public VerwendungKundennummer As Integer = 0 '1= Kundennummer ist erforderlich für Kundenneuanlage, wenn leer, soll aus der Adresse ein Matchcode generiert werden.

    ''' <summary>
    ''' The FTP fields have no initializer and start as Nothing, unlike the smtp fields below, which
    ''' start as "". Concatenating with &amp; treats Nothing as "", but String methods on these
    ''' throw until a value is assigned.
    ''' </summary>
    Public ftpServer As String
    Public ftpPort As String
    Public ftpUser As String
    Public ftpPass As String
    Public ftpDir As String

    Public smtpserver As String = ""
    Public smtppass As String = ""
    Public smtpuser As String = ""
    Public smtpport As String = ""
    Public MailBetreff As String = ""
    Public MailText As String = ""
    Public chkMail As Boolean = False
    Public chkSendPDFMail As Boolean = False
    Public chkSendInfoMail As Boolean = False
    Public chkSSL As Boolean = False
    Public Mailto As String = ""
    Public Mailfrom As String = ""
    ''' <summary>
    ''' Not instantiated, so this is Nothing until a list is assigned. An ArrayList holds Object, so
    ''' every element read needs a cast.
    ''' </summary>
    Public Bearbeiterliste As ArrayList
    Public NummernkreisausVertreter As Boolean = True 'ist als einzige Profileinstellung ohne Gui durch user änderbar
    Public SpecialCode As String = "0"
    Public Dateicodierung As Integer = 1 '1=UTF-8 0=ANSICII für Import Files
    Public SpecialCodeInfoString As String = ""
    Public ftpActiveMode As Boolean

    Public FOBAnzahlAusdrucke As Integer = 1 'FOP Ausdrucke anzahl
    Public FOPKommissionierscheinVorlage As String = "kommissionsschein.xsl" 'FOP Dateinamen
    Public FOPRechnungVorlage As String = "rechnung.xsl" 'FOP Dateinamen
    ''' <summary>
    ''' This is the only template name without an initializer, so it is Nothing rather than a file
    ''' name.
    ''' </summary>
    Public FOPInternetauftragVorlage As String 'FOP Dateinamen
    Public FOPLieferscheinVorlage As String = "lieferschein.xsl" 'FOP Dateinamen
    Public FOPRechnungskorrekturVorlage As String = "rechnungskorrektur.xsl" 'FOP Dateinamen
    ''' <summary>
    ''' Angebot and Auftragsbestätigung default to the same rechnung.xsl as FOPRechnungVorlage, and
    ''' FOPBonRGVorlage shares bon.xsl with FOPBonVorlage. These are separate strings, so changing
    ''' one default leaves the others unchanged.
    ''' </summary>
    Public FOPAngebotVorlage As String = "rechnung.xsl" 'FOP Dateinamen
    Public FOPAuftragsbestätigungVorlage As String = "rechnung.xsl" 'FOP Dateinamen
    Public FOPBonVorlage As String = "bon.xsl" 'FOP Dateinamen
    Public FOPBonRGVorlage As String = "bon.xsl" 'FOP Dateinamen
    ''' <summary>
    ''' Empty by default, unlike the other templates, which each name an .xsl file.
    ''' </summary>
    Public FOPEtikettenVorlage As String = "" 'FOP Dateinamen

    Public securPharmcertfile As String
    Public securPharmpass As String
    Public securPharmauthServer As String
    Public securPharmAPIServer As String
End Class
