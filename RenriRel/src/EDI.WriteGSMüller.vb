' Writes one EANCOM INVOIC D.96A invoice for an order to the shared stream. Party GLNs come from
' GetGLN, addresses from GetAdress, and company tax data from lc queries. Segments follow a fixed
' order: interchange and message headers, dates, references, parties, tax and currency, one LIN
' group per item, then summary totals and per-rate tax totals. The counter segmente tracks each
' segment from UNH onward so that UNT can state the count. Failed checks raise Message and return
' False, while missing tax identifiers only log and let writing continue.
Imports System.IO
Imports Renci.SshNet
Imports System.Data.SqlClient
Imports RestSharp
Imports System.Web

Partial Public Class EDI

#Region "Export"

    ''' <summary>
    ''' Returns True once UNZ is written. Any False return comes after earlier segments are already
    ''' on the stream, and no trailer is written in that case.
    ''' </summary>
    Private Function WriteGSMüller(ByVal order As DataRow, ByVal orderitems As DataTable,
                        ByVal RG As DataRow, ByVal possum As DataTable) As Boolean
        Dim steuerNr As String
        Dim EDIUmstID As String
        Dim Umsst As String
        ' Takes the tax number of the tax office whose type is 'Umsatzsteuer', with all spaces
        ' removed.
        steuerNr = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        EDIUmstID = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim Lieferant As String
        Dim itm As DataRow
        Dim segmente As Integer = 0
        Dim Artikel As String
        Dim Warenempfänger As String = GetGLN(order, RG, GLNTyp.Warenempf)
        Dim eigene As String = GetGLN(order, RG, GLNTyp.Eigene)
        Dim Rechempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        Dim Warenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, Warenempfänger)
        Dim Käufer As String = GetGLN(order, RG, GLNTyp.Käufer)
        ' If the own GLN is not exactly 13 characters, UNB is skipped and writing goes on. The
        ' same check at the NAD+SU step later returns False.
        If Not String.IsNullOrEmpty(eigene) And eigene.Length = 13 Then

            ' The interchange reference is SheetNr + 1, and UNZ repeats it. UNB is not counted in
            ' segmente because UNT counts only UNH through UNT.
            stream.write("UNB" & "+" & "UNOC:3" & "+" & eigene & ":14" & "+" & Rechempf & ":14" & "+" & Date.Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        segmente = segmente + 1
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        segmente = segmente + 1
        stream.write("DTM+137:" & Date.Now.ToString("yyyyMMdd") & ":102'")
        segmente = segmente + 1
        Dim Lieferdatum As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & Lieferdatum.ToString("yyyyMMdd") & ":102'")
        segmente = segmente + 1
        ' A non-empty order number is written twice, as VN and as ON. Each copy is followed by a
        ' DTM+171 holding the order's entry date.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            segmente = segmente + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmente = segmente + 1
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmente = segmente + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmente = segmente + 1
        End If
        ' Index 0 takes the invoice reference from a record with AuftragsKennung 3 whose SheetNr
        ' matches Verweis_weiter_aus_nr. Any other index reads the order field named szuserdefined
        ' plus that index, so index 2 reads szuserdefined2.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes in the key are doubled so the value stays a single SQL string literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmente = segmente + 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmente = segmente + 1
            Else
                RaiseEvent Message("keine Rechnung zur Rechnungskorrektur vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmente = segmente + 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmente = segmente + 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        If Rechempf.Length = 13 Then
            stream.write("NAD+IV+" & Rechempf & "::9" & GetAdress(Rechempf, "FK_Kunde") & "'")
            segmente = segmente + 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Warenempfänger.Length = 13 Then
            stream.write("NAD+DP+" & Warenempfänger & "::9" & GetAdress(Warenempfänger, "FK_Kunde") & "'")
            segmente = segmente + 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(eigene) And eigene.Length = 13 Then
            stream.write("NAD+SU+" & eigene & "::9" & GetAdress(eigene, "FK_Kunde") & "'")
            segmente = segmente + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' A missing VAT ID or tax number only raises a message, and the invoice is still written
        ' without that RFF.
        If Not String.IsNullOrEmpty(EDIUmstID) Then
            stream.write("RFF+VA:" & EDIUmstID.Replace(" ", "") & "'")
            segmente = segmente + 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)

        End If
        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            segmente = segmente + 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header tax rate comes from the first item row, so orderitems needs at least one row.
        ' ".00" is appended, so a rate of 19 becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & ".00'")
        segmente = segmente + 1
        stream.write("CUX+2:EUR:4'")
        segmente = segmente + 1
        stream.write("PAT+3'")
        segmente = segmente + 1

        ' The due date is the entry date plus Konditionen_Ziel_Tage; for example, the 1st plus 30
        ' days gives the 31st. It is omitted when the profile's SpecialCode contains "1003".
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            segmente = segmente + 1
        End If
        Dim I As Integer = 1
        For Each itm In orderitems.Rows
            ' The configured EAN source picks the article code. "0" uses the main barcode. "1" to
            ' "6" use the szUserdefined column numbered by the second EAN setting. Any other value
            ' uses the article number trimmed and without hyphens, so "12-345 " becomes "12345".
            Dim eanSource As String = rw.Read("EAN", 0)
            If eanSource = "0" Then
                Artikel = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & itm("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                Artikel = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1) & " FROM FK_Artikel WHERE ArtikelNr = '" & itm("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                Artikel = Replace(itm("ArtikelNr").ToString.Trim, "-", "")
            End If

            ' Position numbers come either from the item's szPosNr or from the running counter I,
            ' which starts at 1.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & itm("szPosNr") & "++" & Artikel & ":EN'")
            Else
                stream.write("LIN+" & I & "++" & Artikel & ":EN'")

            End If
            segmente = segmente + 1
            ' LIN has already been written and counted when an empty article code stops the
            ' invoice here.
            If String.IsNullOrEmpty(Artikel) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & itm("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & itm("ArtikelNr") & ":SA'")
            segmente = segmente + 1
            ' No increment follows the IMD line here; segmente is handed to MultiLineTrimText
            ' along with the description.
            stream.write(MultiLineTrimText("IMD+A++:::", itm("Artikel_Bezeichnung"), "'", segmente))
            ' Commas are replaced with dots so that a decimal-comma culture still produces dot
            ' decimals, for example "2,5" becomes "2.5".
            stream.write("QTY+47:" & itm("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmente = segmente + 1

            stream.write("MOA+203:" & itm("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmente = segmente + 1

            ' The unit price is the discounted net divided by the quantity, rounded to 2 places.
            ' For example, 25.00 / 4 gives 6.25.
            stream.write("PRI+AAA:" & (Math.Round(itm("Summen_netto_nach_Aufrab") / itm("Artikel_Menge"), 2)).ToString.Replace(",", ".") & ":::1:PCE'")
            segmente = segmente + 1
            ' The allowance group is written when the discounted net differs from the plain net,
            ' or when the discount percentage and discount amount sum to a non-zero value.
            If itm("Summen_netto_nach_Aufrab") <> itm("Summen_netto") Or (itm("Summen_rabatt_proz") + itm("Summen_rabatt")) <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                segmente = segmente + 1
                ' With a quantity of 4, a list price of 10 and a discounted net of 36, the
                ' percentage is (1 − 36/40) × 100 = 10. The allowance MOA+8 is 40 − 36 = 4 and the
                ' gross MOA+25 is 40.
                stream.write("PCD+3:" & (Math.Round((1 - (itm("Summen_netto_nach_Aufrab") / (itm("Artikel_Menge") * itm("dftArtikelpreisNetto")))) * 100, 2)).ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("MOA+8:" & (Math.Round(itm("dftArtikelpreisNetto") * itm("Artikel_Menge") - itm("Summen_netto_nach_Aufrab"), 2)).ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("MOA+25:" & (Math.Round(itm("dftArtikelpreisNetto") * itm("Artikel_Menge"), 2)).ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
            End If
            stream.write("TAX+7+VAT+++:::" & itm("Summen_ust_proz") & ".00'")
            segmente = segmente + 1


            I = I + 1
        Next

        stream.write("UNS+S'")
        segmente = segmente + 1
        ' MOA+125 and MOA+79 carry the same value, the main net minus the order discount; for
        ' example, 100 − 5 gives 95.
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmente = segmente + 1
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmente = segmente + 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmente = segmente + 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmente = segmente + 1

        ' Each tax-rate row adds six segments, writing its TAX segment twice, first with the net
        ' and tax amounts and then with the taxable net and a zero MOA+131.
        If Not possum Is Nothing Then
            For Each taxRow As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & taxRow("UstSatz").ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                ' Every tax row reports the row's own net.
                stream.write("MOA+79:" & taxRow("Summe_netto").ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("MOA+124:" & taxRow("UstSumme").ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("TAX+7+VAT+++:::" & taxRow("UstSatz").ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("MOA+125:" & taxRow("Summe_netto").ToString.Replace(",", ".") & "'")
                segmente = segmente + 1
                stream.write("MOA+131:0'")
                segmente = segmente + 1
            Next

        End If

        ' The count adds 1 so that UNT includes itself. UNT uses SheetNr as the message reference,
        ' which matches UNH.
        stream.write("UNT+" & segmente + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True
    End Function
#End Region
End Class
