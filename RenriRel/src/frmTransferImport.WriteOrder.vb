' Writes plugin-supplied items and orders into the FK_ database tables through the shared helpers
' Main.lc (queries) and lx (item, stock, price and project writes). WriteItems loads the current
' price matrix, supplier rows and matrix row counts once, then walks the items and, depending on
' the profile switches, books stock, creates missing articles, or syncs prices, master data and
' purchase prices. WriteOrder resolves each order's customer with Client before handing the order
' to Order, and sends project-type orders to lx.CreateProjekt instead. Both drive frmMain.barLines
' and call Application.DoEvents per entry so the form stays responsive during long imports.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports Renci.SshNet
Imports System.Web
Imports Renci.SshNet.Common
Imports RestSharp

Partial Public Class frmTransferImport
    Inherits Form

    ''' <summary>
    ''' No path assigns the function result, so callers always receive the Boolean default False;
    ''' problems surface through Main.er and the log instead.
    ''' </summary>
    Public Function WriteItems(items As Collection) As Boolean

        ' Kept across loop passes, but the stock branch sets it on every path before calling
        ' lx.Lagerbuchung.
        Dim lagerID As Integer
        ' Built as a comma-separated list of quoted group numbers for SQL IN clauses and DataTable
        ' filters, e.g. groups 1 and 3 enabled give '1','3'.
        Dim PreisgrpNr As String = String.Empty
        ' Reset at the start of each item; True forces a price update and is passed on as the
        ' second argument of lx.UpdateItemPrice.
        Dim matrixImport As Boolean = False

        ' Each enabled group appends its number, with a comma only when the list already has an
        ' entry, so the order is always 1, 2, 3.
        If Main.selectedProfile.Preisgruppe1Import Then
            If Not String.IsNullOrEmpty(PreisgrpNr) Then
                PreisgrpNr &= ","
            End If
            PreisgrpNr &= "'1'"
        End If

        If Main.selectedProfile.Preisgruppe2Import Then
            If Not String.IsNullOrEmpty(PreisgrpNr) Then
                PreisgrpNr &= ","
            End If
            PreisgrpNr &= "'2'"
        End If

        If Main.selectedProfile.Preisgruppe3Import Then
            If Not String.IsNullOrEmpty(PreisgrpNr) Then
                PreisgrpNr &= ","
            End If
            PreisgrpNr &= "'3'"
        End If

        ' Current single-unit sales prices (MengeNr 1, price above zero) of the selected groups,
        ' one row per distinct group, price and article.
        Dim dtPreismatrix As DataTable = Main.lc.GetTable("SELECT Vk_preis_eur, ArtikelNr, PreisgrpNr FROM FK_Preismatrix WHERE PreisgrpNr IN (" & PreisgrpNr & ") AND Vk_preis_eur > 0 AND MengeNr = 1 GROUP BY PreisgrpNr, Vk_preis_eur, ArtikelNr")
        ' All matrix rows of the selected groups joined with the article's bMengenstaffel flag,
        ' used to see whether tiered pricing is switched on in the database.
        Dim dtPreismatrix_instaffel As DataTable = Main.lc.GetTable("SELECT m.Vk_preis_eur, m.ArtikelNr, m.PreisgrpNr, a.bMengenstaffel, m.MengeNr FROM FK_Preismatrix m, FK_Artikel a WHERE m.ArtikelNr= a.ArtikelNr AND m.PreisgrpNr IN (" & PreisgrpNr & ")")
        ' Supplier rows per article, compared below against the item's purchase prices for up to
        ' three suppliers.
        Dim dtBezugsquelle As DataTable = Main.lc.GetTable("SELECT ArtikelNr, LieferantenNr, BestellNr,Ek_preis_eur FROM FK_ArtikelBezugsQ")
        ' Number of matrix rows per article over all groups; an article with fewer than 12 rows
        ' gets its matrix rewritten.
        Dim dtMatrixRowCount As DataTable = Main.lc.GetTable("SELECT COUNT(*) AS matrix, ArtikelNr FROM FK_Preismatrix GROUP BY ArtikelNr")
        AddLog("Lexwarepreise gelesen", "", LogIcons.Info)

        Dim curEinzelpreis1 As Double = 0
        Dim curEinzelpreis2 As Double = 0
        Dim curEinzelpreis3 As Double = 0

        ' The progress bar is only sized and advanced when the profile imports items.
        If Main.selectedProfile.ImportItems Then
            frmMain.barLines.Maximum = items.Count
            frmMain.barLines.Value = 0
        End If
        For Each item As IPlugin.Item In items

            Try
                matrixImport = False
                ' Quotes in the item number are doubled so the DataTable filter literal stays
                ' intact; e.g. an article with 9 matrix rows matches matrix < 12 and sets
                ' matrixImport. Any filter error leaves the flag False.
                If Not dtMatrixRowCount Is Nothing AndAlso dtMatrixRowCount.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND matrix < 12").Count > 0 Then
                    matrixImport = True
                    AddLog("Preismatrix muss aktualisiert werden", "", LogIcons.Info)
                End If
            Catch ex As Exception
                matrixImport = False
            End Try

            ' Lets the UI repaint and process clicks between items.
            Application.DoEvents()

            If Main.selectedProfile.ImportItems Then
                Try
                    ' Swallows the exception a ProgressBar raises when Value would pass Maximum.
                    frmMain.barLines.Value += 1
                Catch ex As Exception
                End Try
            End If

            ' Stock booking mode: only existing articles with a non-empty number get a stock
            ' entry; nothing else happens to the item in this mode.
            If Main.selectedProfile.ItemLagerdatenimport And Main.selectedProfile.OrderItemNoChk Then
                If Main.lc.CheckExistance("FK_Artikel", "ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") And Not String.IsNullOrEmpty(item.ItemNo) Then
                    ' Warehouse choice: an explicit LagerID above zero wins, then a lookup of the
                    ' warehouse name in FK_Lager, and warehouse 1 as fallback for unknown or empty
                    ' names.
                    If item.LagerID > 0 Then
                        lagerID = item.LagerID
                    Else
                        If Not String.IsNullOrEmpty(item.Lager) Then
                            If Main.lc.CheckExistance("SELECT lId FROM FK_Lager WHERE Name = '" & Replace(item.Lager, "'", "''") & "'") Then
                                lagerID = Main.lc.GetValue("SELECT lId FROM FK_Lager WHERE Name = '" & Replace(item.Lager, "'", "''") & "'")
                            Else
                                AddLog("Lager " & item.Lager & " is unbekannt, Hauptlager wird verwendet", 2, LogIcons.Info)
                                lagerID = 1
                            End If
                        Else
                            lagerID = 1
                        End If
                    End If


                    ' Books the item's order quantity on the resolved warehouse with the item's
                    ' stock date.
                    lx.Lagerbuchung(item.ItemNo, item.OrderQuantity, item.Lagerdatum, lagerID, "")
                Else
                    AddLog("Artikel " & item.ItemNo & " ist in Lexware nicht angelegt, Lagereinträge nicht möglich", "", LogIcons.Error)
                End If
            ElseIf Main.selectedProfile.OrderItemNoChk Or Main.selectedProfile.OrderItemNoStandardChk Then
                If Not Main.lc.CheckExistance("FK_Artikel", "ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") And Not String.IsNullOrEmpty(item.ItemNo) Then
                    If Main.selectedProfile.CreateArtikel Then
                        AddLog("Artikel " & item.ItemNo & " wird angelegt", "", LogIcons.Info)

                        lx.CreateItem(item)
                    Else
                        ' Marks the run as failed while the loop goes on with the next item.
                        Main.er = True
                        AddLog("Artikel " & item.ItemNo & " ist in Lexware nicht angelegt, muss erst angelegt werden", "", LogIcons.Error)
                    End If
                Else
                    ' All steps from here down to the supplier check run only when the profile
                    ' allows price updates.
                    If Main.selectedProfile.ItemUpdateItemPrice Then

                        If Not dtPreismatrix_instaffel Is Nothing Then
                            Try
                                ' Compares the item's tiered-price switch with the stored
                                ' bMengenstaffel (0 means off, anything else on) and writes '1' or
                                ' '0' on mismatch. An article without matrix rows makes
                                ' FirstOrDefault return Nothing; the resulting exception is
                                ' swallowed and the flag stays untouched.
                                If item.Staffelpreis_aktiv <> IIf(dtPreismatrix_instaffel.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'").FirstOrDefault().Item("bMengenstaffel") = 0, False, True) Then
                                    Main.lc.ExecuteNonQuery("UPDATE FK_Artikel SET bMengenstaffel = '" & IIf(item.Staffelpreis_aktiv, "1", "0") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'")
                                End If
                            Catch ex As Exception
                            End Try

                        End If

                        ' Tiered prices are always rewritten, without comparing against stored
                        ' values.
                        If item.Staffelpreis_aktiv Then
                            lx.UpdateItemPrice(item, False, False)

                        Else
                            ' Single prices are only compared when the article has fewer than 4
                            ' matching rows in the selected groups, or when its matrix is
                            ' incomplete anyway.
                            If Not dtPreismatrix Is Nothing AndAlso (dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr IN (" & PreisgrpNr & ")").Count < 4 Or matrixImport) Then
                                'kein staffelpreis
                                'Artikeleinzelpreis holen
                                curEinzelpreis1 = 0
                                curEinzelpreis2 = 0
                                curEinzelpreis3 = 0
                                ' Each group's stored single price is read separately; a missing
                                ' row or read error leaves that group at 0, which then differs
                                ' from any positive incoming price.
                                Try
                                    If dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 1").Count > 0 Then
                                        curEinzelpreis1 = dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 1").FirstOrDefault().Item("Vk_preis_eur")
                                    End If
                                Catch ex As Exception
                                    curEinzelpreis1 = 0
                                End Try

                                Try
                                    If dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 2").Count > 0 Then
                                        curEinzelpreis2 = dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 2").FirstOrDefault().Item("Vk_preis_eur")
                                    End If
                                Catch ex As Exception
                                    curEinzelpreis2 = 0
                                End Try

                                Try
                                    If dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 3").Count > 0 Then
                                        curEinzelpreis3 = dtPreismatrix.Select("ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr = 3").FirstOrDefault().Item("Vk_preis_eur")
                                    End If
                                Catch ex As Exception
                                    curEinzelpreis3 = 0
                                End Try

                                ' With Lexware.ConfigUseNetto the stored prices are net, so gross
                                ' input is converted before comparing. E.g. Brutto price 11.90 at
                                ' 19 % tax with 2 decimals: 11.90 / 1.19 = 10.00; a stored 10.00
                                ' means no update for that group.
                                If Lexware.ConfigUseNetto = True Then

                                    Select Case Main.selectedProfile.Preisangaben
                                        Case Profile.preise.Brutto
                                            ' Groups are checked in order 1, 2, 3; the first group
                                            ' that differs (or any enabled group with a positive
                                            ' price when matrixImport is set) triggers one full
                                            ' price update for the item.
                                            If (item.Einzelpreis > 0 AndAlso Main.selectedProfile.Preisgruppe1Import) And (curEinzelpreis1 <> Math.Round(item.Einzelpreis / (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                ' Leaves the item right after the price update, so
                                                ' the master data and supplier steps below are
                                                ' skipped for it.
                                                Continue For
                                            ElseIf (item.Einzelpreis2 > 0 AndAlso Main.selectedProfile.Preisgruppe2Import) And (curEinzelpreis2 <> Math.Round(item.Einzelpreis2 / (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 2'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis3 > 0 AndAlso Main.selectedProfile.Preisgruppe3Import) And (curEinzelpreis3 <> Math.Round(item.Einzelpreis3 / (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 3'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            End If
                                        ' Net input against net storage only needs rounding to the
                                        ' configured decimals before comparing.
                                        Case Profile.preise.netto
                                            If (item.Einzelpreis > 0 AndAlso Main.selectedProfile.Preisgruppe1Import) And (curEinzelpreis1 <> Math.Round(item.Einzelpreis, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis2 > 0 AndAlso Main.selectedProfile.Preisgruppe2Import) And (curEinzelpreis2 <> Math.Round(item.Einzelpreis2, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 2'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis3 > 0 AndAlso Main.selectedProfile.Preisgruppe3Import) And (curEinzelpreis3 <> Math.Round(item.Einzelpreis3, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 3'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            End If
                                    End Select
                                Else
                                    ' Without ConfigUseNetto the stored prices are gross: gross
                                    ' input is compared after rounding, net input is converted up
                                    ' first.
                                    Select Case Main.selectedProfile.Preisangaben
                                        Case Profile.preise.Brutto
                                            If (item.Einzelpreis > 0 AndAlso Main.selectedProfile.Preisgruppe1Import) And (curEinzelpreis1 <> Math.Round(item.Einzelpreis, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis2 > 0 AndAlso Main.selectedProfile.Preisgruppe2Import) And (curEinzelpreis2 <> Math.Round(item.Einzelpreis2, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 2'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis3 > 0 AndAlso Main.selectedProfile.Preisgruppe3Import) And (curEinzelpreis3 <> Math.Round(item.Einzelpreis3, Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 3'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            End If

                                        Case Profile.preise.netto
                                            ' E.g. Netto price 10.00 at 19 % tax: 10.00 * 1.19 =
                                            ' 11.90, compared with the stored group 1 price
                                            ' rounded to the configured decimals.
                                            If (item.Einzelpreis > 0 AndAlso Main.selectedProfile.Preisgruppe1Import) And (curEinzelpreis1 <> Math.Round(item.Einzelpreis * (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis2 > 0 AndAlso Main.selectedProfile.Preisgruppe2Import) And (curEinzelpreis2 <> Math.Round(item.Einzelpreis2 * (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 2'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            ElseIf (item.Einzelpreis3 > 0 AndAlso Main.selectedProfile.Preisgruppe3Import) And (curEinzelpreis3 <> Math.Round(item.Einzelpreis3 * (1 + (item.Tax / 100)), Lexware.ConfigNachkommastellen_Preis) Or matrixImport) Then
                                                ''''update einzelpreis 3'
                                                lx.UpdateItemPrice(item, matrixImport, False)
                                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                                                Continue For
                                            End If

                                    End Select
                                End If
                            End If
                        End If

                        ' Master data overwrite runs only for license type 21 and only when no
                        ' price update above ended the item's pass.
                        If Main.lic.License.LicenseType = 21 Then
                            Try

                                ' The weight's decimal comma is turned into a dot so the SQL
                                ' literal parses; all text values have their quotes doubled.
                                Main.lc.ExecuteNonQuery("UPDATE FK_Artikel SET szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "', Gewicht = '" & item.Weight.ToString.Replace(",", ".") & "'," &
                                " szUserdefined1 = '" & Replace(item.FF1, "'", "''") & "', szUserdefined2 = '" & Replace(item.FF2, "'", "''") & "', Bezeichnung = '" & Replace(item.Name, "'", "''") & "', Beschreibung = '" & Replace(item.Desc, "'", "''") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'")
                            Catch ex As Exception
                                ' A failed master data update is logged but does not set Main.er.
                                AddLog("Artikel " & item.ItemNo & ", Stammdatenaktualisierung fehlgeschlagen", "", LogIcons.Error)
                            End Try
                        End If

                        ' Purchase price check, also enabled by the special code 1035.
                        If (Main.selectedProfile.SpecialCode.Contains("1035") Or Main.selectedProfile.ItemUpdateItemPrice) AndAlso Not dtBezugsquelle Is Nothing Then
                            ' Suppliers 1, 2 and 3 are checked in that order; a supplier counts
                            ' only when exactly one row matches order number, article and supplier
                            ' number, and the first whose stored purchase price differs from the
                            ' item's net purchase price triggers one update, called with the third
                            ' argument True unlike the sales price calls.
                            If dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer, "'", "''") & "'").Count = 1 AndAlso CDbl(dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer, "'", "''") & "'").FirstOrDefault().Item("Ek_preis_eur")) <> item.EKpreisNetto Then
                                lx.UpdateItemPrice(item, False, True)
                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)

                            ElseIf dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief2, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer2, "'", "''") & "'").Count = 1 AndAlso CDbl(dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief2, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer2, "'", "''") & "'").FirstOrDefault().Item("Ek_preis_eur")) <> item.EKpreisNetto2 Then
                                lx.UpdateItemPrice(item, False, True)
                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)

                            ElseIf dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief3, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer3, "'", "''") & "'").Count = 1 AndAlso CDbl(dtBezugsquelle.Select("BestellNr = '" & Replace(item.ItemNoLief3, "'", "''") & "' AND ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer3, "'", "''") & "'").FirstOrDefault().Item("Ek_preis_eur")) <> item.EKpreisNetto3 Then
                                lx.UpdateItemPrice(item, False, True)
                                AddLog("Artikel " & item.ItemNo & ", Preis aktualisiert", "", LogIcons.Success)
                            End If
                        End If
                    End If
                End If
            ElseIf Main.selectedProfile.ItemMatchcodeChk Then
                ' Matching by Matchcode instead of item number, with the same create-or-report
                ' rule for missing articles.
                If Not Main.lc.CheckExistance("FK_Artikel", "Matchcode = '" & Replace(item.Matchcode, "'", "''") & "'") And Not String.IsNullOrEmpty(item.Matchcode) Then
                    If Main.selectedProfile.CreateArtikel Then
                        AddLog("Artikel " & item.Matchcode & " wird angelegt", "", LogIcons.Info)

                        lx.CreateItem(item)
                    Else
                        Main.er = True
                        AddLog("Artikel " & item.Matchcode & " ist in Lexware nicht angelegt, muss erst angelegt werden", "", LogIcons.Error)
                    End If
                Else
                    If Main.selectedProfile.ItemUpdateItemPrice Then
                        ' Existing articles matched by Matchcode get a price update without any
                        ' comparison against stored values.
                        lx.UpdateItemPrice(item, False, False)
                    End If
                End If
            End If

        Next

    End Function

    ''' <summary>
    ''' Writes the checked orders into Lexware: Client resolves or creates the customer, Order
    ''' writes the document, and project lines only create the project. AuftragsNrs is emptied
    ''' first, so afterwards it holds the documents of this call only. Returns True only when the
    ''' user cancelled with the import button (esc); errors while writing set er and return False.
    ''' </summary>
    Public Function WriteOrder(orders As Collection) As Boolean
        AuftragsNrs.Clear()
        frmMain.barLines.Maximum = orders.Count
        frmMain.barLines.Value = 0
        ' Orders are written one at a time in collection order; the loop stops early only on
        ' cancellation.
        For Each o In orders
            ' Every entry must be an IPlugin.Order, otherwise the cast throws and ends the import.
            Dim ibo As IPlugin.Order = CType(o, IPlugin.Order)
            Application.DoEvents()
            ' esc is checked after DoEvents so a button click handled there stops the loop before
            ' the next order; it is reset so the next run does not stop at once.
            If esc Then
                esc = False
                AddLog("Import abgebrochen", "", LogIcons.Exclamation)
                Return True
            End If
            ' Project orders skip customer resolution and use the CustomerID already on the order.
            If ibo.Ordertype = IPlugin.Ordertype.Projekt Then
                lx.CreateProjekt(ibo.OrderProjektNr, ibo.ClientInfos.Matchcode, ibo.CustomerID, ibo)
            Else
                ' The customer number returned by Client is stored on the order first, so Order
                ' writes the document for the resolved or newly created customer.
                ibo.CustomerID = Client(ibo)
                ' The total order count is passed along with the standard status and an empty
                ' extra text.
                Order(ibo, orders.Count, Statustypes.Standard, "")
            End If
            Try
                ' Guarded because the ProgressBar throws when Value would pass Maximum.
                frmMain.barLines.Value += 1
            Catch ex As Exception
            End Try
        Next
        ' Reached after all orders were processed without cancellation.
        Return False
    End Function

End Class
