' Writes one EANCOM INVOIC D.96A invoice for an order to the shared stream: the interchange and
' message headers, dates and references, the parties, tax and currency, one group of segments per
' order item, and then the invoice totals and per-rate tax totals. The local counter i is raised
' after each segment from UNH onward, so that UNT can report the segment count. The method returns
' False as soon as required data is missing. Segments written before that point stay on the
' stream. The form's combo selection and the profile's SpecialCode values decide which optional
' segments are written.
Imports System.Xml.Serialization
Imports System.IO

Partial Public Class EDI

    Private Function WriteInvoiceMüller(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Used only to log a warning further down when it is empty; it is never written into any
        ' segment.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' The EU VAT ID of company 1, written later as RFF+VA with its spaces removed.
        Dim eigeneEourUStID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        ' The GLNs are resolved in this order so that each call can take an earlier result as its
        ' fourth argument, for example the invoice recipient's GLN for the goods recipient.
        Dim GLN_Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLN_War_Empf As String = GetGLN(order, RG, GLNTyp.Warenempf, GLN_Rechnungsempf)

        Dim GLN_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_War_Endempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_War_Empf)
        Dim GLN_Käufer_Lkd As String = GetGLN(order, RG, GLNTyp.Käufer, "")


        Dim EANCode As String
        ' Counts the segments of the message starting with UNH; UNB is not counted, and UNT adds
        ' one for itself.
        Dim i As Integer = 0

        ' Only a 13-character own GLN produces UNB. Otherwise a message is logged and writing goes
        ' on, and the repeated check before NAD+SU then ends the method with False.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' The interchange reference is SheetNr + 1, which is computed before the
            ' concatenation, so SheetNr 41 gives 42 here and again in UNZ, while UNH uses 41.
            stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        i += 1
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        i += 1

        stream.write("DTM+137:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
        i += 1
        ' The requested delivery date goes into DTM+35; the invoice date DTM+137 comes from the
        ' capture date.
        Dim tsReqDate As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & tsReqDate.ToString("yyyyMMdd") & ":102'")
        i += 1

        ' A non-empty order number is written twice, as VN and as ON reference, and each carries
        ' the capture date as DTM+171.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            i += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            i += 1

            stream.write("RFF+ON:" & order("BestellNr") & "'")
            i += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            i += 1
        End If

        ' The combo index chooses the delivery-note reference. Index 0 looks up the linked
        ' delivery note (AuftragsKennung 2) and uses its number and date, and without one the
        ' method aborts. Index 7 writes no DQ. Any other index reads the order column
        ' szuserdefined plus that index, such as szuserdefined3 for index 3, dated with the
        ' capture date; an empty field only logs info.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                i += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                i += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                i += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                i += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If

        ' The invoice recipient GLN is mandatory; the address returned by GetAdress is appended to
        ' its NAD.
        If GLN_Rechnungsempf.Length > 0 Then
            stream.write("NAD+IV+" & GLN_Rechnungsempf & "::9" & GetAdress(GLN_Rechnungsempf, "FK_Kunde", False) & "'")
            i += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' With SpecialCode 1055, or with no goods-recipient GLN, the delivery party is written
        ' from the linked delivery note's address with qualifier ZZZ and no GLN. If no such note
        ' exists, the invoice fails.
        If GLN_War_Empf.Length > 0 And Not selectedProfile.SpecialCode.Contains("1055") Then
            stream.write("NAD+DP+" & GLN_War_Empf & "::9" & GetAdress(GLN_War_Empf, "FK_Kunde", False) & "'")
            i += 1
        ElseIf lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
            RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", frmTransferImport.LogIcons.Info)
            stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) & "'")
            i += 1
            RaiseEvent Message("Lieferadresse exportiert", "", frmTransferImport.LogIcons.Success)
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
            i += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'EU Id Nummer
        If Not String.IsNullOrEmpty(eigeneEourUStID) Then
            stream.write("RFF+VA:" & eigeneEourUStID.Replace(" ", "") & "'")
            i += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' A missing tax number is only logged and does not stop the export.
        If String.IsNullOrEmpty(steuerNr) Then
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header TAX uses the VAT rate of the first item row, so orderitems must contain at
        ' least one row. Decimal commas become dots here and throughout, so 19,00 becomes 19.00.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        i += 1

        stream.write("CUX+2:EUR:4'")
        i += 1
        stream.write("PAT+3'")
        i += 1
        ' SpecialCode 1003 suppresses the due date. Otherwise it is the capture date plus
        ' Konditionen_Ziel_Tage, such as capture date plus 30 days.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            i += 1
        End If

        Dim posNr As Integer = 1
        For Each drItem As DataRow In orderitems.Rows

            ' The EAN source setting selects the code. Artikel takes the main barcode. AS1 to AS6
            ' take the article column szUserdefined plus the setting's second value. Anything else
            ' takes the article number without hyphens, so "40-123-45" becomes "4012345".
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    EANCode = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & drItem("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    EANCode = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drItem("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    EANCode = Replace(drItem("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' Positions either come from szPosNr in the data or from the running counter posNr,
            ' which starts at 1.
            If selectedProfile.ItemPosNrAusDatei = True Then
                stream.write("LIN+" & drItem("szPosNr") & "++" & EANCode & ":EN'")
            Else
                stream.write("LIN+" & posNr & "++" & EANCode & ":EN'")
            End If
            i += 1
            ' The check runs after LIN has been written, so the LIN with an empty code is already
            ' on the stream when False is returned.
            If String.IsNullOrEmpty(EANCode) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & drItem("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & drItem("ArtikelNr") & ":SA'")
            i += 1

            ' No i += 1 follows this segment; i is handed to MultiLineTrimText together with the
            ' description.
            stream.write(MultiLineTrimText("IMD+A++:::", drItem("Artikel_Bezeichnung"), "'", i))

            stream.write("QTY+47:" & drItem("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            i += 1
            stream.write("MOA+203:" & drItem("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            i += 1
            ' The unit price is the discounted net divided by the quantity, rounded to two places,
            ' so 25.50 for 3 pieces gives 8.5.
            stream.write("PRI+AAA:" & Math.Round(drItem("Summen_netto_nach_Aufrab") / drItem("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            i += 1
            stream.write("TAX+7+VAT+++:::" & drItem("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            i += 1

            ' The allowance group is written when the discounted net differs from the plain net,
            ' or when the percentage and absolute discounts do not sum to zero. For 4 pieces at 10
            ' with a net of 36, PCD gives (1 - 36/40)*100 = 10, MOA+8 gives 4 and MOA+25 gives 40.
            If drItem("Summen_netto_nach_Aufrab") <> drItem("Summen_netto") Or drItem("Summen_rabatt_proz") + drItem("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                i += 1
                stream.write("PCD+3:" & Math.Round((1 - drItem("Summen_netto_nach_Aufrab") / (drItem("Artikel_Menge") * drItem("dftArtikelpreisNetto"))) * 100, 2).ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+8:" & Math.Round((drItem("dftArtikelpreisNetto") * drItem("Artikel_Menge")) - drItem("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+25:" & Math.Round(drItem("dftArtikelpreisNetto") * drItem("Artikel_Menge"), 2).ToString.Replace(",", ".") & "'")
                i += 1
            End If
            posNr += 1
        Next

        ' UNS+S separates the item section from the summary. MOA+79 and MOA+125 both hold the main
        ' net sum minus the conditions discount, and MOA+131 is fixed at 0.
        stream.write("UNS+S'")
        i += 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        i += 1
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        i += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        i += 1
        stream.write("MOA+131:0'")
        i += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        i += 1

        ' Each row of the VAT summary produces two TAX groups at the same rate: one with net
        ' amount and tax amount (79/124), and one with taxable amount and a zero charge (125/131).
        If possum IsNot Nothing Then
            For Each drUstSummen As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & drUstSummen("UstSatz").ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+79:" & drUstSummen("Summe_netto").ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+124:" & drUstSummen("UstSumme").ToString.Replace(",", ".") & "'")
                i += 1

                stream.write("TAX+7+VAT+++:::" & drUstSummen("UstSatz").ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+125:" & drUstSummen("Summe_netto").ToString.Replace(",", ".") & "'")
                i += 1
                stream.write("MOA+131:0'")
                i += 1
            Next
        End If

        ' UNT reports i + 1 so that it counts itself, and it repeats the UNH reference. UNZ
        ' announces one message and repeats the UNB reference SheetNr + 1.
        stream.write("UNT+" & i + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
