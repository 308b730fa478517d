Imports System.IO
Imports RenriRel.imports.exactImport

Partial Public Class csvImport
    ''' <summary>
    ''' Reads the whole export once and returns one order per merge key, or one per row when merging
    ''' is off. Main.er is set to True when a row fails and is never reset here.
    ''' </summary>
    Public Function ImportOrdersiDeal(Optional Bearbeiter As String = Nothing) As Collection
        ' CurrentLine starts at the profile's start row and is passed both to the splitter and to
        ' every log message, so log entries refer to the same row that was read.
        Dim temporder As New Collection, both As Boolean = False,
            input As String = stream.ReadToEnd(),
            CurrentLine As Integer = Main.selectedProfile.ImportStartZeile,
            CurrentInfo As Object = Nothing, fields As String() = Nothing

        ' The database is opened once before the loop and closed once after it, so it stays open
        ' for every row.
        sqlite = New sqlite
        sqlite.Open(LoggerSystem.AppDataPath + "\translog.sqlite")

        Do
            ' Reset on every pass because the loop ends when the current row cannot be split, at
            ' the end of the file or at a malformed row. A row that fails later is skipped.
            CurrentInfo = Nothing
            fields = Nothing
            RaiseEvent Message("Zeile " & CurrentLine & " wird gelesen", CurrentLine, frmTransferImport.LogIcons.Info)
            Try
                fields = SplitCSVString(input, CurrentLine, both)
                CurrentInfo = GetOrderiDeal(fields, CurrentLine)
                If CurrentInfo IsNot Nothing Then
                    ' The Bearbeiter argument only overrides the row's value when it is non-empty;
                    ' Nothing or "" keeps what the row supplied.
                    If Not String.IsNullOrEmpty(Bearbeiter) Then CurrentInfo.Bearbeiter = Bearbeiter
                    RaiseEvent Message("Auftragsposition erfolgreich übertragen", CurrentLine, frmTransferImport.LogIcons.Success)

                    ' All merge modes follow the same rule. The first collected order with an
                    ' equal key takes the row's items and the loop jumps to skipThisLine so the
                    ' row is not added a second time. A row without a key becomes its own order.
                    If Main.selectedProfile.OrdersZusammenfassen Then
                        Select Case Main.selectedProfile.OrdersZusammenfassenUeber
                            Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                ' Only Nothing is treated as "no key" here. Two rows with an empty
                                ' order number therefore merge with each other.
                                If CurrentInfo.OrderNumber IsNot Nothing Then
                                    ' Collection is 1-based, so the scan runs from 1 to Count.
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).OrderNumber = CurrentInfo.OrderNumber Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & CurrentInfo.OrderNumber, CurrentLine, frmTransferImport.LogIcons.Info)
                                            ' Items are appended after the existing ones, so
                                            ' merged orders keep the file's row order.
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                ' Example: a first row with a fee of 2.50 and a
                                                ' merged row with 2.50 give 5.00.
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                ' The summed fee is written back as the only perk.
                                                ' Any further perks on the collected order are
                                                ' dropped.
                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & CurrentInfo.OrderNumber, CurrentLine, frmTransferImport.LogIcons.Success)

                                            ' Skips the Add below and goes straight to the next
                                            ' row.
                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Bestellnummer
                                ' Like the order number, only Nothing is treated as "no key", so
                                ' empty IDs merge with each other.
                                If CurrentInfo.ID IsNot Nothing Then
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).ID = CurrentInfo.ID Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Bestellnummer: " & CurrentInfo.ID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Bestellnummer: " & CurrentInfo.ID, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Email
                                ' BillingAddress must be set on every row in this mode. An empty
                                ' e-mail still counts as a key.
                                If CurrentInfo.BillingAddress.eMail IsNot Nothing Then
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).BillingAddress.eMail = CurrentInfo.BillingAddress.eMail Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Email: " & CurrentInfo.BillingAddress.eMail, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Email: " & CurrentInfo.BillingAddress.eMail, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Kundennummer
                                If CurrentInfo.CustomerID IsNot Nothing Then
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).CustomerID = CurrentInfo.CustomerID Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & CurrentInfo.CustomerID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & CurrentInfo.CustomerID, CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Adresse
                                ' Rows merge when GetAdressString returns equal strings, so the
                                ' address is compared as one combined value.
                                If GetAdressString(CurrentInfo.BillingAddress) IsNot Nothing Then
                                    For i As Integer = 1 To temporder.Count
                                        If GetAdressString(temporder.Item(i).BillingAddress) = GetAdressString(CurrentInfo.BillingAddress) Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & CurrentInfo.CustomerID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Auftrag für " & GetAdressString(CurrentInfo.BillingAddress) & " zusammengefasst.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Projektnummer
                                ' An empty project number counts as "no key" here, so such rows
                                ' always stay separate orders.
                                If Not String.IsNullOrEmpty(CurrentInfo.OrderProjektNr) Then
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).OrderProjektNr = CurrentInfo.OrderProjektNr Then
                                            RaiseEvent Message("Position wird eingefügt, ProjektNr: " & CurrentInfo.OrderProjektNr, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Position zum Projekt " & CurrentInfo.OrderProjektNr & " hinzugefügt.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            Case Profile.ZusammenfassenAuftraege.Debitorennummer
                                ' An empty debtor number counts as "no key" here, so such rows
                                ' always stay separate orders.
                                If Not String.IsNullOrEmpty(CurrentInfo.DebitID) Then
                                    For i As Integer = 1 To temporder.Count
                                        If temporder.Item(i).DebitID = CurrentInfo.DebitID Then
                                            RaiseEvent Message("Position wird eingefügt, DebitNr: " & CurrentInfo.DebitID, CurrentLine, frmTransferImport.LogIcons.Info)
                                            For Each _item As IPlugin.Item In CurrentInfo.Items
                                                temporder.Item(i).Items.Add(_item)
                                            Next

                                            ' Wenn Auftragsgebühr aus Tabelle genommen werden soll, dann addieren
                                            If Main.selectedProfile.OrderNLChk And Main.selectedProfile.OrderNLBetrag_aus_Tabelle And Main.selectedProfile.OrderNLZusammenfassen Then
                                                Dim _perk As IPlugin.Perk = temporder.Item(i).Perks(1)
                                                _perk.Amount += CurrentInfo.Perks(1).Amount

                                                temporder.Item(i).Perks.Clear()
                                                temporder.Item(i).Perks.Add(_perk)
                                            End If

                                            RaiseEvent Message("Position zu DebitNr " & CurrentInfo.DebitID & " hinzugefügt.", CurrentLine, frmTransferImport.LogIcons.Success)

                                            GoTo skipThisLine
                                        End If
                                    Next
                                End If
                                temporder.Add(CurrentInfo)
                            ' With any other merge mode the row is not added to the result.
                            Case Else

                        End Select
                    Else
                        temporder.Add(CurrentInfo)
                    End If


                End If
' Reached after a merge and after a normal add. The line counter below is advanced in both cases.
skipThisLine:
            Catch ex As Exception
                ' Failed rows are logged and the line counter still advances, so later log
                ' messages keep the right row numbers.
                Main.er = True
                RaiseEvent Message(ex.Message, CurrentLine, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Zeile nicht erfolgreich gelesen, wird übersprungen", CurrentLine, frmTransferImport.LogIcons.Error)
            End Try
            ' Advanced for every row, including rows that failed or were merged.
            CurrentLine += 1
        Loop Until fields Is Nothing
        RaiseEvent Message("Dateiende wurde erreicht", CurrentLine, frmTransferImport.LogIcons.Info)

        sqlite.Close()
        ' Merged orders appear at the position of their first row.
        Return temporder
    End Function

End Class
