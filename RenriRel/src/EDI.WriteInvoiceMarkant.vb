' Builds one EANCOM INVOIC D96A invoice as EDIFACT segments and writes them to the shared stream,
' inside a UNB/UNZ interchange envelope. The invoice data comes from the order header row, the
' item table and an optional table of per-rate VAT sums. Company tax numbers, article barcodes and
' linked delivery-note data are looked up through Main.lc. The party GLNs come from GetGLN. A
' running segment counter, started at UNH and raised after each counted write, supplies the
' segment count in the UNT trailer.
Imports System.Data
Imports System.IO
Imports Microsoft.SqlServer.Server
Imports System.Web

Partial Public Class EDI

    ''' <summary>
    ''' Returns True only after UNZ is written. possum may be Nothing, in which case no per-rate tax
    ''' section is written. RG is used only when resolving GLNs.
    ''' </summary>
    Private Function WriteInvoiceMarkant(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Finds the tax number of the tax-office entry whose type is 'Umsatzsteuer' and removes
        ' its spaces in SQL. The EU VAT ID on the next line comes from the company row with ID 1.
        Dim steuerNr As String = Main.lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUUStIDNr As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WarenempfGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim EigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim RechnungsempfGN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The goods recipient GLN is passed as the last argument when resolving the final
        ' recipient.
        Dim WarenendempfGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenempfGLN)
        Dim KaüferGLN As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim Ean As String
        Dim linecounter As Integer = 0
        ' UNB is written only for a 13-character own GLN. Otherwise an error is logged and the
        ' invoice stops.
        If Not String.IsNullOrEmpty(EigeneGLN) And EigeneGLN.Length = 13 Then
            ' The interchange control reference is SheetNr + 1, and UNZ repeats the same value.
            ' The timestamp uses the yyMMdd:HHmm form.
            stream.write("UNB" + "+" + "UNOC" + ":" + "3" + "+" + EigeneGLN + ":" + "14" + "+" + "4304449000000" + ":" + "14" + "+" + Now.ToString("yyMMdd:HHmm") + "+" & (order("SheetNr") + 1) & "+" + "+" + "+" + "+" + "+" + "EANCOM" + "'")
        Else : RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error) : Return False
        End If
        ' The message reference is SheetNr, and UNT repeats it. Counting starts here, so UNB and
        ' UNZ are never counted.
        stream.write("UNH" + "+" & order("SheetNr") & "+" + "INVOIC" + ":" + "D" + ":" + "96A" + ":" + "UN" + ":" + "EAN008" + "'")
        linecounter += 1 '1
        stream.write("BGM" + "+" + "380" + "+" & order("AuftragsNr") & "+" + "9" + "'")
        linecounter += 1 '2
        stream.write("DTM" + "+" + "137" + ":" + Now.ToString("yyyyMMdd") + ":" + "102" + "'")
        linecounter += 1 '3
        Dim liefdate As Date = order("tsLieferTermin")
        ' The stored delivery date is used only for years after 2022. Otherwise the capture date
        ' of the linked record with AuftragsKennung 2 is used, and today's date if no such record
        ' exists. For example, a tsLieferTermin in 2022 falls through to the lookup.
        If liefdate.Year > 2022 Then
            stream.write("DTM" + "+" + "35" + ":" + liefdate.ToString("yyyyMMdd") + ":" + "102" + "'")
        ElseIf Main.lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
            stream.write("DTM" + "+" + "35" + ":" + CDate(Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") + ":" + "102" + "'")
        Else : stream.write("DTM" + "+" + "35" + ":" + Now.ToString("yyyyMMdd") + ":" + "102" + "'")
        End If
        linecounter += 1 '4
        ' Only when a BestellNr exists are two references added: VN with the AuftragsNr and ON
        ' with the BestellNr. Each is followed by a DTM 171 holding the capture date.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF" + "+" + "VN" + ":" & order("AuftragsNr") & "'")
            linecounter += 1 '5
            stream.write("DTM" + "+" + "171" + ":" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":" + "102" + "'")
            linecounter += 1 '6
            stream.write("RFF" + "+" + "ON" + ":" & order("BestellNr") & "'")
            linecounter += 1 '5a
            stream.write("DTM" + "+" + "171" + ":" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":" + "102" + "'")
            linecounter += 1 '6
        End If
        ' The combo index selects where the delivery-note number comes from. At 0 it is the
        ' AuftragsNr of the linked record with AuftragsKennung 2. From 1 to 6 it is the item
        ' header column "szuserdefined" plus the index, so 3 reads szuserdefined3. Higher indexes
        ' write no DQ reference.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If Main.lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF" + "+" + "DQ" + ":" & Main.lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                linecounter += 1 '5
                stream.write("DTM" + "+" + "171" + ":" + CDate(Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") + ":" + "102" + "'")
                linecounter += 1 '6
            Else : RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF" + "+" + "DQ" + ":" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                linecounter += 1 '5
                ' Profiles whose special code contains "1023" date the delivery note with the
                ' delivery date instead of the capture date.
                If Main.selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM" + "+" + "171" + ":" + CType(order("tsLieferTermin"), Date).ToString("yyyyMMdd") + ":" + "102" + "'")
                Else
                    stream.write("DTM" + "+" + "171" + ":" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":" + "102" + "'")
                End If
                linecounter += 1 '6
            Else : RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        ' Only an own GLN that is missing or not 13 characters, a buyer GLN that is not 13
        ' characters, or an item without EAN ends the export with False. Other missing master data
        ' is only logged. Segments written before that point stay in the stream.
        If Not String.IsNullOrEmpty(EigeneGLN) AndAlso EigeneGLN.Length = 13 Then
            ' The address text from GetAdress is appended straight after the GLN and its "::9"
            ' qualifier, inside the same NAD segment.
            stream.write("NAD" & "+" & "SU" & "+" & EigeneGLN & "::9" & GetAdress(EigeneGLN, "FK_Kunde", False) & "'")
            linecounter += 1 '7
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            WriteInvoiceMarkant = False
            Exit Function
        End If
        If Not String.IsNullOrEmpty(EUUStIDNr) Then
            stream.write("RFF" + "+" + "VA" + ":" + EUUStIDNr.Replace(" ", "") + "'")
            linecounter += 1 '8
        Else : RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)

        End If

        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF" + "+" + "FC" + ":" + steuerNr + "'")
            linecounter += 1 '9
        Else : RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If


        ' The invoice recipient is accepted only with exactly 13 characters. The goods recipient
        ' below only needs to be non-empty, and if it is missing that is only logged.
        If RechnungsempfGN.Length = 13 Then
            stream.write("NAD" + "+" + "BY" + "+" + RechnungsempfGN + "::9" + GetAdress(RechnungsempfGN, "FK_Kunde", False) + "'")
            linecounter += 1 '10
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            WriteInvoiceMarkant = False
            Exit Function
        End If
        If Not String.IsNullOrEmpty(WarenempfGLN) Then

            stream.write("NAD" + "+" + "DP" + "+" + WarenempfGLN + "::9" + GetAdress(WarenempfGLN, "FK_Kunde", False) + "'")
            linecounter += 1 '11
        Else : RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header tax rate is taken from the first item row, and ".00" is appended to it, so 19
        ' becomes "19.00".
        stream.write("TAX" + "+" + "7" + "+" + "VAT" + "+" + "+" + "+" + ":" + ":" + ":" & orderitems.Rows(0).Item("Summen_ust_proz") & ".00'")

        linecounter += 1 '12
        stream.write("CUX" + "+" + "2" + ":" + "EUR" + ":" + "4" + "'")
        linecounter += 1 '13
        stream.write("PAT" + "+" + "3" + "'")
        linecounter += 1 '14
        ' Profiles whose special code contains "1003" skip the due date. Otherwise it is the
        ' capture date plus Konditionen_Ziel_Tage, so a value of 30 gives a date 30 days after
        ' capture.
        If Not Main.selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM" + "+" + "12" + ":" + CType(order("Datum_erfassung"), Date).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") + ":" + "102" + "'")
            linecounter += 1 '15
        End If
        Dim posNr = 1
        For Each Items As DataRow In orderitems.Rows
            ' The barcode source depends on the "EAN" value from Main.rw.Read. "0" uses
            ' szHauptbarcode. "1" to "6" use the szUserdefined column named by a second read. Any
            ' other value uses the article number, trimmed and with hyphens removed, so "12-345"
            ' becomes "12345".
            Select Case Main.rw.Read("EAN", "0", "")
                Case "0"
                    Ean = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Items("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case "1", "2", "3", "4", "5", "6"
                    Ean = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", "1", "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Items("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    Ean = Replace(Items("ArtikelNr").ToString.Trim, "-", "")
            End Select


            ' The position number comes either from szPosNr in the item row or from the running
            ' posNr. posNr starts at 1 and rises once per item.
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN" + "+" & Items("szPosNr") & "++" & Ean & ":EN" + "'")
            Else
                stream.write("LIN" + "+" & posNr & "++" & Ean & ":EN" + "'") '2
            End If
            linecounter += 1 '16
            ' The LIN segment has already been written and counted before this check runs.
            If String.IsNullOrEmpty(Ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & Items("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                WriteInvoiceMarkant = False : Exit Function
            End If
            stream.write("PIA+1+" & Items("ArtikelNr") & ":" + "SA" + "::" + "91" + "'")
            linecounter += 1 '17
            ' The description segment is built by MultiLineTrimText, which receives linecounter.
            ' The two IMD segments that follow are counted here.
            stream.write(MultiLineTrimText("IMD" + "+" + "A" + "+" + "+" + ":" + ":" + ":", Items("Artikel_Bezeichnung"), "'", linecounter))
            stream.write("IMD" + "+" + "C" + "+" + "+" + "IN" + "'")
            linecounter += 1 '18a
            stream.write("IMD" + "+" + "C" + "+" + "+" + "CU" + "'")
            linecounter += 1 '18b
            ' Decimal commas are replaced by points because EDIFACT uses the point, so "2,5"
            ' becomes "2.5".
            stream.write("QTY" + "+" + "47" + ":" + Items("Artikel_Menge").ToString.Replace(",", ".") + ":" + "PCE" + "'")
            linecounter += 1 '19
            stream.write("MOA" + "+" + "203" + ":" + Items("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'")
            linecounter += 1 '20
            ' The unit price is the net line amount after discounts divided by the quantity,
            ' rounded to two places. For example, 10 / 3 gives 3.33.
            stream.write("PRI" + "+" + "AAB" + ":" + Math.Round(Items("Summen_netto_nach_Aufrab") / Items("Artikel_Menge"), 2).ToString.Replace(",", ".") + ":" + ":" + ":" + "1" + ":" + "PCE" + "'")
            linecounter += 1 '21
            posNr += 1
        Next
        stream.write("UNS" + "+" + "S" + "'")
        linecounter += 1 '22

        ' MOA 77 carries the gross total and MOA 124 the VAT total. MOA 79 and 125 both carry the
        ' net total, gross minus VAT, so 119 - 19 gives 100. MOA 131 is fixed at zero.
        stream.write("MOA" + "+" + "77" + ":" + order("Summen_gesamt").ToString.Replace(",", ".") + "'")
        linecounter += 1 '23
        stream.write("MOA" + "+" + "79" + ":" + (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") + "'")
        linecounter += 1 '24
        stream.write("MOA" + "+" + "125" + ":" + (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") + "'")
        linecounter += 1 '25
        stream.write("MOA" + "+" + "131" + ":" + "0" + "'")
        linecounter += 1 '26
        stream.write("MOA" + "+" + "124" + ":" + order("Summen_ust_gesamt").ToString.Replace(",", ".") + "'")
        linecounter += 1 '27
        If Not possum Is Nothing Then
            ' Each VAT rate row writes two TAX groups. The first carries MOA 79 and 124. The
            ' second carries MOA 125 and a zero MOA 131.
            For Each ust As DataRow In possum.Rows
                stream.write("TAX" + "+" + "7" + "+" + "VAT" + "+" + "+" + "+" + ":" + ":" + ":" + ust("UstSatz").ToString.Replace(",", ".") + "'")
                linecounter += 1 '28
                stream.write("MOA" + "+" + "79" + ":" + ust("Summe_netto").ToString.Replace(",", ".") + "'")
                linecounter += 1 '29
                stream.write("MOA" + "+" + "124" + ":" + ust("UstSumme").ToString.Replace(",", ".") + "'")
                linecounter += 1 '30
                stream.write("TAX" + "+" + "7" + "+" + "VAT" + "+" + "+" + "+" + ":" + ":" + ":" + ust("UstSatz").ToString.Replace(",", ".") + "'")
                linecounter += 1 '28
                stream.write("MOA" + "+" + "125" + ":" + ust("Summe_netto").ToString.Replace(",", ".") + "'")
                linecounter += 1 '29
                stream.write("MOA" + "+" + "131" + ":" + "0" + "'")
                linecounter += 1 '30
            Next
        End If

        ' The count adds 1 for UNT itself to the counted segments from UNH onward. For example,
        ' UNH alone counted gives linecounter 1, and UNT reports 2.
        stream.write("UNT" + "+" & (linecounter + 1) & "+" & order("SheetNr") & "'")

        ' The count of 1 matches the single message in this interchange. The reference repeats the
        ' UNB control reference.
        stream.write("UNZ" + "+" + "1" + "+" & (order("SheetNr") + 1) & "'")

        WriteInvoiceMarkant = True
    End Function



End Class
