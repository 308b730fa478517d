' Writes one EANCOM INVOIC D.96A invoice for an order to the shared stream, from the interchange
' header (UNB) down to its trailer (UNZ). The order row, its item rows and the optional per-rate
' totals in possum supply most values. Tax numbers, linked delivery notes and freight sums come
' from Main.lc lookups, while Main.rw, Main.selectedProfile and frmTransferEDIExport.cmbLSNrAus
' choose between variants. Each segment written from UNH onward adds one to segmentcount, which
' UNT reports at the end. Problems are raised through the Message event; some return False after
' part of the message is already written, others are only logged.
Partial Public Class EDI

    Private Function WriteInvoiceJalnotec(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Tax number of the tax office whose type is named 'Umsatzsteuer', with spaces removed; it
        ' is written later as RFF+FC.
        Dim UstNr As String = Main.lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UstID As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WarenempfGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim EigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim RechnungsempfGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The final recipient GLN is passed the goods recipient GLN as its last argument.
        Dim WarenendempfGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenempfGLN)
        Dim KäuferGLN As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim strEans As String
        Dim segmentcount As Integer = 0
        ' The own GLN must be exactly 13 characters. Otherwise nothing is written and the export
        ' stops.
        If Not String.IsNullOrEmpty(EigeneGLN) And EigeneGLN.Length = 13 Then
            ' The interchange reference is SheetNr + 1, and UNZ repeats the same value so the two
            ' ends match. VB evaluates + before &, so the number is added before it is joined to
            ' the text.
            stream.write("UNB+UNOC:3+" & EigeneGLN & ":14+4304449000406:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "+++++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        'UNH erste Zeile(Kopf)
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        ' UNH counts as the first segment, which is why the counter starts at zero.
        segmentcount = segmentcount + 1


        'Rechnungsnummer
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentcount = segmentcount + 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentcount = segmentcount + 1
        Dim lieftermin As Date = order("tsLieferTermin")
        ' A delivery date later than 2022 is used as given. Otherwise the entry date of the linked
        ' delivery note (AuftragsKennung 2, found through Verweis_weiter_aus_nr) is used, and
        ' today's date if there is no such note.
        If lieftermin.Year > 2022 Then
            stream.write("DTM+35:" & lieftermin.ToString("yyyyMMdd") & ":102'")
            segmentcount = segmentcount + 1
        Else

            If Main.lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                'Lieferdatum
                stream.write("DTM+35:" & CDate(Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentcount = segmentcount + 1
            Else
                stream.write("DTM+35:" & Now.ToString("yyyyMMdd") & ":102'")
                segmentcount = segmentcount + 1
            End If
        End If

        stream.write("FTX+AAK+1+ST2'")
        segmentcount = segmentcount + 1
        ' RFF+VN and RFF+ON, each followed by DTM+171 with the order's entry date, are written
        ' only when an order number exists.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            'Bestellnummer Buyer Keine Anführungszeichen bei Bestellnummer(im Feldinhalt)
            stream.write("RFF+VN:" & order("AuftragsNr") & "'")
            segmentcount = segmentcount + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentcount = segmentcount + 1

            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentcount = segmentcount + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentcount = segmentcount + 1
        End If


        ' Index 0 takes the delivery note number from the linked delivery note record. Indexes 1
        ' to 6 read the order column szuserdefined plus that index; for example, 3 reads
        ' szuserdefined3. Higher indexes write no RFF+DQ at all. A missing value is only logged,
        ' and the export goes on.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then

            If Main.lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & Main.lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentcount = segmentcount + 1
                'Lieferdatum
                stream.write("DTM+171:" & CDate(Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentcount = segmentcount + 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentcount = segmentcount + 1
                ' Profiles whose special code contains 1023 date the delivery note reference with
                ' the delivery date instead of the entry date.
                If Main.selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                Else
                    stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                End If

                segmentcount = segmentcount + 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If

        End If

        'Segment 9Rechnungssteller(Leistung erbracht von)
        If Not String.IsNullOrEmpty(EigeneGLN) Then
            stream.write("NAD+SU+" & EigeneGLN & "::9'")
            segmentcount = segmentcount + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            ' A missing own GLN ends the export here.
            Return False
        End If

        ' A missing VAT ID or tax number is only logged, and the export goes on without that RFF
        ' segment.
        If Not String.IsNullOrEmpty(UstID) Then
            stream.write("RFF+VA:" & UstID.Replace(" ", "") & "'")
            segmentcount = segmentcount + 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(UstNr) Then
            stream.write("RFF+FC:" & UstNr & "'")
            segmentcount = segmentcount + 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The invoice recipient GLN must be exactly 13 characters. Otherwise the export stops,
        ' after the header segments have already been written.
        If RechnungsempfGLN.Length = 13 Then
            stream.write("NAD+BY+" & RechnungsempfGLN & "::9'")
            segmentcount = segmentcount + 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If


        If Not String.IsNullOrEmpty(WarenempfGLN) Then
            stream.write("NAD+DP+" & WarenempfGLN & "::9'")
            segmentcount = segmentcount + 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
        End If


        'Sammelinfo
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & ".00'")
        segmentcount = segmentcount + 1
        'Währung
        stream.write("CUX+2:EUR:4'")
        segmentcount = segmentcount + 1

        'Segment Zahlungsbedingungen
        stream.write("PAT+3'")
        segmentcount = segmentcount + 1
        ' The due date is the entry date plus Konditionen_Ziel_Tage days, for example the entry
        ' date plus 30. Special code 1003 leaves the DTM+12 out.
        If Not Main.selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+12:" & CDate(order("Datum_erfassung")).AddDays(CDbl(order("Konditionen_Ziel_Tage"))).ToString("yyyyMMdd") & ":102'")
            segmentcount = segmentcount + 1
        End If

        Dim pos As Integer = 1
        For Each r As DataRow In orderitems.Rows
            ' The article code comes from a saved setting. Artikel uses the main barcode. AS1 to
            ' AS6 use the user-defined article column numbered by setting index 1. Any other value
            ' uses the article number with hyphens removed, so "12-345" becomes "12345".
            Select Case Main.rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    strEans = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & r("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    strEans = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & r("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    strEans = Replace(r("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' The position number is either szPosNr from the file or a running counter that starts
            ' at 1 and is raised once per item.
            If Main.selectedProfile.ItemPosNrAusDatei = True Then
                stream.write("LIN+" & r("szPosNr") & "++" & strEans & ":EN'")
            Else
                stream.write("LIN+" & pos & "++" & strEans & ":EN'")
            End If

            segmentcount = segmentcount + 1
            'Pos Nummer(jede Zeile eine neue 1)
            If String.IsNullOrEmpty(strEans) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & r("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                'Artikelnummer
                stream.write("PIA+1+" & r("ArtikelNr") & ":SA::91'")
                segmentcount = segmentcount + 1
                'Artikeltext
                stream.write(MultiLineTrimText("IMD+A++:::", r("Artikel_Bezeichnung"), "'", segmentcount))
            End If
            stream.write("IMD+C++IN'")
            segmentcount = segmentcount + 1
            stream.write("IMD+C++CU'")
            segmentcount = segmentcount + 1
            'Menge
            stream.write("QTY+47:" & r("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentcount = segmentcount + 1
            'Artikelpreis gesamt Netto
            stream.write("MOA+203:" & r("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentcount = segmentcount + 1
            'Einzelpreis 
            stream.write("PRI+AAB:" & Math.Round(r("Summen_netto_nach_Aufrab") / r("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentcount = segmentcount + 1
            pos = pos + 1

        Next

        ' Freight is the net sum of invoice positions (AuftragsKennung 3) of type 3 or 33. Only
        ' when that sum is above zero are the TOD, ALC and MOA+8 charge segments written.
        If Main.lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("TOD+10E++CFR:::Unfrei'")
            segmentcount = segmentcount + 1
            stream.write("ALC+C++++FC:::Frachtpauschale'")
            segmentcount = segmentcount + 1
            stream.write("MOA+8:" & Main.lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            segmentcount = segmentcount + 1
        End If

        'Sammelinfo
        stream.write("UNS+S'")
        segmentcount = segmentcount + 1

        ' MOA+77 is the gross total. MOA+79 is the gross total minus the VAT total, which gives
        ' the net amount.
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount = segmentcount + 1

        stream.write("MOA+79:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentcount = segmentcount + 1

        ' With freight, MOA+125 is the net amount minus freight and MOA+131 is the freight. For
        ' example, gross 119, VAT 19 and freight 10 give 79 = 100, 125 = 90 and 131 = 10. Without
        ' freight, MOA+125 equals MOA+79.
        If Main.lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt") - Main.lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'")).ToString.Replace(",", ".") & "'")
            segmentcount = segmentcount + 1
            stream.write("MOA+131:" & Main.lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            segmentcount = segmentcount + 1
        Else
            stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
            segmentcount = segmentcount + 1
        End If

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount = segmentcount + 1

        ' Each per-rate row writes five counted segments: TAX, MOA+79 and MOA+124, then TAX again
        ' with MOA+125. A possum of Nothing writes no rate summary.
        If possum IsNot Nothing Then
            For Each pp As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & pp("UstSatz").ToString.Replace(",", ".") & "'")
                segmentcount = segmentcount + 1
                stream.write("MOA+79:" & pp("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentcount = segmentcount + 1
                stream.write("MOA+124:" & pp("UstSumme").ToString.Replace(",", ".") & "'")
                segmentcount = segmentcount + 1
                stream.write("TAX+7+VAT+++:::" & pp("UstSatz").ToString.Replace(",", ".") & "'")
                segmentcount = segmentcount + 1
                stream.write("MOA+125:" & pp("Summe_netto").ToString.Replace(",", ".") & "'")
                segmentcount = segmentcount + 1
            Next
        End If
        ' One is added so the count includes UNT itself; UNB and UNZ are never counted.
        stream.write("UNT+" & segmentcount + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        ' True is returned only here, after both trailers have been written.
        Return True

    End Function
End Class
