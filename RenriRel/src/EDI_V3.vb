' Builds one EANCOM INVOIC (D:96A) EDIFACT interchange for a single order and writes each segment
' to the class's stream. It reads company tax data and party GLNs first, then writes the header,
' reference, party, bank, tax and payment segments. Next comes one line-item group per row of
' orderitems, then the UNS summary with totals and optional per-rate tax blocks from possum, and
' finally UNT/UNZ. It depends on the class members lc, stream, selectedProfile and
' frmTransferEDIExport.cmbLSNrAus. Each missing required value raises Message and returns False at
' once, leaving any segments already written in the stream.
Imports System.IO
Imports Renci.SshNet
Imports LexCom.Base

Partial Public Class EDI
    Private Function WriteGSMEWA(ByVal order As DataRow, ByVal orderitems As DataTable, RG As DataRow, ByVal possum As DataTable) As Boolean
        ' The tax number is only checked for emptiness further down to log a warning; it is never
        ' written into the message.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' The VAT ID comes from the company row with lID_Firma = 1 and is later sent in RFF+VA
        ' with its spaces removed.
        Dim VATNR As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLNK As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' GetGLN gets the invoice-recipient GLN as its fourth argument here, and the next-but-one
        ' call gets GLNW, so each party lookup is handed the GLN resolved before it.
        Dim GLNW As String = GetGLN(order, RG, GLNTyp.Warenempf, GLNK)
        Dim GLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNWE As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNW)
        Dim GLNKF As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim aid As String
        Dim segmentCount As Integer = 0
        ' A missing own GLN only logs here and processing goes on; the NAD+SU check further down
        ' is what then returns False.
        If Not String.IsNullOrEmpty(GLNEigene) Then
            ' The interchange reference is SheetNr + 1 (SheetNr 41 gives 42), and UNZ at the end
            ' repeats the same value so the pair matches.
            stream.write("UNB+UNOC:3+" + GLNEigene + ":14+" + GLNK + ":14+" + Now.ToString("yyMMdd:HHmm") + "+" & (order("SheetNr") + 1) & "++INVOIC+++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The message reference is SheetNr itself, and UNT repeats it.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        ' Every stream.write inside the message must be followed by segmentCount += 1, or the count in UNT
        ' no longer matches the segments sent.
        segmentCount += 1
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        'Dokumentendatum
        segmentCount += 1
        stream.write("DTM+137:" + Now.ToString("yyyyMMdd") + ":102'")
        segmentCount += 1
        'Lieferdatum 
        Dim lieferdat As DateTime = order("tsLieferTermin")
        ' tsLieferTermin is assigned straight to a DateTime, so the order row must carry a
        ' delivery date.
        stream.write("DTM+35:" + lieferdat.ToString("yyyyMMdd") + ":102'")
        segmentCount += 1
        'Eigentumsvorbehalt
        stream.write("FTX+AAI+1++Die Ware bleibt bis zur vollständigen Zahlung des Kaufpreises unser:Eigentum.Ergänzend gelten unsere allgemeinen Geschäfts- und:Zahlungsbedingungen in der jeweilsgültigen Fassung. Diese können: Sie auf unserer angegebenen Homepage einsehen+DE'")
        segmentCount += 1
        'PaymentTextKopf
        stream.write("FTX+AAB+1++" + TrimTextlength(order("Konditionen_Skonto_Text_Rechng"), 70, 5, "Konditionen Skonto Text Rechnung") + "'")
        segmentCount += 1
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            'BestellNr
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            segmentCount += 1
            'Bestelldatum
            stream.write("DTM+171:" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
            segmentCount += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentCount += 1
            'Bestelldatum
            stream.write("DTM+171:" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
            segmentCount += 1
        End If
        ' The combo index chooses the delivery-note source: 0 looks up the note order
        ' (AuftragsKennung = 2) whose SheetNr equals Verweis_weiter_aus_nr, 7 sends no note
        ' reference, and any other index n reads column szuserdefined n (index 3 reads
        ' szuserdefined3).
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            'von Rg ausgehend
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                'LS gefunden
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentCount += 1
                stream.write("DTM+171:" + CType(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'"), DateTime).ToString("yyyyMMdd") + ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                ' At header level a missing delivery note stops the whole invoice, while the same
                ' case inside the item loop only logs.
                Return False
            End If
        ElseIf Not frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 7 Then
            'Freifeld
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                'Lieferscheinnummer aus Userdefined-Freifeld
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentCount += 1
                'Lieferscheindatum aus Rg Datum Erfassung
                stream.write("DTM+171:" + CDate(order("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If
        ' Buyer and invoice recipient both use GLNK, with the address text taken from FK_Kunde
        ' through GetAdress.
        If GLNK.Length > 0 Then
            'Käufer Feldname: KundenNr
            stream.write("NAD+BY+" + GLNK + "::9" + GetAdress(GLNK, "FK_Kunde", False) + "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Käufer GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If GLNK.Length > 0 Then
            'Rechnungsempfänger Feldname: KundenNr
            stream.write("NAD+IV+" + GLNK + "::9" + GetAdress(GLNK, "FK_Kunde", False) + "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' Profiles whose SpecialCode contains 1055 skip the GLN-based delivery party and take the
        ' address from the linked delivery note under qualifier ZZZ instead.
        If GLNW.Length > 0 And Not selectedProfile.SpecialCode.Contains("1055") Then
            'Warenempfänger Feldname: KundenNr
            stream.write("NAD+DP+" + GLNW + "::9" + GetAdress(GLNW, "FK_Kunde", False) + "'")
            segmentCount += 1
        ElseIf lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
            RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", frmTransferImport.LogIcons.Info)
            stream.write("NAD+DP+::ZZZ" + GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) + "'")
            segmentCount += 1
            RaiseEvent Message("Lieferadresse exportiert", "", frmTransferImport.LogIcons.Success)
        Else
            ' The delivery party is required, so with neither a GLN nor a delivery note the
            ' invoice is abandoned here.
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(GLNEigene) Then
            ' The supplier party uses the own GLN, but its address is also looked up in FK_Kunde.
            stream.write("NAD+SU+" + GLNEigene + "::9" + GetAdress(GLNEigene, "FK_Kunde", False) + "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' The bank details are constant text and are the same in every invoice written by this
        ' method.
        stream.write("FII+HB+DE00123456780000000000:Elrotec GMBH+GENODEF1M07:25:5::::Genossenschaftsbank+DE'")
        segmentCount += 1
        If Not String.IsNullOrEmpty(VATNR) Then
            stream.write("RFF+VA:" + VATNR.Replace(" ", "") + "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' A missing tax number only produces a log entry and does not stop the export.
        If String.IsNullOrEmpty(steuerNr) Then
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        '##################################################################################################################################
        'TAX (MwSt)
        '##################################################################################################################################
        'MwSt / Ust 
        stream.write("TAX+7+VAT+++:::" + orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") + "'")
        segmentCount += 1
        'Währung
        stream.write("CUX+2:EUR:4'")
        segmentCount += 1
        'Zahlungsbedingung (Rechnung)
        stream.write("PAT+3'")
        segmentCount += 1
        ' SpecialCode 1003 leaves out the due date. Otherwise it is Datum_erfassung plus
        ' Konditionen_Ziel_Tage days, so a 14-day term falls 14 days after the capture date.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            'Zahlungsbedingung (Rechnung) Datum
            stream.write("DTM+13:" + CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") + ":102'")
            segmentCount += 1
        End If
        Dim liid As Integer = 1
        For Each curAP As DataRow In orderitems.Rows
            ' The EAN setting is read again for every item. It selects the main barcode, an
            ' szUserdefined column whose suffix comes from the EAN setting's second value, or the
            ' article number with dashes removed.
            Dim eans = Main.rw.Read("EAN", 0, "")
            Select Case eans
                Case EANTyp.Artikel
                    aid = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & curAP("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    aid = lc.GetValue("SELECT szUserdefined" + Main.rw.Read("EAN", 1, "") + " FROM FK_Artikel WHERE ArtikelNr = '" & curAP("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    aid = Replace(curAP("ArtikelNr").ToString.Trim, "-", "")
            End Select
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & curAP("szPosNr") & "++" & aid & ":EN'")
            Else
                stream.write("LIN+" + liid.ToString + "++" + aid + ":EN'")
            End If
            segmentCount += 1
            ' The LIN segment is already written and counted before an empty identifier is
            ' detected, and the return leaves it in the stream.
            If String.IsNullOrEmpty(aid) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, " & curAP("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            ' PIA sends the supplier's own article number with dashes removed, next to the EAN in
            ' LIN.
            stream.write("PIA+1+" + curAP("ArtikelNr").ToString.Replace("-", "") + ":SA'")
            segmentCount += 1
            ' No segmentCount += 1 follows this call. The count for the IMD lines depends on what
            ' MultiLineTrimText does with the segmentCount passed in.
            stream.write(MultiLineTrimText("IMD+A++:::", curAP("Artikel_Bezeichnung"), "'", segmentCount))
            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                ' The item-level order reference joins the order number and the item's szPosNr
                ' with a colon.
                stream.write("RFF+ON:" & order("BestellNr") & ":" & curAP("szPosNr") & "'")
                segmentCount += 1
            End If
            ' The delivery-note reference repeats the header logic per item, but a missing note
            ' here only logs and the item is still exported.
            If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
                'von Rg ausgehend
                If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                    'LS gefunden
                    stream.write("RFF+AAU:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                End If
            ElseIf Not frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 7 Then
                'Freifeld
                If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                    'Lieferscheinnummer aus Userdefined-Freifeld
                    stream.write("RFF+AAU:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
                End If
            End If
            'Stück
            stream.write("QTY+47:" + curAP("Artikel_Menge").ToString.Replace(",", ".") + ":PCE'")
            segmentCount += 1
            'nettobetrag gesamtposition -> 203 (inclusive Rabatt)
            stream.write("MOA+203:" + curAP("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'")
            segmentCount += 1
            'Einzelpreis
            stream.write("PRI+AAA:" + Math.Round(curAP("Summen_netto_nach_Aufrab") / curAP("Artikel_Menge"), 2).ToString.Replace(",", ".") + ":::1:PCE'")
            segmentCount += 1
            'Mwst
            stream.write("TAX+7+VAT+++:::" + curAP("Summen_ust_proz").ToString.Replace(",", ".") + "'")
            segmentCount += 1
            ' The discount block is written when the discounted net differs from the plain net or
            ' when the discount rate plus discount amount is not zero.
            If curAP("Summen_netto_nach_Aufrab") <> curAP("Summen_netto") Or curAP("Summen_rabatt_proz") + curAP("Summen_rabatt") <> 0 Then
                'Rabatt, Zuschlag, Rabatt in % und Text
                stream.write("ALC+A+1++1+DI'")
                segmentCount += 1
                ' With 10 pieces at a list price of 5.00 and a discounted net of 45.00, PCD gives
                ' (1 − 45/50) × 100 = 10, MOA 8 gives 5.00 and MOA 25 gives 50.00.
                stream.write("PCD+3:" + Math.Round((1 - curAP("Summen_netto_nach_Aufrab") / (curAP("Artikel_Menge") * curAP("dftArtikelpreisNetto"))) * 100, 2).ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("MOA+8:" + Math.Round((curAP("dftArtikelpreisNetto") * curAP("Artikel_Menge")) - curAP("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("MOA+25:" + Math.Round(curAP("dftArtikelpreisNetto") * curAP("Artikel_Menge"), 2).ToString.Replace(",", ".") + "'")
                segmentCount += 1
            End If
            liid += 1
        Next
        'UNS S = Steuercodeblock
        stream.write("UNS+S'")
        segmentCount += 1
        'MOA 77: Gesamtbetrag der Nachricht inklusive Steuern 
        stream.write("MOA+77:" + order("Summen_gesamt").ToString.Replace(",", ".") + "'")
        segmentCount += 1
        'MOA 79: gesamtbetrag positionen minus kondrabatte
        stream.write("MOA+79:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
        segmentCount += 1
        'MOA 125: nettobetrag gesamt
        stream.write("MOA+125:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
        segmentCount += 1
        ' The MOA 131 amount is always sent as zero.
        stream.write("MOA+131:0'")
        segmentCount += 1
        'MOA 124: Gesamtbetrag der Steuer
        stream.write("MOA+124:" + order("Summen_ust_gesamt").ToString.Replace(",", ".") + "'")
        segmentCount += 1
        ' possum is optional; each of its rows adds six counted segments, two TAX groups for the
        ' same rate, one with MOA 79 and 124 and one with MOA 125 and 131.
        If Not possum Is Nothing Then
            For Each r As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" + r("UstSatz").ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("MOA+79:" + r("Summe_netto").ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("MOA+124:" + r("UstSumme").ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("TAX+7+VAT+++:::" + r("UstSatz").ToString.Replace(",", ".") + "'") 'wird addiert, daher 0 Mw
                segmentCount += 1
                stream.write("MOA+125:" + r("Summe_netto").ToString.Replace(",", ".") + "'")
                segmentCount += 1
                stream.write("MOA+131:0'")
                segmentCount += 1
            Next
        End If
        ' UNT must state the number of segments from UNH to UNT inclusive. segmentCount counts every
        ' segment written after UNH, and the +1 adds UNT itself. UNB and UNZ lie outside the
        ' message and are not counted.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' The interchange always declares one message, and its reference SheetNr + 1 has to equal
        ' the one given in UNB.
        stream.write("UNZ+1+" & (order("SheetNr") + 1) & "'")
        ' True is reached only when every required segment has been written.
        Return True
    End Function
End Class
