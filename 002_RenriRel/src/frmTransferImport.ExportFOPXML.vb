Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization


Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports System.Security.AccessControl
Imports System.Net.Security


Partial Public Class frmTransferImport
    Inherits Form

    ''' <summary>
    ''' Fills a Data object for one document, serializes it to a timestamped XML file in the temp
    ''' folder and returns that path. A missing document or a failed serialization is logged and
    ''' returns "".
    ''' </summary>
    Private Function ExportFOPXML(AuftragsNr As String, AuftragsKennung As IPlugin.Ordertype, Order As IPlugin.Order) As String
        Dim opos As Double
        Dim Dataset As New Data
        Dim Reader As DataRow
        Dim Reader4xsl As DataRow
        Dim EUID As String = lc.GetValue("SELECT szEUID FROM LX_FIRMA")
        Dim Firmaadresse As String = lc.GetValue("SELECT f.szName + ' ' + f.szName2 + ', ' + a.szStrasse + ' ' + a.szHausnummer + ', ' + a.szPlz + ' ' + a.szOrt AS Adresse FROM LX_FIRMA f, LX_FIRMA_ADRESSE a WHERE f.lID_Firma = a.lID_Besitzer")
        Dim Steuernummer As String = lc.GetValue("SELECT szSteuerNr FROM LX_FINAMT")
        Dim Auftragsbestnr As String
        Dim Rechnungsnr As String
        Dim Lieferscheinnr As String
        Dim cmd As String
        ' Quotes are doubled so the number can sit inside SQL string literals. Every query below
        ' that embeds the document number uses this copy.
        Dim SqlAuftragsNr As String = Replace(AuftragsNr, "'", "''")

        Auftragsbestnr = String.Empty
        Rechnungsnr = String.Empty
        Lieferscheinnr = String.Empty

        ' The order confirmation is found through the shared VorgangNr, so it belongs to the same
        ' business process as this document.
        Auftragsbestnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Auftragsbestätigung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")

        If AuftragsKennung = IPlugin.Ordertype.Lieferschein Then
            ' Header data for a delivery note comes from an earlier document type in the same
            ' process. The descending order puts the closest preceding type first. If there is
            ' none, the delivery note's own row is used.
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung < " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "') ORDER BY AuftragsKennung DESC"
            If Not lc.CheckExistance(cmd) Then
                cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            End If
            If Not String.IsNullOrEmpty(Auftragsbestnr) Then
                Dataset.Auftrag.Infoblock.Bezugsnummer = Auftragsbestnr
            End If
        ElseIf AuftragsKennung = IPlugin.Ordertype.Rechnungskorrektur Then
            ' A correction is linked to its invoice through Verweis_weiter_aus_nr matching the
            ' invoice's SheetNr, not through VorgangNr.
            Rechnungsnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Rechnung & " AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung < " & IPlugin.Ordertype.Rechnung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "') ORDER BY AuftragsKennung DESC"
            If Not lc.CheckExistance(cmd) Then
                cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            End If
            If Not String.IsNullOrEmpty(Rechnungsnr) Then
                Dataset.Auftrag.Infoblock.Bezugsnummer = Rechnungsnr
            End If
        Else
            ' Any other type takes its header from its own row. The delivery note of the same
            ' process is used only as a reference.
            Lieferscheinnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            If Not String.IsNullOrEmpty(Lieferscheinnr) Then
                Dataset.Auftrag.Infoblock.Bezugsnummer = Lieferscheinnr
            End If
        End If

        Reader = FixRow4xsl(lc.GetRow(cmd))

        If Reader IsNot Nothing Then
            Reader = FixRow4xsl(FixRow(Reader))
        Else
            AddLog("XML Export " & AuftragsNr & " existiert nicht", "", LogIcons.Error)
            Return ""
        End If

        ' Only 0 counts as taxable. Any other value prints "NEIN".
        If Reader("bKonditionen_keine_ust") = 0 Then
            Dataset.Auftrag.Adresse.fSteuerbar = "JA"
        Else
            Dataset.Auftrag.Adresse.fSteuerbar = "NEIN"
        End If

        Dataset.Auftrag.Adresse.KundeAnrede = CStr(Reader("Anschrift_Anrede"))

        Dataset.Auftrag.Absender = Firmaadresse
        Dataset.Auftrag.Adresse.KundeAnsprech = CStr(Reader("Anschrift_Ansprech"))
        Dataset.Auftrag.Adresse.KundeFirma = CStr(Reader("Anschrift_Firma"))
        Dataset.Auftrag.Adresse.KundeLand = CStr(Reader("Anschrift_Land"))
        Dataset.Auftrag.Adresse.KundeNameVorname = CStr(Reader("Anschrift_Vorname") & " " & Reader("Anschrift_Name"))
        Dataset.Auftrag.Adresse.KundePLZ_ORT = CStr(Reader("Anschrift_Plz") & " " & Reader("Anschrift_Ort"))
        Dataset.Auftrag.Adresse.KundeStrasse = CStr(Reader("Anschrift_Strasse") & " " & Reader("Anschrift_HausNr"))
        Dataset.Auftrag.Adresse.KundeZusatz = CStr(Reader("Anschrift_Zusatz"))
        Dataset.Auftrag.Adresse.KundeTelefon1 = CStr(Reader("Anschrift_Tel1"))
        Dataset.Auftrag.AFF1 = CStr(Reader("szUserdefined1"))
        Dataset.Auftrag.AFF2 = CStr(Reader("szUserdefined2"))
        Dataset.Auftrag.AFF3 = CStr(Reader("szUserdefined3"))
        Dataset.Auftrag.AFF4 = CStr(Reader("szUserdefined4"))
        Dataset.Auftrag.AFF5 = CStr(Reader("szUserdefined5"))
        Dataset.Auftrag.AFF6 = CStr(Reader("szUserdefined6"))

        ' These are the export date and time, not the document's own date.
        Try
            Dataset.Auftrag.Infoblock.Belegdatum = Now.ToString("dd.MM.yyyy")
            Dataset.Auftrag.Infoblock.Belegzeit = Now.ToString("HH:mm:ss")
        Catch ex As Exception
        End Try

        ' If tsLieferTermin is empty or not a date, Lieferdatum stays unset.
        Try
            Dataset.Auftrag.Infoblock.Lieferdatum = CDate(Reader("tsLieferTermin")).ToString("dd.MM.yyyy")
        Catch ex As Exception
        End Try
        Dataset.Auftrag.Infoblock.Fax = CStr(Reader("Anschrift_Fax"))
        Dataset.Auftrag.Infoblock.Kundennr = CStr(Reader("KundenNr"))
        Dataset.Auftrag.Infoblock.SteuerNr = Steuernummer
        Dataset.Auftrag.Infoblock.Bearbeiter = CStr(Reader("Bearbeiter"))

        Dataset.Auftrag.Infoblock.USTIDNR = EUID
        Dataset.Auftrag.Infoblock.KdUSTIDNR = CStr(Reader("Kontierung_EG_ID_Nr"))

        ' On tax-free documents without a VAT ID of their own, the ID is taken from the customer
        ' master record.
        If String.IsNullOrEmpty(CStr(Reader("Kontierung_EG_ID_Nr"))) AndAlso Reader("bKonditionen_keine_ust") = 1 Then
            Dataset.Auftrag.Infoblock.KdUSTIDNR = CStr(lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & Replace(Reader("KundenNr") & "", "'", "''") & "'"))
        End If

        Dataset.Auftrag.Betreff_NR = " Nr. " & AuftragsNr

        ' The reference line prefers the invoice, then the delivery note, then the order
        ' confirmation. Only the first non-empty one is printed.
        If Not String.IsNullOrEmpty(Rechnungsnr) Then
            Dataset.Auftrag.Bezug = "Zu Rechnung Nr.: " & Rechnungsnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Rechnung & " AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(Lieferscheinnr) Then
            Dataset.Auftrag.Bezug = "Zu Lieferschein Nr.: " & Lieferscheinnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(Auftragsbestnr) Then
            Dataset.Auftrag.Bezug = "Zu Auftragsbestätigung Nr.: " & Auftragsbestnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Auftragsbestätigung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        End If

        ' Delivery notes get no header text, no fixed additional text and no footer.
        If AuftragsKennung <> IPlugin.Ordertype.Lieferschein Then
            Dataset.Auftrag.Auftragsbeschreibung = CStr(Reader("Texte_Kopftext"))

            If lc.CheckExistance("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'") Then
                ' The fixed additional text goes before the document's footer text.
                Dataset.Auftrag.Nachbemerkungen = lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'")
            End If

            Dataset.Auftrag.Nachbemerkungen &= Reader("Texte_Fusstext")
        End If
        ' Invoices use the invoice-specific payment text when it is filled. Only CR LF pairs are
        ' replaced, so a lone LF stays as it is.
        If AuftragsKennung = IPlugin.Ordertype.Rechnung And Not String.IsNullOrEmpty(Reader("Konditionen_Skonto_Text_Rechng")) Then
            Dataset.Auftrag.Zahlungsbedingung = Replace(Reader("Konditionen_Skonto_Text_Rechng"), vbCrLf, "&#x85;")
        Else
            Dataset.Auftrag.Zahlungsbedingung = Replace(Reader("Konditionen_Skonto_Text"), vbCrLf, "&#x85;")
        End If


        Dataset.Auftrag.Lieferart = Reader("Konditionen_Lieferart")
        If Not String.IsNullOrEmpty(Lieferscheinnr) Then
            Dataset.Auftrag.Betreffbezug = "Zu Lieferschein Nr.: " & Lieferscheinnr
        End If
        Dataset.Auftrag.BestellNr = Reader("BestellNr")
        Dataset.Auftrag.AuftragsNr = AuftragsNr
        ' One position is created per order item. Order.Items is read 1-based, hence i + 1.
        ReDim Dataset.Auftrag.Auftragspos(Order.Items.Count - 1)
        For i = 0 To Order.Items.Count - 1
            Dim ItemPos As IPlugin.Item = Order.Items.Item(i + 1)
            Dim SqlItemNo As String = Replace(ItemPos.ItemNo, "'", "''")
            ' A position row is matched by document, article number and quantity. The quantity
            ' uses "." as its decimal separator to suit the SQL literal.
            Dim ItemReader As DataRow = FixRow(lc.GetRow("SELECT * FROM FK_AuftragPos WHERE AuftragsNr = '" & SqlAuftragsNr & "' AND AuftragsKennung = " & AuftragsKennung & " And Artikel_Menge = '" & ItemPos.OrderQuantity.ToString.Replace(",", ".") & "' And ArtikelNr = '" & SqlItemNo & "'"))
            Reader4xsl = FixRow4xsl(FixRow(lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & SqlItemNo & "'")))

            ' Running net total. Uebertrag and Zwischensumme include the current position: for
            ' nets of 10.00 and 5.50, the second position shows 15.50.
            opos += ItemReader("Summen_netto")
            Dataset.Auftrag.Auftragspos(i).Artikel_EZP = Val(ItemReader("Summen_preis")).ToString("0.0000")
            Dataset.Auftrag.Auftragspos(i).Artikel_EZPbrutto = Val(ItemReader("dftArtikelpreisBrutto")).ToString("0.0000")
            Dataset.Auftrag.Auftragspos(i).Artikel_GSP = Val(ItemReader("Summen_netto")).ToString("0.00")
            ' Gross equals net plus the position's VAT amount, for example 100.00 + 19.00 =
            ' 119.00.
            Dataset.Auftrag.Auftragspos(i).Artikel_GSPbrutto = Val(ItemReader("Summen_netto") + ItemReader("Summen_ust_gesamt")).ToString("0.00")
            Dataset.Auftrag.Auftragspos(i).Artikel_NR = CStr(ItemReader("ArtikelNr"))
            Dataset.Auftrag.Auftragspos(i).Artikel_Rabatt = Val(ItemReader("Summen_rabatt_proz")).ToString("0.00")

            ' Lines without an article description, such as pure text lines, use PosText. In that
            ' case Artikel_Text2 stays empty.
            If String.IsNullOrEmpty(CStr(ItemReader("Artikel_Bezeichnung"))) Then
                Dataset.Auftrag.Auftragspos(i).Artikel_Text = CStr(ItemReader("PosText"))
            Else
                Dataset.Auftrag.Auftragspos(i).Artikel_Text = CStr(ItemReader("Artikel_Bezeichnung"))
                Dataset.Auftrag.Auftragspos(i).Artikel_Text2 = CStr(ItemPos.Desc)
            End If

            Dataset.Auftrag.Auftragspos(i).Einheit = CStr(ItemReader("Artikel_Einheit"))
            ' Weight is kg per unit times quantity, rounded to 4 places. For example, 1.23456 × 2
            ' gives 2.4691. The total weight sums these rounded values.
            Dataset.Auftrag.Auftragspos(i).Pos_Gesamt_Gewicht = Math.Round(ItemReader("Artikel_kg_Einheit") * ItemReader("Artikel_Menge"), 4)
            Dataset.Auftrag.Gesamtgewicht += Math.Round(ItemReader("Artikel_kg_Einheit") * ItemReader("Artikel_Menge"), 4)
            Dataset.Auftrag.Auftragspos(i).Menge = Val(ItemReader("Artikel_Menge")).ToString("0.0000")
            Dataset.Auftrag.Auftragspos(i).Pos_Gesamt_UST = Val(ItemReader("Summen_ust_gesamt")).ToString("0.00")
            ' Position types 2 and 3 get no position number.
            If Not (ItemReader("PosTyp") = 3 Or ItemReader("PosTyp") = 2) Then
                Dataset.Auftrag.Auftragspos(i).PositionNr = CStr(ItemReader("szPosNr"))
            End If
            Dataset.Auftrag.Auftragspos(i).Uebertrag = Val(opos).ToString("0.00")
            Dataset.Auftrag.Auftragspos(i).Ust_Proz = Val(ItemReader("Summen_ust_proz")).ToString("0.00")
            Dataset.Auftrag.Auftragspos(i).Zwischensumme = CStr(opos)
            Dataset.Auftrag.Auftragspos(i).Pos_Eingang = Now.ToString("dd.MM.yyyy")

            ' Barcode and label-count lookups must not stop the export. On any error, these two
            ' fields stay empty.
            Try
                Reader4xsl = FixRow(lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ItemReader("ArtikelNr") & "", "'", "''") & "'"))
                Dataset.Auftrag.Auftragspos(i).Pos_EAN = CStr(Reader4xsl("szHauptbarcode"))

                ' The label count is filled only for profiles whose special code contains "1044".
                If selectedprofile.SpecialCode.Contains("1044") Then
                    Dataset.Auftrag.Auftragspos(i).Pos_Etikettenanzahl = CStr(Reader4xsl("szUserdefined6"))
                End If

            Catch ex As Exception

            End Try
        Next

        ' The overall discount block is written only when a discount percentage is set. It covers
        ' the main-service net only: for 200.00 at 10 %, the result is 180.00.
        If Reader("Konditionen_Rabatt_Proz") > 0 Then
            Dataset.Auftrag.RabattaufHauptleistung.AUFTR_GESAMT_HAUPTL_NET = Val(Reader("Summen_netto_haupt")).ToString("0.00")
            Dataset.Auftrag.RabattaufHauptleistung.ZWS_AUFTR_GESAUFTR_DEM = "Zwischensumme"
            Dataset.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.ah = "abzgl. " & Val(Reader("Konditionen_Rabatt_Proz")).ToString("0.00") & "% Gesamtrabatt (ohne Lohnl.)"
            Dataset.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_NET_HAUPTL_NACH_RAB_ABZUG = Val(Reader("Summen_netto_haupt") * (1 - Reader("Konditionen_Rabatt_Proz") / 100)).ToString("0.00")
            Dataset.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_RAB_GESAUFTR_DEM = "-" & Val(Reader("Konditionen_Rabatt")).ToString("0.00")
        End If
        Dataset.Auftrag.GesamtNettoText = "Gesamt Netto"
        ' The discount is applied to the main net only, then the secondary net is added. For
        ' example, 200.00 × 0.9 + 50.00 = 230.00.
        Dataset.Auftrag.GesamtNetto = Val(Reader("Summen_netto_haupt") * (1 - Reader("Konditionen_Rabatt_Proz") / 100) + Reader("Summen_netto_neben")).ToString("0.00")
        Dataset.Auftrag.Gesamtbetragtext = "Gesamtbetrag"
        ' The grand total is taken as stored, not recomputed from the positions.
        Dataset.Auftrag.Gesamtbetrag = Val(Reader("Summen_gesamt")).ToString("0.00")


        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp") Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp")
        End If
        ' The file name is the document number plus the export timestamp to the second.
        Dim Dateiname As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\" & AuftragsNr & "-" & Now.ToString("yyyyMMdd HHmmss") & ".xml"
        Try
            Serializer.SerializeProfile(Dataset, Dateiname, GetType(Data), "", "", "")
        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
            Return ""
        End Try


        ExportFOPXML = Dateiname

    End Function

End Class
