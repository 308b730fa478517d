' Builds one EDIFACT INVOIC D96A (EAN008) message for an order and writes it segment by segment to
' the shared stream. Header dates, references, party and tax segments come first, then a LIN group
' for each item row, then allowances, charges and the UNS summary totals. counterlines tallies
' every segment written so the UNT trailer can report the count. A missing delivery note in mode
' 0, or a missing invoice-recipient, goods-recipient or 13-character own GLN raises Message and
' returns False. Other gaps are only logged, and the message is still written.
Imports LexCom
Partial Public Class EDI

    Private Function WriteListInvoicesLanmelin(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean
        ' The tax number comes from the tax-office row whose type is described as 'Umsatzsteuer',
        ' with all spaces removed.
        Dim Steuernummer As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim USTID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLNRech As String = Me.GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' GLNRech is passed into the goods-recipient lookup and GLNEmp into the final-recipient
        ' lookup, so the invoice-recipient and goods-recipient GLNs must be resolved first.
        Dim GLNEmp As String = Me.GetGLN(order, RG, GLNTyp.Warenempf, GLNRech)
        Dim GLNSU As String = Me.GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNend As String = Me.GetGLN(order, RG, GLNTyp.Warenendempf, GLNEmp)
        Dim GLNKauf As String = Me.GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim ean As String
        Dim counterlines As Integer = 0
        ' The message reference is SheetNr, and UNT repeats it at the end, so the two always
        ' match.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        counterlines += 1
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        counterlines += 1
        ' DTM 137 is the document date, taken from the current clock. Format 102 means CCYYMMDD.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        counterlines += 1
        Dim datum As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & datum.ToString("yyyyMMdd") & ":102'")
        counterlines += 1
        stream.write("FTX+ZZZ+++" & Me.TrimTextlength(order("Texte_Kopftext"), 70, 5, "Vorbemerkungen") & "'")
        counterlines += 1
        stream.write("RFF+CR:" & GLNRech & "'")
        counterlines += 1
        ' The order-number reference and its DTM 171 date are only written when the order carries
        ' a BestellNr.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            counterlines += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            counterlines += 1
        End If
        stream.write("RFF+VN:" & order("AuftragsNr") & "'")
        counterlines += 1
        stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
        counterlines += 1
        ' The combo index chooses where the delivery-note number comes from. Index 0 looks up the
        ' delivery-note order (AuftragsKennung 2) whose SheetNr equals Verweis_weiter_aus_nr, and
        ' aborts if there is none. Index 7 writes no DQ reference.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes are doubled so the value can sit inside the SQL string literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'") & "'")
                counterlines += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString().Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                counterlines += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            ' Any other index reads the user-defined column of the same number; for example, index
            ' 3 reads szuserdefined3. An empty value is only logged as info, and the message
            ' continues.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                counterlines += 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                counterlines += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If

        ' The invoice-recipient GLN fills both the buyer (BY) and invoicee (IV) parties. Without
        ' it the export stops.
        If GLNRech.Length > 0 Then
            stream.write("NAD+BY+" & GLNRech & "::9" & Me.GetAdress(GLNRech, "FK_Kunde", False) & "'")
            counterlines += 1
            stream.write("NAD+IV+" & GLNRech & "::9" & Me.GetAdress(GLNRech, "FK_Kunde", False) & "'")
            counterlines += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' The condition checks the order's field, but the written value is read again from
        ' FK_Kunde by KundenNr.
        If Not String.IsNullOrEmpty(order("Kontierung_EG_ID_Nr")) Then
            stream.write("RFF+VA:" & lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & order("KundenNr").ToString().Replace("'", "''") & "'") & "'")
            counterlines += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If GLNEmp.Length > 0 Then
            stream.write("NAD+DP+" & GLNEmp & "::9" & Me.GetAdress(GLNEmp, "FK_Kunde", False) & "'")
            counterlines += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' The own GLN must be exactly 13 characters. RFF+API repeats the order's BestellNr after
        ' the supplier party.
        If Not String.IsNullOrEmpty(GLNSU) And GLNSU.Length = 13 Then
            stream.write("NAD+SU+" & GLNSU & "::9" & Me.GetAdress(GLNSU, "FK_Kunde", False) & "'")
            counterlines += 1
            stream.write("RFF+API:" & order("BestellNr") & "'")
            counterlines += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' The company VAT ID comes from LX_FIRMA row 1, with spaces stripped. If it is missing, an
        ' error is logged but writing continues.
        If Not String.IsNullOrEmpty(USTID) Then
            stream.write("RFF+VA:" & USTID.Replace(" ", "") & "'")
            counterlines += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(Steuernummer) Then
            stream.write("RFF+FC:" & Steuernummer & "'")
            counterlines += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header tax rate is taken from the first item row, so orderitems needs at least one
        ' row. Decimal commas become points, for example "19,00" becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz").ToString().Replace(",", ".") & "'")
        counterlines += 1
        stream.write("CUX+2:EUR:4'") ' Währungskennung
        counterlines += 1
        stream.write("PAT+3'")
        counterlines += 1
        ' The due date is the entry date plus Konditionen_Ziel_Tage; for example, 30 days after
        ' entry. It is left out when the profile's SpecialCode contains "1003".
        If Not Main.selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            counterlines += 1
        End If

        Dim lineNr As Integer = 1
        For Each row As DataRow In orderitems.Rows
            ' The EAN setting is read for every row. 0 uses the main barcode. 1 to 6 use the
            ' user-defined article column whose number is the setting's second value. 7 uses the
            ' article number without hyphens, so "12-345" becomes "12345". Anything else leaves
            ' the EAN empty.
            Dim eanSource As String = Main.rw.Read("EAN", 0, "")
            If eanSource = CStr(0) Then
                ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString().Replace("'", "''") & "'")
            ElseIf eanSource = CStr(1) OrElse eanSource = CStr(2) OrElse eanSource = CStr(3) OrElse eanSource = CStr(4) OrElse eanSource = CStr(5) OrElse eanSource = CStr(6) Then
                ean = lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString().Replace("'", "''") & "'")
            ElseIf eanSource = CStr(7) Then
                ean = Replace(row("ArtikelNr").ToString.Trim, "-", "")
            Else
                ean = ""
            End If
            ' The position number is either szPosNr from the data or the running lineNr starting
            ' at 1. Without an EAN, the segment ends right after the number.
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & row("szPosNr") & IIf(String.IsNullOrEmpty(ean), "'", "++" & ean & ":EN'"))
            Else
                stream.write("LIN+" & lineNr & IIf(String.IsNullOrEmpty(ean), "'", "++" & ean & ":EN'"))
            End If
            counterlines += 1
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Info)
            End If
            stream.write("PIA+5+" & row("ArtikelNr") & ":SA'")
            counterlines += 1
            ' counterlines is handed to MultiLineTrimText instead of being incremented here.
            stream.write(Me.MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", counterlines))
            stream.write("QTY+47:" & row("Artikel_Menge").ToString().Replace(",", ".") & ":PCE'")
            counterlines += 1
            stream.write("MOA+203:" & row("Summen_netto_nach_Aufrab").ToString().Replace(",", ".") & "'")
            counterlines += 1
            ' The unit price is net-after-discount divided by quantity, rounded to 2 places; for
            ' example, 25.50 / 3 gives 8.50.
            stream.write("PRI+AAA:" & Math.Round((row("Summen_netto_nach_Aufrab") / row("Artikel_Menge")), 2).ToString().Replace(",", ".") & ":::1:PCE'")
            counterlines += 1
            stream.write("TAX+7+VAT+++:::" & row("Summen_ust_proz").ToString().Replace(",", ".") & "'")
            counterlines += 1

            ' The discount group is written when the discounted net differs from the net, or when
            ' the discount percent plus amount is non-zero. Example: quantity 2, price 10.00, net
            ' after discount 18.00 gives PCD 10, MOA+8 2.00 and MOA+25 20.00.
            If row("Summen_netto_nach_Aufrab") <> row("Summen_netto") Or row("Summen_rabatt_proz") + row("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                counterlines += 1
                stream.write("PCD+3:" & Math.Round(((1 - (row("Summen_netto_nach_Aufrab") / (row("Artikel_Menge") * row("dftArtikelpreisNetto"))))) * 100, 2).ToString().Replace(",", ".") & "'")
                counterlines += 1
                stream.write("MOA+8:" & Math.Round(((row("dftArtikelpreisNetto") * row("Artikel_Menge")) - row("Summen_netto_nach_Aufrab")), 2).ToString().Replace(",", ".") & "'")
                counterlines += 1
                stream.write("MOA+25:" & Math.Round(((row("dftArtikelpreisNetto") * row("Artikel_Menge"))), 2).ToString().Replace(",", ".") & "'")
                counterlines += 1
            End If
            lineNr += 1
        Next

        ' A positive header discount Konditionen_Rabatt is sent as an order-level allowance.
        If order("Konditionen_Rabatt") > 0 Then
            stream.write("ALC+A++++DI'")
            counterlines += 1
            stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
            counterlines += 1
        End If
        ' Positions of PosTyp 3 or 33 on invoice AuftragsKennung 3 are summed and sent as a
        ' freight charge when positive. The same query runs again to write the amount.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString().Replace("'", "''") & "'") > 0 Then
            stream.write("ALC+C++++FC'")
            counterlines += 1
            stream.write("MOA+8:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString().Replace("'", "''") & "'").ToString().Replace(",", ".") & "'")
            counterlines += 1
        End If
        ' UNS+S separates the detail section from the summary totals.
        stream.write("UNS+S'")
        counterlines += 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString().Replace(",", ".") & "'")
        counterlines += 1
        ' MOA 79 is main net minus header discount, and MOA 125 adds the secondary net. For
        ' example, main 100, discount 5 and secondary 10 give 95 and 105.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString().Replace(",", ".") & "'")
        counterlines += 1
        stream.write("MOA+125:" & ((order("Summen_netto_haupt") - order("Konditionen_Rabatt")) + order("Summen_netto_neben")).ToString().Replace(",", ".") & "'")
        counterlines += 1

        ' The amount for code 131 is always written as zero.
        stream.write("MOA+131:0'")
        counterlines += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString().Replace(",", ".") & "'")
        counterlines += 1

        ' The +1 counts the UNT segment itself, which counterlines has not yet included.
        stream.write("UNT+" & counterlines + 1 & "+" & order("SheetNr") & "'")
        Return True
    End Function

End Class
