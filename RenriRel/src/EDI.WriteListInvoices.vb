' Writes one EDIFACT INVOIC D.96A (EAN008) message for a single invoice to the shared stream,
' segment by segment: header and references, parties, tax and payment terms, one line group per
' order item, then totals and per-rate tax summaries. Party GLNs come from GetGLN, company tax
' data and article EANs come from lc queries, and optional segments depend on the form's
' delivery-note source selection and on selectedProfile.SpecialCode. Each segment written adds to
' lineCount, which feeds the UNT segment count. On missing required data the function raises a
' Message and returns False, and segments already written stay in the stream.
Imports System.IO
Imports RenriRel.frmTransferImport

Partial Public Class EDI

    Private Function WriteListInvoices(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean

        ' Reads the tax number of the finance office whose type is 'Umsatzsteuer', with spaces
        ' removed; if it is empty, only an error message is raised further down and the export
        ' continues.
        Dim mwst As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' EU VAT id of firm 1; it is optional and is written as a second RFF+VA after the supplier
        ' party.
        Dim euid As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN_Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' GLN_Warenempf gets GLN_Rechnungsempf and GLN_Warenendempf gets GLN_Warenempf as their last
        ' argument, so these GetGLN calls must stay in this order.
        Dim GLN_Warenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, GLN_Rechnungsempf)
        ' Own GLN; further down it must be exactly 13 characters long, otherwise the export
        ' aborts.
        Dim su As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Warenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EANCode As String
        'write header

        ' +9 -> originalrechnung

        Dim lineCount As Integer = 0

        ' SheetNr is the message reference; the closing UNT repeats it, so both segments use the
        ' same value.
        stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        lineCount += 1
        stream.write("BGM+380+" & order.Item("AuftragsNr") & "+9'")
        lineCount += 1
        ' The document date (137) is the moment of export, not a stored order date; qualifier 102
        ' means the yyyyMMdd format.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        lineCount += 1
        Dim time As DateTime = order.Item("tsLieferTermin")
        stream.write("DTM+35:" & time.ToString("yyyyMMdd") & ":102'")
        lineCount += 1
        ' With an order number present, it is written twice, as VN and as ON reference, and each
        ' is followed by the capture date as DTM+171.
        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
            stream.write("RFF+VN:" & order.Item("BestellNr") & "'")
            lineCount += 1
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            lineCount += 1
            stream.write("RFF+ON:" & order.Item("BestellNr") & "'")
            lineCount += 1
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            lineCount += 1
        End If
        ' cmbLSNrAus picks the delivery-note reference: index 0 looks up the linked record with
        ' AuftragsKennung 2, index 7 writes no DQ reference, and any other index reads the free
        ' field of that number, e.g. index 3 reads szuserdefined3.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes in the reference are doubled so they stay inside the SQL string
            ' literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then

                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                lineCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                lineCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            ' A missing free-field value only raises an info message; the invoice is still
            ' written, without a DQ reference.
            If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                lineCount += 1
                stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                lineCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", LogIcons.Info)
            End If
        End If
        ' The invoice recipient GLN is required; "::9" marks it as a GLN, and the address segment
        ' text is appended after it.
        If GLN_Rechnungsempf.Length > 0 Then
            stream.write("NAD+IV+" & GLN_Rechnungsempf & "::9" & GetAdress(GLN_Rechnungsempf, "FK_Kunde", False) & "'")
            lineCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(order.Item("Kontierung_EG_ID_Nr")) Then
            stream.write("RFF+VA:" & order.Item("Kontierung_EG_ID_Nr") & "'")
            lineCount += 1
        End If
        ' The delivery party GLN is only used while the profile lacks special code 1055;
        ' otherwise, or when it is empty, the address of the linked delivery note is written with
        ' qualifier ZZZ, and without such a note the export aborts.
        If GLN_Warenempf.Length > 0 And selectedProfile.SpecialCode.Contains("1055") = False Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9" & GetAdress(GLN_Warenempf, "FK_Kunde", False) & "'")
            lineCount += 1
        ElseIf lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
            RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", LogIcons.Info)

            stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order.Item("Verweis_weiter_aus_nr")) & "'")
            lineCount += 1
            RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)

        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", LogIcons.Error)
            Return False
        End If
        ' A GLN of any other length, e.g. 12 digits, counts as missing and aborts the export.
        If Not String.IsNullOrEmpty(su) And su.Length = 13 Then
            stream.write("NAD+SU+" & su & "::9" & GetAdress(su, "FK_Kunde", False) & "'")
            lineCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(euid) Then
            stream.write("RFF+VA:" & euid.Replace(" ", "") & "'")
            lineCount += 1
        End If
        If Not String.IsNullOrEmpty(mwst) Then
            stream.write("RFF+FC:" & mwst & "'")
            lineCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If

        ' The header tax rate is taken from the first order item, so orderitems needs at least one
        ' row; the decimal comma is turned into a point, e.g. "19,00" becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        lineCount += 1

        stream.write("CUX+2:EUR:4'")
        lineCount += 1
        stream.write("PAT+3'")
        lineCount += 1
        ' Special code 1003 suppresses the due date; otherwise it is the capture date plus
        ' Konditionen_Ziel_Tage, e.g. 30 days.
        If selectedProfile.SpecialCode.Contains("1003") = False Then
            stream.write("DTM+13:" & CDate(order.Item("Datum_erfassung")).AddDays(CDbl(order.Item("Konditionen_Ziel_Tage"))).ToString("yyyyMMdd") & ":102'")
            lineCount += 1
        End If

        'write Items

        Dim lidx As Integer = 1
        For Each row As DataRow In orderitems.Rows
            ' The EAN source setting is read per item: "0" uses the main barcode, "1" to "6" use
            ' the user-defined column whose number is stored at index 1 of the same setting, and
            ' any other value uses the article number without hyphens, e.g. "12-345" becomes
            ' "12345".
            Dim eanSource As String = Main.rw.Read("EAN", 0, "")
            If eanSource = "0" Then
                EANCode = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" Or eanSource = "2" Or eanSource = "3" Or eanSource = "4" Or eanSource = "5" Or eanSource = "6" Then
                EANCode = lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                EANCode = Replace(row("ArtikelNr").ToString.Trim(), "-", "")
            End If
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & row("szPosNr") & "++" & EANCode & ":EN'")
            Else
                stream.write("LIN+" & lidx & "++" & EANCode & ":EN'")
            End If
            lineCount += 1
            ' The LIN segment is already in the stream when an empty EAN aborts the export here.
            If String.IsNullOrEmpty(EANCode) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & row("ArtikelNr"), "", LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & row("ArtikelNr") & ":SA'")
            lineCount += 1
            ' No increment follows this write; lineCount is handed to MultiLineTrimText, which has
            ' to account for the IMD segments it writes so that the UNT count still matches.
            stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", lineCount))
            stream.write("QTY+47:" & row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            lineCount += 1
            stream.write("MOA+203:" & row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            lineCount += 1
            ' The unit price is the discounted net divided by the quantity, rounded to two places,
            ' e.g. 100 / 3 gives 33.33.
            stream.write("PRI+AAA:" & Math.Round(row("Summen_netto_nach_Aufrab") / row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            lineCount += 1

            stream.write("TAX+7+VAT+++:::" & row("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            lineCount += 1
            ' A discount block is written when the discounted net differs from the plain net or
            ' when the discount percentage plus amount is non-zero; percentage and MOA+8 are fixed
            ' zeros, and MOA+25 carries the discounted net.
            If row("Summen_netto_nach_Aufrab") <> row("Summen_netto") Or row("Summen_rabatt_proz") + row("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                lineCount += 1
                stream.write("PCD+3:0'")
                lineCount += 1
                stream.write("MOA+8:0'")
                lineCount += 1
                stream.write("MOA+25:" & row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
                lineCount += 1
            End If
            lidx += 1
        Next

        ' UNS+S separates the item lines from the summary section.
        stream.write("UNS+S'")
        lineCount += 1
        ' 77 carries the gross total, 79 and 125 both carry the main net sum, 131 is fixed at
        ' zero, and 124 carries the total VAT.
        stream.write("MOA+77:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        lineCount += 1
        stream.write("MOA+79:" & order.Item("Summen_netto_haupt").ToString.Replace(",", ".") & "'")
        lineCount += 1
        stream.write("MOA+125:" & order.Item("Summen_netto_haupt").ToString.Replace(",", ".") & "'")
        lineCount += 1
        stream.write("MOA+131:0'")
        lineCount += 1
        stream.write("MOA+124:" & order.Item("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        lineCount += 1

        ' The per-rate summary is optional; for each VAT rate, a TAX segment precedes both the
        ' MOA+79/124 pair and the MOA+125 value.
        If Not possum Is Nothing Then
            For Each ust As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & ust.Item("UstSatz").ToString.Replace(",", ".") & "'")
                lineCount += 1
                stream.write("MOA+79:" & ust.Item("Summe_netto").ToString.Replace(",", ".") & "'")
                lineCount += 1
                stream.write("MOA+124:" & ust.Item("UstSumme").ToString.Replace(",", ".") & "'")
                lineCount += 1
                stream.write("TAX+7+VAT+++:::" & ust.Item("UstSatz").ToString.Replace(",", ".") & "'")
                lineCount += 1
                stream.write("MOA+125:" & ust.Item("Summe_netto").ToString.Replace(",", ".") & "'")
                lineCount += 1
            Next
        End If

        ' The count adds one for the UNT segment itself, e.g. 20 counted segments give UNT+21.
        stream.write("UNT+" & lineCount + 1 & "+" & order.Item("SheetNr") & "'")
        Return True

    End Function
End Class
