' Writes one order as an EANCOM INVOIC (D.01B) EDIFACT interchange to the shared stream. The order
' of segments is interchange header, message header, references, parties, tax and currency, one
' group per item row, summary amounts, optional tax breakdown, then trailers. Each segment between
' UNH and UNT adds one to segmentcount, which feeds the UNT count. On a missing party GLN,
' delivery note or EAN it raises Message and returns False, leaving the segments already written
' in the stream. Lookups go through lc with SQL, the EAN source comes from rw, and the
' delivery-note mode comes from frmTransferEDIExport.
Imports System.Net.NetworkInformation

Partial Public Class EDI

    Private Function WriteInvoiceWelledorWS(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim Ust_EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        ' The fourth argument hands over an already resolved GLN. The goods recipient receives the
        ' invoice recipient's and the end recipient receives the goods recipient's, so these calls
        ' must stay in this order.
        Dim GLNrRechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLNrWarenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, GLNrRechnungsempf)
        Dim GLNrUnser As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNrEndEmpf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNrWarenempf)
        Dim GLNrKaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EAN As String
        Dim segmentcount As Integer = 0
        Dim GesamtMengeAlleArtikel As Double = 0

        If Not String.IsNullOrEmpty(GLNrUnser) And GLNrUnser.Length = 13 Then
            ' The interchange reference is SheetNr plus one and UNZ repeats it, while UNH uses
            ' SheetNr itself. For example, SheetNr 41 gives UNH 41 and UNB/UNZ 42. UNB and UNZ are
            ' not added to segmentcount.
            stream.write("UNB+UNOC:3+" & GLNrUnser & ":14+4335347000007:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOICWS+++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If


        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN010'")
        segmentcount += 1

        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentcount += 1
        ' Datum_erfassung serves as the invoice date. Format code 102 writes yyyyMMdd, so 5 March
        ' of a year becomes 0305 after the four-digit year.
        Dim Rechnungsdatum As Date = CDate(order("Datum_erfassung"))
        stream.write("DTM+137:" & Rechnungsdatum.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        Dim Lieferdatum As Date = CDate(order("tsLieferTermin"))
        stream.write("DTM+35:" & Lieferdatum.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        stream.write("FTX+AAK++ST2::246'")
        segmentcount += 1

        ' The order reference pair is written only when BestellNr has a value. The same pair is
        ' repeated inside every item group below.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentcount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentcount += 1
        End If

        ' Index 0 takes the delivery note number from the order of type AuftragsKennung 2 whose
        ' SheetNr equals Verweis_weiter_aus_nr, and aborts if none exists. Index 7 writes no DQ
        ' reference. Any other index reads the order column szuserdefined plus the index, so index
        ' 3 reads szuserdefined3.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentcount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentcount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            Else
                ' An empty free field is logged only as Info, and the export goes on without a
                ' delivery note reference.
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If


        stream.write("RFF+CT:DE4399902442299'")
        segmentcount += 1

        If GLNrRechnungsempf.Length > 0 Then
            stream.write("NAD+BY+" & GLNrRechnungsempf & "::9'")
            segmentcount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If GLNrWarenempf.Length > 0 Then
            stream.write("NAD+DP+" & GLNrWarenempf & "::9'")
            segmentcount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(GLNrUnser) And GLNrUnser.Length = 13 Then
            stream.write("NAD+SU+" & GLNrUnser & "::9'")
            segmentcount += 1
            stream.write("RFF+VA:DE272211897'")
            segmentcount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("CTA++:Anna Beispiel'")
        segmentcount += 1
        stream.write("COM+000000000000:TE'")
        segmentcount += 1
        stream.write("COM+anna.beispiel@lieferant.example:EM'")
        segmentcount += 1

        ' The header tax rate is taken from the first item row, so orderitems must hold at least
        ' one row or Rows(0) throws. The decimal comma becomes a period, so 19,00 is written as
        ' 19.00.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
        segmentcount += 1
        stream.write("CUX+2:EUR:4'")
        segmentcount += 1

        Dim Positionsnummer As Integer = 1

        For Each ArtRow As DataRow In orderitems.Rows

            ' EAN setting "0" uses the article's main barcode. "1" to "6" read the article column
            ' szUserdefined followed by the setting's second value. Any other value strips hyphens
            ' from the article number, so 12-345-6 becomes 123456.
            Dim eanSource As String = rw.Read("EAN", 0, "")

            If eanSource = "0" Then
                EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & ArtRow("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & ArtRow("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                EAN = Replace(ArtRow("ArtikelNr").ToString.Trim, "-", "")
            End If

            ' With ItemPosNrAusDatei on, a szPosNr equal to the running counter is written
            ' multiplied by ten, so position 3 becomes 30. Any other szPosNr is written unchanged.
            If selectedProfile.ItemPosNrAusDatei Then
                If ArtRow("szPosNr") = Positionsnummer Then
                    stream.write("LIN+" & Positionsnummer * 10 & "++" & EAN & ":SRV'")
                Else
                    stream.write("LIN+" & ArtRow("szPosNr") & "++" & EAN & ":SRV'")
                End If
            Else
                stream.write("LIN+" & Positionsnummer & "++" & EAN & ":SRV'")
            End If
            segmentcount += 1

            ' An empty EAN returns False at this point, and its LIN segment has already been
            ' written.
            If String.IsNullOrEmpty(EAN) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & ArtRow("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' There is no increment after this call, because segmentcount is handed to
            ' MultiLineTrimText together with the description.
            stream.write(MultiLineTrimText("IMD+A++:::", ArtRow("Artikel_Bezeichnung"), "'", segmentcount))
            stream.write("QTY+47:" & ArtRow("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentcount += 1
            stream.write("ALI+CN'")
            segmentcount += 1

            ' The quantities of all rows are summed here for the CNT control total.
            GesamtMengeAlleArtikel += Val(ArtRow("Artikel_Menge"))
            stream.write("MOA+203:" & ArtRow("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentcount += 1

            ' The unit price is the net line sum divided by the quantity, rounded to two places.
            ' For example, 100 divided by 3 gives 33.33.
            stream.write("PRI+AAA:" & Math.Round(ArtRow("Summen_netto_nach_Aufrab") / ArtRow("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentcount += 1

            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                stream.write("RFF+ON:" & order("BestellNr") & "'")
                segmentcount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            End If

            stream.write("TAX+7+VAT+++:::" & ArtRow("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
            segmentcount += 1

            Positionsnummer += 1
        Next

        stream.write("UNS+S'")
        segmentcount += 1

        ' CNT+1 carries the summed quantity. Two rows of 2 and 3 give 5.
        stream.write("CNT+1:" & GesamtMengeAlleArtikel.ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        ' MOA 79 and MOA 125 both carry the main net sum minus Konditionen_Rabatt. For example,
        ' 200 minus 10 gives 190.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("MOA+131:0'")
        segmentcount += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        ' The per-rate breakdown writes four segments per row of possum. When possum is Nothing,
        ' the breakdown is skipped.
        If possum IsNot Nothing Then
            For Each ustrow As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & ustrow("UstSatz").ToString.Replace(",", ".") & "'")
                segmentcount += 1
                stream.write("MOA+124:" & ustrow("UstSumme").ToString.Replace(",", ".") & "'")
                segmentcount += 1
                stream.write("MOA+125:" & ustrow("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentcount += 1
                stream.write("MOA+79:" & ustrow("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentcount += 1
            Next
        End If

        ' The added one counts the UNT segment itself, so a segmentcount of 40 writes UNT+41. The
        ' message reference must match the SheetNr given in UNH.
        stream.write("UNT+" & segmentcount + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True

    End Function

End Class
