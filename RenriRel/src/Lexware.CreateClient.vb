' Creates one customer record in the FK_Kunde table from a billing address, a shipping address,
' client details and a payment method, and returns the customer number. CreateClient first builds
' a matchcode and picks a customer number and a debtor number. It then adds one named parameter
' per column to a LexCommandBuilder and runs a single insert. Profile settings in selectedProfile
' steer most branches. Failures are reported through the Message event and the shared er flag, not
' through exceptions.
Imports Sap.Data.SQLAnywhere
Imports LexCom
Imports RestSharp
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class Lexware


    ''' <summary>
    ''' Returns Nothing when no matchcode can be formed; otherwise it returns the customer number
    ''' even if the insert fails, so callers must check er. A KdNr of "" or "0" makes the method
    ''' draw a new number.
    ''' </summary>
    Public Function CreateClient(ByVal billingAddress As IPlugin.Address, ByVal shippingAddress As IPlugin.Address, ByVal clientInfos As IPlugin.CInfo, ByVal p As IPlugin.PaymentMethod, Optional ByVal KdNr As String = "") As String

        ' Only the columns whose parameters are added below appear in the insert, so skipped
        ' branches leave those columns to the database defaults.
        Dim lcb As New LexCommandBuilder

        Dim insertCmd As Global.Sap.Data.SQLAnywhere.SACommand

        Dim matchcode As String = ""
        Dim KundenNr As String

        ' Conversion happens before the matchcode is built, so the matchcode uses the converted
        ' spelling of names and city.
        If selectedProfile.ClientFirstToUpper Then
            billingAddress = ConvertAddress(billingAddress)
            shippingAddress = ConvertAddress(shippingAddress)
        End If

        ' Example for mode 0 with no company, LastName "Doe", FirstName "Jane", City "Berlin":
        ' "Doe" becomes "Doe ", then "Doe Jane", then "Doe Jane, Berlin". A set Company gives
        ' "Company, City" instead.
        Select Case selectedProfile.Matchcodegenerierung
            Case 0 'Firma, Ort
                If billingAddress.Company <> "" Then
                    matchcode = matchcode & billingAddress.Company & ", " & billingAddress.City
                Else
                    ' With an empty LastName the space is skipped, so the result starts directly
                    ' with the first name.
                    matchcode = matchcode & billingAddress.LastName
                    If matchcode <> "" Then
                        matchcode = matchcode & " "
                    End If
                    If billingAddress.FirstName <> "" Then
                        matchcode = matchcode & billingAddress.FirstName
                    End If

                    If billingAddress.City <> "" Then
                        matchcode = matchcode & ", " & billingAddress.City
                    End If
                End If
            Case 1 'Nachname_Vorname_PLZ
                ' Mode 1 example: "Doe", "Jane", "10115" gives "Doe_Jane_10115". Empty parts drop
                ' out together with their leading separator, except the postcode's separator,
                ' which is always written.
                matchcode = matchcode & billingAddress.LastName
                If matchcode <> "" Then
                    matchcode = matchcode & "_"
                End If
                If billingAddress.FirstName <> "" Then
                    matchcode = matchcode & billingAddress.FirstName
                End If
                If billingAddress.PostCode <> "" Then
                    matchcode = matchcode & "_" & billingAddress.PostCode
                End If
            Case 2 'Nachname Vorname
                If billingAddress.Company <> "" Then
                    matchcode = matchcode & billingAddress.Company.ToUpper
                Else
                    ' Mode 2 example: LastName "doe", FirstName "jANE" gives "DOE Jane". The
                    ' FirstName check above guards the Substring(0, 1) call against an empty
                    ' string.
                    matchcode = matchcode & billingAddress.LastName.ToUpper
                    If matchcode <> "" Then
                        matchcode = matchcode & " "
                    End If
                    If billingAddress.FirstName <> "" Then
                        matchcode = matchcode & billingAddress.FirstName.Substring(0, 1).ToUpper & billingAddress.FirstName.ToLower.Substring(1)
                    End If
                End If
        End Select
        ' A matchcode supplied in clientInfos replaces the generated one. It still passes through
        ' the 35-character cut below.
        If Not String.IsNullOrEmpty(clientInfos.Matchcode) Then
            matchcode = clientInfos.Matchcode
        End If
        ' The value is cut to its first 35 characters.
        If matchcode.Length > 35 Then
            matchcode = matchcode.Substring(0, 35)
        End If


        ' An empty matchcode (all name fields empty, or an unknown mode) aborts before any number
        ' is drawn or any row is written.
        If matchcode = "" Then
            er = True
            RaiseEvent Message("Kundendaten unvollständig, Kunde " & KdNr & " kann nicht angelegt werden", frmTransferImport.LogIcons.Error)
            Return Nothing
        End If
        ' A duplicate matchcode is only logged at Info level; the customer is still created with
        ' the same matchcode.
        If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Matchcode = '" & matchcode.Replace("'", "''") & "'") Then
            RaiseEvent Message("Kundenmatchcode '" & matchcode & "' wurde mehrmals vergeben", frmTransferImport.LogIcons.Info) 'darf nicht unique sein
        End If


        Dim count As Integer = 0
        If Not KdNr = "" And Not KdNr = "0" Then
            KundenNr = KdNr
        Else
            ' Each NumberRegionNextValue call draws the next value of the "KD" region. The loop
            ' keeps drawing until no FK_Kunde row has that KundenNr; count only records how many
            ' extra draws were needed.
            KundenNr = lc.NumberRegionNextValue("KD", True)
            While lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr='" & KundenNr & "'")
                KundenNr = lc.NumberRegionNextValue("KD", True)
                count += 1
            End While
        End If
        Dim debitorNr As Integer

        ' The debtor number comes from, in order: an explicit CustomerDebitID above zero, the
        ' customer number when it is numeric, or a fresh draw from the same "KD" region. A fresh
        ' draw is repeated while an FK_Kunde row has that value as its KundenNr.
        If clientInfos.CustomerDebitID > 0 Then
            debitorNr = clientInfos.CustomerDebitID
        ElseIf IsNumeric(KundenNr) Then
            debitorNr = CInt(KundenNr)
        Else
            debitorNr = lc.NumberRegionNextValue("KD", True)
            While lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr='" & debitorNr & "'")
                debitorNr = lc.NumberRegionNextValue("KD", True)
                count += 1
            End While
        End If

        lcb.AddParameter("KundenNr", KundenNr, SADbType.VarChar)
        lcb.AddParameter("bInteressent", 0, SADbType.Integer)

        lcb.AddParameter("Matchcode", matchcode, SADbType.VarChar)

        lcb.AddParameter("Anschrift_Firma", billingAddress.Company, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Anrede", billingAddress.Title, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Name", billingAddress.LastName, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Vorname", billingAddress.FirstName, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Zusatz", billingAddress.MiddleName, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Ansprech", billingAddress.Ansprech, SADbType.VarChar)

        ' When Street is Nothing, neither Anschrift_Strasse nor Anschrift_HausNr is added.
        If Not billingAddress.Street Is Nothing Then
            If selectedProfile.StrasseNrInLexfeldStrasse Then
                lcb.AddParameter("Anschrift_Strasse", billingAddress.Street, SADbType.VarChar)
                lcb.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
            Else
                ' The two replacements make every dot be followed by exactly one space, e.g. "Main
                ' St.5" and "Main St. 5" both become "Main St. 5", so the number can be split off
                ' at the last space.
                billingAddress.Street = billingAddress.Street.Replace(". ", ".")
                billingAddress.Street = billingAddress.Street.Replace(".", ". ")

                ' Reversing the string and splitting into at most two parts splits at the last
                ' space. "Main St. 5" reverses to "5 .tS niaM", giving "5" and ".tS niaM".
                Dim splitted As String() = Split(StrReverse(billingAddress.Street), " ", 2)
                If splitted.Count > 1 Then
                    ' A last word under 6 characters is taken as the house number ("5" gives
                    ' HausNr "5", Strasse "Main St."). A longer last word is put back, so the
                    ' whole street goes into Strasse and HausNr stays empty.
                    If splitted(0).Length < 6 Then
                        lcb.AddParameter("Anschrift_HausNr", StrReverse(splitted(0)), SADbType.VarChar)
                        lcb.AddParameter("Anschrift_Strasse", StrReverse(splitted(1)), SADbType.VarChar)
                    Else
                        lcb.AddParameter("Anschrift_Strasse", StrReverse(splitted(1)) & " " & StrReverse(splitted(0)), SADbType.VarChar)
                        lcb.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                    End If
                Else
                    lcb.AddParameter("Anschrift_Strasse", billingAddress.Street, SADbType.VarChar)
                    lcb.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                End If
            End If
        End If
        lcb.AddParameter("Anschrift_Ort", billingAddress.City, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Plz", billingAddress.PostCode, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Land", billingAddress.Country, SADbType.VarChar)

        lcb.AddParameter("Anschrift_Tel1", billingAddress.Telephone, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Tel2", billingAddress.Telephone2, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Tel3", billingAddress.Telephone3, SADbType.VarChar)
        lcb.AddParameter("Anschrift_MobilTel", billingAddress.Mobil, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Fax", billingAddress.Telefax, SADbType.VarChar)
        lcb.AddParameter("Anschrift_EMail", billingAddress.eMail, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Email2", billingAddress.eMail2, SADbType.VarChar)
        lcb.AddParameter("Anschrift_Web", billingAddress.Web, SADbType.VarChar)

        ' A PaymentTermID of -1 means the term is built from the payment method by
        ' CreatePaymentTerms. Any other ID looks up the stored term's Name by LNr.
        If selectedProfile.PaymentTermID = -1 Then
            lcb.AddParameter("Konditionen_Zahlungsbedingung", CreatePaymentTerms(p), SADbType.VarChar)
        Else
            lcb.AddParameter("Konditionen_Zahlungsbedingung", lc.GetValue("SELECT Name FROM FK_Zahlungsbed WHERE LNr='" & selectedProfile.PaymentTermID & "'", True), SADbType.VarChar)
        End If

        ' Delivery fields are written only when the profile allows it and company, last name and
        ' city, joined together, differ from the billing ones. Otherwise no Liefer_ columns are
        ' set at all.
        If (selectedProfile.UpdateLieferadresse And
           (shippingAddress.Company & shippingAddress.LastName & shippingAddress.City <>
            billingAddress.Company & billingAddress.LastName & billingAddress.City)) Then
            lcb.AddParameter("Liefer_Firma", shippingAddress.Company, SADbType.VarChar)
            lcb.AddParameter("Liefer_Anrede", shippingAddress.Title, SADbType.VarChar)
            lcb.AddParameter("Liefer_Name", shippingAddress.LastName, SADbType.VarChar)
            lcb.AddParameter("Liefer_Vorname", shippingAddress.FirstName, SADbType.VarChar)
            lcb.AddParameter("Liefer_Zusatz", shippingAddress.MiddleName, SADbType.VarChar)
            lcb.AddParameter("Liefer_Ansprech", shippingAddress.Ansprech, SADbType.VarChar)

            If Not shippingAddress.Street Is Nothing Then
                If selectedProfile.StrasseNrInLexfeldStrasse Then
                    lcb.AddParameter("Liefer_Strasse", shippingAddress.Street, SADbType.VarChar)
                    lcb.AddParameter("Liefer_HausNr", "", SADbType.VarChar)
                Else
                    ' Same dot spacing and last-word house number split as for the billing street.
                    shippingAddress.Street = shippingAddress.Street.Replace(". ", ".")
                    shippingAddress.Street = shippingAddress.Street.Replace(".", ". ")

                    Dim splitted As String() = Split(StrReverse(shippingAddress.Street), " ", 2)
                    If splitted.Count > 1 Then
                        If splitted(0).Length < 6 Then
                            lcb.AddParameter("Liefer_HausNr", StrReverse(splitted(0)), SADbType.VarChar)
                            lcb.AddParameter("Liefer_Strasse", StrReverse(splitted(1)), SADbType.VarChar)
                        Else
                            lcb.AddParameter("Liefer_Strasse", StrReverse(splitted(1)) & " " & StrReverse(splitted(0)), SADbType.VarChar)
                            lcb.AddParameter("Liefer_HausNr", "", SADbType.VarChar)
                        End If
                    Else
                        lcb.AddParameter("Liefer_Strasse", shippingAddress.Street, SADbType.VarChar)
                        lcb.AddParameter("Liefer_HausNr", "", SADbType.VarChar)
                    End If
                End If
            End If
            lcb.AddParameter("Liefer_Ort", shippingAddress.City, SADbType.VarChar)
            lcb.AddParameter("Liefer_Plz", shippingAddress.PostCode, SADbType.VarChar)
            lcb.AddParameter("Liefer_Land", shippingAddress.Country, SADbType.VarChar)

            lcb.AddParameter("Liefer_Tel1", shippingAddress.Telephone, SADbType.VarChar)
            lcb.AddParameter("Liefer_Tel2", shippingAddress.Telephone2, SADbType.VarChar)
            lcb.AddParameter("Liefer_Tel3", shippingAddress.Telephone3, SADbType.VarChar)

            lcb.AddParameter("Liefer_MobilTel", shippingAddress.Mobil, SADbType.VarChar)
            lcb.AddParameter("Liefer_Fax", shippingAddress.Telefax, SADbType.VarChar)
            lcb.AddParameter("Liefer_EMail", shippingAddress.eMail, SADbType.VarChar)
            lcb.AddParameter("Liefer_Email2", shippingAddress.eMail2, SADbType.VarChar)
            lcb.AddParameter("Liefer_Web", shippingAddress.Web, SADbType.VarChar)
        End If
        ' With ItemNrFreifeldChk set, only the billing FreifeldText1 is written, into the
        ' user-defined field numbered by AdresseText1toFreifeld. Remarks, the three info fields
        ' and the discount are then not written.
        If selectedProfile.ItemNrFreifeldChk Then
            lcb.AddParameter("szUserdefined" & selectedProfile.AdresseText1toFreifeld, billingAddress.FreifeldText1, SADbType.VarChar)
        Else
            lcb.AddParameter("Bemerkung", clientInfos.Bemerkungen, SADbType.VarChar)
            lcb.AddParameter("szUserdefined1", clientInfos.Info1, SADbType.VarChar)
            lcb.AddParameter("szUserdefined2", clientInfos.Info2, SADbType.VarChar)
            lcb.AddParameter("szUserdefined3", clientInfos.Info3, SADbType.VarChar)
            lcb.AddParameter("Konditionen_Rabatt_Proz", clientInfos.Rabatt, SADbType.Double)
        End If
        ' Currency, electronic invoice and dunning are fixed values for every customer created
        ' here; only the payment type comes from the payment method.
        lcb.AddParameter("Konditionen_Waehrung", 978, SADbType.Integer)
        lcb.AddParameter("Konditionen_Zahlungsart", p.MethodType, SADbType.Integer)
        lcb.AddParameter("fUseElectronicInvoice", 1, SADbType.Integer)

        ' A price group of 0 is stored as group 1.
        If clientInfos.Preisgruppe = 0 Then
            lcb.AddParameter("Konditionen_PreisgrpNr", 1, SADbType.Integer)
        Else
            lcb.AddParameter("Konditionen_PreisgrpNr", clientInfos.Preisgruppe, SADbType.Integer)
        End If
        lcb.AddParameter("bKonditionen_Mahnen", 1, SADbType.Integer)

        lcb.AddParameter("Kontierung_EG_ID_Nr", billingAddress.Umsatzsteuerident, SADbType.VarChar)
        lcb.AddParameter("RA_LieferVersand", selectedProfile.LieferVersand, SADbType.Integer)
        ' A non-empty SteuerbareUmsaetze string is converted by VB to Boolean, so it decides
        ' taxability directly. Only the taxable case may add the One-Stop-Shop flags, and only
        ' when both ConfigOSS and the shipping address's isOSS are true.
        If Not String.IsNullOrEmpty(billingAddress.SteuerbareUmsaetze) Then
            If billingAddress.SteuerbareUmsaetze Then
                lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                If (ConfigOSS And shippingAddress.isOSS) Then
                    lcb.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                    lcb.AddParameter("szOneStopShopCountryCode", shippingAddress.CountryISOCode2, SADbType.VarChar)
                End If
            Else
                lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
            End If

        Else
            ' Without an explicit flag, taxability comes from the shipping country: "de",
            ' "deutschland", "germany" (any case) or an empty country is always taxable. Other
            ' countries, and a missing country, follow the profile's WebOrdersUmsatzsteuerbar
            ' setting, with the same OSS rule.
            If Not shippingAddress.Country Is Nothing Then
                If shippingAddress.Country.ToLower = "de" Or shippingAddress.Country.ToLower = "deutschland" Or shippingAddress.Country.ToLower = "germany" Or shippingAddress.Country.ToLower = "" Then
                    lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                Else
                    If selectedProfile.WebOrdersUmsatzsteuerbar Then
                        lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                        If (ConfigOSS And shippingAddress.isOSS) Then
                            lcb.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                            lcb.AddParameter("szOneStopShopCountryCode", shippingAddress.CountryISOCode2, SADbType.VarChar)
                        End If
                    Else
                        lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
                    End If
                End If
            Else
                If selectedProfile.WebOrdersUmsatzsteuerbar Then
                    lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                    If (ConfigOSS And shippingAddress.isOSS) Then
                        lcb.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                        lcb.AddParameter("szOneStopShopCountryCode", shippingAddress.CountryISOCode2, SADbType.VarChar)
                    End If
                Else
                    lcb.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
                End If

            End If
        End If

        ' A named industry in clientInfos is resolved to an ID by CreateBranche. Otherwise the
        ' profile's industry ID is used only if FK_Branchen still has that lID, so no stale ID is
        ' written.
        If clientInfos.Branche <> "" Then
            lcb.AddParameter("lBranchenID", CreateBranche(clientInfos.Branche), SADbType.Integer)
        ElseIf selectedProfile.Branche > 0 Then
            If lc.CheckExistance("FK_Branchen", "lID=" & selectedProfile.Branche) Then
                lcb.AddParameter("lBranchenID", selectedProfile.Branche, SADbType.Integer)
            End If
        End If
        ' The customer group follows the same rule as the industry: a name from clientInfos is
        ' resolved by CreateKundengruppe, and the profile fallback is used only if the
        ' FK_Kundengruppen row exists.
        If clientInfos.Kundengruppe <> "" Then
            lcb.AddParameter("lKundengruppenID", CreateKundengruppe(clientInfos.Kundengruppe), SADbType.Integer)
        ElseIf selectedProfile.Kundengruppe > 0 Then
            If lc.CheckExistance("FK_Kundengruppen", "lID=" & selectedProfile.Kundengruppe) Then
                lcb.AddParameter("lKundengruppenID", selectedProfile.Kundengruppe, SADbType.Integer)
            End If
        End If
        ' A representative is set only when clientInfos names one; there is no profile fallback.
        If clientInfos.Vertreter <> "" Then
            lcb.AddParameter("lVertreterID", CreateVertreter(clientInfos.Vertreter), SADbType.Integer)
        End If

        Dim DebNr As Integer
        ' Debtor account choice: a static profile account is used if it already exists in
        ' BH_Kontenplan, or is created as "Standard-Debitorenkonto" if not. Failing that, a fixed
        ' profile account is used. Otherwise a per-customer account is created from debitorNr,
        ' with the matchcode as its name.
        If selectedProfile.OrderClientIDStaticChk Then
            If lc.CheckExistance("BH_Kontenplan", "lNr = '" & selectedProfile.OrderClientIDStatic & "'") Then
                lcb.AddParameter("Kontierung_DebitorenNr", selectedProfile.OrderClientIDStatic, SADbType.Integer)
            Else
                DebNr = CreateDebtorsAccount(CInt(selectedProfile.OrderClientIDStatic), "Standard-Debitorenkonto", False)
                lcb.AddParameter("Kontierung_DebitorenNr", DebNr, SADbType.Integer)
            End If
        ElseIf selectedProfile.DebitorenkontoFestChk Then
            lcb.AddParameter("Kontierung_DebitorenNr", selectedProfile.DebitorenkontoFest, SADbType.Integer)
        Else
            DebNr = CreateDebtorsAccount(debitorNr, matchcode, False)
            lcb.AddParameter("Kontierung_DebitorenNr", DebNr, SADbType.Integer)
        End If

        'Kostenstelle
        If Not String.IsNullOrEmpty(selectedProfile.OrderKostenstelle) Then
            ' The profile's cost centre text is turned into an ID by UpdateKostenstelle before
            ' being stored.
            lcb.AddParameter("Kostenstelle", UpdateKostenstelle(selectedProfile.OrderKostenstelle), SADbType.Integer)
        End If


        ' Created and updated stamps are both set to the current time and the same user label,
        ' since this is a new row.
        lcb.AddParameter("System_created", Now(), SADbType.Date)
        lcb.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lcb.AddParameter("System_updated", Now(), SADbType.Date)
        lcb.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)

        insertCmd = lcb.InsertCommand("FK_Kunde")

        ' An insert error is logged with the customer number and sets er. The number is still
        ' returned below, although no row may exist for it.
        Try
            lc.ExecuteNonQuery(insertCmd)
            RaiseEvent Message("neuer Kunde " & KundenNr & " erfolgreich angelegt", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Error 1206 " & KundenNr & ": CreateClient, " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True

        End Try
        Return KundenNr


    End Function



End Class
