' Builds order documents from the FK_ order tables and turns them into files. ExportLxXML_alt
' reads an order head, its positions, its PosTyp 3 lines and two tax-sum tables. It fills a Data
' object and serializes it to XML in the profile's PDF folder, returning the path, or "" on
' failure. PrintBonAddonWithFOP takes the data file from ExportFOPXML and renders it with java
' fop.jar and an XSL template into a timestamped PDF, which it then prints and can mail.
' Afterwards it moves the data file into Exportpath\xml4pdf. Both functions use Main.lc for
' database access and Main.selectedProfile for folders and switches.
Imports System.IO
Imports System.Text

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    Private Function ExportLxXML_alt(ByVal AuftragsNr As String, AuftragsKennung As IPlugin.Ordertype, Optional pdfÜberschrift As String = "", Optional NVENr As String = "") As String
        Dim d As String, r As DataRow

        Dim USTIDNR, StNr As String
        USTIDNR = Main.lc.GetValue("Select szEUID FROM LX_FIRMA")
        StNr = Main.lc.GetValue("Select szSteuerNr FROM LX_FINAMT")
        Dim XmlData As New Data
        ' When no heading is given, the order type's enum name is used, both in Betreff_NR and in
        ' the output file name.
        If String.IsNullOrEmpty(pdfÜberschrift) = True Then pdfÜberschrift = AuftragsKennung.ToString
        ' Single quotes in AuftragsNr are doubled so the value stays inside its SQL string
        ' literal; if no head row is found, the export logs and returns "" before any other query
        ' runs.
        d = "Select * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'"
        r = Main.lc.GetRow(d)
        If r Is Nothing = False Then
            r = FixRow(r)
        Else
            AddLog("XML Export " & pdfÜberschrift & " " & AuftragsNr & " existiert nicht", "", LogIcons.Error)
            Return ""
        End If

        ' Only positions whose PosTyp is not 3 become Auftragspos entries, in LfdNr order; the
        ' PosTyp 3 lines are read separately below and printed as NBL entries.
        d = "SELECT * FROM FK_AuftragPos WHERE PosTyp <> 3 AND AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(r.Item("AuftragsNr").ToString, "'", "''") & "' ORDER BY LfdNr"
        Dim rAuftragPos As DataTable = Main.lc.GetTable(d)
        ' Only this table is checked for Nothing; an empty table still passes and gives an empty
        ' position array.
        If rAuftragPos Is Nothing Then
            AddLog("es existiert keine Positionen im Auftrag " & AuftragsNr, "", LogIcons.Error)
            Return ""
        End If

        d = "SELECT * FROM FK_AuftragPos WHERE PosTyp = 3 AND AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(r.Item("AuftragsNr").ToString, "'", "''") & "' ORDER BY LfdNr"
        Dim rAuftragPD As DataTable = Main.lc.GetTable(d)
        d = "SELECT * FROM FK_PosSum WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(r.Item("AuftragsNr").ToString, "'", "''") & "'"
        Dim rAuftragPDUSt As DataTable = Main.lc.GetTable(d)
        d = "SELECT * FROM FK_PosSumNeben WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(r.Item("AuftragsNr").ToString, "'", "''") & "'"
        Dim rAuftragNebenUSt As DataTable = Main.lc.GetTable(d)
        ' The flag 0 means the order carries VAT, so the address is marked "JA"; any other value
        ' gives "NEIN".
        If r.Item("bKonditionen_keine_ust") = 0 Then
            XmlData.Auftrag.Adresse.fSteuerbar = "JA"
        Else
            XmlData.Auftrag.Adresse.fSteuerbar = "NEIN"
        End If
        XmlData.Auftrag.Adresse.KundeAnrede = r.Item("Anschrift_Anrede")
        XmlData.Auftrag.Adresse.KundeAnsprech = r.Item("Anschrift_Ansprech")   'Ansprechpartner ist weg
        XmlData.Auftrag.Adresse.KundeFirma = r.Item("Anschrift_Firma")
        XmlData.Auftrag.Adresse.KundeLand = r.Item("Anschrift_Land")   'Fuhrpark bzw. Wagennummer ist weg
        ' The parts are joined with a space, so when both are empty the field holds a single
        ' space.
        XmlData.Auftrag.Adresse.KundeNameVorname = r.Item("Anschrift_Vorname") & " " & r.Item("Anschrift_Name")
        XmlData.Auftrag.Adresse.KundePLZ_ORT = r.Item("Anschrift_Plz") & " " & r.Item("Anschrift_Ort")
        XmlData.Auftrag.Adresse.KundeStrasse = r.Item("Anschrift_Strasse") & " " & r.Item("Anschrift_HausNr")   'KundenStra+NR incl
        XmlData.Auftrag.Adresse.KundeZusatz = r.Item("Anschrift_Zusatz")   ' weg Bankverbindung
        XmlData.Auftrag.Infoblock.Belegdatum = r.Item("Datum_erfassung")
        XmlData.Auftrag.Infoblock.Lieferdatum = r.Item("tsLieferTermin")
        XmlData.Auftrag.Infoblock.Bezugsnummer = "Zu Lieferschein Nr.: ist noch auszulesen vom 21.02.2017"
        XmlData.Auftrag.Infoblock.Fax = r.Item("Anschrift_Fax")
        XmlData.Auftrag.Infoblock.Kundennr = r.Item("KundenNr")
        XmlData.Auftrag.Infoblock.SteuerNr = StNr
        XmlData.Auftrag.Infoblock.USTIDNR = USTIDNR
        XmlData.Auftrag.Infoblock.KdUSTIDNR = r.Item("Kontierung_EG_ID_Nr")    'Kontierung_EG_ID_Nr  wird hier eingetragen
        XmlData.Auftrag.Betreff_NR = pdfÜberschrift & " Nr. " & AuftragsNr

        XmlData.Auftrag.Auftragsbeschreibung = r.Item("Texte_Kopftext")     'Kopftext ist besch eibung
        ' Running net total of the positions, used for each position's Uebertrag and
        ' Zwischensumme.
        Dim SumNetto As Double


        ' ReDim to Count - 1 sizes the array to exactly one entry per row; with zero rows
        ' ReDim(-1) makes an empty array and the loop is skipped.
        ReDim XmlData.Auftrag.Auftragspos(rAuftragPos.Rows.Count - 1)
        For i As Integer = 0 To rAuftragPos.Rows.Count - 1
            Dim row As DataRow = FixRow(rAuftragPos.Rows(i))
            SumNetto += row.Item("Summen_netto")
            ' Val then ToString pins the digits, for example 2.5 becomes 2.5000, using the current
            ' culture's decimal separator.
            XmlData.Auftrag.Auftragspos(i).Artikel_EZP = Val(row.Item("Summen_preis")).ToString("0.0000")  'EZPreis
            XmlData.Auftrag.Auftragspos(i).Artikel_GSP = Val(row.Item("Summen_netto")).ToString("0.00")   'Gesamtpreis
            XmlData.Auftrag.Auftragspos(i).Artikel_GSPbrutto = Val(row.Item("Summen_netto") + row.Item("Summen_ust_gesamt")).ToString("0.00")  'Gesamtpreis
            XmlData.Auftrag.Auftragspos(i).Artikel_NR = row.Item("ArtikelNr")
            ' A discount of 10 gives "10.00 %"; an empty value gives Val 0, so "0.00" with no
            ' percent sign.
            XmlData.Auftrag.Auftragspos(i).Artikel_Rabatt = Val(row.Item("Summen_rabatt_proz")).ToString("0.00") & IIf(String.IsNullOrEmpty(row.Item("Summen_rabatt_proz")), "", " %")   'Rabbat
            ' With no article description the position text alone is used; otherwise the position
            ' text, if present, follows the description on a new line.
            If String.IsNullOrEmpty(row.Item("Artikel_Bezeichnung")) = True Then
                XmlData.Auftrag.Auftragspos(i).Artikel_Text = row.Item("PosText")
            Else
                XmlData.Auftrag.Auftragspos(i).Artikel_Text = row.Item("Artikel_Bezeichnung") &
                   IIf(String.IsNullOrEmpty(row.Item("PosText")), "", vbNewLine & row.Item("PosText"))
            End If

            ' For special code 1044, the text after the profile's marker is split into best-before
            ' part and reference number. Example: text after the marker " 5 BZQ: 77" gives Pos_MHD
            ' " 5" and Pos_Bezugsnummer "77". The split happens only when PosText also contains "
            ' BZQ: ".
            If Main.selectedProfile.SpecialCode.Contains("1044") AndAlso XmlData.Auftrag.Auftragspos(i).Artikel_Text.Contains(Main.selectedProfile.ItemBeschreibungText) Then
                'Mhd Splitzung
                Dim mhdStart As Integer = XmlData.Auftrag.Auftragspos(i).Artikel_Text.IndexOf(Main.selectedProfile.ItemBeschreibungText) + Main.selectedProfile.ItemBeschreibungText.Length
                Dim k As String = XmlData.Auftrag.Auftragspos(i).Artikel_Text.Substring(mhdStart)
                If k.Contains(" BZQ:") AndAlso row.Item("PosText").ToString.Contains(" BZQ: ") Then
                    XmlData.Auftrag.Auftragspos(i).Pos_MHD = k.Substring(0, k.IndexOf(" BZQ:"))
                    k = k.Substring(k.IndexOf(" BZQ:"))
                    XmlData.Auftrag.Auftragspos(i).Pos_Bezugsnummer = k.Replace(" BZQ: ", "")
                    ' After the split the main text is the bare description, and Artikel_Text2
                    ' holds PosText up to the first " BZQ: ".
                    XmlData.Auftrag.Auftragspos(i).Artikel_Text = row.Item("Artikel_Bezeichnung")
                    XmlData.Auftrag.Auftragspos(i).Artikel_Text2 = row.Item("PosText").ToString.Substring(0, row.Item("PosText").ToString.IndexOf(" BZQ: "))
                End If
            End If

            XmlData.Auftrag.Auftragspos(i).Einheit = row.Item("Artikel_Einheit")
            ' Line weight is unit weight times quantity rounded to 4 places, e.g. 0.25 kg × 3 =
            ' 0.75; the order total adds up these rounded values.
            XmlData.Auftrag.Auftragspos(i).Pos_Gesamt_Gewicht = Math.Round(row.Item("Artikel_kg_Einheit") * row.Item("Artikel_Menge"), 4)
            XmlData.Auftrag.Gesamtgewicht += Math.Round(row.Item("Artikel_kg_Einheit") * row.Item("Artikel_Menge"), 4)
            XmlData.Auftrag.Auftragspos(i).Menge = Val(row.Item("Artikel_Menge")).ToString("0.0000")  'Menge
            XmlData.Auftrag.Auftragspos(i).Pos_Gesamt_UST = Val(row.Item("Summen_ust_gesamt")).ToString("0.00")  'Ust Summe
            ' Rows with PosTyp 2 or 3 get no position number; PosTyp 3 is already excluded by the
            ' query above.
            If Not (row.Item("PosTyp") = 3 Or row.Item("PosTyp") = 2) Then
                XmlData.Auftrag.Auftragspos(i).PositionNr = row.Item("szPosNr")
            End If
            ' Uebertrag carries the net total up to and including this row, e.g. nets 10 and 5
            ' give "10.00" then "15.00".
            XmlData.Auftrag.Auftragspos(i).Uebertrag = Val(SumNetto).ToString("0.00") 'bzw Gesamtpreis neu summieren
            XmlData.Auftrag.Auftragspos(i).Ust_Proz = Val(row.Item("Summen_ust_proz")).ToString("0.00") & IIf(String.IsNullOrEmpty(row.Item("Summen_ust_proz")), "", " %")
            XmlData.Auftrag.Auftragspos(i).Zwischensumme = SumNetto    ' bzw Gesamtpreis neu summieren
            Dim lRow As DataRow
            ' The article lookup fills EAN and, for code 1044, label count; any exception is
            ' swallowed, so those fields stay as they were and the loop continues.
            Try


                lRow = FixRow(Main.lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(row.Item("ArtikelNr").ToString, "'", "''") & "'"))
                XmlData.Auftrag.Auftragspos(i).Pos_EAN = lRow.Item("szHauptbarcode")
                If Main.selectedProfile.SpecialCode.Contains("1044") Then
                    XmlData.Auftrag.Auftragspos(i).Pos_Etikettenanzahl = lRow.Item("szUserdefined6")
                End If
            Catch ex As Exception

            End Try


        Next

        ' The discount block is filled only for a positive discount rate. Example: main net 200
        ' and discount 20 give "180.00" after deduction and "-20.00" as the discount line.
        If r.Item("Konditionen_Rabatt_Proz") > 0 Then
            ' Ist - Gesamt- Ausgabe "Zwischsensumme  n -rabatt Netto abzgl. ... Rabbat betrag Wert€"
            XmlData.Auftrag.RabattaufHauptleistung.AUFTR_GESAMT_HAUPTL_NET = Val(r.Item("Summen_netto_haupt")).ToString("0.00")  ' gesamt netto haupt
            XmlData.Auftrag.RabattaufHauptleistung.ZWS_AUFTR_GESAUFTR_DEM = "Zwischensumme"

            XmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.ah = "abzgl. " & Val(r.Item("Konditionen_Rabatt_Proz")).ToString("0.00") & "% Gesamtrabatt (ohne Lohnl.)"
            XmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_NET_HAUPTL_NACH_RAB_ABZUG = Val(r.Item("Summen_netto_haupt") - r.Item("Konditionen_Rabatt")).ToString("0.00")  ' gesamt netto haupt nach abzug
            XmlData.Auftrag.AUFTR_IST_GES_RAB_BETRAG_Text.AUFTR_RAB_GESAUFTR_DEM = "-" & Val(r.Item("Konditionen_Rabatt")).ToString("0.00")  ' Gesamt rabatt
        End If


        ' One NBL entry per PosTyp 3 line, with its text and net amount.
        ReDim XmlData.Auftrag.NBL(rAuftragPD.Rows.Count - 1)
        For i As Integer = 0 To rAuftragPD.Rows.Count - 1
            Dim row As DataRow = FixRow(rAuftragPD.Rows(i))
            XmlData.Auftrag.NBL(i).Nebenleistungen_Text = row.Item("PosText").ToString    ' nebenleistung bzw. summen bezeichnung denke ich
            XmlData.Auftrag.NBL(i).Nebenleistungen_Betrag = Val(row.Item("Summen_netto")).ToString("0.00")
        Next
        XmlData.Auftrag.GesamtNettoText = "Gesamt Netto"
        ' Total net is main plus side net minus the order discount, e.g. 200 + 30 - 20 = 210.00.
        XmlData.Auftrag.GesamtNetto = Val(r.Item("Summen_netto_haupt") + r.Item("Summen_netto_neben") - r.Item("Konditionen_Rabatt")).ToString("0.00")  ' gesamt netto haupt nach abzug
        ' One array holds both tax tables: FK_PosSum rows first at 0..n-1, then FK_PosSumNeben
        ' rows offset by n. For example, 2 and 1 rows give size 3 with the side row at index 2.
        ReDim XmlData.Auftrag.SteuerAusgabe(rAuftragNebenUSt.Rows.Count + rAuftragPDUSt.Rows.Count - 1)
        For i As Integer = 0 To rAuftragPDUSt.Rows.Count - 1

            Dim row As DataRow = FixRow(rAuftragPDUSt.Rows(i))
            ' A zero tax amount is shown as tax-free with the literal rate "0,00" and no tax
            ' amount; otherwise rate and tax come from the row.
            If row.Item("UstSumme") = 0 Then
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeNBL = "steuerfreie Leistungen"
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabe = Val(row.Item("Summe_netto")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeArt = ""
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeSatz = "0,00"
            Else
                XmlData.Auftrag.SteuerAusgabe(i).AusgabeSteuerBetrag = Val(row.Item("UstSumme")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeNBL = "zzgl. " & Val(row.Item("UstSatz")).ToString("0.00") & " % Ust. auf"
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabe = Val(row.Item("Summe_netto")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeSatz = Val(row.Item("UstSatz")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i).SteuernAusgabeArt = ""
            End If

        Next
        ' Same layout as above, but labelled as side services and written after the FK_PosSum
        ' entries.
        For i As Integer = 0 To rAuftragNebenUSt.Rows.Count - 1

            Dim row As DataRow = FixRow(rAuftragNebenUSt.Rows(i))
            If row.Item("UstSumme") = 0 Then
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeNBL = "steuerfreie Nebenleistungen"
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabe = Val(row.Item("Summe_netto")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeSatz = "0,00"
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeArt = "Nebenleistungen"
            Else
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).AusgabeSteuerBetrag = Val(row.Item("UstSumme")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeNBL = "zzgl. " & Val(row.Item("UstSatz")).ToString("0.00") & " % Ust. auf Nebenleistungen"
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabe = Val(row.Item("Summe_netto")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeSatz = Val(row.Item("UstSatz")).ToString("0.00")
                XmlData.Auftrag.SteuerAusgabe(i + rAuftragPDUSt.Rows.Count).SteuernAusgabeArt = "Nebenleistungen"
            End If
        Next
        XmlData.Auftrag.Gesamtbetragtext = "Gesamtbetrag"
        XmlData.Auftrag.Gesamtbetrag = Val(r.Item("Summen_gesamt")).ToString("0.00")  ' Gesamt betrag

        Try
            ' The file name is "<heading>-<order number>.xml" in AuftragsExPDFDir; a serializer
            ' error is logged and "" is returned instead of the path.
            Serializer.SerializeProfile(XmlData, Main.selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".xml",
                                    GetType(Data), "", "Ust_Proz", "Ust-Proz", Encoding.UTF8)
        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
            Return ""
        End Try
        ' Returns the same path that was written, built the same way as in the serialize call.
        Return Main.selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".xml"
    End Function

    ''' <summary>
    ''' Returns False when the template is empty, when the data file is absent, or when any step
    ''' throws; True after printing, optional mailing and moving the data file.
    ''' </summary>
    Public Function PrintBonAddonWithFOP(ByVal AuftragsNr As String, AuftragsKennung As IPlugin.Ordertype, ByVal Vorlage As String, Order As IPlugin.Order) As Boolean
        Dim Datendatei As String
        Dim pdfOrdner As String = Main.selectedProfile.AuftragsExPDFDir
        Dim pProcess As New Process
        Try
            ' The data file is produced first; its existence is checked only after the template
            ' check below.
            Datendatei = ExportFOPXML(AuftragsNr, AuftragsKennung, Order)
            ' The timestamp has second resolution, so two runs for the same customer and order
            ' within one second target the same PDF name.
            Dim ZielDateiPdf = pdfOrdner & "\" & Order.CustomerID & " - " & AuftragsNr & " - " & Now.ToString("yyyyMMdd HHmmss") & ".pdf"

            If String.IsNullOrEmpty(Vorlage) Then
                AddLog("eine Druckvorlage ist für den Auftragstyp nicht hinterlegt, " & AuftragsKennung.ToString & " " & AuftragsNr, "", LogIcons.Error)
                Return False
            End If
            If File.Exists(Datendatei) = False Then
                AddLog("eine Datendatei zur Druckvorlage konnte nicht erstellt werden, " & AuftragsKennung.ToString & " " & AuftragsNr, "", LogIcons.Error)
                Return False
            End If
            ' With this option the PDF name uses the BestellNr value in place of the order number.
            ' The log entries, mail address lookup and status update below keep the value passed in.
            If Main.selectedProfile.pdfDateinamemitBestellnummer = True AndAlso Not String.IsNullOrEmpty(Main.lc.GetValue("SELECT BestellNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")) Then
                ZielDateiPdf = pdfOrdner & "\" & Order.CustomerID & " - " & Main.lc.GetValue("SELECT BestellNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'") & " - " & Now.ToString("yyyyMMdd HHmmss") & ".pdf"
            End If

            AddLog("Druck Vorlage erfolgreich erstellt, " & AuftragsNr, "", LogIcons.Success)
            ' fop.jar and fop.xconf are relative paths, resolved against the process working
            ' directory; each path argument is wrapped in double quotes so spaces survive.
            pProcess.StartInfo.FileName = "java"
            pProcess.StartInfo.Arguments = "-jar fop.jar -c fop.xconf -xsl " & Chr(34) & Vorlage & Chr(34) & " -xml " & Chr(34) & Datendatei & Chr(34) & " -pdf " & Chr(34) & ZielDateiPdf & Chr(34)

            pProcess.StartInfo.ErrorDialog = True
            ' The java window is hidden, and ErrorDialog lets the shell report a failed start.
            pProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            AddLog("Datei für Auftrag " & AuftragsNr & " wird erstellt", "", LogIcons.Info)
            pProcess.Start()
            System.Threading.Thread.Sleep(250)
            Try
                ' WaitForExit blocks this thread until FOP finishes, so the PDF is complete before
                ' printing; an error here is only logged and processing continues.
                pProcess.WaitForExit()
                AddLog("Datei für Auftrag " & AuftragsNr & " erstellt", "", LogIcons.Success)
            Catch ex As Exception
                AddLog(ex.Message, "", LogIcons.Error)
            End Try

            System.Threading.Thread.Sleep(250)
            ' The PDF path goes through FileInUse before SendToPrinter, with short pauses between
            ' the steps.
            FileInUse(ZielDateiPdf)
            System.Threading.Thread.Sleep(250)
            SendToPrinter(ZielDateiPdf)

            System.Threading.Thread.Sleep(250)
            ' Mail is sent only when the profile asks for it and the PDF exists; the address is
            ' the order's Anschrift_Email, and success sets bStatus_gemailt to 1.
            If Main.selectedProfile.chkSendPDFMail = True Then
                If File.Exists(ZielDateiPdf) = True Then
                    If Sendmail(Main.lc.GetValue("SELECT Anschrift_Email FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'"), ZielDateiPdf) = True Then
                        Main.lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gemailt = 1 WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")
                    Else
                        AddLog(AuftragsNr & ", Mailversand fehlgeschlagen", "", LogIcons.Error)
                    End If
                Else
                    AddLog(AuftragsNr & ", Mailversand fehlgeschlagen, PDF File existiert nicht", "", LogIcons.Error)
                End If
            End If

            System.Threading.Thread.Sleep(250)

            ' The xml4pdf folder is created on demand; an older file with the same name is deleted
            ' first, because File.Move throws when the target already exists.
            If Directory.Exists(Main.selectedProfile.Exportpath & "\xml4pdf") = False Then
                Directory.CreateDirectory(Main.selectedProfile.Exportpath & "\xml4pdf")
            End If
            If File.Exists(Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(Datendatei)) = True Then
                File.Delete(Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(Datendatei))
            End If
            File.Move(Datendatei, Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(Datendatei))
            ' Opening uses the shell's file association; a failure to open is ignored and does not
            ' change the result.
            If Main.selectedProfile.DocumentAutoopen Then
                Try
                    Process.Start(ZielDateiPdf)
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' Any exception in the steps above is logged twice and shown in a message box, and
            ' False is returned; Finally still disposes the process.
            AddLog("FOP PDF Erzeugung fehlgeschlagen, " & AuftragsNr, "", LogIcons.Error)
            AddLog(ex.Message, "", LogIcons.Error)
            MessageBox.Show(ex.Message)
            Return False
        Finally
            pProcess.Dispose()
        End Try
        Return True
    End Function
End Class
