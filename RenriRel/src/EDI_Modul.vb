' Writes one customer invoice as an EANCOM INVOIC D:96A interchange to the class's shared stream.
' It takes the order header row, its item rows and an optional per-rate VAT table, and looks up
' company tax data and article barcodes through lc. Export settings come from rw, the export form
' and selectedProfile. Segments go out in a fixed order: interchange and message header, dates and
' references, parties, tax and payment terms, one group per item, then the summary and trailers. A
' missing own or buyer GLN or an empty item GTIN ends the run with False; other gaps only raise
' Message and leave out that segment.
Imports RenriRel.Main
Imports System.IO

Partial Public Class EDI

    '----------------------------------------------------------------------
#Region "Order Export"
    '#######################################
    '#######################################
    '########## Orders Export ##############
    '#######################################
    '#######################################

    Private Function WriteGSMarkant(ByVal order As DataRow,
                                    ByVal orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean
        ' Tax number of the finance office whose type is 'Umsatzsteuer', with spaces stripped; it
        ' is written as RFF+FC further down.
        Dim szSteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim szEuID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' Each GLN is resolved by its role from the order and RG rows.
        Dim szGLNWarenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim szGLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim szGLNReChnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim szGLNWarenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, szGLNWarenempf)
        Dim szGLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim gtin As String
        ' Counts every segment from UNH on, but not UNB; UNT adds one more for itself.
        Dim SegmentCount As Integer = 0
        Dim rechDate As Date

        '1.Header
        '2.Delivery
        '3.Invoice
        '4.TaxSummary
        If Not String.IsNullOrEmpty(szGLNEigene) And szGLNEigene.Length = 13 Then
            ' The interchange reference is SheetNr + 1 and must match the one in UNZ. For example,
            ' SheetNr 41 gives 42 here and 41 as the message reference in UNH and UNT. Without an
            ' own GLN of exactly 13 characters there is no UNB, and the invoice stops.
            stream.write("UNB+UNOC:3+" & szGLNEigene & ":14+" & "4304449000000" & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "+++++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' The message reference is SheetNr, and UNT repeats it at the end.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        SegmentCount += 1
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        SegmentCount += 1
        ' DTM+137 is the current date and DTM+35 is the delivery date; qualifier 102 marks the
        ' yyyyMMdd format.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        SegmentCount += 1
        rechDate = order("tsLieferTermin")
        stream.write("DTM+35:" & rechDate.ToString("yyyyMMdd") & ":102'")
        SegmentCount += 1
        ' The order references and their dates are written only when a customer order number
        ' exists; both dates use Datum_erfassung.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("AuftragsNr") & "'")
            SegmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            SegmentCount += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            SegmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            SegmentCount += 1
        End If

        ' Write Freifeld | Lieferschein
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then 'Auslieferungen
            ' Selection 0 finds the delivery order (AuftragsKennung 3) whose SheetNr equals
            ' Verweis_weiter_aus_nr. Single quotes are doubled so the value stays inside the SQL
            ' literal. If none is found, only an error is logged and the invoice goes on.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                SegmentCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                SegmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            ' Selections 1 to 6 read the order column szuserdefined1 to szuserdefined6, so
            ' selection 2 reads szuserdefined2. A selection of 7 or more writes no delivery note
            ' reference.
            If frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then  'Freifelder
                If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                    stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                    SegmentCount += 1
                    ' Profiles whose SpecialCode contains "1023" date the delivery note by the
                    ' delivery date rather than by the capture date.
                    If selectedProfile.SpecialCode.Contains("1023") Then
                        stream.write("DTM+171:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                    Else
                        stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                    End If
                    SegmentCount += 1
                Else
                    RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                End If
            End If

        End If

        ' Write Eigene GLN
        If Not String.IsNullOrEmpty(szGLNEigene) Then
            ' The address text from GetAdress is appended directly after the GLN and its code-list
            ' qualifier 9.
            stream.write("NAD+SU+" & szGLNEigene & "::9" & GetAdress(szGLNEigene, "FK_Kunde", False) & "'")
            SegmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' Write Umsatzsteuer-Nr.
        If Not String.IsNullOrEmpty(szEuID) Then
            stream.write("RFF+VA:" & szEuID.Replace(" ", "") & "'")
            SegmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' Write Steuernummer
        If Not String.IsNullOrEmpty(szSteuerNr) Then
            stream.write("RFF+FC:" & szSteuerNr & "'")
            SegmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' An empty buyer GLN has length 0 and fails this check, so the invoice aborts.
        If szGLNReChnungsempf.Length = 13 Then
            stream.write("NAD+BY+" & szGLNReChnungsempf & "::9" & GetAdress(szGLNReChnungsempf, "FK_Kunde", False) & "'")
            SegmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' A missing delivery party is logged but does not stop the invoice.
        If Not String.IsNullOrEmpty(szGLNWarenempf) Then
            stream.write("NAD+DP+" & szGLNWarenempf & "::9" & GetAdress(szGLNWarenempf, "FK_Kunde", False) & "'")
            SegmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        '# Steuer
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & ".00'")
        SegmentCount += 1
        stream.write("CUX+2:EUR:4'")
        SegmentCount += 1
        stream.write("PAT+3'")
        SegmentCount += 1
        ' Unless SpecialCode contains "1003", the due date is the capture date plus
        ' Konditionen_Ziel_Tage; with 30 term days it is 30 days after capture.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+12:" & CDate(order("Datum_erfassung")).AddDays(CDbl(order("Konditionen_Ziel_Tage"))).ToString("yyyyMMdd") & ":102'")
            SegmentCount += 1
        End If

        Dim pos As Integer = 1

        Dim Eancode As String
        For Each pos_row As DataRow In orderitems.Rows

            ' The EAN setting picks the GTIN source. "0" reads the main barcode, and "1" to "6"
            ' read the szUserdefined column numbered by the setting's second entry. Any other
            ' value uses the article number without hyphens, so "12-345" becomes "12345".
            Eancode = rw.Read("EAN", 0, "")

            If Eancode = "0" Then ' Hauptbarcode
                gtin = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & pos_row("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf Eancode = "1" OrElse Eancode = "2" OrElse Eancode = "3" OrElse Eancode = "4" OrElse Eancode = "5" OrElse Eancode = "6" Then 'Userdefined
                gtin = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & pos_row("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                gtin = Replace(pos_row("ArtikelNr").ToString.Trim, "-", "")
            End If

            ' The position number is either szPosNr from the item row or a running counter that
            ' starts at 1.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & pos_row("szPosNr") & "++" & gtin & ":EN'")
            Else
                stream.write("LIN+" & pos & "++" & gtin & ":EN'")
            End If
            SegmentCount += 1

            ' The LIN segment is already written by the time an empty GTIN is detected.
            If String.IsNullOrEmpty(gtin) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & pos_row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & pos_row("ArtikelNr") & ":SA::91'")
            SegmentCount += 1

            ' SegmentCount is handed to MultiLineTrimText, and this line does not increment it
            ' itself.
            stream.write(MultiLineTrimText("IMD+A++:::", pos_row("Artikel_Bezeichnung"), "'", SegmentCount))
            stream.write("IMD+C++IN::9'")
            SegmentCount += 1
            stream.write("IMD+C++CU::9'")
            SegmentCount += 1

            ' Decimal commas are changed to dots for the EDI format, for example "2,5" becomes
            ' "2.5".
            stream.write("QTY+47:" & pos_row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            SegmentCount += 1

            stream.write("MOA+203:" & pos_row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            SegmentCount += 1
            ' The unit price is the net line total divided by the quantity, rounded to two places;
            ' 100 for 3 pieces gives 33.33.
            stream.write("PRI+AAB:" & Math.Round((pos_row("Summen_netto_nach_Aufrab") / pos_row("Artikel_Menge")), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            SegmentCount += 1
            ' Discount percentage, allowance and charge amounts are always sent as zero.
            stream.write("PCD+3:0'")
            SegmentCount += 1
            stream.write("MOA+8:0'")
            SegmentCount += 1
            stream.write("MOA+25:" & pos_row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            SegmentCount += 1
            stream.write("MOA+131:0'")
            SegmentCount += 1
            stream.write("TAX+7+VAT+++:::" & pos_row("Summen_ust_proz") & ".00'")
            SegmentCount += 1

            pos += 1
        Next

        '4.TaxSummary
        stream.write("UNS+S'")
        SegmentCount += 1
        ' Gesamtbetrag
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        SegmentCount += 1
        ' Both MOA+79 and MOA+125 are net: gross minus VAT, so 119.00 minus 19.00 gives 100.00.
        stream.write("MOA+79:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        SegmentCount += 1
        ' Netto
        stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        SegmentCount += 1
        stream.write("MOA+131:0'")
        SegmentCount += 1
        ' Ust Gesamt
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        SegmentCount += 1

        ' For each VAT rate in possum, two TAX groups are written, with MOA+79 and MOA+124 in the
        ' first and MOA+125 and MOA+131 in the second.
        If possum IsNot Nothing Then
            For Each possumrow As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & possumrow("UstSatz").ToString.Replace(",", ".") & "'")
                SegmentCount += 1
                stream.write("MOA+79:" & possumrow("Summe_netto").ToString.Replace(",", ".") & "'")
                SegmentCount += 1
                stream.write("MOA+124:" & possumrow("UstSumme").ToString.Replace(",", ".") & "'")
                SegmentCount += 1
                stream.write("TAX+7+VAT+++:::" & possumrow("UstSatz").ToString.Replace(",", ".") & "'")
                SegmentCount += 1
                stream.write("MOA+125:" & possumrow("Summe_netto").ToString.Replace(",", ".") & "'")
                SegmentCount += 1
                stream.write("MOA+131:0'")
                SegmentCount += 1
            Next
        End If

        ' The + 1 counts UNT itself; with 40 counted segments, UNT carries 41.
        stream.write("UNT+" & SegmentCount + 1 & "+" & order("SheetNr") & "'")
        ' UNZ reports one message in this interchange.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")


        Return True


    End Function
#End Region


End Class
