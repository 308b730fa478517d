Imports RenriRel.Main
Imports RenriRel.frmTransferExportItem
Imports Sap.Data.SQLAnywhere
Imports System.Windows.Forms.ComboBox
Imports LexCom
Imports System.Data.OleDb

Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds and runs the SQL for the rows to export, using the same form filters as
    ''' GetOrderCount: order type, date range, customer or supplier, selected orders, extra check
    ''' and the profile's special codes. Only the AuftragProExcelZeile format with OrderItemAbstand
    ''' 0 produces a query. Every other combination logs an error and falls through to Return
    ''' Nothing.
    ''' </summary>
    Private Function GetOrders() As DataTable
        Dim ord As String
        ' Only AuftragProExcelZeile reaches a query. AuftragProExcelDatei and any unknown format
        ' only write a log entry.
        Select Case selectedProfile.TableFormat
            Case Profile.tblFormat.AuftragProExcelDatei
                AddLog("Ein Auftrag pro Datei wird momentan nicht unterstützt", "", LogIcons.Error)
            Case Profile.tblFormat.AuftragProExcelZeile
                ' Only a value of 0 is handled. Any other value logs an error and ends with
                ' Nothing.
                Select Case selectedProfile.OrderItemAbstand
                    Case 0
                        Dim id = cmborderType.SelectedItem("Kennung")
                        ' These Kennung values are the same customer-side order types as in
                        ' GetOrderCount. This branch filters by KundenNr and always returns inside
                        ' the If, so any other type falls through to the LieferantenNr query
                        ' further down.
                        If id = "(0)" OrElse id = "(1)" OrElse id = "(2)" OrElse id = "(3)" OrElse id = "(8)" OrElse id = "(0,1,2,3,8)" OrElse id = "(2,3)" Then
                            ' Joins each order to its positions, so the base query returns one row
                            ' per position. It filters on System_created with the exact picker
                            ' times, unlike the customer count in GetOrderCount, which uses
                            ' Datum_erfassung over whole days.
                            ord = "SELECT * FROM FK_Auftrag a, FK_AuftragPos ap WHERE a.AuftragsKennung = ap.AuftragsKennung AND a.AuftragsNr = ap.AuftragsNr AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & _
                                " AND a.System_created >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_created <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                            ' "alle Aufträge" is the entry GetOrderCount adds when more than one
                            ' order matches. Any other combo text narrows the rows to the chosen
                            ' order, or to the ticked orders when the profile has 1030 (see
                            ' GetAuftragsNrListFomCLB).
                            If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                            ' isnull(szUserdefined1,'',szUserdefined1) turns NULL into an empty
                            ' string. Rows with no value therefore pass NOT LIKE '%exp.%' instead
                            ' of dropping out.
                            If selectedProfile.SpecialCode.Contains("1029") Then ord &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                            If selectedProfile.SpecialCode.Contains("1030") Then
                                ' Quotes in the profile value are doubled, so a value a'b is
                                ' written as 'a''b' and the literal stays closed.
                                ord &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & Replace(selectedProfile.TimerExportKennungFF, "'", "''") & "'"
                                ' The Replace only affects text already in ord, so it switches
                                ' both date bounds of the base query to update time. It must stay
                                ' after the base query is built.
                                ord = ord.Replace("System_created", "System_updated")
                                ' GetAuftragsNrListFomCLB never returns an empty string: it
                                ' returns either "IN (...)" or "= '...'". This condition is
                                ' therefore always added under 1030, even when "alle Aufträge" is
                                ' chosen. The filter is then taken from the ticked orders.
                                If Not String.IsNullOrEmpty(GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)) Then ord &= " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                            End If
                            ' GetAuftragsNrs1056 yields only orders with exactly one position, or
                            ' '' when none match, so IN ('') keeps the clause valid.
                            If selectedProfile.SpecialCode.Contains("1056") Then
                                ord &= " AND a.AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                            End If
                            ' Replaces the whole query, so the position join, the order selection
                            ' and the 1029/1030/1056 filters above do not apply under 1061. Only
                            ' order headers are returned. The extra check below is still appended
                            ' because it comes later.
                            If selectedProfile.SpecialCode.Contains("1061") Then
                                ord = "SELECT * FROM FK_Auftrag a WHERE a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                                 " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "' AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                            End If
                            ' Replaces the whole query and returns just two columns per order: the
                            ' order's BestellNr and a shipment number cut out of the contact
                            ' remark. The inner substring starts after the first space. The outer
                            ' one starts at the next space within that rest. For "Versand-ID A
                            ' 123" the rest is "A 123", and the result is " 123", which keeps that
                            ' space as its first character.
                            If selectedProfile.SpecialCode.Contains("1070") Then
                                ord = "SELECT a.BestellNr AS Bestellnummer, " & _
                                "substring( substring(k.szBemerkung,charindex(' ',k.szBemerkung)+1),charindex(' ',substring(k.szBemerkung,charindex(' ',k.szBemerkung)+1))) AS Sendungsnummer " & _
                                "FROM FK_Auftrag a, FK_AuftragNotizKontakt nk, FK_Kontakt k " & _
                                "WHERE a.bStatus_exportiert = 0 " & _
                                "AND a.BestellNr <> '' " & _
                                "AND k.szBemerkung LIKE 'Versand-ID%' " & _
                                "AND nk.lAuftragID = a.SheetNr " & _
                                "AND nk.lKontaktID = k.lID " & _
                                "AND k.lKennung = 2 AND a.lStatusNotiz = 1 " & _
                                "AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & _
                                " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                                ' The order selection is added again here because the 1070 query
                                ' replaced everything appended before it.
                                If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                            End If
                            ' Kennung of the chosen extra check is appended as a raw condition to
                            ' whatever query is current: base, 1061 or 1070. The 1071, 1077 and
                            ' 1104 blocks below replace ord afterwards. 1071 and 1077 append the
                            ' check themselves, while 1104 does not.
                            If cmbZusatzprüfung.SelectedIndex > 0 Then
                                ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                            End If

                            ' Replaces the whole query with one row per article position (PosTyp
                            ' 0) of orders not yet exported. Because of the LEFT JOIN to serial
                            ' positions, a position with several serial rows gives several rows.
                            ' The three-argument ifnull returns its second argument when the first
                            ' is NULL and its third argument otherwise. For example, with
                            ' Artikel_Menge 10, dftMenge 3 and Summen_preis 2, Menge is 7 and
                            ' Gesamtpreis is 14. Without a serial row, Menge is 10 and Gesamtpreis
                            ' is Summen_netto_nach_Aufrab. CR/LF in PosText and Kopftext are
                            ' replaced by spaces so each value stays on one line.
                            If selectedProfile.SpecialCode.Contains("1071") Then
                                ord = "SELECT a.AuftragsNr AS Belegnummer, a.Datum_Erfassung AS Datum, a.BestellNr AS Bestellnummer, a.Bearbeiter, a.KundenNr, " & vbNewLine & _
"a.Anschrift_Anrede AS Liefer_Anrede, a.Anschrift_Firma AS Liefer_Firma, a.Anschrift_Vorname AS Liefer_Vorname, a.Anschrift_Name AS Liefer_Name, a.Anschrift_Zusatz AS Liefer_Zusatz, a.Anschrift_Ansprech AS Liefer_Ansprechpartner, a.Anschrift_Strasse AS Liefer_Straße, a.Anschrift_HausNr AS Liefer_Hausnummer, a.Anschrift_Ort AS Liefer_Ort, a.Anschrift_Plz AS Liefer_PLZ, a.Anschrift_Land AS Liefer_Land, a.Anschrift_Tel1 AS Liefer_Telefon, a.Anschrift_Tel2 AS `Liefer_Telefon 2`, a.Anschrift_Fax AS Liefer_Fax, a.Anschrift_Email AS Liefer_Email," & vbNewLine & _
"k.Anschrift_Anrede AS Kunde_Anrede, k.Anschrift_Firma AS Kunde_Firma, k.Anschrift_Vorname AS Kunde_Vorname, k.Anschrift_Name AS Kunde_Name, k.Anschrift_Zusatz AS Kunde_Zusatz, k.Anschrift_Ansprech AS Kunde_Ansprechpartner, k.Anschrift_Strasse AS Kunde_Straße, k.Anschrift_HausNr AS Kunde_Hausnummer, k.Anschrift_Ort AS Kunde_Ort, k.Anschrift_Plz AS Kunde_PLZ, k.Anschrift_Land AS Kunde_Land, k.Anschrift_Tel1 AS Kunde_Telefon, k.Anschrift_Tel2 AS `Kunde_Telefon 2`, k.Anschrift_Fax AS Kunde_Fax, k.Anschrift_Email AS Kunde_Email," & vbNewLine & _
"p.ArtikelNr, (SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = p.ArtikelNr) AS EAN, p.Artikel_Bezeichnung, replace(p.PosText,char(13)+char(10),' ') AS PosText, " & vbNewLine & _
"(SELECT szSerienNr FROM FK_SerienNr WHERE lID = s.lSerienNrID) AS Charge,ifnull(s.dftMenge,p.Artikel_Menge,p.Artikel_Menge - s.dftMenge) AS Menge," & vbNewLine & _
"p.Summen_preis AS Einzelpreis, ifnull(s.dftMenge,p.Summen_netto_nach_Aufrab,p.Summen_preis * (p.Artikel_Menge - s.dftMenge)) AS Gesamtpreis, p.Artikel_Einheit AS Einheit," & vbNewLine & _
"ifnull(s.dftMenge,p.Artikel_kg_Einheit * p.Artikel_Menge,p.Artikel_kg_Einheit * (p.Artikel_Menge - s.dftMenge)) AS Gewicht, a.Konditionen_Lieferart AS Lieferart, replace(a.Texte_Kopftext,char(13)+char(10),' ') AS Auftragsbeschreibung" & vbNewLine & _
"FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID, FK_Kunde k WHERE a.bStatus_exportiert = 0 AND a.KundenNr = k.KundenNr AND " & vbNewLine & _
"a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND p.PosTyp = 0 AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & _
                                " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                                ' Must be appended before ORDER BY, since this query was built
                                ' from scratch and the filters added earlier are gone.
                                If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                                If cmbZusatzprüfung.SelectedIndex > 0 Then
                                    ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                                End If
                                ' Newest order numbers first, matching the descending list
                                ' GetOrderCount shows for 1071, with each order's positions in
                                ' position order.
                                ord += " ORDER BY a.AuftragsNr DESC, p.PosNr ASC"
                            End If

                            ' Same columns as 1071, plus the filter szUserdefined2 = 'd' and an
                            ' update-time range over whole days. Coming after 1071, it wins when a
                            ' profile has both codes.
                            If selectedProfile.SpecialCode.Contains("1077") Then
                                ord = "SELECT a.AuftragsNr AS Belegnummer, a.Datum_Erfassung AS Datum, a.BestellNr AS Bestellnummer, a.Bearbeiter, a.KundenNr, " & vbNewLine & _
"a.Anschrift_Anrede AS Liefer_Anrede, a.Anschrift_Firma AS Liefer_Firma, a.Anschrift_Vorname AS Liefer_Vorname, a.Anschrift_Name AS Liefer_Name, a.Anschrift_Zusatz AS Liefer_Zusatz, a.Anschrift_Ansprech AS Liefer_Ansprechpartner, a.Anschrift_Strasse AS Liefer_Straße, a.Anschrift_HausNr AS Liefer_Hausnummer, a.Anschrift_Ort AS Liefer_Ort, a.Anschrift_Plz AS Liefer_PLZ, a.Anschrift_Land AS Liefer_Land, a.Anschrift_Tel1 AS Liefer_Telefon, a.Anschrift_Tel2 AS `Liefer_Telefon 2`, a.Anschrift_Fax AS Liefer_Fax, a.Anschrift_Email AS Liefer_Email," & vbNewLine & _
"k.Anschrift_Anrede AS Kunde_Anrede, k.Anschrift_Firma AS Kunde_Firma, k.Anschrift_Vorname AS Kunde_Vorname, k.Anschrift_Name AS Kunde_Name, k.Anschrift_Zusatz AS Kunde_Zusatz, k.Anschrift_Ansprech AS Kunde_Ansprechpartner, k.Anschrift_Strasse AS Kunde_Straße, k.Anschrift_HausNr AS Kunde_Hausnummer, k.Anschrift_Ort AS Kunde_Ort, k.Anschrift_Plz AS Kunde_PLZ, k.Anschrift_Land AS Kunde_Land, k.Anschrift_Tel1 AS Kunde_Telefon, k.Anschrift_Tel2 AS `Kunde_Telefon 2`, k.Anschrift_Fax AS Kunde_Fax, k.Anschrift_Email AS Kunde_Email," & vbNewLine & _
"p.ArtikelNr, (SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = p.ArtikelNr) AS EAN, p.Artikel_Bezeichnung, replace(p.PosText,char(13)+char(10),' ') AS PosText, " & vbNewLine & _
"(SELECT szSerienNr FROM FK_SerienNr WHERE lID = s.lSerienNrID) AS Charge,ifnull(s.dftMenge,p.Artikel_Menge,p.Artikel_Menge - s.dftMenge) AS Menge," & vbNewLine & _
"p.Summen_preis AS Einzelpreis, ifnull(s.dftMenge,p.Summen_netto_nach_Aufrab,p.Summen_preis * (p.Artikel_Menge - s.dftMenge)) AS Gesamtpreis, p.Artikel_Einheit AS Einheit," & vbNewLine & _
"ifnull(s.dftMenge,p.Artikel_kg_Einheit * p.Artikel_Menge,p.Artikel_kg_Einheit * (p.Artikel_Menge - s.dftMenge)) AS Gewicht, a.Konditionen_Lieferart AS Lieferart, replace(a.Texte_Kopftext,char(13)+char(10),' ') AS Auftragsbeschreibung" & vbNewLine & _
"FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID, FK_Kunde k WHERE a.bStatus_exportiert = 0 AND a.szUserdefined2 = 'd' AND a.KundenNr = k.KundenNr AND " & vbNewLine & _
"a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND p.PosTyp = 0 AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & _
                                " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "'"
                                If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                                If cmbZusatzprüfung.SelectedIndex > 0 Then
                                    ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                                End If
                                ord += " ORDER BY a.AuftragsNr DESC, p.PosNr ASC"
                            End If

                            ' Replaces the whole query with one row per article position, in the
                            ' column names this layout uses. Street and house number are joined
                            ' with a space into one column, and GTIN comes from the article's
                            ' szUserdefined1. Coming last, this query wins over every other
                            ' special code in this branch.
                            If selectedProfile.SpecialCode.Contains("1104") Then
                                ord = "SELECT a.KundenNr AS 'Kundennummer', a.Anschrift_Firma AS 'L_Firma', a.Anschrift_Ansprech AS 'L_Firmenzusatz', a.Anschrift_Vorname AS 'L_Vorname', " & vbNewLine &
"a.Anschrift_Name AS 'L_Nachname', (a.Anschrift_Strasse + ' ' + a.Anschrift_HausNr) AS 'L_Straße und Nr.', a.Anschrift_Zusatz AS 'L_Adresszusatz', " & vbNewLine &
"a.Anschrift_Plz AS 'L_PLZ', a.Anschrift_Ort AS 'L_Ort', a.Anschrift_Land AS 'L_Land_ISO', a.Anschrift_Tel1 AS 'L_Telefon', a.Anschrift_Email AS 'L_E-Mail-Adresse'," & vbNewLine &
"a.AuftragsNr AS 'Externe Belegnummer', p.ArtikelNr AS 'Artikelnummer', p.PosText AS 'Positionstext', p.Artikel_Bezeichnung AS 'Bezeichnung (Position)', " & vbNewLine &
"(SELECT i.szUserdefined1 FROM FK_Artikel i WHERE i.ArtikelNr = p.ArtikelNr) AS 'GTIN', p.Artikel_Menge AS 'Menge'" & vbNewLine &
"FROM FK_Auftrag a, FK_AuftragPos p WHERE p.PosTyp = 0 AND a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & "AND a.AuftragsNr = p.AuftragsNr " & vbNewLine &
"AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.KundenNr LIKE '" & cmbClient.SelectedItem("KundenNr") & "' "
                                ' Both branches end with ORDER BY, so the order filter has to be
                                ' placed before it in the same concatenation.
                                If cmbAuftragsNr.Text <> "alle Aufträge" Then
                                    ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text) & " ORDER BY a.AuftragsNr"
                                Else
                                    ord += " ORDER BY a.AuftragsNr"
                                End If
                            End If
                            ' Every special-code query of the customer branch is executed here.
                            ' Code below this If is reached only for supplier order types.
                            Return lc.GetTable(ord)
                        End If

                        ' Supplier counterpart of the base query: it filters on LieferantenNr and
                        ' uses the exact picker times on System_created.
                        ord = "SELECT * FROM FK_Auftrag a, FK_AuftragPos ap WHERE a.AuftragsKennung = ap.AuftragsKennung AND a.AuftragsNr = ap.AuftragsNr AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & _
                            " AND a.System_created >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.System_created <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                        ' Same order selection as in the customer branch: "alle Aufträge" leaves
                        ' all matching orders in.
                        If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                        ' As in the customer branch, NULL szUserdefined1 counts as empty and
                        ' passes NOT LIKE.
                        If selectedProfile.SpecialCode.Contains("1029") Then ord &= " AND isnull(szUserdefined1,'',szUserdefined1) NOT LIKE '%exp.%'"
                        ' In this branch 1030 keeps System_created as the date column. Only the
                        ' 1061 block below switches to update time.
                        If selectedProfile.SpecialCode.Contains("1030") Then
                            ord &= " AND isnull(szUserdefined1,'',szUserdefined1) = '" & Replace(selectedProfile.TimerExportKennungFF, "'", "''") & "'"
                            ' Always added under 1030, because GetAuftragsNrListFomCLB never
                            ' returns an empty string. The ticked orders decide which rows are
                            ' kept.
                            If Not String.IsNullOrEmpty(GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)) Then ord &= " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                        End If
                        ' Here 1061 appends to the query instead of replacing it, so the earlier
                        ' filters stay. The Replace switches both date bounds to System_updated.
                        If selectedProfile.SpecialCode.Contains("1061") Then
                            ord &= " AND (szUserdefined4 = 'confirm' or szUserdefined4 = 'cancel')"
                            ord = ord.Replace("System_created", "System_updated")
                        End If
                        ' Keeps only orders with a single position, taken from
                        ' GetAuftragsNrs1056's list.
                        If selectedProfile.SpecialCode.Contains("1056") Then
                            ord &= " AND a.AuftragsNr IN (" & GetAuftragsNrs1056() & ")"
                        End If
                        ' Same raw extra check as in the customer branch. 1071 and 1077 below
                        ' replace the query and append the check again themselves.
                        If cmbZusatzprüfung.SelectedIndex > 0 Then
                            ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                        End If


                        ' Supplier version of the 1071 export. FK_Lieferant takes the alias k, so
                        ' the same Kunde_ column names carry the supplier's address and the column
                        ' layout matches the customer export.
                        If selectedProfile.SpecialCode.Contains("1071") Then
                            ord = "SELECT a.AuftragsNr AS Belegnummer, a.Datum_Erfassung AS Datum, a.BestellNr AS Bestellnummer, a.Bearbeiter, a.LieferantenNr, " & vbNewLine &
"a.Anschrift_Anrede AS Liefer_Anrede, a.Anschrift_Firma AS Liefer_Firma, a.Anschrift_Vorname AS Liefer_Vorname, a.Anschrift_Name AS Liefer_Name, a.Anschrift_Zusatz AS Liefer_Zusatz, a.Anschrift_Ansprech AS Liefer_Ansprechpartner, a.Anschrift_Strasse AS Liefer_Straße, a.Anschrift_HausNr AS Liefer_Hausnummer, a.Anschrift_Ort AS Liefer_Ort, a.Anschrift_Plz AS Liefer_PLZ, a.Anschrift_Land AS Liefer_Land, a.Anschrift_Tel1 AS Liefer_Telefon, a.Anschrift_Tel2 AS `Liefer_Telefon 2`, a.Anschrift_Fax AS Liefer_Fax, a.Anschrift_Email AS Liefer_Email," & vbNewLine &
"k.Anschrift_Anrede AS Kunde_Anrede, k.Anschrift_Firma AS Kunde_Firma, k.Anschrift_Vorname AS Kunde_Vorname, k.Anschrift_Name AS Kunde_Name, k.Anschrift_Zusatz AS Kunde_Zusatz, k.Anschrift_Ansprech AS Kunde_Ansprechpartner, k.Anschrift_Strasse AS Kunde_Straße, k.Anschrift_HausNr AS Kunde_Hausnummer, k.Anschrift_Ort AS Kunde_Ort, k.Anschrift_Plz AS Kunde_PLZ, k.Anschrift_Land AS Kunde_Land, k.Anschrift_Tel1 AS Kunde_Telefon, k.Anschrift_Tel2 AS `Kunde_Telefon 2`, k.Anschrift_Fax AS Kunde_Fax, k.Anschrift_Email AS Kunde_Email," & vbNewLine &
"p.ArtikelNr, (SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = p.ArtikelNr) AS EAN, p.Artikel_Bezeichnung, replace(p.PosText,char(13)+char(10),' ') AS PosText, " & vbNewLine &
"(SELECT szSerienNr FROM FK_SerienNr WHERE lID = s.lSerienNrID) AS Charge,ifnull(s.dftMenge,p.Artikel_Menge,p.Artikel_Menge - s.dftMenge) AS Menge," & vbNewLine &
"p.Summen_preis AS Einzelpreis, ifnull(s.dftMenge,p.Summen_netto_nach_Aufrab,p.Summen_preis * (p.Artikel_Menge - s.dftMenge)) AS Gesamtpreis, p.Artikel_Einheit AS Einheit," & vbNewLine &
"ifnull(s.dftMenge,p.Artikel_kg_Einheit * p.Artikel_Menge,p.Artikel_kg_Einheit * (p.Artikel_Menge - s.dftMenge)) AS Gewicht, a.Konditionen_Lieferart AS Lieferart, replace(a.Texte_Kopftext,char(13)+char(10),' ') AS Auftragsbeschreibung" & vbNewLine &
"FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID, FK_Lieferant k WHERE a.bStatus_exportiert = 0 AND a.LieferantenNr = k.LieferantenNr AND " & vbNewLine &
"a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND p.PosTyp = 0 AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                            " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                            ' Re-applied because the replacement dropped the order selection
                            ' appended earlier.
                            If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                            If cmbZusatzprüfung.SelectedIndex > 0 Then
                                ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                            End If
                            ' ORDER BY stays last, after the order selection and the extra check
                            ' have been appended.
                            ord += " ORDER BY a.AuftragsNr DESC, p.PosNr ASC"
                        End If

                        ' Supplier version of 1077. Because it comes after 1071, it replaces that
                        ' query when a profile has both codes.
                        If selectedProfile.SpecialCode.Contains("1077") Then
                            ord = "SELECT a.AuftragsNr AS Belegnummer, a.Datum_Erfassung AS Datum, a.BestellNr AS Bestellnummer, a.Bearbeiter, a.LieferantenNr, " & vbNewLine &
"a.Anschrift_Anrede AS Liefer_Anrede, a.Anschrift_Firma AS Liefer_Firma, a.Anschrift_Vorname AS Liefer_Vorname, a.Anschrift_Name AS Liefer_Name, a.Anschrift_Zusatz AS Liefer_Zusatz, a.Anschrift_Ansprech AS Liefer_Ansprechpartner, a.Anschrift_Strasse AS Liefer_Straße, a.Anschrift_HausNr AS Liefer_Hausnummer, a.Anschrift_Ort AS Liefer_Ort, a.Anschrift_Plz AS Liefer_PLZ, a.Anschrift_Land AS Liefer_Land, a.Anschrift_Tel1 AS Liefer_Telefon, a.Anschrift_Tel2 AS `Liefer_Telefon 2`, a.Anschrift_Fax AS Liefer_Fax, a.Anschrift_Email AS Liefer_Email," & vbNewLine &
"k.Anschrift_Anrede AS Kunde_Anrede, k.Anschrift_Firma AS Kunde_Firma, k.Anschrift_Vorname AS Kunde_Vorname, k.Anschrift_Name AS Kunde_Name, k.Anschrift_Zusatz AS Kunde_Zusatz, k.Anschrift_Ansprech AS Kunde_Ansprechpartner, k.Anschrift_Strasse AS Kunde_Straße, k.Anschrift_HausNr AS Kunde_Hausnummer, k.Anschrift_Ort AS Kunde_Ort, k.Anschrift_Plz AS Kunde_PLZ, k.Anschrift_Land AS Kunde_Land, k.Anschrift_Tel1 AS Kunde_Telefon, k.Anschrift_Tel2 AS `Kunde_Telefon 2`, k.Anschrift_Fax AS Kunde_Fax, k.Anschrift_Email AS Kunde_Email," & vbNewLine &
"p.ArtikelNr, (SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = p.ArtikelNr) AS EAN, p.Artikel_Bezeichnung, replace(p.PosText,char(13)+char(10),' ') AS PosText, " & vbNewLine &
"(SELECT szSerienNr FROM FK_SerienNr WHERE lID = s.lSerienNrID) AS Charge,ifnull(s.dftMenge,p.Artikel_Menge,p.Artikel_Menge - s.dftMenge) AS Menge," & vbNewLine &
"p.Summen_preis AS Einzelpreis, ifnull(s.dftMenge,p.Summen_netto_nach_Aufrab,p.Summen_preis * (p.Artikel_Menge - s.dftMenge)) AS Gesamtpreis, p.Artikel_Einheit AS Einheit," & vbNewLine &
"ifnull(s.dftMenge,p.Artikel_kg_Einheit * p.Artikel_Menge,p.Artikel_kg_Einheit * (p.Artikel_Menge - s.dftMenge)) AS Gewicht, a.Konditionen_Lieferart AS Lieferart, replace(a.Texte_Kopftext,char(13)+char(10),' ') AS Auftragsbeschreibung" & vbNewLine &
"FROM FK_Auftrag a, FK_AuftragPos p LEFT JOIN FK_SerNrAuftPos s ON p.LNr = s.lAuftragsPosID, FK_Lieferant k WHERE a.bStatus_exportiert = 0 AND a.szUserdefined2 = 'd' AND a.LieferantenNr = k.LieferantenNr AND " & vbNewLine &
"a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND p.PosTyp = 0 AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
                            " AND a.System_updated >= '" & dateFrom.Value.ToString("yyyy-MM-dd 00:00:00") & "' AND a.System_updated <= '" & dateTo.Value.ToString("yyyy-MM-dd 23:59:59") & "' AND a.LieferantenNr LIKE '" & cmbClient.SelectedItem("LieferantenNr") & "'"
                            ' The order filter has to come before ORDER BY in this rebuilt query.
                            If cmbAuftragsNr.Text <> "alle Aufträge" Then ord += " AND a.AuftragsNr " & GetAuftragsNrListFomCLB(cmbAuftragsNr.Text)
                            If cmbZusatzprüfung.SelectedIndex > 0 Then
                                ord += " AND " & cmbZusatzprüfung.SelectedItem("Kennung")
                            End If
                            ord += " ORDER BY a.AuftragsNr DESC, p.PosNr ASC"
                        End If
                        ' The supplier query, whichever block last set ord, is executed and
                        ' returned here.
                        Return lc.GetTable(ord)
                    ' Any OrderItemAbstand other than 0 only logs and leads to the Return Nothing
                    ' at the end.
                    Case Else
                        AddLog("Diese Exportart wird momentan nicht unterstützt", "", LogIcons.Error)
                End Select
            ' Any TableFormat other than the two handled above only logs.
            Case Else
                AddLog("Diese Exportart wird momentan nicht unterstützt", "", LogIcons.Error)
        End Select

        ' Reached only after an error was logged. Every path that builds a query returns its table
        ' earlier.
        Return Nothing
    End Function

End Class
