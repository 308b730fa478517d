' Creates one document row in FK_Auftrag from an imported order, then attaches notes, a process
' number, delivery-address updates and payment-term updates to it. CreateOrder first finds the
' customer or supplier row through a chain of fallback lookups, picks a payment term, and settles
' the document number by profile rules. Every early return gives "-1" after a Message event. It
' then fills a fresh LexCommandBuilder field by field from that row, the order and
' selectedProfile, and inserts it in a retry loop that recomputes SheetNr and, where allowed, the
' number. Follow-up updates are keyed by the new SheetNr, and EscapeSql quotes the string values
' spliced into the SQL text.
#Region "Imports"
Imports Sap.Data.SQLAnywhere

#End Region 'Imports

Partial Public Class Lexware

#Region "Orderfunctions"

    ''' <summary>
    ''' Creates one FK_Auftrag document of type appType for the order. It returns the document
    ''' number, or "-1" when no customer or supplier, project or free number is found or the insert
    ''' keeps failing. A non-empty appNo is used as the number after a duplicate check.
    ''' </summary>
    Public Function CreateOrder(order As IPlugin.Order, billingAddress As IPlugin.Address, shippingAddress As IPlugin.Address, appType As Type,
                                Optional ByVal appNo As String = "") As String

        ' dr holds the matched FK_Lieferant or FK_Kunde row and is read for most fields below.
        ' paymentterm stays Nothing when no FK_Zahlungsbed row matches, and both later uses check
        ' for that before reading it.
        Dim dr, paymentterm As DataRow
        Dim sheetNr As Integer
        Dim vorgangNr As Integer = 0
        Dim comm As SACommand
        ' Retry counter for the insert loop. It is declared above label 1, so GoTo 1 does not
        ' reset it and the count carries across attempts.
        Dim i As Integer = 0
        Dim builder As LexCommandBuilder

        ' Runs on every call and before any selectedProfile or Config value below is read.
        ReadConfig()

        ' With special code 1050, documents of kind Type.RG or Type.LS lose OrderInfoVor here, so
        ' the header text built later carries none of it for these kinds.
        If selectedProfile.SpecialCode.Contains("1050") And (appType = Type.RG Or appType = Type.LS) Then order.OrderInfoVor = ""

        ' The kinds B, BA, WE, ER, LG and GT are resolved against FK_Lieferant, and all other
        ' kinds against FK_Kunde. The same split recurs in every later Select Case and must be
        ' kept in step, because the later branches read columns such as LieferantenNr or KundenNr
        ' that exist only in the matching table.
        Select Case appType
            Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
                ' Supplier lookup chain, where each step runs only while dr is still Nothing: the
                ' order's CustomerID, then the profile's default number when
                ' OrderClientIdDefaultChk is set, then the billing e-mail, then an exact address
                ' match, and last DebitID against the creditor account column.
                dr = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr='" & EscapeSql(order.CustomerID) & "'")
                If selectedProfile.OrderClientIdDefaultChk And dr Is Nothing Then
                    dr = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr='" & EscapeSql(selectedProfile.OrderClientIdDefault) & "'")
                End If
                ' Runs only for a non-empty e-mail, so a blank address never matches suppliers
                ' whose e-mail column is empty.
                If dr Is Nothing And billingAddress.eMail IsNot Nothing And billingAddress.eMail <> "" Then
                    dr = lc.GetRow("SELECT * FROM FK_Lieferant WHERE Anschrift_EMail='" & EscapeSql(billingAddress.eMail) & "'")
                End If
                ' Uses order.BillingAddress rather than the billingAddress parameter and needs at
                ' least one of the four fields to be non-Nothing. EscapeSql turns Nothing into an
                ' empty literal, and ISNULL maps NULL columns to empty, so a missing field only
                ' matches rows where that column is NULL or empty. For example, Company Nothing,
                ' LastName "Muster", FirstName Nothing and City "Bonn" match only rows with no
                ' company, that name, no first name and that city.
                If dr Is Nothing AndAlso (Not (order.BillingAddress.Company Is Nothing And order.BillingAddress.LastName Is Nothing And order.BillingAddress.FirstName Is Nothing And order.BillingAddress.City Is Nothing)) Then
                    dr = lc.GetRow("SELECT * FROM FK_Lieferant WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & EscapeSql(order.BillingAddress.Company) & "','') AND ISNULL(Anschrift_Name,'')=ISNULL('" & EscapeSql(order.BillingAddress.LastName) & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & EscapeSql(order.BillingAddress.FirstName) & "','') AND ISNULL(Anschrift_Ort,'')=ISNULL('" & EscapeSql(order.BillingAddress.City) & "','')")
                End If
                If dr Is Nothing And Not String.IsNullOrEmpty(order.DebitID) Then
                    dr = lc.GetRow("SELECT * FROM FK_Lieferant WHERE Kontierung_KreditorenNr = '" & EscapeSql(order.DebitID) & "'")
                End If
                ' Every step of the chain failed, so no document can be created without a supplier
                ' row.
                If dr Is Nothing Then
                    RaiseEvent Message("Order kann nicht angelegt werden, Lieferant nicht gefunden/vorhanden", frmTransferImport.LogIcons.Error)
                    Return "-1"
                End If
            Case Else
                ' Customer lookup chain in the same order as for suppliers, with an extra project
                ' step between the e-mail and the address match.
                dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr='" & EscapeSql(order.CustomerID) & "'")
                If selectedProfile.OrderClientIdDefaultChk And dr Is Nothing Then
                    dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr='" & EscapeSql(selectedProfile.OrderClientIdDefault) & "'")
                End If
                If dr Is Nothing And billingAddress.eMail IsNot Nothing And billingAddress.eMail <> "" Then
                    dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE Anschrift_EMail='" & EscapeSql(billingAddress.eMail) & "'")
                End If
                ' When a project number is given, the customer assigned to that project in
                ' FK_Projekt is taken. If the project or its customer is missing, the method
                ' returns -1 at once and the address and DebitID steps are never tried. With no
                ' project number this block does nothing.
                If dr Is Nothing Then
                    If Not String.IsNullOrEmpty(order.OrderProjektNr) And lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(order.OrderProjektNr) & "')") IsNot Nothing Then
                        dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(order.OrderProjektNr) & "')")
                    ElseIf Not String.IsNullOrEmpty(order.OrderProjektNr) And lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(order.OrderProjektNr) & "')") Is Nothing Then
                        RaiseEvent Message("Projekt " & order.OrderProjektNr & " ist nicht in Lexware angelegt oder Kunde wurde Projekt nicht zugewiesen", frmTransferImport.LogIcons.Error)
                        Return "-1"
                    End If
                End If
                If dr Is Nothing AndAlso (Not (order.BillingAddress.Company Is Nothing And order.BillingAddress.LastName Is Nothing And order.BillingAddress.FirstName Is Nothing And order.BillingAddress.City Is Nothing)) Then
                    dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & EscapeSql(order.BillingAddress.Company) & "','') AND ISNULL(Anschrift_Name,'')=ISNULL('" & EscapeSql(order.BillingAddress.LastName) & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & EscapeSql(order.BillingAddress.FirstName) & "','') AND ISNULL(Anschrift_Ort,'')=ISNULL('" & EscapeSql(order.BillingAddress.City) & "','')")
                End If
                If dr Is Nothing And Not String.IsNullOrEmpty(order.DebitID) Then
                    dr = lc.GetRow("SELECT * FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & EscapeSql(order.DebitID) & "'")
                End If
                ' All customer lookup steps failed.
                If dr Is Nothing Then
                    RaiseEvent Message("Order kann nicht angelegt werden, Kunde nicht gefunden/vorhanden", frmTransferImport.LogIcons.Error)
                    Return "-1"
                End If
        End Select

        ' With no payment method text, or when the profile forces customer master data, the term
        ' is looked up by the name stored in the row's Konditionen_Zahlungsbedingung column.
        If order.PaymentMethod.MethodText = "" Or selectedProfile.OrderZahlungsbedingungKundenstammChk Then
            paymentterm = lc.GetRow("SELECT * FROM FK_Zahlungsbed WHERE Name = '" & EscapeSql(dr("Konditionen_Zahlungsbedingung")) & "'")
        Else
            ' Otherwise a term matches either by the name CreatePaymentTerms builds for the
            ' order's method or by an invoice discount text equal to the method text. When neither
            ' matches, paymentterm is Nothing and no term fields are written later.
            paymentterm = lc.GetRow("SELECT * FROM FK_Zahlungsbed WHERE Name = '" & EscapeSql(CreatePaymentTerms(order.PaymentMethod)) & "' OR Skonto_Text_Rechnung = '" & EscapeSql(order.PaymentMethod.MethodText) & "'")
        End If


        ' Number selection when no appNo is passed has three branches: the order's own number, a
        ' purchase-number duplicate check followed by a range number, or a plain next number from
        ' the range for this kind.
        If String.IsNullOrEmpty(appNo) Then
            ' The order's own number is used when OrderNumberChk is set, or when
            ' AK_ANr_aus_Dateiname is set and the order carries a number.
            If selectedProfile.OrderNumberChk Or (Not String.IsNullOrEmpty(order.OrderNumber) And selectedProfile.AK_ANr_aus_Dateiname) Then
                ' An existing document with the same number and kind always ends the call with -1.
                ' With OrderPosAnhängen and OrderNumberChk or OrderProjektNrChk, only the log
                ' level changes, from error to info.
                If lc.CheckExistance("FK_Auftrag", "AuftragsNr = '" & EscapeSql(order.OrderNumber) & "' AND AuftragsKennung = '" & appType & "'") Then
                    If (selectedProfile.OrderNumberChk Or selectedProfile.OrderProjektNrChk) And selectedProfile.OrderPosAnhängen Then
                        RaiseEvent Message("Auftragsnummer " & order.OrderNumber & " mit Kennung " & appType.ToString & " vorhanden, Positionen werden hinzugefügt", frmTransferImport.LogIcons.Info)
                    Else
                        RaiseEvent Message("Auftragsnummer " & order.OrderNumber & " mit Kennung " & appType.ToString & " schon vorhanden", frmTransferImport.LogIcons.Error)
                    End If
                    Return "-1"
                Else
                    ' When either cross-reference number is set, the order's number is not taken
                    ' over and a fresh number is drawn from the range for this kind. A returned
                    ' value of -1 counts as a number-range error.
                    If Not String.IsNullOrEmpty(order.VerweisZuAuftragsNr & order.VerweisVonAuftragsNr) Then
                        appNo = lc.NumberRegionNextValue(appType.ToString, True)
                        If CDbl(appNo) = -1 Then
                            RaiseEvent Message("Fehler im Nummernkreis", frmTransferImport.LogIcons.Error)
                            Return "-1"
                        End If
                    ElseIf String.IsNullOrEmpty(order.OrderNumber) Then
                        RaiseEvent Message("Auftragsnummer kann kein leerer String sein", frmTransferImport.LogIcons.Error)
                        er = True
                        Return "-1"
                    Else
                        appNo = order.OrderNumber
                    End If
                End If
            ElseIf selectedProfile.CheckBestellnummer Then 'check Bestellnummer
                ' A duplicate is the same incoming CustomerID, as customer or supplier number,
                ' with BestellNr equal to order.ID and the same kind. The check uses
                ' order.CustomerID as given, not the number of the row found above, so an order
                ' matched by e-mail or address is checked under its incoming ID.
                If lc.CheckExistance("FK_Auftrag", "(KundenNr = '" & EscapeSql(order.CustomerID) & "' OR LieferantenNr = '" & EscapeSql(order.CustomerID) & "') AND BestellNr = '" & EscapeSql(order.ID) & "' AND AuftragsKennung = '" & appType & "'") Then
                    RaiseEvent Message("Bestellnummer " & order.ID & " für Kunde " & order.CustomerID & " mit Kennung " & appType.ToString & " schon vorhanden", frmTransferImport.LogIcons.Error)
                    Return "-1"
                Else
                    If String.IsNullOrEmpty(order.ID) Then
                        RaiseEvent Message("Auftragsnummer kann kein leerer String sein", frmTransferImport.LogIcons.Error)
                        er = True
                        Return "-1"
                    Else
                        ' After the purchase-number check passes, the document number itself
                        ' always comes from the number range.
                        appNo = lc.NumberRegionNextValue(appType.ToString, True)
                        If CDbl(appNo) = -1 Then
                            RaiseEvent Message("Fehler im Nummernkreis", frmTransferImport.LogIcons.Error)
                            Return "-1"
                        End If
                    End If
                End If
            Else
                ' Default when no profile flag binds the number to order data.
                appNo = lc.NumberRegionNextValue(appType.ToString, True)
                If CDbl(appNo) = -1 Then
                    RaiseEvent Message("Fehler im Nummernkreis", frmTransferImport.LogIcons.Error)
                    Return "-1"
                End If
            End If
        Else
            ' A caller-supplied number is only checked for a duplicate of the same kind and is
            ' never replaced at this point.
            If lc.CheckExistance("FK_Auftrag", "AuftragsNr = '" & EscapeSql(appNo) & "' AND AuftragsKennung = '" & appType & "'") Then
                RaiseEvent Message("Auftragsnummer " & appNo & " mit Kennung " & appType.ToString & " schon vorhanden", frmTransferImport.LogIcons.Error)
                Return "-1"
            End If
        End If

1:
        ' Every insert attempt restarts here with an empty builder, so on a retry each parameter
        ' below is added again from scratch.
        builder = New LexCommandBuilder

        ' Unless the number is bound to order data through CheckBestellnummer or OrderNumberChk, a
        ' number already taken is swapped for the next one from the range. On a retry this moves
        ' past a number that was used after the first check.
        If Not selectedProfile.CheckBestellnummer And Not selectedProfile.OrderNumberChk And lc.CheckExistance("FK_Auftrag", "AuftragsNr = '" & EscapeSql(appNo) & "' AND AuftragsKennung = '" & appType & "'") Then
            appNo = lc.NumberRegionNextValue(appType.ToString, True)
            If CDbl(appNo) = -1 Then
                RaiseEvent Message("Fehler im Nummernkreis", frmTransferImport.LogIcons.Error)
                Return "-1"
            End If
        End If

        ' Special code 1074 links the new document back to a predecessor of the kind one value
        ' lower, found by its number, and stores that document's SheetNr. The bounds keep appType
        ' - 1 at or above Type.AG; the predecessor is marked after a successful insert.
        If (selectedProfile.SpecialCode.Contains("1074") AndAlso Not String.IsNullOrEmpty(order.VerweisVonAuftragsNr)) And appType < Type.RE And appType > Type.AG Then

            builder.AddParameter("Verweis_weiter_aus_nr", lc.GetValue("SELECT SheetNr FROM FK_Auftrag WHERE AuftragsNr = '" & EscapeSql(order.VerweisVonAuftragsNr) & "' AND AuftragsKennung = '" & appType - 1 & "'"), SADbType.Integer)
        End If
        ' Special code 1075 is the mirror case: it links to a document of the kind one value
        ' higher. The bound appType < Type.GU keeps appType + 1 at most Type.GU.
        If (selectedProfile.SpecialCode.Contains("1075") AndAlso Not String.IsNullOrEmpty(order.VerweisZuAuftragsNr)) And appType < Type.GU And appType >= Type.AG Then
            builder.AddParameter("Verweis_weiter_in_nr", lc.GetValue("SELECT SheetNr FROM FK_Auftrag WHERE AuftragsNr = '" & EscapeSql(order.VerweisZuAuftragsNr) & "' AND AuftragsKennung = '" & appType + 1 & "'"), SADbType.Integer)
        End If
        builder.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
        builder.AddParameter("AuftragsKennung", appType, SADbType.Integer)

        Select Case appType
            Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
                builder.AddParameter("LieferantenNr", dr("LieferantenNr"), SADbType.VarChar)
            Case Else
                builder.AddParameter("KundenNr", dr("KundenNr"), SADbType.VarChar)
                ' order.Discount is multiplied by 100 for the percent field, so 0.05 is stored as
                ' 5. The absolute DiscountAmount is written alongside it.
                If order.Discount > 0 Then
                    builder.AddParameter("Konditionen_Rabatt_Proz", order.Discount * 100, SADbType.Double)
                    builder.AddParameter("Konditionen_Rabatt", order.DiscountAmount, SADbType.Double)
                Else
                    ' Without an order discount, the customer's own default percentage is copied,
                    ' and no absolute discount amount is set.
                    builder.AddParameter("Konditionen_Rabatt_Proz", lc.GetValue("SELECT Konditionen_Rabatt_Proz FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'"), SADbType.Double)
                End If
        End Select

        ' Both FK_Kunde and FK_Lieferant rows provide Matchcode, so this line is shared by both
        ' kinds.
        builder.AddParameter("KundenMatchcode", dr("Matchcode"), SADbType.VarChar)

        ' A fixed purchase number from the profile takes precedence over order.ID. Either value
        ' passes through Trimleft with 20 before it is stored.
        If Not String.IsNullOrEmpty(selectedProfile.OrderBestellnummer) Then
            builder.AddParameter("BestellNr", frmTransferImport.Trimleft(selectedProfile.OrderBestellnummer, 20), SADbType.VarChar)
        Else
            builder.AddParameter("BestellNr", frmTransferImport.Trimleft(order.ID, 20), SADbType.VarChar)
        End If

        If order.OrderProjektNr <> "" Then
            Select Case appType
                Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
                    ' CreateProjekt is called once to test for a non-empty result and again for
                    ' the value written. Suppliers pass an empty customer number.
                    If Not String.IsNullOrEmpty(CreateProjekt(order.OrderProjektNr, dr("Matchcode"), "", order)) Then builder.AddParameter("ProjektNr", CreateProjekt(order.OrderProjektNr, dr("Matchcode"), "", order), SADbType.VarChar)
                Case Else
                    If Not String.IsNullOrEmpty(CreateProjekt(order.OrderProjektNr, dr("Matchcode"), dr("KundenNr"), order)) Then builder.AddParameter("ProjektNr", CreateProjekt(order.OrderProjektNr, dr("Matchcode"), dr("KundenNr"), order), SADbType.VarChar)
            End Select
        End If

        ' A fixed receivables account from the profile overrides the row's creditor or debtor
        ' number.
        If selectedProfile.DebitorenkontoFestChk Then
            builder.AddParameter("Kontierung_Forderungskonto", selectedProfile.DebitorenkontoFest, SADbType.VarChar)
        Else
            Select Case appType
                Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
                    builder.AddParameter("Kontierung_Forderungskonto", dr("Kontierung_KreditorenNr"), SADbType.VarChar)

                    ' The payment-type field is written only when lexV is 2019 or higher. For
                    ' suppliers, taking it from master data also requires selectedProfile.Bank to
                    ' be off.
                    If lexV >= 2019 Then
                        If selectedProfile.OrderZahlartKundenstammChk And Not selectedProfile.Bank Then
                            builder.AddParameter("Konditionen_Zahlungsart", lc.GetValue("SELECT Konditionen_Zahlungsart FROM FK_Lieferant WHERE LieferantenNr = '" & EscapeSql(dr("LieferantenNr")) & "'"), SADbType.Integer)
                        ElseIf selectedProfile.OrderGrundzahlartChk Then
                            builder.AddParameter("Konditionen_Zahlungsart", order.PaymentMethod.MethodType, SADbType.Integer)
                        End If
                    End If
                Case Else
                    If lexV >= 2019 Then
                        If selectedProfile.OrderZahlartKundenstammChk Then
                            builder.AddParameter("Konditionen_Zahlungsart", lc.GetValue("SELECT Konditionen_Zahlungsart FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'"), SADbType.Integer)
                        ElseIf selectedProfile.OrderGrundzahlartChk Then
                            builder.AddParameter("Konditionen_Zahlungsart", order.PaymentMethod.MethodType, SADbType.Integer)
                        End If
                    End If
                    builder.AddParameter("Kontierung_Forderungskonto", dr("Kontierung_DebitorenNr"), SADbType.VarChar)
                    ' A customer with price group 0 is first set to group 1 in FK_Kunde, and the
                    ' order gets 1 as well. dr still holds the old 0 after the update.
                    If dr("Konditionen_PreisgrpNr") = 0 Then
                        lc.ExecuteNonQuery("UPDATE FK_Kunde SET Konditionen_PreisgrpNr = 1 WHERE SheetNr = '" & dr("SheetNr") & "'")
                        builder.AddParameter("Konditionen_PreisgrpNr", 1, SADbType.VarChar)
                    Else
                        builder.AddParameter("Konditionen_PreisgrpNr", dr("Konditionen_PreisgrpNr"), SADbType.VarChar)
                    End If

                    'create or update vertreter
                    If selectedProfile.OrderVertreterChk Then
                        ' The first matching source sets lVertreterID: the profile's fixed ID,
                        ' then a name created or resolved by CreateVertreter, then the order's ID
                        ' when above 0, then the customer's stored ID when above 0. If none
                        ' applies, the field is not written.
                        builder.AddParameter("lVertreterID", selectedProfile.OrderVertreterID, SADbType.Integer)
                    ElseIf selectedProfile.OrderVertreterEinlesenChk Then
                        builder.AddParameter("lVertreterID", CreateVertreter(order.Vertretername), SADbType.Integer)
                    ElseIf order.VertreterID > 0 Then
                        builder.AddParameter("lVertreterID", order.VertreterID, SADbType.Integer)
                    ElseIf lc.GetValue("SELECT lVertreterID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'") > 0 Then
                        builder.AddParameter("lVertreterID", lc.GetValue("SELECT lVertreterID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'"), SADbType.Integer)
                    End If
            End Select
        End If

        ' Written as the same constant for every document, independent of the order's data.
        builder.AddParameter("Konditionen_Waehrung", 978, SADbType.Integer)

        If selectedProfile.SpecialCode.Contains("1020") Then
            ' Special code 1020 replaces the order's Bearbeiter with the one stored on its
            ' project. Without that code, a missing Bearbeiter falls back to the profile default.
            order.Bearbeiter = CStr(lc.GetValue("SELECT Bearbeiter FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(CreateProjekt(order.OrderProjektNr, dr("Matchcode"), dr("KundenNr"), order)) & "'"))
        ElseIf String.IsNullOrEmpty(order.Bearbeiter) Then
            order.Bearbeiter = selectedProfile.OrderBearbeiter
        End If
        builder.AddParameter("Bearbeiter", CreateBearbeiter(order.Bearbeiter), SADbType.VarChar)

        ' The row's taxable flag is inverted: 0 there gives 1 here, and any other value gives 0.
        builder.AddParameter("bKonditionen_keine_ust", IIf(dr("bKontierung_Umsaetze_Steuerbar") = 0, 1, 0), SADbType.Integer)

        If order.OrderLieferart = "" Then
            ' Without a delivery method on the order, the text of the profile's LieferVersand
            ' entry in FK_Lieferart is used. Otherwise CreateShippingMethod supplies the text.
            builder.AddParameter("Konditionen_Lieferart", lc.GetValue("FK_Lieferart", "LieferartNr=" & selectedProfile.LieferVersand, "Text"), SADbType.VarChar)
        Else
            builder.AddParameter("Konditionen_Lieferart", CreateShippingMethod(order.OrderLieferart), SADbType.VarChar)
        End If

        ' Copies the payment-term name into one of the six order info fields chosen by
        ' OrderZahlungsbed_in_AAFNr. This must run before the szUserdefined parameters below read
        ' those fields; any number outside 1 to 6 leaves them unchanged.
        If paymentterm IsNot Nothing Then
            If selectedProfile.OrderZahlungsbed_in_AAFChk Then
                Select Case selectedProfile.OrderZahlungsbed_in_AAFNr
                    Case 1
                        order.OrderInfo = paymentterm("Name")
                    Case 2
                        order.OrderInfo2 = paymentterm("Name")
                    Case 3
                        order.OrderInfo3 = paymentterm("Name")
                    Case 4
                        order.OrderInfo4 = paymentterm("Name")
                    Case 5
                        order.OrderInfo5 = paymentterm("Name")
                    Case 6
                        order.OrderInfo6 = paymentterm("Name")
                End Select
            End If
        End If

        ' Special code 1020 fills szUserdefined1 with the project's actual start date as
        ' dd.MM.yyyy, or today's date if no such value exists. In this case a payment-term name
        ' copied into OrderInfo above is not written.
        If selectedProfile.SpecialCode.Contains("1020") Then
            If lc.CheckExistance("SELECT Datum_StartIst FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(CreateProjekt(order.OrderProjektNr, dr("Matchcode"), dr("KundenNr"), order)) & "'") Then
                builder.AddParameter("szUserdefined1", CDate(lc.GetValue("SELECT Datum_StartIst FROM FK_Projekt WHERE ProjektNr = '" & EscapeSql(CreateProjekt(order.OrderProjektNr, dr("Matchcode"), dr("KundenNr"), order)) & "'")).ToString("dd.MM.yyyy"), SADbType.VarChar)
            Else
                builder.AddParameter("szUserdefined1", Now.ToString("dd.MM.yyyy"), SADbType.VarChar)
            End If
        Else
            builder.AddParameter("szUserdefined1", order.OrderInfo, SADbType.VarChar)
        End If
        builder.AddParameter("szUserdefined2", order.OrderInfo2, SADbType.VarChar)
        builder.AddParameter("szUserdefined3", order.OrderInfo3, SADbType.VarChar)
        ' Fields 4 to 6 are added only when lexV is above 2011.
        If lexV > 2011 Then
            builder.AddParameter("szUserdefined4", order.OrderInfo4, SADbType.VarChar)
            builder.AddParameter("szUserdefined5", order.OrderInfo5, SADbType.VarChar)
            builder.AddParameter("szUserdefined6", order.OrderInfo6, SADbType.VarChar)
        End If

        ' Term fields are copied from the matched FK_Zahlungsbed row only when one was found.
        If paymentterm IsNot Nothing Then
            builder.AddParameter("Konditionen_Zahlungsbedingung", paymentterm("Name"), SADbType.VarChar)
            builder.AddParameter("Konditionen_Skonto_Text", paymentterm("Skonto_Text_Sonstige"), SADbType.VarChar)
            builder.AddParameter("Konditionen_Skonto_Text_Rechng", paymentterm("Skonto_Text_Rechnung"), SADbType.VarChar)
            builder.AddParameter("Konditionen_Ziel_Tage", paymentterm("ZahlungszielTage"), SADbType.Integer)
            builder.AddParameter("Konditionen_Skonto_Tage", paymentterm("Skonto_Tage"), SADbType.Integer)
            builder.AddParameter("Konditionen_Skonto_Proz", paymentterm("Skonto_Proz"), SADbType.Integer)
        End If

        ' The gross flag is the inverse of ConfigUseNetto.
        builder.AddParameter("bKonditionen_ist_brutto", IIf(ConfigUseNetto, 0, 1), SADbType.Integer)

        ' One-stop-shop fields are set only when both the config switch and the shipping address
        ' flag are on. The country code comes from the shipping address.
        If ConfigOSS And shippingAddress.isOSS Then
            builder.AddParameter("bIsCustomerPrivateEU", 1, SADbType.Integer)
            builder.AddParameter("bIstOneStopShop", 1, SADbType.Integer)
            builder.AddParameter("szOneStopShopCountryCode", shippingAddress.CountryISOCode2, SADbType.VarChar)
        End If

        ' Address source for Type.LS: the order's shipping address when city, last name or company
        ' is non-empty, then the customer's stored delivery address, and otherwise the main
        ' address. All other kinds always use the row's main address.
        If appType = Type.LS And Not String.IsNullOrEmpty(shippingAddress.City & shippingAddress.LastName & shippingAddress.Company) Then 'Lieferadresse
            builder.AddParameter("Anschrift_Anrede", shippingAddress.Title, SADbType.VarChar)
            builder.AddParameter("Anschrift_Firma", shippingAddress.Company, SADbType.VarChar)
            builder.AddParameter("Anschrift_Name", shippingAddress.LastName, SADbType.VarChar)
            builder.AddParameter("Anschrift_Vorname", shippingAddress.FirstName, SADbType.VarChar)
            builder.AddParameter("Anschrift_Zusatz", shippingAddress.MiddleName, SADbType.VarChar)
            builder.AddParameter("Anschrift_Ansprech", shippingAddress.Ansprech, SADbType.VarChar)

            If shippingAddress.Street IsNot Nothing Then
                ' With this profile flag, the whole street text stays in the street field and the
                ' house number stays empty.
                If selectedProfile.StrasseNrInLexfeldStrasse Then
                    builder.AddParameter("Anschrift_Strasse", shippingAddress.Street, SADbType.VarChar)
                    builder.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                Else
                    Dim strArr() As String
                    ' These two replaces give every dot exactly one following space:
                    ' "Hauptstr.12a" and "Hauptstr. 12a" both become "Hauptstr. 12a". The change
                    ' is written back to shippingAddress.Street.
                    shippingAddress.Street = shippingAddress.Street.Replace(". ", ".")
                    shippingAddress.Street = shippingAddress.Street.Replace(".", ". ")

                    ' Reversing the text and splitting at the first space splits at the last space
                    ' of the original text. "Hauptstr. 12a" reversed is "a21 .rtstpuaH", which
                    ' gives the parts "a21" and ".rtstpuaH".
                    strArr = Split(StrReverse(shippingAddress.Street), " ", 2)
                    If strArr.Count > 1 Then
                        ' A last word of under 6 characters is taken as the house number, so "12a"
                        ' becomes HausNr and "Hauptstr." becomes Strasse. For "Am Marktplatz" the
                        ' last word has 10 characters, so the full text stays in the street field
                        ' with an empty house number.
                        If strArr(0).Length < 6 Then
                            builder.AddParameter("Anschrift_HausNr", StrReverse(strArr(0)), SADbType.VarChar)
                            builder.AddParameter("Anschrift_Strasse", StrReverse(strArr(1)), SADbType.VarChar)
                        Else
                            builder.AddParameter("Anschrift_Strasse", StrReverse(strArr(1)) & " " & StrReverse(strArr(0)), SADbType.VarChar)
                            builder.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                        End If
                    Else
                        ' A street with no space has no separable number.
                        builder.AddParameter("Anschrift_Strasse", shippingAddress.Street, SADbType.VarChar)
                        builder.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                    End If
                End If
            End If
            builder.AddParameter("Anschrift_Ort", shippingAddress.City, SADbType.VarChar)
            builder.AddParameter("Anschrift_Plz", shippingAddress.PostCode, SADbType.VarChar)
            builder.AddParameter("Anschrift_Land", shippingAddress.Country, SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel1", shippingAddress.Telephone, SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel2", shippingAddress.Telephone2, SADbType.VarChar)
            builder.AddParameter("Anschrift_Fax", shippingAddress.Telefax, SADbType.VarChar)
            builder.AddParameter("Anschrift_Email", shippingAddress.eMail, SADbType.VarChar)
        ElseIf appType = Type.LS And Not String.IsNullOrEmpty(dr("Liefer_Ort") & dr("Liefer_Name") & dr("Liefer_Firma")) Then
            builder.AddParameter("Anschrift_Anrede", dr("Liefer_Anrede"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Firma", dr("Liefer_Firma"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Name", dr("Liefer_Name"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Vorname", dr("Liefer_Vorname"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Zusatz", dr("Liefer_Zusatz"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Ansprech", dr("Liefer_Ansprech"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Strasse", dr("Liefer_Strasse"), SADbType.VarChar)
            builder.AddParameter("Anschrift_HausNr", dr("Liefer_HausNr"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Ort", dr("Liefer_Ort"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Plz", dr("Liefer_Plz"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Land", dr("Liefer_Land"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel1", dr("Liefer_Tel1"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel2", dr("Liefer_Tel2"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Fax", dr("Liefer_Fax"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Email", dr("Liefer_Email"), SADbType.VarChar)
        Else
            builder.AddParameter("Anschrift_Anrede", dr("Anschrift_Anrede"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Firma", dr("Anschrift_Firma"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Name", dr("Anschrift_Name"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Vorname", dr("Anschrift_Vorname"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Zusatz", dr("Anschrift_Zusatz"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Ansprech", dr("Anschrift_Ansprech"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Strasse", dr("Anschrift_Strasse"), SADbType.VarChar)
            builder.AddParameter("Anschrift_HausNr", dr("Anschrift_HausNr"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Ort", dr("Anschrift_Ort"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Plz", dr("Anschrift_Plz"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Land", dr("Anschrift_Land"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel1", dr("Anschrift_Tel1"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Tel2", dr("Anschrift_Tel2"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Fax", dr("Anschrift_Fax"), SADbType.VarChar)
            builder.AddParameter("Anschrift_Email", dr("Anschrift_Email"), SADbType.VarChar)
        End If

        ' Turns Nothing into an empty string so the Contains calls and concatenations below cannot
        ' fail on a missing value.
        If String.IsNullOrEmpty(order.OrderInfoVor) Then order.OrderInfoVor = String.Empty
        ' When the shipping address goes into the header text, the default header block for this
        ' kind in FK_AuftragsVorgaben decides the layout.
        If selectedProfile.OrdersShippingAddressInDescription Then
            If String.IsNullOrEmpty(lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')")) Then
                If selectedProfile.SpecialCode.Contains("1022") Then
                    ' Special code 1022 always writes a recipient block and a delivery block built
                    ' by GetAdress. The first block takes the row's Anschrift_Zusatz and the
                    ' second takes the shipping GLN.
                    order.OrderInfoVor = "Leistungsempfänger: " & vbNewLine & GetAdress(order, dr("Anschrift_Zusatz"), "") & vbNewLine & vbNewLine & "Lieferanschrift:" & vbNewLine & GetAdress(order, order.ShippingAddress.GLN, "")
                    builder.AddParameter("Texte_Kopftext", order.OrderInfoVor, SADbType.VarChar)
                ElseIf Not (billingAddress.Street = shippingAddress.Street And billingAddress.PostCode = shippingAddress.PostCode And billingAddress.FirstName = shippingAddress.FirstName And billingAddress.LastName = shippingAddress.LastName And billingAddress.Company = shippingAddress.Company) Then
                    builder.AddParameter("Texte_Kopftext", IIf(String.IsNullOrEmpty(order.OrderInfoVor), "", order.OrderInfoVor & vbNewLine & vbNewLine) & "Lieferanschrift:" & vbNewLine & FormatAddress(shippingAddress), SADbType.VarChar)
                End If
            Else
                ' With a default block, the shipping address is always appended, even when it
                ' equals the billing address. Any existing info is placed in between under
                ' "Info:".
                builder.AddParameter("Texte_Kopftext", lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')") & vbNewLine & vbNewLine & IIf(String.IsNullOrEmpty(order.OrderInfoVor), "", "Info:" & vbNewLine & order.OrderInfoVor & vbNewLine & vbNewLine) & "Lieferanschrift:" & vbNewLine & FormatAddress(shippingAddress), SADbType.VarChar)
            End If
        Else
            ' When both GLN free-field flags are set, the EDI address is not to be removed, and
            ' the info does not yet contain "Lieferadresse", the end-recipient block and then the
            ' primary delivery-point block are appended to OrderInfoVor. The result becomes the
            ' whole header text, without the default block.
            If Not selectedProfile.OrdersEDI_Anschrift_in_Kopftext_entfernen And selectedProfile.OrderGLNWarenempfängerfreifeldChk And selectedProfile.OrderGLNWarenendempfängerfreifeldChk And Not order.OrderInfoVor.Contains("Lieferadresse") Then
                If selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then order.OrderInfoVor &= "Waren-Endempfänger:" & vbNewLine & "GLN " & GetAdress(order, selectedProfile.OrderGLNWarenendempfängerfreifeld, "") & vbNewLine & vbNewLine
                If selectedProfile.OrderGLNWarenempfängerfreifeldChk Then order.OrderInfoVor &= "Primäre Anlieferstelle:" & vbNewLine & "GLN " & GetAdress(order, selectedProfile.OrderGLNWarenempfängerfreifeld, "")
                builder.AddParameter("Texte_Kopftext", order.OrderInfoVor, SADbType.VarChar)
            ElseIf Not selectedProfile.OrdersEDI_Anschrift_in_Kopftext_entfernen And (selectedProfile.OrderGLNWarenempfängerfreifeldChk Or selectedProfile.OrderGLNWarenendempfängerfreifeldChk) And Not order.OrderInfoVor.Contains("Lieferadresse") Then
                If selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then order.OrderInfoVor &= IIf(String.IsNullOrEmpty(order.OrderInfoVor), "", vbNewLine & vbNewLine) & GetAdress(order, selectedProfile.OrderGLNWarenendempfängerfreifeld, "Lieferadresse:" & vbNewLine & "GLN ") & vbNewLine & vbNewLine
                If selectedProfile.OrderGLNWarenempfängerfreifeldChk Then order.OrderInfoVor &= IIf(String.IsNullOrEmpty(order.OrderInfoVor), "", vbNewLine & vbNewLine) & GetAdress(order, selectedProfile.OrderGLNWarenempfängerfreifeld, "Lieferadresse:" & vbNewLine & "GLN ")
                ' The default header block for the kind, when present, is placed before the GLN
                ' info and separated by a blank line.
                If String.IsNullOrEmpty(lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')")) Then
                    builder.AddParameter("Texte_Kopftext", order.OrderInfoVor, SADbType.VarChar)
                Else
                    builder.AddParameter("Texte_Kopftext", lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')") & vbNewLine & vbNewLine & order.OrderInfoVor, SADbType.VarChar)
                End If
            Else
                ' Without GLN handling: the info alone when no default block exists, and the
                ' default block followed by the info otherwise.
                If String.IsNullOrEmpty(lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')")) Then
                    builder.AddParameter("Texte_Kopftext", order.OrderInfoVor, SADbType.VarChar)
                ElseIf selectedProfile.SpecialCode.Contains("1016") Then
                    ' Special code 1016 puts the info and the row's Anschrift_Name before the
                    ' default block.
                    builder.AddParameter("Texte_Kopftext", order.OrderInfoVor & " " & dr("Anschrift_Name") & vbNewLine & vbNewLine & lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')"), SADbType.VarChar)
                Else
                    builder.AddParameter("Texte_Kopftext", lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lKopf FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')") & vbNewLine & vbNewLine & order.OrderInfoVor, SADbType.VarChar)
                End If
            End If
        End If

        ' Special code 1032 reads OrderInfoNach as text-block names separated by ";" and builds
        ' the footer from their texts. An empty OrderInfoNach writes no footer field.
        If selectedProfile.SpecialCode.Contains("1032") Then
            If Not String.IsNullOrEmpty(order.OrderInfoNach) Then
                Dim txt As String = ""
                Dim strtb() As String = Split(order.OrderInfoNach, ";")
                For Each tb As String In strtb
                    ' Each known name adds its text plus a line break. Unknown names are logged
                    ' and skipped, so "A;B" with only A known gives A's text and one error
                    ' message.
                    If lc.CheckExistance("SELECT LfNr FROM FK_Textbaustein WHERE Text_Name = '" & EscapeSql(tb) & "'") Then
                        txt &= lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE Text_Name = '" & EscapeSql(tb) & "'") & vbNewLine
                    Else
                        RaiseEvent Message("Textbaustein '" & tb & "' unbekannt", frmTransferImport.LogIcons.Error)
                    End If
                Next
                builder.AddParameter("Texte_Fusstext", txt, SADbType.VarChar)
            End If
        Else
            ' Without 1032, an empty OrderInfoNach gives the default advertising block for this
            ' kind. Otherwise the info is used, preceded by that block and a blank line when the
            ' block has text.
            builder.AddParameter("Texte_Fusstext", IIf(String.IsNullOrEmpty(order.OrderInfoNach), lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lWerbung FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')"), IIf(String.IsNullOrEmpty(lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lWerbung FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "')")), "", lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE LfNr = ( SELECT lWerbung FROM FK_AuftragsVorgaben WHERE lKennung = '" & appType & "' )") & vbNewLine & vbNewLine) & order.OrderInfoNach), SADbType.VarChar)
        End If

        ' Dates not after the cutoff in the code count as not given. With OrderDateChk, the order
        ' date becomes the entry date, and the delivery date falls back to the order date. With
        ' OrderDeliveryDateIsEmpty, no delivery date is written in this branch.
        If selectedProfile.OrderDateChk And order.OrderDate > CDate("2000-01-01") Then
            builder.AddParameter("Datum_erfassung", order.OrderDate, SADbType.DateTime)
            If selectedProfile.OrderDeliveryDateChk And order.OrderDeliveryDate > CDate("2000-01-01") Then
                If Not selectedProfile.OrderDeliveryDateIsEmpty Then builder.AddParameter("tsLieferTermin", order.OrderDeliveryDate, SADbType.DateTime)
            Else
                If Not selectedProfile.OrderDeliveryDateIsEmpty Then builder.AddParameter("tsLieferTermin", order.OrderDate, SADbType.DateTime)
            End If
        Else
            ' Special code 1002 takes the entry date from the stored Auftragsdatum setting, with
            ' Now as the fallback passed to Read.
            If selectedProfile.SpecialCode.Contains("1002") Then
                builder.AddParameter("Datum_erfassung", rw.Read("Auftragsdatum", Now, ""), SADbType.DateTime)
            Else
                builder.AddParameter("Datum_erfassung", Now.Date, SADbType.DateTime)
            End If
            If selectedProfile.OrderDeliveryDateChk And order.OrderDeliveryDate > CDate("2000-01-01") Then
                If Not selectedProfile.OrderDeliveryDateIsEmpty Then builder.AddParameter("tsLieferTermin", order.OrderDeliveryDate, SADbType.DateTime)
            Else
                ' In this branch the fallback delivery date of today is written even when
                ' OrderDeliveryDateIsEmpty is set.
                builder.AddParameter("tsLieferTermin", Now.Date, SADbType.DateTime)
            End If
        End If

        ' A fixed cost centre from the profile wins over the order's own value. Without either,
        ' the customer or supplier row's cost centre is copied.
        If Not String.IsNullOrEmpty(selectedProfile.OrderKostenstelle) Then
            builder.AddParameter("Kostenstelle", UpdateKostenstelle(selectedProfile.OrderKostenstelle), SADbType.Integer)
        ElseIf String.IsNullOrEmpty(order.OrderKostenstelle) Then
            builder.AddParameter("Kostenstelle", dr("Kostenstelle"), SADbType.Integer)
        Else
            builder.AddParameter("Kostenstelle", UpdateKostenstelle(order.OrderKostenstelle), SADbType.Integer)
        End If

        ' A cost unit from the order goes through UpdateKostenträger; otherwise the row's value is
        ' copied.
        If String.IsNullOrEmpty(order.OrderKostenträger) Then
            builder.AddParameter("Kostentraeger", dr("Kostentraeger"), SADbType.Integer)
        Else
            builder.AddParameter("Kostentraeger", UpdateKostenträger(order.OrderKostenträger), SADbType.Integer)
        End If

        If lexV >= 2021.5 Then builder.AddParameter("Version", "553648146", SADbType.Integer)
        builder.AddParameter("Kontierung_EG_ID_Nr", dr("Kontierung_EG_ID_Nr"), SADbType.VarChar)
        ' Created and updated stamps are both set at insert time with the same fixed user name.
        builder.AddParameter("System_created", Now, SADbType.DateTime)
        builder.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        builder.AddParameter("System_updated", Now, SADbType.DateTime)
        builder.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        builder.AddParameter("dftSummen_Gegeben", 0, SADbType.Integer)
        builder.AddParameter("lSammelRgnOrderUp", 0, SADbType.Integer)
        builder.AddParameter("lAbschlagRgnOrderUp", 0, SADbType.Integer)
        builder.AddParameter("lHerkunft", 2, SADbType.Integer)

        ' The commission recipient, customer group and industry fields apply only to customer
        ' documents. Group and industry are copied only when their stored ID is above 0.
        Select Case appType
            Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
            Case Else
                If Not String.IsNullOrEmpty(dr("lProvEmpfaengerVorschlagID")) Then
                    builder.AddParameter("lProvEmpfaengerID", dr("lProvEmpfaengerVorschlagID"), SADbType.Integer)
                    builder.AddParameter("lProvEmpfaengerVersionID", 0, SADbType.Integer)
                End If
                If lc.GetValue("SELECT lKundengruppenID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'") > 0 Then builder.AddParameter("lKundengruppenID", lc.GetValue("SELECT lKundengruppenID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'"), SADbType.Integer)
                If lc.GetValue("SELECT lBranchenID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'") > 0 Then builder.AddParameter("lBranchenID", lc.GetValue("SELECT lBranchenID FROM FK_Kunde WHERE KundenNr = '" & EscapeSql(dr("KundenNr")) & "'"), SADbType.Integer)
        End Select

        ' The row's 13b question value is copied only for value 1 with ConfigBauleistung or value
        ' 2 with ConfigEGLeistung. In both cases bKontierungUmkehr_13b receives that same value, 1
        ' or 2.
        If ConfigBauleistung And dr("lKontierungFrage_13b") = 1 Then
            builder.AddParameter("lKontierungFrage_13b", dr("lKontierungFrage_13b"), SADbType.Integer)
            builder.AddParameter("bKontierungUmkehr_13b", dr("lKontierungFrage_13b"), SADbType.Integer)
        End If

        If ConfigEGLeistung And dr("lKontierungFrage_13b") = 2 Then
            builder.AddParameter("lKontierungFrage_13b", dr("lKontierungFrage_13b"), SADbType.Integer)
            builder.AddParameter("bKontierungUmkehr_13b", dr("lKontierungFrage_13b"), SADbType.Integer)
        End If

        ' The stock-booked flag is 1 for Type.RG with either stock config, for Type.LS unless
        ' stock is booked on the bill, for every Type.WE, and for Type.ER with direct
        ' incoming-invoice booking. Every other case gets 0.
        If ConfigStockItemOnBill And appType = Type.RG Then
            builder.AddParameter("bStatus_lagergebucht", 1, SADbType.Integer)
        ElseIf ConfigStockItemDirektrechnung And appType = Type.RG Then
            builder.AddParameter("bStatus_lagergebucht", 1, SADbType.Integer)
        ElseIf appType = Type.LS And Not ConfigStockItemOnBill Then
            builder.AddParameter("bStatus_lagergebucht", 1, SADbType.Integer)
        ElseIf appType = Type.WE Then
            builder.AddParameter("bStatus_lagergebucht", 1, SADbType.Integer)
        ElseIf appType = Type.ER And ConfigStockItemDirekteingangsrechnung Then
            builder.AddParameter("bStatus_lagergebucht", 1, SADbType.Integer)
        Else
            builder.AddParameter("bStatus_lagergebucht", 0, SADbType.Integer)
        End If

        If appType = Type.RG Then
            builder.AddParameter("bStatus_bezahlt", order.OrderStatusBezahlt, SADbType.Integer)
        End If


        ' SheetNr is the current maximum plus one. It is recomputed on every retry, so a collision
        ' with a concurrently inserted row moves to the next value.
        sheetNr = lc.GetMax("FK_Auftrag", "SheetNr") + 1
        builder.AddParameter("SheetNr", sheetNr, SADbType.Integer)

        comm = builder.InsertCommand("FK_Auftrag")

        ' On any exception, i grows and control jumps back to label 1 to rebuild and retry. After
        ' 100 retries, 101 attempts in all, the failure is logged and -1 is returned.
        Try
            RaiseEvent Message("Erstelle Auftrag", frmTransferImport.LogIcons.Info)
            lc.ExecuteNonQuery(comm)
            RaiseEvent Message("Auftrag " & appNo & " erstellt", frmTransferImport.LogIcons.Success)

            ' After the insert, the predecessor from the 1074 link is marked as continued and
            ' pointed at the new SheetNr. These updates sit inside the same Try, so an error here
            ' also triggers a new insert attempt.
            If (selectedProfile.SpecialCode.Contains("1074") AndAlso Not String.IsNullOrEmpty(order.VerweisVonAuftragsNr)) And appType < Type.RE And appType > Type.AG Then
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_weitergefuehrt = 1, Verweis_weiter_in_nr = '" & sheetNr & "' WHERE AuftragsNr = '" & EscapeSql(order.VerweisVonAuftragsNr) & "' AND AuftragsKennung = '" & appType - 1 & "'")
            End If
            If (selectedProfile.SpecialCode.Contains("1075") AndAlso Not String.IsNullOrEmpty(order.VerweisZuAuftragsNr)) And appType < Type.GU And appType >= Type.AG Then
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_weitergefuehrt = 1, Verweis_weiter_aus_nr = '" & sheetNr & "' WHERE AuftragsNr = '" & EscapeSql(order.VerweisZuAuftragsNr) & "' AND AuftragsKennung = '" & appType + 1 & "'")
            End If
        Catch ex As Exception
            If i < 100 Then
                i += 1
            Else
                er = True
                RaiseEvent Message("Error 1216, Auftrag " & appNo & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                Return "-1"
            End If
            GoTo 1
        End Try

        ' Each note is attached through AuftragNotizKontakt by kind and document number, which
        ' requires the insert to have succeeded.
        If order.Notizen IsNot Nothing Then
            For Each Notiz In order.Notizen
                AuftragNotizKontakt(appType, appNo, Notiz)
            Next
        End If

        Select Case appType
            Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
            Case Else
                ' An existing process number on the order is reused. Otherwise NewProcessID
                ' creates one from the new SheetNr and it is written back into order.VorgangNr, so
                ' later documents for the same order object share it.
                If order.VorgangNr > 0 Then
                    vorgangNr = order.VorgangNr
                Else
                    vorgangNr = NewProcessID(sheetNr, appType)
                    order.VorgangNr = vorgangNr
                End If

                builder = New LexCommandBuilder()
                builder.AddParameter("VorgangNr", vorgangNr, SADbType.Integer)
                ' The process number is set by a separate update keyed by SheetNr. A failure here
                ' is logged but does not undo the document or change the return value.
                comm = builder.UpdateCommand("FK_Auftrag", "SheetNr=" & sheetNr)

                Try
                    lc.ExecuteNonQuery(comm)
                Catch ex As Exception
                    er = True
                    RaiseEvent Message("Vorgangsnummer nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                End Try
        End Select

        ' With UpdateLieferadresse and without Anschrift2Vorgang, the shipping address overwrites
        ' the stored delivery address of the customer row matched by dr's KundenNr.
        If selectedProfile.UpdateLieferadresse And Not selectedProfile.Anschrift2Vorgang Then
            builder = New LexCommandBuilder()

            builder.AddParameter("Liefer_Firma", shippingAddress.Company, SADbType.VarChar)
            builder.AddParameter("Liefer_Anrede", shippingAddress.Title, SADbType.VarChar)
            builder.AddParameter("Liefer_Name", shippingAddress.LastName, SADbType.VarChar)
            builder.AddParameter("Liefer_Vorname", shippingAddress.FirstName, SADbType.VarChar)
            builder.AddParameter("Liefer_Zusatz", shippingAddress.MiddleName, SADbType.VarChar)
            builder.AddParameter("Liefer_Ansprech", shippingAddress.Ansprech, SADbType.VarChar)
            ' Same dot normalisation and last-space split as above, but without the length rule or
            ' the street flag. "Am Marktplatz" therefore stores "Marktplatz" as the house number
            ' and "Am" as the street.
            If shippingAddress.Street IsNot Nothing Then
                Dim strArr() As String
                shippingAddress.Street = shippingAddress.Street.Replace(". ", ".")
                shippingAddress.Street = shippingAddress.Street.Replace(".", ". ")

                strArr = Split(StrReverse(shippingAddress.Street), " ", 2)
                If strArr.Count > 1 Then
                    builder.AddParameter("Liefer_HausNr", StrReverse(strArr(0)), SADbType.VarChar)
                    builder.AddParameter("Liefer_Strasse", StrReverse(strArr(1)), SADbType.VarChar)
                Else
                    builder.AddParameter("Liefer_Strasse", shippingAddress.Street, SADbType.VarChar)
                    builder.AddParameter("Liefer_HausNr", "", SADbType.VarChar)
                End If
            End If
            builder.AddParameter("Liefer_Ort", shippingAddress.City, SADbType.VarChar)
            builder.AddParameter("Liefer_Plz", shippingAddress.PostCode, SADbType.VarChar)
            builder.AddParameter("Liefer_Land", shippingAddress.Country, SADbType.VarChar)
            builder.AddParameter("Liefer_Tel1", shippingAddress.Telephone, SADbType.VarChar)
            builder.AddParameter("Liefer_Tel2", shippingAddress.Telephone2, SADbType.VarChar)
            builder.AddParameter("Liefer_Tel3", shippingAddress.Telephone3, SADbType.VarChar)
            builder.AddParameter("Liefer_MobilTel", shippingAddress.Mobil, SADbType.VarChar)
            builder.AddParameter("Liefer_Fax", shippingAddress.Telefax, SADbType.VarChar)
            builder.AddParameter("Liefer_EMail", shippingAddress.eMail, SADbType.VarChar)
            builder.AddParameter("Liefer_Email2", shippingAddress.eMail2, SADbType.VarChar)
            builder.AddParameter("Liefer_Web", shippingAddress.Web, SADbType.VarChar)
            comm = builder.UpdateCommand("FK_Kunde", "KundenNr='" & EscapeSql(dr("KundenNr")) & "'")
            Try
                RaiseEvent Message("Aktualisiere Lieferadresse", frmTransferImport.LogIcons.Info)
                lc.ExecuteNonQuery(comm)
            Catch ex As Exception
                er = True
                RaiseEvent Message("Error 1217, Lieferadresse nicht aktualisiert, " & ex.Message, frmTransferImport.LogIcons.Info)
            End Try
        End If

        Select Case appType
            Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
            Case Else
                ' For customer documents with Anschrift2Vorgang and any shipping city, company,
                ' last name or GLN, CreateAnschrift creates the address for the process, and its
                ' result is stored in lAnschriftID.
                If selectedProfile.Anschrift2Vorgang AndAlso Not String.IsNullOrEmpty(order.ShippingAddress.City & order.ShippingAddress.Company & order.ShippingAddress.LastName & order.ShippingAddress.GLN) Then
                    lc.ExecuteNonQuery("UPDATE FK_Auftrag SET lAnschriftID = '" & CreateAnschrift(order, CType(appType, IPlugin.Ordertype), vorgangNr) & "' WHERE SheetNr = '" & sheetNr & "'")
                End If

                ' Runs for every customer document after the insert, with the order's payment
                ' method and date.
                UpdateClientPaymentterms(dr("KundenNr"), order.PaymentMethod, order.OrderDate)
        End Select

        ' The number actually used is returned. It can differ from order.OrderNumber or the passed
        ' appNo when a range number was drawn.
        Return appNo

    End Function

    ''' <summary>
    ''' Makes a value safe to place between single quotes: Nothing and DBNull give "". Otherwise
    ''' backslashes are doubled first, then single quotes, so "it's" becomes "it''s" and "a\b"
    ''' becomes "a\\b". Non-string values pass through CStr first.
    ''' </summary>
    Private Shared Function EscapeSql(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("\", "\\").Replace("'", "''")
    End Function
#End Region 'Orderfunctions

End Class
