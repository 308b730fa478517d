' Turns a parsed EDIFACT D96A order message into an IPlugin.Order with items, dates, parties,
' customer number and free-text fields. The message arrives as a collection of segments, and the
' first component of each segment is its tag. Segments are handled in file order. Header segments
' write to the order, while item segments write to one pending item. That item is appended to
' Order.Items at the next LIN, at an ALC, at the UNS separator or at the end of the message. Many
' steps depend on Main.selectedProfile and on database lookups through Main.lc, which map GLNs to
' customer, address and supplier numbers. Failures raise Message events and set the shared Main.er
' flag, which makes the method return Nothing.
Partial Public Class EDI

    ''' <summary>
    ''' Returns the finished IPlugin.Order typed as Object, or Nothing as soon as Main.er is True
    ''' after any segment. A partly built order is then discarded. Callers must check for Nothing
    ''' before casting the result.
    ''' </summary>
    Private Function GetOrderD96A(ByVal seg As Collection) As Object

        ' Marks the segment position relative to UNS. While True, MOA amounts go to the pending
        ' item; afterwards they go to the order. It also decides whether the pending item still
        ' needs to be appended after the loop.
        Dim beforeUNS As Boolean = True
        ' Set only by a BGM segment with code YC2. It must therefore precede the NAD UD segment
        ' that it unlocks.
        Dim KZIstKopie As Boolean = False
        ' The item currently being assembled. LIN starts it, and IMD, PIA, PRI, QTY, TAX, ALC,
        ' DTM, FTX and MOA fill it until a flush point appends it to Order.Items.
        Dim FillingItem As IPlugin.Item
        Dim Order As New IPlugin.Order
        ' Default order type. It stays unless BGM supplies code 393 or 351, or the
        ' negative-quantity handling at the end turns the order into a supplier credit.
        Order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        ' Starts as an empty string because the NAD branch for special code 1006 calls Contains,
        ' IndexOf and Insert on it.
        Order.OrderInfo6 = ""

        Order.Items = New Collection

        ' Doubles single quotes so values can sit inside SQL string literals. For example, O'Neil
        ' becomes O''Neil. Every GLN and number put into a query below goes through this helper.
        Dim SqlText As Func(Of String, String) = Function(value As String) Replace(value, "'", "''")

        ' Each part is one segment as a nested Collection. part(n) is a data element, and
        ' GetC/GetCList read its components.
        For Each part As Collection In seg

            If part.Count > 0 Then
                ' Dispatches on the segment tag. Tags without a Case fall through to Case Else and
                ' stop the import.
                Select Case GetC(part, 1)

                    ' ALC flushes the pending item only when its quantity is positive. LIN and UNS
                    ' also flush negative quantities.
                    Case "ALC"
                        'Rabatte eingehend
                        If FillingItem.OrderQuantity > 0 Then

                            'in collection anhängen
                            Dim FoundSameItem As Boolean = False
                            Dim NewItemCollection As New Collection
                            ' Merging is optional. When ItemsZusammenfassen is off,
                            ' NewItemCollection stays empty and FoundSameItem stays False, so the
                            ' pending item is always appended. When it is on, every existing item
                            ' with the same non-empty ItemNo receives the pending quantity. For
                            ' example, an item A with 5 and a pending A with 3 become one A with
                            ' 8, and the pending item is not appended.
                            If Main.selectedProfile.ItemsZusammenfassen = True Then
                                For Each tmpItem As IPlugin.Item In Order.Items
                                    If tmpItem.ItemNo = FillingItem.ItemNo And Not String.IsNullOrEmpty(FillingItem.ItemNo) Then
                                        tmpItem.OrderQuantity += FillingItem.OrderQuantity
                                        FoundSameItem = True
                                    End If
                                    NewItemCollection.Add(tmpItem)
                                Next
                            End If

                            ' The price flag is set on the pending item only. When the item was
                            ' merged into an existing one, the flag never reaches the order.
                            If Main.selectedProfile.EDIEinzelpreisAusLexware = True Then
                                FillingItem.EinzelpreisAusLexware = True
                            Else
                                FillingItem.EinzelpreisAusLexware = False
                            End If
                            If FoundSameItem = False Then
                                Order.Items.Add(FillingItem)
                            Else
                                ' The rebuilt collection holds every item as seen in the loop,
                                ' including the raised quantities. It replaces Order.Items only
                                ' when a match was found.
                                Order.Items = NewItemCollection
                            End If

                        End If
                        ' ALC is applied after the flush, to the same FillingItem. The item is not
                        ' reset here, so it keeps its quantity.
                        FillingItem = ALC(part, FillingItem)

                    Case "BGM"
                        ' With special code 1022, the BGM document number also becomes the project
                        ' number.
                        If Main.selectedProfile.SpecialCode.Contains("1022") Then
                            Order.OrderProjektNr = BGM(part)
                        End If
                        ' The document number from BGM becomes the order ID. An RFF ACD segment
                        ' can later replace it.
                        Order.ID = BGM(part)
                        ' Only 393, 351 and YC2 change anything here. 126, YC1 and any other code
                        ' leave the order type at its default.
                        If GetC(part, 2) = "126" Then
                            'ok
                        End If
                        If GetC(part, 2) = "393" Then
                            Order.Ordertype = IPlugin.Ordertype.Rechnungskorrektur
                        End If
                        If GetC(part, 2) = "351" Then
                            Order.Ordertype = IPlugin.Ordertype.Lieferschein
                        End If
                        ' Records that the message is marked YC2. The NAD UD branch reads this
                        ' flag.
                        If GetC(part, 2) = "YC2" Then
                            KZIstKopie = True
                        End If
                        If GetC(part, 2) = "YC1" Then
                        End If

                    Case "CNT"

                    Case "CTA"
                        ' Contact lines are collected only when the profile enables OrderKontakt.
                        ' The first entry starts OrderInfoVor, and later ones are added after a
                        ' line break.
                        If Main.selectedProfile.OrderKontakt Then
                            If String.IsNullOrEmpty(Order.OrderInfoVor) Then

                                ' Uses the name from element 3 and falls back to element 2 when
                                ' element 3 is empty.
                                If String.IsNullOrEmpty(GetCList(part(3), 0, 2)) Then
                                    Order.OrderInfoVor = "Kontakt: " & GetCList(part(2), 0, 2)
                                Else
                                    Order.OrderInfoVor = "Kontakt: " & GetCList(part(3), 0, 2)
                                End If
                            Else
                                If String.IsNullOrEmpty(GetCList(part(3), 0, 2)) Then
                                    Order.OrderInfoVor += vbNewLine & "Kontakt: " & GetCList(part(2), 0, 2)
                                Else
                                    Order.OrderInfoVor += vbNewLine & "Kontakt: " & GetCList(part(3), 0, 2)
                                End If
                            End If
                        End If

                    Case "COM"
                        ' Same collecting pattern as CTA, under the label Kommunikation.
                        If Main.selectedProfile.OrderKontakt Then

                            If String.IsNullOrEmpty(Order.OrderInfoVor) Then
                                ' The emptiness test reads component 1 of element 2, but the text
                                ' taken is component 0 of either element 3 or element 2.
                                If String.IsNullOrEmpty(GetCList(part(2), 1, 2)) Then
                                    Order.OrderInfoVor = "Kommunikation: " & GetCList(part(3), 0, 2)
                                Else
                                    Order.OrderInfoVor = "Kommunikation: " & GetCList(part(2), 0, 2)
                                End If
                            Else
                                If String.IsNullOrEmpty(GetCList(part(2), 1, 2)) Then
                                    Order.OrderInfoVor += vbNewLine & "Kommunikation: " & GetCList(part(3), 0, 2)
                                Else
                                    Order.OrderInfoVor += vbNewLine & "Kommunikation: " & GetCList(part(2), 0, 2)
                                End If
                            End If
                        End If

                    Case "CPS"

                    Case "CUX"
                        ' Main.er is checked after every segment, so a False result from CUX stops
                        ' the import. A True result sets the flag to False.
                        Main.er = Not (CUX(part))

                    Case "DTM"
                        ' A positive pending quantity means the DTM belongs to an item; otherwise
                        ' it is read as a header date. A pending item with zero or negative
                        ' quantity therefore sends its DTM to the header branch.
                        If FillingItem.OrderQuantity > 0 Then
                            If Order.Items.Count = 0 Then
                                Order.OrderDeliveryDate = DTM(part, "2", Order.OrderDeliveryDate)
                            End If
                            ' The item date is read with qualifier 2, and the current order
                            ' delivery date is passed as the third argument.
                            FillingItem.itemDeliverydate = DTM(part, "2", Order.OrderDeliveryDate)
                            If Order.Items.Count = 0 Then
                                Order.OrderDeliveryDate = DTM(part, "2", Order.OrderDeliveryDate)
                            Else
                                ' Once items exist, the order delivery date follows the earliest
                                ' item date. For example, an order date of 10.05 and an item date
                                ' of 03.05 give 03.05.
                                Order.OrderDeliveryDate = IIf(Order.OrderDeliveryDate < FillingItem.itemDeliverydate, Order.OrderDeliveryDate, FillingItem.itemDeliverydate)
                            End If
                        Else
                            ' Qualifier 4 is read first and 137 second, each with the current
                            ' order date passed in, so the later call is applied on top of the
                            ' earlier one.
                            Order.OrderDate = DTM(part, "4", Order.OrderDate)
                            Order.OrderDate = DTM(part, "137", Order.OrderDate)

                            Order.OrderDeliveryDate = DTM(part, "2", Order.OrderDeliveryDate)
                            ' Each of qualifiers 17, 35, 63 and 64 is compared with the current
                            ' delivery date, and the later value is kept. For example, 01.06 from
                            ' qualifier 2 and 15.06 from qualifier 63 give 15.06. IIf evaluates
                            ' both branches, so DTM runs twice for each qualifier.
                            Order.OrderDeliveryDate = IIf(Order.OrderDeliveryDate > DTM(part, "17", Order.OrderDeliveryDate), Order.OrderDeliveryDate, DTM(part, "17", Order.OrderDeliveryDate))
                            Order.OrderDeliveryDate = IIf(Order.OrderDeliveryDate > DTM(part, "35", Order.OrderDeliveryDate), Order.OrderDeliveryDate, DTM(part, "35", Order.OrderDeliveryDate))
                            Order.OrderDeliveryDate = IIf(Order.OrderDeliveryDate > DTM(part, "63", Order.OrderDeliveryDate), Order.OrderDeliveryDate, DTM(part, "63", Order.OrderDeliveryDate))
                            Order.OrderDeliveryDate = IIf(Order.OrderDeliveryDate > DTM(part, "64", Order.OrderDeliveryDate), Order.OrderDeliveryDate, DTM(part, "64", Order.OrderDeliveryDate))

                            ' The date is compared with the string literal through Visual Basic
                            ' conversion. This step runs for every header DTM segment, so the last
                            ' qualifying segment decides the text in the chosen OrderInfo field.
                            If Main.selectedProfile.DeliveryDateChk And Order.OrderDeliveryDate > "2000-01-01" Then
                                Select Case Main.selectedProfile.DeliveryDateFreifeld
                                    Case 1
                                        ' A six-character value with qualifier 2 and format code
                                        ' 616 is split into year and week. For example, 202423
                                        ' becomes "KW 23 2024". Any other value prints the
                                        ' delivery date as dd.MM.yyyy. Cases 2 to 6 repeat this
                                        ' for OrderInfo2 to OrderInfo6.
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 2
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo2 = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo2 = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 3
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo3 = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo3 = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 4
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo4 = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo4 = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 5
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo5 = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo5 = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 6
                                        If GetC(part, 2) = "2" And GetC(part, 2, 2) = "616" And GetC(part, 2, 1).Length = 6 Then
                                            Order.OrderInfo6 = "KW " & GetC(part, 2, 1).Substring(4, 2) & " " & GetC(part, 2, 1).Substring(0, 4)
                                        Else
                                            Order.OrderInfo6 = Order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If

                                End Select
                            End If
                        End If

                    Case "FTX"
                        ' FTX returns either the order or the item, depending on the text. The
                        ' call is repeated for each type test and again for the assignment. The
                        ' second test already sees the order updated by the first assignment.
                        If TypeOf FTX(part, FillingItem, Order) Is IPlugin.Order Then
                            Order = FTX(part, FillingItem, Order)
                        End If
                        If TypeOf FTX(part, FillingItem, Order) Is IPlugin.Item Then
                            FillingItem = FTX(part, FillingItem, Order)
                        End If

                    Case "IMD"
                        FillingItem = IMD(part, FillingItem)

                    Case "LIN"
                        ' Any non-zero quantity, negative included, flushes the previous item
                        ' before the new line starts. The merge and price-flag steps are the same
                        ' as in the ALC branch.
                        If FillingItem.OrderQuantity <> 0 Then

                            'in collection anhängen
                            Dim FoundSameItem As Boolean = False
                            Dim NewItemCollection As New Collection
                            If Main.selectedProfile.ItemsZusammenfassen = True Then
                                For Each tmpItem As IPlugin.Item In Order.Items
                                    If tmpItem.ItemNo = FillingItem.ItemNo And Not String.IsNullOrEmpty(FillingItem.ItemNo) Then
                                        tmpItem.OrderQuantity += FillingItem.OrderQuantity
                                        FoundSameItem = True
                                    End If
                                    NewItemCollection.Add(tmpItem)
                                Next
                            End If

                            If Main.selectedProfile.EDIEinzelpreisAusLexware = True Then
                                FillingItem.EinzelpreisAusLexware = True
                            Else
                                FillingItem.EinzelpreisAusLexware = False
                            End If
                            If FoundSameItem = False Then
                                Order.Items.Add(FillingItem)
                            Else
                                Order.Items = NewItemCollection
                            End If
                        End If

                        ' Starts a fresh pending item from this LIN segment. Later item segments
                        ' write to it.
                        FillingItem = LIN(part, "")


                    Case "MOA"
                        ' MOA segments before UNS carry line amounts, and those after UNS carry
                        ' order totals.
                        If beforeUNS = True Then
                            FillingItem = MOA(part, FillingItem)
                        Else
                            Order = MOA(part, Order)
                        End If

                    Case "NAD"

                        ' With special code 1006, parties are collected in OrderInfo6 as
                        ' "letter:id;" entries, where the letter is the first character of the
                        ' party qualifier.
                        If Main.selectedProfile.SpecialCode.Contains("1006") Then
                            If Not String.IsNullOrEmpty(GetC(part, 3)) AndAlso Order.OrderInfo6.Contains(GetC(part, 3)) Then
                                ' An id that is already listed gets the new letter inserted just
                                ' before its colon. For example, "B:123;" plus DP with 123 gives
                                ' "BD:123;". An empty id takes the else path and appends "X:;".
                                Order.OrderInfo6 = Order.OrderInfo6.Insert(Order.OrderInfo6.IndexOf(GetC(part, 3)) - 1, GetC(part, 2).First)
                            Else
                                Order.OrderInfo6 += GetC(part, 2).First & ":" & GetC(part, 3) & ";"
                            End If
                        Else
                            ' GLN checks for UC, SN and DP look in FK_Kunde (delivery or address
                            ' supplement) and FK_Anschrift. A miss sets Main.er, but the rest of
                            ' this NAD branch still runs before the loop returns Nothing.
                            If GetC(part, 2) = "UC" And Main.selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                'GLN des Departments
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(GetC(part, 3)) & "' OR Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                    Order = GetOrderGLN(Order, "UC", part)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(part, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If

                            'Postlieferanten ermitteln
                            If GetC(part, 2) = "SU" AndAlso Main.selectedProfile.SpecialCode.Contains("1050") Then
                                'GLN der Postnummer
                                If Main.lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                    ' The supplier number is stored on the shared profile object,
                                    ' not on the order. The negative-credit handling at the end
                                    ' copies it into CustomerID. This method does not reset it.
                                    Main.selectedProfile.SpecialCodeInfoString = Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'")
                                Else
                                    RaiseEvent Message("Lieferantennummer zu GLN " & GetC(part, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If

                            ' Same lookup as for UC, but GetOrderGLN receives the SN qualifier.
                            If GetC(part, 2) = "SN" And Main.selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(GetC(part, 3)) & "' OR Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                    Order = GetOrderGLN(Order, "SN", part)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(part, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If

                            'GLN in den Adresszusatz
                            If GetC(part, 2) = "DP" And Main.selectedProfile.OrderGLNWarenempfängerfreifeldChk Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(GetC(part, 3)) & "' OR Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                    'Lieferart übertragen
                                    If Main.selectedProfile.SpecialCode.Contains("1045") Then
                                        ' With special code 1045, the delivery method is taken
                                        ' from the first matching source in this order: customer
                                        ' delivery supplement, customer address supplement, then
                                        ' FK_Anschrift. The number found is then replaced by its
                                        ' text from FK_Lieferart. A later TDT or TOD segment
                                        ' overwrites it.
                                        If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT Liefer_Versand FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(GetC(part, 3)) & "'")
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & SqlText(Order.OrderLieferart) & "'")
                                        ElseIf Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT RA_LieferVersand FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'")
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & SqlText(Order.OrderLieferart) & "'")
                                        ElseIf Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'") Then
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT Liefer_Versand FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(GetC(part, 3)) & "'")
                                            Order.OrderLieferart = Main.lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & SqlText(Order.OrderLieferart) & "'")
                                        End If
                                    End If
                                    ' Runs after the delivery-method lookup. The GLN existence
                                    ' check above guards it.
                                    Order = GetOrderGLN(Order, "DP", part)
                                Else
                                    RaiseEvent Message("Warenempfänger zu GLN " & GetC(part, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If
                        End If

                        ' Only when BGM marked the message YC2. GLN and MiddleName are cleared
                        ' before NAD fills the UD address, so an earlier DP GLN no longer drives
                        ' the address lookup at the end unless a later DP sets it again.
                        If GetC(part, 2) = "UD" And KZIstKopie Then
                            Order.ShippingAddress.GLN = String.Empty
                            Order.ShippingAddress.MiddleName = String.Empty
                            Order.ShippingAddress = NAD(part, "UD", Order.ShippingAddress)
                        End If

                        ' A UC party is also printed into OrderInfoVor with the label
                        ' Warenempfänger.
                        If GetC(part, 2) = "UC" Then
                            Order.OrderInfoVor += GenerateAddressText(part, "Warenempfänger:")
                        End If

                        ' DP fills the shipping address, and its GLN drives the database address
                        ' lookup after the loop.
                        If GetC(part, 2) = "DP" Then
                            Order.ShippingAddress = NAD(part, "DP", Order.ShippingAddress)
                            Order.ShippingAddress.GLN = GetC(part, 3)
                            'Kundennummer im Lieferantenfreifeld
                            If Main.selectedProfile.SpecialCode.Contains("1050") Then
                                ' OrderClientIdIdx 0 skips the lookup. Values 1 to 6 also search
                                ' the user field szUserdefined1 to szUserdefined6. Every other
                                ' value, including negative ones, searches the delivery supplement
                                ' and then the address supplement.
                                Select Case Main.selectedProfile.OrderClientIdIdx
                                    Case 0
                                    Case 1 To 6
                                        If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                                            Order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.ShippingAddress.GLN) & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & Order.ShippingAddress.GLN & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            Main.er = True
                                        End If
                                    Case Else
                                        If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                                            Order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'")

                                            ' Replaces OrderInfoVor instead of appending to it, so
                                            ' earlier contact or reference text is lost. The
                                            ' address is built line by line from separate
                                            ' single-column queries on the found customer.
                                            Order.OrderInfoVor = "Lieferadresse:" & vbNewLine & "GLN: " & Main.lc.GetValue("SELECT Liefer_Zusatz FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Liefer_Firma FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Liefer_Vorname + ' ' + Liefer_Name FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Liefer_Strasse + ' ' + Liefer_HausNr FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Liefer_Plz + ' ' + Liefer_Ort FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Liefer_Land FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'")
                                        ElseIf Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                                            Order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'")

                                            Order.OrderInfoVor = "Lieferadresse:" & vbNewLine & "GLN: " & Main.lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Anschrift_Vorname + ' ' + Anschrift_Name FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Anschrift_Strasse + ' ' + Anschrift_HausNr FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Anschrift_Plz + ' ' + Anschrift_Ort FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'") & vbNewLine
                                            Order.OrderInfoVor += Main.lc.GetValue("SELECT Anschrift_Land FROM FK_Kunde WHERE KundenNr = '" & SqlText(Order.CustomerID) & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & Order.ShippingAddress.GLN & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            Main.er = True
                                        End If
                                End Select
                            End If
                        End If

                        ' This block runs for every NAD segment, whatever its qualifier. With a
                        ' fixed default customer, CustomerID is reset to that default on each NAD,
                        ' which overrides the DP lookup above.
                        If Main.selectedProfile.OrderClientIdDefaultChk Then
                            Order.CustomerID = Main.selectedProfile.OrderClientIdDefault
                        Else
                            Dim BillingCode = "BY"
                            ' Billing party code priority: BY by default, then IV for special
                            ' codes 1022, 1033 or 1096, then PR for a PR segment on an invoice
                            ' correction, which needs BGM 393 earlier. SU for special code 1050
                            ' overrides all of these. For example, a profile with both 1022 and
                            ' 1050 uses SU.
                            If Main.selectedProfile.SpecialCode.Contains("1022") Or Main.selectedProfile.SpecialCode.Contains("1033") Or Main.selectedProfile.SpecialCode.Contains("1096") Then
                                BillingCode = "IV"
                            End If
                            If GetC(part, 2) = "PR" And Order.Ordertype = IPlugin.Ordertype.Rechnungskorrektur Then
                                BillingCode = "PR"
                            End If
                            If Main.selectedProfile.SpecialCode.Contains("1050") Then
                                BillingCode = "SU"
                            End If
                            ' NAD is called for every segment with the chosen code and the current
                            ' billing address. Whether non-matching segments change that address
                            ' is up to NAD.
                            Order.BillingAddress = NAD(part, BillingCode, Order.BillingAddress)

                            ' The number lookup runs only on the segment whose qualifier equals
                            ' the chosen billing code.
                            If Main.selectedProfile.OrderClientIdChk And GetC(part, 2) = BillingCode Then
                                If Main.selectedProfile.SpecialCode.Contains("1050") Then
                                    'Lieferantennummer
                                    Order.BillingAddress.GLN = GetC(part, 3)
                                    ' With special code 1050, the billing party is a supplier. Its
                                    ' number goes into BillingAddress.ID, while CustomerID comes
                                    ' from the SU lookup or the default.
                                    Select Case Main.selectedProfile.OrderClientIdIdx
                                        Case 0

                                        Case 1 To 6
                                            If Main.lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(Order.BillingAddress.GLN) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.BillingAddress.GLN) & "'") Then
                                                Order.BillingAddress.ID = Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(Order.BillingAddress.GLN) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.BillingAddress.GLN) & "'")
                                            Else
                                                RaiseEvent Message("Lieferantennummer zu GLN " & Order.BillingAddress.GLN & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                Main.er = True
                                            End If
                                        Case Else
                                            If Main.lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(Order.BillingAddress.GLN) & "'") Then
                                                Order.BillingAddress.ID = Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & SqlText(Order.BillingAddress.GLN) & "'")
                                            Else
                                                RaiseEvent Message("Lieferantennummer zu GLN " & Order.BillingAddress.GLN & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                Main.er = True
                                            End If
                                    End Select
                                Else
                                    ' The raw GLN is stored first and then replaced by the
                                    ' matching customer number. With index 0, the raw GLN stays as
                                    ' CustomerID.
                                    Order.CustomerID = GetC(part, 3)
                                    Select Case Main.selectedProfile.OrderClientIdIdx
                                        Case 0

                                        Case 1 To 6
                                            If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.CustomerID) & "'") Then
                                                Order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlText(Order.CustomerID) & "'")
                                            Else
                                                RaiseEvent Message("Kundennummer zu GLN " & Order.CustomerID & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                Main.er = True
                                            End If
                                        Case Else
                                            If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.CustomerID) & "'") Then
                                                Order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.CustomerID) & "'")
                                            Else
                                                RaiseEvent Message("Kundennummer zu GLN " & Order.CustomerID & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                Main.er = True
                                            End If
                                    End Select
                                End If
                            End If
                        End If

                    Case "PAT"

                    Case "PCD"
                        Order = PCD(part, Order)

                    Case "PIA"
                        FillingItem = PIA(part, FillingItem)

                    Case "PRI"
                        FillingItem = PRI(part, FillingItem)

                    Case "QTY"
                        FillingItem = QTY(part, FillingItem)
                        ' With special code 1045, the quantity just read is passed through
                        ' Calculate1045 before further segments fill the item.
                        If Main.selectedProfile.SpecialCode.Contains("1045") Then
                            FillingItem = Calculate1045(FillingItem)
                        End If

                    Case "RFF"
                        ' With special code 1050, only DQ references are written, without the
                        ' qualifier prefix, into the chosen OrderInfo field.
                        If Main.selectedProfile.OrderRFFAFFChk And Main.selectedProfile.SpecialCode.Contains("1050") Then
                            If GetC(part, 2) = "DQ" Then
                                Select Case Main.selectedProfile.OrderRFFAFFFreifeld
                                    Case 1
                                        Order.OrderInfo = RFF(part, False)
                                    Case 2
                                        Order.OrderInfo2 = RFF(part, False)
                                    Case 3
                                        Order.OrderInfo3 = RFF(part, False)
                                    Case 4
                                        Order.OrderInfo4 = RFF(part, False)
                                    Case 5
                                        Order.OrderInfo5 = RFF(part, False)
                                    Case 6
                                        Order.OrderInfo6 = RFF(part, False)
                                End Select
                            End If
                        Else
                            If Main.selectedProfile.OrderRFFAFFChk Then

                                Select Case Main.selectedProfile.OrderRFFAFFFreifeld
                                    Case 1
                                        ' Plain assignment, so each RFF replaces the previous one
                                        ' in the field. Only the last reference remains, followed
                                        ' by a semicolon.
                                        Order.OrderInfo = RFF(part, True) & ";"
                                    Case 2
                                        Order.OrderInfo2 = RFF(part, True) & ";"
                                    Case 3
                                        Order.OrderInfo3 = RFF(part, True) & ";"
                                    Case 4
                                        Order.OrderInfo4 = RFF(part, True) & ";"
                                    Case 5
                                        Order.OrderInfo5 = RFF(part, True) & ";"
                                    Case 6
                                        Order.OrderInfo6 = RFF(part, True) & ";"
                                End Select
                            Else
                                ' Without a chosen field, references are collected line by line in
                                ' OrderInfoVor, and the result is trimmed after each addition.
                                If String.IsNullOrEmpty(Order.OrderInfoVor) Then
                                    Order.OrderInfoVor = RFF(part, False)
                                Else
                                    Order.OrderInfoVor += vbNewLine & RFF(part, False)
                                    Order.OrderInfoVor = Order.OrderInfoVor.Trim
                                End If
                            End If
                        End If

                        ' When orders are merged by order number, an ACD reference inserts a text
                        ' line carrying the current ID and then switches the ID to the referenced
                        ' number. The text line goes straight into Items without merging and
                        ' before the pending item. It also makes Items.Count non-zero, which
                        ' changes how item DTM dates are combined.
                        If GetC(part, 2) = "ACD" And Main.selectedProfile.OrdersZusammenfassen And Main.selectedProfile.OrdersZusammenfassenUeber = Profile.ZusammenfassenAuftraege.Auftragsnummer Then
                            'Textzeile einfügen: Teilbestellung AUFTRAGSNUMMER
                            Dim textItem As New IPlugin.Item
                            textItem.PosTyp = IPlugin.PosTyp.Textposition
                            textItem.Desc = "Teilbestellung :" & Order.ID
                            Order.Items.Add(textItem)
                            Order.ID = GetC(part, 2, 1)
                        End If

                    Case "TAX"
                        FillingItem = TAX(part, FillingItem)

                    Case "TDT"
                        ' TDT and TOD both write OrderLieferart, so the last of these segments, or
                        ' a later NAD 1045 lookup, decides the value.
                        Order.OrderLieferart = TDT(part)

                    Case "TOD"
                        Order.OrderLieferart = TOD(part)

                    ' UNS ends the detail section. The pending item is flushed as at LIN, but
                    ' FillingItem keeps its values afterwards.
                    Case "UNS"
                        'Detailbereich aufzählen
                        If FillingItem.OrderQuantity <> 0 Then

                            'in collection anhängen
                            Dim FoundSameItem As Boolean = False
                            Dim NewItemCollection As New Collection
                            If Main.selectedProfile.ItemsZusammenfassen = True Then
                                For Each tmpItem As IPlugin.Item In Order.Items
                                    If tmpItem.ItemNo = FillingItem.ItemNo And Not String.IsNullOrEmpty(FillingItem.ItemNo) Then
                                        tmpItem.OrderQuantity += FillingItem.OrderQuantity
                                        FoundSameItem = True
                                    End If
                                    NewItemCollection.Add(tmpItem)
                                Next
                            End If

                            If Main.selectedProfile.EDIEinzelpreisAusLexware = True Then
                                FillingItem.EinzelpreisAusLexware = True
                            Else
                                FillingItem.EinzelpreisAusLexware = False
                            End If
                            If FoundSameItem = False Then
                                Order.Items.Add(FillingItem)
                            Else
                                Order.Items = NewItemCollection
                            End If
                        End If
                        ' Later MOA segments now go to the order. The final append after the loop
                        ' is also skipped, so the item flushed here is not added twice.
                        beforeUNS = False

                    Case "UNB"
                        Try
                            ' Copies the ninth element's first component. A shorter UNB throws
                            ' inside the Try, and that exception is ignored.
                            Order.OrderInternalInfo.EDIOrderType = part(8)(0)
                        Catch ex As Exception

                        End Try

                    ' UNT, ALI and LOC, like CNT, CPS and PAT above, are accepted without effect
                    ' so that they do not reach Case Else.
                    Case "UNT"

                    Case "ALI"

                    Case "LOC"

                    Case Else
                        ' Any unlisted tag stops the import and is named in the log.
                        Main.er = True
                        RaiseEvent Message("unbekannter Key '" & part(1)(0) & "' in Datei enthalten", "", frmTransferImport.LogIcons.Error)

                End Select
            Else
                ' A segment with no components is also treated as an error.
                Main.er = True
                RaiseEvent Message("Collection ist leer", "", frmTransferImport.LogIcons.Error)
            End If
            ' Checked after every segment, including when Main.er was already True on entry, so
            ' the first segment then ends the method.
            If Main.er = True Then Return Nothing
        Next
        ' Appends the last item only when no UNS arrived. This append neither merges by ItemNo nor
        ' runs for a zero quantity.
        If Not FillingItem.OrderQuantity = 0 And beforeUNS = True Then
            FillingItem.PosTyp = IPlugin.PosTyp.Standard
            ' Unlike the flushes in the loop, this one sets the price flag only for orders that
            ' still have the default type.
            If Main.selectedProfile.EDIEinzelpreisAusLexware = True And Order.Ordertype = IPlugin.Ordertype.AuswahlCombobox Then
                FillingItem.EinzelpreisAusLexware = True
            Else
                FillingItem.EinzelpreisAusLexware = False
            End If
            Order.Items.Add(FillingItem)

        End If

        ' Only the quantity of the last parsed item decides this step. When it is negative under
        ' special code 1050, the whole order becomes a supplier credit.
        If FillingItem.OrderQuantity < 0 And Main.selectedProfile.SpecialCode.Contains("1050") Then
            'Lieferantenrechnungen = negative gutschriften

            Dim internalCollection As New Collection
            For Each iItem As IPlugin.Item In Order.Items
                ' Every amount becomes positive. For example, quantity -4 at -2.50 becomes 4 at
                ' 2.50, and the price flag is cleared for all items.
                iItem.Einzelpreis = Math.Abs(iItem.Einzelpreis)
                iItem.Discount = Math.Abs(iItem.Discount)
                iItem.DiscountAmount = Math.Abs(iItem.DiscountAmount)
                iItem.Einzelpreis = Math.Abs(iItem.Einzelpreis)
                iItem.EKpreisNetto = Math.Abs(iItem.EKpreisNetto)
                iItem.OrderPrice = Math.Abs(iItem.OrderPrice)
                iItem.OrderQuantity = Math.Abs(iItem.OrderQuantity)
                iItem.RowTotal = Math.Abs(iItem.RowTotal)
                iItem.ShippingAmount = Math.Abs(iItem.ShippingAmount)

                iItem.EinzelpreisAusLexware = False

                internalCollection.Add(iItem)
            Next
            ' Takes the supplier number that the NAD SU lookup left on the profile. If no SU
            ' segment matched in this message, the value left by an earlier run stays.
            Order.CustomerID = Main.selectedProfile.SpecialCodeInfoString
            Order.Items = internalCollection
            Order.Ordertype = IPlugin.Ordertype.Lieferantengutschrift
        End If

        ' Runs after all segments, so it uses the final shipping GLN. Three lookups run in turn,
        ' and each match overwrites every address field. A customer whose address supplement holds
        ' the GLN wins over a delivery supplement match, which wins over FK_Anschrift.
        If Not String.IsNullOrEmpty(Order.ShippingAddress.GLN) Then
            'adresse anhand GLN ermitteln
            If Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                Dim internRow = Main.lc.GetRow("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'")
                Order.ShippingAddress.Ansprech = internRow.Item("Anschrift_Ansprech")
                Order.ShippingAddress.City = internRow.Item("Anschrift_Ort")
                Order.ShippingAddress.Company = internRow.Item("Anschrift_Firma")
                Order.ShippingAddress.Country = internRow.Item("Anschrift_Land")
                Order.ShippingAddress.eMail = internRow.Item("Anschrift_Email")
                Order.ShippingAddress.eMail2 = internRow.Item("Anschrift_Email2")
                Order.ShippingAddress.FirstName = internRow.Item("Anschrift_Vorname")
                Order.ShippingAddress.LastName = internRow.Item("Anschrift_Name")
                ' MiddleName carries the GLN in each of the three fills.
                Order.ShippingAddress.MiddleName = Order.ShippingAddress.GLN
                Order.ShippingAddress.Mobil = internRow.Item("Anschrift_MobilTel")
                Order.ShippingAddress.PostCode = internRow.Item("Anschrift_Plz")
                ' Street and house number are joined with a single space.
                Order.ShippingAddress.Street = internRow.Item("Anschrift_Strasse") & " " & internRow.Item("Anschrift_HausNr")
                Order.ShippingAddress.Telefax = internRow.Item("Anschrift_Fax")
                Order.ShippingAddress.Telephone = internRow.Item("Anschrift_Tel1")
                Order.ShippingAddress.Telephone2 = internRow.Item("Anschrift_Tel2")
                Order.ShippingAddress.Telephone3 = internRow.Item("Anschrift_Tel3")
                Order.ShippingAddress.Title = internRow.Item("Anschrift_Anrede")
                Order.ShippingAddress.Web = internRow.Item("Anschrift_Web")
            End If
            If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                Dim internRow = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'")
                Order.ShippingAddress.Ansprech = internRow.Item("Liefer_Ansprech")
                Order.ShippingAddress.City = internRow.Item("Liefer_Ort")
                Order.ShippingAddress.Company = internRow.Item("Liefer_Firma")
                Order.ShippingAddress.Country = internRow.Item("Liefer_Land")
                Order.ShippingAddress.eMail = internRow.Item("Liefer_Email")
                Order.ShippingAddress.eMail2 = internRow.Item("Liefer_Email2")
                Order.ShippingAddress.FirstName = internRow.Item("Liefer_Vorname")
                Order.ShippingAddress.LastName = internRow.Item("Liefer_Name")
                Order.ShippingAddress.MiddleName = Order.ShippingAddress.GLN
                Order.ShippingAddress.Mobil = internRow.Item("Liefer_MobilTel")
                Order.ShippingAddress.PostCode = internRow.Item("Liefer_Plz")
                Order.ShippingAddress.Street = internRow.Item("Liefer_Strasse") & " " & internRow.Item("Liefer_HausNr")
                Order.ShippingAddress.Telefax = internRow.Item("Liefer_Fax")
                Order.ShippingAddress.Telephone = internRow.Item("Liefer_Tel1")
                Order.ShippingAddress.Telephone2 = internRow.Item("Liefer_Tel2")
                Order.ShippingAddress.Telephone3 = internRow.Item("Liefer_Tel3")
                Order.ShippingAddress.Title = internRow.Item("Liefer_Anrede")
                Order.ShippingAddress.Web = internRow.Item("Liefer_Web")
            End If
            If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'") Then
                Dim internRow = Main.lc.GetRow("SELECT * FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlText(Order.ShippingAddress.GLN) & "'")
                Order.ShippingAddress.Ansprech = internRow.Item("Anschrift_Ansprech")
                Order.ShippingAddress.City = internRow.Item("Anschrift_Ort")
                Order.ShippingAddress.Company = internRow.Item("Anschrift_Firma")
                Order.ShippingAddress.Country = internRow.Item("Anschrift_Land")
                Order.ShippingAddress.eMail = internRow.Item("Anschrift_Email")
                Order.ShippingAddress.eMail2 = internRow.Item("Anschrift_Email2")
                Order.ShippingAddress.FirstName = internRow.Item("Anschrift_Vorname")
                Order.ShippingAddress.LastName = internRow.Item("Anschrift_Name")
                Order.ShippingAddress.MiddleName = Order.ShippingAddress.GLN
                Order.ShippingAddress.Mobil = internRow.Item("Anschrift_MobilTel")
                Order.ShippingAddress.PostCode = internRow.Item("Anschrift_Plz")
                Order.ShippingAddress.Street = internRow.Item("Anschrift_Strasse") & " " & internRow.Item("Anschrift_HausNr")
                Order.ShippingAddress.Telefax = internRow.Item("Anschrift_Fax")
                Order.ShippingAddress.Telephone = internRow.Item("Anschrift_Tel1")
                Order.ShippingAddress.Telephone2 = internRow.Item("Anschrift_Tel2")
                Order.ShippingAddress.Telephone3 = internRow.Item("Anschrift_Tel3")
                Order.ShippingAddress.Title = internRow.Item("Anschrift_Anrede")
                Order.ShippingAddress.Web = internRow.Item("Anschrift_Web")
            End If
        End If
        ' Returned as Object. The caller treats Nothing as a failed import.
        Return Order

    End Function

End Class
