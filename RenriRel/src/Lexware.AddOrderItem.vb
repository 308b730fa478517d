' Imports one order line into the FK_AuftragPos table and then posts the stock movement that its
' document type calls for. AddOrderItem first resolves the warehouse and article number and
' rejects unknown articles or batch articles without a charge. It then derives the revenue account
' and tax rate, computes unit and line totals, inserts the position with retries, and finally
' writes FK_Lagerjournal rows and charge bookings. The steps read class state: selectedProfile,
' the Config* settings, lexV, the Message event and the er flag. Resolved values are written back
' into orderItem and into Order.ShippingAddress.Geozone. Option Compare Text makes every = and <>
' on strings here case-insensitive, which matters for the unit comparisons.
Option Compare Text

Imports System.Threading
Imports RenriRel.frmTransferImport

Partial Public Class Lexware

    ''' <summary>
    ''' Adds one position to document appNo of type appType, then books the stock movement that type
    ''' calls for. It returns 0 when the article is unknown, when the position insert keeps failing,
    ''' or when a batch-managed article arrives without a charge for LS, WE, GS, or RG with
    ''' direct-invoice stock posting. In these cases no position is written. Every
    ''' other path returns 1, including runs where er was set. Rabatt enters only as (1 - Rabatt) in
    ''' the three _nach_Aufrab sums. With the default 0 these sums are the full amounts; with 0.02
    ''' they get 98% of each amount.
    ''' </summary>
    Public Function AddOrderItem(appNo As String, Order As IPlugin.Order, orderItem As IPlugin.Item, serialNo As Integer, appType As Type, clientID As String, Optional ByVal Rabatt As Double = 0.0) As Integer
        ' Chosen in the Kontierungsgruppe Select below. It stays 0 when no branch sets it, for
        ' example for a geozone outside the three handled ones, and is then used as-is for the tax
        ' lookup and ErloesKonto.
        Dim erloesKonto As Integer
        ' Set only on the customer-price path. On the supplier-side price path it keeps 0 and is
        ' passed as 0 to GetFK_PreisMatrix.
        Dim kundenID As Integer
        Dim val_netto_nach_Aufrab As Double
        Dim val_einzelpreis_netto As Double
        Dim val_einzelpreis_brutto As Double
        Dim val_brutto_gesamt As Double
        ' Holds the LNr given to the new position. The stock section passes it to the charge
        ' bookings together with the journal lNr.
        Dim i As Integer
        Dim cmd As Sap.Data.SQLAnywhere.SACommand
        ' Warehouse id used for the position's lLagerId and for every stock posting below. It is
        ' resolved once, before any other step.
        Dim lagerbindung As Integer
        ' Stock level read back after each change and written as dftBestand of the journal row.
        Dim lagerbestand As Double
        ' Feeds only dftArtikel_Selbstkosten. It stays 0 when the article has no FK_ArtikelBezugsQ
        ' row.
        Dim val_ek_preis As Double
        ' Counts failed FK_AuftragPos inserts. The retry jump does not reset it, because its label
        ' lies after this declaration.
        Dim insertRetryCount As Integer = 0
        ' Reads bKontierungUmkehr_13b of the target document before any other step. Value 0
        ' chooses the account by geozone, 1 and 2 select fixed account columns, and any value
        ' above 0 also forces the tax rate to 0 further down.
        Dim Kontierungsgruppe As Integer = lc.GetValue("SELECT bKontierungUmkehr_13b FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'")

        ' Every Config* setting consulted below is read after this call.
        ReadConfig()

        ' Warehouse resolution goes in priority order. A positive LagerID wins; otherwise Lager is
        ' looked up as a warehouse name, then as an lId. An unknown value, or no value at all,
        ' falls back to warehouse 1. Example: Lager "Nord" with no matching name or id logs an
        ' error and uses 1.
        If orderItem.LagerID > 0 Then
            lagerbindung = orderItem.LagerID
        ElseIf Not String.IsNullOrEmpty(orderItem.Lager) Then
            If lc.CheckExistance("SELECT lId FROM FK_Lager WHERE Name = '" & Replace(orderItem.Lager, "'", "''") & "'") Then
                lagerbindung = lc.GetValue("SELECT lId FROM FK_Lager WHERE Name = '" & Replace(orderItem.Lager, "'", "''") & "'")
            Else
                If lc.CheckExistance("SELECT lId FROM FK_Lager WHERE lId = '" & Replace(orderItem.Lager, "'", "''") & "'") Then
                    ' The matched text is converted implicitly to the Integer lId here.
                    lagerbindung = orderItem.Lager
                Else
                    RaiseEvent Message("Lager " & orderItem.Lager & " ist unbekannt, Hauptlager wird verwendet", LogIcons.Error)
                    lagerbindung = 1
                End If
            End If
        Else
            lagerbindung = 1
        End If
        ' Written back so that the position's lLagerId (from lexV 2018 on) carries the resolved
        ' id.
        orderItem.LagerID = lagerbindung

        ' The article number comes from the first source that yields one: matchcode, then main
        ' barcode, then the profile's user-defined field. Each later lookup runs only while ItemNo
        ' is still empty, so an earlier hit is never overwritten.
        If String.IsNullOrEmpty(orderItem.ItemNo) And Not String.IsNullOrEmpty(orderItem.Matchcode) Then
            orderItem.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE Matchcode='" & Replace(orderItem.Matchcode, "'", "''") & "'")
        End If

        If String.IsNullOrEmpty(orderItem.ItemNo) And Not String.IsNullOrEmpty(orderItem.EAN) Then
            orderItem.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode='" & Replace(orderItem.EAN, "'", "''") & "'")
        End If

        ' The column is chosen by index, szUserdefined plus ItemNrFreifeldIdx, and is compared
        ' with the EAN value. The existence check runs before the read, so a missing match leaves
        ' ItemNo empty.
        If String.IsNullOrEmpty(orderItem.ItemNo) AndAlso selectedProfile.ItemNrFreifeldChk AndAlso lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(orderItem.EAN, "'", "''") & "'") = True Then
            orderItem.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(orderItem.EAN, "'", "''") & "'")
        End If

        ' For WE with ItemLagerstatus set, the master flags are adjusted before the article row is
        ' read at the next step, so the charge check and the stock posting below already see them.
        ' An article not yet stock-managed becomes stock-managed, and also batch-managed when a
        ' charge arrives.
        If appType = Type.WE AndAlso selectedProfile.ItemLagerstatus Then
            If lc.CheckExistance("SELECT bStatus_lager FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "' AND bStatus_lager = 0") Then
                If String.IsNullOrEmpty(orderItem.Charge) Then
                    lc.ExecuteNonQuery("UPDATE FK_Artikel SET bStatus_lager = 1 WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "' AND bStatus_lager = 0")
                Else
                    lc.ExecuteNonQuery("UPDATE FK_Artikel SET bStatus_lager = 1, fSerienChargenNr = 1 WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "' AND bStatus_lager = 0")
                End If
            Else
                ' An article that is already stock-managed gets batch management only when its
                ' summed stock over all warehouses is 0 and a charge was given. An article with
                ' stock on hand keeps its setting.
                If selectedProfile.ItemChargeChk Then
                    If lc.GetValue("SELECT SUM(b.Bestand) FROM FK_Artikel a, F1.FK_LagerBestand b WHERE a.SheetNr = b.lArtikelId AND a.ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'") = 0 AndAlso Not String.IsNullOrEmpty(orderItem.Charge) Then
                        lc.ExecuteNonQuery("UPDATE FK_Artikel SET fSerienChargenNr = 1 WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "' AND fSerienChargenNr = 0")
                    End If
                End If
            End If

        End If

        ' The only read of the article master. All later master values (unit, product group,
        ' flags, descriptions, SheetNr) come from this row.
        Dim artikel_drow As DataRow = lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr='" & Replace(orderItem.ItemNo, "'", "''") & "'")
        If artikel_drow Is Nothing Then
            RaiseEvent Message("Artikel " & orderItem.ItemNo & " ist unbekannt und wird nicht hinzugefügt", LogIcons.Error)
            Return 0
        End If

        ' Batch-managed means fSerienChargenNr 1 here. Document types other than LS, RG, WE and GS
        ' skip this check and may carry a batch article without a charge.
        If artikel_drow("fSerienChargenNr") = 1 And String.IsNullOrEmpty(orderItem.Charge) And (appType = Type.LS Or appType = Type.RG Or appType = Type.WE Or appType = Type.GS) Then
            Select Case appType
                Case Type.RG
                    ' Jumps to the label right after this block, so RG without
                    ' ConfigStockItemDirektrechnung continues like a type that needs no charge.
                    If ConfigStockItemDirektrechnung = False Then GoTo keineChargenêChecks
                    RaiseEvent Message("Artikel: " & orderItem.ItemNo & " Menge: " & orderItem.OrderQuantity & " kann nicht ohne Angabe einer Charge hinzugefügt werden", LogIcons.Error)
                    Return 0
                Case Else
                    RaiseEvent Message("Artikel: " & orderItem.ItemNo & " Menge: " & orderItem.OrderQuantity & " kann nicht ohne Angabe einer Charge hinzugefügt werden", LogIcons.Error)
                    Return 0
            End Select
        End If
keineChargenêChecks:
        ' Einheitumrechnung "*" converts every article; any other non-empty value converts only
        ' articles whose unit equals it, case-insensitively. Both quantities are divided by 1000,
        ' so 2500 becomes 2.5. This runs before pricing, so all totals and stock postings use the
        ' converted quantity.
        If artikel_drow("Einheit") IsNot Nothing AndAlso (selectedProfile.Einheitumrechnung = "*" Or (selectedProfile.Einheitumrechnung = artikel_drow("Einheit") And Not String.IsNullOrEmpty(selectedProfile.Einheitumrechnung) And Not String.IsNullOrEmpty(artikel_drow("Einheit")))) Then
            orderItem.OrderQuantity = orderItem.OrderQuantity / 1000
            orderItem.OrderQuantityGift = orderItem.OrderQuantityGift / 1000
        End If

        ' Val reads the leading number of the returned value and gives 0 for text it cannot parse.
        If lc.CheckExistance("SELECT Ek_preis_eur FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'") Then
            val_ek_preis = Val(lc.GetValue("SELECT Ek_preis_eur FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'"))
        Else
            val_ek_preis = 0
        End If

        ' For the six supplier-side types, the geozone comes from the supplier found by using
        ' Order.CustomerID as LieferantenNr. An EU supplier flagged taxable gives Inland, another
        ' EU supplier gives AuslandEGsteuerfrei, and any other country gives Ausland. With no
        ' supplier row the incoming geozone is kept; the value stays on Order.ShippingAddress and
        ' later reaches UpdErloesKonto.
        If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
            Dim Lieferant_drow As DataRow = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(Order.CustomerID, "'", "''") & "'")
            If Lieferant_drow IsNot Nothing Then
                If isEU(Lieferant_drow("Anschrift_Land")) Then
                    If Lieferant_drow("bKontierung_Umsaetze_Steuerbar") = 1 Then
                        Order.ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                    Else
                        Order.ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    End If
                Else
                    Order.ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                End If
            End If
        End If

        ' Group 0 reads one of six account columns of the article's product group. Supplier-side
        ' types use the lKontierungWE_* columns and all other types the Kontierung_* columns, each
        ' split into inland, foreign and tax-free EU. Groups 1 and 2 ignore type and geozone.
        ' Example: LS with geozone AuslandEGsteuerfrei in group 0 reads Kontierung_EG_steuerfrei.
        Select Case Kontierungsgruppe
            Case 0
                Select Case Order.ShippingAddress.Geozone
                    Case IPlugin.GeoZoneType.Inland
                        If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                            erloesKonto = lc.GetValue("SELECT lKontierungWE_inland FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        Else
                            erloesKonto = lc.GetValue("SELECT Kontierung_inland FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        End If
                    Case IPlugin.GeoZoneType.Ausland
                        If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                            erloesKonto = lc.GetValue("SELECT lKontierungWE_ausland FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        Else
                            erloesKonto = lc.GetValue("SELECT Kontierung_ausland FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        End If
                    Case IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                            erloesKonto = lc.GetValue("SELECT lKontierungWE_EG_steuerfrei FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        Else
                            erloesKonto = lc.GetValue("SELECT Kontierung_EG_steuerfrei FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
                        End If
                End Select
            Case 1
                erloesKonto = lc.GetValue("SELECT lKontierung_Bau FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
            Case 2
                erloesKonto = lc.GetValue("SELECT lKontierung_EG13b FROM FK_Warengruppe WHERE WarengrpNr=" & artikel_drow("WarengrpNr"))
        End Select

        ' The rate comes from the database only when neither profile tax option is set. The tax
        ' automation row for the account with the latest datGueltigAb not after now gives a tax
        ' key, and its dftProzent becomes Tax. Otherwise the incoming Tax is kept.
        If selectedProfile.ItemSteuerChk = False And selectedProfile.ItemSteuerEURChk = False Then
            orderItem.Tax = lc.GetValue("SELECT dftProzent FROM BH_STEUERSCHLUESSEL WHERE lNr = (SELECT FIRST(lSteuer) FROM BH_STEUERAUTOMATIK WHERE lKonto = '" & erloesKonto & "' AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC)")
        End If

        ' A rate below 1 is read as a fraction: 0.19 becomes 19.0 and 0.07 becomes 7.0. A rate of
        ' 0 stays 0.
        If orderItem.Tax < 1 Then
            orderItem.Tax = Math.Round((orderItem.Tax * 100), 4)
        End If

        ' These two overrides run after the conversion above. An order flagged
        ' bKonditionen_keine_ust, or a Kontierungsgruppe above 0, therefore ends with 0 percent
        ' whatever rate was found.
        If lc.GetValue("SELECT bKonditionen_keine_ust FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'") = 1 Then
            orderItem.Tax = 0
        End If

        If Kontierungsgruppe > 0 Then
            orderItem.Tax = 0
        End If

        ' This branch uses the incoming Einzelpreis. The Else branch replaces it from the database
        ' when EinzelpreisAusLexware is set or SpecialCode contains "1012".
        If orderItem.EinzelpreisAusLexware = False And selectedProfile.SpecialCode.Contains("1012") = False Then
            ' The incoming unit price is gross. Example: 11.90 at 19%, quantity 2, Discount 0.1
            ' gives unit net 10.00, val_brutto_gesamt 21.42 (gross) and val_netto_nach_Aufrab 18.00 (net).
            If selectedProfile.Preisangaben = Profile.preise.brutto Then
                ' Both line totals are rounded to 2 decimals. The net total is derived from the
                ' gross amount, not from the rounded unit net price.
                val_einzelpreis_netto = Math.Round(orderItem.Einzelpreis / (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
                val_einzelpreis_brutto = orderItem.Einzelpreis
                val_brutto_gesamt = Math.Round(val_einzelpreis_brutto * orderItem.OrderQuantity * (1 - orderItem.Discount), 2)
                val_netto_nach_Aufrab = Math.Round(orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount) / (1 + (orderItem.Tax / 100)), 2)
            End If

            ' Example for net input: 10.00 at 19%, quantity 2, Discount 0.1. This gives unit gross
            ' 11.90, val_netto_nach_Aufrab 18.00 and val_brutto_gesamt 18.00 × 1.19 = 21.42.
            If selectedProfile.Preisangaben = Profile.preise.netto Then
                val_einzelpreis_netto = orderItem.Einzelpreis
                val_einzelpreis_brutto = Math.Round(orderItem.Einzelpreis * (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
                val_netto_nach_Aufrab = Math.Round(val_einzelpreis_netto * orderItem.OrderQuantity * (1 - orderItem.Discount), 2)

                If ConfigUseNetto = True Then
                    val_brutto_gesamt = Math.Round(val_einzelpreis_netto * orderItem.OrderQuantity * (1 - orderItem.Discount), 2) * (1 + (orderItem.Tax / 100))
                Else
                    val_brutto_gesamt = Math.Round(val_einzelpreis_netto * orderItem.OrderQuantity * (1 - orderItem.Discount), 2) * (1 + (orderItem.Tax / 100))
                End If
            End If
        Else
            Select Case appType
                ' Supplier-side types take the purchase price for this article from the supplier
                ' on the document. With SpecialCode "1054", a price matrix with last argument 1 is
                ' used instead.
                Case Type.B, Type.BA, Type.WE, Type.ER, Type.LG, Type.GT
                    If selectedProfile.SpecialCode.Contains("1054") Then
                        orderItem.Einzelpreis = GetFK_PreisMatrix(orderItem.ItemNo, orderItem.OrderQuantity, kundenID, 1)
                    Else
                        ' The SQL Anywhere IF expression divides the price by dftEk_Preisfaktor
                        ' and uses 1 when the factor is 0. So 50.00 with factor 10 gives 5.00, and
                        ' 50.00 with factor 0 stays 50.00.
                        orderItem.Einzelpreis = lc.GetValue("SELECT Ek_preis_eur/IF dftEk_Preisfaktor = 0 THEN 1 ELSE dftEk_Preisfaktor ENDIF FROM FK_ArtikelBezugsQ WHERE LieferantenNr = (SELECT LieferantenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "') AND ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                    End If
                Case Else
                    ' Customer resolution falls through three steps: the document's KundenNr, then
                    ' the billing e-mail, then company, last name, first name and city together.
                    ' Each later step runs only while kundenID is still 0.
                    Dim KundenNr As String = lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'")
                    kundenID = lc.GetValue("SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & Replace(KundenNr, "'", "''") & "'")

                    If kundenID = 0 And Not Order.BillingAddress.eMail Is Nothing Then
                        kundenID = lc.GetValue("SELECT SheetNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(Order.BillingAddress.eMail, "'", "''") & "'")
                    End If
                    If kundenID = 0 Then
                        kundenID = lc.GetValue("SELECT SheetNr FROM FK_Kunde WHERE Anschrift_Firma='" & Replace(Order.BillingAddress.Company, "'", "''") & "' AND Anschrift_Name='" & Replace(Order.BillingAddress.LastName, "'", "''") & "' AND Anschrift_Vorname='" & Replace(Order.BillingAddress.FirstName, "'", "''") & "' AND Anschrift_Ort='" & Replace(Order.BillingAddress.City, "'", "''") & "'")
                    End If

                    Try
                        ' A row in FK_Preis for this customer and article selects GetFK_Preis;
                        ' otherwise GetFK_PreisMatrix with last argument 0 is used. With
                        ' SpecialCode "1014", a result of 0 or less leaves the incoming
                        ' Einzelpreis in place. Without it, the result is taken as is.
                        If lc.CheckExistance("SELECT * FROM FK_Preis WHERE lKundenID = " & kundenID & " AND lArtikelID = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')") Then
                            If selectedProfile.SpecialCode.Contains("1014") Then
                                If GetFK_Preis(orderItem.ItemNo, orderItem.OrderQuantity, kundenID) > 0 Then
                                    orderItem.Einzelpreis = GetFK_Preis(orderItem.ItemNo, orderItem.OrderQuantity, kundenID)
                                End If
                            Else
                                orderItem.Einzelpreis = GetFK_Preis(orderItem.ItemNo, orderItem.OrderQuantity, kundenID)
                            End If
                        Else
                            If selectedProfile.SpecialCode.Contains("1014") Then
                                If GetFK_PreisMatrix(orderItem.ItemNo, orderItem.OrderQuantity, kundenID, 0) > 0 Then
                                    orderItem.Einzelpreis = GetFK_PreisMatrix(orderItem.ItemNo, orderItem.OrderQuantity, kundenID, 0)
                                End If
                            Else
                                orderItem.Einzelpreis = GetFK_PreisMatrix(orderItem.ItemNo, orderItem.OrderQuantity, kundenID, 0)
                            End If
                        End If
                    Catch ex As Exception
                        ' A failed price lookup shows a message box, and processing continues with
                        ' whatever Einzelpreis holds at that point.
                        MsgBox(ex.Message, , "kundenpreis")
                    End Try
            End Select

            ' Without ConfigUseNetto the looked-up price is treated as gross, and the gross total
            ' stays unrounded until it is written. With ConfigUseNetto the price is treated as
            ' net. Example: 10.00 at 19%, quantity 3, no discount gives unit gross 11.90, net
            ' 30.00 and gross 35.70, rounded to ConfigNachkommastellen_Preis instead of 2.
            If ConfigUseNetto = False Then
                val_einzelpreis_netto = Math.Round(orderItem.Einzelpreis / (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
                val_einzelpreis_brutto = orderItem.Einzelpreis
                val_netto_nach_Aufrab = Math.Round(val_einzelpreis_netto * orderItem.OrderQuantity * (1 - orderItem.Discount), 2)
                val_brutto_gesamt = orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount)
            Else
                val_einzelpreis_netto = orderItem.Einzelpreis
                val_einzelpreis_brutto = Math.Round(orderItem.Einzelpreis * (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
                val_netto_nach_Aufrab = Math.Round(val_einzelpreis_netto * orderItem.OrderQuantity * (1 - orderItem.Discount), ConfigNachkommastellen_Preis)
                val_brutto_gesamt = Math.Round(val_netto_nach_Aufrab * (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
            End If
        End If

        ' Turns an absolute discount into a fraction of the line total and takes it off both
        ' totals. The totals above already applied the incoming Discount fraction; Discount is
        ' overwritten here. DiscountAmount is gross in brutto mode and net in netto mode. The ct
        ' variants are in cents, and the per-piece variants are multiplied by quantity. The
        ' val_brutto_gesamt <> 0 check keeps the divisions off zero. Example, netto mode: net 100.00 at
        ' 19% with 5.00 off (or 500 ct) gives Discount 0.05, net 95.00, gross 113.05.
        If selectedProfile.ItemRabattProzChk And val_brutto_gesamt <> 0 Then
            Select Case selectedProfile.ItemRabattangabeIn
                ' Brutto mode takes Discount as the share of the gross total, and netto mode as
                ' the share of the net total. The other total loses the amount converted by the
                ' tax factor.
                Case Profile.DiscountInput.BetragGesamt
                    If selectedProfile.Preisangaben = Profile.preise.brutto Then
                        orderItem.Discount = (orderItem.DiscountAmount / val_brutto_gesamt)
                        val_brutto_gesamt = val_brutto_gesamt - orderItem.DiscountAmount
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - (orderItem.DiscountAmount / (1 + (orderItem.Tax / 100)))
                    End If
                    If selectedProfile.Preisangaben = Profile.preise.netto Then
                        orderItem.Discount = (orderItem.DiscountAmount / val_netto_nach_Aufrab)
                        val_brutto_gesamt = val_brutto_gesamt - (orderItem.DiscountAmount * (1 + (orderItem.Tax / 100)))
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - orderItem.DiscountAmount
                    End If
                ' Same as the case above, with DiscountAmount in cents. Example: 250 ct in netto
                ' mode on a net total of 50.00 gives Discount 0.05 and net 47.50.
                Case Profile.DiscountInput.ctBetragGesamt
                    If selectedProfile.Preisangaben = Profile.preise.brutto Then
                        orderItem.Discount = (orderItem.DiscountAmount / 100 / val_brutto_gesamt)
                        val_brutto_gesamt = val_brutto_gesamt - (orderItem.DiscountAmount / 100)
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - ((orderItem.DiscountAmount / (1 + (orderItem.Tax / 100))) / 100)
                    End If
                    If selectedProfile.Preisangaben = Profile.preise.netto Then
                        orderItem.Discount = (orderItem.DiscountAmount / 100 / val_netto_nach_Aufrab)
                        val_brutto_gesamt = val_brutto_gesamt - ((orderItem.DiscountAmount * (1 + (orderItem.Tax / 100))) / 100)
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - (orderItem.DiscountAmount / 100)
                    End If
                ' Example, brutto mode: two pieces at 11.90 gross, 19%, 1.19 off each. Gross 23.80
                ' gives Discount 2.38 / 23.80 = 0.1, gross 21.42 and net 20.00 − 2.00 = 18.00.
                Case Profile.DiscountInput.BetragProStück
                    If selectedProfile.Preisangaben = Profile.preise.brutto Then
                        orderItem.Discount = (orderItem.DiscountAmount * orderItem.OrderQuantity / val_brutto_gesamt)
                        val_brutto_gesamt = val_brutto_gesamt - (orderItem.DiscountAmount * orderItem.OrderQuantity)
                        val_netto_nach_Aufrab = (val_netto_nach_Aufrab - (orderItem.DiscountAmount * orderItem.OrderQuantity / (1 + (orderItem.Tax / 100))))
                    End If
                    If selectedProfile.Preisangaben = Profile.preise.netto Then
                        orderItem.Discount = (orderItem.DiscountAmount * orderItem.OrderQuantity / val_netto_nach_Aufrab)
                        val_brutto_gesamt = val_brutto_gesamt - ((orderItem.DiscountAmount * orderItem.OrderQuantity) * (1 + (orderItem.Tax / 100)))
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - (orderItem.DiscountAmount * orderItem.OrderQuantity)
                    End If
                ' Example in netto mode: 50 ct off each of 4 pieces takes 2.00 off the net total
                ' and 2.00 times the tax factor off the gross total.
                Case Profile.DiscountInput.ctBetragProStück
                    If selectedProfile.Preisangaben = Profile.preise.brutto Then
                        orderItem.Discount = (orderItem.DiscountAmount * orderItem.OrderQuantity / 100 / val_brutto_gesamt)
                        val_brutto_gesamt = val_brutto_gesamt - (orderItem.DiscountAmount * orderItem.OrderQuantity / 100)
                        val_netto_nach_Aufrab = (val_netto_nach_Aufrab - ((orderItem.DiscountAmount * orderItem.OrderQuantity / (1 + (orderItem.Tax / 100))) / 100))
                    End If
                    If selectedProfile.Preisangaben = Profile.preise.netto Then
                        orderItem.Discount = (orderItem.DiscountAmount * orderItem.OrderQuantity / 100 / val_netto_nach_Aufrab)
                        val_brutto_gesamt = val_brutto_gesamt - ((orderItem.DiscountAmount * orderItem.OrderQuantity) * (1 + (orderItem.Tax / 100)) / 100)
                        val_netto_nach_Aufrab = val_netto_nach_Aufrab - (orderItem.DiscountAmount * orderItem.OrderQuantity / 100)
                    End If
            End Select
        End If

        ' A TaxAmount from the caller is kept; only 0 is replaced by gross minus net, so 21.42 and
        ' 18.00 give 3.42. The PreisPro division below scales this value too.
        If orderItem.TaxAmount = 0 Then
            orderItem.TaxAmount = Math.Round((val_brutto_gesamt - val_netto_nach_Aufrab), 4)
        End If

' The retry jump lands here. Each failed insert therefore rebuilds the parameter list and
' recomputes LfdNr, PosNr and LNr from the current table contents.
retryInsert:

        ' Collects column name and value pairs. InsertCommand further down turns them into the
        ' insert for FK_AuftragPos.
        Dim lexcmd As New LexCommandBuilder()

        lexcmd.AddParameter("AuftragsNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
        lexcmd.AddParameter("AuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)

        ' Only an Alternativposition on document type AG gets PosTyp 5; every other position gets
        ' 0.
        If appType = Type.AG And orderItem.PosTyp = IPlugin.PosTyp.Alternativposition Then
            lexcmd.AddParameter("PosTyp", 5, Sap.Data.SQLAnywhere.SADbType.Integer)
        Else
            lexcmd.AddParameter("PosTyp", 0, Sap.Data.SQLAnywhere.SADbType.Integer)
        End If

        ' In SQL Anywhere, the three-argument ifnull returns its second value when the first is
        ' NULL and its third otherwise. A document without positions therefore gets LfdNr 1 and
        ' PosNr 0. Each further position gets one more than the current maximum.
        lexcmd.AddParameter("LfdNr", lc.GetValue("SELECT ifnull(MAX(LfdNr),0,MAX(LfdNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, Sap.Data.SQLAnywhere.SADbType.Integer)
        lexcmd.AddParameter("PosNr", lc.GetValue("SELECT ifnull(MAX(PosNr),-1,MAX(PosNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, Sap.Data.SQLAnywhere.SADbType.Integer)
        ' The incoming name wins only with ItemBezeichnungChk and a non-empty name. Otherwise the
        ' master Bezeichnung is used, and when that is empty too the column is left out.
        If selectedProfile.ItemBezeichnungChk And orderItem.Name <> "" Then
            lexcmd.AddParameter("Artikel_Bezeichnung", orderItem.Name, Sap.Data.SQLAnywhere.SADbType.VarChar)
        Else
            If artikel_drow("Bezeichnung") <> "" Then
                lexcmd.AddParameter("Artikel_Bezeichnung", artikel_drow("Bezeichnung"), Sap.Data.SQLAnywhere.SADbType.VarChar)
            End If
        End If

        ' PosText is omitted when ItemBeschreibungLeer is set or SpecialCode contains "1056".
        ' Otherwise the text is built in order: an optional PosTextMischen prefix, a body from the
        ' master and incoming descriptions, then optional delivery date and "@@" lines. The full
        ' master description is the fallback if all of that is empty.
        If selectedProfile.ItemBeschreibungLeer = False And selectedProfile.SpecialCode.Contains("1056") = False Then
            Dim beschreibung As String = ""
            If selectedProfile.ItemBeschreibungZusatzMischen AndAlso Not String.IsNullOrEmpty(orderItem.PosTextMischen) Then
                beschreibung = orderItem.PosTextMischen & " "
            End If

            ' With both mixing flags set, the master text comes first, then a line break, then the
            ' incoming text. An empty master text leaves only the incoming one.
            If selectedProfile.ItemBeschreibungMischen And selectedProfile.ItemBeschreibungChk Then
                If artikel_drow("Beschreibung") <> "" Then
                    beschreibung = beschreibung & artikel_drow("Beschreibung") & vbCrLf & orderItem.Desc
                Else
                    beschreibung = beschreibung & orderItem.Desc
                End If
            Else
                ' SpecialCode "1039" falls back to the master text only when no incoming
                ' description exists. Without it, ItemBeschreibungChk picks the incoming text and
                ' otherwise the master text is used.
                If selectedProfile.SpecialCode.Contains("1039") And String.IsNullOrEmpty(orderItem.Desc) Then
                    If artikel_drow("Beschreibung") <> "" Then
                        beschreibung = beschreibung & artikel_drow("Beschreibung")
                    End If
                Else
                    If selectedProfile.ItemBeschreibungChk Then
                        beschreibung = beschreibung & orderItem.Desc
                    Else
                        If artikel_drow("Beschreibung") <> "" Then
                            beschreibung = beschreibung & artikel_drow("Beschreibung")
                        End If
                    End If
                End If
            End If

            ' Appends the item's delivery date, formatted as day.month.year, on its own line.
            If selectedProfile.SpecialCode.Contains("1022") Or selectedProfile.OrderItemDeliveryDateChk Then
                beschreibung = beschreibung & vbCrLf & "anvisierter Liefertermin: " & orderItem.itemDeliverydate.ToString("dd.MM.yyyy")
            End If

            ' Appends "@@" and the quantity divided by szUserdefined5, rounded up. Quantity 25
            ' with 10 gives "@@3". The IsNumeric check skips the line when that field holds no
            ' number.
            If selectedProfile.SpecialCode.Contains("1034") Then
                If IsNumeric(artikel_drow("szUserdefined5")) Then
                    beschreibung = beschreibung & vbCrLf & "@@" & Math.Ceiling(orderItem.OrderQuantity / artikel_drow("szUserdefined5"))
                End If
            End If

            ' Fires only when every part above produced nothing. It then uses the master
            ' description, even if ItemBeschreibungChk had chosen the incoming text.
            If selectedProfile.ItemBeschreibungVoll AndAlso String.IsNullOrEmpty(beschreibung) Then
                beschreibung = artikel_drow("Beschreibung")
            End If
            lexcmd.AddParameter("PosText", beschreibung, Sap.Data.SQLAnywhere.SADbType.VarChar)
        End If

        lexcmd.AddParameter("ArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)

        ' The account goes through UpdErloesKonto together with the shipping address, whose
        ' geozone may have been set from the supplier above.
        lexcmd.AddParameter("ErloesKonto", UpdErloesKonto(erloesKonto, Order.ShippingAddress, False), Sap.Data.SQLAnywhere.SADbType.VarChar)
        lexcmd.AddParameter("WarengrpNr", artikel_drow("WarengrpNr"), Sap.Data.SQLAnywhere.SADbType.VarChar)
        lexcmd.AddParameter("Artikel_Matchcode", artikel_drow("Matchcode"), Sap.Data.SQLAnywhere.SADbType.VarChar)
        ' Because of Option Compare Text, "Stk" and "STK" count as equal here. A matching or empty
        ' incoming unit keeps the master unit; any other unit passes through UpdateEinheit.
        If orderItem.Einheit = artikel_drow("Einheit") Then
            lexcmd.AddParameter("Artikel_Einheit", artikel_drow("Einheit"), Sap.Data.SQLAnywhere.SADbType.VarChar)
        Else
            If String.IsNullOrEmpty(orderItem.Einheit) Then
                lexcmd.AddParameter("Artikel_Einheit", artikel_drow("Einheit"), Sap.Data.SQLAnywhere.SADbType.VarChar)
            Else
                lexcmd.AddParameter("Artikel_Einheit", UpdateEinheit(orderItem.Einheit), Sap.Data.SQLAnywhere.SADbType.VarChar)
            End If
        End If
        ' The unit weight is written only for positive quantities. Zero or negative lines leave
        ' Artikel_kg_Einheit out.
        If orderItem.OrderQuantity > 0 Then
            lexcmd.AddParameter("Artikel_kg_Einheit", artikel_drow("Gewicht"), Sap.Data.SQLAnywhere.SADbType.Double)
        End If
        lexcmd.AddParameter("Artikel_Menge", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)

        ' With a price unit, the factor is quantity divided by PreisPro, to 4 decimals: 250 pieces
        ' priced per 100 give 2.5. Without one, the factor equals the quantity.
        If orderItem.PreisPro > 0 Then
            lexcmd.AddParameter("Artikel_Preisfaktor", Math.Round(orderItem.OrderQuantity / orderItem.PreisPro, 4), Sap.Data.SQLAnywhere.SADbType.Double)
        Else
            lexcmd.AddParameter("Artikel_Preisfaktor", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
        End If

        lexcmd.AddParameter("Version", "83886098", Sap.Data.SQLAnywhere.SADbType.Integer)

        ' The totals were built as unit price times quantity, so a price unit divides them by
        ' PreisPro. A unit price of 12.00 per 100 with quantity 250 gives a net total of 3000.00,
        ' written as 30.00. TaxAmount is scaled the same way.
        If orderItem.PreisPro > 0 Then
            val_netto_nach_Aufrab = Math.Round(val_netto_nach_Aufrab / orderItem.PreisPro, 2)
            val_brutto_gesamt = Math.Round(val_brutto_gesamt / orderItem.PreisPro, 2)
            orderItem.TaxAmount = Math.Round(orderItem.TaxAmount / orderItem.PreisPro, 2)
        End If

        ' The single unit price column holds the net price with ConfigUseNetto and the gross price
        ' otherwise. Both are rounded to ConfigNachkommastellen_Preis.
        If ConfigUseNetto Then
            lexcmd.AddParameter("Summen_preis", Math.Round(val_einzelpreis_netto, ConfigNachkommastellen_Preis), Sap.Data.SQLAnywhere.SADbType.Double)
        Else
            lexcmd.AddParameter("Summen_preis", Math.Round(val_einzelpreis_brutto, ConfigNachkommastellen_Preis), Sap.Data.SQLAnywhere.SADbType.Double)
        End If

        ' val_netto_nach_Aufrab is the net line total and val_brutto_gesamt the gross line total, hence
        ' the swapped column names here.
        lexcmd.AddParameter("Summen_netto", Math.Round(val_netto_nach_Aufrab, 2), Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("Summen_brutto", Math.Round(val_brutto_gesamt, 2), Sap.Data.SQLAnywhere.SADbType.Double)

        ' Tax is the percent value after the conversion and overrides above, so 19 rather than
        ' 0.19.
        lexcmd.AddParameter("Summen_ust_proz", orderItem.Tax, Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("Summen_ust_gesamt", Math.Round(orderItem.TaxAmount, 2), Sap.Data.SQLAnywhere.SADbType.Double)

        ' OSS columns are added only when both ConfigOSS and the shipping address's isOSS are set.
        ' The group id is looked up from the two-letter country code and the tax percent, and the
        ' category is always 1.
        If ConfigOSS And Order.ShippingAddress.isOSS Then
            lexcmd.AddParameter("OneStopShopSteuergruppeId", GetOSSSteuerID(Order.ShippingAddress.CountryISOCode2, orderItem.Tax), Sap.Data.SQLAnywhere.SADbType.Integer)
            lexcmd.AddParameter("OneStopShopKategorieId", 1, Sap.Data.SQLAnywhere.SADbType.Integer)
        End If

        ' Creation and update stamps are the same moment, as text bound as DateTime, with the
        ' fixed user name "RenriRel".
        lexcmd.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), Sap.Data.SQLAnywhere.SADbType.DateTime)
        lexcmd.AddParameter("System_created_user", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
        lexcmd.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), Sap.Data.SQLAnywhere.SADbType.DateTime)
        lexcmd.AddParameter("System_updated_user", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)

        ' Computed after the PreisPro division, so Rabatt applies to the already scaled totals.
        lexcmd.AddParameter("Summen_ust_nach_Aufrab", Math.Round(orderItem.TaxAmount * (1 - Rabatt), 2), Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("Summen_netto_nach_Aufrab", Math.Round(val_netto_nach_Aufrab * (1 - Rabatt), 2), Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("Summen_brutto_nach_Aufrab", Math.Round(val_brutto_gesamt * (1 - Rabatt), 2), Sap.Data.SQLAnywhere.SADbType.Double)


        ' The absolute discount is written as received. The percentage is Discount times 100, so
        ' 0.05 becomes 5.
        lexcmd.AddParameter("Summen_rabatt", Math.Round(orderItem.DiscountAmount, 4), Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("Summen_rabatt_proz", Math.Round(orderItem.Discount * 100, 4), Sap.Data.SQLAnywhere.SADbType.Double)

        lexcmd.AddParameter("bMitAuftragsrabatt", 1, Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("fPreisManuell", 0, Sap.Data.SQLAnywhere.SADbType.Integer)
        lexcmd.AddParameter("lPreisID", 0, Sap.Data.SQLAnywhere.SADbType.Integer)

        lexcmd.AddParameter("lArtikelID", artikel_drow("SheetNr"), Sap.Data.SQLAnywhere.SADbType.Integer)

        ' The position number comes from the file only with ItemPosNrAusDatei and a non-empty
        ' PosNr. Otherwise the caller's serialNo is used.
        If selectedProfile.ItemPosNrAusDatei And Not String.IsNullOrEmpty(orderItem.PosNr) Then
            lexcmd.AddParameter("szPosNr", orderItem.PosNr, Sap.Data.SQLAnywhere.SADbType.VarChar)
        Else
            lexcmd.AddParameter("szPosNr", serialNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
        End If

        lexcmd.AddParameter("fRabattWarnung", 1, Sap.Data.SQLAnywhere.SADbType.Integer)
        ' Taken from the master row read earlier, so for WE it already reflects the flag updates
        ' made at the start.
        lexcmd.AddParameter("fSerienChargenNr", artikel_drow("fSerienChargenNr"), Sap.Data.SQLAnywhere.SADbType.Integer)
        lexcmd.AddParameter("szArtikel_Kurzbezeichnung", artikel_drow("Bezeichnung"), Sap.Data.SQLAnywhere.SADbType.VarChar)

        ' The unit prices are written unrounded here, unlike Summen_preis above.
        lexcmd.AddParameter("dftArtikelpreisNetto", val_einzelpreis_netto, Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("dftArtikelpreisBrutto", val_einzelpreis_brutto, Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("dftArtikel_Selbstkosten", val_ek_preis, Sap.Data.SQLAnywhere.SADbType.Double)
        lexcmd.AddParameter("lStdLeistungID", 0, Sap.Data.SQLAnywhere.SADbType.Integer)
        lexcmd.AddParameter("lVerweis_LNrAB", 0, Sap.Data.SQLAnywhere.SADbType.Integer)
        lexcmd.AddParameter("szArtikel_Barcode", artikel_drow("szHauptbarcode"), Sap.Data.SQLAnywhere.SADbType.VarChar)

        ' Columns are added by lexV: tsLieferRueckstand only above 2011, set to today at midnight,
        ' and lLagerId only from 2018 on.
        If lexV > 2011 Then
            lexcmd.AddParameter("tsLieferRueckstand", Now.ToString("yyyy-MM-dd 00:00:00.000"), Sap.Data.SQLAnywhere.SADbType.Time)
        End If

        If lexV >= 2018 Then
            lexcmd.AddParameter("lLagerId", orderItem.LagerID, Sap.Data.SQLAnywhere.SADbType.Integer)
        End If
        ' The same flag decides whether the AB case writes a reservation entry after the insert.
        If ConfigItemReservation Then
            lexcmd.AddParameter("fReserviert", 1, Sap.Data.SQLAnywhere.SADbType.Integer)
        End If

        ' LNr is the table-wide maximum plus one, not counted per document. The value in i is
        ' later passed to the charge bookings.
        i = lc.GetMax("FK_AuftragPos", "LNr") + 1
        lexcmd.AddParameter("LNr", i, Sap.Data.SQLAnywhere.SADbType.Integer)

        ' The insert sends only the columns added on this pass through the retry label.
        cmd = lexcmd.InsertCommand("FK_AuftragPos")
        ' A failed insert is retried up to 10 times, one second apart. After the tenth failure er
        ' is set and the function returns 0 without any stock posting.
        Try
            lc.ExecuteNonQuery(cmd)
            RaiseEvent Message("Auftragsposition Artikelnummer " & orderItem.ItemNo & ", " & orderItem.OrderQuantity & " Stück hinzugefügt", LogIcons.Success)
        Catch ex As Exception
            ' insertRetryCount reaches 10 only after ten retries, so the abort comes on the
            ' eleventh failed attempt. Each retry logs the exception text and waits one second.
            If insertRetryCount < 10 Then
                RaiseEvent Message("Hinzufügen Stammartikel " & orderItem.ItemNo & ", " & ex.Message & " erneuter Versuch...", LogIcons.Error)
                Thread.Sleep(1000)
                insertRetryCount += 1
                GoTo retryInsert
            Else
                RaiseEvent Message("Error 1218, Hinzufügen Stammartikel " & orderItem.ItemNo & ", Abbruch", LogIcons.Error)
                er = True
                Return 0
            End If
        End Try


        ' Any one of the three profile flags opens the whole Select. With only
        ' OrderLagerbuchungbeiIA set, the other types still post. A negative quantity opens it too
        ' when OrderLagerbuchungbeinegativ is set.
        If selectedProfile.OrderLagerbuchung Or
            (selectedProfile.OrderLagerbuchungbeinegativ And orderItem.OrderQuantity < 0) Or
            (selectedProfile.OrderLagerbuchungbeiIA) Then
            Select Case appType
                ' Document type values 6 and 7 match this empty case and post nothing.
                Case 6, 7
                Case Type.IA
                    If selectedProfile.OrderLagerbuchungbeiIA Then
                        ' Only articles with fSerienChargenNr 0 are booked here. The quantity is
                        ' passed negated, with a text that carries appNo.
                        If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE fSerienChargenNr = 0 AND ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'") Then
                            Lagerbuchung(orderItem.ItemNo, -orderItem.OrderQuantity, Now, 1, "manuelle Abbuchung <IA" & appNo & ">")
                        Else
                            RaiseEvent Message("Lagerartikel mit Charge/Seriennummer werden nicht im Lager gebucht, Artikel: " & orderItem.ItemNo, LogIcons.Error)
                        End If
                    End If
                ' A reservation entry for the resolved warehouse is written only with
                ' ConfigItemReservation.
                Case Type.AB
                    If ConfigItemReservation Then
                        AddStockItemEntry(artikel_drow("SheetNr"), appNo, orderItem, lagerbindung)
                    End If
                ' LS reduces stock only when ConfigStockItemOnBill is off and the article is
                ' stock-managed. The journal row gets the next table-wide lNr, a negative
                ' dftMenge, and the stock level after the change as dftBestand.
                Case Type.LS
                    If ConfigStockItemOnBill = False Then
                        If artikel_drow("bStatus_lager") = 1 Then
                            lexcmd = New LexCommandBuilder()
                            Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                            If lexV < 2018 Then
                                ' Replace turns a decimal comma into a point, since ToString
                                ' follows the current culture and the number is spliced into SQL:
                                ' 2,5 becomes 2.5.
                                lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand - " & Replace(orderItem.OrderQuantity.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                            Else
                                ' From 2018 on, the change goes through UpdateLagerbestand2018,
                                ' and the level is summed from FK_Lagerbestand for the resolved
                                ' warehouse only. lLagerId is also added to the journal row.
                                UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                                lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                            End If
                            lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("dftMenge", -orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("fSerienChargenNr", artikel_drow("fSerienChargenNr"), Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szBeschreibung", "Abgang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                            lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                            cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                            Try
                                lc.ExecuteNonQuery(cmd)
                                ' Runs only after the journal insert succeeded and receives that
                                ' row's lNr and the position's LNr in i. With ItemChargeChk, the
                                ' given charge goes to Chargenabbuchung; otherwise Chargenbuchung
                                ' is called without a charge. A failure is logged and sets er.
                                If artikel_drow("fSerienChargenNr") = 1 Then
                                    If selectedProfile.ItemChargeChk Then
                                        Chargenabbuchung(artikel_drow("SheetNr"), orderItem.Charge, orderItem.OrderQuantity, i, appNo, appType, lagerbindung, lNr)
                                    Else
                                        Chargenbuchung(appNo, appType, i, orderItem.ItemNo, artikel_drow("SheetNr"), orderItem.OrderQuantity, lNr)
                                    End If
                                End If
                                RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                            Catch ex As Exception
                                RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                er = True
                            End Try
                        End If
                    End If
                Case Type.RG
                    ' Mirrors the LS case but requires ConfigStockItemDirektrechnung. The same
                    ' setting decided above whether RG needs a charge.
                    If ConfigStockItemDirektrechnung Then
                        lexcmd = New LexCommandBuilder()
                        If artikel_drow("bStatus_lager") = 1 Then
                            Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                            If lexV < 2018 Then
                                lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand - " & Replace(orderItem.OrderQuantity.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                            Else
                                UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                                lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                            End If
                            lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("dftMenge", -orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("fSerienChargenNr", artikel_drow("fSerienChargenNr"), Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szBeschreibung", "Abgang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                            lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                            cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                            Try
                                lc.ExecuteNonQuery(cmd)
                                If artikel_drow("fSerienChargenNr") = 1 Then
                                    If selectedProfile.ItemChargeChk Then
                                        Chargenabbuchung(artikel_drow("SheetNr"), orderItem.Charge, orderItem.OrderQuantity, i, appNo, appType, lagerbindung, lNr)
                                    Else
                                        Chargenbuchung(appNo, appType, i, orderItem.ItemNo, artikel_drow("SheetNr"), orderItem.OrderQuantity, lNr)
                                    End If
                                End If
                                RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                            Catch ex As Exception
                                RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                er = True
                            End Try
                        End If
                    End If
                Case Type.WE
                    Dim Snr As Boolean
                    Dim Charge As Boolean

                    ' Snr is true when the article has any serial rows with fChargenNr 0. Charge
                    ' is true only when the incoming charge matches such a row with at least 1
                    ' free unit. Both are computed once from orderItem.Charge, also when a
                    ' Chargenliste follows.
                    Snr = lc.CheckExistance("SELECT * FROM FK_SerienNr WHERE lArtikelID = '" & artikel_drow("SheetNr") & "' AND fChargenNr = 0")
                    Charge = lc.CheckExistance("SELECT * FROM FK_SerienNr WHERE szSerienNr = '" & Replace(orderItem.Charge, "'", "''") & "' AND lArtikelID = '" & artikel_drow("SheetNr") & "' AND fChargenNr = 0 AND dftMengeFrei >= 1")

                    ' A serial article with quantity above 1 and no matching free serial gets
                    ' Charge forced to True. Any True Charge skips the posting below, and on a
                    ' stock-managed article leads to error 1220. Example: quantity 3 without a
                    ' known serial logs 1220 and books nothing.
                    If Snr = True And Charge = False And orderItem.OrderQuantity > 1 Then
                        Charge = True
                    End If

                    ' The storage location is updated on every WE, before and independent of the
                    ' stock posting.
                    UpdateLagerort(artikel_drow("SheetNr"), orderItem.Lagerort, lagerbindung)

                    ' With a charge list, each entry is posted separately with its own Menge,
                    ' journal row, lNr and Chargenzubuchung. Without a list, the whole
                    ' OrderQuantity is posted once with orderItem.Charge. Example: entries 4 and 6
                    ' give two journal rows with +4 and +6.
                    If Not orderItem.Chargenliste Is Nothing Then
                        For Each chg As IPlugin.Charge In orderItem.Chargenliste
                            If (artikel_drow("bStatus_lager") = 1 And Charge = False) Then
                                lexcmd = New LexCommandBuilder()
                                Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                                If lexV < 2018 Then
                                    lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand + " & Replace(chg.Menge.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                    lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                Else
                                    UpdateLagerbestand2018(orderItem.ItemNo, chg.Menge, appType, lagerbindung)
                                    lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                    lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                                End If

                                lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                                lexcmd.AddParameter("dftMenge", chg.Menge, Sap.Data.SQLAnywhere.SADbType.Double)
                                lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                                lexcmd.AddParameter("fSerienChargenNr", artikel_drow("fSerienChargenNr"), Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                                lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("szBeschreibung", "Eingang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                                lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                                cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                                Try
                                    lc.ExecuteNonQuery(cmd)
                                    ' A charge booking runs only with ItemChargeChk and a
                                    ' non-empty ChargenNr. Its Boolean result only selects the log
                                    ' message and does not set er.
                                    If selectedProfile.ItemChargeChk AndAlso Not String.IsNullOrEmpty(chg.ChargenNr) Then
                                        If Chargenzubuchung(artikel_drow("SheetNr"), chg.ChargenNr, chg.Menge, i, appNo, appType, lagerbindung, lNr) = True Then
                                            RaiseEvent Message("Artikel " & orderItem.ItemNo & ", Charge " & chg.ChargenNr & ", Menge " & chg.Menge & " zugebucht", LogIcons.Success)
                                        Else
                                            RaiseEvent Message("Fehler Artikel " & orderItem.ItemNo & ", Charge " & chg.ChargenNr & ", Menge " & chg.Menge & " nicht zugebucht", LogIcons.Error)
                                        End If
                                    End If
                                    RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                                Catch ex As Exception
                                    RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                    er = True
                                End Try
                            ElseIf artikel_drow("bStatus_lager") = 1 And Snr = True Then
                                ' Reached when Charge is True on a stock-managed serial article;
                                ' the entry is skipped with error 1220.
                                RaiseEvent Message("Error 1220, Lagerbuchung Seriennummerartikel " & orderItem.ItemNo & ", " & chg.ChargenNr & " Fehler. Seriennummern können nicht über Menge 1 gebucht werden", LogIcons.Error)
                            End If
                        Next
                    Else
                        ' Same posting as one list entry, but with OrderQuantity and
                        ' orderItem.Charge.
                        If (artikel_drow("bStatus_lager") = 1 And Charge = False) Then
                            lexcmd = New LexCommandBuilder()
                            Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                            If lexV < 2018 Then
                                lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand + " & Replace(orderItem.OrderQuantity.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                            Else
                                UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                                lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                            End If

                            lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("dftMenge", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("fSerienChargenNr", artikel_drow("fSerienChargenNr"), Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szBeschreibung", "Eingang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                            lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                            cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                            Try
                                lc.ExecuteNonQuery(cmd)
                                If selectedProfile.ItemChargeChk AndAlso Not String.IsNullOrEmpty(orderItem.Charge) Then
                                    If Chargenzubuchung(artikel_drow("SheetNr"), orderItem.Charge, orderItem.OrderQuantity, i, appNo, appType, lagerbindung, lNr) = True Then
                                        RaiseEvent Message("Artikel " & orderItem.ItemNo & ", Charge " & orderItem.Charge & ", Menge " & orderItem.OrderQuantity & " zugebucht", LogIcons.Success)
                                    Else
                                        RaiseEvent Message("Fehler Artikel " & orderItem.ItemNo & ", Charge " & orderItem.Charge & ", Menge " & orderItem.OrderQuantity & " nicht zugebucht", LogIcons.Error)
                                    End If
                                End If
                                RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                            Catch ex As Exception
                                RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                er = True
                            End Try
                        ElseIf artikel_drow("bStatus_lager") = 1 And Snr = True Then
                            RaiseEvent Message("Error 1220, Lagerbuchung Seriennummerartikel " & orderItem.ItemNo & ", " & orderItem.Charge & " Fehler. Seriennummern können nicht über Menge 1 gebucht werden", LogIcons.Error)
                        End If
                    End If
                Case Type.ER
                    ' ER adds stock only with ConfigStockItemDirekteingangsrechnung and a
                    ' stock-managed article. The journal row always gets fSerienChargenNr 0, and a
                    ' batch article only produces a message.
                    If ConfigStockItemDirekteingangsrechnung Then
                        If artikel_drow("bStatus_lager") = 1 Then
                            lexcmd = New LexCommandBuilder()
                            Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                            If lexV < 2018 Then
                                lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand + " & Replace(orderItem.OrderQuantity.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                            Else
                                UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                                lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                            End If
                            lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("dftMenge", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("fSerienChargenNr", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szBeschreibung", "Eingang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                            lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                            cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                            Try
                                lc.ExecuteNonQuery(cmd)
                                If artikel_drow("fSerienChargenNr") = 1 Then
                                    RaiseEvent Message("Erstellen/Zubuchen von/auf Chargen nicht möglich, normale Zubuchung wird durchgeführt", LogIcons.Error)
                                End If
                                RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                            Catch ex As Exception
                                RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                er = True
                            End Try
                        End If
                    End If
                Case Type.GS
                    ' GS adds stock only with ConfigStockItemRechnungskorrektur. As with ER, batch
                    ' articles are posted without a charge and only logged.
                    If ConfigStockItemRechnungskorrektur Then
                        If artikel_drow("bStatus_lager") = 1 Then
                            lexcmd = New LexCommandBuilder()
                            Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                            If lexV < 2018 Then
                                ' The quantity is added, so a GS line with a positive quantity
                                ' raises Menge_bestand.
                                lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand + " & Replace(orderItem.OrderQuantity.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                                lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                            Else
                                UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                                lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                                lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                            End If
                            lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("dftMenge", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                            lexcmd.AddParameter("fSerienChargenNr", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                            lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szBeschreibung", "Zugang", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                            lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                            cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                            Try
                                lc.ExecuteNonQuery(cmd)
                                If artikel_drow("fSerienChargenNr") = 1 Then
                                    RaiseEvent Message("Erstellen/Zubuchen von/auf Chargen nicht möglich, normale Zubuchung wird durchgeführt", LogIcons.Error)
                                End If
                                RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                            Catch ex As Exception
                                RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                                er = True
                            End Try
                        End If
                    End If
                Case Type.B
                    ' For B before 2018, the stock level is only read, not changed. From 2018 on,
                    ' the quantity goes to UpdateLagerbestand2018 together with type B. The
                    ' journal row carries the positive quantity with the text "Bestellung".
                    If artikel_drow("bStatus_lager") = 1 Then
                        lexcmd = New LexCommandBuilder()
                        Dim lNr As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
                        If lexV < 2018 Then
                            lagerbestand = lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                        Else
                            UpdateLagerbestand2018(orderItem.ItemNo, orderItem.OrderQuantity, appType, lagerbindung)
                            lexcmd.AddParameter("lLagerId", lagerbindung, Sap.Data.SQLAnywhere.SADbType.VarChar)
                            lagerbestand = lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lLagerId = '" & lagerbindung & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "')")
                        End If
                        lexcmd.AddParameter("lNr", lNr, Sap.Data.SQLAnywhere.SADbType.Integer)
                        lexcmd.AddParameter("dftMenge", orderItem.OrderQuantity, Sap.Data.SQLAnywhere.SADbType.Double)
                        lexcmd.AddParameter("dftBestand", lagerbestand, Sap.Data.SQLAnywhere.SADbType.Double)
                        lexcmd.AddParameter("fSerienChargenNr", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("lAuftragsKennung", appType, Sap.Data.SQLAnywhere.SADbType.Integer)
                        lexcmd.AddParameter("szArtikelNr", orderItem.ItemNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("szAuftragNr", appNo, Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("szBeschreibung", "Bestellung", Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("szUser", "RenriRel", Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("tsAktion", Now, Sap.Data.SQLAnywhere.SADbType.TimeStamp)
                        lexcmd.AddParameter("lType", 1, Sap.Data.SQLAnywhere.SADbType.VarChar)
                        lexcmd.AddParameter("lPos", 0, Sap.Data.SQLAnywhere.SADbType.VarChar)

                        cmd = lexcmd.InsertCommand("FK_Lagerjournal")
                        Try
                            lc.ExecuteNonQuery(cmd)
                            If artikel_drow("fSerienChargenNr") = 1 Then
                                RaiseEvent Message("Erstellen/Zubuchen von/auf Chargen nicht möglich, normale Zubuchung wird durchgeführt", LogIcons.Error)
                            End If
                            RaiseEvent Message("Lagerbuchung für Artikelnummer " & orderItem.ItemNo & " durchgeführt ", LogIcons.Success)
                        Catch ex As Exception
                            RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, LogIcons.Error)
                            er = True
                        End Try
                    End If
            End Select
        End If
        ' Assigning the function name sets the return value. Control reaches this line after every
        ' stock posting branch, whatever that branch logged.
        AddOrderItem = 1
    End Function

End Class
