' Writes one EANCOM INVOIC D.96A message for an invoice to the shared `stream`, building each
' segment from the invoice row, its item rows and extra database lookups through `lc`. Control
' runs in message order: interchange and message headers, dates and references, parties, tax,
' currency and payment terms, one LIN group per item, order-level allowances and charges, then the
' summary amounts and trailers. `iZeile` counts every segment from UNH onward so the UNT trailer
' can carry the segment count. A missing delivery note, bill-to GLN, ship-to GLN or own GLN ends
' the function with False, leaving the segments already written in `stream`.
Imports System.IO
Imports RenriRel.frmTransferImport
Imports RenriRel.XMLTransfer
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Sap.Data.SQLAnywhere
Imports RestSharp
Imports LexCom
Imports LexLicUpd
Imports LexCom.LC


Partial Public Class EDI



#Region "Write Invoice"

    Private Function WriteInvoiceLanmelin(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean
        Dim GLNRechnungsempfänger As String
        Dim GLNWarenempfänger As String
        Dim GLNEigene As String
        Dim iZeile As Integer
        Dim posNr As Integer
        Dim Datum As Date
        Dim ean As String
        GetGLN(order, RG, GLNTyp.LiefNrbeiKd, "")
        ' Takes the tax number of the finance office whose type is named 'Umsatzsteuer', with all
        ' spaces removed; it is written later as RFF+FC.
        Dim strSteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim strEUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        GLNRechnungsempfänger = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        GLNWarenempfänger = GetGLN(order, RG, GLNTyp.Warenempf, GLNRechnungsempfänger)

        GLNEigene = GetGLN(order, RG, GLNTyp.Eigene, "")

        GetGLN(order, RG, GLNTyp.Warenendempf, GLNWarenempfänger)
        GetGLN(order, RG, GLNTyp.Käufer, GLNRechnungsempfänger)

        Dim eanSource As String
        iZeile = 0

        ' Only a 13-character own GLN opens the interchange; otherwise an error is logged and
        ' writing goes on, and the same check at the NAD+SU step then aborts. The interchange
        ' reference is SheetNr + 1, and UNZ repeats it.
        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            stream.write("UNB+UNOC:3+" & GLNEigene & ":14+4399902061186:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++108000+++EANCOM'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If
        ' Counting starts with UNH because UNT counts from UNH, not from UNB; the message
        ' reference SheetNr is repeated in UNT.
        stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        iZeile = iZeile + 1

        stream.write("BGM+380+" & order.Item("AuftragsNr") & "+9'")
        iZeile = iZeile + 1

        ' Format code 102 means CCYYMMDD; DTM+137 is the document date (now) and DTM+35 below is
        ' the delivery date.
        stream.write("DTM+137:" + Now.ToString("yyyyMMdd") + ":102'")
        iZeile = iZeile + 1

        Datum = order.Item("tsLieferTermin")
        stream.write("DTM+35:" & Datum.ToString("yyyyMMdd") & ":102'")
        iZeile = iZeile + 1

        stream.write("RFF+CR:" & GLNRechnungsempfänger & "'")
        iZeile = iZeile + 1

        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
        End If
        stream.write("RFF+VN:" & order.Item("AuftragsNr") & "'")
        iZeile = iZeile + 1

        stream.write("DTM+171:" + CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
        iZeile = iZeile + 1

        'Lieferscheinreferenz
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                iZeile = iZeile + 1
                stream.write("DTM+171:" + CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") + ":102'")
                iZeile = iZeile + 1
            Else
                ' Aborting here returns False after the header segments have already been written.
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", LogIcons.Error)
                WriteInvoiceLanmelin = False
                Exit Function
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex <> 7 Then
            If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                iZeile = iZeile + 1
                ' For a free-field delivery note the invoice's own capture date is used as the
                ' reference date.
                stream.write("DTM+171:" + CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") + ":102'")
                iZeile = iZeile + 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", LogIcons.Info)
            End If
        End If

        ' The bill-to GLN is used for both the buyer (BY) and the invoicee (IV). After "::9" the
        ' text from GetAdress is appended.
        If GLNRechnungsempfänger.Length > 0 Then
            stream.write("NAD+BY+" & GLNRechnungsempfänger & "::9" + GetAdress(GLNRechnungsempfänger, "FK_Kunde", False) & "'")
            iZeile = iZeile + 1
            stream.write("NAD+IV+" & GLNRechnungsempfänger & "::9" + GetAdress(GLNRechnungsempfänger, "FK_Kunde", False) & "'")
            iZeile = iZeile + 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            WriteInvoiceLanmelin = False
            Exit Function
        End If

        ' The test is on the order's own field, but the value written is the customer's EU VAT ID
        ' read from FK_Kunde by KundenNr.
        If Not String.IsNullOrEmpty(order.Item("Kontierung_EG_ID_Nr")) Then
            stream.write("RFF+VA:" & lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & order.Item("KundenNr").ToString.Replace("'", "''") & "'") & "'")
            iZeile = iZeile + 1
        End If


        If GLNWarenempfänger.Length > 0 Then
            stream.write("NAD+DP+" & GLNWarenempfänger & "::9" + GetAdress(GLNWarenempfänger, "FK_Kunde", False) & "'")
            iZeile = iZeile + 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", LogIcons.Error)
            WriteInvoiceLanmelin = False
            Exit Function
        End If

        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            stream.write("NAD+SU+" & GLNEigene & "::9" + GetAdress(GLNEigene, "FK_Kunde", False) & "'")
            iZeile = iZeile + 1
            stream.write("RFF+API:" & order.Item("BestellNr") & "'")
            iZeile = iZeile + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            WriteInvoiceLanmelin = False
            Exit Function
        End If

        ' A second RFF+VA carries the company's EU ID with spaces removed.
        If Not String.IsNullOrEmpty(strEUID) Then
            stream.write("RFF+VA:" & strEUID.Replace(" ", "") & "'")
            iZeile = iZeile + 1
        End If

        If Not String.IsNullOrEmpty(strSteuerNr) Then
            stream.write("RFF+FC:" & strSteuerNr & "'")
            iZeile = iZeile + 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If

        ' The header tax rate is taken from the first item row, so `orderitems` must hold at least
        ' one row or this line throws. Decimal commas are replaced with points throughout because
        ' culture-formatted numbers may use a comma.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        iZeile = iZeile + 1

        stream.write("CUX+2:EUR:4'")
        iZeile = iZeile + 1

        stream.write("PAT+3'")
        iZeile = iZeile + 1

        ' The due date is the capture date plus Konditionen_Ziel_Tage, e.g. a capture date plus 30
        ' days. It is skipped when the profile's SpecialCode contains "1003".
        If Not Main.selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" + CDate(order.Item("Datum_erfassung")).AddDays(CDbl(order.Item("Konditionen_Ziel_Tage"))).ToString("yyyyMMdd") + ":102'")
            iZeile = iZeile + 1
        End If

        posNr = 1

        For Each itemrow As DataRow In orderitems.Rows
            ' The EAN source setting is read again for each item.
            eanSource = rw.Read("EAN", "0", "") 'Quelle des EAN Codes (Default = 0 -> szHauptbarcode) 1-6 = szUserdefined1-6; 7 = ArtikelNr ohne Bindestriche
            If eanSource = "0" Then
                ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & itemrow.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", "1", "") & " FROM FK_Artikel WHERE ArtikelNr = '" & itemrow.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "7" Then
                ' Source 7 turns an article number such as "12-345-6" into "123456".
                ean = Replace(itemrow.Item("ArtikelNr").ToString.Trim, "-", "")
            Else
                ean = ""
            End If

            If Main.selectedProfile.ItemPosNrAusDatei = True Then
                ' The line number comes either from the file's szPosNr or from the running counter
                ' `posNr`. Without an EAN the segment is just "LIN+n'", and with one it is
                ' "LIN+n++ean:EN'".
                stream.write("LIN+" & itemrow.Item("szPosNr") & IIf(String.IsNullOrEmpty(ean), "'", "++" & ean & ":EN'"))
            Else
                stream.write("LIN+" & posNr & IIf(String.IsNullOrEmpty(ean), "'", "++" & ean & ":EN'"))
            End If
            iZeile = iZeile + 1
            If String.IsNullOrEmpty(ean) Then RaiseEvent Message("EAN Code wurde nicht angegeben", "", LogIcons.Info)
            stream.write("PIA+5+" & itemrow.Item("ArtikelNr") & ":SA'")
            iZeile = iZeile + 1
            ' No increment follows here. `iZeile` is passed to MultiLineTrimText, so the IMD
            ' segments it writes must be counted there for UNT to stay correct.
            stream.write(MultiLineTrimText("IMD+A++:::", itemrow.Item("Artikel_Bezeichnung"), "'", iZeile))
            stream.write("QTY+47:" & itemrow.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            iZeile = iZeile + 1
            stream.write("MOA+203:" & itemrow.item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            iZeile = iZeile + 1
            ' The unit price is the discounted net divided by quantity, rounded to 2 places, e.g.
            ' 100 / 3 gives 33.33.
            stream.write("PRI+AAA:" & Math.Round(itemrow.Item("Summen_netto_nach_Aufrab") / itemrow.Item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            iZeile = iZeile + 1
            stream.write("TAX+7+VAT+++:::" & itemrow.Item("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            iZeile = iZeile + 1
            ' The discount group is written when the discounted net differs from the plain net, or
            ' when the discount percent plus the discount amount is nonzero. With quantity 10,
            ' list price 5 and discounted net 45: PCD = (1 - 45/50) * 100 = 10, MOA+8 = 50 - 45 =
            ' 5, MOA+25 = 50.
            If itemrow.Item("Summen_netto_nach_Aufrab") <> itemrow.Item("Summen_netto") Or itemrow.Item("Summen_rabatt_proz") + itemrow.Item("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                iZeile = iZeile + 1
                stream.write("PCD+3:" & Math.Round((1 - (itemrow.Item("Summen_netto_nach_Aufrab") / (itemrow.Item("Artikel_Menge") * itemrow.Item("dftArtikelpreisNetto")))) * 100, 2).ToString.Replace(",", ".") & "'")
                iZeile = iZeile + 1
                stream.write("MOA+8:" & Math.Round((itemrow.Item("dftArtikelpreisNetto") * itemrow.Item("Artikel_Menge")) - itemrow.Item("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'")
                iZeile = iZeile + 1
                stream.write("MOA+25:" & Math.Round(itemrow.Item("dftArtikelpreisNetto") * itemrow.Item("Artikel_Menge"), 2).ToString.Replace(",", ".") & "'")
                iZeile = iZeile + 1
            End If
            posNr = posNr + 1
        Next

        ' An order-level discount is written only when positive, as an allowance with an amount
        ' but no sequence or percentage.
        If order.Item("Konditionen_Rabatt") > 0 Then
            stream.write("ALC+A++++DI'")
            iZeile = iZeile + 1
            stream.write("MOA+8:" & order.Item("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
            iZeile = iZeile + 1
        End If

        ' Charges are the summed net of position types 3 and 33 on the invoice (AuftragsKennung =
        ' 3) with this order number. The same sum is queried again to write the amount.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("ALC+C++++FC'")
            iZeile = iZeile + 1
            stream.write("MOA+8:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            iZeile = iZeile + 1
        End If

        ' UNS+S separates the detail section from the summary amounts.
        stream.write("UNS+S'")
        iZeile = iZeile + 1
        stream.write("MOA+77:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        iZeile = iZeile + 1
        ' MOA+79 is the main net minus the order discount. MOA+125 adds the ancillary net, e.g.
        ' 200 - 10 + 15 = 205.
        stream.write("MOA+79:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        iZeile = iZeile + 1

        stream.write("MOA+125:" & ((order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")) + (order.Item("Summen_netto_neben"))).ToString.Replace(",", ".") & "'")
        iZeile = iZeile + 1

        ' MOA+131 is always written as 0.
        stream.write("MOA+131:0'")
        iZeile = iZeile + 1
        stream.write("MOA+124:" & order.Item("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        iZeile = iZeile + 1
        ' `iZeile` holds every segment from UNH up to the last MOA, so 1 is added to count UNT
        ' itself. UNZ reports one message and repeats the interchange reference SheetNr + 1 from
        ' UNB.
        stream.write("UNT+" & iZeile + 1 & "+" & order.Item("SheetNr") & "'")
        stream.write("UNZ+1+" & order.Item("SheetNr") + 1 & "'")

        WriteInvoiceLanmelin = True
    End Function


#End Region


End Class
