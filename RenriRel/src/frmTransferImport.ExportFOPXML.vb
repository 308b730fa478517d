' Builds the XML data for one order document and writes it to a file. It first reads company-wide
' values, then works out which FK_Auftrag row supplies the header, based on the document type and
' related documents in the same VorgangNr. Next it copies header fields into a Data object. It
' adds one position per order item, matched against FK_AuftragPos and FK_Artikel, and keeps a
' running net sum and total weight. Finally it adds the discount and total lines and serializes
' the object into a per-user temp folder. All database access goes through lc, and every failure
' path logs through AddLog and returns "".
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
        ' Running net total over the positions in loop order, shown on each position as Uebertrag
        ' and Zwischensumme. For example, nets of 10.00 and 5.50 give 10.00 on the first position
        ' and 15.50 on the second.
        Dim laufendeNettoSumme As Double
        Dim xmlData As New Data
        Dim Kopf As DataRow
        Dim ArtikelRow As DataRow
        ' These three company values are read once per export and do not depend on the document.
        Dim EUID As String = lc.GetValue("SELECT szEUID FROM LX_FIRMA")
        Dim Firmaadresse As String = lc.GetValue("SELECT f.szName + ' ' + f.szName2 + ', ' + a.szStrasse + ' ' + a.szHausnummer + ', ' + a.szPlz + ' ' + a.szOrt AS Adresse FROM LX_FIRMA f, LX_FIRMA_ADRESSE a WHERE f.lID_Firma = a.lID_Besitzer")
        Dim Steuernummer As String = lc.GetValue("SELECT szSteuerNr FROM LX_FINAMT")
        Dim Auftragsbestnr As String
        Dim Rechnungsnr As String
        Dim Lieferscheinnr As String
        Dim cmd As String
        ' Doubles single quotes so the number can sit inside SQL string literals, for example O'1
        ' becomes O''1. Every query that embeds the order number uses this variable.
        Dim SqlAuftragsNr As String = Replace(AuftragsNr, "'", "''")

        Auftragsbestnr = String.Empty
        Rechnungsnr = String.Empty
        Lieferscheinnr = String.Empty

        ' The order confirmation number from the same VorgangNr is looked up for every document
        ' type. Later code treats an empty result as "no confirmation".
        Auftragsbestnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Auftragsbestätigung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")

        If AuftragsKennung = IPlugin.Ordertype.Lieferschein Then
            ' For a delivery note, the header comes from a document type numbered below
            ' Lieferschein in the same VorgangNr. ORDER BY DESC puts the highest such type first.
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung < " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "') ORDER BY AuftragsKennung DESC"
            ' If no earlier document exists in the process, the delivery note's own row is used
            ' instead.
            If Not lc.CheckExistance(cmd) Then
                cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            End If
            If Not String.IsNullOrEmpty(Auftragsbestnr) Then
                xmlData.Auftrag.Infoblock.Bezugsnummer = Auftragsbestnr
            End If
        ElseIf AuftragsKennung = IPlugin.Ordertype.Rechnungskorrektur Then
            ' The corrected invoice is reached through its SheetNr, which equals the correction's
            ' Verweis_weiter_aus_nr, not through VorgangNr.
            Rechnungsnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Rechnung & " AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")
            ' As with delivery notes, the header prefers a document type numbered below Rechnung
            ' in the same process and falls back to the correction itself.
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung < " & IPlugin.Ordertype.Rechnung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "') ORDER BY AuftragsKennung DESC"
            If Not lc.CheckExistance(cmd) Then
                cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            End If
            If Not String.IsNullOrEmpty(Rechnungsnr) Then
                xmlData.Auftrag.Infoblock.Bezugsnummer = Rechnungsnr
            End If
        Else
            ' For all other types, the header is the document itself, and a delivery note in the
            ' same process only supplies the reference number.
            Lieferscheinnr = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")
            cmd = "SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "'"
            If Not String.IsNullOrEmpty(Lieferscheinnr) Then
                xmlData.Auftrag.Infoblock.Bezugsnummer = Lieferscheinnr
            End If
        End If

        Kopf = FixRow4xsl(lc.GetRow(cmd))

        ' A header that is Nothing means the document was not found, so nothing is written and ""
        ' is returned.
        If Kopf IsNot Nothing Then
            Kopf = FixRow4xsl(FixRow(Kopf))
        Else
            AddLog("XML Export " & AuftragsNr & " existiert nicht", "", LogIcons.Error)
            Return ""
        End If

        ' A no-VAT flag of 0 marks the customer as taxable. Any other value gives "NEIN".
        If Kopf("bKonditionen_keine_ust") = 0 Then
            xmlData.Auftrag.Adresse.fSteuerbar = "JA"
        Else
            xmlData.Auftrag.Adresse.fSteuerbar = "NEIN"
        End If

        xmlData.Auftrag.Adresse.KundeAnrede = CStr(Kopf("Anschrift_Anrede"))

        xmlData.Auftrag.Absender = Firmaadresse
        xmlData.Auftrag.Adresse.KundeAnsprech = CStr(Kopf("Anschrift_Ansprech"))
        xmlData.Auftrag.Adresse.KundeFirma = CStr(Kopf("Anschrift_Firma"))
        xmlData.Auftrag.Adresse.KundeLand = CStr(Kopf("Anschrift_Land"))
        xmlData.Auftrag.Adresse.KundeNameVorname = CStr(Kopf("Anschrift_Vorname") & " " & Kopf("Anschrift_Name"))
        xmlData.Auftrag.Adresse.KundePLZ_ORT = CStr(Kopf("Anschrift_Plz") & " " & Kopf("Anschrift_Ort"))
        xmlData.Auftrag.Adresse.KundeStrasse = CStr(Kopf("Anschrift_Strasse") & " " & Kopf("Anschrift_HausNr"))
        xmlData.Auftrag.Adresse.KundeZusatz = CStr(Kopf("Anschrift_Zusatz"))
        xmlData.Auftrag.Adresse.KundeTelefon1 = CStr(Kopf("Anschrift_Tel1"))
        xmlData.Auftrag.AFF1 = CStr(Kopf("szUserdefined1"))
        xmlData.Auftrag.AFF2 = CStr(Kopf("szUserdefined2"))
        xmlData.Auftrag.AFF3 = CStr(Kopf("szUserdefined3"))
        xmlData.Auftrag.AFF4 = CStr(Kopf("szUserdefined4"))
        xmlData.Auftrag.AFF5 = CStr(Kopf("szUserdefined5"))
        xmlData.Auftrag.AFF6 = CStr(Kopf("szUserdefined6"))

        Try
            ' Document date and time are the moment of export, not a value stored in the database.
            xmlData.Auftrag.Infoblock.Belegdatum = Now.ToString("dd.MM.yyyy")
            xmlData.Auftrag.Infoblock.Belegzeit = Now.ToString("HH:mm:ss")
        Catch ex As Exception
        End Try

        Try
            ' If the delivery date can't be converted to a date, Lieferdatum stays unset instead
            ' of stopping the export.
            xmlData.Auftrag.Infoblock.Lieferdatum = CDate(Kopf("tsLieferTermin")).ToString("dd.MM.yyyy")
        Catch ex As Exception
        End Try
        xmlData.Auftrag.Infoblock.Fax = CStr(Kopf("Anschrift_Fax"))
        xmlData.Auftrag.Infoblock.Kundennr = CStr(Kopf("KundenNr"))
        xmlData.Auftrag.Infoblock.SteuerNr = Steuernummer
        xmlData.Auftrag.Infoblock.Bearbeiter = CStr(Kopf("Bearbeiter"))

        xmlData.Auftrag.Infoblock.USTIDNR = EUID
        xmlData.Auftrag.Infoblock.KdUSTIDNR = CStr(Kopf("Kontierung_EG_ID_Nr"))

        ' The customer's VAT ID is taken from the customer master only when the header has none
        ' and the document is flagged as free of VAT.
        If String.IsNullOrEmpty(CStr(Kopf("Kontierung_EG_ID_Nr"))) AndAlso Kopf("bKonditionen_keine_ust") = 1 Then
            xmlData.Auftrag.Infoblock.KdUSTIDNR = CStr(lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & Replace(Kopf("KundenNr") & "", "'", "''") & "'"))
        End If

        ' The leading space is part of the value.
        xmlData.Auftrag.Betreff_NR = " Nr. " & AuftragsNr

        ' Only one reference line is written, in the priority invoice, then delivery note, then
        ' confirmation. An invoice with a delivery note in its process therefore refers to the
        ' delivery note even when a confirmation also exists.
        If Not String.IsNullOrEmpty(Rechnungsnr) Then
            xmlData.Auftrag.Bezug = "Zu Rechnung Nr.: " & Rechnungsnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Rechnung & " AND SheetNr = (SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(Lieferscheinnr) Then
            xmlData.Auftrag.Bezug = "Zu Lieferschein Nr.: " & Lieferscheinnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Lieferschein & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        ElseIf Not String.IsNullOrEmpty(Auftragsbestnr) Then
            xmlData.Auftrag.Bezug = "Zu Auftragsbestätigung Nr.: " & Auftragsbestnr & " vom " & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = " & IPlugin.Ordertype.Auftragsbestätigung & " AND VorgangNr = (SELECT VorgangNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & SqlAuftragsNr & "')")).ToString("dd.MM.yyyy")
        End If

        ' Delivery notes carry no header text and no footer text.
        If AuftragsKennung <> IPlugin.Ordertype.Lieferschein Then
            xmlData.Auftrag.Auftragsbeschreibung = CStr(Kopf("Texte_Kopftext"))

            If lc.CheckExistance("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'") Then
                ' The standard text block "ZusatzText" comes first, and the document's footer is
                ' appended directly after it with no separator.
                xmlData.Auftrag.Nachbemerkungen = lc.GetValue("SELECT Text FROM FK_Textbaustein WHERE lKategorie = 2 AND Text_Name = 'ZusatzText'")
            End If

            xmlData.Auftrag.Nachbemerkungen &= Kopf("Texte_Fusstext")
        End If
        ' Invoices use the invoice-specific payment text when it is not empty. In both branches,
        ' CR/LF line breaks are replaced by the character reference &#x85;.
        If AuftragsKennung = IPlugin.Ordertype.Rechnung And Not String.IsNullOrEmpty(Kopf("Konditionen_Skonto_Text_Rechng")) Then
            xmlData.Auftrag.Zahlungsbedingung = Replace(Kopf("Konditionen_Skonto_Text_Rechng"), vbCrLf, "&#x85;")
        Else
            xmlData.Auftrag.Zahlungsbedingung = Replace(Kopf("Konditionen_Skonto_Text"), vbCrLf, "&#x85;")
        End If


        xmlData.Auftrag.Lieferart = Kopf("Konditionen_Lieferart")
        If Not String.IsNullOrEmpty(Lieferscheinnr) Then
            xmlData.Auftrag.Betreffbezug = "Zu Lieferschein Nr.: " & Lieferscheinnr
        End If
        xmlData.Auftrag.BestellNr = Kopf("BestellNr")
        xmlData.Auftrag.AuftragsNr = AuftragsNr
        ' The array gets one slot per order item, so an empty order gives a zero-length array.
        ' Order.Items is indexed from 1, hence Item(i + 1).
        ReDim xmlData.Auftrag.Auftragspos(Order.Items.Count - 1)
        For i = 0 To Order.Items.Count - 1
            Dim ItemPos As IPlugin.Item = Order.Items.Item(i + 1)
            Dim SqlItemNo As String = Replace(ItemPos.ItemNo, "'", "''")
            ' The position row is matched by order number, type, quantity and article number. The
            ' quantity is written with a decimal point, so 2,5 becomes 2.5.
            Dim PosRow As DataRow = FixRow(lc.GetRow("SELECT * FROM FK_AuftragPos WHERE AuftragsNr = '" & SqlAuftragsNr & "' AND AuftragsKennung = " & AuftragsKennung & " And Artikel_Menge = '" & ItemPos.OrderQuantity.ToString.Replace(",", ".") & "' And ArtikelNr = '" & SqlItemNo & "'"))
            ArtikelRow = FixRow4xsl(FixRow(lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & SqlItemNo & "'")))

            ' The sum is increased before the fields are filled, so Uebertrag already includes the
            ' current position.
            laufendeNettoSumme += PosRow("Summen_netto")
            xmlData.Auftrag.Auftragspos(i).Artikel_EZP = Val(PosRow("Summen_preis")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(i).Artikel_EZPbrutto = Val(PosRow("dftArtikelpreisBrutto")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(i).Artikel_GSP = Val(PosRow("Summen_netto")).ToString("0.00")
            ' Gross position total is net plus the position's VAT amount, for example 100.00 +
            ' 19.00 = 119.00.
            xmlData.Auftrag.Auftragspos(i).Artikel_GSPbrutto = Val(PosRow("Summen_netto") + PosRow("Summen_ust_gesamt")).ToString("0.00")
            xmlData.Auftrag.Auftragspos(i).Artikel_NR = CStr(PosRow("ArtikelNr"))
            xmlData.Auftrag.Auftragspos(i).Artikel_Rabatt = Val(PosRow("Summen_rabatt_proz")).ToString("0.00")

            If String.IsNullOrEmpty(CStr(PosRow("Artikel_Bezeichnung"))) Then
                xmlData.Auftrag.Auftragspos(i).Artikel_Text = CStr(PosRow("PosText"))
            Else
                xmlData.Auftrag.Auftragspos(i).Artikel_Text = CStr(PosRow("Artikel_Bezeichnung"))
                xmlData.Auftrag.Auftragspos(i).Artikel_Text2 = ItemPos.Desc
            End If

            xmlData.Auftrag.Auftragspos(i).Einheit = CStr(PosRow("Artikel_Einheit"))
            ' Unit weight times quantity, rounded to four places, for example 0.33333 × 3 =
            ' 0.99999, which becomes 1.0. The same value is added to the document's total weight.
            xmlData.Auftrag.Auftragspos(i).Pos_Gesamt_Gewicht = Math.Round(PosRow("Artikel_kg_Einheit") * PosRow("Artikel_Menge"), 4)
            xmlData.Auftrag.Gesamtgewicht += Math.Round(PosRow("Artikel_kg_Einheit") * PosRow("Artikel_Menge"), 4)
            xmlData.Auftrag.Auftragspos(i).Menge = Val(PosRow("Artikel_Menge")).ToString("0.0000")
            xmlData.Auftrag.Auftragspos(i).Pos_Gesamt_UST = Val(PosRow("Summen_ust_gesamt")).ToString("0.00")
            ' Positions of PosTyp 2 or 3 get no position number.
            If Not (PosRow("PosTyp") = 3 Or PosRow("PosTyp") = 2) Then
                xmlData.Auftrag.Auftragspos(i).PositionNr = CStr(PosRow("szPosNr"))
            End If
            xmlData.Auftrag.Auftragspos(i).Uebertrag = Val(laufendeNettoSumme).ToString("0.00")
            xmlData.Auftrag.Auftragspos(i).Ust_Proz = Val(PosRow("Summen_ust_proz")).ToString("0.00")
            ' Unlike Uebertrag, this field holds the running sum as an unformatted string.
            xmlData.Auftrag.Auftragspos(i).Zwischensumme = CStr(laufendeNettoSumme)
            xmlData.Auftrag.Auftragspos(i).Pos_Eingang = Now.ToString("dd.MM.yyyy")

            Try
                ' The article is looked up again by the position's article number to get the
                ' barcode. The label count is added only for profiles whose SpecialCode contains
                ' "1044". Any error leaves these two fields unset for this position.
                ArtikelRow = FixRow(lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(PosRow("ArtikelNr") & "", "'", "''") & "'"))
                xmlData.Auftrag.Auftragspos(i).Pos_EAN = CStr(ArtikelRow("szHauptbarcode"))

                If selectedprofile.SpecialCode.Contains("1044") Then
                    xmlData.Auftrag.Auftragspos(i).Pos_Etikettenanzahl = CStr(ArtikelRow("szUserdefined6"))
                End If

            Catch ex As Exception

            End Try
        Next

        ' The discount lines appear only when a discount percentage is set. For example, 200.00 at
        ' 10 % gives 180.00 after the deduction.
        If Kopf("Konditionen_Rabatt_Proz") > 0 Then
            xmlData.Auftrag.RabattaufHauptleistung.AUFTR_GESAMT_HAUPTL_NET = Val(Kopf("Summen_netto_haupt")).ToString("0.00")
            xmlData.Auftrag.RabattaufHauptleistung.ZWS_AUFTR_GESAUFTR_DEM = "Zwischensumme"
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.ah = "abzgl. " & Val(Kopf("Konditionen_Rabatt_Proz")).ToString("0.00") & "% Gesamtrabatt (ohne Lohnl.)"
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_NET_HAUPTL_NACH_RAB_ABZUG = Val(Kopf("Summen_netto_haupt") * (1 - Kopf("Konditionen_Rabatt_Proz") / 100)).ToString("0.00")
            xmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_RAB_GESAUFTR_DEM = "-" & Val(Kopf("Konditionen_Rabatt")).ToString("0.00")
        End If
        xmlData.Auftrag.GesamtNettoText = "Gesamt Netto"
        ' The discount is applied to the main net only, then the secondary net is added. For
        ' example, 200.00 × 0.9 + 50.00 = 230.00.
        xmlData.Auftrag.GesamtNetto = Val(Kopf("Summen_netto_haupt") * (1 - Kopf("Konditionen_Rabatt_Proz") / 100) + Kopf("Summen_netto_neben")).ToString("0.00")
        xmlData.Auftrag.Gesamtbetragtext = "Gesamtbetrag"
        ' The grand total is copied from the header and is not recomputed from the positions.
        xmlData.Auftrag.Gesamtbetrag = Val(Kopf("Summen_gesamt")).ToString("0.00")


        ' The output folder sits under the user's roaming application data and is created on first
        ' use.
        If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp") Then
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp")
        End If
        ' The file name is the order number followed by a yyyyMMdd HHmmss timestamp, so repeated
        ' exports of one document produce separate files.
        Dim Dateiname As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\" & AuftragsNr & "-" & Now.ToString("yyyyMMdd HHmmss") & ".xml"
        Try
            ' A serialization error is logged and "" is returned, so callers treat "" as "no
            ' file".
            Serializer.SerializeProfile(xmlData, Dateiname, GetType(Data), "", "", "")
        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
            Return ""
        End Try


        ' On success the full path of the written XML file is returned.
        ExportFOPXML = Dateiname

    End Function

End Class
