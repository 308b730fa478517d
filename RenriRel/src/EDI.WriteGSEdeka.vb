' Builds one EANCOM INVOIC interchange for a single order and writes it segment by segment to the
' shared stream. Company tax numbers and party GLNs are read first. The code then writes the
' interchange and message headers, reference segments chosen by cmbLSNrAus on the export form, NAD
' party segments, one block per item row, and finally the summary amounts. Settings in
' selectedProfile and rw decide the optional segments and where each EAN comes from. Problems are
' reported through the Message event, and missing mandatory data makes the function return False.
Partial Public Class EDI

    ''' <summary>
    ''' Returns True once UNZ has been written. It returns False when a required reference, party
    ''' GLN or EAN is missing. Segments already written stay in the stream, because output is
    ''' written step by step rather than buffered.
    ''' </summary>
    Private Function WriteGSEdeka(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean

        ' The tax number is the Finanzamt entry whose type is 'Umsatzsteuer', with spaces removed.
        ' If it is empty, only a message is raised and RFF+FC is left out.
        Dim TaxNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EuId As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLNLieferempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNEigen As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechng As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Only the end-recipient lookup passes a non-empty fourth argument to GetGLN, namely the
        ' delivery recipient's GLN.
        Dim GLNEndempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNLieferempf)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Every segment write between UNH and UNT must be followed by an increment of
        ' segmentCount. A segment added without one makes the UNT count wrong.
        Dim segmentCount, ItemCounter As Integer
        Dim ean As String
        Dim Datum As Date
        segmentCount = 0

        If Not String.IsNullOrEmpty(GLNEigen) And GLNEigen.Length = 13 Then
            ' In VB, + binds tighter than &, so SheetNr + 1 is added as a number before it is
            ' joined to the string. For example, SheetNr 41 gives interchange reference 42, the
            ' same value UNZ writes at the end.
            stream.write("UNB+UNOC:3+" & GLNEigen & ":14+" & GLNRechng & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' segmentCount counts every segment from UNH up to UNT. UNB and UNZ are not counted.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN008'")
        segmentCount = segmentCount + 1

        stream.write("BGM+381+" & order("AuftragsNr") & "+9'")
        segmentCount = segmentCount + 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentCount = segmentCount + 1
        Datum = order("tsLieferTermin")
        stream.write("DTM+35:" & Datum.ToString("yyyyMMdd") & ":102'")
        segmentCount = segmentCount + 1
        ' The order number is sent twice, as RFF+VN and as RFF+ON, and each is followed by the
        ' entry date. These four segments appear only when BestellNr is filled.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            segmentCount = segmentCount + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount = segmentCount + 1
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentCount = segmentCount + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount = segmentCount + 1
        End If

        ' The combo index selects where the delivery-note reference comes from. Index 0 looks up a
        ' referenced order with AuftragsKennung 3 through Verweis_weiter_aus_nr. Index 7 writes
        ' only the entry date. Any other index N reads column szuserdefinedN of the order, so
        ' index 2 reads szuserdefined2.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentCount = segmentCount + 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentCount = segmentCount + 1
            Else
                RaiseEvent Message("keine Rechnung zur Rechnungskorrektur vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 7 Then
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount = segmentCount + 1
        Else
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentCount = segmentCount + 1
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentCount = segmentCount + 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        'Käufer
        If GLNRechng.Length = 13 Then
            ' GetAdress's result is placed directly after the GLN qualifier and before the segment
            ' terminator.
            stream.write("NAD+IV+" & GLNRechng & "::9" & GetAdress(GLNRechng, "FK_Kunde", False) & "'")
            segmentCount = segmentCount + 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        'Lieferanschrift
        If GLNLieferempf.Length = 13 Then
            stream.write("NAD+DP+" & GLNLieferempf & "::9" & GetAdress(GLNLieferempf, "FK_Kunde", False) & "'")
            segmentCount = segmentCount + 1
        End If
        'Rechnungsanschrift
        If GLNRechng.Length = 13 Then
            ' The buyer NAD reuses the invoice recipient's GLN and carries no address part.
            stream.write("NAD+BY+" & GLNRechng & "::9'")
            segmentCount = segmentCount + 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        'Lieferant
        If Not String.IsNullOrEmpty(GLNEigen) And GLNEigen.Length = 13 Then
            stream.write("NAD+SU+" & GLNEigen & "::9" & GetAdress(GLNEigen, "FK_Kunde", False) & "'")
            segmentCount = segmentCount + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' A missing VAT ID, like a missing tax number below, only raises a message and leaves out
        ' its RFF segment. Processing continues, unlike the GLN checks above, which return False.
        If Not String.IsNullOrEmpty(EuId) Then
            stream.write("RFF+VA:" & EuId.Replace(" ", "") & "'")
            segmentCount = segmentCount + 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If Not String.IsNullOrEmpty(TaxNr) Then
            stream.write("RFF+FC:" & TaxNr & "'")
            segmentCount = segmentCount + 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The header tax rate comes from the first item row, so at least one item row is required;
        ' an empty table throws here. ".00" is added to the stored rate, so 19 becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & ".00'")
        segmentCount = segmentCount + 1
        stream.write("CUX+2:EUR:4'")
        segmentCount = segmentCount + 1

        stream.write("ALC+A+++1+TD'")
        segmentCount = segmentCount + 1

        If selectedProfile.SpecialCode.Contains("1089") Then
            stream.write("PCD+3:1.926'")
            segmentCount = segmentCount + 1
        End If

        ' Amounts are converted to text in the current culture, so decimal commas are replaced
        ' with dots. For example, "12,50" becomes "12.50".
        stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
        segmentCount = segmentCount + 1

        ItemCounter = 1
        For Each orderitem As DataRow In orderitems.Rows
            ' With special code 1095 and a numeric szUserdefined1, that value becomes the EAN. The
            ' item's quantity is also multiplied by szUserdefined2 and rounded to two decimals.
            ' The row is changed in place, so QTY+47 below writes the scaled value: quantity 3
            ' with factor "4" becomes 12.
            If selectedProfile.SpecialCode.Contains("1095") AndAlso IsNumeric(lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                ean = lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Dim Faktor As String = lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                ' An empty or zero szUserdefined2 leaves the quantity as it is.
                If String.IsNullOrEmpty(Faktor) OrElse CDbl(Faktor) = 0 Then Faktor = "1"
                orderitem.Item("Artikel_Menge") = Math.Round(orderitem.Item("Artikel_Menge") * Faktor, 2)
            Else
                Select Case rw.Read("EAN", 0, "") 'Mood(1 MH, 2 UF, 3 LN, 4 NB, 5 NF, 6 Zusatz)
                    Case EANTyp.Artikel : ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                    ' For AS1 to AS6, the second EAN setting gives the number of the szUserdefined
                    ' column that is read.
                    Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6 : ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                    ' With no configured source, the trimmed article number without hyphens is
                    ' used, so " 12-345 " becomes "12345".
                    Case Else : ean = Replace(orderitem.Item("ArtikelNr").ToString.Trim, "-", "")
                End Select
            End If

            ' The LIN number is either the file's szPosNr or the running ItemCounter.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & orderitem.Item("szPosNr") & "++" & ean & ":SRV'")
            Else
                stream.write("LIN+" & ItemCounter & "++" & ean & ":SRV'")
            End If
            segmentCount = segmentCount + 1

            ' The empty-EAN check runs after LIN has already been written with that empty EAN.
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & orderitem.Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                ' Under code 1095, RFF+XC1 is added only when the article's Warengruppe name
                ' equals the profile's ItemWarengruppe.
                If selectedProfile.SpecialCode.Contains("1095") AndAlso lc.CheckExistance("SELECT * FROM FK_Artikel a, FK_Warengruppe w WHERE a.ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "' AND a.WarengrpNr = w.WarengrpNr AND w.Bezeichnung = '" & Replace(selectedProfile.ItemWarengruppe, "'", "''") & "'") Then
                    stream.write("RFF+XC1:DE-ÖKO-003'")
                    segmentCount = segmentCount + 1
                End If
                stream.write("PIA+1+" & orderitem.Item("ArtikelNr") & ":SA'")
                segmentCount = segmentCount + 1
            End If

            stream.write("IMD+C++IN::9'")
            segmentCount = segmentCount + 1
            ' Under code 1095, articles with a szUserdefined1 get their CU description on the
            ' extra LIN block further down instead of here.
            If selectedProfile.SpecialCode.Contains("1095") Then
                If String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                    stream.write("IMD+C++CU::9'")
                    segmentCount = segmentCount + 1
                End If
            Else
                stream.write("IMD+C++CU::9'")
                segmentCount = segmentCount + 1
            End If
            ' RC is added for article numbers "318" and "3180" and for any article number
            ' containing "Pfand".
            If orderitem.Item("ArtikelNr") = "318" Or orderitem.Item("ArtikelNr") = "3180" Or orderitem.Item("ArtikelNr").ToString.Contains("Pfand") Then
                stream.write("IMD+C++RC::9'")
                segmentCount = segmentCount + 1
            End If

            ' segmentCount is passed along with the description text.
            stream.write(MultiLineTrimText("IMD+A++:::", orderitem.Item("Artikel_Bezeichnung"), "'", segmentCount))
            stream.write("QTY+47:" & orderitem.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount = segmentCount + 1
            stream.write("MOA+203:" & orderitem.Item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentCount = segmentCount + 1
            stream.write("PRI+AAB:" & orderitem.Item("Summen_preis").ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount = segmentCount + 1
            stream.write("TAX+7+VAT+++:::" & orderitem.Item("Summen_ust_proz") & ".00'")
            segmentCount = segmentCount + 1

            ' ItemCounter moves on after each item. Under 1095 the extra LIN takes the next number
            ' and moves it on again. For example, item 1 with szUserdefined1 yields LIN 1 and LIN
            ' 2, so the next item starts at LIN 3.
            ItemCounter = ItemCounter + 1

            If selectedProfile.SpecialCode.Contains("1095") Then
                If Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                    ' The extra line carries the szUserdefined1 value as its EAN and ends in +1:1.
                    ' Its QTY+59 uses szUserdefined2, or 1 plus an error message when that field
                    ' is empty, and export continues either way.
                    stream.write("LIN+" & ItemCounter & "++" & lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":SRV+1:1'")
                    segmentCount = segmentCount + 1
                    stream.write("IMD+C++CU::9'")
                    segmentCount = segmentCount + 1
                    If Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                        stream.write("QTY+59:" & lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & orderitem.Item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":PCE'")
                        segmentCount = segmentCount + 1
                    Else
                        stream.write("QTY+59:1:PCE'")
                        segmentCount = segmentCount + 1
                        RaiseEvent Message("Mengenangabe im Freifeldd 2 fehlt, Artikel " & orderitem.Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    End If
                    ItemCounter = ItemCounter + 1
                End If
            End If
        Next

        ' UNS+S ends the item section, and only summary segments follow.
        stream.write("UNS+S'")
        segmentCount = segmentCount + 1
        ' MOA+125 and MOA+79 both carry the net main total minus the order discount. For example,
        ' 100 minus 5 gives 95.
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount = segmentCount + 1
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount = segmentCount + 1
        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount = segmentCount + 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount = segmentCount + 1
        ' The +1 counts the UNT segment itself. For example, if segmentCount is 30 after the last
        ' MOA, UNT carries 31.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")

        ' UNZ reports one message and repeats the SheetNr + 1 reference from UNB, so header and
        ' trailer match.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
