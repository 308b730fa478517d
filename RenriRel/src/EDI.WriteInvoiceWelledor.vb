' Writes one EANCOM INVOIC message for an order to the shared stream, or hands recipient GLN
' 4335347799154 off to WriteInvoiceWelledorWS. Party GLNs are resolved first. The segments follow
' in a fixed order: interchange and message header, dates and delivery-note reference, parties and
' contacts, tax and currency, one line group per item, then summary totals and per-rate tax
' subtotals. A running segmentCount feeds the UNT count. The method returns False when the
' delivery note, invoice recipient or own GLN is missing, and True once UNZ is written.
Partial Public Class EDI

    Private Function WriteInvoiceWelledor(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' The GLNs are resolved in this order because later calls receive an earlier result as
        ' their last argument: the delivery location gets InvoiceRecp, and the final recipient
        ' gets DelLocation.
        Dim InvoiceRecp = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim DelLocation = GetGLN(order, RG, GLNTyp.Warenempf, InvoiceRecp)
        Dim SellerPrt = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim FinalRecp = GetGLN(order, RG, GLNTyp.Warenendempf, DelLocation) ' Standort
        Dim BuyerPrt = GetGLN(order, RG, GLNTyp.Käufer, "")


        Dim Itemarticelnr As String
        ' Counts every segment written from UNH onward, so the UNT trailer can state the message
        ' length.
        Dim segmentCount = 0
        ' Sums the quantities of the item lines actually written, for the CNT segment.
        Dim sumartcount As Double = 0
        ' Invoices for this one recipient location are built by WriteInvoiceWelledorWS, and its
        ' result is returned unchanged.
        If InvoiceRecp = "4335347799154" Then
            Return WriteInvoiceWelledorWS(order, orderitems, RG, possum)
        Else
            If Not String.IsNullOrEmpty(SellerPrt) And SellerPrt.Length = 13 Then
                ' The interchange reference is SheetNr + 1 and the message reference is SheetNr,
                ' so SheetNr 41 gives UNB/UNZ reference 42 and UNH/UNT reference 41. Without a
                ' valid own GLN only the UNB is skipped here, and the NAD+SU check further down
                ' then returns False.
                stream.write("UNB+UNOC:3+" + SellerPrt + ":14+4335347000007:14+" + Now.ToString("yyMMdd:HHmm") + "+" & (order.Item("SheetNr") + 1) & "++INVOIC+++EANCOM'")
            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If

            stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:01B:UN:EAN010'")
            segmentCount += 1
            stream.write("BGM+380+" & order.Item("AuftragsNr") & "+9'")
            segmentCount += 1
            Dim Rechdat As Date = order.Item("Datum_erfassung")
            stream.write("DTM+137:" + Rechdat.ToString("yyyyMMdd") + ":102'")
            segmentCount += 1
            Dim wunschdat As Date = order.Item("tsLieferTermin")
            stream.write("DTM+35:" + wunschdat.ToString("yyyyMMdd") + ":102'")
            segmentCount += 1
            stream.write("FTX+AAK++ST2::246'")
            segmentCount += 1
            ' Index 0 takes the delivery note from a linked order with AuftragsKennung 2, found by
            ' the SheetNr in Verweis_weiter_aus_nr. Index 7 writes no delivery-note reference at
            ' all. Any other index reads the matching free field, so index 3 reads szuserdefined3.
            If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
                If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then

                    stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                    segmentCount += 1

                    stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                    ' A missing linked delivery note aborts the invoice, while an empty free field
                    ' in the branch below only logs an info message and carries on.
                    Return False
                End If
            ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
                If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                    stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                    segmentCount += 1

                    ' In the free-field branch the delivery-note date is the invoice's own entry
                    ' date, because no separate delivery record is read.
                    stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
                End If
            End If

            stream.write("RFF+CT:DE4399902442299'")
            segmentCount += 1
            If InvoiceRecp.Length > 0 Then
                stream.write("NAD+BY+" + InvoiceRecp + "::9'")
                segmentCount += 1
            Else
                RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' Exactly 13 characters are required, the length of a GLN, which is the same test used
            ' for the UNB sender.
            If Not String.IsNullOrEmpty(SellerPrt) And SellerPrt.Length = 13 Then
                stream.write("NAD+SU+" + SellerPrt + "::9'")
                segmentCount += 1
                stream.write("RFF+VA:DE272211897'") 'USTIDNr Brief nehmen
                segmentCount += 1
            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("CTA++:Anna Beispiel'")
            segmentCount += 1
            stream.write("COM+089000000000:TE'")
            segmentCount += 1
            stream.write("COM+anna.beispiel@beispiel.example:EM'")
            segmentCount += 1

            ' The header tax rate comes from the first item row, so orderitems must hold at least
            ' one row or Rows(0) throws. Commas become points because EDIFACT uses a point as the
            ' decimal mark, so "19,5" is written as 19.5.
            stream.write("TAX+7+VAT+++:::" + orderitems.Rows(0).Item("Summen_ust_proz").ToString.Replace(",", ".") + "+S'")
            segmentCount += 1
            stream.write("CUX+2:EUR:4'")
            segmentCount += 1

            Dim Itemposno As Integer = 1

            For Each Itemsrow As DataRow In orderitems.Rows
                ' The EAN setting picks the article code source: "0" reads the main barcode, "1"
                ' to "6" read the article user field whose number is the setting's second value,
                ' and anything else uses the article number trimmed with hyphens removed, so
                ' "AB-12-3" becomes AB123.
                Dim eanSource = rw.Read("EAN", 0, "")
                If eanSource = CStr(0) Then
                    Itemarticelnr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Itemsrow("ArtikelNr").ToString.Replace("'", "''") & "'")
                ElseIf eanSource = CStr(1) OrElse eanSource = CStr(2) OrElse eanSource = CStr(3) OrElse eanSource = CStr(4) OrElse eanSource = CStr(5) OrElse eanSource = CStr(6) Then
                    Itemarticelnr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Itemsrow("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    Itemarticelnr = Replace(Itemsrow.Item("ArtikelNr").ToString.Trim, "-", "")
                End If
                ' An item without a code writes no segments and adds nothing to the quantity
                ' total. Itemposno is not advanced either, so the generated line numbers stay
                ' without gaps.
                If String.IsNullOrEmpty(Itemarticelnr) Then
                    RaiseEvent Message("EAN Code fehlt, Artikelnummer " & Itemsrow("ArtikelNr") & " Rechnung: " & order("AuftragsNr") & " wird übersprungen", "", frmTransferImport.LogIcons.Error)
                Else
                    ' When the profile says so, the position number is taken from the row's
                    ' szPosNr instead of the running counter.
                    If selectedProfile.ItemPosNrAusDatei = True Then
                        stream.write("LIN+" & Itemsrow("szPosNr") & "++" & Itemarticelnr & ":SRV'")
                    Else
                        stream.write("LIN+" + Itemposno.ToString + "++" + Itemarticelnr + ":SRV'")
                    End If

                    segmentCount += 1
                    ' No increment follows this write; segmentCount is handed to MultiLineTrimText
                    ' together with the text.
                    stream.write(MultiLineTrimText("IMD+A++:::", Itemsrow("Artikel_Bezeichnung"), "'", segmentCount))
                    stream.write("QTY+47:" + Itemsrow("Artikel_Menge").ToString.Replace(",", ".") + ":PCE'")
                    segmentCount += 1
                    ' Quantities 3 and 2 on two written items give CNT+1:5.
                    sumartcount = sumartcount + Val(Itemsrow("Artikel_Menge"))

                    'Nettobetrag
                    stream.write("MOA+203:" + Itemsrow("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'")
                    segmentCount += 1

                    'Einzelpreis netto
                    stream.write("PRI+AAA:" + Math.Round(Itemsrow("Summen_netto_nach_Aufrab") / Itemsrow("Artikel_Menge"), 2).ToString.Replace(",", ".") + ":::1:PCE'")
                    segmentCount = segmentCount + 1

                    'Steuerbetrag Prozent
                    stream.write("TAX+7+VAT+++:::" + Itemsrow("Summen_ust_proz").ToString.Replace(",", ".") + "+S'")
                    segmentCount = segmentCount + 1

                    Itemposno += 1
                End If
            Next

            stream.write("UNS+S'")
            segmentCount = segmentCount + 1

            stream.write("CNT+1:" + sumartcount.ToString.Replace(",", ".") + "'")
            segmentCount = segmentCount + 1

            'Rechungsendbetrag
            stream.write("MOA+77:" + order("Summen_gesamt").ToString.Replace(",", ".") + "'")
            segmentCount = segmentCount + 1

            'Summebetrag (Netto Rechnungssumme-Rabatt)
            stream.write("MOA+79:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
            segmentCount = segmentCount + 1

            'Gesamtsteuerbasiert
            stream.write("MOA+125:" + (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") + "'")
            segmentCount = segmentCount + 1

            'Zu-/Abschlag
            stream.write("MOA+131:0'")
            segmentCount = segmentCount + 1

            'Steuer-Betrag
            stream.write("MOA+124:" + (order("Summen_ust_gesamt").ToString.Replace(",", ".")) + "'")
            segmentCount = segmentCount + 1

            'MwSt Teilsummen
            If Not possum Is Nothing Then
                For Each row As DataRow In possum.Rows
                    stream.write("TAX+7+VAT+++:::" + row("UstSatz").ToString.Replace(",", ".") + "'")
                    segmentCount = segmentCount + 1
                    stream.write("MOA+124:" + row("UstSumme").ToString.Replace(",", ".") + "'")
                    segmentCount = segmentCount + 1
                    stream.write("MOA+125:" + row("Summe_netto").ToString.Replace(",", ".") + "'")
                    segmentCount = segmentCount + 1
                    stream.write("MOA+79:" + row("Summe_netto").ToString.Replace(",", ".") + "'")
                    segmentCount = segmentCount + 1
                Next
            End If

            ' The UNT segment count covers UNH through UNT. Every segment from UNH on adds one to
            ' segmentCount, and the +1 counts UNT itself. UNB and UNZ are not counted.
            stream.write("UNT+" + (segmentCount + 1).ToString + "+" & order("SheetNr") & "'")
            ' UNZ reports one message and repeats the SheetNr + 1 reference from UNB, which is
            ' what closes the interchange.
            stream.write("UNZ+1+" & (order("SheetNr") + 1) & "'")

            Return True
        End If
    End Function

End Class
