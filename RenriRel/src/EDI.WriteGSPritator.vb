' Writes one EANCOM INVOIC interchange for a single order to the shared stream: a UNB header, an
' invoice message with references, parties, tax, payment terms, one LIN group per item row and
' summary totals, then a second message (BGM 393) that repeats parties and totals, and a UNZ
' trailer declaring two messages. GLNs come from GetGLN and party addresses from GetAdress. The
' counter segmentcount feeds each message's UNT count. The SpecialCode "1003" of selectedProfile
' and the delivery-note combo on the export form change which segments appear. When a required
' reference, GLN or EAN is missing, it raises Message and returns False; segments already written
' before that point stay in the stream.
Imports System.IO
Imports Renci.SshNet
Imports LexTransfer
Imports Renci.SshNet.Common
Imports sap.data.sqlanywhere
Partial Public Class EDI
    ''' <summary>
    ''' Fields are read from the order row and from each row of orderitems; RG is only passed on to
    ''' GetGLN. Returns True once both messages and UNZ are written.
    ''' </summary>
    Private Function WriteGSPritator(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean
        '--Steuernummer
        Dim tax_no As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = " & "(SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE " & "szBezeichnung = 'Umsatzsteuer')")
        '-- EU ID
        Dim taxID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        'get GLN
        Dim warenempfGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        ' Each GLN lookup passes an empty string as its last argument, except the final goods
        ' recipient lookup, which passes the goods recipient GLN.
        Dim eigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim rgEmpfGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim warenEndempfGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, warenempfGLN)
        ' Keeps the invoice recipient GLN as fetched, because the "1003" branch overwrites
        ' rgEmpfGLN and the second message still needs the original for NAD+CPE and NAD+PR.
        Dim rgEmpfGLNOriginal As String = rgEmpfGLN
        Dim käufGLN As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim ean As String
        ' Counts segments from UNH onward; UNB and UNZ are not counted, and UNT adds one for
        ' itself when written.
        Dim segmentcount As Integer = 0

        'UNB Interchange Header

        If Not String.IsNullOrEmpty(eigeneGLN) And eigeneGLN.Length = 13 Then
            ' With "1003" the UNB is the same, but buyer and invoice recipient are replaced by the
            ' final goods recipient, so NAD+BY and NAD+IV carry that GLN; "1003" also drops RFF+VN
            ' and the DTM+13 due date further down.
            If selectedProfile.SpecialCode.Contains("1003") Then
                ' The interchange reference is SheetNr plus one, e.g. SheetNr 41 gives 42, and UNZ
                ' repeats the same value.
                Me.stream.write("UNB+UNOC:3+" & eigeneGLN & ":14+" & rgEmpfGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & (order("SheetNr") + 1) & "++INVOIC+++EANCOM+1'")
                käufGLN = warenEndempfGLN
                rgEmpfGLN = warenEndempfGLN
            Else
                Me.stream.write("UNB+UNOC:3+" & eigeneGLN & ":14+" & rgEmpfGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & (order("SheetNr") + 1) & "++INVOIC+++EANCOM+1'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'UNH Message Header
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        segmentcount += 1

        'BGM Beginning of Message
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        segmentcount += 1

        'DTM Date/Time/Period
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        'DTM Delivery date/time 
        Dim tsLiefer As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & tsLiefer.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        'RFF Bezugsangaben
        stream.write("RFF+ABO:" & order("SheetNr") & "'") 'keine pflichtfeld
        segmentcount += 1

        ' Combo index 0 takes the delivery reference from an earlier order record with
        ' AuftragsKennung 3 whose SheetNr equals Verweis_weiter_aus_nr; any other index n reads
        ' column "szuserdefined" & n of this order, e.g. index 2 reads szuserdefined2.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes in the reference are doubled so the value stays one SQL string
            ' literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentcount += 1
                ' DTM+171 after RFF+DQ carries the entry date of the referenced order, not of the
                ' current one.
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            Else
                RaiseEvent Message("keine Rechnung zur Rechnungskorrektur vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            ' Here DTM+171 uses the current order's Datum_erfassung, since the reference comes
            ' from its own free field.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentcount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        ' Without "1003" the order number goes out twice, as RFF+VN and RFF+ON, each followed by
        ' the entry date; with "1003" only RFF+ON is written.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            If selectedProfile.SpecialCode.Contains("1003") = False Then
                stream.write("RFF+VN:" & order("BestellNr") & "'")
                segmentcount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") ' Datum Bestellung
                segmentcount += 1
            End If
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentcount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") ' Datum Bestellung
            segmentcount += 1
        End If

        ' The buyer party is optional when empty, but a value that is not 13 characters aborts;
        ' the message names the final recipient because under "1003" käufGLN holds that GLN.
        If Not String.IsNullOrEmpty(käufGLN) Then
            If käufGLN.Length = 13 Then
                stream.write("NAD+BY+" & käufGLN & "::9" & GetAdress(käufGLN, "FK_Kunde", False) & "'")
                segmentcount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        ' The invoice recipient is mandatory; an empty value fails the length test and aborts.
        If rgEmpfGLN.Length = 13 Then
            stream.write("NAD+IV+" & rgEmpfGLN & "::9" & GetAdress(rgEmpfGLN, "FK_Kunde", False) & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If warenempfGLN.Length = 13 Then
            stream.write("NAD+DP+" & warenempfGLN & "::9" & GetAdress(warenempfGLN, "FK_Kunde", False) & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False

        End If


        ' NAD+UC uses the final goods recipient when one is set, otherwise the goods recipient
        ' already checked above.
        If Not String.IsNullOrEmpty(warenEndempfGLN) Then
            If warenEndempfGLN.Length = 13 Then
                stream.write("NAD+UC+" & warenEndempfGLN & "::9" & GetAdress(warenEndempfGLN, "FK_Kunde", False) & "'")
                segmentcount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            If warenempfGLN.Length = 13 Then
                stream.write("NAD+UC+" & warenempfGLN & "::9" & GetAdress(warenempfGLN, "FK_Kunde", False) & "'")
                segmentcount += 1
            Else
                RaiseEvent Message("Warenempfänger als Endempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(eigeneGLN) And eigeneGLN.Length = 13 Then
            stream.write("NAD+SU+" & eigeneGLN & "::9" & GetAdress(eigeneGLN, "FK_Kunde", False) & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' A missing VAT ID or tax number only raises a message; the invoice is still written
        ' without that RFF segment.
        If Not String.IsNullOrEmpty(taxID) Then
            stream.write("RFF+VA:" & taxID.Replace(" ", "") & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(tax_no) Then
            ' tax_no already had its spaces removed in the SQL query, while taxID has them removed
            ' when written.
            stream.write("RFF+FC:" & tax_no & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The VAT rate comes from the first item row only, so orderitems needs at least one row;
        ' commas become dots to give EDIFACT decimals.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("CUX+2:EUR:4'")
        segmentcount += 1

        stream.write("PAT+3'")
        segmentcount += 1

        If Not selectedProfile.SpecialCode.Contains("1003") Then
            ' Due date is the entry date plus Konditionen_Ziel_Tage; a 30-day term puts DTM+13
            ' thirty days after Datum_erfassung.
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            segmentcount += 1
        End If

        Dim posNr As Integer = 1

        For Each i As DataRow In orderitems.Rows
            ' EAN source setting: "0" reads the main barcode, "1" to "6" read the szUserdefined
            ' column numbered by the second EAN setting, and any other value uses ArtikelNr
            ' trimmed with hyphens removed, e.g. " 12-345 " becomes "12345".
            Dim eanSource As String = rw.Read("EAN", 0, "")
            If eanSource = "0" Then
                ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & i("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                If eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                    ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & i("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    ean = Replace(i("ArtikelNr").ToString.Trim, "-", "")
                End If
            End If

            'LIN Item Number
            If selectedProfile.ItemPosNrAusDatei Then
                ' ItemPosNrAusDatei takes the position number from szPosNr; otherwise the running
                ' posNr counter is used.
                stream.write("LIN+" & i("szPosNr") & "++" & ean & ":EN'")
            Else
                stream.write("LIN+" & posNr & "++" & ean & ":EN'")
            End If
            segmentcount += 1

            ' The empty-EAN check runs after the LIN segment has already been written.
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            'PIA Additional Product Id (Artikelnummer)
            stream.write("PIA+1+" & i("ArtikelNr") & ":SA'")
            segmentcount += 1

            'IMD Item Desc (Bezeichnung)
            stream.write(MultiLineTrimText("IMD+A++:::", i("Artikel_Bezeichnung"), "'", segmentcount))

            'IMD DESC
            stream.write("IMD+C++IN'")
            segmentcount += 1

            ' Rows whose PosText contains "&&" get only the IN description and QTY 192 and 46,
            ' with no CU description, amounts, prices or discount segments.
            If i("PosText").ToString.Contains("&&") Then
                'QTY Lieferscheinmenge
                stream.write("QTY+192:" & i("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                segmentcount += 1
                'QTY Lieferscheinmenge
                stream.write("QTY+46:" & i("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                segmentcount += 1
                ' posNr advances in both branches, so LIN numbers run on without gaps.
                posNr += 1
            Else
                stream.write("IMD+C++CU'")
                segmentcount += 1

                'QTY Rechnungsmenge
                stream.write("QTY+47:" & i("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                segmentcount += 1
                'QTY Lieferscheinmenge
                stream.write("QTY+46:" & i("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                segmentcount += 1

                'MOA Gesamtbetrag
                stream.write("MOA+203:" & i("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
                segmentcount += 1

                'Rabatt
                If i("Summen_netto_nach_Aufrab") <> i("Summen_netto") Or (i("Summen_rabatt_proz") + i("Summen_rabatt") <> 0) Then
                    ' Allowance amount is line net after discounts minus unit price times
                    ' quantity; price 10, quantity 5 and net 45 give -5.
                    stream.write("MOA+131:" & Math.Round(i("Summen_netto_nach_Aufrab") - (i("dftArtikelpreisNetto") * i("Artikel_Menge")), 2).ToString.Replace(",", ".") & "'")
                    segmentcount += 1
                End If

                'PRI Grundpreis pro Einheit
                stream.write("PRI+AAB:" & Math.Round(i("dftArtikelpreisNetto"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
                segmentcount += 1

                'PRI Rechnungspreis pro Einheit
                stream.write("PRI+AAA:" & Math.Round(i("Summen_netto_nach_Aufrab") / i("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
                ' Invoice unit price is line net divided by quantity; 45 / 5 gives 9.
                segmentcount += 1

                'Rabatt
                If i("Summen_netto_nach_Aufrab") <> i("Summen_netto") Or (i("Summen_rabatt_proz") + i("Summen_rabatt") <> 0) Then
                    ' Written under the same test as MOA+131, so the ALC group appears only for
                    ' rows that already carry that amount.
                    stream.write("ALC+A+1++1+DI'")
                    segmentcount += 1

                    ' Percentage is one minus net over gross, times 100; 45 against 5 × 10 gives
                    ' 10.
                    stream.write("PCD+3:" & Math.Round((1 - (i("Summen_netto_nach_Aufrab") / (i("Artikel_Menge") * i("dftArtikelpreisNetto")))) * 100, 2).ToString.Replace(",", ".") & "'")
                    segmentcount += 1

                    ' Discount amount is gross minus net; 50 - 45 gives 5.
                    stream.write("MOA+8:" & Math.Round(((i("dftArtikelpreisNetto") * i("Artikel_Menge")) - i("Summen_netto_nach_Aufrab")), 2).ToString.Replace(",", ".") & "'")
                    segmentcount += 1

                    ' Basis amount is the undiscounted gross, 5 × 10 = 50 in the same example.
                    stream.write("MOA+25:" & Math.Round(((i("dftArtikelpreisNetto") * i("Artikel_Menge"))), 2).ToString.Replace(",", ".") & "'")
                    segmentcount += 1
                End If
                posNr += 1

            End If
        Next

        ' UNS+S separates the item section from the message totals.
        stream.write("UNS+S'")
        segmentcount += 1

        'MOA Sonstige gesamtbeträge
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        ' MOA+79 and MOA+125 both use net main total minus Konditionen_Rabatt, e.g. 100 - 3 gives
        ' 97.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        ' The count adds one so that UNT includes itself; its reference repeats the SheetNr used
        ' in UNH.
        stream.write("UNT+" & segmentcount + 1 & "+" & order("SheetNr") & "'")

        ' The second message uses reference 1, and the counter restarts at 1 to include this UNH.
        stream.write("UNH+1+INVOIC:D:96A:UN:EAN008'")
        segmentcount = 1

        stream.write("BGM+393+" & order("SheetNr") & "+9'")
        segmentcount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1
        stream.write("NAD+SU+" & eigeneGLN & "::9" & GetAdress(eigeneGLN, "FK_Kunde", False) & "'")
        segmentcount += 1
        ' rgEmpfGLNOriginal is used so the "1003" substitution does not reach this message's
        ' parties.
        stream.write("NAD+CPE+" & rgEmpfGLNOriginal & "::9" & GetAdress(rgEmpfGLNOriginal, "FK_Kunde", False) & "'")
        segmentcount += 1
        stream.write("NAD+PR+" & rgEmpfGLNOriginal & "::9" & GetAdress(rgEmpfGLNOriginal, "FK_Kunde", False) & "'")
        segmentcount += 1
        stream.write("NAD+PE+" & eigeneGLN & "::9" & GetAdress(eigeneGLN, "FK_Kunde", False) & "'")
        segmentcount += 1
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("CUX+2:EUR:4'")
        segmentcount += 1
        stream.write("UNS+S'")
        segmentcount += 1
        stream.write("MOA+86:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("MOA+9:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1
        ' This UNT reference 1 matches the second UNH.
        stream.write("UNT+" & segmentcount + 1 & "+1'")
        ' Declares two messages and repeats the SheetNr-plus-one reference of UNB.
        stream.write("UNZ+2+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
