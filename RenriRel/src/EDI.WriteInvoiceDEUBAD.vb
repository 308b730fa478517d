' Builds one EDIFACT INVOIC interchange for a single order and writes it segment by segment to the
' class's stream. The order row, its position rows and the selected profile decide the content.
' Parties come from GetGLN and addresses from the GetAdress helpers, while further values are read
' from the database through lc. Segments go out in a fixed order: envelope and header, then
' parties, then one group per position, then the summary and the trailers. A running counter of
' message segments feeds the UNT trailer, so every segment written between UNH and UNT has to be
' counted.
Imports RenriRel.Main
Imports System.IO
Imports RestSharp

Partial Public Class EDI


#Region "Export"

    ''' <summary>
    ''' Returns True once UNZ is written. It returns False on any abort, and segments written before
    ''' that return have already gone to stream. The caller must supply at least one position row,
    ''' because several steps read orderitems.Rows(0).
    ''' </summary>
    Private Function WriteInvoiceDEUBAD(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean


        ' Sum of every position's Summen_netto, built up in the position loop. It is used
        ' unrounded for MOA+79 and as the base of MOA+56.
        Dim Summennetto As Double

        Dim Steuernummer As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' The VAT ID comes from the company row with lID_Firma 1. If it is empty, RFF+VA is left
        ' out and the export carries on.
        Dim UStID As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim Warenempfänger As String = GetGLN(order, RG, GLNTyp.Warenempf)
        Dim Lieferant As String = GetGLN(order, RG, GLNTyp.Eigene)
        Dim Rechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        Dim Warenendempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, Warenempfänger)
        Dim Käufer As String = GetGLN(order, RG, GLNTyp.Käufer)
        ' Counts segments from UNH onward only. UNB and UNZ belong to the envelope and are not
        ' counted.
        Dim segmentCount = 0
        Dim Bestellnummer = ""
        Dim Referenz = ""
        ' One variable is reused for every date in the message: invoice date, delivery date, and
        ' the dates of the preceding orders.
        Dim DatumAb As Date

        ' The order number is taken from the first source that yields one. First comes the text
        ' after "B?:" in the profile's free field, cut at ";". Next comes the whole free field,
        ' trimmed. Next comes the part of the first position's szPosNr before ":". Last, the user
        ' is asked for it. For example, "X B?:4711;Y" gives 4711, and a szPosNr of "4711:10" gives
        ' 4711.
        If selectedProfile.OrderRFFAFFChk Then
            If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                Dim purchase As String = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString()
                purchase = purchase.Substring(purchase.IndexOf("B?:") + 3)
                If purchase.Contains(";") Then
                    Bestellnummer = purchase.Substring(0, purchase.IndexOf(";"))
                Else
                    Bestellnummer = purchase
                End If
            Else
                If Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString) Then
                    Bestellnummer = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Trim
                Else
                    If orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                        Bestellnummer = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))
                    Else
                        RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", frmTransferImport.LogIcons.Info)
                        ' An empty answer or a cancelled prompt stops the export before anything
                        ' is written.
                        Bestellnummer = InputBox("Bestellnummer von Rechnung " & order("AuftragsNr") & ": ", "Eingabe Bestellnummer")
                        If String.IsNullOrEmpty(Bestellnummer) Then
                            RaiseEvent Message("die Bestellnummer wird nicht angegeben, Abbruch", "", frmTransferImport.LogIcons.Error)
                            Return False
                        End If
                    End If
                End If
            End If
        Else
            Bestellnummer = order("BestellNr")
        End If


        ' UNB is written only when the own GLN is known. Without it, the error is logged here and
        ' the export stops later at NAD+SU.
        If Not String.IsNullOrEmpty(Lieferant) Then
            ' Both branches write the same UNB. Under special code 1003, the invoice recipient is
            ' additionally replaced by the final goods recipient, and NAD+IV below uses that
            ' value.
            If selectedProfile.SpecialCode.Contains("1003") Then

                ' The interchange reference is SheetNr + 1, and UNZ repeats the same value. For
                ' example, SheetNr 500 gives 501 in both segments.
                stream.write("UNB+UNOC:3+" & Lieferant & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                Käufer = Warenendempfänger
                Rechnungsempfänger = Warenendempfänger

            Else
                stream.write("UNB+UNOC:3+" & Lieferant & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")

            End If

        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The message reference is SheetNr itself, and UNT must repeat it.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:96B:UN:ITEK35'")
        segmentCount += 1
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentCount += 1

        DatumAb = order("Datum_erfassung")
        stream.write("DTM+3:" & DatumAb.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        ' With delivery dates enabled, a date in the free field that is more than one month in the
        ' past aborts the export. A value that is not a date falls back to a computed date
        ' instead.
        If selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                DatumAb = order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                If DatumAb < Now.AddMonths(-1) Then
                    RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich ein falsches Anlieferdatum", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
                stream.write("DTM+35:" & DatumAb.ToString("yyyyMMdd") & ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich kein Anlieferdatum", "", frmTransferImport.LogIcons.Exclamation)
                DatumAb = Now
                ' The fallback adds 5 days on a Wednesday, 4 on a Thursday and 3 otherwise.
                ' Wednesday and Thursday therefore both land on the following Monday, Monday gives
                ' Thursday, and Friday gives Monday.
                Select Case DatumAb.DayOfWeek
                    Case DayOfWeek.Wednesday
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 5, DatumAb).ToString("yyyyMMdd") & ":102'")
                    Case DayOfWeek.Thursday
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 4, DatumAb).ToString("yyyyMMdd") & ":102'")
                    Case Else
                        stream.write("DTM+35:" & DateAdd(DateInterval.Day, 3, DatumAb).ToString("yyyyMMdd") & ":102'")
                End Select
                segmentCount += 1
            End If

        Else
            ' Without delivery dates no DTM+35 is written. DatumAb is only reset here.
            DatumAb = Now
        End If

        ' A payment terms text is required. If it is missing, the export stops.
        If Not String.IsNullOrEmpty(order("Konditionen_Skonto_Text_Rechng")) Then
            stream.write("FTX+OSI++HAE::89+" & TrimTextlength(UmlauteTauschen(order("Konditionen_Skonto_Text_Rechng"), True), 70, 5, "Konditionen Skonto Text Rechnung") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("kein Text für Zahlungsbedingung angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' Only the header text before the first blank line is sent. For example, "Text A" + CRLF
        ' CRLF + "Lieferadresse?:..." sends just "Text A".
        stream.write("FTX+INV+++" & TrimTextlength(UmlauteTauschen(Split(order("Texte_Kopftext"), vbCrLf & vbCrLf)(0), True), 70, 5, "Vorbemerkungen") & "'")
        segmentCount += 1

        ' NAD+SU is mandatory, so a missing own GLN ends the export here.
        If Not String.IsNullOrEmpty(Lieferant) Then
            stream.write("NAD+SU+" & Lieferant & "::ZZZ" & GetAdress(Lieferant) & "'")
            RaiseEvent Message("Lieferant exportiert", "", frmTransferImport.LogIcons.Success)
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(UStID) Then
            stream.write("RFF+VA:" & UStID.Replace(" ", "") & "'")
            RaiseEvent Message("UstID exportiert", "", frmTransferImport.LogIcons.Success)
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' If no invoice recipient GLN is found, the sender from the profile's free field is used
        ' instead. Only when both are empty does the export stop.
        If Not String.IsNullOrEmpty(Rechnungsempfänger) Then
            stream.write("NAD+IV+" & Rechnungsempfänger & "::9" & GetAdress(Rechnungsempfänger) & "'")
            RaiseEvent Message("Rechnungsempfänger exportiert", "", frmTransferImport.LogIcons.Success)
            segmentCount += 1
        Else
            If Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
                stream.write("NAD+IV+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & "::9" & GetAdress(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) & "'")
                RaiseEvent Message("Rechnungsempfänger exportiert", "", frmTransferImport.LogIcons.Success)
                segmentCount += 1
            Else
                RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        ' Only a 13-character value is sent as a GLN with code list qualifier 9. Anything else,
        ' including an empty value, falls back to the customer number with qualifier ZZZ and the
        ' address looked up by that number.
        If Not String.IsNullOrEmpty(Warenempfänger) Then
            If Warenempfänger.Length = 13 Then
                stream.write("NAD+WS+" & Warenempfänger & "::9" & GetAdress(Warenempfänger) & "'")
                segmentCount += 1
            Else
                RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr")) & "'")
                segmentCount += 1
            End If
        Else
            stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr")) & "'")
            segmentCount += 1
        End If

        ' A delivery address in the header text takes precedence over the final goods recipient.
        ' NAD+ST is written only when the goods recipient is known and the built segment does not
        ' already contain "+" followed by that GLN and ":". In other words, it is skipped when the
        ' delivery party is the goods recipient. If the address cannot be read, only an error is
        ' logged.
        If order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Then
            If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), False)) Then
                If Not GetAdressFromKopftext(order("Texte_Kopftext"), True).Contains("+" & Warenempfänger & ":") And Not String.IsNullOrEmpty(Warenempfänger) Then
                    stream.write("NAD+ST+" & GetAdressFromKopftext(order("Texte_Kopftext"), True) & "'")
                    segmentCount += 1
                End If
            Else
                RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            ' Same 13-character rule as for NAD+WS, applied to the final goods recipient.
            If Not String.IsNullOrEmpty(Warenendempfänger) Then
                If Warenendempfänger.Length = 13 Then
                    stream.write("NAD+ST+" & Warenendempfänger & "::9" & GetAdress(Warenendempfänger) & "'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                    stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr")) & "'")
                    segmentCount += 1
                End If
            Else
                stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" & GetAdressFromKundenNr(order("KundenNr")) & "'")
                segmentCount += 1
            End If
        End If

        stream.write("CUX+2:EUR'")
        segmentCount += 1

        ' Each position yields one LIN group with description, quantity, delivery date, prices,
        ' references and allowances. The segmentCount is raised for each segment written.
        For Each posrow As DataRow In orderitems.Rows
            Dim GTIN As String
            Dim Verweis_weiter_aus_nr As String
            Dim Verweis_weiter_aus_nr_2 As String
            ' The EAN setting picks the GTIN source. "0" uses the main barcode. "1" to "6" use the
            ' user-defined article field numbered by the second EAN value. Anything else uses the
            ' article number with hyphens removed, so "AB-12-3" becomes "AB123". Single quotes are
            ' doubled to keep the SQL literal intact.
            Dim eanSource As String = rw.Read("EAN", 0)
            If eanSource = "0" Then
                GTIN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & posrow("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                GTIN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1) & " FROM FK_Artikel WHERE ArtikelNr = '" & posrow("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                GTIN = Replace(posrow("ArtikelNr").ToString.Trim, "-", "")
            End If

            stream.write("LIN+" & posrow("szPosNr") & "++" & GTIN & ":MF'")
            segmentCount += 1
            stream.write(MultiLineTrimTextExpert("IMD+++SP:::", UmlauteTauschen(posrow("Artikel_Bezeichnung"), True), 5, "'", segmentCount, 2))
            stream.write(MultiLineTrimTextExpert("IMD+++ZU:::", UmlauteTauschen(posrow("PosText"), True), 5, "'", segmentCount, 8))
            ' The decimal comma is turned into a dot, so "2,5" is sent as 2.5.
            stream.write("QTY+12:" & posrow("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount += 1
            ' Repeats the header delivery-date logic for each position. Every LIN group therefore
            ' gets its own DTM+35, and a bad date in the free field aborts the export here as
            ' well.
            If selectedProfile.DeliveryDateChk Then
                If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                    DatumAb = order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                    If DatumAb < Now.AddMonths(-1) Then
                        RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich ein falsches Anlieferdatum", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                    stream.write("DTM+35:" & DatumAb.ToString("yyyyMMdd") & ":102'")
                    segmentCount += 1
                Else
                    RaiseEvent Message("im Freifeld " & selectedProfile.DeliveryDateFreifeld & " befindet sich kein Anlieferdatum", "", frmTransferImport.LogIcons.Exclamation)
                    DatumAb = Now
                    Select Case DatumAb.DayOfWeek
                        Case DayOfWeek.Wednesday
                            stream.write("DTM+35:" & DateAdd(DateInterval.Day, 5, DatumAb).ToString("yyyyMMdd") & ":102'")
                        Case DayOfWeek.Thursday
                            stream.write("DTM+35:" & DateAdd(DateInterval.Day, 4, DatumAb).ToString("yyyyMMdd") & ":102'")
                        Case Else
                            stream.write("DTM+35:" & DateAdd(DateInterval.Day, 3, DatumAb).ToString("yyyyMMdd") & ":102'")
                    End Select
                    segmentCount += 1
                End If
            Else
                DatumAb = Now
            End If
            Summennetto += posrow("Summen_netto")
            ' The net unit price is derived from the position total. For example, 119.97 / 3 gives
            ' 39.99, rounded to 2 decimals. The gross price in PRI+GRP is sent unchanged.
            stream.write("PRI+NTP:" & Math.Round(posrow("Summen_netto") / CDbl(posrow("Artikel_Menge")), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1
            stream.write("PRI+GRP:" & posrow("Summen_preis").ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1
            ' Every position repeats the order number found at the start.
            stream.write("RFF+VN:" & Bestellnummer & "'")
            segmentCount += 1

            ' Follows the preceding-order link two steps back. The order two steps back supplies
            ' the date for DTM+4. The order one step back supplies RFF+AAJ and its date for DTM+2.
            Verweis_weiter_aus_nr = lc.GetValue("SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE SheetNr = '" & order("SheetNr") & "'")

            Verweis_weiter_aus_nr_2 = lc.GetValue("SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE SheetNr = '" & Verweis_weiter_aus_nr & "'")

            DatumAb = lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & Verweis_weiter_aus_nr_2 & "'")

            stream.write("DTM+4:" & DatumAb.ToString("yyyyMMdd") & ":102'")
            segmentCount += 1

            stream.write("RFF+LI:" & posrow("szPosNr") & "'")
            segmentCount += 1

            DatumAb = lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & Verweis_weiter_aus_nr & "'")
            stream.write("RFF+AAJ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & Verweis_weiter_aus_nr & "'") & "'")
            segmentCount += 1

            stream.write("DTM+2:" & DatumAb.ToString("yyyyMMdd") & ":102'")
            segmentCount += 1

            stream.write("RFF+FI:" & posrow("szPosNr") & "'")
            segmentCount += 1

            ' A discount produces two allowance groups. The first is a factor, (100 - p) / 100
            ' rounded to 4 places, so 15 % gives 0.85. The second is the percentage with its
            ' amount: gross price × quantity × p / 100, so 20.00 × 3 × 15 / 100 gives 9.00.
            ' Without a discount, only the factor 1 is sent.
            If posrow("Summen_rabatt_proz") > 0 Then

                stream.write("ALC+A++++SF'")
                segmentCount += 1
                Dim faktor As Double = Math.Round((100 - posrow("Summen_rabatt_proz")) / 100, 4)
                stream.write("PCD+1:" & faktor.ToString.Replace(",", ".") & "'")
                segmentCount += 1

                stream.write("ALC+A++++DI'")
                segmentCount += 1
                stream.write("PCD+3:" & Math.Round(posrow("Summen_rabatt_proz"), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1
                stream.write("MOA+8:" & Math.Round(posrow("Summen_preis") * CDbl(posrow("Artikel_Menge")) * posrow("Summen_rabatt_proz") / 100, 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1
            Else

                stream.write("ALC+A++++SF'")
                segmentCount += 1
                stream.write("PCD+1:1'")
                segmentCount += 1
            End If

            RaiseEvent Message("Artikel " & posrow("ArtikelNr") & " exportiert", "", frmTransferImport.LogIcons.Success)

        Next
        RaiseEvent Message("alle Artikel exportiert", "", frmTransferImport.LogIcons.Success)

        ' From here on the summary section follows the last position group.
        stream.write("UNS+S'")
        segmentCount += 1
        stream.write("MOA+79:" & Summennetto.ToString.Replace(",", ".") & "'")
        segmentCount += 1

        ' The line total after the header discount. For example, 500 − 25 gives 475.
        stream.write("MOA+56:" & (Summennetto - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1
        ' Taxable amount = total claim − total VAT. For example, 565.25 − 90.25 gives 475.00.
        stream.write("MOA+125:" & (order("Summen_abschlag_forderung") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1


        stream.write("MOA+9:" & order("Summen_abschlag_forderung").ToString.Replace(",", ".") & "'")
        segmentCount += 1

        ' The tax rate is taken from the first position only, so the whole invoice is declared at
        ' one rate.
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz") & "'")
        segmentCount += 1
        stream.write("MOA+150:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1
        ' A header discount gets its own allowance segment only when it is above zero.
        If order("Konditionen_Rabatt") > 0 Then
            stream.write("ALC+A++++DI'")
            segmentCount += 1
            stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
            segmentCount += 1
        End If
        ' A charge segment is added when positions of this order, with AuftragsKennung 3, whose
        ' article is in the list from FormatArtikelStringSybase, have a positive net sum. The same
        ' query is run again to fill MOA+8.
        If lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE ArtikelNr IN ('" & frmTransferEDIExport.FormatArtikelStringSybase() & "') AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr") & "'") > 0 Then
            stream.write("ALC+C++++FC'")
            segmentCount += 1
            stream.write("MOA+8:" & lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE ArtikelNr IN ('" & frmTransferEDIExport.FormatArtikelStringSybase() & "') AND AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr") & "'").ToString.Replace(",", ".") & "'")
            segmentCount += 1
        End If
        ' The UNT segment count includes UNT itself, hence segmentCount + 1. Every segment from UNH
        ' onward must raise segmentCount, or the count is off; the IMD lines hand segmentCount to their
        ' helper instead of raising it here.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' One message per interchange. The reference must match the SheetNr + 1 written in UNB.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True


    End Function

#End Region

End Class
