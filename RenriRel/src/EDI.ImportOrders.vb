' Parses an EDIFACT order file read from the stream into one segment collection per message, then
' turns each collection into an order that is added to, or merged into, the caller's collection.
' ImportOrders splits the text into segments at apostrophes and groups the segments up to each UNT
' into one collection. It also keeps the raw text of each message as a note. Each group goes to
' GetOrderD96A, GetOrderD96B or GetOrderD01B, chosen by the version and release from the UNH
' header. SplitSegments breaks a segment into elements and components while keeping EDIFACT
' escapes intact. Failures while reading, formatting or converting are reported through the
' Message event, set Main.er and make the method return Nothing.
Imports System.IO
Imports System.Web

Partial Public Class EDI

    ''' <summary>
    ''' Importiert Aufträge von einem EDI Datenfile
    ''' </summary>
    Public Function ImportOrders(col As Collection) As Collection
        ' notices gets an entry at exactly the points where orders gets one, so both lists stay
        ' aligned entry for entry.
        Dim notices As New List(Of String)
        Dim notice As String
        Dim data As String()
        Try
            ' Line breaks are dropped and an escaped apostrophe ("?'") becomes a space, so it
            ' cannot end a segment. Outer apostrophes are trimmed so the final terminator yields
            ' no empty segment. Because of this step, "?'" cannot occur afterwards, which
            ' SplitSegments relies on. Example: "UNH+1+ORDERS:D:96A:UN'BGM+220+4711'" gives two
            ' segments.
            data = stream.ReadToEnd().Replace(vbNewLine, "").Replace(vbLf, "").Replace("?'", " ").Trim("'").Split("'")
        Catch ex As Exception
            RaiseEvent Message("Vorbereitung der Daten fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
            Main.er = True
            Return Nothing
        End Try
        '' Aufteilen in Aufträge
        Dim messageSegments As New Collection
        Dim orders As New Collection
        Dim sender As String = ""
        Dim idf As String = ""
        Dim ver As String = ""
        Dim rel As String = ""
        Dim msgref As String = ""
        Try
            For Each seg In data
                ' The tag is the first token of a split on both ":" and "+". Every index below
                ' counts tokens of that combined split.
                Select Case seg.Split(":"c, "+"c)(0)
                    Case "UNB"
                        ' "UNB+UNOA:2+SND+RCV+date+time+ref" gives 8 tokens, with the sender at 3
                        ' and the reference at 7. "UNB+UNOC:3+SND:14+RCV:14+date:time+ref" gives
                        ' 10 tokens, which moves the receiver to 5, the date to 7 and the
                        ' reference to 9. A 9-token header fails at index 9, and that failure is
                        ' caught below.
                        If seg.Split(":"c, "+"c).Length <= 8 Then
                            RaiseEvent Message("Code: " & seg.Split(":"c, "+"c)(1), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Version: " & seg.Split(":"c, "+"c)(2), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Sender: " & seg.Split(":"c, "+"c)(3), "", frmTransferImport.LogIcons.Info)
                            sender = seg.Split(":"c, "+"c)(3)
                            RaiseEvent Message("Receiver: " & seg.Split(":"c, "+"c)(4), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Date: " & seg.Split(":"c, "+"c)(5), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Time: " & seg.Split(":"c, "+"c)(6), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Messagenumber: " & If(seg.Split(":"c, "+"c).Length > 7, seg.Split(":"c, "+"c)(7), ""), "", frmTransferImport.LogIcons.Info)
                        Else
                            RaiseEvent Message("Code: " & seg.Split(":"c, "+"c)(1), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Version: " & seg.Split(":"c, "+"c)(2), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Sender: " & seg.Split(":"c, "+"c)(3), "", frmTransferImport.LogIcons.Info)
                            sender = seg.Split(":"c, "+"c)(3)
                            RaiseEvent Message("Receiver: " & seg.Split(":"c, "+"c)(5), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Date: " & seg.Split(":"c, "+"c)(7), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Time: " & seg.Split(":"c, "+"c)(8), "", frmTransferImport.LogIcons.Info)
                            RaiseEvent Message("Messagenumber: " & seg.Split(":"c, "+"c)(9), "", frmTransferImport.LogIcons.Info)
                            ' Only this layout sets idf, so with the shorter layout the logged
                            ' identifier stays empty.
                            idf = seg.Split(":"c, "+"c)(2)
                        End If
                        ' The interchange header goes into the current messageSegments collection, which
                        ' becomes part of the first message's order.
                        messageSegments.Add(SplitSegments(seg.Split("+")))
                    Case "UNH"
                        ' Example: "UNH+1+ORDERS:D:96A:UN" splits into UNH, 1, ORDERS, D, 96A, UN,
                        ' so ver is "D", rel is "96A" and "1" is appended to msgref. Only the last
                        ' UNH's version and release survive, and they apply to every message in
                        ' the file.
                        rel = seg.Split(":"c, "+"c)(4)
                        ver = seg.Split(":"c, "+"c)(3)
                        ' References from several messages are joined, e.g. "1, 2".
                        msgref &= IIf(String.IsNullOrEmpty(msgref), "", ", ") & seg.Split(":"c, "+"c)(1)
                    Case "UNZ"
                        ' This flushes only when no UNT has closed a message yet, so a file
                        ' without UNT still yields one order. Once orders exist, segments left
                        ' between the last UNT and UNZ are discarded.
                        If orders.Count = 0 Then
                            If messageSegments.Count > 0 Then
                                orders.Add(messageSegments)
                                notices.Add(notice)
                                messageSegments = New Collection
                                notice = String.Empty
                            End If
                        End If
                    Case "UNA"
                    Case "UNT"
                        ' UNT closes a message: its segments and text become one entry each, and
                        ' both buffers restart. The UNH and UNT segments themselves are never
                        ' stored.
                        If messageSegments.Count > 0 Then
                            orders.Add(messageSegments)
                            notices.Add(notice)
                            messageSegments = New Collection
                            notice = String.Empty
                        End If
                    Case Else
                        ' An escaped "+" ("?+") is parked as a line feed, none being left after
                        ' reading, and an escaped "?" ("??") as a backspace, so the split on "+"
                        ' keeps both. SplitSegments puts "+" and "??" back.
                        messageSegments.Add(SplitSegments(seg.Replace("??", vbBack).Replace("?+", vbLf).Split("+")))
                        notice &= seg & vbNewLine
                End Select
            Next

            RaiseEvent Message("Identifier :" & idf, "", frmTransferImport.LogIcons.Info)
            RaiseEvent Message("Version :" & ver, "", frmTransferImport.LogIcons.Info)
            RaiseEvent Message("Releasenumber :" & rel, "", frmTransferImport.LogIcons.Info)
            RaiseEvent Message("MessageRefnumber :" & msgref, "", frmTransferImport.LogIcons.Info)

            ' An empty version or release means no UNH was read, so the file is rejected before
            ' any order is built.
            If String.IsNullOrEmpty(ver) Or String.IsNullOrEmpty(rel) Then
                RaiseEvent Message("Die Datei entspricht nicht dem D96A Standard", "", frmTransferImport.LogIcons.Error)
                Main.er = True
                Return Nothing
            End If

        Catch ex As Exception
            RaiseEvent Message("Formatierung der Daten fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
            Main.er = True
            Return Nothing
        End Try

        ' The caller may pass Nothing or an existing collection. Orders already in it can absorb
        ' the new ones during merging below.
        If col Is Nothing Then col = New Collection

        Dim order As Object = Nothing
        ' In this case the message is only logged; the loop runs zero times and col is returned
        ' unchanged.
        If orders.Count = 0 Then
            RaiseEvent Message("Lesen der Daten fehlgeschlagen, Kennungen fehlen", "", frmTransferImport.LogIcons.Error)
        End If
        For i As Integer = 1 To orders.Count
            order = Nothing
            ' ver & rel picks the converter, e.g. "D" & "96A" = "D96A". Only this branch catches
            ' converter exceptions here, and only the other two converters receive the UNB sender.
            If (ver & rel).Equals("D96A") Then
                Try
                    order = GetOrderD96A(orders(i))
                Catch ex As Exception
                    RaiseEvent Message("Import der Daten fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
                End Try
            End If
            If (ver & rel).Equals("D96B") Then
                order = GetOrderD96B(orders(i), sender)
            End If
            If (ver & rel).Equals("D01B") Then
                order = GetOrderD01B(orders(i), sender)
            End If

            ' A failed conversion or an unrecognised version aborts the whole import with Nothing,
            ' even though col may already hold orders added in earlier iterations.
            If order Is Nothing Then
                Main.er = True
                Return Nothing
            End If

            ' These profile switches override the order type and editor that the converter set.
            If Main.selectedProfile.OrderEDIAuftragsartAuswahl Then
                order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
            End If

            If Main.selectedProfile.OrderBearbeiterChk Then
                order.Bearbeiter = Main.selectedProfile.OrderBearbeiter
            End If

            ' Every order gets a note labelled EDIFACT that holds its message's raw segments, one
            ' per line.
            Dim notiz As New IPlugin.Notiz
            notiz.Bezeichnung = "EDIFACT"
            ' orders is a 1-based Collection and notices is a zero-based List, hence i - 1.
            notiz.Text = notices.Item(i - 1)

            If order.Notizen Is Nothing Then order.Notizen = New List(Of IPlugin.Notiz)

            order.Notizen.Add(notiz)

            '' Kopfdaten
            If Not order Is Nothing Then

                '' Absender -> Auftragsinfo
                If Main.selectedProfile.OrderAbsenderEDIChk Then
                    ' Values outside 1 to 6 leave every OrderInfo field unchanged.
                    Select Case Main.selectedProfile.OrderAbsenderEDIFF
                        Case 1
                            order.OrderInfo = sender
                        Case 2
                            order.OrderInfo2 = sender
                        Case 3
                            order.OrderInfo3 = sender
                        Case 4
                            order.OrderInfo4 = sender
                        Case 5
                            order.OrderInfo5 = sender
                        Case 6
                            order.OrderInfo6 = sender
                    End Select
                End If

                Dim willAdd As Boolean = True
                If Main.selectedProfile.OrdersZusammenfassen Then
                    ' An exception while merging drops this order and logs an error.
                    Try
                        ' Only the Auftragsnummer key has a Case; with any other value the order
                        ' is neither merged nor added.
                        Select Case Main.selectedProfile.OrdersZusammenfassenUeber
                            Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                ' An order without an ID skips the search and is added as a new
                                ' order.
                                If Not order.ID Is Nothing Then
                                    For j As Integer = 1 To col.Count
                                        ' The first earlier order with an equal ID absorbs this
                                        ' one, and the search stops there.
                                        If col(j).ID = order.ID Then
                                            RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & order.ID, "", frmTransferImport.LogIcons.Info)
                                            '' Auftragsposition hinzufügen
                                            For Each itm As IPlugin.Item In order.Items
                                                col(j).Items.Add(itm)
                                            Next

                                            If Main.selectedProfile.OrderNLChk Then
                                                ' The existing order keeps only its first perk, with
                                                ' this order's first perk amount added; e.g. 5 + 3
                                                ' leaves a single perk of 8. Any further perks of
                                                ' the existing order are dropped.
                                                Dim perk As IPlugin.Perk = col(j).Perks(1)
                                                perk.Amount += order.Perks(1).Amount
                                                col(j).Perks.Clear()
                                                col(j).Perks.Add(perk)
                                            End If

                                            RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & order.ID, "", frmTransferImport.LogIcons.Success)
                                            willAdd = False
                                            Exit For
                                        End If
                                    Next
                                End If
                                If willAdd Then col.Add(order)
                        End Select
                    Catch ex As Exception
                        RaiseEvent Message("Zusammenfassen des Auftrags fehlgeschlagen: " & ex.Message, "", frmTransferImport.LogIcons.Error)
                    End Try
                Else
                    col.Add(order)
                End If
            Else
                RaiseEvent Message("Lesen eines Segments fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
            End If

        Next

        Return col
    End Function

    ''' <summary>
    ''' Trennt Segmente bei "+" und ":"
    ''' </summary>
    Private Function SplitSegments(ByVal segs As String()) As Collection
        ' Each "+"-separated element becomes a string array of its ":" components, stored in
        ' order, so element n is elements(n + 1) in this 1-based Collection.
        Dim elements As New Collection
        For Each seg In segs
            ' An escaped colon "?:" is first turned into "?'", so the split on ":" passes over it.
            ' Example: "123?:4:9" becomes "123?'4:9" and splits into "123?'4" and "9".
            Dim feld = Split(Replace(seg, "?:", "?'"), ":")
            For i = 0 To feld.Count - 1
                ' This restores the parked characters: "?'" to ":", line feed to "+" and backspace
                ' to "??". So "123?'4" becomes "123:4", while an escaped "?" stays doubled.
                feld(i) = Replace(Replace(Replace(feld(i), "?'", ":"), vbLf, "+"), vbBack, "??")
            Next
            elements.Add(feld)
        Next
        Return elements
    End Function

End Class
