' Imports one parsed order into the company database as a document of the selected number range,
' then optionally prints it. Order first points the connection at the order's company. It then
' either appends to an existing document, found by project number, order number or customer
' depending on profile flags, or creates a new one through lx.CreateOrder. Next it writes the
' items as positions under a running position counter that the add calls advance, appends perks,
' closes the document and prints per profile settings. The form-wide flag er links the steps: set
' before the positions are written, it ends the import before the number is recorded in
' AuftragsNrs; set later, it only suppresses order.ID and the success log.
Imports System.Text.RegularExpressions
Imports RenriRel.IPlugin
Imports LexCom
Imports RenriRel.frmTransferImport

Partial Public Class frmTransferImport
    ''' <summary>
    ''' A non-empty appNo is passed to CreateOrder as the number to use. With SpecialCode 1053 and a
    ''' position limit, one call can close the current document and open further ones mid-loop.
    ''' Several paths return without setting er: the stock check failing, a CreateOrder exception,
    ''' and a "-1" number that cannot be replaced.
    ''' </summary>
    Public Sub Order(order As IPlugin.Order, ordercount As Integer, Optional Statustype As Statustypes = Statustypes.Standard, Optional appNo As String = "")
        ' The switch must come first because every later lookup and insert goes through lc. The
        ' company stored in lc comes from FindWorkingMandant, not directly from the order.
        If order.GetMandant <> lc.Company Then
            lc.Company = FindWorkingMandant(order.GetMandant)
            If Not lc.ConnectToCompany() Then
                MessageBox.Show("Verbindung zu Mandant " & lc.Company & " nicht möglich", "Verbingungsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' er is not reset anywhere in this method, so the failure stays visible after the
                ' Sub returns.
                er = True
                Exit Sub
            End If
            AddLog("in Mandant " & order.GetMandant & " gewechselt", "", LogIcons.Success)
        End If
        ' Next position number to write. AddOrderItem and AddManualOrderItem return how many
        ' positions they used, and that result is added here, so numbering stays gapless across
        ' items.
        Dim poscounter As Integer = 1
        ChangecmbImportType_Autoimport(order.CustomerID)
        ' IIf evaluates both arguments. The form's oType is used only when the order leaves the
        ' choice to the combobox; otherwise the order's own type decides the number range used in
        ' every query below.
        Dim AuftragsNummerkreis As Type = IIf(order.Ordertype = IPlugin.Ordertype.AuswahlCombobox, oType, order.Ordertype)
        ' The Then branch is empty. With SpecialCode 1009 and a failed stock check, the whole
        ' order is skipped with no log entry and no er from this method.
        If selectedProfile.SpecialCode.Contains("1009") AndAlso Not Checklagerbestand(order) Then
        Else
            ' Rejected only when both values are empty. An order with a project number but no
            ' customer ID passes.
            If String.IsNullOrEmpty(order.CustomerID) And String.IsNullOrEmpty(order.OrderProjektNr) Then
                AddLog("Auftrag enthält keine Kunden- oder Projektnummer oder Kunde/Projekt nicht angelegt", "", LogIcons.Error)
                er = True
                Exit Sub
            End If
            ' Reassigned because the adjusted order is returned rather than changed in place.
            order = UpdateOrderWithSpecialUserValues(order)
            If selectedProfile.SpecialCode.Contains("1053") Or selectedProfile.OrderPosAnhängen Then 'vorhandene Rechnung benutzen wenn ProjektNr.bereits vorhanden
                ' Append mode keyed on project number. The other branch keys on order number, or
                ' on customer when no order number is given.
                If selectedProfile.OrderProjektNrChk Then
                    ' Counts the positions of each non-cancelled, not continued document of this
                    ' range, project and customer whose BestellNr matches the profile's LIKE
                    ' pattern. Newest first, so the returned row is the most recently created
                    ' candidate. The inner join means a document without positions never matches.
                    Dim ret As DataRow = lc.GetRow("SELECT a.AuftragsNr, COUNT(*) AS count FROM FK_Auftrag a, FK_AuftragPos p WHERE a.bStatus_storniert = 0 AND a.bStatus_weitergefuehrt = 0 AND a.AuftragsKennung=p.AuftragsKennung AND ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "' AND a.AuftragsNr = p.AuftragsNr AND a.AuftragsKennung = '" & AuftragsNummerkreis & "' AND a.KundenNr ='" & Replace(order.CustomerID, "'", "''") & "' AND isnull(a.BestellNr,'',a.BestellNr) LIKE ('" & Replace(selectedProfile.OrderPosAnhängenKennungBestellNr, "'", "''") & "') GROUP BY a.AuftragsNr ORDER BY MAX(a.System_created) DESC")
                    If Not ret Is Nothing Then
                        ' SpecialCodeInfoString acts as a position limit; an empty string means no
                        ' limit, and OrElse keeps CInt away from it. With "20", a document holding
                        ' 19 positions is reused and one holding 20 gets a new document.
                        If String.IsNullOrEmpty(selectedProfile.SpecialCodeInfoString) OrElse CInt(ret("count")) < CInt(selectedProfile.SpecialCodeInfoString) Then
                            appNo = CStr(ret("AuftragsNr"))
                            lx.UpdateOrderfreifelder(order, appNo, AuftragsNummerkreis)
                            ' Adding 1 to szPosNr forces a numeric sort. With positions 1, 2 and
                            ' 10, a text sort would put 2 first; here 10 comes first and the next
                            ' position is 11. Unlike the other two places, this lookup has no
                            ' fallback.
                            poscounter = lc.GetValue("SELECT FIRST(szPosNr) FROM FK_AuftragPos WHERE isnumeric(szPosNr)=1 AND AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "' ORDER BY szPosNr+1 DESC") + 1
                            ' Both sum tables are cleared for the reused document before positions
                            ' are appended. The same pair of deletes runs in the
                            ' order-number/customer branch.
                            lc.ExecuteNonQuery("DELETE FROM FK_PosSum WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "'")
                            lc.ExecuteNonQuery("DELETE FROM FK_PosSumNeben WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "'")
                            AddLog("Auftrag " & appNo & " wird verwendet", "", LogIcons.Success)
                        Else
                            ' Limit reached: a new document is created instead of extending the
                            ' old one.
                            appNo = lx.CreateOrder(order, order.BillingAddress, order.ShippingAddress, AuftragsNummerkreis, appNo)
                        End If
                    Else
                        ' No matching document for this project and customer.
                        appNo = lx.CreateOrder(order, order.BillingAddress, order.ShippingAddress, AuftragsNummerkreis, appNo)
                    End If
                Else
                    ' ret stays Nothing when neither an order number nor a customer ID is present,
                    ' which leads to CreateOrder below.
                    Dim ret As DataRow = Nothing
                    If Not String.IsNullOrEmpty(order.OrderNumber) Then
                        ' Check for existing order with exactly the order.OrderNumber
                        ret = lc.GetRow("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsNummerkreis & "' AND AuftragsNr ='" & Replace(order.OrderNumber, "'", "''") & "'")
                        ' An active match is reused as is. Only a continued, cancelled or obsolete
                        ' match triggers the suffix search.
                        If Not ret Is Nothing Then
                            If ret("bStatus_weitergefuehrt") = 1 Or ret("bStatus_storniert") = 1 Or ret("bStatus_obsolet") = 1 Then
                                ' search for free AuftragsNr
                                Dim i As Integer = 1
                                ' Tries suffixes -01 to -99 in order. If "4711" is cancelled and
                                ' "4711-01" already exists, appNo becomes "4711-02". If all 99 are
                                ' taken, ret keeps the closed document and it is reused.
                                Do While i <= 99
                                    ' This overload takes a complete SELECT. The article checks
                                    ' further down use the table-plus-condition form.
                                    If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsNummerkreis & "' AND AuftragsNr ='" & Replace(order.OrderNumber, "'", "''") & "-" & i.ToString("00") & "'") = False Then
                                        appNo = order.OrderNumber & "-" & i.ToString("00")
                                        ' Clearing ret sends control to CreateOrder, which
                                        ' receives the suffixed appNo as the number to create.
                                        ret = Nothing
                                        Exit Do
                                    End If
                                    i += 1
                                Loop
                            End If
                        End If
                    ElseIf Not String.IsNullOrEmpty(order.CustomerID) Then
                        ' Without an order number, the newest open document of this customer and
                        ' range is used. Open means not booked, continued, obsolete or cancelled,
                        ' with BestellNr matching the profile pattern.
                        ret = lc.GetRow("SELECT AuftragsNr FROM FK_Auftrag WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "' AND bStatus_gebucht = 0 AND bStatus_weitergefuehrt = 0 AND bStatus_obsolet = 0 AND bStatus_storniert = 0 AND isnull(BestellNr,'',BestellNr) LIKE ('" & Replace(selectedProfile.OrderPosAnhängenKennungBestellNr, "'", "''") & "') GROUP BY AuftragsNr ORDER BY MAX(System_created) DESC")
                    End If
                    If Not ret Is Nothing Then
                        appNo = CStr(ret("AuftragsNr"))
                        lx.UpdateOrderfreifelder(order, appNo, AuftragsNummerkreis)
                        ' If reading or adding to the highest numeric position fails, for example
                        ' on a document with no numeric positions, numbering restarts at 1.
                        Try
                            poscounter = lc.GetValue("SELECT FIRST(szPosNr) FROM FK_AuftragPos WHERE isnumeric(szPosNr)=1 AND AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "' ORDER BY szPosNr+1 DESC") + 1
                        Catch ex As Exception
                            poscounter = 1
                        End Try

                        lc.ExecuteNonQuery("DELETE FROM FK_PosSum WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "'")
                        lc.ExecuteNonQuery("DELETE FROM FK_PosSumNeben WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "'")
                    Else
                        appNo = lx.CreateOrder(order, order.BillingAddress, order.ShippingAddress, AuftragsNummerkreis, appNo)
                    End If
                End If
            Else
                Try
                    ' On an exception the user is told and the Sub ends. er is not set, so the
                    ' caller sees no error flag from this path.
                    appNo = lx.CreateOrder(order, order.BillingAddress, order.ShippingAddress, AuftragsNummerkreis, appNo)
                Catch ex As Exception
                    MessageBox.Show(ex.Message & vbNewLine & vbNewLine & "Import wird abgebrochen", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If

            ' Only a single-order import names the second export file: the short range code, a
            ' dash, the document number and ".csv". With several orders it stays empty.
            If ordercount = 1 Then
                secondExportFilename = Kennung_kurz(AuftragsNummerkreis) & "-" & appNo & ".csv"
            Else
                secondExportFilename = ""
            End If
            ' "-1" comes back when no usable number was obtained. In append mode the order's own
            ' number is taken as the existing document to extend; otherwise the order is dropped
            ' quietly.
            If appNo = "-1" Then
                If (selectedProfile.OrderNumberChk Or selectedProfile.OrderProjektNrChk) And selectedProfile.OrderPosAnhängen And Not String.IsNullOrEmpty(order.OrderNumber) Then
                    appNo = order.OrderNumber
                    ' This fallback takes the highest numeric position number. With positions 1, 2
                    ' and 5, the next one is numbered 6.
                    Try
                        poscounter = lc.GetValue("SELECT FIRST(szPosNr) FROM FK_AuftragPos WHERE isnumeric(szPosNr)=1 AND AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & AuftragsNummerkreis & "' ORDER BY szPosNr+1 DESC") + 1
                    Catch ex As Exception
                        poscounter = 1
                    End Try
                Else
                    Exit Sub
                End If
            End If

            ' Catches er set by the company switch or by the create and lookup calls above, before
            ' the number is recorded.
            If er Then Exit Sub
            ' Records range and number so later steps can find every document this import
            ' produced.
            AuftragsNrs.Add(New Auftrag With {.Kennung = AuftragsNummerkreis, .Nr = appNo})
            If Statustype = Statustypes.BestellanfrageItem Then
                ' In BestellanfrageItem mode the progress bar counts items of this order, starting
                ' from zero.
                frmMain.barLines.Maximum = order.Items.Count
                frmMain.barLines.Value = 0
            End If
            ' Sorting happens before the loop, so position numbers and progress follow the sorted
            ' order.
            If selectedProfile.SpecialCode.Contains("1033") Or selectedProfile.OrderItemsSortieren = True Then order.Items = SortItems(order.Items)
            For Each item As IPlugin.Item In order.Items
                If selectedProfile.SpecialCode.Contains("1053") Then
                    ' Recounted for every item because positions were added since the last check.
                    ' Unlike the header lookup, this query does not filter on project number.
                    Dim ret As DataRow = lc.GetRow("SELECT a.AuftragsNr, COUNT(*) AS count FROM FK_Auftrag a, FK_AuftragPos p WHERE a.bStatus_storniert = 0 AND a.bStatus_weitergefuehrt = 0 AND a.AuftragsKennung=p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr AND a.AuftragsKennung = '" & AuftragsNummerkreis & "' AND a.KundenNr ='" & Replace(order.CustomerID, "'", "''") & "' AND isnull(a.BestellNr,'',a.BestellNr) LIKE ('" & Replace(selectedProfile.OrderPosAnhängenKennungBestellNr, "'", "''") & "') GROUP BY a.AuftragsNr ORDER BY MAX(a.System_created) DESC")
                    ' Once the newest matching document reaches the limit, it is finished before
                    ' this item is written. With a limit of 20, the 21st position starts a new
                    ' document numbered from 1.
                    If ret IsNot Nothing AndAlso Not String.IsNullOrEmpty(selectedProfile.SpecialCodeInfoString) AndAlso CInt(ret("count")) >= CInt(selectedProfile.SpecialCodeInfoString) Then
                        ' Perks go onto each document that is closed early. The document open when
                        ' the loop ends gets them again below.
                        If order.Perks IsNot Nothing Then
                            For Each perk As IPlugin.Perk In order.Perks
                                lx.AddPerk(appNo, order, order.ShippingAddress, perk, poscounter, AuftragsNummerkreis)
                                poscounter += 1
                            Next
                        End If
                        lx.CloseOrder(order, appNo, AuftragsNummerkreis)
                        ' An empty number asks CreateOrder for a fresh one. The new number
                        ' replaces appNo for the remaining items, the closing call and printing.
                        appNo = lx.CreateOrder(order, order.BillingAddress, order.ShippingAddress, AuftragsNummerkreis, "")
                        poscounter = 1
                    End If
                End If
                If Statustype = Statustypes.BestellanfrageItem Then
                    Try
                        ' ProgressBar throws when Value would exceed Maximum; the empty Catch
                        ' ignores that.
                        frmMain.barLines.Value += 1
                    Catch ex As Exception
                    End Try
                End If
                If item.PosTyp = IPlugin.PosTyp.Textposition Then
                    ' A text position is written at the current counter, and the counter is left
                    ' unchanged.
                    lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                ElseIf item.PosTyp = IPlugin.PosTyp.Lohnleistungen Then

                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                ElseIf item.PosTyp = IPlugin.PosTyp.Notizfile Then
                    ' Note items become a note on the document rather than a position.
                    lx.AuftragNotizKontakt(AuftragsNummerkreis, appNo, item.Desc, True, "")
                Else
                    ' Matching keys are tried in a fixed order: article number, matchcode, EAN,
                    ' free field, then name. ItemNrFreifeldChk overrides the first three, so only
                    ' the free-field branch runs when it is set.
                    If (selectedProfile.OrderItemNoChk Or selectedProfile.OrderItemNoStandardChk) And Not selectedProfile.ItemNrFreifeldChk Then
                        Select Case selectedProfile.CreateOrderPosAs
                            ' Three modes: always a manual position; only existing articles, with
                            ' unknown ones skipped and logged; or existing articles with unknown
                            ' ones as manual positions.
                            Case Profile.OrderPosFormat.nur_manuelle_Positionen
                                poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                            Case Profile.OrderPosFormat.nur_Stammartikel
                                ' Existence is checked by article number in FK_Artikel before the
                                ' article-based add, which expects a known article.
                                If lc.CheckExistance("FK_Artikel", "ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    ' The log entry carries the item's source line so the skipped
                                    ' row can be traced.
                                    AddLog("Artikel " & item.ItemNo & " im Lexware nicht vorhanden, wird übersprungen", item.InternalInfo.line, LogIcons.Exclamation)
                                End If
                            Case Profile.OrderPosFormat.unbekannte_als_manuelle_Position
                                If lc.CheckExistance("FK_Artikel", "ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                                End If
                        End Select
                    ElseIf selectedProfile.ItemMatchcodeChk And Not selectedProfile.ItemNrFreifeldChk Then
                        Select Case selectedProfile.CreateOrderPosAs
                            Case Profile.OrderPosFormat.nur_manuelle_Positionen
                                poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                            Case Profile.OrderPosFormat.nur_Stammartikel
                                If lc.CheckExistance("FK_Artikel", "Matchcode = '" & Replace(item.Matchcode, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    AddLog("Artikel " & item.Matchcode & " im Lexware nicht vorhanden, wird übersprungen", item.InternalInfo.line, LogIcons.Exclamation)
                                End If
                            Case Profile.OrderPosFormat.unbekannte_als_manuelle_Position
                                If lc.CheckExistance("FK_Artikel", "Matchcode = '" & Replace(item.Matchcode, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                                End If
                        End Select
                    ElseIf selectedProfile.ItemEANChk And Not selectedProfile.ItemNrFreifeldChk Then
                        Select Case selectedProfile.CreateOrderPosAs
                            Case Profile.OrderPosFormat.nur_manuelle_Positionen
                                poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                            Case Profile.OrderPosFormat.nur_Stammartikel
                                If lc.CheckExistance("FK_Artikel", "szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    AddLog("Artikel EAN: " & item.EAN & " im Lexware nicht vorhanden, wird übersprungen", item.InternalInfo.line, LogIcons.Exclamation)
                                End If
                            Case Profile.OrderPosFormat.unbekannte_als_manuelle_Position
                                If lc.CheckExistance("FK_Artikel", "szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'") Then
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                                End If
                        End Select
                    ElseIf selectedProfile.ItemNrFreifeldChk = True Then
                        Select Case selectedProfile.CreateOrderPosAs
                            Case Profile.OrderPosFormat.nur_manuelle_Positionen
                                poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                            Case Profile.OrderPosFormat.nur_Stammartikel
                                If lc.CheckExistance("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.ItemNo, "'", "''") & "' OR  szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.EAN, "'", "''") & "'") Then
                                    ' ItemNo is replaced by the real ArtikelNr, because
                                    ' AddOrderItem works with the article number, not the
                                    ' free-field value.
                                    item.ItemNo = lc.GetValue("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.ItemNo, "'", "''") & "' OR  szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.EAN, "'", "''") & "'", "ArtikelNr")
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    AddLog("Artikel " & item.Matchcode & " im Lexware nicht vorhanden, wird übersprungen", item.InternalInfo.line, LogIcons.Exclamation)
                                End If
                            Case Profile.OrderPosFormat.unbekannte_als_manuelle_Position
                                If lc.CheckExistance("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.ItemNo, "'", "''") & "' OR  szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.EAN, "'", "''") & "'") Then
                                    item.ItemNo = lc.GetValue("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.ItemNo, "'", "''") & "' OR  szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & Replace(item.EAN, "'", "''") & "'", "ArtikelNr")
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                                End If
                        End Select
                    ElseIf selectedProfile.SpecialCode.Contains("1004") And selectedProfile.ItemBezeichnungChk = True Then
                        Select Case selectedProfile.CreateOrderPosAs
                            Case Profile.OrderPosFormat.nur_manuelle_Positionen
                                poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                            Case Profile.OrderPosFormat.nur_Stammartikel
                                If lc.CheckExistance("FK_Artikel", "Bezeichnung = '" & Replace(item.Name, "'", "''") & "'") Then
                                    ' The item name is looked up in Bezeichnung, and the matching
                                    ' article's ArtikelNr replaces ItemNo.
                                    item.ItemNo = lc.GetValue("FK_Artikel", "Bezeichnung = '" & Replace(item.Name, "'", "''") & "'", "ArtikelNr")
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    AddLog("Artikel '" & item.Name & "' im Lexware nicht vorhanden, wird übersprungen", item.InternalInfo.line, LogIcons.Exclamation)
                                End If
                            Case Profile.OrderPosFormat.unbekannte_als_manuelle_Position
                                If lc.CheckExistance("FK_Artikel", "Bezeichnung = '" & Replace(item.Name, "'", "''") & "'") Then
                                    item.ItemNo = lc.GetValue("FK_Artikel", "Bezeichnung = '" & Replace(item.Name, "'", "''") & "'", "ArtikelNr")
                                    poscounter += lx.AddOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.CustomerID, order.Discount)
                                Else
                                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                                End If
                        End Select
                    End If
                End If

                ' When no matching key is enabled in the profile, an item not handled by its type
                ' above is added as a manual line.
                If item.PosTyp <> IPlugin.PosTyp.Textposition And item.PosTyp <> IPlugin.PosTyp.Lohnleistungen And item.PosTyp <> IPlugin.PosTyp.Notizfile And Not selectedProfile.ItemMatchcodeChk And Not selectedProfile.OrderItemNoChk And Not selectedProfile.OrderItemNoStandardChk And Not selectedProfile.ItemNrFreifeldChk And Not selectedProfile.ItemEANChk And Not selectedProfile.SpecialCode.Contains("1004") Then
                    poscounter += lx.AddManualOrderItem(appNo, order, item, poscounter, AuftragsNummerkreis, order.ShippingAddress)
                End If
                ' Lets the form process pending messages during long imports so the progress bar
                ' and log repaint.
                Application.DoEvents()
            Next
            ' Perks follow the items, one position each.
            If Not order.Perks Is Nothing Then
                For Each perk As IPlugin.Perk In order.Perks
                    lx.AddPerk(appNo, order, order.ShippingAddress, perk, poscounter, AuftragsNummerkreis)
                    poscounter += 1
                Next
            End If
            ' Runs even when er was set while writing positions. Only order.ID and the success
            ' message depend on er.
            lx.CloseOrder(order, appNo, AuftragsNummerkreis)
            If Not er Then
                order.ID = appNo
                AddLog("Auftrag " & appNo & " erfolgreich übertragen", "", LogIcons.Success)
            End If
            ' Printing needs more than one entry in cmbImportType and no SpecialCode 1026. The
            ' document kind is read from the combobox's Kennung, not from AuftragsNummerkreis.
            If cmbImportType.Items.Count > 1 And Not selectedProfile.SpecialCode.Contains("1026") Then
                If cmbImportType.SelectedItem("Kennung") = Type.Internetauftrag And selectedProfile.createPDF Then
                    ' Without its own template, an Internetauftrag prints with the delivery-note
                    ' template.
                    If String.IsNullOrEmpty(selectedProfile.FOPInternetauftragVorlage) Then
                        PrintWithFOP(appNo, IPlugin.Ordertype.Internetauftrag, selectedProfile.FOPLieferscheinVorlage, order.GetMandant, "")
                    Else
                        PrintWithFOP(appNo, IPlugin.Ordertype.Internetauftrag, selectedProfile.FOPInternetauftragVorlage, order.GetMandant, "")
                    End If
                End If
                If cmbImportType.SelectedItem("Kennung") = Type.Lieferschein And selectedProfile.createPDF Then
                    PrintWithFOP(appNo, IPlugin.Ordertype.Lieferschein, selectedProfile.FOPLieferscheinVorlage, order.GetMandant, "")
                End If
                If cmbImportType.SelectedItem("Kennung") = Type.Rechnungskorrektur And selectedProfile.createPDF Then
                    PrintWithFOP(appNo, IPlugin.Ordertype.Rechnungskorrektur, selectedProfile.FOPRechnungskorrekturVorlage, order.GetMandant, "")
                End If
                ' Invoices use createPDFRG, not createPDF. A FOP template takes precedence;
                ' otherwise printPDF is used.
                If Not String.IsNullOrEmpty(selectedProfile.FOPRechnungVorlage) And cmbImportType.SelectedItem("Kennung") = Type.Rechnung And selectedProfile.createPDFRG Then
                    If PrintWithFOP(appNo, IPlugin.Ordertype.Rechnung, selectedProfile.FOPRechnungVorlage, order.GetMandant, "") Then
                        ' Only after a successful print, and only with Ver2Iv, is the document
                        ' marked bStatus_festgeschrieben.
                        If selectedProfile.Ver2Iv Then
                            'Festschreiben
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_festgeschrieben = 1 WHERE AuftragsKennung = 3 AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'")
                        End If
                    End If
                ElseIf cmbImportType.SelectedItem("Kennung") = Type.Rechnung And selectedProfile.createPDFRG Then
                    ' Same marking as above, but after a printPDF result.
                    If printPDF(appNo, Type.Rechnung) Then 'Festschreiben
                        If selectedProfile.Ver2Iv Then
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_festgeschrieben = 1 WHERE AuftragsKennung = 3 AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'")
                        End If
                    End If
                End If
                If cmbImportType.SelectedItem("Kennung") = Type.Auftragsbestätigung And selectedProfile.createPDF Then
                    PrintWithFOP(appNo, IPlugin.Ordertype.Auftragsbestätigung, selectedProfile.FOPAuftragsbestätigungVorlage, order.GetMandant, "")
                End If
                If cmbImportType.SelectedItem("Kennung") = Type.Angebot And selectedProfile.createPDF Then
                    PrintWithFOP(appNo, IPlugin.Ordertype.Angebot, selectedProfile.FOPAngebotVorlage, order.GetMandant, "")
                End If
                ' For invoices the receipt prints with the invoice receipt template. Other kinds
                ' go through PrintBonAddonWithFOP with the general receipt template.
                If selectedProfile.createPDFRGBon Then
                    If cmbImportType.SelectedItem("Kennung") = Type.Rechnung Then
                        PrintWithFOP(appNo, IPlugin.Ordertype.Rechnung, selectedProfile.FOPBonRGVorlage, order.GetMandant, "")
                    Else
                        PrintBonAddonWithFOP(appNo, cmbImportType.SelectedItem("Kennung"), selectedProfile.FOPBonVorlage, order)
                    End If
                End If
                ' Labels print whenever a label template is set, regardless of document kind,
                ' under the Wareneingang type.
                If Not String.IsNullOrEmpty(selectedProfile.FOPEtikettenVorlage) Then
                    PrintWithFOP(appNo, IPlugin.Ordertype.Wareneingang, selectedProfile.FOPEtikettenVorlage, order.GetMandant, "Etiketten")
                End If
            End If
        End If
    End Sub

End Class
