' Writes one EDIFACT INVOIC D.96A EAN008 invoice for a single order to the shared `stream`. The
' segments follow a fixed order: interchange header, invoice header and dates, references, party
' addresses, tax, currency, payment and delivery terms, one line-item group per item row, and then
' the totals. `cLineCount` counts every segment from UNH onward so that UNT can report the message
' length. The method returns False, and raises the `Message` event, when the own GLN or an item's
' EAN is missing. Other missing data only raises a message, and writing goes on.
Imports System.IO
Imports LexCom
Imports Renci.SshNet

Partial Public Class EDI

    ''' <summary>
    ''' Builds the invoice from the order header row, its item rows, the row `RG` used for GLN
    ''' lookups and an optional table of per-rate VAT totals. It returns True once UNZ is written.
    ''' </summary>
    Private Function WriteInvoiceHagebau(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean

        ' Reads the tax number of the finance office whose type is 'Umsatzsteuer' and strips all
        ' spaces from it.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLN_Warenempf = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempf = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The end goods recipient lookup gets GLN_Warenempf as its last argument, where the other
        ' lookups pass an empty string.
        Dim GLN_Warenendempf = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Käufer = GetGLN(order, RG, GLNTyp.Käufer, "")
        ' Counts the segments of the message itself. The UNB segment is written before UNH and so
        ' is never counted.
        Dim cLineCount As Integer

        ' A GLN has 13 digits. Without a valid own GLN no UNB is written, a message is raised
        ' and the message is aborted.
        If Not String.IsNullOrEmpty(GLN_Eigene) AndAlso GLN_Eigene.Length = 13 Then
            If Main.selectedProfile.SpecialCode.Contains("1003") Then
                ' The interchange reference is SheetNr + 1, and UNZ repeats that value. The
                ' message reference in UNH and UNT is SheetNr itself.
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "'")
                GLN_Rechnungsempf = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' From here on, each segment written is followed by an increment of cLineCount, so that
        ' UNT stays correct.
        stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        cLineCount += 1
        stream.write("BGM+380+" & order.Item("AuftragsNr") & "'")
        cLineCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        cLineCount += 1
        ' A delivery date after 2022 is used directly. Otherwise DTM+35 takes the capture date of
        ' the linked delivery note (AuftragsKennung 2, SheetNr = Verweis_weiter_aus_nr), and
        ' today's date if no such note exists.
        Dim ldate As Date = order.Item("tsLieferTermin")
        If ldate.Year > 2022 Then
            stream.write("DTM+35:" & ldate.ToString("yyyyMMdd") & ":102'")
            cLineCount += 1
        Else
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("DTM+35:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                cLineCount += 1
            Else
                stream.write("DTM+35:" & Now.ToString("yyyyMMdd") & ":102'")
                cLineCount += 1
            End If
        End If
        stream.write("FTX+AAK++ST2::246'")
        cLineCount += 1

        ' The order and buyer references are written only when BestellNr is filled. Both get the
        ' order's capture date, and RFF+VN carries the AuftragsNr.
        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
            stream.write("RFF+VN:" & order.Item("AuftragsNr") & "'")
            cLineCount += 1
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            cLineCount += 1
            stream.write("RFF+ON:" & order.Item("BestellNr") & "'")
            cLineCount += 1
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            cLineCount += 1
        End If
        ' The combo box picks the source of the delivery note number. Index 0 uses the linked
        ' delivery note, 1 to 6 use the item field szuserdefined1 to szuserdefined6, and 7 or
        ' higher writes no RFF+DQ. A missing number only raises a message.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                cLineCount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                cLineCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                cLineCount += 1
                ' Special code 1023 dates the delivery note reference with the delivery date
                ' instead of the capture date.
                If Main.selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" & CDate(order.Item("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                Else
                    stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                End If

                cLineCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If

        End If
        '-----------------
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+BY", -1)) Then
            stream.write(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+BY", -1))
            cLineCount += 1
            ' For these two buyer GLNs, an RFF+VA follows the NAD+BY. It is chosen by the ISO
            ' alpha-2 code of the delivery note's country, and each GLN has its own default
            ' branch.
            If Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+BY", -1).ToString.Contains("4333990000009") Then
                Select Case Main.GetIsoCode(lc.GetValue("SELECT Anschrift_Land FROM FK_Auftrag WHERE AuftragsKennung = 2 AND VorgangNr = " & CInt(order.Item("VorgangNr"))), isocode.ISO_3166_ALPHA_2)
                    Case "LU"
                        stream.write("RFF+VA:LU19765171'")
                    Case "NL"
                        stream.write("RFF+VA:NL811928925B01'")
                    Case "DK"
                        stream.write("RFF+VA:DK12471661'")
                    Case "FR"
                        stream.write("RFF+VA:FR61524609740'")
                    Case "BE"
                        stream.write("RFF+VA:BE0838283106'")
                    Case "ES"
                        stream.write("RFF+VA:ESN0040524A'")
                    Case "CH"
                        stream.write("RFF+VA:CHE-113.193.989 MWST'")
                    Case Else
                        stream.write("RFF+VA:DE116373838'")
                End Select
                cLineCount += 1
            ElseIf Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+BY", -1).ToString.Contains("4333999001618") Then
                Select Case Main.GetIsoCode(lc.GetValue("SELECT Anschrift_Land FROM FK_Auftrag WHERE AuftragsKennung = 2 AND VorgangNr = " & CInt(order.Item("VorgangNr"))), isocode.ISO_3166_ALPHA_2)
                    Case "LU"
                        stream.write("RFF+VA:LU19765171'")
                    Case "NL"
                        stream.write("RFF+VA:NL811928925B01'")
                    Case "DK"
                        stream.write("RFF+VA:DK12471661'")
                    Case "FR"
                        stream.write("RFF+VA:FR61524609740'")
                    Case "BE"
                        stream.write("RFF+VA:BE0838283106'")
                    Case "ES"
                        stream.write("RFF+VA:ESN0040524A'")
                    Case "CH"
                        stream.write("RFF+VA:CHE-113.193.989 MWST'")
                    Case Else
                        stream.write("RFF+VA:ATU57294804'")
                End Select
                cLineCount += 1
            End If
        End If

        ' If the source holds no NAD+CN, the consignee segment is built from GLN_Warenempf with
        ' code list 9.
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+CN", -1)) Then
            stream.write(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+CN", -1))
            cLineCount += 1
        Else
            stream.write("NAD+CN+" & GLN_Warenempf & "::9'")
            cLineCount += 1
        End If

        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+DP", -1)) Then
            stream.write(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+DP", -1))
            cLineCount += 1
        End If

        ' If the source holds no NAD+SF, a fixed ship-from address is written.
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+SF", -1)) Then
            stream.write(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+SF", -1))
            cLineCount += 1
        Else
            stream.write("NAD+SF+++Muster GmbH:Lager+Hauptstraße 1+Musterstadt++01234+DE'")
            cLineCount += 1
        End If

        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+IV", -1)) Then
            stream.write(Me.GetEDIfromSource(order.Item("VorgangNr"), "NAD+IV", -1))
            cLineCount += 1
        End If

        ' The supplier NAD uses the own GLN, which was already checked for 13 characters before
        ' UNB.
        If Not String.IsNullOrEmpty(GLN_Eigene) Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9'")
            cLineCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'supplier Ustid
        If Not String.IsNullOrEmpty(EUID) Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'")
            cLineCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        'supplier tax number
        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            cLineCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The header TAX rate is read from the first item row, so orderitems needs at least one
        ' row. Rows(0) throws on an empty table.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "'")
        cLineCount += 1
        stream.write("CUX+2:EUR:4'")
        cLineCount += 1
        ' Payment terms are written only for a positive discount period. The due date is the
        ' capture date plus the discount days, for example 14 days later. The percentage has its
        ' comma replaced by a dot, so "2,5" becomes "2.5".
        If order.Item("Konditionen_Skonto_Tage") > 0 Then
            stream.write("PAT+22'")
            cLineCount += 1
            stream.write("DTM+12:" & CDate(order.Item("Datum_erfassung")).AddDays(order.Item("Konditionen_Skonto_Tage")).ToString("yyyyMMdd") & ":102'")
            cLineCount += 1
            stream.write("PCD+7:" & order.Item("Konditionen_Skonto_Proz").ToString.Replace(",", ".") & "'")
            cLineCount += 1
        End If

        ' Freight is the net sum of the invoice positions (AuftragsKennung 3) with PosTyp 3 or 33
        ' for this AuftragsNr. A positive sum gives CFR terms with a freight charge in MOA+8. A
        ' sum of zero or less gives CIP.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("TOD+10E++CFR:::Unfrei'")
            cLineCount += 1
            stream.write("ALC+C++++FC:::Frachtpauschale'")
            cLineCount += 1
            stream.write("MOA+8:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            cLineCount += 1
        Else
            stream.write("TOD+10E++CIP:::Lieferung frei Haus'")
            cLineCount += 1
        End If

        ' The running position number is used for LIN when the profile does not take position
        ' numbers from the file.
        Dim i As Integer = 1
        For Each orderdatarow As DataRow In orderitems.Rows
            Dim src As String
            ' The EAN setting decides where the item code comes from. It is either the article's
            ' main barcode or the szUserdefined field numbered by the second EAN setting.
            ' Otherwise it is the trimmed ArtikelNr with dashes removed, so " AB-12-3" gives
            ' "AB123".
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    src = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderdatarow.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    src = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderdatarow.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    src = Replace(orderdatarow.Item("ArtikelNr").ToString.Trim, "-", "")
            End Select
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & orderdatarow.Item("szPosNr") & "++" & src & ":SRV'")
            Else
                stream.write("LIN+" & i & "++" & src & ":SRV'")
            End If

            cLineCount += 1
            ' An empty item code stops the whole invoice with False. The LIN for that item is
            ' already in the stream at this point.
            If String.IsNullOrEmpty(src) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & orderdatarow.Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & orderdatarow.Item("ArtikelNr") & ":SA::91'")
            cLineCount += 1
            ' No increment follows this write. cLineCount is handed to MultiLineTrimText, which
            ' writes the description segments.
            stream.write(MultiLineTrimText("IMD+A++:::", orderdatarow.Item("Artikel_Bezeichnung"), "'", cLineCount))
            stream.write("IMD+C++IN'")
            cLineCount += 1
            stream.write("IMD+C++CU'")
            cLineCount += 1
            stream.write("QTY+47:" & orderdatarow.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            cLineCount += 1
            stream.write("MOA+203:" & orderdatarow.Item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            cLineCount += 1
            stream.write("MOA+66:" & orderdatarow.Item("Summen_brutto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            cLineCount += 1
            ' The unit prices are line amounts divided by the quantity and rounded to 4 decimals.
            ' A net amount of 100 for 3 pieces gives "33.3333".
            stream.write("PRI+AAA:" & Math.Round(orderdatarow.Item("Summen_netto_nach_Aufrab") / orderdatarow.Item("Artikel_Menge"), 4).ToString.Replace(",", ".") & ":CT::1:PCE'")
            cLineCount += 1
            stream.write("PRI+AAB:" & Math.Round(orderdatarow.Item("Summen_brutto_nach_Aufrab") / orderdatarow.Item("Artikel_Menge"), 4).ToString.Replace(",", ".") & ":CT::1:PCE'")
            cLineCount += 1
            i += 1

        Next

        ' UNS+S closes the line items. The summary amounts follow.
        stream.write("UNS+S'")
        cLineCount += 1
        stream.write("MOA+86:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        cLineCount += 1
        ' MOA+79 is the invoice total minus the total VAT. A total of 119 with 19 VAT gives 100.
        stream.write("MOA+79:" & (order.Item("Summen_gesamt") - order.Item("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        cLineCount += 1
        ' The freight sum is queried again here. When it is positive, MOA+125 excludes it and
        ' MOA+131 carries it. With 119 total, 19 VAT and 10 freight, MOA+125 is 90 and MOA+131 is
        ' 10.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("MOA+125:" & (order.Item("Summen_gesamt") - order.Item("Summen_ust_gesamt") - lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'")).ToString.Replace(",", ".") & "'")
            cLineCount += 1
            stream.write("MOA+131:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order.Item("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            cLineCount += 1
        Else
            stream.write("MOA+125:" & (order.Item("Summen_gesamt") - order.Item("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
            cLineCount += 1
        End If
        ' Each row of the per-rate totals adds a TAX segment with its VAT amount (MOA+124) and its
        ' net amount (MOA+125). Nothing is added when possum is Nothing.
        If Not possum Is Nothing Then
            For Each drow As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" & drow.Item("UstSatz").ToString.Replace(",", ".") & "'")
                cLineCount += 1
                stream.write("MOA+124:" & drow.Item("UstSumme").ToString.Replace(",", ".") & "'")
                cLineCount += 1
                stream.write("MOA+125:" & drow.Item("Summe_netto").ToString.Replace(",", ".") & "'")
                cLineCount += 1
            Next
        End If
        ' The segment count is cLineCount + 1, because UNT counts itself. With 40 segments from
        ' UNH to the last MOA, it writes UNT+41.
        stream.write("UNT+" & cLineCount + 1 & "+" & order.Item("SheetNr") & "'")
        ' UNZ reports one message and repeats the interchange reference from UNB.
        stream.write("UNZ+1+" & order.Item("SheetNr") + 1 & "'")


        Return True
    End Function
End Class
