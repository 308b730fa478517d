Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Mail
Imports System.Web
Imports System.Security.Cryptography

Partial Public Class frmTransferImport
    Inherits Form

    ''' <summary>
    ''' Converts each order's labour-service items (those whose ItemNo is in FK_Lohnleistung) from
    ''' start/end time stamps into durations in minutes and deducts the configured pauses. It can
    ''' then merge them. Finally it either charges them against a prepaid ticket time budget or
    ''' rounds the minutes up. Returns a new collection holding the same orders.
    ''' </summary>
    Public Function UpdateOrderWithLL(ByVal col As Collection) As Collection
        Dim ret As New Collection

        Dim actItem As IPlugin.Item
        Dim isSet As Boolean
        ' llItems always keeps one unfilled slot at its end: an item is written to the last index
        ' and the array then grows by one. That is why the copy loop below stops at Count - 2.
        Dim llItems(0) As IPlugin.Item

        For Each ord As IPlugin.Order In col
            llItems = New IPlugin.Item(0) {}
            For k = 1 To ord.Items.Count
                actItem = ord.Items(k)
                ' Labour items arrive as pairs of time stamps with the same ItemNo. The first
                ' stamp becomes an open entry in llItems, and the next stamp with that ItemNo
                ' closes it by supplying its Zeit1 as the end time.
                If lc.CheckExistance("SELECT * FROM FK_Lohnleistung WHERE szNr = '" & Replace(actItem.ItemNo, "'", "''") & "'") Then
                    isSet = True
                    ' Quantity starts at 0 and is set only once a closing stamp is found. An entry
                    ' that never gets one stays at 0 and is logged below.
                    actItem.OrderQuantity = 0
                    actItem.PosTyp = IPlugin.PosTyp.Lohnleistungen
                    If llItems IsNot Nothing Then
                        For l = 0 To llItems.Count - 1
                            ' Only entries without Zeit2 can match, so a third stamp with the same
                            ' ItemNo opens a new pair instead of extending the closed one.
                            If ord.Items(k).ItemNo = llItems(l).ItemNo And llItems(l).issetZeit2 = False Then
                                llItems(l).Zeit2 = ord.Items(k).Zeit1
                                llItems(l).issetZeit2 = True
                                ' The duration in minutes becomes the quantity. For example, 09:15
                                ' to 11:45 gives 150, and Desc reads "start bis end, 150".
                                llItems(l).OrderQuantity = DateDiff(DateInterval.Minute, llItems(l).Zeit1, llItems(l).Zeit2)
                                llItems(l).Desc = llItems(l).Zeit1 & " bis " & llItems(l).Zeit2 & ", " & DateDiff(DateInterval.Minute, llItems(l).Zeit1, llItems(l).Zeit2)

                                If selectedProfile.OrderLLPause1Chk Then
                                    ' Pause bounds are minutes after midnight, so a 30-minute
                                    ' pause at 12:00 gives 720 to 750. Only the hour and minute of
                                    ' Zeit1/Zeit2 are compared; the date is ignored.
                                    Dim pause1StartMin As Integer = selectedProfile.OrderLLPause1StartH * 60 + selectedProfile.OrderLLPause1StartMin
                                    Dim pause1EndMin As Integer = selectedProfile.OrderLLPause1StartH * 60 + selectedProfile.OrderLLPause1StartMin + selectedProfile.OrderLLPause1LängeMin

                                    Dim startMin As Integer = llItems(l).Zeit1.Hour * 60 + llItems(l).Zeit1.Minute
                                    Dim endMin As Integer = llItems(l).Zeit2.Hour * 60 + llItems(l).Zeit2.Minute

                                    ' With the 720 to 750 pause: 11:00 to 13:00 (660 to 780) loses
                                    ' the full 30 minutes; 11:00 to 12:10 (660 to 730) loses 730 -
                                    ' 720 = 10; 12:05 to 12:20, inside the pause, becomes 0; 12:10
                                    ' to 13:00 (730 to 780) loses 750 - 730 = 20.
                                    If startMin < pause1StartMin And endMin > pause1EndMin Then
                                        llItems(l).OrderQuantity -= selectedProfile.OrderLLPause1LängeMin
                                    End If
                                    If startMin < pause1StartMin And endMin > pause1StartMin And endMin < pause1EndMin Then
                                        llItems(l).OrderQuantity -= (endMin - pause1StartMin)
                                    End If
                                    If startMin > pause1StartMin And endMin > pause1StartMin And endMin < pause1EndMin Then
                                        llItems(l).OrderQuantity = 0
                                    End If
                                    If startMin > pause1StartMin And startMin < pause1EndMin And endMin > pause1EndMin Then
                                        llItems(l).OrderQuantity -= (pause1EndMin - startMin)
                                    End If

                                End If
                                ' The second pause uses the same four cases and is deducted from
                                ' the quantity already reduced by the first pause.
                                If selectedProfile.OrderLLPause2Chk Then
                                    Dim pause2StartMin As Integer = selectedProfile.OrderLLPause2StartH * 60 + selectedProfile.OrderLLPause2StartMin
                                    Dim pause2EndMin As Integer = selectedProfile.OrderLLPause2StartH * 60 + selectedProfile.OrderLLPause2StartMin + selectedProfile.OrderLLPause2LängeMin

                                    Dim startMin As Integer = llItems(l).Zeit1.Hour * 60 + llItems(l).Zeit1.Minute
                                    Dim endMin As Integer = llItems(l).Zeit2.Hour * 60 + llItems(l).Zeit2.Minute

                                    If startMin < pause2StartMin And endMin > pause2EndMin Then
                                        llItems(l).OrderQuantity -= selectedProfile.OrderLLPause2LängeMin
                                    End If
                                    If startMin < pause2StartMin And endMin > pause2StartMin And endMin < pause2EndMin Then
                                        llItems(l).OrderQuantity -= (endMin - pause2StartMin)
                                    End If
                                    If startMin > pause2StartMin And endMin > pause2StartMin And endMin < pause2EndMin Then
                                        llItems(l).OrderQuantity = 0
                                    End If
                                    If startMin > pause2StartMin And startMin < pause2EndMin And endMin > pause2EndMin Then
                                        llItems(l).OrderQuantity -= (pause2EndMin - startMin)
                                    End If

                                End If

                                ' Clearing isSet keeps the closing stamp itself out of llItems,
                                ' since its time now lives in the entry it closed.
                                isSet = False
                                Exit For
                            End If
                        Next
                    End If
                Else
                    ' Items that are not labour services pass through unchanged.
                    isSet = True
                End If

                If isSet Then
                    llItems(llItems.Count - 1) = actItem
                    ReDim Preserve llItems(UBound(llItems) + 1)
                End If
            Next

            Dim colllItems As New Collection
            For l = 0 To llItems.Count - 2
                ' A labour entry with quantity 0 either never got its closing stamp or lay wholly
                ' within a pause. It is still kept, and the log says so.
                If llItems(l).OrderQuantity = 0 And llItems(l).PosTyp = IPlugin.PosTyp.Lohnleistungen Then
                    AddLog("Lohnleitung " & llItems(l).ItemNo & " konnte nicht berechnet werden und wird mit Menge 0 angelegt", "", LogIcons.Error)
                End If

                colllItems.Add(llItems(l))
            Next

            Dim tmpColllItems As New Collection
            Dim mergedItems As Collection
            ' Merging only happens when ItemsZusammenfassenUeber is Beliebig. With any other
            ' setting every item is appended unchanged, so the result equals colllItems.
            If selectedProfile.ItemsZusammenfassen Then
                For Each actLLItem As IPlugin.Item In colllItems
                    Dim merged As Boolean = False
                    mergedItems = New Collection

                    Try
                        If selectedProfile.ItemsZusammenfassenUeber = Profile.ZusammenfassenArtikel.Beliebig Then
                            For Each act As IPlugin.Item In tmpColllItems
                                ' A labour item is folded into an earlier kept entry that has the
                                ' same non-empty ItemNo and an end time. Quantities add up and
                                ' descriptions are joined line by line, so spans of 90 and 45
                                ' minutes become one entry of 135 with both spans listed.
                                If (actLLItem.PosTyp = IPlugin.PosTyp.Lohnleistungen AndAlso act.ItemNo = actLLItem.ItemNo) And Not String.IsNullOrEmpty(actLLItem.ItemNo) And act.issetZeit2 Then
                                    act.OrderQuantity += actLLItem.OrderQuantity
                                    act.Desc += vbCrLf & actLLItem.Desc
                                    act.issetZeit2 = True
                                    merged = True
                                End If
                                ' mergedItems rebuilds the list including the updated entries. It
                                ' replaces tmpColllItems only after a merge, so the merged item
                                ' itself is not appended.
                                mergedItems.Add(act)
                            Next
                        End If
                    Catch ex As Exception

                    End Try

                    If Not merged Then
                        tmpColllItems.Add(actLLItem)
                    Else
                        tmpColllItems = mergedItems
                    End If
                Next
                ord.Items = tmpColllItems
            Else
                ord.Items = colllItems
            End If


            ' With the ticket system, labour minutes are first charged against a prepaid budget of
            ' OrderchkLLTicketZeit minutes on article OrderchkLLTicketNr. Minutes beyond that
            ' budget are billed on the labour items in units of OrderchkLLEinheit minutes.
            ' timeSoFar counts minutes charged to the ticket, and calledSoFar counts minutes
            ' billed beyond it.
            If selectedProfile.OrderchkLLTicketsystem Then
                colllItems = New Collection
                tmpColllItems = New Collection
                mergedItems = New Collection

                Dim timeSoFar As Integer = 0
                Dim calledSoFar As Integer = 0

                ' When this order number, with the Kennung of the selected import type, already
                ' has a ticket position (PosTyp 9) in FK_AuftragPos, the stored rows are updated
                ' in place rather than being built from the items.
                If lc.CheckExistance("SELECT * FROM FK_AuftragPos WHERE ArtikelNr = '" & Replace(selectedProfile.OrderchkLLTicketNr, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'") Then
                    ' The totals are kept as "time ; billed" in szUserdefinedN of FK_Auftrag,
                    ' where N = OrderchkLLGesamtzeitAFF + 1, e.g. "570 ; 45". IsNumeric accepts
                    ' the spaces around each part.
                    Dim storedTimes As String = lc.GetValue("SELECT szUserdefined" & (selectedProfile.OrderchkLLGesamtzeitAFF + 1) & " FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "' AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "'")
                    If Not String.IsNullOrEmpty(storedTimes) AndAlso storedTimes.Contains(";") Then
                        If IsNumeric(Split(storedTimes, ";")(0)) Then timeSoFar += Split(storedTimes, ";")(0)
                        If IsNumeric(Split(storedTimes, ";")(1)) Then calledSoFar += Split(storedTimes, ";")(1)
                    End If

                    ' When the stored ticket time is already used up, the Else branch below bills
                    ' every labour minute.
                    If timeSoFar < selectedProfile.OrderchkLLTicketZeit Then
                        For Each actItem In ord.Items
                            If actItem.PosTyp = IPlugin.PosTyp.Lohnleistungen AndAlso selectedProfile.OrderchkLLTicketZeit > 0 Then
                                ' Example: a 600-minute ticket with 570 already used, and units of
                                ' 15. A 90-minute item overflows, so 30 minutes go to the ticket
                                ' row's text and the item keeps 60. calledSoFar grows by 60,
                                ' timeSoFar becomes 600, and the quantity becomes Ceiling(60 / 15)
                                ' = 4.
                                If actItem.OrderQuantity + timeSoFar > selectedProfile.OrderchkLLTicketZeit Then

                                    If timeSoFar < selectedProfile.OrderchkLLTicketZeit Then
                                        actItem.OrderQuantity -= (selectedProfile.OrderchkLLTicketZeit - timeSoFar)
                                        calledSoFar += actItem.OrderQuantity
                                        ' The ticket row's PosText gets the covered span appended,
                                        ' running from the item's start to its start plus the
                                        ' remaining ticket minutes.
                                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & actItem.Zeit1 & " bis " & DateAdd(DateInterval.Minute, selectedProfile.OrderchkLLTicketZeit - timeSoFar, actItem.Zeit1) & ", " & DateDiff(DateInterval.Minute, actItem.Zeit1, DateAdd(DateInterval.Minute, selectedProfile.OrderchkLLTicketZeit - timeSoFar, actItem.Zeit1)) & vbCrLf & "' WHERE ArtikelNr = '" & Replace(selectedProfile.OrderchkLLTicketNr, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'")

                                        ' The item's start moves past the ticket part, so its own
                                        ' span shows only the billed minutes.
                                        actItem.Zeit1 = DateAdd(DateInterval.Minute, selectedProfile.OrderchkLLTicketZeit - timeSoFar, actItem.Zeit1)
                                        actItem.Desc = (selectedProfile.OrderchkLLTicketZeit - timeSoFar) & " Minuten davon sind im Ticket abgerechnet" & vbCrLf & actItem.Desc

                                        timeSoFar += (selectedProfile.OrderchkLLTicketZeit - timeSoFar)

                                        actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                                    Else
                                        ' This branch is reached once an earlier item in this loop
                                        ' has filled the ticket, since timeSoFar then equals the
                                        ' ticket time.
                                        calledSoFar += actItem.OrderQuantity
                                        If selectedProfile.ItemsZusammenfassen Then

                                            If lc.CheckExistance("SELECT * FROM FK_AuftragPos WHERE ArtikelNr = '" & Replace(actItem.ItemNo, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'") Then

                                                ' When merging is on and the labour article is
                                                ' already a row of the stored order, that row gets
                                                ' the quantity for all minutes billed so far,
                                                ' Ceiling(calledSoFar / unit), instead of a new
                                                ' position being added.
                                                actItem.OrderQuantity = Math.Ceiling((calledSoFar) / selectedProfile.OrderchkLLEinheit)

                                                ' The current culture's decimal comma is replaced
                                                ' with "." so the quantity is a valid SQL number.
                                                ' Brutto adds VAT at Summen_ust_proz percent, and
                                                ' both sums are rounded to 2 places.
                                                lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_brutto = round((Summen_preis * '" & actItem.OrderQuantity.ToString().Replace(",", ".") & "') * (1+(Summen_ust_proz/100)),2), " &
                                                                   "Summen_netto = round(Summen_preis * '" & actItem.OrderQuantity.ToString().Replace(",", ".") & "',2), " &
                                                                   "Artikel_Menge = '" & actItem.OrderQuantity.ToString().Replace(",", ".") & "', " &
                                                                   "Artikel_Preisfaktor = '" & actItem.OrderQuantity.ToString().Replace(",", ".") & "', " &
                                                                   " PosText = ISNULL(PosText,'') + '" & vbCrLf & actItem.Zeit1 & " bis " & actItem.Zeit2 & "' WHERE ArtikelNr = '" & Replace(actItem.ItemNo, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'")

                                                ' VAT is recomputed from brutto minus netto, and the
                                                ' after-discount sums are set to the new totals, so
                                                ' they follow the changed quantity.
                                                lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_ust_gesamt = round(Summen_brutto - Summen_netto,2), " &
                                                                   "Summen_ust_nach_Aufrab = round(Summen_brutto - Summen_netto,2), " &
                                                                   "Summen_brutto_nach_Aufrab = Summen_brutto, " &
                                                                   "Summen_netto_nach_Aufrab = Summen_netto " &
                                                                   "WHERE ArtikelNr = '" & Replace(actItem.ItemNo, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'")

                                                ' Continue For skips adding the item, because its
                                                ' minutes are now in the updated row.
                                                Continue For
                                            Else
                                                actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                                            End If
                                        Else
                                            actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                                        End If
                                    End If

                                    ' An item whose minutes are fully covered by the ticket ends
                                    ' with quantity 0 and is dropped.
                                    If actItem.OrderQuantity > 0 Then
                                        colllItems.Add(actItem)
                                    End If

                                Else

                                    ' The item fits within the remaining ticket time, so all its
                                    ' minutes count against the ticket. With merging on, its span
                                    ' is only appended to the stored ticket row and the item is
                                    ' dropped; otherwise the item is kept with its minute count.
                                    timeSoFar += actItem.OrderQuantity
                                    If selectedProfile.ItemsZusammenfassen Then
                                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & actItem.Zeit1 & " bis " & actItem.Zeit2 & vbCrLf & "' WHERE ArtikelNr = '" & Replace(selectedProfile.OrderchkLLTicketNr, "'", "''") & "' AND PosTyp = 9 AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "'")
                                    Else
                                        colllItems.Add(actItem)
                                    End If

                                End If
                            Else
                                ' Non-labour items, and every item when the ticket time is 0, pass
                                ' through unchanged.
                                colllItems.Add(actItem)
                            End If
                        Next

                        ord.Items = colllItems
                    Else
                        ' The ticket is already used up, so every labour item is billed: its
                        ' minutes are added to calledSoFar and its quantity is converted to units,
                        ' e.g. 50 minutes at units of 15 become 4.
                        For Each actItem In ord.Items
                            If actItem.PosTyp = IPlugin.PosTyp.Lohnleistungen Then
                                calledSoFar += actItem.OrderQuantity
                                actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                            End If
                            colllItems.Add(actItem)
                        Next

                        ord.Items = colllItems

                    End If
                    ' Writes the new totals back in the same "time ; billed" form that was read
                    ' above.
                    lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined" & (selectedProfile.OrderchkLLGesamtzeitAFF + 1) & " = '" & CStr(timeSoFar) & " ; " & CStr(calledSoFar) & "' WHERE AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "' AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "'")
                Else
                    ' No stored ticket row: totals start at 0, and the ticket item and the billed
                    ' items are built in colllItems. The order of the items therefore decides
                    ' which minutes the ticket covers.
                    For Each actItem In ord.Items
                        If actItem.PosTyp = IPlugin.PosTyp.Lohnleistungen Then
                            If timeSoFar < selectedProfile.OrderchkLLTicketZeit Then
                                If actItem.OrderQuantity + timeSoFar > selectedProfile.OrderchkLLTicketZeit Then

                                    Dim ToAdd As Boolean = False
                                    ' getZeit is the part of this item that still fits in the
                                    ' ticket. With a 60-minute ticket, nothing used yet and a
                                    ' 90-minute item from 09:00, getZeit is 60 and the item keeps
                                    ' 30.
                                    Dim getZeit = Math.Min(selectedProfile.OrderchkLLTicketZeit - timeSoFar, actItem.OrderQuantity)
                                    actItem.OrderQuantity -= getZeit

                                    Dim tmpCollllItems As New Collection
                                    For Each actLLItem As IPlugin.Item In colllItems
                                        ' If a ticket item is already in the list, the covered
                                        ' span is added to its description, and the labour item is
                                        ' shifted to start after that span.
                                        If actLLItem.ItemNo = selectedProfile.OrderchkLLTicketNr Then
                                            actLLItem.Desc += actItem.Zeit1 & " bis " & DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1) & vbCrLf
                                            actItem.Desc = DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1) & " bis " & actItem.Zeit2 & ", " & DateDiff(DateInterval.Minute, DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1), actItem.Zeit2) & vbCrLf
                                            actItem.Zeit1 = DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1)

                                            calledSoFar += actItem.OrderQuantity
                                            timeSoFar += getZeit

                                            actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)

                                            ToAdd = True
                                        End If
                                        tmpCollllItems.Add(actLLItem)
                                    Next

                                    ' With no ticket item yet, one is created with quantity 1
                                    ' covering the span, e.g. 09:00 bis 10:00, 60. The labour item
                                    ' becomes 10:00 to 10:30 with quantity Ceiling(30 / 15) = 2 at
                                    ' units of 15.
                                    If Not ToAdd Then
                                        Dim newItem As New IPlugin.Item()
                                        newItem.ItemNo = selectedProfile.OrderchkLLTicketNr
                                        newItem.PosTyp = IPlugin.PosTyp.Lohnleistungen
                                        newItem.OrderQuantity = 1
                                        timeSoFar += getZeit
                                        calledSoFar += actItem.OrderQuantity
                                        newItem.Desc += actItem.Zeit1 & " bis " & DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1) & ", " & DateDiff(DateInterval.Minute, actItem.Zeit1, DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1))
                                        newItem.Zeit1 = actItem.Zeit1
                                        newItem.issetZeit1 = True
                                        newItem.Zeit2 = DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1)
                                        newItem.issetZeit2 = True

                                        actItem.Desc = DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1) & " bis " & actItem.Zeit2 & ", " & DateDiff(DateInterval.Minute, DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1), actItem.Zeit2)
                                        actItem.Zeit1 = DateAdd(DateInterval.Minute, getZeit, actItem.Zeit1)
                                        actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                                        tmpCollllItems.Add(newItem)

                                    End If

                                    ' The labour item stays in the list only if billable minutes
                                    ' remain.
                                    If actItem.OrderQuantity > 0 Then tmpCollllItems.Add(actItem)

                                    colllItems = tmpCollllItems
                                Else

                                    ' The whole item fits in the remaining ticket time: its
                                    ' minutes are added to timeSoFar, and its description joins
                                    ' the ticket item, whose quantity stays 1.
                                    Dim ToAdd As Boolean = False
                                    Dim tmpCollllItems As New Collection
                                    For Each actLLItem As IPlugin.Item In colllItems
                                        If actLLItem.PosTyp = IPlugin.PosTyp.Lohnleistungen And actLLItem.ItemNo = selectedProfile.OrderchkLLTicketNr Then
                                            ToAdd = True
                                            timeSoFar += actItem.OrderQuantity
                                            actLLItem.Desc += vbCrLf & actItem.Desc
                                            actLLItem.OrderQuantity = 1
                                        End If
                                        tmpCollllItems.Add(actLLItem)
                                    Next
                                    colllItems = tmpCollllItems

                                    ' When no ticket item exists yet, the first item that fits is
                                    ' itself turned into the ticket item by taking the ticket
                                    ' article number.
                                    If Not ToAdd Then
                                        actItem.ItemNo = selectedProfile.OrderchkLLTicketNr
                                        timeSoFar += actItem.OrderQuantity
                                        actItem.Desc += vbCrLf
                                        actItem.OrderQuantity = 1
                                        colllItems.Add(actItem)
                                    End If
                                End If
                            Else
                                ' The ticket is used up. With merging on, each kept labour item
                                ' other than the ticket item gets this item's description and a
                                ' quantity of Ceiling(calledSoFar / unit), which covers all
                                ' minutes billed so far.
                                Dim ToAdd As Boolean = False
                                Dim tmpCollllItems As New Collection
                                For Each actLLItem As IPlugin.Item In colllItems
                                    If actLLItem.PosTyp = IPlugin.PosTyp.Lohnleistungen And actLLItem.ItemNo <> selectedProfile.OrderchkLLTicketNr AndAlso selectedProfile.ItemsZusammenfassen Then
                                        calledSoFar += actItem.OrderQuantity
                                        ToAdd = True
                                        actLLItem.Desc += vbCrLf & actItem.Desc
                                        actLLItem.OrderQuantity = Math.Ceiling(calledSoFar / selectedProfile.OrderchkLLEinheit)
                                    End If
                                    tmpCollllItems.Add(actLLItem)
                                Next

                                colllItems = tmpCollllItems
                                ' Without a merge target the item is added on its own. With
                                ' merging on, its quantity still reflects all minutes billed so
                                ' far; otherwise it reflects only its own minutes.
                                If Not ToAdd Then
                                    calledSoFar += actItem.OrderQuantity
                                    If selectedProfile.ItemsZusammenfassen Then
                                        actItem.OrderQuantity = Math.Ceiling(calledSoFar / selectedProfile.OrderchkLLEinheit)
                                    Else
                                        actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit)
                                    End If
                                    colllItems.Add(actItem)
                                End If
                            End If
                        Else
                            colllItems.Add(actItem)
                        End If
                    Next

                    ord.Items = colllItems


                    ' Any totals already stored for this order number are added before the result
                    ' goes into the OrderInfo field matching szUserdefinedN, so the sums travel
                    ' with the imported order.
                    Dim storedTimes As String = lc.GetValue("SELECT szUserdefined" & (selectedProfile.OrderchkLLGesamtzeitAFF + 1) & " FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(ord.OrderNumber, "'", "''") & "' AND AuftragsKennung = '" & cmbImportType.SelectedItem("Kennung") & "'")
                    If Not String.IsNullOrEmpty(storedTimes) AndAlso storedTimes.Contains(";") Then
                        If IsNumeric(Split(storedTimes, ";")(0)) Then timeSoFar += Split(storedTimes, ";")(0)
                        If IsNumeric(Split(storedTimes, ";")(1)) Then calledSoFar += Split(storedTimes, ";")(1)
                    End If

                    ' Only N from 1 to 6 has a target field; any other value leaves the order's
                    ' info fields unchanged.
                    Select Case selectedProfile.OrderchkLLGesamtzeitAFF + 1
                        Case 1
                            ord.OrderInfo = timeSoFar & " ; " & calledSoFar
                        Case 2
                            ord.OrderInfo2 = timeSoFar & " ; " & calledSoFar
                        Case 3
                            ord.OrderInfo3 = timeSoFar & " ; " & calledSoFar
                        Case 4
                            ord.OrderInfo4 = timeSoFar & " ; " & calledSoFar
                        Case 5
                            ord.OrderInfo5 = timeSoFar & " ; " & calledSoFar
                        Case 6
                            ord.OrderInfo6 = timeSoFar & " ; " & calledSoFar
                    End Select
                End If

            Else
                ' Without the ticket system, OrderLLAufrundenChk rounds labour minutes up to a
                ' whole multiple of the unit, and the quantity stays in minutes: 37 minutes at 15
                ' gives Ceiling(2.47) * 15 = 45. The ticket paths store unit counts instead.
                Dim roundedItems As New Collection
                For Each actItem In ord.Items
                    If selectedProfile.OrderLLAufrundenChk And actItem.PosTyp = IPlugin.PosTyp.Lohnleistungen Then
                        actItem.OrderQuantity = Math.Ceiling(actItem.OrderQuantity / selectedProfile.OrderchkLLEinheit) * selectedProfile.OrderchkLLEinheit
                    End If
                    roundedItems.Add(actItem)
                Next
                ord.Items = roundedItems
            End If

            ret.Add(ord)
        Next

        Return ret
    End Function

End Class
