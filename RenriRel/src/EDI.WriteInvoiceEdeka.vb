' Builds one EANCOM INVOIC interchange (D96A, EAN008) for a single order and writes it segment by
' segment to the class's stream. Header data come from the order row and from database lookups
' through lc, item lines come from orderitems, and the per-rate tax summary comes from possum. A
' running counter tallies the segments written after UNB so that UNT can state the message length.
' SqlLiteral doubles single quotes in values placed into the SQL text.
Imports System.IO
Imports System.Data.SqlClient
Imports RenriRel.frmTransferImport
Imports Renci.SshNet

Partial Public Class EDI

    ''' <summary>
    ''' Returns True once UNZ is written. It returns False early when a party GLN, the Strecke/Lager
    ''' code or an item code is missing, and any segments already written stay in the stream. Other
    ''' gaps, such as a missing VAT ID, tax number or delivery note, only raise a Message and
    ''' writing goes on.
    ''' </summary>
    Private Function WriteInvoiceEdeka(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Takes the tax number of the finance office whose type is 'Umsatzsteuer' and strips its
        ' spaces. If it is empty, RFF+FC is left out further down.
        Dim Steuernummer As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UMSID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' Each party GLN is checked below for exactly 13 characters before its NAD segment is
        ' written.
        Dim GLNWarenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNUnserer As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLNWarenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNWarenempf)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Counts every segment from UNH onward. UNB, UNT and UNZ are not added here.
        Dim cnt As Integer = 0

        ' If the own GLN is not 13 characters, UNB is skipped but writing continues until the
        ' NAD+SU check returns False. The interchange reference is SheetNr+1 (SheetNr 41 gives
        ' 42), and UNZ repeats it.
        If (Not String.IsNullOrEmpty(GLNUnserer)) And GLNUnserer.Length = 13 Then

            stream.write("UNB+UNOC:3+" + GLNUnserer + ":14+" + GLNRechnungsempf + ":14+" + Now.ToString("yyMMdd:HHmm") + "+" & (order("SheetNr") + 1) & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If

        ' The message reference is SheetNr itself, and UNT repeats it.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'") : cnt += 1
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'") : cnt += 1

        stream.write("DTM+137:" + Now.ToString("yyyyMMdd") + ":102'") : cnt += 1

        Dim lieftermin As Date = order("tsLieferTermin")
        stream.write("DTM+35:" + lieftermin.ToString("yyyyMMdd") + ":102'") : cnt += 1

        ' When an order number exists, it is written twice, as VN and as ON. Each copy gets a
        ' DTM+171 with the capture date.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'") : cnt += 1
            stream.write("DTM+171:" + CType(order("Datum_erfassung"), Date).ToString("yyyyMMdd") + ":102'") : cnt += 1
            stream.write("RFF+ON:" & order("BestellNr") & "'") : cnt += 1
            stream.write("DTM+171:" + CType(order("Datum_erfassung"), Date).ToString("yyyyMMdd") + ":102'") : cnt += 1
        End If

        ' Index 0 looks up the delivery note's AuftragsNr and date through Verweis_weiter_aus_nr,
        ' requiring AuftragsKennung 3. Indices 1–6 read the matching order column; index 3, for
        ' example, reads "szuserdefined3". Index 7 or higher writes no DQ reference at all.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & SqlLiteral(order("Verweis_weiter_aus_nr")) & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & SqlLiteral(order("Verweis_weiter_aus_nr")) & "'") & "'") : cnt += 1
                stream.write("DTM+171:" + CType(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & SqlLiteral(order("Verweis_weiter_aus_nr")) & "'"), Date).ToString("yyyyMMdd") + ":102'") : cnt += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'") : cnt += 1
                ' Profiles with special code 1023 date the delivery note with the delivery date
                ' instead of the capture date.
                If selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" + CType(order("tsLieferTermin"), Date).ToString("yyyyMMdd") + ":102'")
                Else
                    stream.write("DTM+171:" + CType(order("Datum_erfassung"), Date).ToString("yyyyMMdd") + ":102'")
                End If
                cnt += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", LogIcons.Error)
            End If

        End If

        ' The invoice recipient's GLN is used for both NAD+IV and NAD+BY. GetAdress supplies the
        ' text appended after "::9".
        If GLNRechnungsempf.Length = 13 Then
            stream.write("NAD+IV+" + GLNRechnungsempf + "::9" + GetAdress(GLNRechnungsempf, "FK_Kunde", False) + "'") : cnt += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If

        If GLNWarenempf.Length = 13 Then
            stream.write("NAD+DP+" + GLNWarenempf + "::9" + GetAdress(GLNWarenempf, "FK_Kunde", False) + "'") : cnt += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", LogIcons.Error)
            Return False
        End If

        If (Not String.IsNullOrEmpty(GLNUnserer)) And GLNUnserer.Length = 13 Then
            stream.write("NAD+SU+" + GLNUnserer + "::9" + GetAdress(GLNUnserer, "FK_Kunde", False) + "'") : cnt += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(UMSID) Then
            stream.write("RFF+VA:" & UMSID.Replace(" ", "") & "'") : cnt += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If

        If GLNRechnungsempf.Length = 13 Then
            stream.write("NAD+BY+" + GLNRechnungsempf + "::9" + GetAdress(GLNRechnungsempf, "FK_Kunde", False) + "'") : cnt += 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If

        ' Only the codes "10" and "20" are accepted. Any other value, or an empty one, aborts the
        ' invoice.
        Dim st As String = GetStreckeLager(GLNWarenempf)

        If (Not String.IsNullOrEmpty(st) AndAlso st = "10") Or (st = "20") Then
            stream.write("RFF+CT:" & st & "'") : cnt += 1
        Else
            RaiseEvent Message("GLN " & GLNWarenempf & " Warenempfänger fehlt die Kennung Strecke (10) oder Lager (20)", "", LogIcons.Error)
            Return False
        End If


        If Not String.IsNullOrEmpty(Steuernummer) Then
            stream.write("RFF+FC:" & Steuernummer & "'") : cnt += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If


        ' The header tax rate comes from the first item row, so an empty orderitems table fails
        ' here. A rate of 19 is written as :::19.00'.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & ".00'") : cnt += 1
        stream.write("CUX+2:EUR:4'") : cnt += 1
        stream.write("PAT+3'") : cnt += 1


        ' The due date is the capture date plus Konditionen_Ziel_Tage. For example, 30 gives a
        ' date 30 days after capture. Special code 1003 leaves this segment out.
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" + CType(order("Datum_erfassung"), Date).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") + ":102'") : cnt += 1
        End If

        Dim posnr As Integer = 1
        Dim art As String
        For Each row As DataRow In orderitems.Rows
            ' The first EAN setting picks where the item code comes from. For AS1–AS6, the second
            ' setting supplies the szUserdefined column suffix. Otherwise the trimmed article
            ' number is used without hyphens, so "12-345" becomes "12345".
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    art = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(row("ArtikelNr")) & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    art = lc.GetValue("SELECT szUserdefined" + rw.Read("EAN", 1, "") + " FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(row("ArtikelNr")) & "'")

                Case Else
                    art = Replace(row("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' The position number is either taken from szPosNr or counted up from 1 in row order.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & row("szPosNr") & "++" & art & ":SRV'") : cnt += 1
            Else
                stream.write("LIN+" & posnr & "++" & art & ":SRV'") : cnt += 1
            End If

            ' This check runs after LIN has been written, so an empty code leaves that LIN in the
            ' stream when the method returns False.
            If String.IsNullOrEmpty(art) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & row("ArtikelNr"), "", LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & row("ArtikelNr") & ":SA'") : cnt += 1
            stream.write("IMD+C++IN::9'") : cnt += 1
            stream.write("IMD+C++CU::9'") : cnt += 1
            ' cnt is not incremented here. The helper receives cnt, and the IMD segments it writes
            ' must be counted there for the UNT total to come out right.
            stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", cnt))

            ' Decimal commas become points, so 2,5 is written as 2.5.
            stream.write("QTY+47:" + row("Artikel_Menge").ToString.Replace(",", ".") + ":PCE'") : cnt += 1
            stream.write("MOA+203:" + row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'") : cnt += 1
            ' The unit price is net amount divided by quantity, rounded to two places. A net of 10
            ' for 3 pieces gives 3.33. A quantity of zero is not guarded.
            stream.write("PRI+AAA:" + Math.Round(row("Summen_netto_nach_Aufrab") / row("Artikel_Menge"), 2).ToString.Replace(",", ".") + ":::1:PCE'") : cnt += 1
            stream.write("PCD+3:0'") : cnt += 1
            stream.write("MOA+8:0'") : cnt += 1
            stream.write("MOA+25:" + row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") + "'") : cnt += 1
            stream.write("MOA+131:0'") : cnt += 1
            stream.write("TAX+7+VAT+++:::" & row("Summen_ust_proz") & ".00'") : cnt += 1
            posnr += 1
        Next

        ' UNS+S closes the line items; the summary amounts follow.
        stream.write("UNS+S'") : cnt += 1
        stream.write("MOA+77:" + order("Summen_gesamt").ToString.Replace(",", ".") + "'") : cnt += 1
        ' Net is gross minus VAT, so gross 119 with VAT 19 gives 100. The same value is written as
        ' MOA+79 and as MOA+125.
        stream.write("MOA+79:" + (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") + "'") : cnt += 1
        stream.write("MOA+125:" + (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") + "'") : cnt += 1
        stream.write("MOA+131:0'") : cnt += 1
        stream.write("MOA+124:" + order("Summen_ust_gesamt").ToString.Replace(",", ".") + "'") : cnt += 1

        ' For each VAT rate, the rate is written twice, once before the MOA+79/124 pair and once
        ' before the MOA+125/131 pair. If possum is Nothing, this summary is left out.
        If Not possum Is Nothing Then
            For Each row As DataRow In possum.Rows
                stream.write("TAX+7+VAT+++:::" + row("UstSatz").ToString.Replace(",", ".") + "'") : cnt += 1
                stream.write("MOA+79:" + row("Summe_netto").ToString.Replace(",", ".") + "'") : cnt += 1
                stream.write("MOA+124:" + row("UstSumme").ToString.Replace(",", ".") + "'") : cnt += 1
                stream.write("TAX+7+VAT+++:::" + row("UstSatz").ToString.Replace(",", ".") + "'") : cnt += 1
                stream.write("MOA+125:" + row("Summe_netto").ToString.Replace(",", ".") + "'") : cnt += 1
                stream.write("MOA+131:0'") : cnt += 1
            Next
        End If


        ' cnt + 1 includes the UNT segment itself in the count it reports.
        stream.write("UNT+" & cnt + 1 & "+" & order("SheetNr") & "'")

        ' Reports one message, with the same reference as UNB.
        stream.write("UNZ+1+" & (order("SheetNr") + 1) & "'")


        Return True
    End Function

    ''' <summary>
    ''' Escapes a value for embedding in a quoted SQL literal; "O'Brien" becomes "O''Brien".
    ''' Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function


End Class
