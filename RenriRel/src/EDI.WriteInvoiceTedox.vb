' Writes one invoice as an EANCOM INVOIC message in EDIFACT syntax to the shared stream, reading
' header values from the order row, item lines from orderitems, and company tax data from the
' database. GLNs from GetGLN are checked for length 13 before the party (NAD) segments are
' written. Every segment from UNH through the last MOA is counted in segmentCount, which feeds the
' UNT trailer. The method returns False and stops when a delivery-note reference, a required GLN
' or an item EAN is missing, and True once the trailers are written.
Partial Public Class EDI

    Private Function WriteInvoiceTedox(ByVal order As DataRow, orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean

        ' Tax number with all spaces removed, taken from the LX_FINAMT row whose office type is
        ' named 'Umsatzsteuer'; it is written later as RFF+FC.
        Dim UStSteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")

        Dim UStID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim Warenempfaenger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim Absender As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim Rechnungsempfaenger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The end recipient falls back to the goods recipient's GLN when none is found.
        Dim Warenendempfaenger As String = GetGLN(order, RG, GLNTyp.Warenendempf, Warenempfaenger)
        Dim Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim segmentCount As Integer = 0
        Dim delivTerm As Date


        Dim Position As Integer


        ' Without a 13-character own GLN the interchange header is skipped and only an error is
        ' logged; the NAD+SU check further down then aborts the method.
        If Not String.IsNullOrEmpty(Absender) And Absender.Length = 13 Then
            ' The interchange reference is SheetNr + 1, and UNZ at the end repeats the same
            ' expression so the two references match.
            stream.write("UNB+UNOA:3+" & Absender & ":14+" & Rechnungsempfaenger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "+++++EANCOM'")
        Else

            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)

        End If

        ' segmentCount starts here: UNB and UNZ belong to the interchange, not the message, so
        ' they are never counted.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'") : segmentCount += 1

        stream.write("BGM+380+" & order("AuftragsNr") & "+9'") : segmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") : segmentCount += 1
        delivTerm = order("tsLieferTermin")
        stream.write("DTM+35:" & delivTerm.ToString("yyyyMMdd") & ":102'") : segmentCount += 1
        stream.write("FTX+SUR+1++ Entgeltminderung entnehmen sie dem Konditionsvertrag +DE'") : segmentCount += 1
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'") : segmentCount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
        End If
        RaiseEvent Message("BestellNr", "", frmTransferImport.LogIcons.Info)
        ' The combo index selects the delivery-note source: 0 means the linked delivery order
        ' (AuftragsKennung = 2), 1 to 6 mean order column szuserdefined1 to szuserdefined6, and 7
        ' or higher writes no RFF+DQ at all.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then 'AuftragsNr
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'") & "'") : segmentCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'") : segmentCount += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If

        RaiseEvent Message("Lieferscheinnummer", "", frmTransferImport.LogIcons.Info)

        ' The invoice recipient's GLN is only length-checked here; the NAD+BY segment carries the
        ' goods recipient's GLN and address.
        If Rechnungsempfaenger.Length = 13 Then
            stream.write("NAD+BY+" & Warenempfaenger & "::9" & GetAdress(Warenempfaenger, "FK_Kunde", False) & "'") : segmentCount += 1
            stream.write("NAD+IV+4040058100006::9'") : segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Warenempfaenger.Length = 13 Then
            stream.write("NAD+DP+" & Warenempfaenger & "::9" & GetAdress(Warenempfaenger, "FK_Kunde", False) & "'") : segmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(Absender) And Absender.Length = 13 Then
            stream.write("NAD+SU+" & Absender & "::9" & GetAdress(Absender, "FK_Kunde", False) & "'") : segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write(" RFF+API:00094649'") : segmentCount += 1

        If Not String.IsNullOrEmpty(UStID) Then
            stream.write("RFF+VA:" + UStID.Replace(" ", "") + "'") : segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If


        RaiseEvent Message("Adressen", "", frmTransferImport.LogIcons.Info)

        If Not String.IsNullOrEmpty(UStSteuerNr) Then
            stream.write("RFF+FC:" + UStSteuerNr + "'") : segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The VAT rate comes from the first item row only, so orderitems must hold at least one
        ' row; a decimal comma becomes a dot, e.g. "19,00" gives "19.00".
        stream.write("TAX+7+VAT+++:::" + orderitems.Rows(0)("Summen_ust_proz").ToString().Replace(",", ".") & "'") : segmentCount += 1
        stream.write("CUX+2:EUR:4'") : segmentCount += 1
        Position = 1
        For Each Row As DataRow In orderitems.Rows
            Dim ean As String
            ' Registry value 0 chooses where the EAN comes from: the main barcode, a user-defined
            ' article column whose number is registry value 1, or otherwise the article number
            ' trimmed with hyphens removed, e.g. "12-345 " gives "12345".
            Select Case Main.rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Row("ArtikelNr").ToString().Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ean = lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Row("ArtikelNr").ToString().Replace("'", "''") & "'")
                Case Else
                    ean = Replace(Row("ArtikelNr").ToString().Trim(), "-", "")
            End Select

            ' The LIN number is either the position number stored with the item or the running
            ' Position counter, which starts at 1 and increases for every row.
            If selectedProfile.ItemPosNrAusDatei = True Then
                stream.write("LIN+" & Row("szPosNr") & "++" & ean & ":EN'") : segmentCount += 1
            Else
                stream.write("LIN+" & Position & "++" & ean & ":EN'") : segmentCount += 1
            End If

            ' By this point the LIN segment has already been written, so an empty EAN aborts with
            ' that segment already in the stream.
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & Row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                stream.write("PIA+1+" & Row("ArtikelNr") & ":SA'") : segmentCount += 1
                ' Unlike the neighbouring lines, segmentCount is not incremented here but passed
                ' into MultiLineTrimText together with the description.
                stream.write(MultiLineTrimText("IMD+F++:::", Row("Artikel_Bezeichnung"), "'", segmentCount))
                stream.write("QTY+47:" & Row("Artikel_Menge").ToString().Replace(",", ".") + ":PCE'") : segmentCount += 1
                stream.write("MOA+203:" & Row("Summen_netto_nach_Aufrab").ToString().Replace(",", ".") + "'") : segmentCount += 1
                ' The unit price is the net line amount after discount divided by the quantity,
                ' rounded to two places, e.g. 25 / 3 gives 8.33; the same value is written as both
                ' AAA and AAB.
                stream.write("PRI+AAA:" + Math.Round(Row("Summen_netto_nach_Aufrab") / Row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'") : segmentCount += 1
                stream.write("PRI+AAB:" + Math.Round(Row("Summen_netto_nach_Aufrab") / Row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'") : segmentCount += 1
                RaiseEvent Message("Pos " & Position, Position, frmTransferImport.LogIcons.Info)
            End If
            Position += 1
        Next


        stream.write("UNS+S'") : segmentCount += 1
        stream.write("MOA+77:" + order("Summen_gesamt").ToString().Replace(",", ".") + "'") : segmentCount += 1
        ' The net amount is the main net sum minus the condition discount, e.g. 100 - 5 gives 95;
        ' the same figure is repeated as MOA+125.
        stream.write("MOA+79:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString().Replace(",", ".") + "'") : segmentCount += 1
        stream.write("MOA+124:" + order("Summen_ust_gesamt").ToString().Replace(",", ".") + "'") : segmentCount += 1
        stream.write("MOA+125:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString().Replace(",", ".") + "'") : segmentCount += 1
        stream.write("MOA+131:0'") : segmentCount += 1


        ' UNT adds one to segmentCount to include itself, so 40 counted segments produce UNT+41,
        ' followed by the message reference SheetNr used in UNH.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")


        ' Missing VAT ID or tax number only log errors, so the invoice still counts as written.
        Return True
    End Function

End Class
