' Builds one EDIFACT INVOIC message (D:96A, EAN008) for an order and writes it segment by segment
' through stream.write, inside a UNB/UNZ interchange envelope. Header values come from the order
' row, from company-data queries and from GetGLN lookups. The order number is worked out once at
' the start and reused in the header and in every position. A running counter tracks segments from
' UNH onward so that UNT can report the message length. When mandatory data is missing, a Message
' event is raised and False is returned, and segments already written stay in the stream; optional
' gaps only log an error and writing continues.
Imports System.IO
Imports SytatiaCom.Basis
Imports RenriRel.frmTransferImport

Partial Public Class EDI

    ''' <summary>
    ''' order is the header row and orderitems holds the positions; RG is only passed on to GetGLN.
    ''' The function returns True only after UNZ has been written.
    ''' </summary>
    Private Function WriteInvoice4cats(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow,
    ByVal possum As DataTable) As Boolean

        ' Reads the tax number of the tax office whose type is named 'Umsatzsteuer', with spaces
        ' removed; it is later written as RFF+FC.
        Dim Steunummer_ums As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' Reads the EU VAT id of company 1, which is later written as RFF+VA.
        Dim UStID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim sLieferadresseGLN As String = GetGLN(order, RG, GLNTyp.Warenempf)
        Dim sEigeneO As String = GetGLN(order, RG, GLNTyp.Eigene)
        Dim sRngsEmpfGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        Dim sWarenendempfGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, sLieferadresseGLN)
        Dim sLieferantennr = GetGLN(order, RG, GLNTyp.LiefNrbeiKd)
        Dim sKaeuferGLN = GetGLN(order, RG, GLNTyp.Käufer)
        Dim counter As Integer = 0
        Dim bestellnummer As String = ""
        Dim ean As String = ""
        Dim dteDate As Date
        Dim lineNetTotal As Double = 0
        ' The order number comes either from a free field or from the first position number, or
        ' from BestellNr when the profile option is off. Example: a free field of "x B?:4711;abc"
        ' gives "4711".
        If selectedProfile.OrderRFFAFFChk = True Then
            If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                Dim temp As String = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                temp = temp.Substring(temp.IndexOf("B?:") + 3)
                If temp.Contains(";") Then
                    bestellnummer = temp.Substring(0, temp.IndexOf(";"))
                Else
                    bestellnummer = temp
                End If

            ElseIf orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                ' Fallback to the first position: a szPosNr of "4711:10" yields "4711", the text
                ' before the first colon.
                bestellnummer = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))
            Else
                RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", LogIcons.Error)
                Return False
            End If
        Else
            ' BestellNr is used as is and may be empty; that case is only logged before RFF+ON.
            bestellnummer = order("BestellNr")
        End If

        ' Without an own GLN no UNB is written, but writing continues; the NAD+SU check further
        ' down then ends the export with False.
        If (Not String.IsNullOrEmpty(sEigeneO)) Then
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & sEigeneO & ":14+" & sRngsEmpfGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                ' For this profile code the UNB recipient is the invoicee GLN, but from here on
                ' sRngsEmpfGLN holds the final goods recipient, so NAD+IV and NAD+BY carry that
                ' value.
                sRngsEmpfGLN = sWarenendempfGLN
            Else
                stream.write("UNB+UNOC:3+" & sEigeneO & ":14+" & sRngsEmpfGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If
        ' The message reference SheetNr must match the one in UNT, while the interchange reference
        ' SheetNr + 1 is repeated in UNZ.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        ' counter counts UNH and every segment after it, but not UNB or UNZ.
        counter = counter + 1
        'Diese Objekt kennzeichnet die Rechnung als Zahlungware. N?rmaler Beleg ist Code 380. Siehe Anhang.
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        counter = counter + 1
        'DocumentDate
        dteDate = order("Datum_erfassung")
        ' DTM qualifier 137 is the document date, and format 102 is CCYYMMDD, which matches the
        ' yyyyMMdd pattern.
        stream.write("DTM+137:" & dteDate.ToString("yyyyMMdd") & ":102'")
        counter = counter + 1

        If selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                dteDate = order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                ' A delivery date more than 12 months in the past is treated as wrong and stops
                ' the export.
                If dteDate < Now.AddMonths(-12) Then
                    RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich ein falsches Anlieferdatum", "", LogIcons.Error)
                    Return False
                Else
                    stream.write("DTM+35:" & dteDate.ToString("yyyyMMdd") & ":102'")
                    counter = counter + 1
                End If
            Else
                RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich kein Anlieferdatum", "", LogIcons.Exclamation)
                ' Without a usable date, a delivery date is derived from today: Wednesday plus 5
                ' days and Thursday plus 4 both give Monday, and any other day adds 3 days (Friday
                ' gives Monday, Monday gives Thursday).
                dteDate = Now
                Select Case dteDate.DayOfWeek
                    Case DayOfWeek.Wednesday
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 5, dteDate).ToString("yyyyMMdd") & ":102'")
                    Case DayOfWeek.Thursday
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 4, dteDate).ToString("yyyyMMdd") & ":102'")
                    Case Else
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 3, dteDate).ToString("yyyyMMdd") & ":102'")
                End Select
                counter = counter + 1
            End If
        Else
            dteDate = order("tsLieferTermin")
            stream.write("DTM+35:" & dteDate.ToString("yyyyMMdd") & ":102'")
            counter = counter + 1
        End If
        ' TrimTextlength receives 70 and 5 along with a label that is used for messages.
        stream.write("FTX+AAK+1++" & TrimTextlength(order("Konditionen_Skonto_Text_Rechng"), 70, 5, "Konditionen Skonto Text Rechnung") & "'")
        counter = counter + 1
        'Vorbemerkung
        stream.write("FTX+INV+++" & TrimTextlength(order("Texte_Kopftext"), 70, 5, "Vorbemerkungen") & "'")
        counter = counter + 1
        If Not String.IsNullOrEmpty(bestellnummer) Then
            stream.write("RFF+ON:" & bestellnummer & "'")
            RaiseEvent Message("Bestellnummer exportiert", "", LogIcons.Success)
            counter = counter + 1
        Else
            RaiseEvent Message("Die Bestellnummer wurde im Auftrag nicht angegeben", "", LogIcons.Error)
        End If
        ' Index 0 looks up the delivery note through Verweis_weiter_aus_nr among records with
        ' AuftragsKennung 2. Any other index names the free field to read, so index 3 reads
        ' szuserdefined3.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes are doubled so the value stays inside the SQL string literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                counter = counter + 1
                ' The delivery note date is the capture date of the referenced record, written as
                ' DTM+171.
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                counter = counter + 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", LogIcons.Error)
                Return False
            End If
        Else
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                counter = counter + 1
                ' In the free-field case no separate delivery note record is read, so the
                ' invoice's own capture date is used instead.
                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                counter = counter + 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", LogIcons.Error)
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(sEigeneO) Then
            ' GetAdress appends the supplier's address parts after the GLN qualifier "::9".
            stream.write("NAD+SU+" & sEigeneO & "::9" & GetAdress(sEigeneO, "FK_Kunde", False) & "'")
            RaiseEvent Message("Lieferant exportiert", "", LogIcons.Success)
            counter = counter + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(UStID) Then
            stream.write("RFF+VA:" & UStID.Replace(" ", "") & "'")
            counter = counter + 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(Steunummer_ums) Then
            stream.write("RFF+FC:" & Steunummer_ums & "'")
            counter = counter + 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
        End If
        'Renchnungsempfänger
        If Not String.IsNullOrEmpty(sRngsEmpfGLN) Then
            stream.write("NAD+IV+" & sRngsEmpfGLN & "::9'")
            RaiseEvent Message("Rechnungsempfänger exportiert", "", LogIcons.Success)
            counter = counter + 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", LogIcons.Error)
            Return False
        End If
        'RechnungsEmpfängerOderKäufer
        If Not String.IsNullOrEmpty(sRngsEmpfGLN) Then
            ' This repeats the check done just above; because an empty value has already returned
            ' False, the Else branch cannot be reached here.
            stream.write("NAD+BY+" & sRngsEmpfGLN & "::9'")
            counter = counter + 1
        Else
            RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)
        End If
        'warning! works only if there are no multiple warenempfgln
        If order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") And Not order("Texte_Kopftext").ToString.Contains("GLN ") Then
            If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"))) Then
                stream.write("NAD+DP+" & GetAdressFromKopftext(order("Texte_Kopftext")) & "'")
                RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)
                counter = counter + 1
            Else
                RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", LogIcons.Error)
                Return False
            End If
        Else
            'warning! works only if there are no multiple warenempfgln
            If Not String.IsNullOrEmpty(sLieferadresseGLN) Then
                ' Only a 13-digit GLN is written as such; a value of any other length is replaced
                ' by the customer number, as is an empty value.
                If sLieferadresseGLN.Length = 13 Then
                    stream.write("NAD+DP+" & sLieferadresseGLN & "::9'")
                    RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)
                    counter = counter + 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)
                    stream.write("NAD+DP+" & order("KundenNr") & "::9'")
                    RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)
                    counter = counter + 1
                End If
            Else
                stream.write("NAD+DP+" & order("KundenNr") & "::9'")
                RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)
                counter = counter + 1
            End If
        End If
        ' The VAT rate comes from the first position, so every TAX segment in this message carries
        ' that one rate.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & "'") 'wenn nur ein ust-satz?
        counter = counter + 1
        stream.write("CUX+2:EUR:4'")
        counter = counter + 1

        stream.write("PAT+3'")
        counter = counter + 1
        If Not selectedProfile.SpecialCode.Contains("1003") Then
            ' The payment due date is the capture date plus Konditionen_Ziel_Tage, for example 1
            ' March plus 30 days gives 31 March. It is skipped for the special profile code.
            dteDate = order("Datum_erfassung")
            dteDate = dteDate.AddDays(order("Konditionen_Ziel_Tage"))
            stream.write("DTM+13:" & dteDate.ToString("yyyyMMdd") & ":102'")
            counter = counter + 1
        End If
        For Each row As DataRow In orderitems.Rows
            ean = lc.GetValue("SELECT szUserdefined6 FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
            If Not String.IsNullOrEmpty(ean) Then
                If ean.Contains(";") Then
                    ' "9012345678901;12" keeps "9012345678901" as the EAN. The part after the
                    ' semicolon is only checked to see whether it is numeric.
                    Dim eanParts() = Split(ean, ";")
                    ean = eanParts(0)
                    If IsNumeric(eanParts(1).Replace(".", ",")) Then
                        Dim ValueOfVPE As Double = eanParts(1).Replace(".", ",")
                    End If
                End If
            End If
            ' Setting EAN 0 selects the main barcode, 1 to 6 select szUserdefined1 to 6, and
            ' anything else uses the article number. Each branch sets ean, replacing the value
            ' read above.
            Dim barcodetype As String = rw.Read("EAN", 0)
            If barcodetype = "0" Then 'da EAN 0=Hauptbarcode Datensatz
                ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf barcodetype = "1" Or barcodetype = "2" Or barcodetype = "3" Or barcodetype = "4" Or barcodetype = "5" Or barcodetype = "6" Then
                '//               EAN = Freifeld 1
                '(2=freifeld 2, 3 = Freifeld 3, 4 = Freifeld 4, 5=Freifeld 5, 6=Freifeld 6, )
                ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1) & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                If Not String.IsNullOrEmpty(ean) Then
                    If ean.Contains(";") Then
                        Dim eanParts() = Split(ean, ";")
                        ean = eanParts(0)
                        If IsNumeric(eanParts(1).Replace(".", ",")) Then
                            Dim ValueOfVPE As Double = eanParts(1).Replace(".", ",")
                        End If
                    End If
                End If
            Else 'fallback für hauptbarcode, angeblich akzeptiert wenn EAN datenzeile gefehlt
                ' The fallback uses the article number without dashes or surrounding blanks, so "
                ' AB-12-3 " becomes "AB123".
                ean = Replace(row("ArtikelNr").ToString.Trim, "-", "")
            End If
            ' Qualifier EN marks the item number as an EAN, even when the article number is used
            ' in the fallback.
            stream.write("LIN+" & row("szPosNr") & "++" & ean & ":EN'") 'note: positionnr does not need to be a number or linenummer etc. it can be text, but we use numbers
            counter = counter + 1
            stream.write("PIA+1+" & row("ArtikelNr") & ":SA'")
            counter = counter + 1

            ' The description goes to MultiLineTrimTextExpert together with counter, so the IMD
            ' segments it returns are counted by that call, not here.
            stream.write(MultiLineTrimTextExpert("IMD+F++:::", row("Artikel_Bezeichnung"), 5, "'", counter, 2))
            ' Values are converted from comma to point so the decimal separator is a point even
            ' under a culture that writes a comma.
            stream.write("QTY+47:" & Math.Round(row("Artikel_Menge"), 4).ToString.Replace(",", ".") & ":PCE'") 'number of pieces "pack size"? rather qty2?
            counter = counter + 1

            ' The position net after discounts and surcharges is written as MOA+203 and also added
            ' to lineNetTotal for the MOA+79 summary.
            stream.write("MOA+203:" & row("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'") 'positionen preis vor anderungen
            lineNetTotal = lineNetTotal + row("Summen_netto_nach_Aufrab")
            counter = counter + 1

            ' The net unit price is the position net divided by the quantity, rounded to 2 places;
            ' 100 for a quantity of 3 gives 33.33.
            stream.write("PRI+AAA:" & Math.Round(row("Summen_netto_nach_Aufrab") / row("Artikel_Menge"), 2).ToString.Replace(",", ".") & "::LIU'")
            counter = counter + 1

            stream.write("PRI+AAB:" & Math.Round(row("dftArtikelpreisBrutto"), 2).ToString.Replace(",", ".") & "::LIU'") 'price
            counter = counter + 1

            ' The per-line order reference combines the order number and the position number, for
            ' example "4711:10".
            stream.write("RFF+ON:" & bestellnummer & ":" & row("szPosNr") & "'")
            counter = counter + 1

            stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & "'") 'wenn nur ein ust-satz?, TAX+7+VAT+++:::ust'
            counter = counter + 1

            ' Discount amount is price times quantity times percent / 100; 10.00 × 5 × 20 / 100
            ' gives 10.00 in MOA+8.
            If row("Summen_rabatt_proz") > 0 Then
                stream.write("ALC+A++++DI'")
                counter = counter + 1

                stream.write("PCD+3:" & Math.Round(row("Summen_rabatt_proz"), 2).ToString.Replace(",", ".") & "'")
                counter = counter + 1

                stream.write("MOA+8:" & Math.Round(row("Summen_preis") * CDbl(row("Artikel_Menge")) * row("Summen_rabatt_proz") / 100, 2).ToString.Replace(",", ".") & "'")
                counter = counter + 1
            End If
            RaiseEvent Message("Artikel " & row("ArtikelNr") & " exportiert", "", LogIcons.Success)
        Next

        RaiseEvent Message("alle Artikel exportiert", "", LogIcons.Success)

        ' UNS+S separates the detail section from the summary section that follows.
        stream.write("UNS+S'")
        counter = counter + 1

        'MOA_79
        stream.write("MOA+79:" & lineNetTotal.ToString.Replace(",", ".") & "'")
        counter = counter + 1

        'MOA_125 'SummeNullsteuersatz nicht in der Datenbank
        stream.write("MOA+125:" & (order("Summen_abschlag_forderung") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        counter = counter + 1

        'MOA_77
        stream.write("MOA+77:" & order("Summen_abschlag_forderung").ToString.Replace(",", ".") & "'") 'moa_8+moa+125
        counter = counter + 1

        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & "'") 'wenn nur ein ust-satz?
        counter = counter + 1

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        counter = counter + 1

        ' A header discount above zero adds an allowance segment with its amount.
        If order("Konditionen_Rabatt") > 0 Then
            stream.write("ALC+A++++DI'")
            counter = counter + 1
            stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
            counter = counter + 1
        End If

        ' Positions of type 3 or 33 under AuftragsKennung 3 are summed as a charge. The same query
        ' runs twice, once for the test and once for the amount.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'") > 0 Then
            stream.write("ALC+C++++FC'")
            counter = counter + 1

            stream.write("MOA+8:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp IN (3,33) AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "'").ToString.Replace(",", ".") & "'")
            counter = counter + 1
        End If

        ' counter + 1 includes UNT itself; a counter of 40 is written as 41.
        stream.write("UNT+" & (counter + 1) & "+" & order("SheetNr") & "'")
        ' UNZ reports one message and repeats the interchange reference SheetNr + 1 from UNB.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True
    End Function


End Class
