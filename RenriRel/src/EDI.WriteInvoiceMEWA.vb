' Writes one invoice as an EANCOM INVOIC D.96A message to the shared `stream`: an interchange
' header, document and party segments, one line group per item, then the totals and tax summary.
' Party GLNs come from GetGLN, addresses from GetAdress or GetAdressFromLieferschein, and lookups
' from `lc` queries. The choice in frmTransferEDIExport.cmbLSNrAus and the profile flags decide
' which reference and address segments appear. Each segment from UNH up to just before UNT adds
' one to `counter`, which UNT then reports. On a missing mandatory party or EAN the function
' returns False and leaves the segments already written in the stream.
Partial Public Class EDI

#Region "Invoice Export"

    Private Function WriteInvoiceMEWA(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        Dim USTNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' The fourth argument passes an earlier result: RNE for the goods recipient and WE for the
        ' final recipient.
        Dim RNE = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim WE = GetGLN(order, RG, GLNTyp.Warenempf, RNE)
        Dim EigeneGLN = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim WEEnd = GetGLN(order, RG, GLNTyp.Warenendempf, WE)
        Dim kd = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EAN As String
        Dim counter As Integer = 0
        If Not String.IsNullOrEmpty(EigeneGLN) Then
            ' In VB `+` binds tighter than `&`, so the interchange reference is SheetNr plus one,
            ' e.g. 4711 gives 4712, matching UNZ at the end. Without an own GLN this header is
            ' skipped and only logged; the run then returns False at the supplier NAD below.
            stream.write("UNB+UNOC:3+" & EigeneGLN & ":14+" & RNE & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM'")
        Else : RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' UNH is the first segment counted, so `counter` becomes 1 here.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        counter += 1
        'Auftragsnummer 1.
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        counter += 1
        'Belegdatum
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        counter += 1
        'Lieferdatum
        Dim deldate As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & deldate.ToString("yyyyMMdd") & ":102'")
        counter += 1
        'AgbText über warenVT abändern           Text in der Rechnung
        stream.write("FTX+AAI+1++Die Ware bleibt bis zur vollständigen Zahlung des Kaufpreises unser:Eigentum.Ergänzend gelten unsere allgemeinen Geschäfts- und:Zahlungsbedingungen in der jeweilsgültigen Fassung. Diese können: Sie auf unserer angegebenen Homepage einsehen+DE'")
        counter += 1
        'Skonto Text
        stream.write("FTX+AAB+1++" & TrimTextlength(order("Konditionen_Skonto_Text_Rechng"), 70, 5, "Konditionen Skonto Text Rechnung") & "'")
        counter += 1

        'BestellnummerNummer
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            ' The order number is sent twice, as VN and as ON, each followed by a DTM+171 with the
            ' capture date.
            stream.write("RFF+VN:" & order("BestellNr") & "'") : counter += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") : counter += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'") : counter += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") : counter += 1
        End If

        'Bei der Referenznummer wird die LS Nummer übermittelt
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Index 0 takes the delivery note number from FK_Auftrag, where AuftragsKennung = 2
            ' and SheetNr equals Verweis_weiter_aus_nr. Single quotes are doubled so the value
            ' stays one SQL literal. If there is no such row, the export returns False.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                counter += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                counter += 1
            Else : RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error) : Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            ' Any index other than 0 and 7 reads a free field named after the index, e.g. index 3
            ' reads szuserdefined3. An empty field is only logged, and the export goes on without
            ' a DQ reference. Index 7 writes no reference.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                counter += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                counter += 1
            Else : RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If

        If RNE.Length > 0 Then
            ' Buyer and invoicee (BY and IV) both use the invoice recipient GLN.
            stream.write("NAD+BY+" & RNE & "::9" & GetAdress(RNE, "FK_Kunde", False) & "'") : counter += 1
        Else : RaiseEvent Message("Käufer GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error) : Return False
        End If

        If RNE.Length > 0 Then
            stream.write("NAD+IV+" & RNE & "::9" & GetAdress(RNE, "FK_Kunde", False) & "'") : counter += 1
        Else : RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error) : Return False
        End If

        ' When the profile code contains "1055" or there is no goods-recipient GLN, the delivery
        ' address is taken from the linked delivery note with qualifier ZZZ. If that note is also
        ' missing, the export fails.
        If WE.Length > 0 And Not selectedProfile.SpecialCode.Contains("1055") Then
            stream.write("NAD+DP+" & WE & "::9" & GetAdress(WE, "FK_Kunde", False) & "'") : counter += 1
        ElseIf lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
            RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", frmTransferImport.LogIcons.Info)
            stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) & "'") : counter += 1
            RaiseEvent Message("Lieferadresse exportiert", "", frmTransferImport.LogIcons.Success)
        Else : RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error) : Return False
        End If

        If Not String.IsNullOrEmpty(EigeneGLN) Then
            stream.write("NAD+SU+" & EigeneGLN & "::9" & GetAdress(EigeneGLN, "FK_Kunde", False) & "'") : counter += 1
        Else : RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error) : Return False
        End If
        'Banverbindung gefordert für Rechnungsstellung
        stream.write("FII+HB+DE00000000000000000000:Musterfirma GMBH+XXXXXXXXXXX:25:5::::Musterbank+DE'") : counter += 1

        If Not String.IsNullOrEmpty(EUID) Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'") : counter += 1
        Else : RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The tax number is only checked and logged; it is written to no segment.
        If String.IsNullOrEmpty(USTNr) Then _
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)

        ' The header tax rate is taken from the first item row, so `orderitems` must hold at least
        ' one row. ToString uses the current culture, so the decimal comma is swapped for a point,
        ' e.g. "19,00" becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "'") : counter += 1
        'Währungskenner, wird nur einmal verwendet (*geklärt*)
        stream.write("CUX+2:EUR:4'") : counter += 1

        stream.write("PAT+3'") : counter += 1

        If Not selectedProfile.SpecialCode.Contains("1003") Then
            ' The due date is the capture date plus Konditionen_Ziel_Tage days. It is left out
            ' when the profile code contains "1003".
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'") : counter += 1
        End If

        Dim i As Integer = 1

        ' `i` numbers the positions 1, 2, 3 and so on; it is used unless the profile takes the
        ' position number from szPosNr.
        For Each row As DataRow In orderitems.Rows
            'Artikelnummer wird zu EAN
            Select Case rw.Read("EAN", 0, "")
                ' The first value of the EAN setting picks the source: the article's main barcode,
                ' or a user-defined article column whose suffix is the second setting value.
                ' Otherwise the article number with hyphens removed is used, e.g. "12-345" becomes
                ' "12345".
                Case EANTyp.Artikel
                    EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    EAN = Replace(row("ArtikelNr").ToString.Trim, "-", "")
            End Select

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & row("szPosNr") & "++" & EAN & ":EN'")
            Else
                stream.write("LIN+" & i & "++" & EAN & ":EN'")
            End If
            counter += 1
            ' This check runs after LIN is written, so an empty EAN leaves "LIN+n++:EN'" in the
            ' stream before the function returns False.
            If String.IsNullOrEmpty(EAN) Then RaiseEvent Message("EAN Code wurde nicht angegeben, " & row("ArtikelNr"), "", frmTransferImport.LogIcons.Error) : Return False
            stream.write("PIA+1+" & row("ArtikelNr").ToString.Replace("-", "") & ":SA'") : counter += 1
            ' No increment follows here. `counter` is handed to the helper, so UNT is right only
            ' if that helper counts every IMD line it writes.
            stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", counter))
            stream.write("QTY+47:" & row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'") : counter += 1
            stream.write("MOA+203:" & row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'") : counter += 1
            ' The unit price is the discounted line net divided by the quantity, e.g. 45 / 10
            ' gives 4.5.
            stream.write("PRI+AAA:" & (Math.Round(row("Summen_netto_nach_Aufrab") / row("Artikel_Menge"), 2)).ToString.Replace(",", ".") & ":::1:PCE'") : counter += 1
            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                stream.write("RFF+ON:" & order("BestellNr") & ":" & row("szPosNr") & "'") : counter += 1
            End If

            'Bei der Referenznummer wird die LS Nummer übermittelt
            If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
                ' Per item, the delivery note number is repeated as an AAU reference. A missing
                ' note is only logged here, unlike in the header.
                If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                    stream.write("RFF+AAU:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                    counter += 1
                Else : RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                End If
            ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
                If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                    stream.write("RFF+AAU:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                    counter += 1
                Else : RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
                End If
            End If

            stream.write("TAX+7+VAT+++:::" & row("Summen_ust_proz").ToString.Replace(",", ".") & "'") : counter += 1

            ' An allowance group is written when the discounted net differs from the plain net, or
            ' when the discount percent plus the discount amount is not zero. `Or` evaluates both
            ' sides.
            If row("Summen_netto_nach_Aufrab") <> row("Summen_netto") Or (row("Summen_rabatt_proz") + row("Summen_rabatt")) <> 0 Then
                stream.write("ALC+A+1++1+DI'") : counter += 1
                ' Example: quantity 10, list price 5, discounted net 45. The percent is (1 −
                ' 45/50) × 100 = 10. MOA+8 then gives the allowance 50 − 45 = 5, and MOA+25 gives
                ' the base 50.
                stream.write("PCD+3:" & Math.Round((1 - (row("Summen_netto_nach_Aufrab") / (row("Artikel_Menge") * row("dftArtikelpreisNetto")))) * 100, 2).ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+8:" & Math.Round(row("dftArtikelpreisNetto") * row("Artikel_Menge") - row("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+25:" & Math.Round(row("dftArtikelpreisNetto") * row("Artikel_Menge"), 2).ToString.Replace(",", ".") & "'") : counter += 1
            End If
            i += 1
        Next
        ' UNS+S closes the detail section; only summary segments follow.
        stream.write("UNS+S'") : counter += 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'") : counter += 1
        ' The taxable amount and the net line total (79 and 125) are both the main net minus the
        ' order-level discount Konditionen_Rabatt.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'") : counter += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'") : counter += 1
        stream.write("MOA+131:0'") : counter += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'") : counter += 1
        If possum IsNot Nothing Then
            ' Each VAT-rate row writes six segments: TAX with net and tax amount, then TAX again
            ' with the taxable base and a zero allowance.
            For Each possumrow As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & possumrow("UstSatz").ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+79:" & possumrow("Summe_netto").ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+124:" & possumrow("UstSumme").ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("TAX+7+VAT+++:::" & possumrow("UstSatz").ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+125:" & possumrow("Summe_netto").ToString.Replace(",", ".") & "'") : counter += 1
                stream.write("MOA+131:0'") : counter += 1
            Next
        End If

        ' UNT reports `counter` + 1, because EDIFACT counts UNH through UNT inclusive and UNT
        ' itself is the extra one.
        stream.write("UNT+" & counter + 1 & "+" & order("SheetNr") & "'")

        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True
    End Function

#End Region

End Class
