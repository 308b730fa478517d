Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports ICSharpCode.SharpZipLib.Zip
Imports RenriRel.DC_Data
Imports RenriRel.Frontend
Imports Microsoft.VisualBasic.FileIO
Imports RestSharp

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the print data for one document and writes it as XML. It reads the header row, the
    ''' type-2 row of the same process, the item positions, the cost positions and two tax-sum
    ''' tables, then returns the written path. A missing header, missing positions or a failed
    ''' serialization is logged and returns "". When pdfÜberschrift is empty, the number range's
    ''' name for this type is used; it then goes into the subject line, the log messages and the
    ''' file name.
    ''' </summary>
    Private Function ExportLxXML(ByVal AuftragsNr As String, ByVal AuftragsKennung As IPlugin.Ordertype, Optional pdfÜberschrift As String = "") As String
        Dim xmlData As New Data
        Dim cmd As String
        Dim AB As DataRow
        Dim LS As DataRow
        Dim ArtikelRow As DataRow
        Dim PosTable As DataTable
        Dim FreiePosTable As DataTable
        Dim SumTable As DataTable
        Dim SumTableNeben As DataTable
        Dim PosRow As DataRow
        Dim Artikel As DataRow
        Dim Position As DataRow
        Dim sql As String
        Dim FinanzamtsNr As String
        Dim GesamtNetto As Double

        '----Absender-Adresse----
        sql = String.Concat("SELECT szEUID FROM LX_FIRMA")
        Dim EUID As String = lc.GetValue(sql)
        ' The sender line is put together in SQL as "Name Name2, Street No, Zip City" and is used
        ' as one string.
        sql = String.Concat("SELECT f.szName + ' ' + f.szName2 + ', ' + a.szStrasse + ' ' + a.szHausnummer + ', ' + a.szPlz + ' ' + a.szOrt AS Adresse FROM LX_FIRMA f, LX_FIRMA_ADRESSE a WHERE f.lID_Firma = a.lID_Besitzer")
        Dim Absender As String = lc.GetValue(sql)

        sql = String.Concat("SELECT szSteuerNr FROM LX_FINAMT")
        FinanzamtsNr = lc.GetValue(sql)


        ' The heading is looked up by the numeric type, so a caller that passes its own heading
        ' skips this query and also sets the file name prefix.
        If String.IsNullOrEmpty(pdfÜberschrift) Then pdfÜberschrift = lc.GetValue($"SELECT Bezeichnung FROM FK_Nummerkreis WHERE Kennung = {CInt(AuftragsKennung)}")

        Dim VorgängerNr As String = String.Empty
        Dim LieferscheinNr As String = String.Empty
        Dim BestätigungNr As String = String.Empty
        ' The type-1 document is found through the VorgangNr shared with this document, so only
        ' one from the same business process is used. It stays empty when the process has none.
        BestätigungNr = lc.GetValue(String.Concat("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '", CInt(AuftragsKennung), "' AND AuftragsNr = '", AuftragsNr, "')"))
        If AuftragsKennung = IPlugin.Ordertype.Lieferschein Then
            ' A type-2 document takes its header from a lower type in the same process. The
            ' descending order puts the highest lower type first. If no such row exists, its own
            ' row is used.
            cmd = String.Concat("SELECT * FROM FK_Auftrag WHERE AuftragsKennung < 2 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '", CInt(AuftragsKennung), "' AND AuftragsNr = '", AuftragsNr, "') ORDER BY AuftragsKennung DESC")
            If Not lc.CheckExistance(cmd) Then cmd = $"SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}'"
            If Not String.IsNullOrEmpty(BestätigungNr) Then xmlData.Auftrag.Infoblock.Bezugsnummer = BestätigungNr 'Belegnummer beim Lieferschein ist Nummer vom Vorgänger
        ElseIf AuftragsKennung = IPlugin.Ordertype.Rechnungskorrektur Then
            'Rechnungskorrektur: von Rechnungskorrektur zu Rechnung zu Lieferschein zu Bestätigung
            VorgängerNr = lc.GetValue(String.Concat("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '", CInt(AuftragsKennung), "' AND AuftragsNr = '", AuftragsNr, "')"))
            ' As in the branch above, the header comes from the highest type below 3 in the same
            ' process, falling back to the correction's own row.
            cmd = String.Concat("SELECT * FROM FK_Auftrag WHERE AuftragsKennung < 3 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '", CInt(AuftragsKennung), "' AND AuftragsNr = '", AuftragsNr, "') ORDER BY AuftragsKennung DESC")
            If Not lc.CheckExistance(cmd) Then cmd = $"SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}'"
            If Not String.IsNullOrEmpty(VorgängerNr) Then xmlData.Auftrag.Infoblock.Bezugsnummer = VorgängerNr 'Belegnummer bei der Rechnungskorrektur ist Nummer vom Vorgänger
        Else
            ' Every other type uses its own row as the header. The type-2 number of the same
            ' process is only kept as a reference, and only this branch fills LieferscheinNr.
            LieferscheinNr = lc.GetValue(String.Concat("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 2 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '", CInt(AuftragsKennung), "' AND AuftragsNr = '", AuftragsNr, "')"))
            cmd = $"SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}'"
            If Not String.IsNullOrEmpty(LieferscheinNr) Then xmlData.Auftrag.Infoblock.Bezugsnummer = LieferscheinNr 'Belegnummer bei allem anderen ist Nummer vom Vorgänger
        End If
        ' AB is the header row for all address, condition and total fields below. Without it
        ' nothing can be filled, so the export stops here.
        AB = FixRow4xsl(lc.GetRow(cmd))
        If AB IsNot Nothing Then
            AB = FixRow4xsl(FixRow(AB))
        Else
            AddLog($"XML Export {pdfÜberschrift} {AuftragsNr} existiert nicht", "", frmTransferImport.LogIcons.Error)
            Return ""
        End If

        ' LS is the type-2 row of this document's process and may be Nothing. For a type-2
        ' document it is its own row. Whether LS is set decides where the delivery address, the
        ' dates and the texts come from.
        cmd = $"SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 2 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}')"
        LS = FixRow4xsl(lc.GetRow(cmd))


        '----Posdaten auslesen----
        cmd = $"SELECT * FROM FK_AuftragPos WHERE PosTyp <> 3 AND AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}' ORDER BY LfdNr"
        ' The printed positions are all lines except PosTyp 3, in LfdNr order. PosTyp 3 lines are
        ' read separately as cost lines.
        PosTable = lc.GetTable(cmd)
        If PosTable Is Nothing Then
            AddLog("es existiert keine Positionen im Auftrag " & AuftragsNr, "", frmTransferImport.LogIcons.Error)
            Return ""
        End If
        cmd = $"SELECT * FROM FK_AuftragPos WHERE PosTyp = 3 AND AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}' ORDER BY LfdNr"
        ' A missing result becomes an empty table. The later ReDim to Rows.Count - 1 then gives an
        ' empty NBL array instead of failing.
        FreiePosTable = lc.GetTable(cmd)
        If FreiePosTable Is Nothing Then FreiePosTable = New DataTable

        cmd = $"SELECT * FROM FK_PosSum WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}'"
        ' SumTable holds the tax sums per rate for the main positions. Its rows fill the front of
        ' SteuerAusgabe.
        SumTable = lc.GetTable(cmd)

        cmd = $"SELECT * FROM FK_PosSumNeben WHERE AuftragsKennung = '{CInt(AuftragsKennung)}' AND AuftragsNr = '{AuftragsNr}'"
        ' The secondary-service tax sums are also replaced by an empty table when absent, so they
        ' add 0 to the SteuerAusgabe size.
        SumTableNeben = lc.GetTable(cmd)
        If SumTableNeben Is Nothing Then SumTableNeben = New DataTable


        '----allg----
        If AB("bKonditionen_keine_ust") = 0 Then xmlData.Auftrag.Adresse.fSteuerbar = "JA" Else xmlData.Auftrag.Adresse.fSteuerbar = "NEIN"
        ' The customer address fields are copied straight from the header row. Name, zip/city and
        ' street are each joined with one space.
        xmlData.Auftrag.Adresse.KundeAnrede = AB("Anschrift_Anrede")
        xmlData.Auftrag.Absender = Absender
        xmlData.Auftrag.Adresse.KundeAnsprech = AB("Anschrift_Ansprech")
        xmlData.Auftrag.Adresse.KundeFirma = AB("Anschrift_Firma")
        xmlData.Auftrag.Adresse.KundeLand = AB("Anschrift_Land")
        xmlData.Auftrag.Adresse.KundeNameVorname = AB("Anschrift_Vorname") & " " & AB("Anschrift_Name")
        xmlData.Auftrag.Adresse.KundePLZ_ORT = AB("Anschrift_Plz") & " " & AB("Anschrift_Ort")
        xmlData.Auftrag.Adresse.KundeStrasse = AB("Anschrift_Strasse") & " " & AB("Anschrift_HausNr")
        xmlData.Auftrag.Adresse.KundeZusatz = AB("Anschrift_Zusatz")

        xmlData.Auftrag.Adresse.KundeTelefon1 = AB("Anschrift_Tel1")

        xmlData.Auftrag.AFF1 = AB("szUserdefined1")
        xmlData.Auftrag.AFF2 = AB("szUserdefined2")
        xmlData.Auftrag.AFF3 = AB("szUserdefined3")
        xmlData.Auftrag.AFF4 = AB("szUserdefined4")
        xmlData.Auftrag.AFF5 = AB("szUserdefined5")
        xmlData.Auftrag.AFF6 = AB("szUserdefined6")

        '----Lieferadresse----
        If LS IsNot Nothing Then
            ' The delivery address is filled only from the type-2 row. Without one, Lieferadresse
            ' stays as the new Data object left it.
            xmlData.Auftrag.Lieferadresse.LieferAnrede = LS("Anschrift_Anrede")
            xmlData.Auftrag.Lieferadresse.LieferAnsprech = LS("Anschrift_Ansprech")
            xmlData.Auftrag.Lieferadresse.LieferFirma = LS("Anschrift_Firma")
            xmlData.Auftrag.Lieferadresse.LieferLand = LS("Anschrift_Land")
            xmlData.Auftrag.Lieferadresse.LieferNameVorname = LS("Anschrift_Vorname") & " " & LS("Anschrift_Name")
            xmlData.Auftrag.Lieferadresse.LieferPLZ_ORT = LS("Anschrift_Plz") & " " & LS("Anschrift_Ort")
            xmlData.Auftrag.Lieferadresse.LieferStrasse = LS("Anschrift_Strasse") & " " & LS("Anschrift_HausNr")
            xmlData.Auftrag.Lieferadresse.LieferZusatz = LS("Anschrift_Zusatz")
            xmlData.Auftrag.Lieferadresse.LieferTelefon1 = LS("Anschrift_Tel1")
            Try
                ' When a type-2 row exists, the document date is its entry date. An empty or
                ' unparsable value leaves Belegdatum unset.
                xmlData.Auftrag.Infoblock.Belegdatum = CDate(LS.Item("Datum_erfassung")).ToString("dd.MM.yyyy")
            Catch ex As Exception
            End Try
            Try
                xmlData.Auftrag.Infoblock.Lieferdatum = CDate(LS.Item("tsLieferTermin")).ToString("dd.MM.yyyy")
            Catch ex As Exception
            End Try

        Else
            Try
                ' Without a type-2 row, both dates come from the header row, with the same rule
                ' that a failed conversion leaves the field unset.
                xmlData.Auftrag.Infoblock.Belegdatum = CDate(AB.Item("Datum_erfassung")).ToString("dd.MM.yyyy")
            Catch ex As Exception
            End Try
            Try
                xmlData.Auftrag.Infoblock.Lieferdatum = CDate(AB.Item("tsLieferTermin")).ToString("dd.MM.yyyy")
            Catch ex As Exception
            End Try
        End If

        xmlData.Auftrag.Infoblock.Fax = AB("Anschrift_Fax")
        xmlData.Auftrag.Infoblock.Kundennr = AB("KundenNr")
        xmlData.Auftrag.Infoblock.SteuerNr = FinanzamtsNr
        xmlData.Auftrag.Infoblock.Bearbeiter = AB("Bearbeiter")
        xmlData.Auftrag.Infoblock.USTIDNR = EUID
        xmlData.Auftrag.Infoblock.KdUSTIDNR = AB("Kontierung_EG_ID_Nr")
        ' A tax-free header (flag 1) without a VAT ID of its own takes the ID from the customer
        ' master record by KundenNr.
        If String.IsNullOrEmpty(AB("Kontierung_EG_ID_Nr")) AndAlso AB("bKonditionen_keine_ust") = 1 Then xmlData.Auftrag.Infoblock.KdUSTIDNR = lc.GetValue($"SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & AB("KundenNr") & "'")


        xmlData.Auftrag.Betreff_NR = String.Concat(pdfÜberschrift, " Nr. ", AuftragsNr)
        ' The reference line prefers the invoice number, then the delivery note number, then the
        ' confirmation number. Because each number is filled only in its own branch above, the
        ' document type decides which one can appear.
        If Not String.IsNullOrEmpty(VorgängerNr) Then
            xmlData.Auftrag.Bezug = "Zu Rechnung Nr.: " & VorgängerNr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 3 AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '" & CInt(AuftragsKennung) & "' AND AuftragsNr = '" & AuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(LieferscheinNr) Then
            xmlData.Auftrag.Bezug = "Zu Lieferschein Nr.: " & LieferscheinNr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 2 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & CInt(AuftragsKennung) & "' AND AuftragsNr = '" & AuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(BestätigungNr) Then
            xmlData.Auftrag.Bezug = "Zu Auftragsbestätigung Nr.: " & BestätigungNr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 1 AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & CInt(AuftragsKennung) & "' AND AuftragsNr = '" & AuftragsNr & "')")).ToString("dd.MM.yyyy")
        End If
        ' A type-2 document takes its header and footer texts from LS and gets no fixed additional
        ' text.
        If AuftragsKennung = IPlugin.Ordertype.Lieferschein Then
            xmlData.Auftrag.Auftragsbeschreibung = LS("Texte_Kopftext")
            xmlData.Auftrag.Nachbemerkungen = LS("Texte_Fusstext")
        Else
            xmlData.Auftrag.Auftragsbeschreibung = AB("Texte_Kopftext")
            ' The fixed additional text, if present, comes first and the document's footer text is
            ' appended to it.
            If lc.CheckExistance("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'") Then xmlData.Auftrag.Nachbemerkungen = lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'")
            xmlData.Auftrag.Nachbemerkungen &= AB("Texte_Fusstext")
        End If

        ' Invoices use the invoice-specific payment text when it is filled. Each CR LF pair
        ' becomes "&#x85;", while a lone LF stays.
        If AuftragsKennung = IPlugin.Ordertype.Rechnung And Not String.IsNullOrEmpty(AB("Konditionen_Skonto_Text_Rechng")) Then
            xmlData.Auftrag.Zahlungsbedingung = Replace(AB("Konditionen_Skonto_Text_Rechng"), vbNewLine, "&#x85;")
        Else
            xmlData.Auftrag.Zahlungsbedingung = Replace(AB("Konditionen_Skonto_Text"), vbNewLine, "&#x85;")
        End If

        xmlData.Auftrag.Lieferart = AB("Konditionen_Lieferart")
        ' The subject reference is set only for types outside the two special branches, and only
        ' when a type-2 document exists in the process.
        If Not String.IsNullOrEmpty(LieferscheinNr) Then xmlData.Auftrag.Betreffbezug = "Zu Lieferschein Nr.: " & LieferscheinNr
        xmlData.Auftrag.BestellNr = AB("BestellNr")
        xmlData.Auftrag.AuftragsNr = AuftragsNr

        '----Positionen----
        ReDim xmlData.Auftrag.Auftragspos(PosTable.Rows.Count - 1)
        ' Each non-PosTyp-3 row becomes one position, at the same index as in PosTable.
        For p = 0 To PosTable.Rows.Count - 1
            Position = FixRow4xsl(FixRow(PosTable.Rows(p)))
            If Not String.IsNullOrEmpty(Position("ArtikelNr")) Then Artikel = FixRow4xsl(FixRow(lc.GetRow(String.Concat("SELECT * FROM FK_Artikel WHERE ArtikelNr = '", Position("ArtikelNr"), "'"))))

            ' The running net includes the current position. For nets of 10.00 and 5.50, the
            ' second position shows 15.50 as Uebertrag and Zwischensumme.
            GesamtNetto += Position("Summen_netto")

            xmlData.Auftrag.Auftragspos(p).Artikel_EZP = Val(Position("Summen_preis")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(p).Artikel_EZPbrutto = Val(Position("dftArtikelpreisBrutto")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(p).Artikel_GSP = Val(Position("Summen_netto")).ToString("0.00")
            ' The gross line total is net plus the position's VAT amount. For example, 100.00 +
            ' 19.00 = 119.00.
            xmlData.Auftrag.Auftragspos(p).Artikel_GSPbrutto = Val(Position.Item("Summen_netto") + Position.Item("Summen_ust_gesamt")).ToString("0.00")
            xmlData.Auftrag.Auftragspos(p).Artikel_NR = Position("ArtikelNr")
            xmlData.Auftrag.Auftragspos(p).Artikel_Rabatt = Val(Position("Summen_rabatt_proz")).ToString("0.00")
            ' Lines without an article description print PosText as their main text. Otherwise
            ' PosText becomes the second text line.
            If String.IsNullOrEmpty(Position("Artikel_Bezeichnung")) Then
                xmlData.Auftrag.Auftragspos(p).Artikel_Text = Position("PosText")
            Else
                xmlData.Auftrag.Auftragspos(p).Artikel_Text = Position("Artikel_Bezeichnung")
                xmlData.Auftrag.Auftragspos(p).Artikel_Text2 = Position("PosText")
            End If

            ' For profiles whose special code contains "1044", a value after ItemBeschreibungText
            ' and a reference after " BZQ: " are cut out of the text. With marker "M:" and text
            ' "Saft M:A1 BZQ: 77", tmp becomes "A1 BZQ: 77", so Pos_MHD is "A1" and
            ' Pos_Bezugsnummer is "77".
            If selectedProfile.SpecialCode.Contains("1044") Then
                If xmlData.Auftrag.Auftragspos(p).Artikel_Text.Contains(selectedProfile.ItemBeschreibungText) AndAlso Position("PosText").ToString.Contains(" BZQ: ") Then
                    Dim idx As Integer = xmlData.Auftrag.Auftragspos(p).Artikel_Text.IndexOf(selectedProfile.ItemBeschreibungText) + selectedProfile.ItemBeschreibungText.Length
                    Dim tmp As String = xmlData.Auftrag.Auftragspos(p).Artikel_Text.Substring(idx)
                    xmlData.Auftrag.Auftragspos(p).Pos_MHD = tmp.Substring(0, tmp.IndexOf(" BZQ:"))
                    tmp = tmp.Substring(tmp.IndexOf(" BZQ:"))
                    xmlData.Auftrag.Auftragspos(p).Pos_Bezugsnummer = tmp.Replace(" BZQ: ", "")
                    ' After the split, the main text is reset to the article description. The
                    ' second line keeps PosText only up to " BZQ: ", which drops the reference
                    ' part.
                    xmlData.Auftrag.Auftragspos(p).Artikel_Text = Position("Artikel_Bezeichnung")
                    xmlData.Auftrag.Auftragspos(p).Artikel_Text2 = Position("PosText").ToString.Substring(0, Position("PosText").ToString.IndexOf(" BZQ: "))
                ElseIf xmlData.Auftrag.Auftragspos(p).Artikel_Text2.Contains(selectedProfile.ItemBeschreibungText) AndAlso Position("PosText").ToString.Contains(" BZQ: ") Then
                    Dim idx As Integer = xmlData.Auftrag.Auftragspos(p).Artikel_Text2.IndexOf(selectedProfile.ItemBeschreibungText) + selectedProfile.ItemBeschreibungText.Length
                    Dim tmp As String = xmlData.Auftrag.Auftragspos(p).Artikel_Text2.Substring(idx)
                    xmlData.Auftrag.Auftragspos(p).Pos_MHD = tmp.Substring(0, tmp.IndexOf(" BZQ:"))
                    tmp = tmp.Substring(tmp.IndexOf(" BZQ:"))
                    xmlData.Auftrag.Auftragspos(p).Pos_Bezugsnummer = tmp.Replace(" BZQ: ", "")
                    xmlData.Auftrag.Auftragspos(p).Artikel_Text = Position("Artikel_Bezeichnung")
                    xmlData.Auftrag.Auftragspos(p).Artikel_Text2 = Position("PosText").ToString.Substring(0, Position("PosText").ToString.IndexOf(" BZQ: "))
                End If
            End If

            xmlData.Auftrag.Auftragspos(p).Einheit = Position("Artikel_Einheit")
            ' Weight is kg per unit times quantity, rounded to 4 places, so 1.23456 × 2 gives
            ' 2.4691. The total weight sums these rounded values.
            xmlData.Auftrag.Auftragspos(p).Pos_Gesamt_Gewicht = Math.Round(Position.Item("Artikel_kg_Einheit") * Position.Item("Artikel_Menge"), 4)
            xmlData.Auftrag.Gesamtgewicht += Math.Round(Position.Item("Artikel_kg_Einheit") * Position.Item("Artikel_Menge"), 4)
            xmlData.Auftrag.Auftragspos(p).Menge = Val(Position.Item("Artikel_Menge")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(p).Pos_Gesamt_UST = Val(Position.Item("Summen_ust_gesamt")).ToString("0.00")
            ' PosTyp 3 rows are already excluded from PosTable, so in practice only PosTyp 2 lines
            ' go without a position number here.
            If Not (Position("PosTyp") = 3 Or Position("PosTyp") = 2) Then xmlData.Auftrag.Auftragspos(p).PositionNr = Position.Item("szPosNr")

            xmlData.Auftrag.Auftragspos(p).Uebertrag = Val(GesamtNetto).ToString("0.00")
            xmlData.Auftrag.Auftragspos(p).Ust_Proz = Val(Position("Summen_ust_proz")).ToString("0.00")

            ' Unlike Uebertrag, the subtotal is assigned without the "0.00" format.
            xmlData.Auftrag.Auftragspos(p).Zwischensumme = GesamtNetto
            xmlData.Auftrag.Auftragspos(p).Pos_Eingang = Now.ToString("dd.MM.yyyy")
            ' Barcode and label-count lookups must not stop the export. Any error leaves these
            ' fields as they were.
            Try
                ArtikelRow = FixRow(lc.GetRow(String.Concat("SELECT * FROM FK_Artikel WHERE ArtikelNr = '", Position("ArtikelNr"), "'")))
                If ArtikelRow IsNot Nothing Then xmlData.Auftrag.Auftragspos(p).Pos_EAN = ArtikelRow.Item("szHauptbarcode")

                If selectedProfile.SpecialCode.Contains("1044") Then
                    xmlData.Auftrag.Auftragspos(p).Pos_Etikettenanzahl = ArtikelRow.Item("szUserdefined6")
                End If
            Catch ex As Exception

            End Try
        Next

        '----Konditionen/Rabatt/Lieferkosten----
        If AB("Konditionen_Rabatt_Proz") > 0 Then
            ' The discount block is written only for a positive percentage and covers the
            ' main-service net only. For 200.00 at 10 %, the value after discount is 180.00. The
            ' discount amount shown is the stored Konditionen_Rabatt, not a recomputed one.
            xmlData.Auftrag.RabattaufHauptleistung.AUFTR_GESAMT_HAUPTL_NET = Val(AB("Summen_netto_haupt")).ToString("0.00")
            xmlData.Auftrag.RabattaufHauptleistung.ZWS_AUFTR_GESAUFTR_DEM = "Zwischensumme"
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.ah = "abzgl. " & Val(AB("Konditionen_Rabatt_Proz")).ToString("0.00") & "% Gesamtrabatt (ohne Lohnl.)"
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_NET_HAUPTL_NACH_RAB_ABZUG = Val(AB.Item("Summen_netto_haupt") * (1 - (AB("Konditionen_Rabatt_Proz") / 100))).ToString("0.00")
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_RAB_GESAUFTR_DEM = "-" & Val(AB("Konditionen_Rabatt")).ToString("0.00")
        End If

        '---Kostenpunkte---
        ReDim xmlData.Auftrag.NBL(FreiePosTable.Rows.Count - 1)
        ' Each PosTyp 3 line becomes a cost entry with its text and net amount.
        For p = 0 To FreiePosTable.Rows.Count - 1
            PosRow = FixRow(FreiePosTable.Rows(p))
            xmlData.Auftrag.NBL(p).Nebenleistungen_Text = PosRow.Item("PosText")
            xmlData.Auftrag.NBL(p).Nebenleistungen_Betrag = Val(PosRow.Item("Summen_netto")).ToString("0.00")
        Next

        xmlData.Auftrag.GesamtNettoText = "Gesamt Netto"
        ' The total net is computed from the header and not from the running position sum. The
        ' discount reduces only the main net before the secondary net is added: 200.00 × 0.9 +
        ' 50.00 = 230.00.
        xmlData.Auftrag.GesamtNetto = Val(AB("Summen_netto_haupt") * (1 - (AB("Konditionen_Rabatt_Proz") / 100)) + AB("Summen_netto_neben")).ToString("0.00")

        '----Steuersätze----
        ReDim xmlData.Auftrag.SteuerAusgabe(SumTableNeben.Rows.Count + SumTable.Rows.Count - 1)
        ' SteuerAusgabe holds the main-rate rows first, then the secondary rows shifted by
        ' SumTable's count. With 2 main rows and 1 secondary row, the array has 3 entries and the
        ' secondary row sits at index 2.
        For p = 0 To SumTable.Rows.Count - 1
            PosRow = FixRow(SumTable.Rows(p))
            ' The label for a zero-VAT row depends on the customer's country. The delimited list
            ' is searched with commas on both sides, so only a whole two-letter code matches. A
            ' listed country gives "steuerfrei" when the VAT ID is empty or starts with "DE", and
            ' the intra-community text otherwise. Any unlisted country gives the export text.
            If PosRow("UstSumme") = 0 Then
                If ",BE,BG,CZ,DK,DE,EE,IE,EL,GR,ES,FR,HR,IT,CY,LV,LT,LU,HU,MT,NL,AT,PL,PT,RO,SI,SK,FI,SE,".Contains("," & GetIsoCode(AB("Anschrift_Land"), isocode.ISO_3166_ALPHA_2) & ",") Then
                    If String.IsNullOrEmpty(AB("Kontierung_EG_ID_Nr")) Then
                        xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeNBL = "steuerfrei"
                    Else
                        If AB("Kontierung_EG_ID_Nr").ToString.StartsWith("DE") Then
                            xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeNBL = "steuerfrei"
                        Else
                            xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeNBL = "steuerfrei (innergemeinschaftliche Lieferung)"
                        End If
                    End If
                Else
                    xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeNBL = "steuerfrei (Ausfuhrlieferung)"
                End If
                ' Zero rows get fixed "0,00" rate and tax amount strings instead of formatted
                ' numbers.
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeSatz = "0,00"
                xmlData.Auftrag.SteuerAusgabe(p).AusgabeSteuerBetrag = "0,00"
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabe = Val(PosRow.Item("Summe_netto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeBrutto = Val(PosRow.Item("Summe_brutto")).ToString("0.00")
            Else
                ' A taxed row shows the rate in its label, such as "zzgl. 19.00 % Ust. auf" for a
                ' rate of 19. The decimal separator follows the current culture's formatting.
                xmlData.Auftrag.SteuerAusgabe(p).AusgabeSteuerBetrag = Val(PosRow("UstSumme")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeNBL = $"zzgl. {Val(PosRow.Item("UstSatz")).ToString("0.00")} % Ust. auf"
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabe = Val(PosRow.Item("Summe_netto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeBrutto = Val(PosRow.Item("Summe_brutto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeSatz = Val(PosRow.Item("UstSatz")).ToString("0.00")
            End If
            ' An empty type marks main-service rows, while secondary rows are marked
            ' "Nebenleistungen".
            xmlData.Auftrag.SteuerAusgabe(p).SteuernAusgabeArt = ""
        Next

        For p = 0 To SumTableNeben.Rows.Count - 1
            PosRow = FixRow(SumTableNeben.Rows(p))
            If PosRow("UstSumme") = 0 Then
                ' Zero-VAT secondary rows get no tax amount; only the label, net, gross and a
                ' "0,00" rate are set.
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeNBL = "steuerfreie Nebenleistungen"
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabe = Val(PosRow.Item("Summe_netto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeBrutto = Val(PosRow.Item("Summe_brutto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeSatz = "0,00"
            Else
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).AusgabeSteuerBetrag = Val(PosRow("UstSumme")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeNBL = $"zzgl. {Val(PosRow.Item("UstSatz")).ToString("0.00")} % Ust. auf Nebenleistungen"
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabe = Val(PosRow.Item("Summe_netto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeBrutto = Val(PosRow.Item("Summe_brutto")).ToString("0.00")
                xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeSatz = Val(PosRow.Item("UstSatz")).ToString("0.00")
            End If
            xmlData.Auftrag.SteuerAusgabe(p + SumTable.Rows.Count).SteuernAusgabeArt = "Nebenleistungen"
        Next


        xmlData.Auftrag.Gesamtbetragtext = "Gesamtbetrag"
        ' The grand total is the header's stored value and is not recomputed from the positions or
        ' tax rows.
        xmlData.Auftrag.Gesamtbetrag = Val(AB.Item("Summen_gesamt")).ToString("0.00")


        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp") Then Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp")
        Try
            ' The file name is the heading, with lowercase "ä" written as "ae", plus "-" and the
            ' document number. It has no timestamp, so exporting the same document again produces
            ' the same path.
            Serializer.SerializeProfile(xmlData, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\" & pdfÜberschrift.ToString.Replace("ä", "ae") & "-" & AuftragsNr & ".xml", GetType(Data), "", "", "")
        Catch ex As Exception
            AddLog(ex.Message, "", frmTransferImport.LogIcons.Error)
            Return ""
        End Try
        ' The returned path is built the same way as the written one. Both expressions must stay
        ' identical, or callers will receive a path that was never written.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\" & pdfÜberschrift.ToString.Replace("ä", "ae") & "-" & AuftragsNr & ".xml"
    End Function

End Class
