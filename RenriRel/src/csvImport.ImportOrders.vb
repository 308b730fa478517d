' Reads the import text once and turns it into a collection of order objects, following the table
' format of the profile selected in Main. In whole-file format, GetOrderOne builds orders from the
' text while SplitCSVString reports whether rows remain. In one-order-per-row format, each row is
' split by SplitCSVString and turned into an order by GetOrder. Either way, a new order can be
' merged into an earlier one that shares the profile's chosen key: PositionenZusammenfassen
' combines the positions and the first perk amounts are summed. Progress and failures go out
' through the Message event, and failures also set the shared Main.er flag.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Partial Public Class csvImport

    ''' <summary>
    ''' Returns the orders built from txt. The collection is empty when the profile's table format
    ''' matches neither case. In whole-file format it holds whatever was gathered before an
    ''' exception stopped the loop. Bearbeiter is applied only in the per-row format and only when
    ''' it is not Nothing or empty. Main.selectedProfile must be set and stream must be readable
    ''' before the call. The read at the top runs outside any Try, so a failure there reaches the
    ''' caller.
    ''' </summary>
    Public Function ImportOrders(Optional Bearbeiter As String = Nothing) As Collection
        Dim eof As Boolean
        ' A VB Collection, so the searches below index it from 1 to Count and read every element
        ' late-bound as Object.
        Dim Orders As New Collection
        ' The whole remaining stream content is read once into the shared txt field. Every
        ' SplitCSVString, GetOrderOne and GetOrder call below works on this same string, addressed
        ' by the row index ZeileStelle.
        txt = stream.ReadToEnd
        ' The row cursor starts at the profile's configured start row, so reading begins there
        ' instead of at the first row. It is also passed as the context argument of most Message
        ' events.
        Dim ZeileStelle As Integer = Main.selectedProfile.ImportStartZeile 'Überschriften
        Select Case Main.selectedProfile.TableFormat
            ' Whole-file format. The loop condition asks SplitCSVString whether row ZeileStelle
            ' still yields data. ZeileStelle is not incremented anywhere in this branch, so moving
            ' forward through txt depends on GetOrderOne and SplitCSVString.
            Case Profile.tblFormat.AuftragProExcelDatei
                ' Typed as Object, so OrderNumber, Items, Perks and the other members resolve at
                ' run time. A missing member throws and lands in the Catch below.
                Dim Order As Object = Nothing
                ' One Try wraps the entire loop, so any exception ends reading of the whole file.
                ' This differs from the per-row format, where each row has its own Try and reading
                ' goes on.
                Try
                    RaiseEvent Message("Datei wird gelesen", "", frmTransferImport.LogIcons.Info)
                    Do Until (SplitCSVString(txt, ZeileStelle, eof) Is Nothing)
                        ' GetOrderOne also receives the orders collected so far. A Nothing result
                        ' is logged as unusable data and sets Main.er, and the loop still
                        ' continues.
                        Order = GetOrderOne(txt, ZeileStelle, Orders)
                        If Order IsNot Nothing Then
                            ' Main.er is shared state that may already be True from earlier steps.
                            ' It only changes which message is raised here, and the order is kept
                            ' either way. This method itself never clears the flag, so after one
                            ' failure every later order in this loop is reported as read with
                            ' errors.
                            If Main.er = True Then
                                RaiseEvent Message("Datei wurde mit Fehlern gelesen", "", frmTransferImport.LogIcons.Error)
                            Else
                                RaiseEvent Message("Auftrag erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                            End If
                            ' With merging off, every usable order is appended as is. With merging
                            ' on, the key chosen by OrdersZusammenfassenUeber decides whether the
                            ' new order folds into an earlier one. If the key is missing or no
                            ' earlier order matches, addAsNew stays True and the order is appended
                            ' after the search.
                            If Main.selectedProfile.OrdersZusammenfassen Then 'Aufträge zusammenfassen prüfen
                                ' Cleared by a match, so an order whose positions were already
                                ' merged into an earlier one is not also added as a second entry.
                                Dim addAsNew As Boolean = True
                                Select Case Main.selectedProfile.OrdersZusammenfassenUeber
                                    Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                        ' Only a Nothing order number skips the search. An empty
                                        ' string still counts as a key, so two orders with empty
                                        ' numbers are merged together. The project and debitor
                                        ' cases test IsNullOrEmpty instead, so empty values there
                                        ' never merge.
                                        If Order.OrderNumber IsNot Nothing Then
                                            ' The search does not stop at the first match, so
                                            ' every earlier order with an equal number receives
                                            ' the new positions.
                                            For i = 1 To Orders.Count
                                                If Orders(i).OrderNumber = Order.OrderNumber Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & Order.OrderNumber, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    ' The new order's positions are merged in one at a
                                                    ' time. PositionenZusammenfassen receives the target
                                                    ' order's current positions plus one new position
                                                    ' and returns the combined list. That list is the
                                                    ' input for the next position.
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        ' The target's Items collection is emptied and
                                                        ' refilled rather than replaced, so the order object
                                                        ' keeps the same collection instance. Clear must
                                                        ' come first; otherwise the returned positions would
                                                        ' be appended after the old ones instead of
                                                        ' replacing them.
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    ' The first perk is summed only when all three
                                                    ' settings are on: the perk option, taking its
                                                    ' amount from the table, and perk merging. With any
                                                    ' of them off, the earlier order keeps its own perk,
                                                    ' and the new order's perk is lost with the order
                                                    ' itself. All three operands are evaluated because
                                                    ' And does not short-circuit.
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        ' Both orders need a perk at index 1, or this access
                                                        ' throws and the Catch ends the file read. Example:
                                                        ' an existing amount of 12.50 plus a new amount of
                                                        ' 2.50 leaves 15.00 on the merged order.
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        ' Clearing and re-adding leaves exactly one perk,
                                                        ' the summed one, on the merged order. Any further
                                                        ' perks it had are removed.
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & Order.OrderNumber, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        ' Also reached when the key was Nothing and no search ran,
                                        ' so orders without a key are always appended.
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Bestellnummer
                                        ' Same merge as above, keyed on ID. As with the order
                                        ' number, only Nothing is excluded from matching.
                                        If Order.ID IsNot Nothing Then
                                            For i = 1 To Orders.Count
                                                If Orders(i).ID = Order.ID Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Bestellnummer: " & Order.ID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Bestellnummer: " & Order.ID, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Email
                                        ' Merge keyed on the billing e-mail. If BillingAddress is
                                        ' Nothing, reading eMail throws and ends the file read.
                                        If Order.BillingAddress.eMail IsNot Nothing Then
                                            For i = 1 To Orders.Count
                                                If Orders(i).BillingAddress.eMail = Order.BillingAddress.eMail Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Email: " & Order.BillingAddress.eMail, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Email: " & Order.BillingAddress.eMail, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Kundennummer
                                        ' Merge keyed on CustomerID, with the same rule that only
                                        ' Nothing is excluded.
                                        If Order.CustomerID IsNot Nothing Then
                                            For i = 1 To Orders.Count
                                                If Orders(i).CustomerID = Order.CustomerID Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Adresse
                                        ' Merge keyed on the string that GetAdressString builds
                                        ' from the billing address. It is rebuilt for the check
                                        ' and again on both sides of each comparison, so it must
                                        ' return the same text for equal addresses to match.
                                        If GetAdressString(Order.BillingAddress) IsNot Nothing Then
                                            For i = 1 To Orders.Count
                                                If GetAdressString(Orders(i).BillingAddress) = GetAdressString(Order.BillingAddress) Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Auftrag für " & GetAdressString(Order.BillingAddress) & " zusammengefasst.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Projektnummer
                                        ' For the project key, both Nothing and empty strings skip
                                        ' the search. Orders without a project number are
                                        ' therefore always appended separately.
                                        If String.IsNullOrEmpty(Order.OrderProjektNr) = False Then
                                            For i = 1 To Orders.Count
                                                If Orders(i).OrderProjektNr = Order.OrderProjektNr Then
                                                    RaiseEvent Message("Position wird eingefügt, ProjektNr: " & Order.OrderProjektNr, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Position zum Projekt " & Order.OrderProjektNr & " hinzugefügt.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                    Case Profile.ZusammenfassenAuftraege.Debitorennummer
                                        ' The debitor key follows the same IsNullOrEmpty rule as
                                        ' the project key.
                                        If String.IsNullOrEmpty(Order.DebitID) = False Then
                                            For i = 1 To Orders.Count
                                                If Orders(i).DebitID = Order.DebitID Then
                                                    RaiseEvent Message("Position wird eingefügt, DebitNr: " & Order.DebitID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                    For Each it As IPlugin.Item In Order.Items
                                                        Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                        Orders(i).Items.Clear()
                                                        For Each Item As IPlugin.Item In items
                                                            Orders(i).Items.Add(Item)
                                                        Next
                                                    Next
                                                    If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                        Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                        itm.Amount += Order.Perks(1).Amount
                                                        Orders(i).Perks.Clear()
                                                        Orders(i).Perks.Add(itm)
                                                    End If
                                                    RaiseEvent Message("Position zu DebitNr " & Order.DebitID & " hinzugefügt.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                    addAsNew = False
                                                End If
                                            Next
                                        End If
                                        If addAsNew Then
                                            Orders.Add(Order)
                                        End If
                                End Select
                            Else
                                ' Merging is off, so every usable order is kept, even when its
                                ' keys repeat.
                                Orders.Add(Order)
                            End If
                        Else
                            ' A Nothing order does not stop the loop. It marks the run as failed
                            ' through Main.er, and reading continues with the next loop check.
                            Main.er = True
                            RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                        End If
                    Loop
                Catch ex As Exception
                    ' Reached only through an exception from inside the loop, which ends
                    ' whole-file reading. Orders gathered until then are still returned.
                    Main.er = True
                    RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                    RaiseEvent Message("Order nicht erfolgreich gelesen", "", frmTransferImport.LogIcons.Error)
                End Try
            ' Per-row format: each row from ZeileStelle on becomes one order, or a set of
            ' positions merged into an earlier order. The cursor is advanced at the noHinzufügen
            ' label at the end of each pass.
            Case Profile.tblFormat.AuftragProExcelZeile
                ' Declared outside the Do so the Loop Until test can see the result of the last
                ' row.
                Dim Order As Object = Nothing
                Do
                    ' Rows are read as orders when at least one position column (item number,
                    ' quantity, unit price) is enabled or empty orders are allowed. Otherwise,
                    ' with both project columns enabled, rows are read as projects. Otherwise each
                    ' row is only logged as skipped. These are profile settings, so every row of a
                    ' run takes the same branch.
                    If Main.selectedProfile.OrderItemNoChk Or Main.selectedProfile.OrderItemQtyChk Or Main.selectedProfile.ItemEinzelpreisChk Or Main.selectedProfile.OrderEmptyOrdersAllowed Then
                        ' Reset before each row, so a row that throws or yields no order leaves
                        ' Order as Nothing. The Loop Until test needs that to end the loop.
                        Order = Nothing
                        RaiseEvent Message("Zeile " & CStr(ZeileStelle) & " wird gelesen", CStr(ZeileStelle), frmTransferImport.LogIcons.Info)
                        Try
                            ' SplitCSVString turns the row at ZeileStelle into fields, and
                            ' GetOrder builds an order of type Angebot from them. The row index
                            ' goes along for messages.
                            Order = GetOrder(SplitCSVString(txt, ZeileStelle, eof), ZeileStelle, IPlugin.Ordertype.Angebot)
                            If Order IsNot Nothing Then
                                ' When the profile's SpecialCode contains "1067" and the DebitID
                                ' text is longer than five characters, the row is dropped.
                                ' Example: DebitID 123456 is skipped, 12345 is kept. ZeileStelle
                                ' is advanced here because Continue Do jumps straight to the Loop
                                ' Until test and bypasses the increment at noHinzufügen. Without
                                ' this line the same row would be read again and again.
                                If Main.selectedProfile.SpecialCode.Contains("1067") AndAlso Order.DebitID.ToString.Length > 5 Then
                                    ZeileStelle += 1
                                    Continue Do
                                End If
                                ' The caller's editor overrides whatever GetOrder set, but only
                                ' for a non-empty value. Nothing or "" leaves the order's own
                                ' Bearbeiter unchanged.
                                If Not String.IsNullOrEmpty(Bearbeiter) Then
                                    Order.Bearbeiter = Bearbeiter
                                End If
                                RaiseEvent Message("Auftragsposition erfolgreich übertragen", CStr(ZeileStelle), frmTransferImport.LogIcons.Success)
                                ' Uses the same merge keys as the whole-file branch. Here a match
                                ' jumps to noHinzufügen with GoTo, which leaves the search after
                                ' the first match and skips the Orders.Add that follows each
                                ' search.
                                If Main.selectedProfile.OrdersZusammenfassen Then 'Aufträge zusammenfassen prüfen
                                    Select Case Main.selectedProfile.OrdersZusammenfassenUeber
                                        Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                            ' As above, only Nothing excludes the order number
                                            ' from matching. An unmatched order falls out of the
                                            ' loop to the Add below.
                                            If Order.OrderNumber IsNot Nothing Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).OrderNumber = Order.OrderNumber Then
                                                        RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & Order.OrderNumber, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            ' Positions from rows with the same key accumulate
                                                            ' on the first order added for that key, one
                                                            ' PositionenZusammenfassen call per position.
                                                            ' Example: three rows with order number 500, one
                                                            ' position each, yield one order that went through
                                                            ' two merges.
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        ' Same first-perk summing as above. If an order has
                                                        ' no perk at index 1, the access throws and the
                                                        ' Catch logs this row as skipped while the loop
                                                        ' continues. Positions merged just before then stay
                                                        ' on the target order.
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & Order.OrderNumber, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        ' Skips the Add below. The label advances
                                                        ' ZeileStelle, and the Loop Until test then sees a
                                                        ' non-Nothing Order, so reading continues.
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            ' Reached when the key is Nothing or no earlier order
                                            ' matched.
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Bestellnummer
                                            If Order.ID IsNot Nothing Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).ID = Order.ID Then
                                                        RaiseEvent Message("Auftrag wird zusammengefasst, Bestellnummer: " & Order.ID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Auftrag zusammengefasst, Bestellnummer: " & Order.ID, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Email
                                            ' Reading eMail throws when BillingAddress is Nothing,
                                            ' but in this branch that only costs the current row.
                                            If Order.BillingAddress.eMail IsNot Nothing Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).BillingAddress.eMail = Order.BillingAddress.eMail Then
                                                        RaiseEvent Message("Auftrag wird zusammengefasst, Email: " & Order.BillingAddress.eMail, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Auftrag zusammengefasst, Email: " & Order.BillingAddress.eMail, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Kundennummer
                                            If Order.CustomerID IsNot Nothing Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).CustomerID = Order.CustomerID Then
                                                        RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Adresse
                                            ' The address string is rebuilt for every comparison,
                                            ' so each row costs one GetAdressString call per
                                            ' stored order, plus one for the new order on each
                                            ' check.
                                            If GetAdressString(Order.BillingAddress) IsNot Nothing Then
                                                For i = 1 To Orders.Count
                                                    If GetAdressString(Orders(i).BillingAddress) = GetAdressString(Order.BillingAddress) Then
                                                        RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & Order.CustomerID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Auftrag für " & GetAdressString(Order.BillingAddress) & " zusammengefasst.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Projektnummer
                                            ' Empty project numbers never merge, so each such row
                                            ' becomes its own order.
                                            If String.IsNullOrEmpty(Order.OrderProjektNr) = False Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).OrderProjektNr = Order.OrderProjektNr Then
                                                        RaiseEvent Message("Position wird eingefügt, ProjektNr: " & Order.OrderProjektNr, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Position zum Projekt " & Order.OrderProjektNr & " hinzugefügt.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                        Case Profile.ZusammenfassenAuftraege.Debitorennummer
                                            If String.IsNullOrEmpty(Order.DebitID) = False Then
                                                For i = 1 To Orders.Count
                                                    If Orders(i).DebitID = Order.DebitID Then
                                                        RaiseEvent Message("Position wird eingefügt, DebitNr: " & Order.DebitID, ZeileStelle, frmTransferImport.LogIcons.Info)
                                                        For Each it As IPlugin.Item In Order.Items
                                                            Dim items As Collection = PositionenZusammenfassen(Orders(i).Items, it)
                                                            Orders(i).Items.Clear()
                                                            For Each Item As IPlugin.Item In items
                                                                Orders(i).Items.Add(Item)
                                                            Next
                                                        Next
                                                        If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                            Dim itm As IPlugin.Perk = Orders(i).Perks(1)
                                                            itm.Amount += Order.Perks(1).Amount
                                                            Orders(i).Perks.Clear()
                                                            Orders(i).Perks.Add(itm)
                                                        End If
                                                        RaiseEvent Message("Position zu DebitNr " & Order.DebitID & " hinzugefügt.", ZeileStelle, frmTransferImport.LogIcons.Success)
                                                        GoTo noHinzufügen
                                                    End If
                                                Next
                                            End If
                                            Orders.Add(Order)
                                    End Select
                                Else
                                    ' Without merging, each row becomes its own order, kept in
                                    ' file order.
                                    Orders.Add(Order)
                                End If
                            End If
                        Catch ex As Exception
                            ' Errors are handled per row. Main.er records that the run had errors,
                            ' the row is logged as skipped, and control falls through to the
                            ' increment, so the next row is still read.
                            Main.er = True
                            RaiseEvent Message(ex.Message, CStr(ZeileStelle), frmTransferImport.LogIcons.Error)
                            RaiseEvent Message("Zeile nicht erfolgreich gelesen, wird übersprungen", CStr(ZeileStelle), frmTransferImport.LogIcons.Error)
                        End Try
                    ElseIf Main.selectedProfile.OrderProjektNrChk And Main.selectedProfile.OrderProjektNameChk Then
                        ' Project rows: GetOrder is asked for a Projekt order, and the type is set
                        ' again on the result. No Try surrounds this call, so an exception here
                        ' leaves the method and reaches the caller.
                        Order = GetOrder(SplitCSVString(txt, ZeileStelle, eof), ZeileStelle, IPlugin.Ordertype.Projekt)
                        If Order IsNot Nothing Then
                            Order.Ordertype = IPlugin.Ordertype.Projekt
                            RaiseEvent Message("Projekt " & Order.OrderProjektNr & " erfolgreich gelesen", CStr(ZeileStelle), frmTransferImport.LogIcons.Success)
                            Orders.Add(Order)
                        End If
                    Else
                        ' Order stays Nothing in this branch, so the loop ends at the first row
                        ' that SplitCSVString cannot split.
                        RaiseEvent Message("Zeile enthält keine Artikel, wird übersprungen", CStr(ZeileStelle), frmTransferImport.LogIcons.Exclamation)
                    End If
noHinzufügen:
                    ' Every pass ends here: after a normal finish, a GoTo after a merge, or a
                    ' caught exception. The Continue Do path does its own increment. The Loop
                    ' Until test evaluates both sides because And does not short-circuit, so
                    ' SplitCSVString runs on each pass. Reading stops only when this pass produced
                    ' no order and the next row splits to Nothing. Example: if row 7 yields an
                    ' order and row 8 does not exist, one more pass runs for row 8, and the loop
                    ' ends after it if that pass yields no order.
                    ZeileStelle += 1
                Loop Until ((Order Is Nothing) And (SplitCSVString(txt, ZeileStelle, eof) Is Nothing))
                ' Logged once, with the row index just past the last row tried.
                RaiseEvent Message("Dateiende wurde erreicht", CStr(ZeileStelle), frmTransferImport.LogIcons.Info)
        End Select
        ' Orders come back in the order they were first added. Rows merged into an earlier order
        ' add no entries of their own.
        Return Orders
    End Function

End Class
