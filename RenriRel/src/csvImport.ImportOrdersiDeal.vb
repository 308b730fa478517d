' Turns the rows of a delimited text file into order objects and returns them as a 1-based
' Collection. The whole stream is read into memory first. Each row from the profile's start row
' onward is then split into fields, and the fields are converted into an order. Depending on the
' active profile, each new order is either appended or merged into an earlier order that shares a
' chosen key. Progress and failures are reported row by row through the Message event, and the
' translog.sqlite database stays open for the whole pass.
Imports System.IO
Imports RenriRel.imports.exactImport

Partial Public Class csvImport
    ''' <summary>
    ''' Bearbeiter, when given and non-empty, overrides the editor field on every order built from a
    ''' row. Otherwise each order keeps whatever GetOrderiDeal set. The result holds only orders
    ''' that were appended, not the rows that were merged into them.
    ''' </summary>
    Public Function ImportOrdersiDeal(Optional Bearbeiter As String = Nothing) As Collection
        ' currentOrder is typed Object, so every property access on it and on orders.Item(i) below
        ' is late bound and resolved at run time. CurrentLine is the row index handed to
        ' SplitCSVString, starting at the profile's ImportStartZeile.
        Dim orders As New Collection, eof As Boolean = False,
            input As String = stream.ReadToEnd(),
            CurrentLine As Integer = Main.selectedProfile.ImportStartZeile,
            currentOrder As Object = Nothing, fields As String() = Nothing

        ' The sqlite field is replaced and opened before any row is read and closed only after the
        ' loop ends. Anything that uses it while rows are converted therefore finds it open.
        sqlite = New sqlite
        sqlite.Open(LoggerSystem.AppDataPath + "\translog.sqlite")

        Do
            ' Reset on every pass because the loop ends when the current row cannot be split, at
            ' the end of the file or at a malformed row. A row that fails later is skipped.
            currentOrder = Nothing
            fields = Nothing
            ' Logged before the split so that every attempted row, including the one that ends the
            ' loop, appears in the message log.
            RaiseEvent Message("Zeile " & CurrentLine & " wird gelesen", CurrentLine, frmTransferImport.LogIcons.Info)
            Try
                ' input and eof are passed together with the row index. The loop stops only when
                ' this call leaves fields as Nothing, and eof itself is never tested here.
                fields = SplitCSVString(input, CurrentLine, eof)
                ' A Nothing result means the row produced no order. The row is then neither added
                ' nor merged, and no error is raised for it.
                currentOrder = GetOrderiDeal(fields, CurrentLine)
                If currentOrder IsNot Nothing Then
                    ' An empty string is treated like a missing argument.
                    If Not String.IsNullOrEmpty(Bearbeiter) Then currentOrder.Bearbeiter = Bearbeiter
                    RaiseEvent Message("Auftragsposition erfolgreich übertragen", CurrentLine, frmTransferImport.LogIcons.Success)

                    ' With merging off, every order is appended in row order. With merging on, the
                    ' profile's key choice decides which earlier order a row may join.
                    If Main.selectedProfile.OrdersZusammenfassen Then
                        ' Each case follows the same pattern. The first stored order whose key
                        ' equals the new order's key receives the new order's items and, if
                        ' configured, its fee. The GoTo then skips the Add for that row. Only when
                        ' no match is found is the new order appended, so among orders with a
                        ' usable key each key value occurs once.
                        Select Case Main.selectedProfile.OrdersZusammenfassenUeber
                            Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                ' Only Nothing is excluded here. An empty order number still takes
                                ' part in matching, unlike the project and debtor cases below,
                                ' which use IsNullOrEmpty.
                                If currentOrder.OrderNumber IsNot Nothing Then
                                    ' Collection indices run from 1 to Count. With an empty
                                    ' collection the loop body never runs and the order falls
                                    ' through to the Add.
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).OrderNumber = currentOrder.OrderNumber Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & currentOrder.OrderNumber, CurrentLine, frmTransferImport.LogIcons.Info)
                                            ' Items are appended after the existing order's items,
                                            ' so positions stay in file order. Example: order A
                                            ' with 2 items followed by a row for A with 1 item
                                            ' gives A with 3 items.
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                ' Only runs when all three fee flags are set. The
                                                ' existing order's Perks(1) amount is increased by
                                                ' the new order's Perks(1) amount. Example: 2.50
                                                ' plus 2.50 gives 5.00.
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                ' After Clear only the summed perk is put back, so
                                                ' any other perks the existing order held are
                                                ' removed from it.
                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & currentOrder.OrderNumber, CurrentLine, frmTransferImport.LogIcons.Success)

                                            ' Jumps to the label at the end of the Try block,
                                            ' leaving both the For loop and the Select, so the
                                            ' merged order is not appended as well.
                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                ' Reached when the key is Nothing or no stored order matched. In
                                ' both cases the order becomes a new entry.
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Bestellnummer
                                ' Same procedure keyed on the order's ID. A Nothing ID never
                                ' merges.
                                If currentOrder.ID IsNot Nothing Then
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).ID = currentOrder.ID Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Bestellnummer: " & currentOrder.ID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Bestellnummer: " & currentOrder.ID, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Email
                                ' Keyed on the billing e-mail. The match is an exact string
                                ' comparison, so addresses that differ only in letter case stay
                                ' separate orders.
                                If currentOrder.BillingAddress.eMail IsNot Nothing Then
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).BillingAddress.eMail = currentOrder.BillingAddress.eMail Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Email: " & currentOrder.BillingAddress.eMail, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Email: " & currentOrder.BillingAddress.eMail, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Kundennummer
                                If currentOrder.CustomerID IsNot Nothing Then
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).CustomerID = currentOrder.CustomerID Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & currentOrder.CustomerID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & currentOrder.CustomerID, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Adresse
                                ' GetAdressString is called on both sides for every stored order.
                                ' Two orders merge only when their computed address strings are
                                ' exactly equal.
                                If GetAdressString(currentOrder.BillingAddress) IsNot Nothing Then
                                    For i As Integer = 1 To orders.Count
                                        If GetAdressString(orders.Item(i).BillingAddress) = GetAdressString(currentOrder.BillingAddress) Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & currentOrder.CustomerID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag für " & GetAdressString(currentOrder.BillingAddress) & " zusammengefasst.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Projektnummer
                                ' Project and debtor numbers use IsNullOrEmpty, so orders with an
                                ' empty value are always appended and never grouped together.
                                If Not String.IsNullOrEmpty(currentOrder.OrderProjektNr) Then
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).OrderProjektNr = currentOrder.OrderProjektNr Then
                                            RaiseEvent Message("Position wird eingefügt, ProjektNr: " & currentOrder.OrderProjektNr, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Position zum Projekt " & currentOrder.OrderProjektNr & " hinzugefügt.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            Case Profile.ZusammenfassenAuftraege.Debitorennummer
                                ' Same procedure keyed on DebitID.
                                If Not String.IsNullOrEmpty(currentOrder.DebitID) Then
                                    For i As Integer = 1 To orders.Count
                                        If orders.Item(i).DebitID = currentOrder.DebitID Then
                                            RaiseEvent Message("Position wird eingefügt, DebitNr: " & currentOrder.DebitID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In currentOrder.Items
                                                orders.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = orders.Item(i).Perks(1)
                                                _perk.Amount += currentOrder.Perks(1).Amount

                                                orders.Item(i).Perks.Clear()
                                                orders.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Position zu DebitNr " & currentOrder.DebitID & " hinzugefügt.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                orders.Add(currentOrder)
                            ' This branch has no Add, so with merging on and a key choice other
                            ' than those listed the order is not kept.
                            Case Else

                        End Select
                    Else
                        ' Merging is off, so every order that was built is appended unchanged.
                        orders.Add(currentOrder)
                    End If


                End If
' The target of every GoTo above. Control continues after the Try as if the row had finished
' normally.
skipThisLine:
            Catch ex As Exception
                ' Main.er records that at least one row failed during this import. Nothing in this
                ' method resets it.
                Main.er = True
                RaiseEvent Message(ex.Message, CurrentLine, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Zeile nicht erfolgreich gelesen, wird übersprungen", CurrentLine, frmTransferImport.LogIcons.Error)
            End Try
            ' Advanced after both successful and failed rows, so a row that throws after splitting
            ' is skipped rather than retried.
            CurrentLine += 1
        Loop Until fields Is Nothing
        ' CurrentLine has already been advanced past the row whose split returned no fields.
        ' Example: starting at 2 with fields ending at row 6, the message reports 7.
        RaiseEvent Message("Dateiende wurde erreicht", CurrentLine, frmTransferImport.LogIcons.Info)

        ' Closed only on this normal exit. An exception escaping outside the Try would leave the
        ' connection open.
        sqlite.Close()
        Return orders
    End Function

End Class
