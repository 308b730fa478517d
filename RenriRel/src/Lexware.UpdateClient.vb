' Brings a customer's master data in the SQL Anywhere table FK_Kunde into line with the addresses
' and payment details of an incoming order. UpdateClient finds the customer row by customer
' number, or by billing e-mail if that fails. It gathers billing fields, tax flags, sales
' representative and delivery fields in one LexCommandBuilder and runs them as a single UPDATE. A
' delivery address that differs from the one on the customer row is passed to AddLieferAnschrift,
' which inserts it into FK_Anschrift. UpdateClientPaymentterms is a separate call that writes
' payment method, card and bank data and can trigger UpdateSEPAMandat. All of them read
' Main.selectedProfile switches, query through Main.lc, report through the Message event, and
' record failures in Main.er instead of throwing.
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports Sap.Data.SQLAnywhere
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Data.SQLite
Imports RestSharp
Imports System.Xml.Serialization

Partial Public Class Lexware



#Region "Client"

    ''' <summary>
    ''' Returns True once the profile allows updating the customer or its delivery address. When
    ''' both switches are off, the body is skipped and the function ends without a Return, so the
    ''' caller gets the Boolean default False.
    ''' </summary>
    Function UpdateClient(ByVal billingAddress As IPlugin.Address, ByVal shippingAddress As IPlugin.Address, clientInfos As IPlugin.CInfo, Optional ByVal clientNumber As String = "") As Boolean
        Dim _LexSysFkKunde As New LexCommandBuilder
        Dim _Cmd As SACommand
        If (Main.selectedProfile.UpdateClient = True Or Main.selectedProfile.UpdateLieferadresse = True) Then
            Dim streetAddress As String()
            ' Looks the customer up by number first. A Nothing number is turned into an empty
            ' string, and single quotes are doubled because the value is placed directly into the
            ' SQL text.
            Dim _FkKukde As DataRow = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & If(clientNumber, "").Replace("'", "''") & "'")
            If (_FkKukde Is Nothing) Then
                ' Falls back to matching the billing e-mail. The row found here is read later for
                ' the current tax flag, the existing delivery columns and SheetNr.
                _FkKukde = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE Anschrift_EMail = '" & If(billingAddress.eMail, "").Replace("'", "''") & "'")
            End If
            ' Both addresses go through ConvertAddress before any field is read, so everything
            ' written below comes from the converted values.
            If Main.selectedProfile.ClientFirstToUpper = True Then
                billingAddress = ConvertAddress(billingAddress)
                shippingAddress = ConvertAddress(shippingAddress)
            End If
            If (Main.selectedProfile.UpdateClient = True) Then
                ' Each billing column is added only when its value is not Nothing. A missing field
                ' therefore leaves the stored column as it is, while an empty string overwrites it
                ' with an empty value.
                If Not billingAddress.Company Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Firma", billingAddress.Company, SADbType.VarChar)
                End If
                If Not billingAddress.Title Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Anrede", billingAddress.Title, SADbType.VarChar)
                End If
                If Not billingAddress.LastName Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Name", billingAddress.LastName, SADbType.VarChar)
                End If
                If Not billingAddress.FirstName Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Vorname", billingAddress.FirstName, SADbType.VarChar)
                End If
                If Not billingAddress.MiddleName Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Zusatz", billingAddress.MiddleName, SADbType.VarChar)
                End If
                If Not billingAddress.Ansprech Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Ansprech", billingAddress.Ansprech, SADbType.VarChar)
                End If
                If Not billingAddress.Street Is Nothing Then
                    ' Normalises the street text, then splits off the house number. First ". "
                    ' becomes ".", then every "." becomes ". ", so "Hauptstr.12a" and "Hauptstr.
                    ' 12a" both end up as "Hauptstr. 12a".
                    billingAddress.Street = billingAddress.Street.Replace(". ", ".")
                    billingAddress.Street = billingAddress.Street.Replace(".", ". ")
                    ' Reversing the text before a two-part split divides it at the last space of
                    ' the original. "Hauptstr. 12a" reverses to "a21 .rtstpuaH", splits into "a21"
                    ' and ".rtstpuaH", and these reverse back to house number "12a" and street
                    ' "Hauptstr.".
                    streetAddress = Split(StrReverse(billingAddress.Street), " ", 2)
                    ' A street consisting of a single space writes neither column. A street with
                    ' no space at all is stored whole as the street with an empty house number.
                    If Not billingAddress.Street = " " Then
                        If streetAddress.Count > 1 Then
                            _LexSysFkKunde.AddParameter("Anschrift_HausNr", StrReverse(streetAddress(0)), SADbType.VarChar)
                            _LexSysFkKunde.AddParameter("Anschrift_Strasse", StrReverse(streetAddress(1)), SADbType.VarChar)
                        Else
                            _LexSysFkKunde.AddParameter("Anschrift_Strasse", billingAddress.Street, SADbType.VarChar)
                            _LexSysFkKunde.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                        End If
                    End If
                End If
                If Not billingAddress.City Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Ort", billingAddress.City, SADbType.VarChar)
                End If
                If Not billingAddress.PostCode Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Plz", billingAddress.PostCode, SADbType.VarChar)
                End If
                If Not billingAddress.Country Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Land", billingAddress.Country, SADbType.VarChar)
                End If

                If Not billingAddress.Telephone Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Tel1", billingAddress.Telephone, SADbType.VarChar)
                End If
                If Not billingAddress.Telephone2 Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Tel2", billingAddress.Telephone2, SADbType.VarChar)
                End If
                If Not billingAddress.Telephone3 Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Tel3", billingAddress.Telephone3, SADbType.VarChar)
                End If
                If Not billingAddress.Mobil Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_MobilTel", billingAddress.Mobil, SADbType.VarChar)
                End If
                If Not billingAddress.Telefax Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Fax", billingAddress.Telefax, SADbType.VarChar)
                End If
                If Not billingAddress.eMail Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_EMail", billingAddress.eMail, SADbType.VarChar)
                End If
                If Not billingAddress.eMail2 Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Email2", billingAddress.eMail2, SADbType.VarChar)
                End If
                If Not billingAddress.Web Is Nothing Then
                    _LexSysFkKunde.AddParameter("Anschrift_Web", billingAddress.Web, SADbType.VarChar)
                End If
                ' The payment-terms name is looked up in FK_Zahlungsbed by the profile's
                ' PaymentTermID. It is added on every customer update, whatever the order's own
                ' payment data.
                _LexSysFkKunde.AddParameter("Konditionen_Zahlungsbedingung", Main.lc.GetValue("SELECT Name FROM FK_Zahlungsbed WHERE LNr=" & Main.selectedProfile.PaymentTermID), SADbType.VarChar)


                ' The tax flag is only reconsidered for customers currently marked taxable (value
                ' 1). Customers stored as 0 keep that value, whatever the order says.
                If _FkKukde("bKontierung_Umsaetze_Steuerbar") = 1 Then
                    ' An explicit SteuerbareUmsaetze value from the order wins over the country
                    ' check. Any value that is not True writes 0.
                    If Not String.IsNullOrEmpty(billingAddress.SteuerbareUmsaetze) Then
                        If billingAddress.SteuerbareUmsaetze = True Then
                            _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                            ' A private EU buyer under the one-stop-shop rules is marked only when
                            ' both the global ConfigOSS switch and the address's isOSS are set.
                            ' The two-letter ISO country code is stored with it.
                            If ConfigOSS = True And billingAddress.isOSS = True Then
                                _LexSysFkKunde.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                                _LexSysFkKunde.AddParameter("szOneStopShopCountryCode", billingAddress.CountryISOCode2, SADbType.VarChar)
                            End If
                        Else
                            _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
                        End If
                    Else
                        If Not billingAddress.Country Is Nothing Then
                            ' The comparison ignores case and treats "de", "deutschland",
                            ' "germany" and an empty country as domestic, which is always taxable.
                            ' Any other country, like a Nothing country further down, follows the
                            ' profile switch WebOrdersUmsatzsteuerbar.
                            If billingAddress.Country.ToLower = "de" Or billingAddress.Country.ToLower = "deutschland" Or billingAddress.Country.ToLower = "germany" Or billingAddress.Country.ToLower = "" Then
                                _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                            Else
                                If Main.selectedProfile.WebOrdersUmsatzsteuerbar = True Then
                                    _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                                    If ConfigOSS = True And billingAddress.isOSS = True Then
                                        _LexSysFkKunde.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                                        _LexSysFkKunde.AddParameter("szOneStopShopCountryCode", billingAddress.CountryISOCode2, SADbType.VarChar)
                                    End If
                                Else
                                    _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
                                End If
                            End If
                        Else
                            If Main.selectedProfile.WebOrdersUmsatzsteuerbar = True Then
                                _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 1, SADbType.Integer)
                                If ConfigOSS = True And billingAddress.isOSS = True Then
                                    _LexSysFkKunde.AddParameter("bIsPrivateEU", 1, SADbType.Integer)
                                    _LexSysFkKunde.AddParameter("szOneStopShopCountryCode", billingAddress.CountryISOCode2, SADbType.VarChar)
                                End If
                            Else
                                _LexSysFkKunde.AddParameter("bKontierung_Umsaetze_Steuerbar", 0, SADbType.Integer)
                            End If
                        End If
                    End If
                End If

                ' A non-empty representative name is resolved through CreateVertreter, and the
                ' integer it returns is stored as lVertreterID.
                If Not clientInfos.Vertreter = "" Then
                    _LexSysFkKunde.AddParameter("lVertreterID", CreateVertreter(clientInfos.Vertreter), SADbType.Integer)
                End If

            End If
            ' The delivery address is handled only when both profile switches are set and at least
            ' one of company, last name, first name or postcode is non-empty. This check does not
            ' depend on UpdateClient, so delivery data can be written even when billing updates
            ' are switched off.
            If Main.selectedProfile.UpdateLieferadresse And Main.selectedProfile.Anschrift2Vorgang = True And Not String.IsNullOrEmpty(shippingAddress.Company + shippingAddress.LastName + shippingAddress.FirstName + shippingAddress.PostCode) Then
                ' An empty first delivery address on the customer row (all four key columns blank)
                ' is filled from the order. Unlike the billing block, every column is written
                ' here, including Nothing values.
                If String.IsNullOrEmpty(_FkKukde("Liefer_Firma") & _FkKukde("Liefer_Name") & _FkKukde("Liefer_Vorname") & _FkKukde("Liefer_Plz")) = True Then
                    _LexSysFkKunde.AddParameter("Liefer_Firma", shippingAddress.Company, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Anrede", shippingAddress.Title, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Name", shippingAddress.LastName, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Vorname", shippingAddress.FirstName, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Zusatz", shippingAddress.MiddleName, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Ansprech", shippingAddress.Ansprech, SADbType.VarChar)
                    If Not shippingAddress.Street Is Nothing Then
                        shippingAddress.Street = shippingAddress.Street.Replace(". ", ".")
                        shippingAddress.Street = shippingAddress.Street.Replace(".", ". ")
                        streetAddress = Split(StrReverse(shippingAddress.Street), " ", 2)
                        If streetAddress.Count > 1 Then
                            _LexSysFkKunde.AddParameter("Liefer_HausNr", StrReverse(streetAddress(0)), SADbType.VarChar)
                            _LexSysFkKunde.AddParameter("Liefer_Strasse", StrReverse(streetAddress(1)), SADbType.VarChar)
                        Else
                            _LexSysFkKunde.AddParameter("Liefer_Strasse", shippingAddress.Street, SADbType.VarChar)
                            _LexSysFkKunde.AddParameter("Liefer_HausNr", "", SADbType.VarChar)
                        End If
                    End If
                    _LexSysFkKunde.AddParameter("Liefer_Ort", shippingAddress.City, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Plz", shippingAddress.PostCode, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Land", shippingAddress.Country, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Tel1", shippingAddress.Telephone, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Tel2", shippingAddress.Telephone2, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Tel3", shippingAddress.Telephone3, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_MobilTel", shippingAddress.Mobil, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Fax", shippingAddress.Telefax, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_EMail", shippingAddress.eMail, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Email2", shippingAddress.eMail2, SADbType.VarChar)
                    _LexSysFkKunde.AddParameter("Liefer_Web", shippingAddress.Web, SADbType.VarChar)
                    RaiseEvent Message("Lieferanschrift wird als erste Lieferanschrift eingetragen", frmTransferImport.LogIcons.Info)
                Else
                    ' Equality of company, last name, first name and postcode counts as the same
                    ' address and only produces a log entry. Any difference adds a further address
                    ' record keyed by the customer's SheetNr.
                    If _FkKukde("Liefer_Firma") = shippingAddress.Company And _FkKukde("Liefer_Name") = shippingAddress.LastName And _FkKukde("Liefer_Vorname") = shippingAddress.FirstName And _FkKukde("Liefer_Plz") = shippingAddress.PostCode Then
                        RaiseEvent Message("Lieferanschrift  als erste Lieferanschrift bei Kunde gefunden", frmTransferImport.LogIcons.Success)
                    Else
                        RaiseEvent Message("Lieferanschrift wird als weitere Anschrift eingetragen", frmTransferImport.LogIcons.Info)
                        AddLieferAnschrift(shippingAddress, _FkKukde("SheetNr"))
                    End If
                End If
            Else
                ' When the switches ask for a delivery address but the order has none, this is
                ' logged at error level and nothing is written.
                If Main.selectedProfile.UpdateLieferadresse And Main.selectedProfile.Anschrift2Vorgang = True Then
                    RaiseEvent Message("keine Lieferanschrift vorhanden", frmTransferImport.LogIcons.Error)
                End If
            End If
            ' The UPDATE is built only when the builder holds at least one value. Its WHERE clause
            ' uses the customer number when one was given, otherwise the billing e-mail, with
            ' quotes doubled as in the lookup above.
            If _LexSysFkKunde.issetValue = True Then
                If Not clientNumber = "" Then
                    _Cmd = _LexSysFkKunde.UpdateCommand("FK_Kunde", "KundenNr='" & clientNumber.Replace("'", "''") & "'")
                ElseIf Not billingAddress.eMail = "" Then
                    _Cmd = _LexSysFkKunde.UpdateCommand("FK_Kunde", "Anschrift_EMail='" & billingAddress.eMail.Replace("'", "''") & "'")
                End If
                Try
                    Main.lc.ExecuteNonQuery(_Cmd)
                    ' For customer number "0" the log shows the e-mail instead, since that number
                    ' does not identify the customer.
                    RaiseEvent Message("Kunde " & IIf(clientNumber = "0", billingAddress.eMail, clientNumber) & ", Daten abgeglichen", frmTransferImport.LogIcons.Success)
                Catch ex As Exception
                    ' A failed update is logged and sets the global Main.er flag. The function
                    ' still returns True, so callers must check Main.er to detect the failure.
                    RaiseEvent Message("Error 1207 " & IIf(clientNumber = "0", billingAddress.eMail, clientNumber) & " " & billingAddress.eMail & ": UpdateClient, " & ex.Message, frmTransferImport.LogIcons.Error)
                    Main.er = True
                End Try
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds a delivery address (lAnschriftArt = 2) for the given customer ID, and only when the
    ''' address carries a GLN. The GLN is stored in Anschrift_Zusatz and is also the key for finding
    ''' an existing record. The result is the existing or new lID, or 0 when the GLN is empty,
    ''' because _Id keeps its default.
    ''' </summary>
    Function AddLieferAnschrift(ByVal Address As IPlugin.Address, ByVal KundeID As Integer) As Integer
        Dim _Id As Integer
        If Not String.IsNullOrEmpty(Address.GLN) Then
            ' Looking up by customer, address type and GLN stops the same delivery point from
            ' being inserted twice for one customer.
            Dim _Anschrift As DataRow = Main.lc.GetRow("SELECT * FROM FK_Anschrift WHERE lAnschriftArt = 2 AND lKundeID = " & KundeID & " AND Anschrift_Zusatz = '" & Address.GLN.Replace("'", "''") & "'")
            If _Anschrift Is Nothing Then
                Dim builder As New LexCommandBuilder
                Dim _Cmd As SACommand
                builder.AddParameter("lKundeID", KundeID, SADbType.Integer)
                builder.AddParameter("lAnschriftArt", 2, SADbType.Integer)
                builder.AddParameter("Anschrift_Firma", Address.Company, SADbType.VarChar)
                builder.AddParameter("Anschrift_Anrede", Address.Title, SADbType.VarChar)
                builder.AddParameter("Anschrift_Name", Address.LastName, SADbType.VarChar)
                builder.AddParameter("Anschrift_Vorname", Address.FirstName, SADbType.VarChar)
                builder.AddParameter("Anschrift_Zusatz", Address.GLN, SADbType.VarChar)
                builder.AddParameter("Anschrift_Ansprech", Address.Ansprech, SADbType.VarChar)
                ' Same street and house-number split as in UpdateClient: normalise dots, reverse,
                ' split once, reverse each part back.
                If Not Address.Street Is Nothing Then
                    Address.Street = Address.Street.Replace(". ", ".")
                    Address.Street = Address.Street.Replace(".", ". ")
                    Dim streetAddress As String() = Split(StrReverse(Address.Street), " ", 2)
                    If streetAddress.Count > 1 Then
                        builder.AddParameter("Anschrift_HausNr", StrReverse(streetAddress(0)), SADbType.VarChar)
                        builder.AddParameter("Anschrift_Strasse", StrReverse(streetAddress(1)), SADbType.VarChar)
                    Else
                        builder.AddParameter("Anschrift_Strasse", Address.Street, SADbType.VarChar)
                        builder.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                    End If
                End If
                builder.AddParameter("Anschrift_Ort", Address.City, SADbType.VarChar)
                builder.AddParameter("Anschrift_Plz", Address.PostCode, SADbType.VarChar)
                builder.AddParameter("Anschrift_Land", Address.Country, SADbType.VarChar)
                builder.AddParameter("Anschrift_Tel1", Address.Telephone, SADbType.VarChar)
                builder.AddParameter("Anschrift_Tel2", Address.Telephone2, SADbType.VarChar)
                builder.AddParameter("Anschrift_Tel3", Address.Telephone3, SADbType.VarChar)
                builder.AddParameter("Anschrift_MobilTel", Address.Mobil, SADbType.VarChar)
                builder.AddParameter("Anschrift_Fax", Address.Telefax, SADbType.VarChar)
                builder.AddParameter("Anschrift_EMail", Address.eMail, SADbType.VarChar)
                builder.AddParameter("Anschrift_Email2", Address.eMail2, SADbType.VarChar)
                builder.AddParameter("Anschrift_Web", Address.Web, SADbType.VarChar)
                ' The new key is the current maximum lID plus one, so a table whose highest lID is
                ' 41 gets 42. The value is read before the insert and is not reserved.
                _Id = Main.lc.GetMax("FK_Anschrift", "lID") + 1
                builder.AddParameter("lID", _Id, SADbType.Integer)
                _Cmd = builder.InsertCommand("FK_Anschrift")
                Try
                    Main.lc.ExecuteNonQuery(_Cmd)
                    RaiseEvent Message("Kunde " & Address.Company & " " & Address.LastName & " Lieferanschrift angelegt", frmTransferImport.LogIcons.Success)
                Catch ex As Exception
                    RaiseEvent Message("Error 1107: ID " & KundeID & " AddLieferAnschrift, " & ex.Message, frmTransferImport.LogIcons.Error)
                    Main.er = True
                End Try
            Else
                _Id = _Anschrift("lID")
            End If
        End If
        Return _Id
    End Function

    ''' <summary>
    ''' Writes payment details for a customer number onto FK_Kunde. Only the method types handled
    ''' below add columns, and bank data depends on a separate profile switch.
    ''' </summary>
    Function UpdateClientPaymentterms(ByVal KundenNr As String, ByVal payment As IPlugin.PaymentMethod, ByVal OrderDate As Date) As Boolean
        Dim builder As New LexCommandBuilder
        Dim _Cmd As SACommand
        Select Case payment.MethodType
            Case IPlugin.PaymentMethodType.Lastschrift
                ' A direct debit stores the order's direct-debit authorisation as 1 or 0.
                builder.AddParameter("bBank_Einzugserm", IIf(payment.Einzugsermaechtigung = True, 1, 0), SADbType.Integer)
            Case IPlugin.PaymentMethodType.Kreditkarte
                ' Card types are mapped to the institute names stored in the customer record. Any
                ' unlisted type is stored as "< andere >".
                Select Case payment.CreditCard
                    Case IPlugin.CreditCardType.MasterCard
                        builder.AddParameter("Kreditkarte_Institut", "Mastercard", SADbType.VarChar)
                    Case IPlugin.CreditCardType.Visa
                        builder.AddParameter("Kreditkarte_Institut", "VISA", SADbType.VarChar)
                    Case IPlugin.CreditCardType.DinersClub
                        builder.AddParameter("Kreditkarte_Institut", "Diners Club", SADbType.VarChar)
                    Case IPlugin.CreditCardType.AmericanExpress
                        builder.AddParameter("Kreditkarte_Institut", "American Express", SADbType.VarChar)
                    Case Else
                        builder.AddParameter("Kreditkarte_Institut", "< andere >", SADbType.VarChar)
                End Select
                builder.AddParameter("Kreditkarte_KartenNr", payment.CreditCardNo, SADbType.VarChar)
                builder.AddParameter("Kreditkarte_Gueltig_Bis", payment.CreditValidDate, SADbType.TimeStamp)
                ' A credit card always sets the collection authorisation to 1, regardless of the
                ' order's own flag.
                builder.AddParameter("bBank_Einzugserm", 1, SADbType.Integer)
        End Select
        ' Bank data is written only when the profile enables it and an IBAN is present. The
        ' payment method is stored as its numeric enum value only in this branch, so card or debit
        ' data without an IBAN leaves Konditionen_Zahlungsart unchanged.
        If Main.selectedProfile.Bank = True Then
            If Not String.IsNullOrEmpty(payment.BankIBAN) Then
                builder.AddParameter("szIBAN", payment.BankIBAN, SADbType.VarChar)
                builder.AddParameter("szBIC", payment.BankBIC, SADbType.VarChar)
                builder.AddParameter("Bank_Institut", payment.BankName, SADbType.VarChar)
                builder.AddParameter("Bank_Blz", payment.BankCode, SADbType.Integer)
                builder.AddParameter("Bank_KontoNr", payment.BankAccount, SADbType.VarChar)
                builder.AddParameter("Konditionen_Zahlungsart", payment.MethodType, SADbType.Integer)
                ' A non-empty account owner is stored as a differing account holder name, together
                ' with the flag that enables it.
                If Not (String.IsNullOrEmpty(payment.BankOwner)) Then
                    builder.AddParameter("bKontoNameAbweichend", 1, SADbType.Integer)
                    builder.AddParameter("szKontoNameAbweichend", payment.BankOwner, SADbType.VarChar)
                End If
                ' The SEPA mandate is updated before the customer UPDATE below runs, so it happens
                ' even if that UPDATE later fails.
                If Main.selectedProfile.SEPAMandatUpdate = True Then
                    UpdateSEPAMandat(KundenNr, payment, OrderDate)
                End If
            End If
        End If

        ' Quotes in the customer number are doubled for the inline WHERE clause, and a Nothing
        ' number becomes an empty string.
        _Cmd = builder.UpdateCommand("FK_Kunde", "KundenNr='" & If(KundenNr, "").Replace("'", "''") & "'")
        ' An UPDATE with an empty SET list would be invalid. Text containing "SET  WHERE" marks
        ' the case where no column was added, and it is skipped.
        If Not _Cmd.CommandText.Contains("SET  WHERE") Then
            Try
                Main.lc.ExecuteNonQuery(_Cmd)
                RaiseEvent Message("Kunde " & KundenNr & ", Daten abgeglichen", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                ' A failure here is logged only as a warning and does not set Main.er. The
                ' function returns True either way.
                RaiseEvent Message("Kann Zahlungsart: '" & payment.MethodType & "', KdNr.: " & KundenNr & " nicht setzen, " & ex.Message, frmTransferImport.LogIcons.Exclamation)
            End Try
        End If
        Return True
    End Function

#End Region

End Class
