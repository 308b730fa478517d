' Builds an XML export of one order from its database rows. It reads the order header, the item
' positions (all PosTyp except 3), the extra-service positions (PosTyp 3) and two tax-sum tables,
' copies them into a Data object and serializes that object to a file. Control runs top to bottom
' through one function. On every handled failure it raises the Message event and returns an empty
' string, so callers can read "" as failure and a path as success. As a side effect, barcode
' bitmaps for any given NVE numbers are written to an NVE folder under the application start path.
Imports System.IO
Imports RenriRel.Main
Imports RenriRel.modLib
Imports RenriRel.Data

Partial Public Class EDI
    ''' <summary>
    ''' Returns the full path of the written XML file, or "" when the header or positions are
    ''' missing, no order number is found or serialization throws. pdfÜberschrift serves both as the
    ''' file name prefix and as the heading in Betreff_NR.
    ''' </summary>
    Private Function ExportLxXML(ByVal AuftragsNr As String, ByVal AuftragsKennung As IPlugin.Ordertype, Optional pdfÜberschrift As String = "", Optional ByVal NVENr As String() = Nothing) As String
        '+++ Auftragskopf auslesen
        Dim objDtaData As New Data
        ' Running net total over the item positions in query order, used for each position's
        ' carry-over and subtotal.
        Dim dblArtikelSum As Double
        Dim dr_Artikel As DataRow
        Dim AuftragRow As DataRow
        Dim dtAuftragPos As DataTable
        Dim dtAuftragNebenleistungen As DataTable
        Dim dtAuftragSumUst As DataTable
        Dim dtAuftragSumUstNEB As DataTable
        Dim dtArtikelD As DataRow
        Dim Query As String
        ' The company VAT ID and tax number are read once from single-value lookups and copied
        ' unchanged into the Infoblock.
        Dim USTIDNR As String = lc.GetValue("SELECT szEUID FROM LX_FIRMA")
        Dim SteuerNr As String = lc.GetValue("SELECT szSteuerNr FROM LX_FINAMT")
        ' An empty heading falls back to the order-type enum name, so the file name and the
        ' Betreff text never start with an empty heading.
        If String.IsNullOrEmpty(pdfÜberschrift) Then
            pdfÜberschrift = AuftragsKennung.ToString()
        End If
        ' A Nothing order number becomes "" and single quotes are doubled so the value stays
        ' inside the SQL literal, e.g. O'Neil becomes O''Neil.
        Query = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & If(AuftragsNr, "").Replace("'", "''") & "'"
        AuftragRow = lc.GetRow(Query)
        ' FixRow is applied before any column of the header is read. A missing header jumps
        ' straight to AuftragNotFound, so no position query runs and no file is written.
        If Not AuftragRow Is Nothing Then AuftragRow = FixRow(AuftragRow) Else GoTo AuftragNotFound
        '+++ Auftragspositionen auslesen
        Query = "SELECT * FROM FK_AuftragPos WHERE ArtikelNr IN ('" & frmTransferEDIExport.FormatArtikelStringSybase() & "')" _
            & " AND PosTyp <> 3" _
            & " AND AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & AuftragRow("AuftragsNr").ToString.Replace("'", "''") & "'" _
            & " ORDER BY szPosNr"
        ' The article list from FormatArtikelStringSybase is placed inside IN ('...'). Ordering by
        ' szPosNr fixes the array order, and therefore the running totals, to the string order of
        ' the position numbers.
        dtAuftragPos = lc.GetTable(Query)
        ' Only a Nothing table counts as missing. An empty table continues and produces an empty
        ' Auftragspos array.
        If dtAuftragPos Is Nothing Then
            RaiseEvent Message("es existiert keine Positionen im Auftrag " & AuftragsNr, "", frmTransferImport.LogIcons.Error)
            Return ""
        End If
        '+++ Auftragsnebenleistungen
        Query = "SELECT * FROM FK_AuftragPos WHERE PosTyp = 3" _
            & " AND AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & AuftragRow("AuftragsNr").ToString.Replace("'", "''") & "'" _
            & " ORDER BY szPosNr"
        ' PosTyp 3 rows are the extra services, which go into NBL instead of Auftragspos.
        dtAuftragNebenleistungen = lc.GetTable(Query)
        '+++ USt Summe
        Query = "SELECT * FROM FK_PosSum WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & AuftragRow("AuftragsNr").ToString.Replace("'", "''") & "'"
        ' Per-rate tax sums for the main positions (FK_PosSum) and the extra services
        ' (FK_PosSumNeben) are merged later into one SteuerAusgabe array, main rates first.
        dtAuftragSumUst = lc.GetTable(Query)
        Query = "SELECT * FROM FK_PosSumNeben WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & AuftragRow("AuftragsNr").ToString.Replace("'", "''") & "'"
        dtAuftragSumUstNEB = lc.GetTable(Query)

        ' A value of 0 means the order is taxable ("JA"). Any other value gives "NEIN".
        If AuftragRow("bKonditionen_keine_ust") = 0 Then
            objDtaData.Auftrag.Adresse.fSteuerbar = "JA"
        Else
            objDtaData.Auftrag.Adresse.fSteuerbar = "NEIN"
        End If
        ' With the profile flag set, the order number comes from szUserdefinedN, where N is
        ' OrderRFFAFFFreifeld. Without the flag it is taken from the BestellNr column.
        If selectedProfile.OrderRFFAFFChk Then
            Dim bestellNrText As String
            If AuftragRow("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                bestellNrText = AuftragRow("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                ' Keeps the text after the first "B?:" and cuts it at the first ";", so "X
                ' B?:12345;Y" gives "12345". Without a ";" the whole rest of the field is used.
                bestellNrText = bestellNrText.Substring(bestellNrText.IndexOf("B?:") + "B?:".Length)
                If bestellNrText.Contains(";") Then
                    objDtaData.Auftrag.Bestellnummer = bestellNrText.Substring(0, bestellNrText.IndexOf(";"))
                Else
                    objDtaData.Auftrag.Bestellnummer = bestellNrText
                End If
            ElseIf Not String.IsNullOrEmpty(AuftragRow("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString) Then ' Freifeld
                ' A filled field without the marker is used whole, trimmed of surrounding spaces.
                objDtaData.Auftrag.Bestellnummer = AuftragRow("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Trim
            Else
                ' As a last resort the order number is the part of the first position's szPosNr
                ' before ":", so "4711:10" gives "4711". Without a position row it is not found.
                If dtAuftragPos.Rows.Count > 0 AndAlso dtAuftragPos.Rows(0)("szPosNr").ToString.Contains(":") Then 'aus der Position
                    objDtaData.Auftrag.Bestellnummer = dtAuftragPos.Rows(0)("szPosNr").ToString.Substring(0, dtAuftragPos.Rows(0)("szPosNr").ToString.IndexOf(":"))
                Else 'Fehlermeldung
                    RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", frmTransferImport.LogIcons.Error)
                    ' A missing order number aborts the export before any barcode or file is
                    ' written.
                    Return ""
                End If
            End If
        Else
            objDtaData.Auftrag.Bestellnummer = AuftragRow("BestellNr")
        End If

        objDtaData.Auftrag.Auftragsnummer = AuftragsNr
        objDtaData.Auftrag.KundenNr = AuftragRow("KundenNr")
        objDtaData.Auftrag.Adresse.KundeAnrede = AuftragRow("Anschrift_Anrede")
        objDtaData.Auftrag.Adresse.KundeAnsprech = AuftragRow("Anschrift_Ansprech")
        objDtaData.Auftrag.Adresse.KundeFirma = AuftragRow("Anschrift_Firma")

        objDtaData.Auftrag.Adresse.KundeLand = AuftragRow("Anschrift_Land")
        ' Parts are joined with a space, so an empty first or last part leaves a leading or
        ' trailing space in the address lines.
        objDtaData.Auftrag.Adresse.KundeNameVorname = AuftragRow("Anschrift_Vorname") & " " & AuftragRow("Anschrift_Name")
        objDtaData.Auftrag.Adresse.KundePLZ_ORT = AuftragRow("Anschrift_Plz") & " " & AuftragRow("Anschrift_Ort")
        objDtaData.Auftrag.Adresse.KundeStrasse = AuftragRow("Anschrift_Strasse") & " " & AuftragRow("Anschrift_HausNr")
        objDtaData.Auftrag.Adresse.KundeZusatz = AuftragRow("Anschrift_Zusatz")

        objDtaData.Auftrag.AFF1 = AuftragRow("szUserdefined1")
        objDtaData.Auftrag.AFF2 = AuftragRow("szUserdefined2")
        objDtaData.Auftrag.AFF3 = AuftragRow("szUserdefined3")
        objDtaData.Auftrag.AFF4 = AuftragRow("szUserdefined4")
        objDtaData.Auftrag.AFF5 = AuftragRow("szUserdefined5")
        objDtaData.Auftrag.AFF6 = AuftragRow("szUserdefined6")

        objDtaData.Auftrag.Lieferart = AuftragRow("Konditionen_Lieferart")

        '+++++++++++++++Barcode
        If NVENr Is Nothing Then NVENr = New String() {}
        ' An empty NVENr array makes this ReDim 0 To -1, an empty array, so the loop is skipped
        ' and the label count is 0.
        ReDim objDtaData.Auftrag.NVENr(0 To NVENr.Count - 1)
        For i As Integer = 0 To NVENr.Count - 1
            ' Each NVE is turned into barcode text by CalculateNVEBarcode, drawn in a 72-point
            ' "Code 128" font, black on white, and saved as <NVE>.bmp. The Using blocks dispose
            ' the font and bitmap on every pass.
            Using fntNVE As New Font("Code 128", 72)
                Using bm As Image = Text2Bitmap(CalculateNVEBarcode(NVENr(i)), fntNVE, Color.Black, Color.White)
                    ' The NVE folder is created when it does not yet exist, before the first save
                    ' into it.
                    If Not ((Directory.Exists(Application.StartupPath & "\NVE\"))) Then Directory.CreateDirectory(Application.StartupPath & "\NVE")
                    bm.Save(Application.StartupPath & "\NVE\" + NVENr(i) & ".bmp")
                End Using
            End Using

            objDtaData.Auftrag.NVENr(i) = NVENr(i)
        Next
        ' The label count always equals the number of NVE numbers passed in.
        objDtaData.Auftrag.Auftr_Etikettenanzahl = objDtaData.Auftrag.NVENr.Count
        '++++++++++++++++++++++++++++++++++++++++++++++++++

        objDtaData.Auftrag.Infoblock.Belegdatum = AuftragRow("Datum_erfassung")
        objDtaData.Auftrag.Infoblock.Lieferdatum = AuftragRow("tsLieferTermin")
        objDtaData.Auftrag.Infoblock.Bezugsnummer = "Zu Lieferschein Nr.: ist noch auszulesen vom 21.02.2017"
        objDtaData.Auftrag.Infoblock.Fax = AuftragRow("Anschrift_Fax")

        objDtaData.Auftrag.Infoblock.Kundennr = AuftragRow("KundenNr")

        objDtaData.Auftrag.Infoblock.SteuerNr = SteuerNr
        objDtaData.Auftrag.Infoblock.USTIDNR = USTIDNR
        objDtaData.Auftrag.Infoblock.KdUSTIDNR = AuftragRow("Kontierung_EG_ID_Nr")

        ' A heading "Lieferschein" with order 1001 gives "Lieferschein Nr. 1001".
        objDtaData.Auftrag.Betreff_NR = pdfÜberschrift & " Nr. " & AuftragsNr
        objDtaData.Auftrag.Auftragsbeschreibung = AuftragRow("Texte_Kopftext")
        objDtaData.Auftrag.Nachbemerkungen = AuftragRow("Texte_Fusstext")
        '+++ Auftragspositionen
        ReDim objDtaData.Auftrag.Auftragspos(0 To dtAuftragPos.Rows.Count - 1)
        For i As Integer = 0 To dtAuftragPos.Rows.Count - 1
            dr_Artikel = FixRow(dtAuftragPos.Rows(i))
            ' The article master row is fetched per position. It is only read inside the Try
            ' below, for the EAN and, with code 1044, the label count.
            dtArtikelD = FixRow(lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & dr_Artikel("ArtikelNr").ToString.Replace("'", "''") & "'"))
            ' The sum is updated before the position's fields are filled, so Uebertrag and
            ' Zwischensumme include the current position. For nets 10 and 5.5, position 0 shows
            ' 10.00 and position 1 shows 15.50.
            dblArtikelSum += dr_Artikel("Summen_netto")

            ' Unit price is formatted with four decimals and line total with two. The decimal
            ' separator follows the current culture.
            objDtaData.Auftrag.Auftragspos(i).Artikel_EZP = Val(dr_Artikel("Summen_preis")).ToString("0.0000")  'Einzel Preis Netto
            objDtaData.Auftrag.Auftragspos(i).Artikel_GSP = Val(dr_Artikel("Summen_netto")).ToString("0.00") 'Gesamt Preis Netto

            objDtaData.Auftrag.Auftragspos(i).Artikel_NR = dr_Artikel("ArtikelNr") 'Artikel Number
            ' An empty discount field still gives "0.00" but without the " %" suffix.
            objDtaData.Auftrag.Auftragspos(i).Artikel_Rabatt = Val(dr_Artikel("Summen_rabatt_proz")).ToString("0.00") & IIf(String.IsNullOrEmpty(dr_Artikel("Summen_rabatt_proz")), "", " %")
            ' Without a designation only PosText is shown. Otherwise PosText follows the
            ' designation on a new line, if it is present.
            If String.IsNullOrEmpty(dr_Artikel("Artikel_Bezeichnung")) Then
                objDtaData.Auftrag.Auftragspos(i).Artikel_Text = dr_Artikel("PosText")
            Else
                objDtaData.Auftrag.Auftragspos(i).Artikel_Text = dr_Artikel("Artikel_Bezeichnung") & IIf(String.IsNullOrEmpty(dr_Artikel("PosText")), "", vbNewLine & dr_Artikel("PosText"))
            End If
            ' For profile special code 1044, a marker text in the position text splits off a
            ' best-before value and a reference number. With marker "MHD:" and text "Apfel MHD:A7
            ' BZQ: 55", Pos_MHD is "A7" and Pos_Bezugsnummer is "55". The text must contain "
            ' BZQ:" after the marker, otherwise the text is left as it is.
            If selectedProfile.SpecialCode.Contains("1044") Then
                If objDtaData.Auftrag.Auftragspos(i).Artikel_Text.Contains(selectedProfile.ItemBeschreibungText) Then
                    Dim strPosText As String = objDtaData.Auftrag.Auftragspos(i).Artikel_Text
                    Dim MHDpos As Integer = strPosText.IndexOf(selectedProfile.ItemBeschreibungText) + selectedProfile.ItemBeschreibungText.Length
                    Dim MHDstring As String = strPosText.Substring(MHDpos)
                    ' The raw PosText must also contain " BZQ: " with both spaces. Artikel_Text2
                    ' then gets PosText up to that marker, so "Apfel MHD:A7 BZQ: 55" gives "Apfel
                    ' MHD:A7", and Artikel_Text is reset to the designation alone.
                    If MHDstring.Contains(" BZQ:") AndAlso dr_Artikel("PosText").ToString.Contains(" BZQ: ") Then
                        objDtaData.Auftrag.Auftragspos(i).Pos_MHD = MHDstring.Substring(0, MHDstring.IndexOf(" BZQ:"))
                        MHDstring = MHDstring.Substring(MHDstring.IndexOf(" BZQ:"))
                        objDtaData.Auftrag.Auftragspos(i).Pos_Bezugsnummer = MHDstring.Replace(" BZQ: ", "")
                        objDtaData.Auftrag.Auftragspos(i).Artikel_Text = dr_Artikel("Artikel_Bezeichnung")
                        objDtaData.Auftrag.Auftragspos(i).Artikel_Text2 = dr_Artikel("PosText").ToString.Substring(0, dr_Artikel("PosText").ToString.IndexOf(" BZQ: "))
                    End If
                End If
            End If
            objDtaData.Auftrag.Auftragspos(i).Einheit = dr_Artikel("Artikel_Einheit")  'Einheit
            ' Position weight is kg per unit times quantity, rounded to four places: 0.25 × 3 =
            ' 0.75. The same rounded value is added to the total weight, so the total equals the
            ' sum of the position weights.
            objDtaData.Auftrag.Auftragspos(i).Pos_Gesamt_Gewicht = Math.Round(dr_Artikel("Artikel_kg_Einheit") * dr_Artikel("Artikel_Menge"), 4)
            objDtaData.Auftrag.Gesamtgewicht += Math.Round(dr_Artikel("Artikel_kg_Einheit") * dr_Artikel("Artikel_Menge"), 4)
            objDtaData.Auftrag.Auftragspos(i).Menge = Val(dr_Artikel("Artikel_Menge")).ToString("0.0000")  'Menge Bestellt
            objDtaData.Auftrag.Auftragspos(i).Pos_Gesamt_UST = Val(dr_Artikel("Summen_ust_gesamt")).ToString("0.00")
            ' PositionNr stays unset for PosTyp 2. PosTyp 3 rows never reach this loop because the
            ' query excludes them.
            If Not (dr_Artikel("PosTyp") = 3 Or dr_Artikel("PosTyp") = 2) Then
                objDtaData.Auftrag.Auftragspos(i).PositionNr = dr_Artikel("szPosNr")  'Zeileanzahl
            End If
            objDtaData.Auftrag.Auftragspos(i).Uebertrag = Val(dblArtikelSum).ToString("0.00") 'Übertrag
            objDtaData.Auftrag.Auftragspos(i).Ust_Proz = Val(dr_Artikel("Summen_ust_proz")).ToString("0.00") & IIf(String.IsNullOrEmpty(dr_Artikel("Summen_ust_proz")), "", " %")
            objDtaData.Auftrag.Auftragspos(i).Zwischensumme = dblArtikelSum 'Zwischensumme
            ' An exception while reading the EAN or the label count leaves those fields unset, but
            ' the position is still exported.
            Try
                objDtaData.Auftrag.Auftragspos(i).Pos_EAN = dtArtikelD("szHauptbarcode") 'EAN Code

                If selectedProfile.SpecialCode.Contains("1044") Then
                    objDtaData.Auftrag.Auftragspos(i).Pos_Etikettenanzahl = dtArtikelD("szUserdefined6")

                End If
            Catch ex As Exception

            End Try
        Next
        '++++++++++++++++ Rabatt auf Hauptleistung
        If AuftragRow("Konditionen_Rabatt_Proz") > 0 Then
            ' This block is filled only when the discount percent is above 0. With a main net of
            ' 200 and a discount of 20, the net after discount is "180.00" and the amount is shown
            ' as "-20.00".
            objDtaData.Auftrag.RabattaufHauptleistung.AUFTR_GESAMT_HAUPTL_NET = Val(AuftragRow("Summen_netto_haupt")).ToString("0.00")
            objDtaData.Auftrag.RabattaufHauptleistung.ZWS_AUFTR_GESAUFTR_DEM = "Zwischensumme"
            objDtaData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.szText = "abzgl. " & Val(AuftragRow("Konditionen_Rabatt_Proz")).ToString("0.00") & "% Gesamtrabatt (ohne Lohnl.)"
            objDtaData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_NET_HAUPTL_NACH_RAB_ABZUG = Val(AuftragRow("Summen_netto_haupt") - AuftragRow("Konditionen_Rabatt")).ToString("0.00")

            objDtaData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_RAB_GESAUFTR_DEM = "-" & Val(AuftragRow("Konditionen_Rabatt")).ToString("0.00")
        End If
        '+++ Nebenleistungen
        ReDim objDtaData.Auftrag.NBL(0 To dtAuftragNebenleistungen.Rows.Count - 1)
        ' One NBL entry per extra service, holding its text and its net amount with two decimals.
        For i As Integer = 0 To dtAuftragNebenleistungen.Rows.Count - 1
            dr_Artikel = FixRow(dtAuftragNebenleistungen.Rows(i))
            objDtaData.Auftrag.NBL(i).Nebenleistungen_Text = dr_Artikel("PosText").ToString 'Nebenleistungen
            objDtaData.Auftrag.NBL(i).Nebenleistungen_Betrag = Val(dr_Artikel("Summen_netto")).ToString("0.00")
        Next

        objDtaData.Auftrag.GesamtNettoText = "Gesamt Netto"
        ' Grand net is main net plus extra net minus the discount amount: 200 + 30 − 20 gives
        ' "210.00". The discount column is subtracted even when the discount block above was
        ' skipped.
        objDtaData.Auftrag.GesamtNetto = Val(AuftragRow("Summen_netto_haupt") + AuftragRow("Summen_netto_neben") - AuftragRow("Konditionen_Rabatt")).ToString("0.00") 'hier Rabattabzug

        '+++ Ust umbriechen
        ReDim objDtaData.Auftrag.SteuerAusgabe(0 To dtAuftragSumUstNEB.Rows.Count + dtAuftragSumUst.Rows.Count - 1)
        ' Main-rate rows fill indices 0 to n−1. In the next loop the extra-service rows are offset
        ' by n, so with two main rows and one extra row the extra row lands at index 2.
        For i As Integer = 0 To dtAuftragSumUst.Rows.Count - 1
            dr_Artikel = FixRow(dtAuftragSumUst.Rows(i))
            ' A zero tax sum gives a tax-free row with the fixed rate text "0,00" and no
            ' AusgabeSteuerBetrag. Otherwise the tax amount and the rate text are filled.
            If dr_Artikel("UstSumme") = 0 Then
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeNBL = "steuerfreie Leistungen"
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeArt = ""
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeSatz = "0,00"
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabe = Val(dr_Artikel("Summe_netto")).ToString("0.00")
            Else

                objDtaData.Auftrag.SteuerAusgabe(i).AusgabeSteuerBetrag = Val(dr_Artikel("UstSumme")).ToString("0.00")
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeNBL = "zzgl. " & Val(dr_Artikel("UstSatz")).ToString("0.00") & " % Ust. auf"
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeArt = ""
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabeSatz = Val(dr_Artikel("UstSatz")).ToString("0.00")
                objDtaData.Auftrag.SteuerAusgabe(i).SteuernAusgabe = Val(dr_Artikel("Summe_netto")).ToString("0.00")
            End If

        Next
        For i As Integer = 0 To dtAuftragSumUstNEB.Rows.Count - 1
            dr_Artikel = FixRow(dtAuftragSumUstNEB.Rows(i))
            ' Same split as for the main rates, but SteuernAusgabeArt is "Nebenleistungen" so
            ' these rows can be told apart from main-service rows.
            If dr_Artikel("UstSumme") = 0 Then
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeNBL = "steuerfreie Nebenleistungen"
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeArt = "Nebenleistungen"
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeSatz = "0,00"
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabe = Val(dr_Artikel("Summe_netto")).ToString("0.00")
            Else
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).AusgabeSteuerBetrag = Val(dr_Artikel("UstSumme")).ToString("0.00")
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeNBL = "zzgl. " & Val(dr_Artikel("UstSatz")).ToString("0.00") & " % Ust. auf Nebenleistungen"
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeArt = "Nebenleistungen"
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabeSatz = Val(dr_Artikel("UstSatz")).ToString("0.00")
                objDtaData.Auftrag.SteuerAusgabe(i + dtAuftragSumUst.Rows.Count).SteuernAusgabe = Val(dr_Artikel("Summe_netto")).ToString("0.00")
            End If

        Next
        '+++ Gesamtbetrag
        objDtaData.Auftrag.Gesamtbetragtext = "Gesamtbetrag"
        ' The gross total is taken from the stored Summen_gesamt and is not recomputed from the
        ' tax rows above.
        objDtaData.Auftrag.Gesamtbetrag = Val(AuftragRow("Summen_gesamt")).ToString("0.00")

        Dim SavePath As String = selectedProfile.AuftragsExPDFDir
        Try
            ' The file is named "<heading>-<order number>.xml" in the profile's export folder.
            ' Write errors are reported through the Message event, not thrown, and return "".
            Serializer.SerializeProfile(objDtaData, SavePath & "\" & pdfÜberschrift & "-" & AuftragsNr & ".xml", GetType(Data), "", "Ust_Proz", "Ust-Proz", System.Text.Encoding.UTF8)
        Catch ex As Exception
            ' Only exceptions from serialization are caught here. The message is logged and the
            ' function returns "".
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
            Return ""
        End Try
        ' Returning here keeps the normal path from falling into the not-found label.
        Return SavePath & "\" & pdfÜberschrift & "-" & AuftragsNr & ".xml"

' This label is reached only from the failed header lookup. The heading has already been defaulted
' by then, so the message always includes it.
AuftragNotFound:
        RaiseEvent Message("XML Export " & pdfÜberschrift & " " & AuftragsNr & " existiert nicht", "", frmTransferImport.LogIcons.Error)

        Return ""
    End Function

End Class
