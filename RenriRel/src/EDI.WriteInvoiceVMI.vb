' Writes one EANCOM INVOIC message for an order into stream: interchange and message headers,
' invoice references, parties, tax, currency and payment terms, then one line group per order
' item, and summary totals. GLNs come from GetGLN, party addresses from GetAdress or
' GetAdressFromLieferschein, and company tax data and barcodes from lc queries. The counter zeile
' tracks segments so that UNT can state the message's segment count. On missing mandatory data it
' raises Message and returns False; segments already written are left in stream.
Imports RenriRel.clsDRABERIXBase
Imports System.Web

Imports RenriRel.clsDRABERIXBase.FileDirectory
Imports RenriRel.clsDRABERIXBase.AppPath
Imports System.Data.Common

Partial Public Class EDI

    ''' <summary>
    ''' order supplies header fields and totals, orderitems the positions, and RG feeds the GLN
    ''' lookups and the buyer's VAT reference; the result is True only when the full message
    ''' including UNZ was written.
    ''' </summary>
    Private Function WriteInvoiceVMI(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow, ByVal possum As DataTable) As Boolean

        Dim Steuernr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' The company's EU VAT ID comes from the LX_FIRMA row with ID 1 and is later written,
        ' without spaces, as the supplier's RFF+VA.
        Dim UstNr As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim IKNR As String = ""

        ' Each later lookup receives an earlier result as its last argument: delivery party gets
        ' the invoice recipient's GLN, final recipient gets the delivery party's.
        Dim RE_GlnNr As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim WE_GlnNr As String = GetGLN(order, RG, GLNTyp.Warenempf, RE_GlnNr)
        Dim EG_GlnNr As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim WEE_GlnNr As String = GetGLN(order, RG, GLNTyp.Warenendempf, WE_GlnNr)
        Dim Kaufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EAN As String

        ' zeile counts segments from UNH on; UNB is not counted, and UNT adds one for itself.
        Dim zeile As Integer = 0
        Dim posinrechnung As Integer = 1
        ' UNB is only written for a 13-character own GLN; otherwise processing continues here and
        ' aborts later at the NAD+SU check.
        If Not String.IsNullOrEmpty(EG_GlnNr) And EG_GlnNr.Length = 13 Then
            ' The interchange reference is SheetNr plus one, e.g. 4711 becomes 4712, and UNZ
            ' repeats the same expression so both match.
            stream.write("UNB+UNOC:3+" & EG_GlnNr & ":14+" & RE_GlnNr & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The message reference is SheetNr itself and is repeated in UNT.
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN008'")
        zeile += 1

        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        zeile += 1

        Dim rgdat As Date = order("Datum_erfassung")
        ' Qualifier 102 marks the CCYYMMDD format produced by the yyyyMMdd pattern.
        stream.write("DTM+137:" & rgdat.ToString("yyyyMMdd") & ":102'")
        zeile += 1

        Dim lieftdat As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & lieftdat.ToString("yyyyMMdd") & ":102'")
        zeile += 1

        stream.write("FTX+AAK+1+ST1+Es ergeben sich Entgeltminderungen aufgrund von Rabatt- und Bonusvereinbarungen'")
        zeile += 1

        ' The address string's last element is the country code; any recipient whose address does
        ' not end in "+DE" gets the intra-community supply note.
        If Not GetAdress(RE_GlnNr, "FK_Kunde", False).EndsWith("+DE") Then
            stream.write("FTX+REG+1+IGL'")
            zeile += 1
        End If

        ' The order number is written twice, as VN and ON reference, each dated with the capture
        ' date.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+VN:" & order("BestellNr") & "'")
            zeile += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            zeile += 1

            stream.write("RFF+ON:" & order("BestellNr") & "'")
            zeile += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            zeile += 1

        End If
        ' The combo index chooses the delivery-note reference: 0 looks up the linked record with
        ' AuftragsKennung 2, 7 writes no DQ reference, and any other index reads the field
        ' szuserdefined plus that index, e.g. 3 reads szuserdefined3.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes are doubled so the value stays inside the SQL string literal.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                zeile += 1
                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                zeile += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 7 Then

        Else

            ' A missing free-field value only logs an Info message and the invoice continues
            ' without RFF+DQ, unlike index 0, which aborts.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                zeile += 1

                stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                zeile += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Info)
            End If
        End If


        If RE_GlnNr.Length > 0 Then
            ' Buyer and invoicee both use the invoice recipient's GLN and address; the RFF+VA
            ' written between them belongs to the buyer party group.
            stream.write("NAD+BY+" & RE_GlnNr & "::9" & GetAdress(RE_GlnNr, "FK_Kunde", False) & "'")
            zeile += 1
            If Not String.IsNullOrEmpty(RG("Kontierung_EG_ID_Nr")) Then
                stream.write("RFF+VA:" & RG("Kontierung_EG_ID_Nr") & "'")
                zeile += 1
            End If
            stream.write("NAD+IV+" & RE_GlnNr & "::9" & GetAdress(RE_GlnNr, "FK_Kunde", False) & "'")
            zeile += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If WE_GlnNr.Length > 0 Then
            stream.write("NAD+DP+" & WE_GlnNr & "::9" & GetAdress(WE_GlnNr, "FK_Kunde", False) & "'")
            zeile += 1
        Else
            ' Without a delivery GLN the address is taken from the linked delivery note and
            ' written with code ZZZ instead of a GLN; if no such note exists, the invoice aborts.
            If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
                RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", frmTransferImport.LogIcons.Info)

                stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) & "'")
                zeile += 1
                RaiseEvent Message("Lieferadresse exportiert", "", frmTransferImport.LogIcons.Success)
            Else
                RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

        End If


        If Not String.IsNullOrEmpty(EG_GlnNr) And EG_GlnNr.Length = 13 Then
            stream.write("NAD+SU+" & EG_GlnNr & "::9" & GetAdress(EG_GlnNr, "FK_Kunde", False) & "'")
            zeile += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("RFF+YC1:118950'")
        zeile += 1
        If Not String.IsNullOrEmpty(UstNr) Then
            stream.write("RFF+VA:" & UstNr.Replace(" ", "") & "'")
            zeile += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(Steuernr) Then

        End If

        ' The header tax rate is taken from the first item only, so an empty orderitems table
        ' fails here; decimal commas become dots, e.g. "19,00" becomes "19.00".
        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0)("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
        zeile += 1
        stream.write("CUX+2:EUR:4'")
        zeile += 1
        stream.write("PAT+3'")
        zeile += 1
        ' The due date is the capture date plus Konditionen_Ziel_Tage days, e.g. plus 30; profiles
        ' whose SpecialCode contains "1003" omit it.
        If Not Main.selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("DTM+13:" & CDate(order("Datum_erfassung")).AddDays(order("Konditionen_Ziel_Tage")).ToString("yyyyMMdd") & ":102'")
            zeile += 1
        End If
        Dim posnr As Integer = 1
        For Each item As DataRow In orderitems.Rows
            ' The first EAN setting selects the source; for the AS types the second setting
            ' supplies the szUserdefined column suffix, otherwise the article number with hyphens
            ' removed is used, e.g. "40-123" becomes "40123".
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")

                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    EAN = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' The LIN number is either the file's szPosNr or the running counter posnr.
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & item("szPosNr") & "++" & EAN & ":SRV'")
            Else
                stream.write("LIN+" & posnr & "++" & EAN & ":SRV'")
            End If
            zeile += 1
            ' The check follows the LIN write, so an aborted message already contains a LIN with
            ' an empty code.
            If String.IsNullOrEmpty(EAN) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & item("ArtikelNr") & ":SA'")
            zeile += 1
            ' zeile is handed to MultiLineTrimText and not incremented here, unlike the other
            ' segment writes.
            stream.write(MultiLineTrimText("IMD+A++:::", item("Artikel_Bezeichnung"), "'", zeile))
            stream.write("QTY+47:" & item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            zeile += 1
            stream.write("MOA+203:" & item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'")
            zeile += 1
            ' Unit price is net after discount divided by quantity, rounded to two places, e.g.
            ' 100 / 3 gives 33.33.
            stream.write("PRI+AAA:" & Math.Round(item("Summen_netto_nach_Aufrab") / item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            zeile += 1
            stream.write("TAX+7+VAT+++:::" & item("Summen_ust_proz").ToString.Replace(",", ".") & "+S'")
            zeile += 1
            ' A discount group is added when the discounted net differs from the net or any
            ' discount percent or amount is set.
            If item("Summen_netto_nach_Aufrab") <> item("Summen_netto") Or item("Summen_rabatt_proz") + item("Summen_rabatt") <> 0 Then
                stream.write("ALC+A+1++1+DI'")
                zeile += 1
                ' Percent is one minus discounted net over list value, e.g. quantity 10 at 5 with
                ' net 45 gives (1 - 45/50) * 100 = 10; MOA+8 then gives 5 and MOA+25 gives 50.
                stream.write("PCD+3:" & Math.Round((1 - item("Summen_netto_nach_Aufrab") / (item("Artikel_Menge") * item("dftArtikelpreisNetto"))) * 100, 2).ToString.Replace(",", ".") & "'")
                zeile += 1
                stream.write("MOA+8:" & Math.Round((item("dftArtikelpreisNetto") * item("Artikel_Menge")) - item("Summen_netto_nach_Aufrab"), 2).ToString.Replace(",", ".") & "'")
                zeile += 1

                stream.write("MOA+25:" & Math.Round(item("dftArtikelpreisNetto") * item("Artikel_Menge"), 2).ToString.Replace(",", ".") & "'")
                zeile += 1
            End If
            posnr += 1
        Next

        ' UNS+S separates the line items from the summary section.
        stream.write("UNS+S'")
        zeile += 1

        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        zeile += 1
        ' Both MOA+79 and MOA+125 carry main net minus the order discount, e.g. 1000 - 20 = 980.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        zeile += 1
        stream.write("MOA+125:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        zeile += 1
        stream.write("MOA+131:0'")
        zeile += 1
        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'")
        zeile += 1
        ' The count is zeile plus one for UNT itself.
        stream.write("UNT+" & (zeile + 1) & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
