' Builds one IPlugin.Order from a CSV line that has already been split into fields, using the
' flags and column indexes in Main.selectedProfile to decide which fields to read. Header data is
' read first: customer, project, debit, info fields, order number, addresses, payment, discount,
' order type and dates. Item columns are then read in repeating blocks through GetOrderItem.
' Finally the tax zone is chosen from the customer table or from the item tax rates, and the order
' goes through SpecialcodeTransform. Progress and problems are reported through the Message event,
' and errors also set Main.er.
Imports System.Data.SqlTypes

Partial Public Class csvImport

    ''' <summary>
    ''' Returns Nothing when the line is Nothing or when reading any item throws; otherwise returns
    ''' what SpecialcodeTransform makes of the order. The ordertype argument is only checked when
    ''' the order date is out of range.
    ''' </summary>
    Private Function GetOrder(line() As String, linecounter As Integer, Optional ordertype As IPlugin.Ordertype = IPlugin.Ordertype.Angebot)
        Dim o As New IPlugin.Order()
        Dim tempOrderItem As IPlugin.Item
        ' Offset added to every item column index; it grows by OrderItemAbstand after each item
        ' block.
        Dim LINr As Integer = 0
        ' Highest item tax rate seen in the loop; it decides taxability only when the customer is
        ' not found in FK_Kunde.
        Dim MaxTax As Double = 0

        'Prüfe ob Zeile leer
        If line Is Nothing Then Return Nothing

        'Kunden-Matchcode einlesen
        If Main.selectedProfile.KundenMatchcode = True Then
            o.ClientInfos.Matchcode = line(Main.selectedProfile.KundenMatchcodeIdx)
        End If

        'Kundennummer, Projektnummer, -name, Kostenstelle & -träger, Mandant einlesen
        If Main.selectedProfile.OrderClientIdChk And Not Main.selectedProfile.ClientNoAusDateiname Then
            ' When the customer number is meant to come from the file name, it is cleared here so
            ' that the project lookup or the order-confirmation lookup below can fill it.
            o.CustomerID = line(Main.selectedProfile.OrderClientIdIdx)
            RaiseEvent Message("Kundennummer " & o.CustomerID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        ElseIf Main.selectedProfile.ClientNoAusDateiname = True Then
            o.CustomerID = String.Empty
        End If

        ' CInt throws on a non-numeric static value, and nothing here catches that, so the
        ' exception leaves GetOrder.
        If Main.selectedProfile.OrderClientIDStaticChk = True Then
            o.DebitID = Main.selectedProfile.OrderClientIDStatic
            o.ClientInfos.CustomerDebitID = CInt(Main.selectedProfile.OrderClientIDStatic)
        End If

        ' Runs after the column read, so when enabled the default always replaces a customer
        ' number read from the line.
        If Main.selectedProfile.OrderClientIdDefaultChk = True Then
            o.CustomerID = Main.selectedProfile.OrderClientIdDefault
        End If

        If Main.selectedProfile.OrderProjektNrChk Then
            o.OrderProjektNr = line(Main.selectedProfile.OrderProjektNrIdx)
            If String.IsNullOrEmpty(o.CustomerID) Then
                ' Only used while no customer number is known; single quotes are doubled for the
                ' SQL literal, e.g. O'Neil becomes O''Neil.
                o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(o.OrderProjektNr, "'", "''") & "'")
                ' The project description put here can be replaced by the OrderInfoVor column
                ' below.
                If Main.selectedProfile.OrderProjektBeschreibungVerwenden Then
                    o.OrderInfoVor = Main.lc.GetValue("SELECT Beschreibung FROM FK_Projekt WHERE ProjektNr = '" & Replace(o.OrderProjektNr, "'", "''") & "'")
                End If
            End If
        End If
        If Main.selectedProfile.OrderProjektNameChk Then
            o.OrderProjektName = line(Main.selectedProfile.OrderProjektNameIdx)
        End If
        If Main.selectedProfile.OrderKostenstelleChk Then
            o.OrderKostenstelle = line(Main.selectedProfile.OrderKostenstelleIdx)
        End If
        If Main.selectedProfile.OrderKostenträgerChk Then
            o.OrderKostenträger = line(Main.selectedProfile.OrderKostenträgerIdx)
        End If
        If Main.selectedProfile.OrderMandantChk Then
            o.SetMandant = line(Main.selectedProfile.OrderMandantIdx)
        End If

        ' Runs after the static debit block, so a debit column wins over the static value; CInt
        ' throws if the column is not numeric.
        If Main.selectedProfile.OrderDebitChk Then
            o.DebitID = line(Main.selectedProfile.OrderDebitIdx)
            o.ClientInfos.CustomerDebitID = CInt(line(Main.selectedProfile.OrderDebitIdx))
        End If

        'Lieferart übernehmen
        If Main.selectedProfile.OrderVersandartChk Then
            o.OrderLieferart = line(Main.selectedProfile.OrderVersandartIdx)
        End If

        'Kundengruppe übernehmen
        If Main.selectedProfile.OrderKundengruppeChk Then
            o.ClientInfos.Kundengruppe = line(Main.selectedProfile.OrderKundengruppeIdx)
        End If

        ' Lets the form process pending messages so the UI stays responsive during long imports;
        ' repeated between major steps.
        Application.DoEvents()

        If Main.selectedProfile.OrderInfoVorChk Then
            ' With code 1020 the column and the column after it are joined behind "Anforderer: ".
            ' If the second index is past the end, the exception is swallowed and the text read
            ' from the first column is kept.
            If Main.selectedProfile.SpecialCode.Contains("1020") Then
                Try
                    o.OrderInfoVor = "Anforderer: " & line(Main.selectedProfile.OrderInfoVorIdx)
                    o.OrderInfoVor &= " " & line(Main.selectedProfile.OrderInfoVorIdx + 1)
                Catch ex As Exception

                End Try
            Else
                o.OrderInfoVor = line(Main.selectedProfile.OrderInfoVorIdx)
            End If
        End If
        If Main.selectedProfile.OrderInfoNachChk Then
            o.OrderInfoNach = line(Main.selectedProfile.OrderInfoNachIdx)
        End If
        If Main.selectedProfile.OrderInfoChk Then
            o.OrderInfo = line(Main.selectedProfile.OrderInfoIdx)
        End If
        If Main.selectedProfile.OrderInfo2Chk Then
            o.OrderInfo2 = line(Main.selectedProfile.OrderInfo2Idx)
        End If
        If Main.selectedProfile.OrderInfo3Chk Then
            o.OrderInfo3 = line(Main.selectedProfile.OrderInfo3Idx)
        End If

        'Dauerauftrag
        If Main.selectedProfile.OrderInfo4Chk Then
            ' With code 1061 the value is fixed and the configured column is ignored.
            If Main.selectedProfile.SpecialCode.Contains("1061") Then
                o.OrderInfo4 = "confirm"
            Else
                o.OrderInfo4 = line(Main.selectedProfile.OrderInfo4Idx)
            End If
        End If

        If Main.selectedProfile.OrderInfo5Chk Then
            o.OrderInfo5 = line(Main.selectedProfile.OrderInfo5Idx)
        End If
        If Main.selectedProfile.OrderInfo6Chk Then
            o.OrderInfo6 = line(Main.selectedProfile.OrderInfo6Idx)
        End If

        'F5 IPLastschrift
        If Main.selectedProfile.SpecialCode.Contains("1056") Then
            ' Overrides any OrderInfo6 read from its column above.
            o.OrderInfo6 = "1"
        End If

        ' Logs once for the whole group; OrderInfoVor and OrderInfoNach are not part of the
        ' condition.
        If Main.selectedProfile.OrderInfoChk Or Main.selectedProfile.OrderInfo2Chk Or Main.selectedProfile.OrderInfo3Chk Or Main.selectedProfile.OrderInfo4Chk Or Main.selectedProfile.OrderInfo5Chk Or Main.selectedProfile.OrderInfo6Chk Then
            RaiseEvent Message("Auftragsinformation erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If

        Application.DoEvents()

        'Bestellnummer übernehmen
        If Main.selectedProfile.OrderIDChk Then
            o.ID = line(Main.selectedProfile.OrderIDIdx)
            RaiseEvent Message("Bestellnummer " & o.ID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If

        'Auftragsnummer einlesen
        If Main.selectedProfile.OrderNumberChk = True Then
            ' Codes 1074 and 1075 store a source or target order reference taken from the
            ' OrderIDIdx column instead of setting OrderNumber.
            If Main.selectedProfile.SpecialCode.Contains("1074") Then
                o.VerweisVonAuftragsNr = line(Main.selectedProfile.OrderIDIdx)
                RaiseEvent Message("Quellauftragsnummer " & o.VerweisVonAuftragsNr & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
            ElseIf Main.selectedProfile.SpecialCode.Contains("1075") Then
                o.VerweisZuAuftragsNr = line(Main.selectedProfile.OrderIDIdx)
                RaiseEvent Message("Zielauftragsnummer " & o.VerweisZuAuftragsNr & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
            Else
                ' Concatenation order is OrderNumberSuffix, column value, OrderNumberPräfix; e.g.
                ' "X", "100", "Y" gives "X100Y", and empty affixes leave the column value
                ' unchanged.
                o.OrderNumber = IIf(String.IsNullOrEmpty(Main.selectedProfile.OrderNumberSuffix), "", Main.selectedProfile.OrderNumberSuffix) & line(Main.selectedProfile.OrderNumberIdx) & IIf(String.IsNullOrEmpty(Main.selectedProfile.OrderNumberPräfix), "", Main.selectedProfile.OrderNumberPräfix)
                RaiseEvent Message("Auftragsnummer " & o.OrderNumber & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
                ' Needs at least one affix, no customer number yet and the append-positions
                ' option; the lookup then uses the raw column value without affixes.
                If (Not String.IsNullOrEmpty(Main.selectedProfile.OrderNumberPräfix) Or Not String.IsNullOrEmpty(Main.selectedProfile.OrderNumberSuffix)) And String.IsNullOrEmpty(o.CustomerID) And Main.selectedProfile.OrderPosAnhängen Then
                    RaiseEvent Message("Präfix/Suffix " & Main.selectedProfile.OrderNumberPräfix & " und Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Auftragsnummer aus der AB genommen", linecounter, frmTransferImport.LogIcons.Info)
                    ' Existence is checked first so GetValue only runs for an order confirmation
                    ' (AuftragsKennung = 1) that is present; customer and project are then taken
                    ' from it.
                    If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(line(Main.selectedProfile.OrderNumberIdx), "'", "''") & "'") = True Then
                        o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(line(Main.selectedProfile.OrderNumberIdx), "'", "''") & "'")
                        o.OrderProjektNr = Main.lc.GetValue("SELECT ProjektNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(line(Main.selectedProfile.OrderNumberIdx), "'", "''") & "'")
                        RaiseEvent Message("Kundennummer " & o.CustomerID & " aus Auftragsbestätigung " & line(Main.selectedProfile.OrderNumberIdx) & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                    Else
                        RaiseEvent Message("Kundennummer aus Auftragsbestätigung " & line(Main.selectedProfile.OrderNumberIdx) & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                    End If
                End If
            End If
        ElseIf (Main.selectedProfile.OrderClientIdChk = True) And (Main.selectedProfile.OrderPosAnhängen = True) Then
        End If

        'Rechnungsadresse einlesen
        o.BillingAddress = GetAdress(line)

        'Lieferanschrift einlesen
        If Main.selectedProfile.LieferAnschrift = True Then
            ' ShippingAddress is only assigned here, and it takes the taxable flag from the
            ' billing address; the final tax step sets both again.
            o.ShippingAddress = GetLieferAdress(line)
            o.ShippingAddress.SteuerbareUmsaetze = o.BillingAddress.SteuerbareUmsaetze
        End If

        ' With code 1102 the delivery fields are written into OrderInfoNach, one per text line,
        ' with street and house number paired and postcode and city paired. This replaces any
        ' OrderInfoNach read above, and an index past the end logs an error and leaves
        ' OrderInfoNach as it was.
        If Main.selectedProfile.SpecialCode.Contains("1102") Then
            'Lieferanschrift in Informationsfeld
            Try
                o.OrderInfoNach = line(Main.selectedProfile.LieferFirmaIdx) & vbNewLine &
                    line(Main.selectedProfile.LieferZusatzIdx) & vbNewLine &
                    line(Main.selectedProfile.LieferStrasseIdx) & " " & line(Main.selectedProfile.LieferHausnummerIdx) & vbNewLine &
                    line(Main.selectedProfile.LieferPLZIdx) & " " & line(Main.selectedProfile.LieferOrtIdx) & vbNewLine &
                    line(Main.selectedProfile.LieferLandIdx) & vbNewLine &
                    line(Main.selectedProfile.LieferTel1Idx) & vbNewLine &
                    line(Main.selectedProfile.LieferEmailIdx)
            Catch ex As Exception
                RaiseEvent Message("Auslesen der Lieferadresse fehlgeschlagen. " & ex.Message, "", frmTransferImport.LogIcons.Error)
            End Try
            'Rechnungskennzeichen
            Try
                ' Column 34 is fixed here, not taken from the profile. When it holds "1",
                ' OrderInfo4 becomes "K" and a "KLS" note pointing at a PDF named after the
                ' OrderIDIdx column is added, creating the note list if needed. Errors are
                ' ignored.
                If line(34) = "1" Then
                    o.OrderInfo4 = "K"
                    Dim n As New IPlugin.Notiz
                    n.Bezeichnung = "KLS"
                    n.Dokument = "\\fileserver.example\Kundenlieferscheine\" & line(Main.selectedProfile.OrderIDIdx) & ".pdf"
                    If o.Notizen Is Nothing Then o.Notizen = New List(Of IPlugin.Notiz)
                    o.Notizen.Add(n)
                End If
            Catch ex As Exception

            End Try

        End If

        'Zahlungsinformationen einlesen
        o.PaymentMethod = GetPayment(line)

        'Auftragsrabatt
        If Main.selectedProfile.OrderRabattProzChk And IsNumeric(line(Main.selectedProfile.OrderRabattProzIdx)) = True Then
            ' Percent values are stored as a fraction rounded to four places, e.g. "7.5" becomes
            ' 0.075.
            o.Discount = CDbl((line(Main.selectedProfile.OrderRabattProzIdx)))
            o.Discount = Math.Round(o.Discount / 100, 4)
        ElseIf Main.selectedProfile.OrderRabattEuroChk Then
            ' Reached when the percent flag is off or its column is not numeric; a non-numeric
            ' amount makes CDbl throw.
            o.DiscountAmount = CDbl((line(Main.selectedProfile.OrderRabattEuroIdx)))
        End If

        '01.04.2019 >
        If Main.selectedProfile.OrderAuftragsartChk Then
            ' Matching ignores case and accepts the full name or the short code, e.g. "RG" becomes
            ' Rechnung; unknown text or a disabled column gives AuswahlCombobox.
            Select Case line(Main.selectedProfile.OrderAuftragsartIdx).ToLower
                Case "internetauftrag", "ia"
                    o.Ordertype = IPlugin.Ordertype.Internetauftrag
                Case "angebot", "ag"
                    o.Ordertype = IPlugin.Ordertype.Angebot
                Case "auftragsbestätigung", "ab"
                    o.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
                Case "lieferschein", "ls"
                    o.Ordertype = IPlugin.Ordertype.Lieferschein
                Case "rechnung", "rg"
                    o.Ordertype = IPlugin.Ordertype.Rechnung
                Case "rechnungskorrektur", "gs"
                    o.Ordertype = IPlugin.Ordertype.Rechnungskorrektur
                Case "bestellanfrage", "ba"
                    o.Ordertype = IPlugin.Ordertype.Bestellanfrage
                Case "bestellung", "b"
                    o.Ordertype = IPlugin.Ordertype.Bestellung
                Case "wareneingang", "we"
                    o.Ordertype = IPlugin.Ordertype.Wareneingang
                Case Else
                    o.Ordertype = IPlugin.Ordertype.AuswahlCombobox
            End Select
        Else
            o.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        End If
        '01.04.2019 <

        'Auftragsdatum einlesen
        If Main.selectedProfile.OrderDateChk Then
            ' A parsable date outside 1990 to the current year plus 100 becomes January 1 of the
            ' current year for Projekt. For other types it is flagged as an error, and the later
            ' range check resets it.
            If IsDate(line(Main.selectedProfile.OrderDateIdx)) = True Then
                o.OrderDate = line(Main.selectedProfile.OrderDateIdx)
                If o.OrderDate.Year < 1990 Or o.OrderDate.Year > (Now.Year + 100) Then
                    If ordertype = IPlugin.Ordertype.Projekt Then
                        o.OrderDate = CDate(Now.Year.ToString & "-01-01")
                        RaiseEvent Message("Projektdatum wurde angepasst", "", frmTransferImport.LogIcons.Info)
                    Else
                        RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", "", frmTransferImport.LogIcons.Error)
                        Main.er = True
                    End If

                End If

                o.OrderDeliveryDate = o.OrderDate
            Else
                Main.er = True
                RaiseEvent Message("Auftragsdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
            End If
        Else
            o.OrderDate = Now()
            o.OrderDeliveryDate = Now()
        End If

        Application.DoEvents()

        'Lieferdatum einlesen
        If Main.selectedProfile.OrderDeliveryDateChk Then
            ' Both branches assign OrderDeliveryDate, so the value copied from OrderDate above is
            ' always replaced; an unparsable delivery date silently becomes now.
            If IsDate(line(Main.selectedProfile.OrderDeliveryDateIdx)) = True Then
                o.OrderDeliveryDate = line(Main.selectedProfile.OrderDeliveryDateIdx)
            Else
                o.OrderDeliveryDate = Now()
            End If
        Else
            o.OrderDeliveryDate = Now()
        End If

        If Main.selectedProfile.OrderDeliveryDateChk Then
            ' Out-of-range delivery dates are replaced with now and flagged.
            If o.OrderDeliveryDate.Year < 1990 Or o.OrderDeliveryDate.Year > (Now.Year + 100) Then
                o.OrderDeliveryDate = Now()
                Main.er = True
                RaiseEvent Message("Lieferdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If
        If Main.selectedProfile.OrderDateChk Then
            ' A Projekt date corrected above already passes this check. Other out-of-range dates
            ' are reset to now, so they are reported a second time here.
            If o.OrderDate.Year < 1990 Or o.OrderDate.Year > (Now.Year + 100) Then
                o.OrderDate = Now()
                Main.er = True
                RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If


        Application.DoEvents()

        'Sachbearbeiter einlesen
        If Main.selectedProfile.OrderBearbeiterChk Then
            o.Bearbeiter = line(Main.selectedProfile.OrderBearbeiterIdx)
        End If

        'Vertreter übernehmen
        If Main.selectedProfile.OrderVertreterEinlesenChk Then
            o.Vertretername = line(Main.selectedProfile.OrderVertreterEinlesenIdx)
        End If

        'Artikel einlesen
        o.Items = New Microsoft.VisualBasic.Collection
        ' Keeps reading while any enabled item column (number, quantity or unit price), shifted by
        ' LINr, still lies inside the line. Example: OrderItemNoIdx 10, OrderItemAbstand 5 and 22
        ' fields read blocks at 10, 15 and 20 and stop at 25.
        While (Main.selectedProfile.OrderItemNoChk = True And (Main.selectedProfile.OrderItemNoIdx + LINr) < line.Count Or
                Main.selectedProfile.OrderItemQtyChk = True And (Main.selectedProfile.OrderItemQtyIdx + LINr) < line.Length) Or
               (Main.selectedProfile.ItemEinzelpreisChk = True And (Main.selectedProfile.ItemEinzelpreisIdx + LINr) < line.Length)
            ' Any exception while reading an item drops the whole order: Main.er is set and
            ' Nothing is returned.
            Try
                If Main.selectedProfile.SpecialCode.Contains("1083") Then
                    'Artikeldaten einlesen
                    tempOrderItem = GetOrderItem1083(line, LINr, linecounter)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1097") Then
                    'Artikeldaten einlesen
                    tempOrderItem = GetOrderItem(line, LINr, linecounter)
                    ' Code 1097 prefixes non-empty item descriptions with "C_REF: ".
                    If Not String.IsNullOrEmpty(tempOrderItem.Desc) Then
                        tempOrderItem.Desc = "C_REF: " & tempOrderItem.Desc
                    End If
                Else
                    'Artikeldaten einlesen
                    tempOrderItem = GetOrderItem(line, LINr, linecounter)
                End If

                ' A line named with "Rabatt", quantity 1 and a negative unit price becomes the
                ' order's discount amount with Discount fixed at 0.1, and is not added as an item.
                If Main.selectedProfile.OrderRabattEuroOhneSpalteChk AndAlso tempOrderItem.Name.Contains("Rabatt") And tempOrderItem.OrderQuantity = 1 And tempOrderItem.Einzelpreis < 0 Then
                    o.DiscountAmount = tempOrderItem.Einzelpreis
                    o.Discount = 0.1
                Else
                    ' Zero-quantity items are dropped unless the profile allows them.
                    If tempOrderItem.OrderQuantity <> 0 Or Main.selectedProfile.OrderPosMenge0Chk = True Then
                        'Artikel in den Auftrag übernehmen
                        o.Items.Add(tempOrderItem)
                    End If
                End If

                ' The gift item is added even when the main item was dropped or turned into a
                ' discount.
                If tempOrderItem.OrderQuantityGift > 0 Then
                    o.Items.Add(ItemAsGift(tempOrderItem))
                End If


                'Höchsten MwSt-Satz finden
                MaxTax = Math.Max(MaxTax, tempOrderItem.Tax)

                ' Perks gets a new collection on each pass where this applies, so perks from
                ' earlier passes are replaced.
                If Main.selectedProfile.OrderNLChk = True AndAlso GetNL(line, 0) IsNot Nothing Then
                    o.Perks = New Microsoft.VisualBasic.Collection
                    o.Perks.Add(GetNL(line, 0))
                End If
                ' Adds the perk found at the mixed offset to the same Perks collection.
                If Main.selectedProfile.OrderNLMischOffset > 0 AndAlso GetNL(line, Main.selectedProfile.OrderNLMischOffset) IsNot Nothing Then
                    o.Perks.Add(GetNL(line, Main.selectedProfile.OrderNLMischOffset))
                End If

            Catch ex As Exception
                Main.er = True
                RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                ' The reported column is the item-number column plus the current offset, whatever
                ' field actually failed.
                RaiseEvent Message("Spalte: " & CStr(Main.selectedProfile.OrderItemNoIdx + LINr) & " (ff.) Artikeldaten nicht erfolgreich gelesen, Zeile wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                Return Nothing
            End Try

            ' A spacing of zero or less reads exactly one item block, because LINr would otherwise
            ' never change and the loop would not end.
            If Main.selectedProfile.OrderItemAbstand <= 0 Then Exit While
            LINr += Main.selectedProfile.OrderItemAbstand
        End While

        ' For a known customer, the FK_Kunde row decides the zone. Non-taxable customers become
        ' Ausland, or AuslandEGsteuerfrei if an EU VAT ID is stored; everyone else is Inland. Both
        ' addresses get the matching zone and taxable flag.
        If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(o.CustomerID, "'", "''") & "'") = True Then
            Dim r As DataRow = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(o.CustomerID, "'", "''") & "'")
            If r.Item("bKontierung_Umsaetze_Steuerbar") = 0 Then
                If String.IsNullOrEmpty(r.Item("Kontierung_EG_ID_Nr")) Then
                    o.Geozone = IPlugin.GeoZoneType.Ausland
                    o.ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                    o.BillingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                Else
                    o.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    o.ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    o.BillingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                End If
                o.BillingAddress.SteuerbareUmsaetze = False
                o.ShippingAddress.SteuerbareUmsaetze = False
            Else
                'Inland
                o.Geozone = IPlugin.GeoZoneType.Inland
                o.ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                o.BillingAddress.Geozone = IPlugin.GeoZoneType.Inland
                o.BillingAddress.SteuerbareUmsaetze = True
                o.ShippingAddress.SteuerbareUmsaetze = True
            End If

        Else
            'Kunde noch nicht vorhanden, nach Mwst der einzelnen Positionen gehen

            If (Main.selectedProfile.ItemSteuerChk Or Main.selectedProfile.ItemSteuerEURChk) AndAlso MaxTax > 0 Or Main.selectedProfile.WebOrdersUmsatzsteuerbar Then
                ' AndAlso binds tighter than Or, so this branch is taken for (a tax column enabled
                ' and MaxTax > 0) or web orders marked taxable. For example, an item at 0.19 with
                ' ItemSteuerChk makes the order taxable, while all-zero rates with the web flag
                ' off do not.
                o.BillingAddress.SteuerbareUmsaetze = True
                o.ShippingAddress.SteuerbareUmsaetze = True
            Else
                o.BillingAddress.SteuerbareUmsaetze = False
                o.ShippingAddress.SteuerbareUmsaetze = False
            End If

        End If

        ' Profile-specific rewrites are applied last, and their result is what the caller
        ' receives.
        Return SpecialcodeTransform(o)
    End Function

End Class
