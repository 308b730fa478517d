' Writes one EANCOM INVOIC message (D96A, EAN008) for a single order to the shared stream. The
' segments come in order: the interchange and message headers, then references and dates, then the
' party addresses, then tax, currency and payment terms. After that come one line-item group per
' row of orderitems and a summary with totals and optional per-rate tax rows from possum. GLNs
' come from GetGLN, address suffixes from GetAdress, and company tax data from queries through lc.
' Missing mandatory data aborts with False after a Message event, while missing optional data only
' raises the event.
Imports RenriRel.Main
Imports System.IO
Imports Sap.Data.SQLAnywhere

Partial Public Class EDI

    ''' <summary>
    ''' Returns True once UNT and UNZ are written. It returns False early when the invoice receiver,
    ''' goods receiver, own GLN, Strecke/Lager code or an EAN is missing, and segments already
    ''' written stay in the stream.
    ''' </summary>
    Private Function WriteInvoiceEdeka_alt(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow, possum As DataTable) As Boolean

        Dim segmentCount As Integer

        ' Reads the tax number of the finance office whose type is named 'Umsatzsteuer', with
        ' spaces removed; it is later written as RFF+FC.
        Dim SteuerNummer As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' Reads the EU VAT id of company record 1; it is later written as RFF+VA.
        Dim UST_ID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLN_WarenEmp As String = GetGLN(order, RG, GLNTyp.Warenempf)
        Dim GLN_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene)
        Dim GLN_Rechnung As String = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        Dim GLN_Endempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_WarenEmp)
        Dim GLN_Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer)

        Dim EAN_Code As String
        segmentCount = 0

        ' The UNB sender is the own GLN and the recipient is the invoice receiver GLN, both with
        ' qualifier 14. The interchange reference is SheetNr + 1, which UNZ repeats at the end.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnung & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" &
                         order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' UNH uses SheetNr as the message reference, which UNT repeats. Counting starts here, so
        ' UNB and UNZ are not part of segmentCount.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        segmentCount += 1
        ' Code 380 marks a commercial invoice and function 9 an original; the document number is
        ' the AuftragsNr.
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentCount += 1
        ' DTM 137 is the document date, always today; format 102 means yyyyMMdd.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        ' The delivery date is written as DTM 35.
        Dim LiefDatum As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & LiefDatum.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        ' The order number is written twice, as reference VN and as ON, and each is followed by
        ' DTM 171 carrying the capture date.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            segmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
        End If

        '1. Lieferscheinnummer nutzen
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' For option 0, the delivery note is the FK_Auftrag record with AuftragsKennung 3
            ' whose SheetNr equals the order's Verweis_weiter_aus_nr. Its AuftragsNr becomes
            ' RFF+DQ and its capture date becomes DTM 171, with single quotes doubled for the SQL
            ' literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
            '2-7. Lieferscheinnummer nutzen
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            ' Options 1 to 6 read the delivery note number from the matching free field; for
            ' example, index 3 reads szuserdefined3. An index of 7 or more writes no DQ reference.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentCount += 1
                ' With special code 1023, the delivery note date is the delivery date instead of
                ' the capture date.
                If selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                Else
                    stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                End If
                segmentCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If


        ' Each NAD party needs a 13-character GLN; code list 9 marks it as a GLN, and GetAdress
        ' appends the address elements.
        If GLN_Rechnung.Length = 13 Then
            stream.write("NAD+IV+" & GLN_Rechnung & "::9" & GetAdress(GLN_Rechnung, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If GLN_WarenEmp.Length = 13 Then
            stream.write("NAD+DP+" & GLN_WarenEmp & "::9" & GetAdress(GLN_WarenEmp, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(UST_ID) Then
            stream.write("RFF+VA:" & UST_ID.Replace(" ", "") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'Strecke Lager Kennung

        Dim strecke_Lager As String = GetStreckeLager(GLN_WarenEmp)

        ' Besides 10 (Lager) and 20 (Strecke), any value from GetStreckeLager aborts the invoice.
        If Not String.IsNullOrEmpty(strecke_Lager) AndAlso strecke_Lager = "10" Or strecke_Lager = "20" Then
            stream.write("RFF+AP:" & strecke_Lager & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("GLN " & GLN_WarenEmp & " Warenempfänger fehlt die Kennung Lager (10) oder Strecke (20)", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'Steuernummer Umsatzsteuer

        If Not String.IsNullOrEmpty(SteuerNummer) Then
            stream.write("RFF+FC:" & SteuerNummer & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If


        ' The header tax rate is taken from the first item row with ".00" appended, so 19 becomes
        ' 19.00. This needs orderitems to have at least one row.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & ".00'")
        segmentCount += 1
        ' CUX 2 with currency role 4 declares EUR as the invoicing currency.
        stream.write("CUX+2:EUR:4'")
        segmentCount += 1
        stream.write("PAT+3'")
        segmentCount += 1

        ' Unless special code 1003 is set, DTM 13 writes the due date as the capture date plus
        ' Konditionen_Ziel_Tage days.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
        End If

        Dim ZaehlerPosNr = 1


        For Each Row As DataRow In orderitems.Rows
            ' The EAN setting in rw picks the source. 0 reads the main barcode, and 1 to 6 read
            ' the szUserdefined field named by the second EAN setting. Any other value uses the
            ' trimmed article number without hyphens, so "12-345" becomes "12345".
            Dim EANCodeTyp As String = rw.Read("EAN", 0, "")

            If EANCodeTyp = CStr(0) Then
                EAN_Code = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Row.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf EANCodeTyp = CStr(1) Or EANCodeTyp = CStr(2) Or EANCodeTyp = CStr(3) Or EANCodeTyp = CStr(4) Or EANCodeTyp = CStr(5) Or EANCodeTyp = CStr(6) Then
                EAN_Code = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Row.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                EAN_Code = Replace(Row.Item("ArtikelNr").ToString.Trim, "-", "")
            End If

            ' The LIN position number is either szPosNr from the data or a running counter that
            ' starts at 1.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & Row("szPosNr") & "++" & EAN_Code & ":EN'")
            Else
                stream.write("LIN+" & ZaehlerPosNr & "++" & EAN_Code & ":EN'")
            End If

            segmentCount += 1

            If String.IsNullOrEmpty(EAN_Code) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & Row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & Row("ArtikelNr") & ":SA'")
            segmentCount += 1
            ' MultiLineTrimText builds the IMD description from Artikel_Bezeichnung and is handed
            ' segmentCount; unlike the other segments, it has no increment after it here.
            stream.write(MultiLineTrimText("IMD+A++:::", Row("Artikel_Bezeichnung"), "'", segmentCount))
            ' Commas are replaced by points so amounts and quantities use the EDIFACT decimal
            ' point.
            stream.write("QTY+47:" & Row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount += 1
            stream.write("MOA+203:" & Row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentCount += 1
            ' The unit price is the net after discount divided by quantity, rounded to two places;
            ' for example, 25 / 3 gives 8.33.
            stream.write("PRI+AAA:" & Math.Round(Row("Summen_netto_nach_Aufrab") / Row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1
            ' The allowance group is written when the net after discount differs from the net, or
            ' when discount percent plus discount amount is not zero. Percentage and allowance
            ' amount are sent as 0, and MOA 25 carries the net after discount.
            If Row("Summen_netto_nach_Aufrab") <> Row("Summen_netto") Or (Row("Summen_rabatt_proz") + Row("Summen_rabatt")) <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                segmentCount += 1
                stream.write("PCD+3:0'")
                segmentCount += 1
                stream.write("MOA+8:0'")
                segmentCount += 1
                stream.write("MOA+25:" & Row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
                segmentCount += 1
            End If

            ' Each line carries its own VAT rate, formatted like the header rate.
            stream.write("TAX+7+VAT+++:::" & Row("Summen_ust_proz") & ".00'")
            segmentCount += 1

            ZaehlerPosNr += 1
        Next

        stream.write("UNS+S'")
        segmentCount += 1
        ' Summary amounts: 77 is the gross total and 124 is the VAT total. Both 79 and 125 are the
        ' net, total minus VAT; for example, 119.00 minus 19.00 gives 100.00. 131 is sent as zero.
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1
        stream.write("MOA+79:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1
        stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1
        stream.write("MOA+131:0'")
        segmentCount += 1
        stream.write("MOA+124:" & (order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1



        ' possum is optional. Each row adds two TAX groups, the first with net and VAT amounts and
        ' the second with net and zero allowance, giving six segments per row.
        If possum IsNot Nothing Then

            For Each Row As DataRow In possum.Rows

                stream.write("TAX+7+VAT+++:::" & Row("UstSatz").ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+79:" & Row("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+124:" & Row("UstSumme").ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("TAX+7+VAT+++:::" & Row("UstSatz").ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+125:" & Row("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+131:0'")
                segmentCount += 1

            Next

        End If

        ' The UNT segment count is segmentCount + 1 so that UNT counts itself. Every segment
        ' from UNH onward must add to segmentCount, or the count goes wrong.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' UNZ declares one message and repeats the interchange reference SheetNr + 1 from UNB.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True

    End Function

End Class
