' Writes one EDIFACT INVOIC message (D:01B, EAN008) for a single order to the shared stream. It
' writes header segments with dates, references and party addresses, then one LIN group per row of
' orderitems, then the UNS summary amounts. It closes with UNT. segmentCount is kept by hand
' across all steps so that UNT carries the segment total. A False return means a required value
' was missing: the delivery note, the invoice-recipient GLN, both the goods-recipient GLN and the
' delivery note, a 13-character own GLN, or an item's article code. In that case a Message event
' says which one, and no UNT is written.
Partial Public Class EDI

    Private Function WriteListInvoiceVMI(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        Dim posindex As Integer
        Dim eanSource As String

        '<--Ab hier nur VMI Exporte

        Dim Steuernummer As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim USTID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' Both GetGLN calls after this one pass a fallback as the last argument: recipientGLN gets
        ' invoiceGLN and deliveryGLN gets recipientGLN.
        Dim invoiceGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim recipientGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, invoiceGLN)
        Dim ownGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim deliveryGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, recipientGLN)
        Dim buyerGLN As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim ArtNr As String

        Dim segmentCount As Integer = 0

        ' The message reference is SheetNr, and UNT at the end repeats the same value.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN008'")
        ' segmentCount must grow by one after each segment written, or the count in UNT will be wrong.
        segmentCount += 1
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentCount += 1
        stream.write("DTM+137:" & Date.Now.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1
        Dim deliverydate As Date = CDate(order("tsLieferTermin"))
        stream.write("DTM+35:" & deliverydate.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1
        stream.write("FTX+AAK+1+ST1+Es ergeben sich Entgeltminderungen aufgrund von Rabatt- und Bonusvereinbarungen'")
        segmentCount += 1
        ' FTX+REG is added only when the address text built for the invoice GLN does not end in
        ' "+DE".
        If Not GetAdress(invoiceGLN, "FK_Kunde", False).EndsWith("+DE") Then
            stream.write("FTX+REG+1+IGL'")
            segmentCount += 1
        End If
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'") 'Bestellnummer
            segmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") ' Bestelldatum
            segmentCount += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'") 'Bestellnummer
            segmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") ' Bestelldatum
            segmentCount += 1
        End If
        ' The combo index picks where the delivery note number comes from. Index 0 looks up a
        ' linked order with AuftragsKennung = 2 and aborts if none is found. Index 7 writes no
        ' RFF+DQ at all. Any other index reads a column named from the index, so index 3 reads
        ' szuserdefined3.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Each quote in Verweis_weiter_aus_nr is doubled so the value stays inside the SQL
            ' string literal. The same is done in every query below that embeds an order value.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'") 'Lieferscheinnummer
                segmentCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'") ' Lieferdatum
                segmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'") 'Lieferscheinnummer --> im gewählten Freifeld hinterlegt
                segmentCount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentCount += 1
            Else
                ' An empty user-defined field is logged as Info only, and the export continues
                ' without a delivery note reference.
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If
        ' The invoice GLN is written twice, as buyer (BY) and invoicee (IV). The RFF+VA from
        ' Kontierung_EG_ID_Nr sits between them only when that column is not empty.
        If (invoiceGLN.Length > 0) Then
            stream.write("NAD+BY+" & invoiceGLN & "::9" & GetAdress(invoiceGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
            If Not String.IsNullOrEmpty(RG("Kontierung_EG_ID_Nr")) Then : Me.stream.write("RFF+VA:" & RG("Kontierung_EG_ID_Nr") & "'") : segmentCount += 1 : End If
            stream.write("NAD+IV+" & invoiceGLN & "::9" & GetAdress(invoiceGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' Without a goods-recipient GLN, the delivery party falls back to the address of the
        ' linked delivery note, qualified with ZZZ instead of a GLN. If that note does not exist,
        ' the export aborts.
        If (recipientGLN.Length > 0) Then
            stream.write("NAD+DP+" & recipientGLN & "::9" & GetAdress(recipientGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
                RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", frmTransferImport.LogIcons.Info)
                stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) & "'")
                segmentCount += 1
                RaiseEvent Message("Lieferadresse exportiert", "", frmTransferImport.LogIcons.Success)
            Else
                RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        ' The own GLN must be exactly 13 characters, or the export stops here.
        If Not String.IsNullOrEmpty(ownGLN) And ownGLN.Length = 13 Then
            stream.write("NAD+SU+" & ownGLN & "::9" & GetAdress(ownGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        stream.write("RFF+YC1:118950'")
        segmentCount += 1
        ' A missing company VAT ID is logged as an error, but unlike the GLN checks it does not
        ' abort the message.
        If (Not String.IsNullOrEmpty(USTID)) Then
            stream.write("RFF+VA:" & USTID.Replace(" ", "") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(Steuernummer) Then
        End If
        ' The header tax rate comes from the first item row, so orderitems needs at least one row.
        ' Its decimal comma becomes a dot, so 19,00 is written as 19.00.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
        segmentCount += 1
        stream.write("CUX+2:EUR:4'")
        segmentCount += 1
        stream.write("PAT+3'")
        segmentCount += 1
        ' The payment due date is the capture date plus Konditionen_Ziel_Tage, for example 30
        ' days. It is left out when the profile's SpecialCode contains "1003".
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
        End If
        ' posindex counts 1, 2, 3… for each row, even when the profile takes position numbers from
        ' szPosNr instead.
        posindex = 1
        For Each orderitem As DataRow In orderitems.Rows
            ' The EAN setting picks the article code: the main barcode, one of the user-defined
            ' article fields, or the article number without dashes, so 12-34 becomes 1234.
            eanSource = rw.Read("EAN", EDI.EANTyp.Artikel, "")
            If eanSource = CStr(EDI.EANTyp.Artikel) Then
                ArtNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = CStr(EDI.EANTyp.AS1) OrElse eanSource = CStr(EDI.EANTyp.AS2) OrElse eanSource = CStr(EDI.EANTyp.AS3) OrElse eanSource = CStr(EDI.EANTyp.AS4) OrElse eanSource = CStr(EDI.EANTyp.AS5) OrElse eanSource = CStr(EDI.EANTyp.AS6) Then
                ArtNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", EDI.EANTyp.AS1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                ArtNr = Replace(orderitem("ArtikelNr").ToString.Trim, "-", "")
            End If
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & orderitem("szPosNr") & "++" & ArtNr & ":SRV'")
            Else
                stream.write("LIN+" & posindex & "++" & ArtNr & ":SRV'") ' Positionsnummer MUSS durchlaufend sein!
            End If

            segmentCount += 1
            ' An empty article code aborts the whole message and names the article number in the
            ' log.
            If String.IsNullOrEmpty(ArtNr) Then : RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & orderitem("ArtikelNr"), "", frmTransferImport.LogIcons.Error) : Return False : End If
            stream.write("PIA+1+" & orderitem("ArtikelNr") & ":SA'")
            segmentCount += 1

            ' segmentCount is passed to MultiLineTrimText, and no increment follows here for the
            ' IMD segment.
            stream.write(MultiLineTrimText("IMD+A++:::", orderitem("Artikel_Bezeichnung"), "'", segmentCount))
            stream.write("QTY+47:" & orderitem("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount += 1
            stream.write("MOA+203:" & orderitem("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentCount += 1
            ' The unit price is the net amount after surcharge/discount divided by quantity,
            ' rounded to two places. For example, 27 / 3 gives 9.
            stream.write("PRI+AAA:" & Math.Round(orderitem("Summen_netto_nach_Aufrab") / orderitem("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1
            stream.write("TAX+7+VAT+++:::" & orderitem("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
            segmentCount += 1
            ' The discount group is written when the net after surcharge/discount differs from
            ' plain net, or when percent plus absolute discount is not zero. Both conditions are
            ' checked because Or does not short-circuit.
            If orderitem("Summen_netto_nach_Aufrab") <> orderitem("Summen_netto") Or orderitem("Summen_rabatt_proz") + orderitem("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                segmentCount += 1
                ' Example: a list price of 10, quantity 3 and net 27 give 1 − 27/30 = 0.1, so
                ' PCD+3:10. MOA+8 below is then 30 − 27 = 3, and MOA+25 is 30.
                stream.write("PCD+3:" & Math.Round((1 - orderitem("Summen_netto_nach_Aufrab") / (orderitem("Artikel_Menge") * orderitem("dftArtikelpreisNetto"))) * 100, 2).ToString.Replace(",", ".") & "'") 'Rabattprozentsatz
                segmentCount += 1
                stream.write("MOA+8:" & Math.Round((orderitem("dftArtikelpreisNetto") * orderitem("Artikel_Menge")) - orderitem("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+25:" & Math.Round((orderitem("dftArtikelpreisNetto") * orderitem("Artikel_Menge")), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1
            End If
            posindex += 1
        Next
        stream.write("UNS+S'")
        segmentCount += 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1
        ' MOA+79 and MOA+125 are both the main net sum minus the condition discount, for example
        ' 100 − 5 = 95.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'") 'Rechnungsbetrag netto incl Rabatt
        segmentCount += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1
        stream.write("MOA+131:0'")
        segmentCount += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1
        ' The + 1 counts the UNT segment itself, so 40 counted segments give UNT+41.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        Return True
    End Function

End Class
