' Writes one EANCOM INVOIC interchange for a single invoice to the shared stream. It writes the
' UNB header, the UNH message start, the dates and references, the party NADs, the header tax and
' currency, one LIN group per item row, and then the UNS summary amounts and the UNT/UNZ trailers.
' Values come from the order row, its item table, GLNs resolved through GetGLN, and database
' lookups through lc. segmentCount is incremented after every segment written inside the message,
' so the UNT segment can report the total. When a required reference, party GLN or item EAN is
' missing, a Message event is raised and False is returned.
Imports System.IO
Imports RenriRel.Extensions
Imports RenriRel.SSH

Partial Public Class EDI

    ''' <summary>
    ''' Returns True only when every segment through UNZ was written; any earlier Return False stops
    ''' output at that point.
    ''' </summary>
    Private Function WriteInvoicePOCO(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean
        ' Takes the tax number of the tax office whose type is 'Umsatzsteuer' and removes its
        ' spaces, so that RFF+FC carries it compactly.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim Euid As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        ' Each GLN is resolved from the order and the RG row by role; only the end-recipient call
        ' on 15 passes a non-empty last argument, WarenempfGLN.
        Dim WarenempfGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim ownGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim RechnungsEmpfGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim WarenEndempfGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenempfGLN)
        Dim KäuferGLN As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Counts segments from UNH onward; UNB is written before this counter is used and is never
        ' added to it.
        Dim segmentCount As Integer = 0

        'UNB
        If Not String.IsNullOrEmpty(ownGLN) And ownGLN.Length = 13 Then
            ' The interchange control reference is SheetNr + 1 (+ binds before &), for example 41
            ' gives 42, which UNZ repeats on 252; UNH and UNT use SheetNr itself. When the own GLN
            ' is not 13 characters, only a message is raised here and writing continues until the
            ' supplier NAD check returns False.
            stream.write("UNB+UNOC:3+" & ownGLN & ":14+" & RechnungsEmpfGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'UNH
        stream.write("UNH+" & order.Item("SheetNr") & "+INVOIC:D:96A:UN:EAN008'")
        segmentCount += 1

        'BGM
        stream.write("BGM+380+" & order.Item("AuftragsNr") & "+9'")
        segmentCount += 1

        'DTM Erstelldatum
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        'DTM Lieferdatum
        Dim liefTerm As Date = order.Item("tsLieferTermin")
        ' Qualifier 35 writes the order's delivery date in CCYYMMDD (format 102).
        stream.write("DTM+35:" & liefTerm.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        ' The order-number reference and its date (qualifier 171, the order's capture date) are
        ' written only when BestellNr is filled.
        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
            stream.write("RFF+ON:" & order.Item("BestellNr") & "'")
            segmentCount += 1

            'Bestelldatum
            stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
        End If


        ' The combo selects the delivery-note source: index 0 looks up the linked order whose
        ' SheetNr equals Verweis_weiter_aus_nr, and any other index n reads column szuserdefined n
        ' of this order, for example 2 gives szuserdefined2.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            'export anhand der Auftragsnummer
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                ' The AuftragsNr of the linked record becomes the DQ delivery-note reference.
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentCount += 1

                ' The reference date is that linked record's capture date, not this invoice's.
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order.Item("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            ' Without a free-field value there is no delivery-note reference, so the invoice is
            ' abandoned.
            If Not String.IsNullOrEmpty(order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order.Item("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentCount += 1

                ' In the free-field case the date is this order's own capture date.
                stream.write("DTM+171:" & CDate(order.Item("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentCount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        'NAD Lieferant
        If Not String.IsNullOrEmpty(ownGLN) And ownGLN.Length = 13 Then
            ' The supplier party carries the own GLN with code list qualifier 9, followed by the
            ' address text built by GetAdress from FK_Kunde.
            stream.write("NAD+SU+" & ownGLN & "::9" & GetAdress(ownGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'NAD Käufer
        If RechnungsEmpfGLN.Length = 13 Then
            ' The buyer party (BY) is written with the invoice recipient's GLN, the same GLN as
            ' the IV party below.
            stream.write("NAD+BY+" & RechnungsEmpfGLN & "::9" & GetAdress(RechnungsEmpfGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Käufer GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'NAD Rechnungsempfänger
        If RechnungsEmpfGLN.Length = 13 Then
            stream.write("NAD+IV+" & RechnungsEmpfGLN & "::9" & GetAdress(RechnungsEmpfGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'NAD Lieferort (effektiver Warenempfänger)
        If WarenEndempfGLN.Length = 13 Then
            ' The delivery location uses WarenEndempfGLN, which was requested with the delivery
            ' party's GLN as its last argument on 15.
            stream.write("NAD+SN+" & WarenEndempfGLN & "::9" & GetAdress(WarenEndempfGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("abweichende Lieferort GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'NAD Warenempfänger
        If WarenempfGLN.Length = 13 Then
            stream.write("NAD+DP+" & WarenempfGLN & "::9" & GetAdress(WarenempfGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Filial GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        'RFF IDs Vat
        If Not String.IsNullOrEmpty(Euid) Then
            ' The VAT ID is optional: a missing one only logs a message, and its spaces are
            ' removed before writing.
            stream.write("RFF+VA:" & Euid.Replace(" ", "") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'RFF Steuernummer
        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'TAX
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "+S'")
        segmentCount += 1

        'CUX
        stream.write("CUX+2:EUR:4'")
        segmentCount += 1

        Dim posNr As Integer = 1
        Dim ean As String

        For Each item As DataRow In orderitems.Rows
            ' The profile's EAN setting picks the barcode source. Index 1 of the same setting
            ' names the article free-field number, which is used in the column name for the AS
            ' cases.
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ' As the fallback, the article number itself is used with its dashes removed,
                    ' for example "400-123-45" gives "40012345".
                    ean = Replace(item.Item("ArtikelNr").ToString.Trim, "-", "")
            End Select


            'LIN
            If selectedProfile.ItemPosNrAusDatei Then
                ' The position number comes either from the item's szPosNr or from the running
                ' counter posNr.
                stream.write("LIN+" & item.Item("szPosNr") & "++" & ean & ":EN'")
            Else
                stream.write("LIN+" & posNr & "++" & ean & ":EN'")
            End If

            segmentCount += 1

            ' The check runs after the LIN segment has already been written, so an empty EAN
            ' leaves that LIN in the stream before the method returns False.
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & item.Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' The buyer's article number (PIA ... BP) is written only when the profile enables it
            ' and the article's free field is non-empty; the same query runs again to get the
            ' value.
            If selectedProfile.ItemNrFreifeldChk And Not String.IsNullOrEmpty(lc.GetValue("SELECT szuserdefined" & selectedProfile.ItemNrFreifeldIdx & " FROM FK_Artikel WHERE ArtikelNr = '" & item.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                stream.write("PIA+1+" & lc.GetValue("SELECT szuserdefined" & selectedProfile.ItemNrFreifeldIdx & " FROM FK_Artikel WHERE ArtikelNr = '" & item.Item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":BP'")
                segmentCount += 1
            End If
            'primäre Artikelnummer
            stream.write("PIA+1+" & item.Item("ArtikelNr") & ":SA'")
            segmentCount += 1

            'IMD Artikelbezeichnung
            stream.write(MultiLineTrimText("IMD+A++:::", item.Item("Artikel_Bezeichnung"), "'", segmentCount))

            'QTY Menge
            stream.write("QTY+47:" & item.Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount += 1

            'MOA Preis nach Aufrabattierung
            stream.write("MOA+203:" & item.Item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            segmentCount += 1

            'PRI Preis nach Aufrabattierung
            stream.write("PRI+AAA:" & Math.Round(item.Item("Summen_netto_nach_Aufrab") / item.Item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1

            '"ALC+A+1++1+DI'                | Rabattgruppe, Rabattfolge 1, Rabattprozentsatz, Rabattsatz
            ', Gruppen-Code (Rabatt)
            '"PCD+3:-10,00'                 | Rabattprozentsatz
            '"MOA+8:-0,80'                  | Rabattbetrag
            If item.Item("Summen_netto_nach_Aufrab") <> item.Item("Summen_netto") Or item.Item("Summen_rabatt_proz") + item.Item("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                segmentCount += 1

                stream.write("PCD+3:" & Math.Round(((1 - (item.Item("Summen_netto_nach_Aufrab") / (item.Item("Artikel_Menge") * item.Item("dftArtikelpreisNetto")))) * 100), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1

                stream.write("MOA+8:" & Math.Round((item.Item("dftArtikelpreisNetto") * item.Item("Artikel_Menge")) - item.Item("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1

                stream.write("MOA+25:" & Math.Round((item.Item("dftArtikelpreisNetto") * item.Item("Artikel_Menge")), 2).ToString.Replace(",", ".") & "'")
                segmentCount += 1
            End If


            ' Item TAX appends ".00" to the rate, so 19 becomes 19.00, while the header TAX on 141
            ' writes the rate unchanged.
            stream.write("TAX+7+VAT+++:::" & item.Item("Summen_ust_proz") & ".00'")
            segmentCount += 1

            ' posNr advances for every item, even when file position numbers are used.
            posNr += 1
        Next


        ' UNS+S ends the detail section; the MOA segments after it are invoice totals.
        stream.write("UNS+S'")
        segmentCount += 1

        'MOA Wert der delivery
        stream.write("MOA+125:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1

        'MOA Wert der delivery nach Rabatt
        stream.write("MOA+79:" & (order.Item("Summen_netto_haupt") - order.Item("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1

        'Mwst + Wert nach Abzug des Rabatts
        stream.write("MOA+77:" & order.Item("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1

        'Gesamt Rabatt
        stream.write("MOA+131:-" & order.Item("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
        segmentCount += 1

        'Gesamt Mwst
        stream.write("MOA+124:" & order.Item("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        segmentCount += 1

        ' The UNT count is every segment from UNH through the last MOA, plus one for UNT itself.
        ' UNB and UNZ are outside the message and are not counted, so any segment added between
        ' UNH and UNT must also increment segmentCount.
        stream.write("UNT+" & segmentCount + 1 & "+" & order.Item("SheetNr") & "'")
        ' The UNZ message count is always 1, and its control reference must match the SheetNr + 1
        ' written in UNB.
        stream.write("UNZ+1+" & order.Item("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
