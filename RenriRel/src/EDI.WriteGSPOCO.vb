' Writes one EANCOM INVOIC message (D.96A, EAN008) for an order to the shared stream, inside a
' UNB/UNZ interchange. Tax numbers come from the company tables and party GLNs from GetGLN; then
' the header dates and references, the NAD parties, tax, currency, one line group per item and the
' summary amounts follow. SegmnetCount counts every segment from UNH onward so that UNT can report
' the total. A missing document reference or party GLN logs an error and returns False partway
' through; otherwise it returns True after UNZ.
Partial Public Class EDI

    Private Function WriteGSPOCO(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        ' Tax number of the tax office whose type is named 'Umsatzsteuer', with spaces stripped.
        ' It only feeds RFF+FC, and an empty value is logged but not fatal.
        Dim SteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' EU VAT ID of the company with lID_Firma = 1. It feeds RFF+VA and is also optional.
        Dim UmsStNr As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLNFiliale As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' GLNFiliale has to be resolved first because it is passed to this lookup, where the other
        ' lookups pass an empty string.
        Dim GLNLieferung As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNFiliale)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim ItemBarcode As String
        ' Counts segments from UNH through the last summary MOA. UNT adds one for itself, and UNB
        ' and UNZ are never counted.
        Dim SegmnetCount As Integer = 0

        ' Here a missing or wrong-length own GLN only logs the error and skips UNB. Processing
        ' stops later, at the NAD+SU check.
        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            ' The interchange reference is SheetNr + 1 (sheet 500 gives 501), while UNH uses
            ' SheetNr itself. UNZ repeats the same SheetNr + 1.
            stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        SegmnetCount += 1
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        SegmnetCount += 1
        ' DTM+137 is the document date (today) and DTM+35 is the delivery date from
        ' tsLieferTermin. Both use format 102, CCYYMMDD.
        stream.write("DTM+137:" + Now.ToString("yyyyMMdd") + ":102'")
        SegmnetCount += 1
        Dim deliveryDate As Date = CDate(order("tsLieferTermin"))
        stream.write("DTM+35:" + deliveryDate.ToString("yyyyMMdd") + ":102'")
        SegmnetCount += 1

        ' The order reference and its date (the order's entry date) are written only when a
        ' BestellNr exists.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            SegmnetCount += 1
            stream.write("DTM+171:" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
            SegmnetCount += 1
        End If

        ' Index 0 means the reference is a previous invoice (AuftragsKennung = 3) found through
        ' Verweis_weiter_aus_nr, with that record's own entry date. Any other index reads a
        ' delivery-note number from field szuserdefined plus that index, e.g. index 2 reads
        ' szuserdefined2, with this order's entry date. If either source is empty, the function
        ' returns False.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes are doubled so the value stays inside the SQL string literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                SegmnetCount += 1
                stream.write("DTM+171:" + CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") + ":102'")
                SegmnetCount += 1
            Else
                RaiseEvent Message("keine Rechnung zur Rechnungskorrektur vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            If Not String.IsNullOrEmpty(order("szuserdefined" + frmTransferEDIExport.cmbLSNrAus.SelectedIndex.ToString)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" + frmTransferEDIExport.cmbLSNrAus.SelectedIndex.ToString) & "'")
                SegmnetCount += 1
                stream.write("DTM+171:" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
                SegmnetCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            stream.write("NAD+SU+" + GLNEigene + "::9" + GetAdress(GLNEigene, "FK_Kunde", False) + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' Both the buyer (BY) and the invoicee (IV) use the invoice-recipient GLN, so both depend
        ' on the same 13-character check.
        If GLNRechnungsempf.Length = 13 Then
            stream.write("NAD+BY+" + GLNRechnungsempf + "::9" + GetAdress(GLNRechnungsempf, "FK_Kunde", False) + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("Käufer GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If GLNRechnungsempf.Length = 13 Then
            stream.write("NAD+IV+" + GLNRechnungsempf + "::9" + GetAdress(GLNRechnungsempf, "FK_Kunde", False) + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' SN is the ultimate consignee and DP the delivery party. Each needs a 13-character GLN or
        ' the function returns False.
        If GLNLieferung.Length = 13 Then
            stream.write("NAD+SN+" + GLNLieferung + "::9" + GetAdress(GLNLieferung, "FK_Kunde", False) + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("abweichende Lieferort GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If GLNFiliale.Length = 13 Then
            stream.write("NAD+DP+" + GLNFiliale + "::9" + GetAdress(GLNFiliale, "FK_Kunde", False) + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("Filial GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' VAT ID and tax number are optional. If one is missing, the error is logged and its RFF
        ' is left out.
        If Not String.IsNullOrEmpty(UmsStNr) Then
            stream.write("RFF+VA:" + UmsStNr.Replace(" ", "") + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(SteuerNr) Then
            stream.write("RFF+FC:" + SteuerNr + "'")
            SegmnetCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header tax rate is taken from the first item row, so orderitems must hold at least
        ' one row.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "+S'")
        SegmnetCount += 1
        stream.write("CUX+2:EUR:4'")
        SegmnetCount += 1
        Dim LinCount As Integer = 1
        For Each item As DataRow In orderitems.Rows
            ' The profile setting picks the barcode source: the article's main barcode, the user
            ' field whose number is the setting's second value, or otherwise the trimmed article
            ' number without hyphens ("12-345 " becomes "12345").
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ItemBarcode = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ItemBarcode = lc.GetValue("SELECT szUserdefined" + rw.Read("EAN", 1, "") + " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ItemBarcode = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' The line number comes either from the item's szPosNr or from LinCount, which starts
            ' at 1 and rises by one per item.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & item("szPosNr") & "++" & ItemBarcode & ":EN'")
            Else
                stream.write("LIN+" + LinCount.ToString + "++" + ItemBarcode + ":EN'")
            End If
            SegmnetCount += 1
            ' An empty barcode is only logged as info, and the LIN has already been written with
            ' an empty code.
            If String.IsNullOrEmpty(ItemBarcode) AndAlso Not String.IsNullOrEmpty(item("ArtikelNr")) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & item("ArtikelNr"), "", frmTransferImport.LogIcons.Info)
            End If
            ' The buyer's article number (BP) is written only when the profile enables it and the
            ' configured user field is filled for this article.
            If selectedProfile.ItemNrFreifeldChk And Not String.IsNullOrEmpty(lc.GetValue("SELECT szuserdefined" + selectedProfile.ItemNrFreifeldIdx.ToString + " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                stream.write("PIA+1+" & lc.GetValue("SELECT szuserdefined" + selectedProfile.ItemNrFreifeldIdx.ToString + " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":BP'")
                SegmnetCount += 1
            End If
            stream.write("PIA+1+" & item("ArtikelNr") & ":SA'")
            SegmnetCount += 1
            ' No increment follows here, because SegmnetCount is passed to MultiLineTrimText
            ' together with the description.
            stream.write(MultiLineTrimText("IMD+A++:::", item("Artikel_Bezeichnung"), "'", SegmnetCount))
            ' Amounts are formatted with the current culture, so decimal commas are swapped for
            ' dots, e.g. 2,5 becomes 2.5.
            stream.write("QTY+47:" + item("Artikel_Menge").ToString.Replace(",", ".") + ":PCE'")
            SegmnetCount += 1
            stream.write("MOA+203:" + item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'")
            SegmnetCount += 1
            ' Unit price = net after discount / quantity, rounded to 2 places, e.g. 25 / 4 gives
            ' 6.25.
            stream.write("PRI+AAA:" + Math.Round(item("Summen_netto_nach_Aufrab") / item("Artikel_Menge"), 2).ToString.Replace(",", ".") + ":::1:PCE'")
            SegmnetCount += 1
            ' The allowance group is written when the discounted net differs from the net or any
            ' discount is set. With quantity 4, list price 10 and 36 after discount: PCD = (1 −
            ' 36/40) × 100 = 10, MOA+8 = 40 − 36 = 4, and MOA+25 = 40.
            If item("Summen_netto_nach_Aufrab") <> item("Summen_netto") Or item("Summen_rabatt_proz") + item("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                SegmnetCount += 1
                stream.write("PCD+3:" + Math.Round(((1 - item("Summen_netto_nach_Aufrab") / (item("Artikel_Menge") * item("dftArtikelpreisNetto"))) * 100), 2).ToString.Replace(",", ".") + "'")
                SegmnetCount += 1

                stream.write("MOA+8:" + Math.Round((item("dftArtikelpreisNetto") * item("Artikel_Menge") - item("Summen_netto_nach_Aufrab")), 2).ToString.Replace(",", ".") + "'")
                SegmnetCount += 1
                stream.write("MOA+25:" + Math.Round((item("dftArtikelpreisNetto") * item("Artikel_Menge")), 2).ToString.Replace(",", ".") + "'")
                SegmnetCount += 1
            End If
            ' The line tax rate gets ".00" appended (19 becomes "19.00"), while the header TAX
            ' writes the raw value.
            stream.write("TAX+7+VAT+++:::" & item("Summen_ust_proz") & ".00'")
            SegmnetCount += 1
            LinCount += 1
        Next

        ' UNS+S closes the detail section. MOA+125 and MOA+79 both hold the main net minus the
        ' conditions discount, and MOA+131 writes that discount negated, e.g. net 100 with
        ' discount 5 gives 95, 95 and -5.
        stream.write("UNS+S'")
        SegmnetCount += 1
        stream.write("MOA+125:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
        SegmnetCount += 1
        stream.write("MOA+79:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
        SegmnetCount += 1
        stream.write("MOA+77:" + order("Summen_gesamt").ToString.Replace(",", ".") + "'")
        SegmnetCount += 1
        stream.write("MOA+131:-" + order("Konditionen_Rabatt").ToString.Replace(",", ".") + "'")
        SegmnetCount += 1
        stream.write("MOA+124:" + order("Summen_ust_gesamt").ToString.Replace(",", ".") + "'")
        SegmnetCount += 1
        ' The count includes UNT itself, e.g. 30 counted segments give UNT+31. UNZ reports one
        ' message and repeats the UNB reference.
        stream.write("UNT+" + (SegmnetCount + 1).ToString + "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
