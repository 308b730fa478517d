' Writes one EANCOM INVOIC interchange for a single order to the shared stream: a UNB header, an
' invoice message (BGM 380) with references, parties, tax, item lines and totals, then a second
' message (BGM 393) that repeats the totals, and a closing UNZ. Company tax data, delivery-note
' references and article EANs are read through lc, party GLNs through GetGLN, party addresses
' through GetAdress, and the EAN source setting through rw. seqSegmentCount tracks the segments of
' the message being written so each UNT can report its count. Missing delivery-note data, invalid
' GLNs or an empty EAN raise Message and end the function with False; missing tax identifiers are
' only logged.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.IO
Imports Sap.Data.SQLAnywhere
Imports System.Data.SQLite
Imports RenriRel.sqLite
Imports PdfSharp.drawing
Imports PdfSharp.pdf
Imports PdfSharp
Imports Renci.SshNet
Imports System.Net.Mail
Imports RestSharp

Partial Public Class EDI

    ''' <summary>
    ''' Returns True only after both messages and the UNZ trailer have been written. RG is only
    ''' handed to GetGLN, and orderitems must hold at least one row because the TAX segments read
    ''' the rate from its first row.
    ''' </summary>
    Private Function WriteInvoicePritator(ByVal order As DataRow, ByVal orderitems As DataTable, RG As DataRow) As Boolean


        ' The tax number comes from the tax office entry of type 'Umsatzsteuer' with spaces
        ' stripped in SQL, and is written later as RFF+FC under the supplier party. The VAT ID on
        ' the next line comes from company record 1 and becomes the supplier's RFF+VA.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UmsatzsteuerID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        'Abfrage der EA-Nr aus Kopftabelle
        Dim EA_Nr As String = lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Auftrag WHERE SheetNr = " & order.Item("SheetNr"))

        ' The EA number is taken from the order header first and falls back to the ordering
        ' customer's record. It is written as RFF+VA under the invoice recipient.
        If String.IsNullOrEmpty(EA_Nr) Then
            'Abfrage der EA-Nr aus dem Kunden (falls oben leer)
            EA_Nr = lc.GetValue("SELECT k.Kontierung_EG_ID_Nr FROM FK_Auftrag a, FK_Kunde k WHERE a.KundenNr = k.KundenNr AND a.SheetNr = " & order.Item("SheetNr"))
        End If

        ' Each party GLN is resolved separately. The delivery party's GLN is passed as the last
        ' argument for the end recipient, and the initiator (GLN_Verursacher) reuses the invoice
        ' recipient, which feeds the CPE and PR parties of the second message.
        Dim GLN_Warenempf = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempf = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLN_Warenendempf = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Verursacher = GLN_Rechnungsempf
        Dim GLN_Käufer = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EANArtikel As String
        Dim seqSegmentCount As Integer = 0
        'für jede Rechnung erstellen
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' Both branches write the same UNB. Special code 1003 only changes the buyer to the
            ' end recipient, which also drops the RFF+VN pair and the due-date DTM further down.
            ' The interchange reference is SheetNr + 1, evaluated before the concatenation, so
            ' SheetNr 4711 gives 4712, and the UNZ at the end repeats it.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
                GLN_Käufer = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
            End If
        Else
            ' An invalid own GLN only logs here and leaves out the UNB. The function still returns
            ' False later at the NAD+SU check.
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The message reference is SheetNr, and the closing UNT must repeat it. UNH itself is
        ' counted, so the counter starts at 1 after this segment.
        stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        seqSegmentCount += 1
        stream.write("BGM+380+" & order.Item("AuftragsNr") & "+9'")
        seqSegmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        seqSegmentCount += 1
        Dim LieferterminDatum As Date = order.Item("tsLieferTermin")
        stream.write("DTM+35:" & LieferterminDatum.ToString("yyyyMMdd") & ":102'")
        seqSegmentCount += 1
        stream.write("RFF+ABO:" & order.Item("SheetNr") & "'")
        seqSegmentCount += 1
        ' Index 0 of the delivery-note source combo means the note is the order linked by
        ' Verweis_weiter_aus_nr with AuftragsKennung 2. Its number and entry date give RFF+DQ and
        ' DTM+171.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                seqSegmentCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            ' Any other index N reads the delivery-note number from the order's user-defined field
            ' szuserdefinedN, so index 3 reads szuserdefined3. The order's own entry date serves
            ' as the reference date.
            If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                seqSegmentCount += 1
                stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        ' Without special code 1003, the order number is sent twice, as RFF+VN and RFF+ON, each
        ' followed by the entry date. With 1003 only the RFF+ON pair is written. Nothing is
        ' written when BestellNr is empty.
        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
            If Not selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("RFF+VN:" & order.Item("BestellNr") & "'")
                seqSegmentCount += 1
                stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                seqSegmentCount += 1
            End If
            stream.write("RFF+ON:" & order.Item("BestellNr") & "'")
            seqSegmentCount += 1
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            seqSegmentCount += 1
        End If

        ' The buyer party is optional, but a non-empty buyer GLN must be exactly 13 characters or
        ' the invoice is rejected.
        If Not String.IsNullOrEmpty(GLN_Käufer) Then
            If GLN_Käufer.Length = 13 Then
                stream.write("NAD+BY+" & GLN_Käufer & "::9" & GetAdress(GLN_Käufer, "FK_Kunde", False) & "'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        If GLN_Rechnungsempf.Length = 13 Then
            stream.write("NAD+IV+" & GLN_Rechnungsempf & "::9" & GetAdress(GLN_Rechnungsempf, "FK_Kunde", False) & "'")
            seqSegmentCount += 1
            ' A missing EA number is only logged and the invoice-recipient NAD stays without its
            ' RFF+VA.
            If Not String.IsNullOrEmpty(EA_Nr) Then
                stream.write("RFF+VA:" & EA_Nr.Replace(" ", "") & "'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If GLN_Warenempf.Length = 13 Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9" & GetAdress(GLN_Warenempf, "FK_Kunde", False) & "'")
            seqSegmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' The UC party is the end recipient when one is set and otherwise the delivery party
        ' again. Either way the GLN must have 13 characters.
        If Not String.IsNullOrEmpty(GLN_Warenendempf) Then
            If GLN_Warenendempf.Length = 13 Then
                stream.write("NAD+UC+" & GLN_Warenendempf & "::9" & GetAdress(GLN_Warenendempf, "FK_Kunde", False) & "'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

        Else
            If GLN_Warenempf.Length = 13 Then
                stream.write("NAD+UC+" & GLN_Warenempf & "::9" & GetAdress(GLN_Warenempf, "FK_Kunde", False) & "'")
                seqSegmentCount += 1
            Else
                RaiseEvent Message("Warenempfänger als Endempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
            seqSegmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(UmsatzsteuerID) Then
            stream.write("RFF+VA:" & UmsatzsteuerID.Replace(" ", "") & "'")
            seqSegmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            seqSegmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header VAT rate is taken from the first item only, with a decimal comma turned into
        ' a point, so 19,00 becomes 19.00.
        stream.write("TAX+7+VAT+++:::" & (orderitems.Rows.Item(0).Item("Summen_ust_proz").ToString).Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("CUX+2:EUR:4'")
        seqSegmentCount += 1
        stream.write("PAT+3'")
        seqSegmentCount += 1
        ' The due date is the entry date plus Konditionen_Ziel_Tage, so 30 payment days put it 30
        ' days after entry. Profiles with code 1003 omit it.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order.Item("Datum_erfassung")).AddDays(order.Item("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            seqSegmentCount += 1
        End If
        ' i numbers the LIN segments when positions are not taken from the file. Both item
        ' branches advance it.
        Dim i As Integer = 1

        For Each row As DataRow In orderitems.Rows

            ' The EAN source setting selects the article identifier. "0" uses the main barcode,
            ' "1" to "6" read the article's user-defined field named by the second setting value,
            ' and anything else uses the article number without hyphens, so "AB-12-3" becomes
            ' "AB123".
            Dim eanSource As String = rw.Read("EAN", 0, "")

            If eanSource = "0" Then
                EANArtikel = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                EANArtikel = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                EANArtikel = Replace(row.Item("ArtikelNr").ToString.Trim, "-", "")
            End If
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & row.Item("szPosNr") & "++" & EANArtikel & ":EN'")
            Else
                stream.write("LIN+" & i & "++" & EANArtikel & ":EN'")
            End If
            seqSegmentCount += 1
            ' The LIN segment has already been written and counted when an empty EAN stops the
            ' invoice.
            If String.IsNullOrEmpty(EANArtikel) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & row.Item("ArtikelNr") & ":SA'")
            seqSegmentCount += 1
            ' No increment follows this call; seqSegmentCount is handed to MultiLineTrimText
            ' together with the description for the IMD+A segments it produces.
            stream.write(MultiLineTrimText("IMD+A++:::", row.Item("Artikel_Bezeichnung"), "'", seqSegmentCount))
            stream.write("IMD+C++IN'")
            seqSegmentCount += 1
            ' Items whose position text contains "&&" get only the quantities under qualifiers 192
            ' and 46, with no amounts, prices or allowances, and no IMD+C++CU.
            If row.Item("PosText").ToString.Contains("&&") Then
                stream.write("QTY+192:" & row.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                seqSegmentCount += 1
                stream.write("QTY+46:" & row.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                seqSegmentCount += 1
                i = i + 1
            Else
                stream.write("IMD+C++CU'")
                seqSegmentCount += 1
                stream.write("QTY+47:" & row.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                seqSegmentCount += 1
                stream.write("QTY+46:" & row.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                seqSegmentCount += 1
                stream.write("MOA+203:" & row.Item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
                seqSegmentCount += 1
                ' A discount is assumed when the net after discount differs from the plain net, or
                ' when percentage and absolute discount do not sum to zero. MOA+131 is then net
                ' after discount minus unit price times quantity, so price 10, quantity 5 and net
                ' 45 give -5.00.
                If row.Item("Summen_netto_nach_Aufrab") <> row.Item("Summen_netto") Or row.Item("Summen_rabatt_proz") + row.Item("Summen_rabatt") <> 0 Then
                stream.write("MOA+131:" & Math.Round((row.Item("Summen_netto_nach_Aufrab") - (row.Item("dftArtikelpreisNetto") * row.Item("Artikel_Menge"))), 2).ToString.Replace(",", ".") & "'")
                seqSegmentCount += 1
                End If
                stream.write("PRI+AAB:" & Math.Round(row.Item("dftArtikelpreisNetto"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
                seqSegmentCount += 1
                ' The net unit price divides the discounted net by the quantity, so 45 / 5 gives
                ' 9.00.
                stream.write("PRI+AAA:" & Math.Round(row.Item("Summen_netto_nach_Aufrab") / row.Item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
                seqSegmentCount += 1

                ' Under the same condition an allowance group is added. PCD is (1 - 45 / (5 × 10))
                ' × 100 = 10, MOA+8 is 50 - 45 = 5.00, and MOA+25 is the undiscounted 50.00.
                If row.Item("Summen_netto_nach_Aufrab") <> row.Item("Summen_netto") Or row.Item("Summen_rabatt_proz") + row.Item("Summen_rabatt") <> 0 Then
                    stream.write("ALC+A+1++1+DI'")
                    seqSegmentCount += 1
                    stream.write("PCD+3:" & Math.Round((1 - (row.Item("Summen_netto_nach_Aufrab") / (row.Item("Artikel_Menge") * row.Item("dftArtikelpreisNetto")))) * 100, 2).ToString.Replace(",", ".") & "'")  'nur bei Rechnungsrabatt
                seqSegmentCount += 1
                stream.write("MOA+8:" & Math.Round((row.Item("dftArtikelpreisNetto") * row.Item("Artikel_Menge")) - row.Item("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'") 'nur bei Rechnungsrabatt
                seqSegmentCount += 1

                stream.write("MOA+25:" & Math.Round(row.Item("dftArtikelpreisNetto") * row.Item("Artikel_Menge"), 2).ToString.Replace(",", ".") & "'")
                seqSegmentCount += 1
                End If

                i = i + 1
            End If

        Next
        ' UNS+S separates the item lines from the summary amounts. Both the MOA+79 and the MOA+125
        ' totals are the main net sum minus the order's condition discount.
        stream.write("UNS+S'")
        seqSegmentCount += 1
        stream.write("MOA+77:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+79:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+125:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+124:" & order.Item("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        ' The +1 adds the UNT segment itself to the counted segments, which already include the
        ' UNH.
        stream.write("UNT+" & seqSegmentCount + 1 & "+" & order.Item("SheetNr") & "'")
        ' The second message uses reference 1 and BGM 393 with the order's SheetNr. It lists the
        ' own GLN as SU and PE and the invoice recipient as CPE and PR, then repeats the tax rate
        ' and totals.
        stream.write("UNH+1+INVOIC:D:96A:UN:EAN008'")
        ' The reset to 1 counts the UNH just written, so the second UNT covers only this message.
        seqSegmentCount = 1
        stream.write("BGM+393+" & order.Item("SheetNr") & "+9'")
        seqSegmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        seqSegmentCount += 1
        stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
        seqSegmentCount += 1
        stream.write("NAD+CPE+" & GLN_Verursacher & "::9" & GetAdress(GLN_Verursacher, "FK_Kunde", False) & "'")
        seqSegmentCount += 1
        stream.write("NAD+PR+" & GLN_Verursacher & "::9" & GetAdress(GLN_Verursacher, "FK_Kunde", False) & "'")
        seqSegmentCount += 1
        stream.write("NAD+PE+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
        seqSegmentCount += 1
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows.Item(0).Item("Summen_ust_proz").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("CUX+2:EUR:4'")
        seqSegmentCount += 1
        stream.write("UNS+S'")
        seqSegmentCount += 1
        stream.write("MOA+86:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+9:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+125:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("MOA+124:" & order.Item("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        seqSegmentCount += 1
        stream.write("UNT+" & seqSegmentCount + 1 & "+1'")
        ' The UNZ counts the two messages of this interchange and repeats the UNB reference
        ' SheetNr + 1.
        stream.write("UNZ+2+" & order.Item("SheetNr") + 1 & "'")
        Return True
    End Function


End Class
