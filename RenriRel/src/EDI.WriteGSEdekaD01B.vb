' Writes one EDIFACT interchange holding two INVOIC D.01B messages for a single order: a
' document-code 381 message with header references, parties, discount, one line group per item and
' totals, then a document-code 393 message that repeats the parties and carries the same totals
' negated. Segments go straight to the shared stream in the order the standard requires. A local
' counter tracks segments so each UNT can report its message's length. Missing own,
' invoice-recipient or EAN values end the export with False, so the caller must treat partly
' written output as failed.
Imports System.Data.SqlClient
Imports System.IO

Imports Renci.SshNet

Imports RenriRel.Core.Docs
Imports System.Data.SQLite

Imports RenriRel.Constants
Imports RestSharp
Imports System.Web
Imports System.Xml.Serialization

Partial Public Class EDI

    Private Function WriteGSEdekaD01B(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean

        ' This value only appears in the log message; profile code 1089 writes the same figure as
        ' a literal in the PCD segment further down.
        Dim rabatt = 1.926
        RaiseEvent Message("Rabatt von " & rabatt & " wird verwendet", "", frmTransferImport.LogIcons.Info)

        Dim USTNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim USTID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN_LE As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_EIGEN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_RE As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Unlike the other lookups, the delivery-point GLN is passed as the final argument instead
        ' of an empty string.
        Dim GLN_WARENENDEMPF As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_LE)
        Dim GLN_KÄUFER As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        ' Counts segments from UNH onward, excluding UNT itself; each UNT adds one for its own
        ' segment.
        Dim segmenttcount = 0

        ' The interchange control reference is SheetNr + 1, and UNZ at the end must repeat the
        ' same value. If the own GLN is invalid, UNB is skipped here, but the method continues
        ' until the NAD+SU check returns False.
        If Not String.IsNullOrEmpty(GLN_EIGEN) And GLN_EIGEN.Length = 13 Then
            stream.write("UNB+UNOC:3+" & GLN_EIGEN & ":14+" & GLN_RE & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN010'")

        ' The increment placed before each write counts the segment just written above it, so UNH
        ' is counted here.
        segmenttcount += 1
        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")

        segmenttcount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")

        segmenttcount += 1
        Dim liefertermin As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & liefertermin.ToString("yyyyMMdd") & ":102'")

        segmenttcount += 1
        stream.write("FTX+AAK+++Es bestehen Vereinbarungen, aus denen sich nachträgliche Minderungen des Entgeldes ergeben können'")

        segmenttcount += 1
        stream.write("FTX+ABO++KOR::246++DE'")

        segmenttcount += 1
        stream.write("FTX+ABN+1+BA:LEI:246'")
        ' Counts the FTX+ABN segment; from here on, increments follow their writes.
        segmenttcount += 1

        ' Delivery-note reference source: index 0 looks up the linked order by
        ' Verweis_weiter_aus_nr, indices 1 to 6 read the order's szuserdefinedN field with the
        ' same number, and index 7 or higher writes no DQ reference.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & SqlText(order("Verweis_weiter_aus_nr")) & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & SqlText(order("Verweis_weiter_aus_nr")) & "'") & "'")
                segmenttcount += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & SqlText(order("Verweis_weiter_aus_nr")) & "'")).ToString("yyyyMMdd") & ":102'")
                segmenttcount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmenttcount += 1
                ' Profile code 1023 dates the delivery-note reference with the delivery date
                ' instead of the entry date.
                If selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                Else
                    stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                End If
                segmenttcount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmenttcount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmenttcount += 1
        End If

        If Not String.IsNullOrEmpty(order("szuserdefined3")) Then
            stream.write("RFF+ABO:" & order("szuserdefined3") & "'")
            segmenttcount += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmenttcount += 1
        End If

        stream.write("RFF+CT:20'")
        segmenttcount += 1

        If Not String.IsNullOrEmpty(GLN_EIGEN) And GLN_EIGEN.Length = 13 Then
            stream.write("NAD+SU+" & GLN_EIGEN & "::9'")
            segmenttcount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(USTID) Then
            stream.write("RFF+VA:" & USTID.Replace(" ", "") & "'")
            segmenttcount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If GLN_RE.Length = 13 Then
            stream.write("NAD+IV+" & GLN_RE & "::9'")
            segmenttcount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If GLN_LE.Length = 13 Then
            stream.write("NAD+DP+" & GLN_LE & "::9'")
            segmenttcount += 1
        End If

        If GLN_RE.Length = 13 Then
            stream.write("NAD+BY+" & GLN_RE & "::9'")
            segmenttcount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' Header tax rate comes from the first item row, so orderitems must contain at least one
        ' row or Rows(0) throws.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "'")
        segmenttcount += 1

        stream.write("CUX+2:EUR:4'")
        segmenttcount += 1

        stream.write("ALC+A+++1+TD'")
        segmenttcount += 1

        If selectedProfile.SpecialCode.Contains("1089") Then
            stream.write("PCD+3:1.926'")
            segmenttcount += 1
        End If

        ' The MOA amounts replace commas with dots, so a culture that formats 12,50 still yields
        ' 12.50 in the file.
        stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString().Replace(",", ".") & "'")
        segmenttcount += 1

        Dim i = 1
        Dim sum As Double = 0
        Dim EANCode As String

        ' Each item produces LIN, optional RFF, PIA, IMD, QTY, MOA, PRI and TAX. Here i is the
        ' running line number starting at 1, and sum adds up the line nets for MOA+79.
        For Each Row As DataRow In orderitems.Rows
            ' Source "0" uses szHauptbarcode, "1" to "6" use the szUserdefined column numbered by
            ' the value at index 1, and anything else uses the article number with hyphens
            ' removed, e.g. "12-345 " becomes "12345".
            Dim eanSource As String = rw.Read("EAN", 0, "")
            If eanSource = "0" Then
                EANCode = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & SqlText(Row("ArtikelNr")) & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                EANCode = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & SqlText(Row("ArtikelNr")) & "'")
            Else
                EANCode = Replace(Row("ArtikelNr").ToString.Trim(), "-", "")
            End If

            Dim dividerAr As Integer = 1
            ' Profile code 1095 replaces the EAN with szUserdefined1 when it is set. It also takes
            ' a pack divider from szUserdefined2, but only when that value is numeric and not zero.
            If selectedProfile.SpecialCode.Contains("1095") Then
                Dim setean As String = lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & SqlText(Row("ArtikelNr")) & "'")
                Dim divider As String = lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & SqlText(Row("ArtikelNr")) & "'")
                If Not String.IsNullOrEmpty(setean) Then
                    EANCode = setean
                End If

                dividerAr = 1
                ' Example: divider "6" gives dividerAr 6. Divider "0" or "abc" leaves it at 1.
                If Not String.IsNullOrEmpty(divider) AndAlso IsNumeric(divider) Then
                    dividerAr = Val(divider.Trim)
                    If dividerAr = 0 Then
                        dividerAr = 1
                    End If
                End If
            End If

            stream.write("LIN+" & i & "++" & EANCode & ":SRV'")
            segmenttcount += 1

            If selectedProfile.SpecialCode.Contains("1095") Then
                ' Profile code 1095 adds an RFF+XC1 reference only for articles whose product
                ' group name equals the profile's ItemWarengruppe.
                If lc.CheckExistance("SELECT * FROM FK_Artikel a, FK_Warengruppe w WHERE a.ArtikelNr = '" & SqlText(Row("ArtikelNr")) & "' AND a.WarengrpNr = w.WarengrpNr AND w.Bezeichnung = '" & SqlText(selectedProfile.ItemWarengruppe) & "'") Then
                    stream.write("RFF+XC1:DE-ÖKO-003'")
                    segmenttcount += 1
                End If
            End If

            ' The check comes after LIN has already been written, so an empty EAN aborts with a
            ' partly written message.
            If String.IsNullOrEmpty(EANCode) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & Row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' With a divider above 1, the article number carries a suffix, e.g. "4711/6".
            If dividerAr > 1 Then
                stream.write("PIA+1+" & Row("ArtikelNr") & "/" & dividerAr & ":SA'")
                segmenttcount += 1
            Else
                stream.write("PIA+1+" & Row("ArtikelNr") & ":SA'")
                segmenttcount += 1
            End If

            stream.write("IMD+C++IN::9'")
            segmenttcount += 1

            stream.write("IMD+C++CU::9'")
            segmenttcount += 1
            ' Article numbers 318, 3180 or any containing "Pfand" get an extra IMD segment with
            ' code RC.
            If Row("ArtikelNr") = "318" Or
                Row("ArtikelNr") = "3180" Or
                Row("ArtikelNr").ToString.Contains("Pfand") Then
                stream.write("IMD+C++RC::9'")
                segmenttcount += 1
            End If
            ' The counter is passed to MultiLineTrimText instead of being incremented here,
            ' because the description may span several IMD segments.
            stream.write(MultiLineTrimText("IMD+A++:::", Row("Artikel_Bezeichnung"), "'", segmenttcount))
            ' Quantity is scaled up by the divider: 2 ordered with divider 6 gives QTY 12.
            stream.write("QTY+47:" & Math.Round(dividerAr * Row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":PCE'")
            segmenttcount += 1

            stream.write("MOA+203:" & Row("Summen_netto").ToString.Replace(",", ".") & "'")
            sum += Row("Summen_netto")
            segmenttcount += 1

            ' Price is scaled down by the same divider, so a Summen_preis of 12.00 with divider 6
            ' gives PRI 2.00 while the line net in MOA+203 stays unchanged.
            stream.write("PRI+AAB:" & Math.Round(Row("Summen_preis") / dividerAr, 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmenttcount += 1

            stream.write("TAX+7+VAT+++:::" & Row("Summen_ust_proz") & "'")
            segmenttcount += 1

            i += 1
        Next

        stream.write("UNS+S'")
        segmenttcount += 1

        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        ' MOA+79 is the sum of line nets built in the loop, not a stored order total.
        stream.write("MOA+79:" & sum.ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        ' Example: Summen_gesamt 119.00 and Summen_ust_gesamt 19.00 give MOA+125 of 100.00.
        stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        ' The discount written positive in the header MOA+8 appears here negated.
        stream.write("MOA+131:-" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        ' The +1 counts the UNT segment itself; the message reference must equal the one in its
        ' UNH.
        stream.write("UNT+" & segmenttcount + 1 & "+" & order("SheetNr") & "'")

        ' Resets the counter so the second message's UNT counts only its own segments.
        segmenttcount = 0


        ' The second message uses reference SheetNr + 1 to stay distinct from the first message's
        ' SheetNr.
        stream.write("UNH+" & order("SheetNr") + 1 & "+INVOIC:D:01B:UN:EAN010'")

        segmenttcount += 1
        ' The document number for this message comes from szuserdefined3, the same field used for
        ' the RFF+ABO reference in the first message.
        stream.write("BGM+393+" & order("szuserdefined3") & "+9'")

        segmenttcount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")

        segmenttcount += 1

        stream.write("RFF+CT:20'")
        segmenttcount += 1

        ' No Return False is needed in this message, because the first message already returned if
        ' either GLN was not 13 characters long.
        If GLN_EIGEN.Length = 13 Then
            stream.write("NAD+SU+" & GLN_EIGEN & "::9'")
            segmenttcount += 1
        End If

        If GLN_RE.Length = 13 Then
            stream.write("NAD+CPE+" & GLN_RE & "::9'")
            segmenttcount += 1
        End If

        ' rechnungsempfänger & Käufer
        If GLN_RE.Length = 13 Then
            stream.write("NAD+PR+" & GLN_RE & "::9'")
            segmenttcount += 1
        End If

        If GLN_EIGEN.Length = 13 Then
            stream.write("NAD+PE+" & GLN_EIGEN & "::9'")
            segmenttcount += 1
        End If

        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "'")
        segmenttcount += 1

        stream.write("CUX+2:EUR:4'")
        segmenttcount += 1

        stream.write("UNS+S'")
        segmenttcount += 1


        ' Every amount in this message is the first message's total negated by a literal minus
        ' sign.
        stream.write("MOA+86:-" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        stream.write("MOA+125:-" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        stream.write("MOA+124:-" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        stream.write("MOA+9:-" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmenttcount += 1

        stream.write("UNT+" & segmenttcount + 1 & "+" & order("SheetNr") + 1 & "'")
        ' UNZ+2 declares the two messages written above, and its reference matches the one in UNB.
        stream.write("UNZ+2+" & order("SheetNr") + 1 & "'")


        Return True

    End Function

    ''' <summary>
    ''' Doubles single quotes so values can be placed inside quoted SQL literals, e.g. O'Neil
    ''' becomes O''Neil. Nothing and DBNull both turn into an empty string through Convert.ToString.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class
