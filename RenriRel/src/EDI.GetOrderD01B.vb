' Builds one order from a message that has already been split into EDIFACT segments. Each segment
' is a Collection whose first entry is the tag, and GetOrderD01B handles the segments strictly in
' sequence. Header tags fill order fields, free-text fields, addresses and customer or supplier
' numbers, and several of these values are resolved through lc queries against the FK_ tables. The
' item being built is held in aktIValue from one segment to the next. A LIN or ALC segment adds it
' to order.Items when its quantity is positive, and one last flush after the loop does the same.
' The class field er and the settings in selectedProfile are shared with the rest of the class.
' Once er is set, the function returns Nothing after that segment, and options such as SpecialCode
' and the Freifeld indices choose which branch runs.
Imports RestSharp
Imports System.Net.Mail
Imports Microsoft.Win32
Imports Renci.SshNet
Imports System.Web


Partial Public Class EDI

    ''' <summary>
    ''' Segments are handled in the order given, so an item-level segment always attaches to the
    ''' item opened by the most recent LIN or ALC. A DTM segment is read as an item date or a header
    ''' date depending on whether the current item already has a positive quantity.
    ''' </summary>
    Private Function GetOrderD01B(seg As Collection, absender As String)

        Dim order As New IPlugin.Order
        Dim aktIValue As IPlugin.Item

        ' OrderInfo6 starts as an empty string because the NAD branch for special code 1006 calls
        ' Contains, IndexOf and Insert on it, and RFF and the final "B:" step append to it.
        order.OrderInfo6 = ""

        ' Stays empty until an RFF ACD segment with order merging by Auftragsnummer sets it to
        ' "<old ID>:". Every later LIN receives it.
        Dim teilbestellPrefix As String = ""
        ' The flush blocks below may replace this collection with a rebuilt copy (addColl), so
        ' nothing should keep a reference to the old one.
        order.Items = New Collection

        ' A VB Collection is 1-based, so s(1) holds the tag and s(2), s(3) and so on hold the data
        ' elements. An empty segment is reported as an error and stops the parse.
        For Each s As Collection In seg
            If s.Count > 0 Then
                Select Case GetC(s, 1)
                    Case "ALC" 'Alle Preis- bzw. Mengen,Charge,
                        ' An ALC segment closes the current item first, but only if it has a
                        ' positive quantity. With ItemsZusammenfassen on, every existing entry
                        ' with the same non-empty ItemNo gets this quantity added, and the list is
                        ' rebuilt from addColl so the new totals stay in order.Items. Example:
                        ' order.Items holds ItemNo "X" with quantity 5 and the current item is "X"
                        ' with quantity 3, so the entry becomes 8 and the current item is not
                        ' added. Here the match is on ItemNo alone, while the LIN and final
                        ' flushes also require an equal Charge.
                        If aktIValue.OrderQuantity > 0 Then
                            Dim added As Boolean = False
                            Dim addColl As New Collection
                            Dim aktIValue2 As IPlugin.Item
                            If selectedProfile.ItemsZusammenfassen Then
                                For Each it As IPlugin.Item In order.Items
                                    aktIValue2 = it
                                    If aktIValue2.ItemNo = aktIValue.ItemNo And Not String.IsNullOrEmpty(aktIValue.ItemNo) Then
                                        aktIValue2.OrderQuantity += aktIValue.OrderQuantity
                                        added = True
                                    End If
                                    addColl.Add(aktIValue2)
                                Next
                            End If
                            ' Each item copies the profile flag as it is added, so every item in
                            ' one order carries the same value.
                            If selectedProfile.EDIEinzelpreisAusLexware Then
                                aktIValue.EinzelpreisAusLexware = True
                            Else
                                aktIValue.EinzelpreisAusLexware = False
                            End If
                            ' With merging off, or with no match, the item is appended as a new
                            ' position. An item with an empty ItemNo is never merged.
                            If Not added Then
                                order.Items.Add(aktIValue)
                            Else
                                order.Items = addColl
                            End If
                        End If
                        ' The ALC segment is applied to the item just handled, and the returned
                        ' Item becomes aktIValue for the segments that follow.
                        aktIValue = ALC(s, aktIValue)
                    Case "BGM"
                        ' BGM supplies the order ID. An RFF ACD segment may replace it later, and
                        ' the steps after the loop prefix it to a free field and may trim it.
                        order.ID = BGM(s)
                        If GetC(s, 2, 0) = "126" Then
                        End If

                    Case "CTA"

                        ' Contact lines are collected only when OrderKontakt is on. The first line
                        ' sets OrderInfoVor and each later one is appended after a line break, for
                        ' example "Kontakt: A" followed by a new line and "Kontakt: B".
                        If selectedProfile.OrderKontakt Then
                            If String.IsNullOrEmpty(order.OrderInfoVor) Then
                                ' Element 3 is read only when the segment has more than two
                                ' entries and that element gives non-empty text. Otherwise element
                                ' 2 is used.
                                If s.Count > 2 AndAlso Not String.IsNullOrEmpty(GetCList(s(3), 0, 2)) Then
                                    order.OrderInfoVor = "Kontakt: " & GetCList(s(3), 0, 2)
                                Else
                                    order.OrderInfoVor = "Kontakt: " & GetCList(s(2), 0, 2)
                                End If
                            Else
                                If s.Count > 2 AndAlso Not String.IsNullOrEmpty(GetCList(s(3), 0, 2)) Then
                                    order.OrderInfoVor &= vbNewLine & "Kontakt: " & GetCList(s(3), 0, 2)
                                Else
                                    order.OrderInfoVor &= vbNewLine & "Kontakt: " & GetCList(s(2), 0, 2)
                                End If
                            End If
                        End If

                    Case "COM"

                        ' A COM line uses element 3 when component 1 of element 2 is empty.
                        ' Otherwise it uses element 2. It is stacked into OrderInfoVor in the same
                        ' way as the CTA lines.
                        If selectedProfile.OrderKontakt Then
                            If String.IsNullOrEmpty(order.OrderInfoVor) Then
                                If String.IsNullOrEmpty(GetCList(s(2), 1, 2)) Then
                                    order.OrderInfoVor = "Kommunikation: " & GetCList(s(3), 0, 2)
                                Else
                                    order.OrderInfoVor = "Kommunikation: " & GetCList(s(2), 0, 2)
                                End If
                            Else
                                If String.IsNullOrEmpty(GetCList(s(2), 1, 2)) Then
                                    order.OrderInfoVor &= vbNewLine & "Kommunikation: " & GetCList(s(3), 0, 2)
                                Else
                                    order.OrderInfoVor &= vbNewLine & "Kommunikation: " & GetCList(s(2), 0, 2)
                                End If
                            End If
                        End If

                    Case "CUX"
                        ' er is assigned here instead of combined with its old value. This is
                        ' enough because an error from an earlier segment in the loop already made
                        ' the function return.
                        er = Not CUX(s)
                    Case "DTM"
                        ' A positive quantity on the current item means this DTM belongs to that
                        ' line item. Otherwise the else branch reads it as a header date.
                        If aktIValue.OrderQuantity > 0 Then
                            If selectedProfile.ItemChargeChk Then
                                ' The charge takes the date value under qualifier 361, and only
                                ' when such a date is present (DTM returns Date.MinValue otherwise).
                                If DTM(s, "361") <> Date.MinValue Then aktIValue.Charge = DTM(s, "361")
                            End If
                            ' While no item has been added yet, qualifiers 2 and then 17 may set
                            ' the order delivery date. Qualifier 76 below is read for every item.
                            If order.Items.Count = 0 Then
                                If IsDate(DTM(s, "2", order.OrderDeliveryDate)) Then order.OrderDeliveryDate = DTM(s, "2", order.OrderDeliveryDate)
                                If IsDate(DTM(s, "17", order.OrderDeliveryDate)) Then order.OrderDeliveryDate = DTM(s, "17", order.OrderDeliveryDate)
                            End If
                            If IsDate(DTM(s, "76", order.OrderDeliveryDate)) Then
                                order.OrderDeliveryDate = DTM(s, "76", order.OrderDeliveryDate)
                            End If
                            ' Each DTM call gets the current value as its third argument and its
                            ' result is stored back. The item date therefore comes from qualifier
                            ' 2, with the order delivery date passed as the third argument.
                            aktIValue.itemDeliverydate = DTM(s, "2", order.OrderDeliveryDate)
                            ' For the first item, the order takes qualifier 2 directly. For later
                            ' items, the order keeps the earlier of its own date and this item's
                            ' date, so an item due two days sooner pulls the order date forward to
                            ' that item's date.
                            If order.Items.Count = 0 Then
                                order.OrderDeliveryDate = DTM(s, "2", order.OrderDeliveryDate)
                            Else
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate < aktIValue.itemDeliverydate, order.OrderDeliveryDate, aktIValue.itemDeliverydate)
                            End If

                        Else
                            ' Qualifier 137 is read after qualifier 4, so its result is the one
                            ' kept.
                            order.OrderDate = DTM(s, "4", order.OrderDate)
                            order.OrderDate = DTM(s, "137", order.OrderDate)

                            ' Each step keeps the later of the current value and the next
                            ' qualifier (2, 17, 35, 63, 64, 76), so the header delivery date ends
                            ' up as the latest of these. For example, if 2 yields the 5th and 64
                            ' yields the 9th, the 9th is kept. Any exception in these reads sets
                            ' the date to seven days from now.
                            Try
                                order.OrderDeliveryDate = DTM(s, "2", order.OrderDeliveryDate)
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate > DTM(s, "17", order.OrderDeliveryDate), order.OrderDeliveryDate, DTM(s, "17", order.OrderDeliveryDate))
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate > DTM(s, "35", order.OrderDeliveryDate), order.OrderDeliveryDate, DTM(s, "35", order.OrderDeliveryDate))
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate > DTM(s, "63", order.OrderDeliveryDate), order.OrderDeliveryDate, DTM(s, "63", order.OrderDeliveryDate))
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate > DTM(s, "64", order.OrderDeliveryDate), order.OrderDeliveryDate, DTM(s, "64", order.OrderDeliveryDate))
                                order.OrderDeliveryDate = IIf(order.OrderDeliveryDate > DTM(s, "76", order.OrderDeliveryDate), order.OrderDeliveryDate, DTM(s, "76", order.OrderDeliveryDate))
                            Catch ex As Exception
                                order.OrderDeliveryDate = Now.AddDays(7)
                            End Try

                            ' The date is copied into a free field only when DeliveryDateChk is on
                            ' and the date is after 2000-01-01. This leaves out unset or minimum
                            ' dates. DeliveryDateFreifeld selects OrderInfo to OrderInfo6, and any
                            ' other value writes nothing.
                            If selectedProfile.DeliveryDateChk And order.OrderDeliveryDate > CDate("2000-01-01") Then
                                Select Case selectedProfile.DeliveryDateFreifeld
                                    Case 1
                                        ' When component 2 of element 2 equals 616 and the value
                                        ' has six characters, it is written as a week: "ABCDEF"
                                        ' becomes "KW EF ABCD". Any other value is written as the
                                        ' delivery date in dd.MM.yyyy form. The same rule repeats
                                        ' for each free field below.
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 2
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo2 = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo2 = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 3
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo3 = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo3 = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 4
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo4 = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo4 = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 5
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo5 = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo5 = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 6
                                        If GetC(s, 2, 2) = 616 And GetC(s, 2, 1).Length = 6 Then
                                            order.OrderInfo6 = "KW " & GetC(s, 2, 1).Substring(4, 2) & " " & GetC(s, 2, 1).Substring(0, 4)
                                        Else
                                            order.OrderInfo6 = order.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                End Select
                            End If

                        End If
                    Case "FTX"
                        ' FTX returns either an Order or an Item. The type test sends the result
                        ' to the matching variable, so free text can end up on the header or on
                        ' the current line.
                        If TypeOf FTX(s, aktIValue, order) Is IPlugin.Order Then order = FTX(s, aktIValue, order)
                        If TypeOf FTX(s, aktIValue, order) Is IPlugin.Item Then aktIValue = FTX(s, aktIValue, order)
                    Case "IMD"
                        ' IMD, like PIA, PRI and QTY further down, works only on the current item.
                        ' Its changes reach order.Items only when a later flush adds that item.
                        aktIValue = IMD(s, aktIValue)
                    Case "LIN"
                        ' This is the same flush as in ALC, except that a merge also needs an
                        ' equal Charge. Two lines with the same ItemNo but different charges
                        ' therefore stay as separate positions.
                        If aktIValue.OrderQuantity > 0 Then
                            Dim added As Boolean = False
                            Dim addColl As New Collection
                            Dim aktIValue2 As IPlugin.Item
                            If selectedProfile.ItemsZusammenfassen Then
                                For Each it As IPlugin.Item In order.Items
                                    aktIValue2 = it
                                    If aktIValue2.ItemNo = aktIValue.ItemNo And Not String.IsNullOrEmpty(aktIValue.ItemNo) And aktIValue.Charge = aktIValue2.Charge Then
                                        aktIValue2.OrderQuantity += aktIValue.OrderQuantity
                                        added = True
                                    End If
                                    addColl.Add(aktIValue2)
                                Next
                            End If
                            If selectedProfile.EDIEinzelpreisAusLexware Then
                                aktIValue.EinzelpreisAusLexware = True
                            Else
                                aktIValue.EinzelpreisAusLexware = False
                            End If
                            If Not added Then
                                order.Items.Add(aktIValue)
                            Else
                                order.Items = addColl
                            End If
                        End If
                        ' A new item starts from this LIN segment and the current prefix for
                        ' partial orders.
                        aktIValue = LIN(s, teilbestellPrefix)


                    Case "NAD"

                        ' With special code 1006, the party qualifiers and IDs are collected in
                        ' OrderInfo6 as "Q:ID;" instead of being looked up. If the ID is already
                        ' present, only the qualifier's first letter is inserted in front of the
                        ' colon. Example: "B:123;" plus a DP segment with 123 gives "BD:123;". The
                        ' DP address and billing steps further down still run.
                        If selectedProfile.SpecialCode.Contains("1006") Then
                            If Not String.IsNullOrEmpty(GetC(s, 3, 0)) AndAlso order.OrderInfo6.Contains(GetC(s, 3, 0)) Then
                                order.OrderInfo6 = order.OrderInfo6.Insert(order.OrderInfo6.IndexOf(GetC(s, 3, 0)) - 1, GetC(s, 2, 0).First)
                            Else
                                order.OrderInfo6 &= GetC(s, 2, 0).First & ":" & GetC(s, 3, 0) & ";"
                            End If
                        Else
                            ' With the end-recipient option on, a UC GLN must exist in the
                            ' customer or address tables before GetOrderGLN is applied. Otherwise
                            ' an error is logged and the order is dropped. Single quotes are
                            ' doubled so the value fits inside the SQL string literal.
                            If GetC(s, 2, 0) = "UC" And selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "' OR Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Or lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                    order = GetOrderGLN(order, "UC", s)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(s, 3, 0) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    er = True
                                End If
                            End If

                            ' With special code 1050, the supplier number for an SU GLN is stored
                            ' on the shared selectedProfile.SpecialCodeInfoString. This makes it
                            ' visible to code that reads the profile later, beyond this order.
                            If GetC(s, 2, 0) = "SU" AndAlso selectedProfile.SpecialCode.Contains("1050") Then
                                If lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                    selectedProfile.SpecialCodeInfoString = lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'")
                                Else
                                    RaiseEvent Message("Lieferantennummer zu GLN " & GetC(s, 3, 0) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    er = True
                                End If
                            End If

                            ' SN follows the same check as UC, using the same tables and the same
                            ' error path.
                            If GetC(s, 2, 0) = "SN" And selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "' OR Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Or lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                    order = GetOrderGLN(order, "SN", s)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(s, 3, 0) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    er = True
                                End If
                            End If

                            ' This check runs only while the shipping address has no GLN yet, so
                            ' the first DP segment that sets one wins.
                            If GetC(s, 2, 0) = "DP" And selectedProfile.OrderGLNWarenempfängerfreifeldChk And String.IsNullOrEmpty(order.ShippingAddress.GLN) Then
                                If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "' OR Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Or lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                    ' With special code 1045, the shipping method is taken in two
                                    ' steps. The first query finds the method number from the
                                    ' customer's Liefer_Zusatz, then the customer's
                                    ' Anschrift_Zusatz (column RA_LieferVersand), then
                                    ' FK_Anschrift, in that order of preference. The second query
                                    ' turns that number into the text from FK_Lieferart.
                                    If selectedProfile.SpecialCode.Contains("1045") Then
                                        If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then

                                            order.OrderLieferart = lc.GetValue("SELECT Liefer_Versand FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'")
                                            order.OrderLieferart = lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & Replace(order.OrderLieferart, "'", "''") & "'")
                                        ElseIf lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                            order.OrderLieferart = lc.GetValue("SELECT RA_LieferVersand FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'")
                                            order.OrderLieferart = lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & Replace(order.OrderLieferart, "'", "''") & "'")
                                        ElseIf lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'") Then
                                            order.OrderLieferart = lc.GetValue("SELECT Liefer_Versand FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & Replace(GetC(s, 3, 0), "'", "''") & "'")
                                            order.OrderLieferart = lc.GetValue("SELECT Text FROM FK_Lieferart WHERE LieferartNr = '" & Replace(order.OrderLieferart, "'", "''") & "'")

                                        End If
                                    End If
                                    order = GetOrderGLN(order, "DP", s)
                                Else
                                    ' If the DP GLN is unknown, a long enough segment (more than
                                    ' eight entries) still supplies the shipping address, and the
                                    ' GLN is set so later steps have something to compare against.
                                    If s.Count > 8 Then
                                        order.ShippingAddress = NAD(s, "DP", order.ShippingAddress)
                                        order.ShippingAddress.GLN = GetC(s, 3, 0) 'GLN stammt auch nicht in BuyerAddress.GLN, braucht aber einen Vergleichswert für die Auswertung des Warenempfängerkunden

                                        RaiseEvent Message("Warenempfänger Adresse: " & GetCList(s(5), 0, 4, "") & " " & GetC(s, 9) & " " & GetC(s, 7), "",
                                            frmTransferImport.LogIcons.Info)

                                    End If
                                    ' For GLN values longer than ten characters, the owner is
                                    ' logged as information, and Continue For skips the rest of
                                    ' this NAD handling, including the DP block and the billing
                                    ' block below.
                                    If GetC(s, 3, 0).Length > 10 Then
                                        If Not String.IsNullOrEmpty(order.CustomerID) Then
                                            RaiseEvent Message("Warenempfänger gehört zu Kundennummer/GLN " & order.CustomerID, "", frmTransferImport.LogIcons.Info)
                                        ElseIf Not String.IsNullOrEmpty(order.BillingAddress.GLN) Then
                                            RaiseEvent Message("Warenempfänger gehört zu Kundennzusatz  " & order.BillingAddress.GLN, "", frmTransferImport.LogIcons.Info)
                                        End If
                                        Continue For
                                    End If
                                End If

                            End If
                        End If

                        If GetC(s, 2, 0) = "UC" Then
                        End If

                        ' This runs for every DP segment. If the address has no GLN yet, the GLN
                        ' is taken from the element 3 entry keyed "9".
                        If GetC(s, 2, 0) = "DP" Then
                            order.ShippingAddress = NAD(s, "DP", order.ShippingAddress)
                            If String.IsNullOrEmpty(order.ShippingAddress.GLN) Then order.ShippingAddress.GLN = GetCByKey(s, 3, 0, 2, "9", order.ShippingAddress.GLN)
                            If selectedProfile.SpecialCode.Contains("1050") Then
                                ' OrderClientIdIdx sets where the GLN is searched. A value of 0
                                ' skips the lookup. Values below 7 also match the column
                                ' szUserdefined followed by that number, so 3 queries
                                ' szUserdefined3. Higher values try Liefer_Zusatz and then
                                ' Anschrift_Zusatz.
                                Select Case selectedProfile.OrderClientIdIdx
                                    Case Is = 0
                                    Case < 7
                                        If lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'") Then
                                            order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & order.ShippingAddress.GLN & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            er = True
                                        End If
                                    Case Else
                                        If lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'") Then
                                            order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Liefer_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'")
                                            ' This assignment replaces OrderInfoVor instead of
                                            ' appending to it, so CTA, COM and RFF text gathered
                                            ' before this point is lost. The block then lists the
                                            ' delivery GLN, company, name, street, postcode with
                                            ' city, and country, one per line.
                                            order.OrderInfoVor = "Lieferadresse:" & vbNewLine & "GLN: " & lc.GetValue("SELECT Liefer_Zusatz FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Liefer_Firma FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Liefer_Vorname + ' ' + Liefer_Name FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Liefer_Strasse + ' ' + Liefer_HausNr FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Liefer_Plz + ' ' + Liefer_Ort FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Liefer_Land FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'")
                                        ElseIf lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'") Then
                                            order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.ShippingAddress.GLN, "'", "''") & "'")
                                            order.OrderInfoVor = "Lieferadresse:" & vbNewLine & "GLN: " & lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Anschrift_Vorname + ' ' + Anschrift_Name FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Anschrift_Strasse + ' ' + Anschrift_HausNr FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Anschrift_Plz + ' ' + Anschrift_Ort FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") & vbNewLine
                                            order.OrderInfoVor &= lc.GetValue("SELECT Anschrift_Land FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & order.ShippingAddress.GLN & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            er = True
                                        End If
                                End Select


                            End If
                        End If


                        ' With a default customer set, every NAD segment writes that default to
                        ' CustomerID and the billing logic is skipped.
                        If selectedProfile.OrderClientIdDefaultChk Then
                            order.CustomerID = selectedProfile.OrderClientIdDefault
                        Else
                            ' The billing qualifier is chosen in order. BY is the default. It
                            ' becomes IV under special code 1022, 1033 or 1105, and PR for a PR
                            ' segment on an invoice correction. Special code 1050 overrides all of
                            ' these with SU. Ordertype is read here before it is overwritten after
                            ' the loop.
                            Dim ty As String = "BY"
                            If selectedProfile.SpecialCode.Contains("1022") Or selectedProfile.SpecialCode.Contains("1033") Or selectedProfile.SpecialCode.Contains("1105") Then ty = "IV"
                            If GetC(s, 2, 0) = "PR" And order.Ordertype = IPlugin.Ordertype.Rechnungskorrektur Then ty = "PR" 'Rechnungsempfänger bei Korrekturbelegen f. Mahngebühren
                            If selectedProfile.SpecialCode.Contains("1050") Then ty = "SU"

                            ' The billing address is passed to NAD with the chosen qualifier for
                            ' every NAD segment. Customer number resolution happens only when the
                            ' segment itself carries that qualifier.
                            order.BillingAddress = NAD(s, ty, order.BillingAddress)
                            If selectedProfile.OrderClientIdChk And GetC(s, 2, 0) = ty Then
                                ' Under special code 1050 the billing party is a supplier. The GLN
                                ' from element 3 is resolved into BillingAddress.ID from
                                ' FK_Lieferant, using the same OrderClientIdIdx rules as the DP
                                ' lookup.
                                If selectedProfile.SpecialCode.Contains("1050") Then
                                    order.BillingAddress.GLN = GetC(s, 3, 0)
                                    Select Case selectedProfile.OrderClientIdIdx
                                        Case Is = 0
                                        Case < 7

                                            If lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(order.BillingAddress.GLN, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.BillingAddress.GLN, "'", "''") & "'") Then
                                                order.BillingAddress.ID = lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(order.BillingAddress.GLN, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.BillingAddress.GLN, "'", "''") & "'")
                                            Else
                                                RaiseEvent Message("Lieferantennummer zu GLN " & order.BillingAddress.GLN & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                er = True
                                            End If
                                        Case Else
                                            If lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(order.BillingAddress.GLN, "'", "''") & "'") Then
                                                order.BillingAddress.ID = lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Anschrift_Zusatz = '" & Replace(order.BillingAddress.GLN, "'", "''") & "'")
                                            Else
                                                RaiseEvent Message("Lieferantennummer zu GLN " & order.BillingAddress.GLN & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                er = True
                                            End If
                                    End Select
                                ElseIf selectedProfile.SpecialCode.Contains("1092") Then
                                    ' Under special code 1092, the code qualifier in element 3
                                    ' decides the target. "91" sets CustomerID directly and "9"
                                    ' sets the billing GLN.
                                    If GetF(s(3), 2) = "91" Then
                                        order.CustomerID = GetCByKey(s, 3, 0, 2, "91", order.CustomerID)
                                    End If
                                    If GetF(s(3), 2) = "9" Then
                                        order.BillingAddress.GLN = GetCByKey(s, 3, 0, 2, "9", order.CustomerID)
                                    End If
                                Else
                                    order.CustomerID = GetCByKey(s, 3, 0, 2, "9", order.CustomerID)
                                End If

                                ' The raw value in CustomerID is replaced by the KundenNr found
                                ' for it. With index 0 it stays as read from the message.
                                If Not String.IsNullOrEmpty(order.CustomerID) Then
                                    Select Case selectedProfile.OrderClientIdIdx
                                        Case Is = 0
                                        Case < 7
                                            If lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.CustomerID, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.CustomerID, "'", "''") & "'") Then
                                                order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.CustomerID, "'", "''") & "' OR szUserdefined" & selectedProfile.OrderClientIdIdx & " = '" & Replace(order.CustomerID, "'", "''") & "'")
                                            Else
                                                RaiseEvent Message("Kundennummer zu GLN " & order.CustomerID & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                er = True
                                            End If
                                        Case Else
                                            ' If no Anschrift_Zusatz matches, a value that already
                                            ' is an existing KundenNr is accepted unchanged
                                            ' through the empty branch. For example, a number
                                            ' already resolved by the DP lookup under code 1050
                                            ' passes through. Anything else is an error.
                                            If lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.CustomerID, "'", "''") & "'") Then
                                                order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & Replace(order.CustomerID, "'", "''") & "'")
                                            ElseIf Not String.IsNullOrEmpty(order.CustomerID) AndAlso lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") Then
                                            Else
                                                RaiseEvent Message("Kundennummer zu GLN " & order.CustomerID & " im Adresszusatz/Kunde nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                er = True
                                            End If
                                    End Select
                                End If
                            End If
                        End If

                    Case "PCD"
                        ' PCD works on the whole order, while PIA, PRI and QTY update only the
                        ' current item.
                        order = PCD(s, order)
                    Case "PIA"
                        aktIValue = PIA(s, aktIValue)
                    Case "PRI"
                        aktIValue = PRI(s, aktIValue)
                    Case "QTY"
                        aktIValue = QTY(s, aktIValue)
                    Case "RFF"
                        ' With OrderRFFAFFChk on, the reference text from RFF with True goes into
                        ' OrderInfoVor and also into the selected free field, ending with ";".
                        ' With it off, only OrderInfoVor receives the text from RFF with False. In
                        ' both cases the first reference sets OrderInfoVor and later ones are
                        ' added on a new line.
                        If selectedProfile.OrderRFFAFFChk Then
                            If String.IsNullOrEmpty(order.OrderInfoVor) Then
                                order.OrderInfoVor = RFF(s, True)
                            Else
                                order.OrderInfoVor &= vbNewLine & RFF(s, True)
                            End If
                            Select Case selectedProfile.OrderRFFAFFFreifeld
                                Case 1
                                    order.OrderInfo &= RFF(s, True) & ";"
                                Case 2
                                    order.OrderInfo2 &= RFF(s, True) & ";"
                                Case 3
                                    order.OrderInfo3 &= RFF(s, True) & ";"
                                Case 4
                                    order.OrderInfo4 &= RFF(s, True) & ";"
                                Case 5
                                    order.OrderInfo5 &= RFF(s, True) & ";"
                                Case 6
                                    order.OrderInfo6 &= RFF(s, True) & ";"
                            End Select
                        Else
                            If String.IsNullOrEmpty(order.OrderInfoVor) Then
                                order.OrderInfoVor = RFF(s, False)
                            Else
                                order.OrderInfoVor &= vbNewLine & RFF(s, False)
                            End If
                        End If

                        ' For an ACD reference, the collective order number overwrites the free
                        ' field selected by OrderSammelbestellnummerFreifeld. This setting is
                        ' compared as text "1" to "6".
                        If GetC(s, 2, 0) = "ACD" Then
                            Select Case selectedProfile.OrderSammelbestellnummerFreifeld
                                Case "1"
                                    order.OrderInfo = GetC(s, 2, 1)
                                Case "2"
                                    order.OrderInfo2 = GetC(s, 2, 1)
                                Case "3"
                                    order.OrderInfo3 = GetC(s, 2, 1)
                                Case "4"
                                    order.OrderInfo4 = GetC(s, 2, 1)
                                Case "5"
                                    order.OrderInfo5 = GetC(s, 2, 1)
                                Case "6"
                                    order.OrderInfo6 = GetC(s, 2, 1)
                            End Select
                        End If

                        ' When orders are merged by Auftragsnummer, the original BGM number is
                        ' kept as a text position and as the item prefix before the ID is
                        ' replaced. Example: BGM "A1" followed by ACD "S9" gives a position
                        ' "Teilbestellung :A1", the prefix "A1:" and the ID "S9".
                        If GetC(s, 2, 0) = "ACD" And selectedProfile.OrdersZusammenfassen And selectedProfile.OrdersZusammenfassenUeber = Profile.ZusammenfassenAuftraege.Auftragsnummer Then

                            Dim it As New IPlugin.Item
                            it.PosTyp = IPlugin.PosTyp.Textposition
                            it.Desc = "Teilbestellung :" & order.ID
                            ' Desc and teilbestellPrefix must read order.ID before the next line replaces it
                            ' with the collective number. The teilbestellPrefix is passed to every later
                            ' LIN.
                            teilbestellPrefix = order.ID & ":"
                            order.Items.Add(it)
                            order.ID = GetC(s, 2, 1)

                        End If

                    Case "TDT"
                        ' TDT always overwrites the shipping method, while TOD fills it only when
                        ' it is still empty. A TDT value therefore wins over TOD whichever comes
                        ' first.
                        order.OrderLieferart = TDT(s)
                    Case "TOD"
                        If String.IsNullOrEmpty(order.OrderLieferart) Then order.OrderLieferart = TOD(s)
                    Case "UNB"
                        Try
                            ' The EDI order type is read from the first component of s(8). Any
                            ' exception while reading it, such as a short UNB, is ignored and the
                            ' type stays unset.
                            order.OrderInternalInfo.EDIOrderType = s(8)(0)
                        Catch ex As Exception

                        End Try

                    ' These tags are recognized but carry nothing used here, so they are skipped
                    ' without error.
                    Case "ALI", "CNT", "CPS", "GIN", "LOC", "MEA", "MOA", "PAC", "PAT", "PCI", "TAX", "UNS", "UNT"

                    Case Else
                        ' Any tag not listed above marks the parse as failed and logs the tag from
                        ' s(1)(0). The check below then returns Nothing.
                        er = True
                        RaiseEvent Message("unbekannter Key '" & s(1)(0) & "' in Datei enthalten", "", frmTransferImport.LogIcons.Error)
                End Select
            Else
                er = True
                RaiseEvent Message("Collection ist leer", "", frmTransferImport.LogIcons.Error)
            End If
            ' The order is abandoned as soon as any segment has set er, and no partial order is
            ' returned.
            If er Then Return Nothing
        Next

        ' The last item has no LIN or ALC after it, so it is flushed here by the same merge rule
        ' as LIN, with a matching ItemNo and Charge. Only this flush sets PosTyp to Standard
        ' explicitly.
        If aktIValue.OrderQuantity > 0 Then
            aktIValue.PosTyp = IPlugin.PosTyp.Standard
            If selectedProfile.EDIEinzelpreisAusLexware Then
                aktIValue.EinzelpreisAusLexware = True
            Else
                aktIValue.EinzelpreisAusLexware = False
            End If
            Dim added As Boolean = False
            Dim addColl As New Collection
            Dim aktIValue2 As IPlugin.Item
            If selectedProfile.ItemsZusammenfassen Then
                For Each it As IPlugin.Item In order.Items
                    aktIValue2 = it
                    If aktIValue2.ItemNo = aktIValue.ItemNo And Not String.IsNullOrEmpty(aktIValue.ItemNo) And aktIValue.Charge = aktIValue2.Charge Then
                        aktIValue2.OrderQuantity += aktIValue.OrderQuantity
                        added = True
                    End If
                    addColl.Add(aktIValue2)
                Next
            End If
            If Not added Then
                order.Items.Add(aktIValue)
            Else
                order.Items = addColl
            End If
        End If

        ' The order type is set here, after the loop, so the Rechnungskorrektur check inside the
        ' NAD handling sees whatever value the order held before.
        order.Ordertype = IPlugin.Ordertype.AuswahlCombobox

        ' The final order ID is written in front as "B:<ID>;", after any ACD replacement. With
        ' "S9" and free field 2, OrderInfo2 becomes "B:S9;" followed by its earlier references.
        ' Free-field values outside 1 to 6 add nothing.
        If selectedProfile.OrderRFFAFFChk Then
            Select Case selectedProfile.OrderRFFAFFFreifeld
                Case 1
                    order.OrderInfo = "B:" & order.ID & ";" & order.OrderInfo
                Case 2
                    order.OrderInfo2 = "B:" & order.ID & ";" & order.OrderInfo2
                Case 3
                    order.OrderInfo3 = "B:" & order.ID & ";" & order.OrderInfo3
                Case 4
                    order.OrderInfo4 = "B:" & order.ID & ";" & order.OrderInfo4
                Case 5
                    order.OrderInfo5 = "B:" & order.ID & ";" & order.OrderInfo5
                Case 6
                    order.OrderInfo6 = "B:" & order.ID & ";" & order.OrderInfo6
            End Select
        Else
            order.OrderInfoVor = "B:" & order.ID & ";" & order.OrderInfoVor
        End If

        ' Under special code 1026, the ID keeps only the part after its first dot, so "12.34.5"
        ' becomes "34.5". This runs after the "B:" prefix, so the free field still shows the full
        ' ID.
        If selectedProfile.SpecialCode.Contains("1026") Then
            If order.ID.Contains(".") Then
                order.ID = Split(order.ID, ".", 2)(1)
            End If
        End If

        Return order

    End Function

End Class
