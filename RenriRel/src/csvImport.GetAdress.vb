' Turns one split CSV row into the plugin's address, delivery address, perk and payment values,
' with Main.selectedProfile deciding which fields are read and from which column. In most mappings
' a field is copied only when its profile flag is set, using the matching Idx property as the
' index into line. GetAdressiDeal builds an address from a customer record instead: it reads a row
' through Main.lc and then lets values from sqlite queries replace some fields. GetDbl and
' DiscValue normalise numbers and discounts, and ItemAsGift zeroes an item's prices. GetPayment
' does not throw on bad SEPA data; it raises Message and sets Main.er.
Partial Public Class csvImport

    ''' <summary>
    ''' Builds the billing address from one row. Any field whose profile flag is off keeps its
    ''' default value. Every enabled Idx must point to an existing column of line.
    ''' </summary>
    Private Function GetAdress(line() As String) As IPlugin.Address
        Dim a As IPlugin.Address = Nothing

        If Main.selectedProfile.AdresseAnrede = True Then a.Title = line(Main.selectedProfile.AdresseAnredeIdx)
        If Main.selectedProfile.AdresseAnsprech = True Then a.Ansprech = line(Main.selectedProfile.AdresseAnsprechIdx)
        If Main.selectedProfile.AdresseEmail = True Then
            a.eMail = line(Main.selectedProfile.AdresseEmailIdx)
            ' Only the billing e-mail fields are cut to 60 characters. A 75-character address
            ' keeps its first 60 characters. The delivery e-mail in GetLieferAdress is stored at
            ' full length.
            If a.eMail.Length > 60 Then a.eMail = a.eMail.Substring(0, 60)
        End If
        If Main.selectedProfile.AdresseEmail2 = True Then
            a.eMail2 = line(Main.selectedProfile.AdresseEmail2Idx)
            If a.eMail2.Length > 60 Then a.eMail2 = a.eMail2.Substring(0, 60)
        End If
        If Main.selectedProfile.AdresseFax = True Then a.Telefax = line(Main.selectedProfile.AdresseFaxIdx)
        If Main.selectedProfile.AdresseFirma = True Then a.Company = line(Main.selectedProfile.AdresseFirmaIdx)
        ' The house number goes into Street with a leading space so the street name can be put in
        ' front of it below. For example, "Hauptstr" and "5" give "Hauptstr 5". If only the house
        ' number is enabled, Street keeps the leading space.
        If Main.selectedProfile.AdresseHausnummer = True Then a.Street = " " & line(Main.selectedProfile.AdresseHausnummerIdx)
        If Main.selectedProfile.AdresseLand = True Then a.Country = line(Main.selectedProfile.AdresseLandIdx)
        If Main.selectedProfile.AdresseName = True Then a.LastName = line(Main.selectedProfile.AdresseNameIdx)
        If Main.selectedProfile.AdresseOrt = True Then a.City = line(Main.selectedProfile.AdresseOrtIdx)
        If Main.selectedProfile.AdressePLZ = True Then a.PostCode = line(Main.selectedProfile.AdressePLZIdx)
        ' This must run after the house-number line, because it puts the street name in front of
        ' whatever Street already holds.
        If Main.selectedProfile.AdresseStrasse = True Then a.Street = line(Main.selectedProfile.AdresseStrasseIdx) & a.Street
        If Main.selectedProfile.AdresseTel1 = True Then a.Telephone = line(Main.selectedProfile.AdresseTel1Idx)
        If Main.selectedProfile.AdresseTel2 = True Then a.Telephone2 = line(Main.selectedProfile.AdresseTel2Idx)
        If Main.selectedProfile.AdresseTel3 = True Then a.Telephone3 = line(Main.selectedProfile.AdresseTel3Idx)
        If Main.selectedProfile.AdresseMobil Then a.Mobil = line(Main.selectedProfile.AdresseMobilIdx)
        ' Version 4.1 Neue Checkbox
        If Main.selectedProfile.AdresseVorname = True Then a.FirstName = line(Main.selectedProfile.AdresseVornameIdx)
        ' Without a first-name column, the first word of LastName becomes FirstName and Split with
        ' a limit of 2 keeps the rest intact. For example, "Anna Maria Schulz" gives FirstName
        ' "Anna" and LastName "Maria Schulz". A name without a space is left unchanged.
        If Not Main.selectedProfile.AdresseVorname And Not String.IsNullOrEmpty(a.LastName) Then
            If a.LastName.Contains(" ") Then
                a.FirstName = Split(a.LastName, " ")(0)
                a.LastName = Split(a.LastName, " ", 2)(1)
            End If
        End If
        If Main.selectedProfile.AdresseWeb Then a.Web = line(Main.selectedProfile.AdresseWebIdx)
        If Main.selectedProfile.AdresseZusatz Then a.MiddleName = line(Main.selectedProfile.AdresseZusatzIdx)

        If Main.selectedProfile.USTID = True Then
            a.Umsatzsteuerident = line(Main.selectedProfile.USTIDIdx)
        End If
        ' SteuerbareUmsaetze is set to True only when no VAT ID was read, either because the flag
        ' is off or because the column is empty. Otherwise it keeps its default.
        If String.IsNullOrEmpty(a.Umsatzsteuerident) Then a.SteuerbareUmsaetze = True
        ' Lets pending window messages be processed before the next row is handled.
        Application.DoEvents()

        Return a
    End Function

    ''' <summary>
    ''' Builds the delivery address from the Liefer* profile flags, using the same column mapping,
    ''' street composition and name splitting as GetAdress. It does not truncate e-mails and sets no
    ''' VAT fields.
    ''' </summary>
    Private Function GetLieferAdress(line() As String) As IPlugin.Address
        Dim a As IPlugin.Address = Nothing

        If Main.selectedProfile.LieferAnrede = True Then a.Title = line(Main.selectedProfile.LieferAnredeIdx)
        If Main.selectedProfile.LieferAnsprech = True Then a.Ansprech = line(Main.selectedProfile.LieferAnsprechIdx)
        If Main.selectedProfile.LieferEmail = True Then a.eMail = line(Main.selectedProfile.LieferEmailIdx)
        If Main.selectedProfile.LieferEmail2 = True Then a.eMail2 = line(Main.selectedProfile.LieferEmail2Idx)
        If Main.selectedProfile.LieferFax = True Then a.Telefax = line(Main.selectedProfile.LieferFaxIdx)
        If Main.selectedProfile.LieferFirma = True Then a.Company = line(Main.selectedProfile.LieferFirmaIdx)
        ' The house number gets a leading space and is later prefixed with the street name, as in
        ' GetAdress.
        If Main.selectedProfile.LieferHausnummer = True Then a.Street = " " & line(Main.selectedProfile.LieferHausnummerIdx)
        If Main.selectedProfile.LieferLand = True Then a.Country = line(Main.selectedProfile.LieferLandIdx)
        If Main.selectedProfile.LieferName = True Then a.LastName = line(Main.selectedProfile.LieferNameIdx)
        If Main.selectedProfile.LieferOrt = True Then a.City = line(Main.selectedProfile.LieferOrtIdx)
        If Main.selectedProfile.LieferPLZ = True Then a.PostCode = line(Main.selectedProfile.LieferPLZIdx)
        If Main.selectedProfile.LieferStrasse = True Then a.Street = line(Main.selectedProfile.LieferStrasseIdx) & a.Street
        If Main.selectedProfile.LieferTel1 = True Then a.Telephone = line(Main.selectedProfile.LieferTel1Idx)
        If Main.selectedProfile.LieferTel2 = True Then a.Telephone2 = line(Main.selectedProfile.LieferTel2Idx)
        If Main.selectedProfile.LieferTel3 = True Then a.Telephone3 = line(Main.selectedProfile.LieferTel3Idx)
        If Main.selectedProfile.LieferMobil Then a.Mobil = line(Main.selectedProfile.LieferMobilIdx)
        ' Version 4.1 Neue Checkbox
        If Main.selectedProfile.LieferVorname = True Then a.FirstName = line(Main.selectedProfile.LieferVornameIdx)
        ' Same first-word split as in GetAdress: "Max Mustermann" gives FirstName "Max" and
        ' LastName "Mustermann" when no first-name column is set.
        If Not Main.selectedProfile.LieferVorname And Not String.IsNullOrEmpty(a.LastName) Then
            If a.LastName.Contains(" ") Then
                a.FirstName = Split(a.LastName, " ")(0)
                a.LastName = Split(a.LastName, " ", 2)(1)
            End If
        End If
        If Main.selectedProfile.LieferWeb Then a.Web = line(Main.selectedProfile.LieferWebIdx)
        If Main.selectedProfile.LieferZusatz Then a.MiddleName = line(Main.selectedProfile.LieferZusatzIdx)

        Application.DoEvents()
        Return a
    End Function

    ''' <summary>
    ''' Fills an address from the stored customer record for KdNr, then replaces some fields with
    ''' non-empty values from the sqlite queries. Fields left blank by both sources keep their
    ''' default values.
    ''' </summary>
    Private Function GetAdressiDeal(KdNr As String) As IPlugin.Address
        Dim a As IPlugin.Address = Nothing

        ' Doubles single quotes so KdNr can sit inside a quoted SQL literal: O'Neil becomes
        ' O''Neil. Because KdNr is reassigned here, the sqlite queries below also use the escaped
        ' value.
        KdNr = Replace(KdNr, "'", "''")
        ' If GetRow returns Nothing, the block below is skipped and only the sqlite overrides can
        ' fill the address.
        Dim DR As DataRow = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & KdNr & "'")

        If Not DR Is Nothing Then
            a.Title = DR("Anschrift_Anrede")
            a.Ansprech = DR("Anschrift_Ansprech")
            a.eMail = DR("Anschrift_Email")
            a.eMail2 = DR("Anschrift_Email2")
            a.Telefax = DR("Anschrift_Fax")
            a.Company = DR("Anschrift_Firma")
            ' Same street composition as in the CSV methods. A non-empty house number becomes "
            ' 12", and the street name is put in front of it a few lines below.
            If Not String.IsNullOrEmpty(DR("Anschrift_HausNr")) Then a.Street = " " & DR("Anschrift_HausNr")
            a.Country = DR("Anschrift_Land")
            a.LastName = DR("Anschrift_Name")
            a.City = DR("Anschrift_Ort")
            a.PostCode = DR("Anschrift_Plz")
            a.Street = DR("Anschrift_Strasse") & a.Street
            a.Telephone = DR("Anschrift_Tel1")
            a.Telephone2 = DR("Anschrift_Tel2")
            a.Telephone3 = DR("Anschrift_Tel3")
            a.Mobil = DR("Anschrift_MobilTel")
            a.Web = DR("Anschrift_Web")
            a.MiddleName = DR("Anschrift_Zusatz")

        End If

        If Main.selectedProfile.AdresseAnrede Then
        End If

        If Main.selectedProfile.AdresseAnsprech Then
        End If

        ' Each override runs its query and keeps the customer-record value when the result is
        ' empty. IIf evaluates all of its arguments, so the same query runs both for the test and
        ' for the result.
        If Main.selectedProfile.AdresseEmail = True Then
            a.eMail = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT data FROM communication WHERE type = 'email' AND companyRefNo = '" & KdNr & "'")), a.eMail, sqlite.GetValue("SELECT data FROM communication WHERE type = 'email' AND companyRefNo = '" & KdNr & "'"))
        End If

        If Main.selectedProfile.AdresseEmail2 Then
        End If

        If Main.selectedProfile.AdresseFax Then
        End If

        If Main.selectedProfile.AdresseFirma = True Then a.Company = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT companyName FROM company WHERE companyNo = '" & KdNr & "'")), a.Company, sqlite.GetValue("SELECT companyName FROM company WHERE companyNo = '" & KdNr & "'"))
        If Main.selectedProfile.AdresseHausnummer Then
        End If

        If Main.selectedProfile.AdresseLand = True Then a.Country = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT value FROM CompanyEAVValue WHERE attributeID = 'country' AND entityID = '" & KdNr & "'")), a.Country, sqlite.GetValue("SELECT value FROM CompanyEAVValue WHERE attributeID = 'country' AND entityID = '" & KdNr & "'"))
        If Main.selectedProfile.AdresseName Then
        End If

        If Main.selectedProfile.AdresseOrt = True Then a.City = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT city FROM address WHERE companyRefNo = '" & KdNr & "'")), a.City, sqlite.GetValue("SELECT city FROM address WHERE companyRefNo = '" & KdNr & "'"))
        If Main.selectedProfile.AdressePLZ = True Then a.PostCode = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT postalCode FROM address WHERE companyRefNo = '" & KdNr & "'")), a.PostCode, sqlite.GetValue("SELECT postalCode FROM address WHERE companyRefNo = '" & KdNr & "'"))
        ' A non-empty street from the address table replaces the whole Street value built above,
        ' including the house number that was appended.
        If Main.selectedProfile.AdresseStrasse = True Then a.Street = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT street FROM address WHERE companyRefNo = '" & KdNr & "'")), a.Street, sqlite.GetValue("SELECT street FROM address WHERE companyRefNo = '" & KdNr & "'"))

        If Main.selectedProfile.AdresseTel1 = True Then
            a.Telephone = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT data FROM communication WHERE type = 'tel' AND companyRefNo = '" & KdNr & "'")), a.Telephone, sqlite.GetValue("SELECT data FROM communication WHERE type = 'tel' AND companyRefNo = '" & KdNr & "'"))
        End If

        If Main.selectedProfile.AdresseTel2 Then
        End If

        If Main.selectedProfile.AdresseTel3 Then
        End If

        If Main.selectedProfile.AdresseMobil = True Then
            a.Mobil = IIf(String.IsNullOrEmpty(sqlite.GetValue("SELECT data FROM communication WHERE type = 'mobile' AND companyRefNo = '" & KdNr & "'")), a.Mobil, sqlite.GetValue("SELECT data FROM communication WHERE type = 'mobile' AND companyRefNo = '" & KdNr & "'"))
        End If

        If Main.selectedProfile.AdresseVorname Then
        End If

        If Main.selectedProfile.AdresseWeb Then
        End If

        If Main.selectedProfile.AdresseZusatz Then
        End If

        ' Closes the sqlite connection once after all lookups, so the method opens and finishes
        ' its queries within this one call.
        sqlite.Close()
        Application.DoEvents()
        Return a
    End Function
    ''' <summary>
    ''' Builds a perk from the row. MischbesteuerungOffset is added to both the amount index and the
    ''' tax index, so the same profile columns can be read shifted by that many positions. The
    ''' method returns Nothing when the tax column is not numeric or the resulting amount is not
    ''' positive.
    ''' </summary>
    Private Function GetNL(line() As String, Optional ByVal MischbesteuerungOffset As Integer = 0)
        Dim Perk As IPlugin.Perk = Nothing

        ' The amount comes either from a fixed profile value or from the row. A non-numeric cell
        ' leaves Amount at 0, which makes the method return Nothing at the end.
        If Main.selectedProfile.OrderNLBetrag_fest Then
            Perk.Amount = Main.selectedProfile.OrderNLBetrag
        ElseIf Main.selectedProfile.OrderNLBetrag_aus_Tabelle Then
            If IsNumeric(line(Main.selectedProfile.OrderNLIdx + MischbesteuerungOffset)) Then Perk.Amount = GetDbl(line(Main.selectedProfile.OrderNLIdx + MischbesteuerungOffset))
        End If

        Perk.Title = Main.selectedProfile.OrderNLBezeichnung
        Perk.Key = Main.selectedProfile.OrderNLBezeichnung
        If Main.selectedProfile.OrderNLTax = True Then
            If IsNumeric(line(Main.selectedProfile.OrderNLTaxIdx + MischbesteuerungOffset)) Then
                Perk.Tax = GetDbl(line(Main.selectedProfile.OrderNLTaxIdx + MischbesteuerungOffset))
                ' A tax below 1 is treated as a fraction and turned into a percentage, so 0.19
                ' becomes 19. Values of 1 or more are taken as percentages already.
                If Perk.Tax < 1 Then
                    Perk.Tax *= 100
                End If
            Else
                Return Nothing
            End If
        Else
            Perk.Tax = Main.selectedProfile.Standardsteuer
        End If
        ' Net amounts are converted to gross using the tax percentage. An amount of 10 with tax 19
        ' gives 10 × 1.19 = 11.9.
        If Main.selectedProfile.Preisangaben = Profile.preise.netto Then
            Perk.Amount = Perk.Amount * (1 + Perk.Tax / 100)
        End If
        ' Zero or negative amounts, including a missing table amount, produce no perk.
        If Perk.Amount > 0 Then
            Return Perk
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the payment method, the bank details and, when enabled, the SEPA mandate data from one
    ''' row. The method does not stop on invalid values; it reports them and keeps going.
    ''' </summary>
    Private Function GetPayment(line() As String) As IPlugin.PaymentMethod
        Dim Payment As IPlugin.PaymentMethod = Nothing

        If Main.selectedProfile.OrderPaymentIdChk = True Then Payment.MethodText = line(Main.selectedProfile.OrderPaymentIdIdx)
        If Main.selectedProfile.OrderGrundzahlartChk Then Payment.MethodType = Main.selectedProfile.OrderGrundzahlart

        ' The bank flag forces the direct-debit type and overrides any MethodType set from
        ' OrderGrundzahlart just above. Because And evaluates both sides, each bank Idx here must
        ' be a valid column of line even when its flag is off. Empty cells leave the field unset.
        If Main.selectedProfile.Bank Then
            Payment.MethodType = IPlugin.PaymentMethodType.Lastschrift

            If Main.selectedProfile.BankKtoNr And Not String.IsNullOrEmpty(line(Main.selectedProfile.BankKtoNrIdx)) Then Payment.BankAccount = line(Main.selectedProfile.BankKtoNrIdx)
            If Main.selectedProfile.BankBLZ And Not String.IsNullOrEmpty(line(Main.selectedProfile.BankBLZIdx)) Then Payment.BankCode = line(Main.selectedProfile.BankBLZIdx)
            If Main.selectedProfile.Bankname And Not String.IsNullOrEmpty(line(Main.selectedProfile.BanknameIdx)) Then Payment.BankName = line(Main.selectedProfile.BanknameIdx)
            If Main.selectedProfile.BankabweichenderInhaber And Not String.IsNullOrEmpty(line(Main.selectedProfile.BankKtoInhIdx)) Then Payment.BankOwner = line(Main.selectedProfile.BankKtoInhIdx)
            If Main.selectedProfile.BankBIC And Not String.IsNullOrEmpty(line(Main.selectedProfile.BankBICIdx)) Then Payment.BankBIC = line(Main.selectedProfile.BankBICIdx)
            If Main.selectedProfile.BankIBAN And Not String.IsNullOrEmpty(line(Main.selectedProfile.BankIBANIdx)) Then Payment.BankIBAN = line(Main.selectedProfile.BankIBANIdx)
        End If

        'Mandatsdaten SEPA 
        If Main.selectedProfile.SEPAMandatUpdate = True Then
            If Main.selectedProfile.MandateNr = True Then
                Payment.SEPA.MandateNr = line(Main.selectedProfile.MandateNrIdx)
            End If

            'Datum 
            If Main.selectedProfile.MandatdatCreated = True AndAlso IsDate(line(Main.selectedProfile.MandatdatCreatedIdx)) Then
                Payment.SEPA.datCreated = CDate(line(Main.selectedProfile.MandatdatCreatedIdx))
            ElseIf Main.selectedProfile.MandatdatCreated = True AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatCreatedIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat angelegt fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatFirstUse = True AndAlso IsDate(line(Main.selectedProfile.MandatdatFirstUseIdx)) Then
                Payment.SEPA.datFirstUse = CDate(line(Main.selectedProfile.MandatdatFirstUseIdx))
            ElseIf Main.selectedProfile.MandatdatFirstUse = True AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatFirstUseIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat erste Verwendung fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatLastUse = True AndAlso IsDate(line(Main.selectedProfile.MandatdatLastUseIdx)) Then
                Payment.SEPA.datLastUse = CDate(line(Main.selectedProfile.MandatdatLastUseIdx))
            ElseIf Main.selectedProfile.MandatdatLastUse = True AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatLastUseIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat letzte Verwendung fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatRevokedAt = True AndAlso IsDate(line(Main.selectedProfile.MandatdatRevokedAtIdx)) Then
                Payment.SEPA.datRevokedAt = CDate(line(Main.selectedProfile.MandatdatRevokedAtIdx))
            ElseIf Main.selectedProfile.MandatdatRevokedAt = True AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatRevokedAtIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat widerrufen fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatValidTo = True AndAlso IsDate(line(Main.selectedProfile.MandatdatValidToIdx)) Then
                Payment.SEPA.datValidTo = CDate(line(Main.selectedProfile.MandatdatValidToIdx))
            ElseIf Main.selectedProfile.MandatdatValidTo = True AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatValidToIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat gültig bis fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatExpiration AndAlso IsDate(line(Main.selectedProfile.MandatdatExpirationIdx)) Then
                Payment.SEPA.datExpiration = CDate(line(Main.selectedProfile.MandatdatExpirationIdx))
            ElseIf Main.selectedProfile.MandatdatExpiration AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatExpirationIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat verwendbar bis fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            If Main.selectedProfile.MandatdatReception AndAlso IsDate(line(Main.selectedProfile.MandatdatReceptionIdx)) Then
                Payment.SEPA.datReception = CDate(line(Main.selectedProfile.MandatdatReceptionIdx))
            ElseIf Main.selectedProfile.MandatdatReception AndAlso Not String.IsNullOrEmpty(line(Main.selectedProfile.MandatdatReceptionIdx)) Then
                RaiseEvent Message("Datumsangabe Mandat erhalten fehlerhaft", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            'Listen 
            If Main.selectedProfile.MandatlRecurrent = True AndAlso IsNumeric(line(Main.selectedProfile.MandatlRecurrentIdx)) AndAlso (CDbl(line(Main.selectedProfile.MandatlRecurrentIdx)) = 0 Or CDbl(line(Main.selectedProfile.MandatlRecurrentIdx)) = 1) Then
                Payment.SEPA.lRecurrent = CInt(line(Main.selectedProfile.MandatlRecurrentIdx))
            Else
                RaiseEvent Message("Mandatstyp fehlerhaft, 0=einmalig, 1=wiederkehrend", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            ' The status must be numeric and one of 0 to 3; the message lists what each code
            ' means. For example, "3" is stored as lStatus 3.
            If Main.selectedProfile.MandatlStatus = True AndAlso IsNumeric(line(Main.selectedProfile.MandatlStatusIdx)) AndAlso (CDbl(line(Main.selectedProfile.MandatlStatusIdx)) = 0 Or CDbl(line(Main.selectedProfile.MandatlStatusIdx)) = 1 Or CDbl(line(Main.selectedProfile.MandatlStatusIdx)) = 2 Or CDbl(line(Main.selectedProfile.MandatlStatusIdx)) = 3) Then
                Payment.SEPA.lStatus = CInt(line(Main.selectedProfile.MandatlStatusIdx))
            Else
                RaiseEvent Message("Mandat Status fehlerhaft, 0=angelegt, 1=aktiv, 2=inaktiv, 3=widerrufen", "", frmTransferImport.LogIcons.Error)
                Main.er = True
            End If

            ' The debit type must be numeric and either 0 or 1; the message names both kinds.
            If Main.selectedProfile.MandatlType = True AndAlso IsNumeric(line(Main.selectedProfile.MandatlTypeIdx)) AndAlso (CDbl(line(Main.selectedProfile.MandatlTypeIdx)) = 0 Or CDbl(line(Main.selectedProfile.MandatlTypeIdx)) = 1) Then
                Payment.SEPA.lType = CInt(line(Main.selectedProfile.MandatlTypeIdx))
            Else
                RaiseEvent Message("Mandat Lastschriftart fehlerhaft, 0=Basis-Lastschrift, 1=B2B-Lastschrift", "", frmTransferImport.LogIcons.Error)
                Main.er = True

            End If
        End If
        ' Payment is returned even after errors, holding every field that did parse. Failures are
        ' signalled only through Message and Main.er.
        Return Payment
    End Function

    ''' <summary>
    ''' Values of 1 or more are read as percentages and turned into fractions rounded to four
    ''' places. For example, 12.5 becomes 0.125 and 1 becomes 0.01, while 0.1 stays 0.1.
    ''' </summary>
    Private Function DiscValue(disc As Double) As Double
        If disc >= 1 Then disc = Math.Round(disc / 100, 4)
        Return disc
    End Function

    ''' <summary>
    ''' Turns an item into a free gift: prices, row total, tax and tax amount are set to zero. The
    ''' quantity becomes OrderQuantityGift, and EinzelpreisAusLexware is set to False.
    ''' </summary>
    Private Function ItemAsGift(item As IPlugin.Item) As IPlugin.Item
        item.OrderPrice = 0
        item.Einzelpreis = 0
        item.EinzelpreisAusLexware = False
        item.OrderQuantity = item.OrderQuantityGift
        item.RowTotal = 0
        item.Tax = 0
        item.TaxAmount = 0
        Return item
    End Function
    ''' <summary>
    ''' Converts numeric text to a Double. IsNumeric decides whether the text is accepted, and
    ''' anything rejected yields 0. When both a comma and a dot appear, dots are removed as
    ''' thousands separators and the comma becomes the decimal point. For example, "1.234,56"
    ''' becomes "1234.56", which Val reads as 1234.56, and "3,5" gives 3.5.
    ''' </summary>
    Private Function GetDbl(txt As String) As Double
        If IsNumeric(txt) Then
            If txt.Contains(",") And txt.Contains(".") Then txt = txt.Replace(".", "")
            GetDbl = IIf(txt = "", 0, Val(Replace(txt, ",", ".")))
        Else
            GetDbl = 0
        End If
    End Function
End Class
