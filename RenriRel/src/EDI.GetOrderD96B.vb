' Turns a parsed D96B order message into an Order with its Items, walking the segments once in the
' order given and dispatching on each segment's tag. Header segments write straight into myOrder.
' Line-level segments (QTY, PRI, PIA, IMD, ALC, FTX) enrich a single pending Item, myPos, which is
' committed to myOrder.Items when the next LIN or ALC arrives and again after the loop. Behaviour
' is driven throughout by Main.selectedProfile flags, free-field numbers and SpecialCode entries,
' and customer numbers are resolved with existence and value queries against FK_Kunde and
' FK_Anschrift. Problems are reported through the Message event and by setting Main.er to True,
' and the function returns Nothing whenever Main.er is True at the end.
Imports RenriRel.IPlugin
Imports Renci.SshNet

Partial Public Class EDI

#Region "Strukturdaten"

    ''' <summary>
    ''' Each element of seg is itself a Collection whose element 1 carries the segment tag; absender
    ''' is read only by the WS branch under special code 1026. The return value is either the built
    ''' Order or Nothing, typed as Object.
    ''' </summary>
    Private Function GetOrderD96B(ByVal seg As Collection, ByVal absender As String) As Object
        Dim bgm126Found As Boolean = False

        ' OrderInfo6 starts as an empty string so that the Contains, IndexOf and &= calls made on
        ' it by the NAD and RFF branches have a value to work on.
        Dim myOrder As New Order
        myOrder.OrderInfo6 = ""

        ' myPos is the pending position. It is committed only while its OrderQuantity is above
        ' zero, so this blank starting Item is never added unless a QTY segment gives it a
        ' quantity.
        Dim myPos As New Item
        ' Stays empty until an ACD reference starts a partial order while orders are combined by
        ' order number; it is then handed to every later LIN call.
        Dim teilbestellPrefix As String = ""
        myOrder.Items = New Collection
        For Each segment As Collection In seg
            If segment.Count > 0 Then
                Select Case GetC(segment, 1)
                    Case "ALC"
                        'Rabatte
                        If myPos.OrderQuantity > 0 Then
                            ' Commit step, duplicated in the LIN branch. When ItemsZusammenfassen
                            ' is set, every earlier item with the same non-empty ItemNo takes on
                            ' the pending quantity. For example, an item A with 2 plus a pending A
                            ' with 3 becomes A with 5, and the pending object is not added.
                            Dim foundSameItem As Boolean = False
                            Dim mergedItems As New Collection
                            ' mergedItems collects the same Item objects in the same order, so
                            ' swapping it in for Items keeps the list and keeps the increased
                            ' quantities.
                            If Main.selectedProfile.ItemsZusammenfassen Then
                                For Each oldPos As Item In myOrder.Items
                                    If oldPos.ItemNo = myPos.ItemNo And Not String.IsNullOrEmpty(myPos.ItemNo) Then
                                        oldPos.OrderQuantity += myPos.OrderQuantity
                                        foundSameItem = True
                                    End If
                                    mergedItems.Add(oldPos)
                                Next
                            End If

                            ' The flag is copied onto the pending item before the decision to add
                            ' or merge, so a merged-away position also carries it.
                            If Main.selectedProfile.EDIEinzelpreisAusLexware Then
                                myPos.EinzelpreisAusLexware = True
                            Else
                                myPos.EinzelpreisAusLexware = False
                            End If
                            ' A merged position is dropped rather than appended; otherwise it goes
                            ' to the end of Items.
                            If foundSameItem = False Then
                                myOrder.Items.Add(myPos)
                            Else
                                myOrder.Items = mergedItems
                            End If
                        End If
                        ' Unlike LIN, ALC receives the current position instead of starting a new
                        ' one, so surcharge data is applied to the position that was just
                        ' committed.
                        myPos = ALC(segment, myPos)
                    Case "BGM"
                        ' With special code 1022 the BGM value is stored twice, once as project
                        ' number and once as order ID.
                        If Main.selectedProfile.SpecialCode.Contains("1022") Then
                            myOrder.OrderProjektNr = BGM(segment)
                        End If
                        myOrder.ID = BGM(segment)
                        ' The flag survives for the rest of the message and is read later when an
                        ' ST address arrives.
                        If GetC(segment, 2) = "126" Then
                            bgm126Found = True
                        End If
                    Case "CNT"
                        'Contol

                    Case "CTA"
                        'Abteilung/person
                        If Main.selectedProfile.OrderKontakt = True Then
                            ' The first contact line is assigned and later ones are appended after
                            ' a line break, so OrderInfoVor never starts with an empty line.
                            If String.IsNullOrEmpty(myOrder.OrderInfoVor) Then
                                ' Collections are 1-based, so Count > 2 guarantees that element 3
                                ' exists. The third element is preferred when it has content;
                                ' otherwise the text comes from element 2.
                                If segment.Count > 2 AndAlso Not String.IsNullOrEmpty(GetCList(segment(3), 0, 2)) Then
                                    myOrder.OrderInfoVor = "Kontakt: " & GetCList(segment(3), 0, 2)
                                Else
                                    myOrder.OrderInfoVor = "Kontakt: " & GetCList(segment(2), 0, 2)
                                End If
                            Else
                                If segment.Count > 2 AndAlso Not String.IsNullOrEmpty(GetCList(segment(3), 0, 2)) Then
                                    myOrder.OrderInfoVor &= vbNewLine & "Kontakt: " & GetCList(segment(3), 0, 2)
                                Else
                                    myOrder.OrderInfoVor &= vbNewLine & "Kontakt: " & GetCList(segment(2), 0, 2)
                                End If
                            End If
                        End If
                    Case "COM"
                        If Main.selectedProfile.OrderKontakt = True Then
                            If String.IsNullOrEmpty(myOrder.OrderInfoVor) Then
                                ' When element 2 has nothing at the second argument position, the
                                ' communication text is taken from element 3 instead.
                                If String.IsNullOrEmpty(GetCList(segment(2), 1, 2)) Then
                                    myOrder.OrderInfoVor = "Kommunikation: " & GetCList(segment(3), 0, 2)
                                Else
                                    myOrder.OrderInfoVor = "Kommunikation: " & GetCList(segment(2), 0, 2)
                                End If
                            Else
                                If String.IsNullOrEmpty(GetCList(segment(2), 1, 2)) Then
                                    myOrder.OrderInfoVor &= vbNewLine & "Kommunikation: " & GetCList(segment(3), 0, 2)
                                Else
                                    myOrder.OrderInfoVor &= vbNewLine & "Kommunikation: " & GetCList(segment(2), 0, 2)
                                End If
                            End If
                        End If
                    Case "CUX"
                        ' CUX only sets Main.er, so a flag left by earlier segments is kept.
                        If Not CUX(segment) Then
                            ' Only ever sets the flag to True, so a single failing CUX makes the
                            ' whole order come back as Nothing.
                            Main.er = True
                        End If
                    Case "DTM"
                        'liefer/belegdatum
                        If myPos.OrderQuantity > 0 Then
                            ' A quantity above zero means the date belongs to a position. While no
                            ' item has been committed yet, the order delivery date is first taken
                            ' from qualifier 2 and then from 17 when those give valid dates.
                            If myOrder.Items.Count = 0 Then
                                If IsDate(DTM(segment, "2", myOrder.OrderDeliveryDate)) Then
                                    myOrder.OrderDeliveryDate = DTM(segment, "2", myOrder.OrderDeliveryDate)
                                End If
                                If IsDate(DTM(segment, "17", myOrder.OrderDeliveryDate)) Then
                                    myOrder.OrderDeliveryDate = DTM(segment, "17", myOrder.OrderDeliveryDate)
                                End If
                            End If
                            ' The position date always uses qualifier 2, with the current order
                            ' delivery date passed as the third argument.
                            myPos.itemDeliverydate = DTM(segment, "2", myOrder.OrderDeliveryDate)
                            ' For the first position, the order date follows that position's
                            ' qualifier-2 date. After that it keeps the earliest date: with an
                            ' order date of the 20th and a position date of the 15th, the order
                            ' gets the 15th.
                            If myOrder.Items.Count = 0 Then
                                myOrder.OrderDeliveryDate = DTM(segment, "2", myOrder.OrderDeliveryDate)
                            Else
                                myOrder.OrderDeliveryDate = IIf(myOrder.OrderDeliveryDate < myPos.itemDeliverydate, myOrder.OrderDeliveryDate, myPos.itemDeliverydate)
                            End If

                        Else

                            ' At header level, qualifier 4 is read first and 137 second, each time
                            ' passing the current OrderDate in, so the 137 result is the one kept.
                            myOrder.OrderDate = DTM(segment, "4", myOrder.OrderDate)

                            myOrder.OrderDate = DTM(segment, "137", myOrder.OrderDate)


                            ' Starting from qualifier 2, each of the following lines keeps the
                            ' later of the current value and the value for qualifier 17, 35, 63 or
                            ' 64. If qualifier 2 gives the 10th and 17 gives the 12th, the 12th
                            ' stays.
                            Try
                                'lieferdatum

                                myOrder.OrderDeliveryDate = DTM(segment, "2", myOrder.OrderDeliveryDate)
                                myOrder.OrderDeliveryDate = IIf(myOrder.OrderDeliveryDate > DTM(segment, "17", myOrder.OrderDeliveryDate), myOrder.OrderDeliveryDate, DTM(segment, "17", myOrder.OrderDeliveryDate))
                                myOrder.OrderDeliveryDate = IIf(myOrder.OrderDeliveryDate > DTM(segment, "35", myOrder.OrderDeliveryDate), myOrder.OrderDeliveryDate, DTM(segment, "35", myOrder.OrderDeliveryDate))
                                myOrder.OrderDeliveryDate = IIf(myOrder.OrderDeliveryDate > DTM(segment, "63", myOrder.OrderDeliveryDate), myOrder.OrderDeliveryDate, DTM(segment, "63", myOrder.OrderDeliveryDate))
                                myOrder.OrderDeliveryDate = IIf(myOrder.OrderDeliveryDate > DTM(segment, "64", myOrder.OrderDeliveryDate), myOrder.OrderDeliveryDate, DTM(segment, "64", myOrder.OrderDeliveryDate))
                            Catch ex As Exception
                                ' Any exception in the chain above leaves a delivery date seven
                                ' days from the current time.
                                myOrder.OrderDeliveryDate = Now.AddDays(7)
                            End Try

                            ' The string literal is converted to a date for the comparison, so the
                            ' free-field text is written only for delivery dates after 1 January
                            ' 2000. DeliveryDateFreifeld picks which of the six info fields
                            ' receives it.
                            If Main.selectedProfile.DeliveryDateChk And myOrder.OrderDeliveryDate > "2000-01-01" Then
                                Select Case Main.selectedProfile.DeliveryDateFreifeld
                                    Case 1
                                        ' When component 2 is 616 and component 1 has six
                                        ' characters, the first four are treated as the year and
                                        ' the last two as the week. For example, "202415" becomes
                                        ' "KW 15 2024". Otherwise the computed delivery date is
                                        ' written as dd.MM.yyyy. The same rule repeats for the
                                        ' other five free fields.
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 2
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo2 = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo2 = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 3
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo3 = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo3 = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 4
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo4 = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo4 = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 5
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo5 = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo5 = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                    Case 6
                                        If CDbl(GetC(segment, 2, 2)) = 616 And GetC(segment, 2, 1).Length() = 6 Then
                                            myOrder.OrderInfo6 = "KW " & GetC(segment, 2, 1).Substring(4, 2) & " " & GetC(segment, 2, 1).Substring(0, 4)
                                        Else
                                            myOrder.OrderInfo6 = myOrder.OrderDeliveryDate.ToString("dd.MM.yyyy")
                                        End If
                                End Select
                            End If
                        End If
                    Case "FTX"
                        'freitext
                        If TypeOf FTX(segment, myPos, myOrder) Is Order Then
                            ' FTX is called again for every type check and every assignment, so it
                            ' runs up to four times per segment. Its result replaces the order
                            ' when it is an Order and the position when it is an Item.
                            myOrder = FTX(segment, myPos, myOrder)
                        End If
                        If TypeOf FTX(segment, myPos, myOrder) Is Item Then
                            myPos = FTX(segment, myPos, myOrder)
                        End If
                    Case "IMD"
                        'produkt/verfahren freitext
                        myPos = IMD(segment, myPos)
                    Case "LIN"
                        'ArtikelNr
                        If myPos.OrderQuantity > 0 Then
                            ' Same commit step as in the ALC branch. Here a LIN then starts a
                            ' fresh position, built with the current partial-order prefix.
                            Dim foundSameItem As Boolean = False
                            Dim mergedItems As New Collection
                            If Main.selectedProfile.ItemsZusammenfassen Then
                                For Each oldPos As Item In myOrder.Items
                                    If oldPos.ItemNo = myPos.ItemNo And Not String.IsNullOrEmpty(myPos.ItemNo) Then
                                        oldPos.OrderQuantity += myPos.OrderQuantity
                                        foundSameItem = True
                                    End If
                                    mergedItems.Add(oldPos)
                                Next
                            End If
                            If Main.selectedProfile.EDIEinzelpreisAusLexware Then
                                myPos.EinzelpreisAusLexware = True
                            Else
                                myPos.EinzelpreisAusLexware = False
                            End If
                            If foundSameItem = False Then
                                myOrder.Items.Add(myPos)
                            Else
                                myOrder.Items = mergedItems
                            End If
                        End If
                        ' The committed Item is not touched again, because myPos now refers to the
                        ' new position returned by LIN.
                        myPos = LIN(segment, teilbestellPrefix)
                    Case "MOA"

                    Case "NAD"
                        ''Adressen
                        If Main.selectedProfile.SpecialCode.Contains("1006") Then
                            ' Special code 1006 collects qualifier:GLN pairs in OrderInfo6. If the
                            ' GLN is already present, the first letter of the new qualifier is
                            ' inserted just before the character that precedes the GLN. For
                            ' example, "B:4000;" followed by a DP for 4000 becomes "BD:4000;".
                            If Not String.IsNullOrEmpty(GetC(segment, 3)) AndAlso myOrder.OrderInfo6.Contains(GetC(segment, 3)) Then
                                myOrder.OrderInfo6 = myOrder.OrderInfo6.Insert(myOrder.OrderInfo6.IndexOf(GetC(segment, 3)) - 1, GetC(segment, 2).First)
                            Else
                                ' A new GLN is appended as first qualifier letter, colon, GLN and
                                ' semicolon.
                                myOrder.OrderInfo6 &= GetC(segment, 2).First & ":" & GetC(segment, 3) & ";"
                            End If
                        Else
                            ' Only the ST check requires a non-empty GLN. ST and DP are governed
                            ' by the Warenempfänger profile flag, while UC and SN use the
                            ' Warenendempfänger flag. For each of them, a GLN found in FK_Kunde
                            ' Liefer_Zusatz or Anschrift_Zusatz, or in FK_Anschrift
                            ' Anschrift_Zusatz, passes the order through GetOrderGLN; otherwise an
                            ' error is logged and Main.er is set.
                            If GetC(segment, 2) = "ST" And Main.selectedProfile.OrderGLNWarenempfängerfreifeldChk And Not String.IsNullOrEmpty(GetC(segment, 3)) Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "' OR Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Then
                                    myOrder = GetOrderGLN(myOrder, "ST", segment)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(segment, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If
                            If GetC(segment, 2) = "UC" And Main.selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "' OR Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Then
                                    myOrder = GetOrderGLN(myOrder, "UC", segment)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(segment, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If
                            If GetC(segment, 2) = "SN" And Main.selectedProfile.OrderGLNWarenendempfängerfreifeldChk Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "' OR Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Then
                                    myOrder = GetOrderGLN(myOrder, "SN", segment)
                                Else
                                    RaiseEvent Message("Warenendempfänger zu GLN " & GetC(segment, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If
                            If GetC(segment, 2) = "DP" And Main.selectedProfile.OrderGLNWarenempfängerfreifeldChk Then
                                If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "' OR Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Or Main.lc.CheckExistance("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlLiteralValue(GetC(segment, 3)) & "'") Then
                                    myOrder = GetOrderGLN(myOrder, "DP", segment)
                                Else
                                    RaiseEvent Message("Warenempfänger zu GLN " & GetC(segment, 3) & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                    Main.er = True
                                End If
                            End If
                        End If
                        ' Independently of the GLN lookups above, DP and ST segments always update
                        ' the shipping address.
                        If GetC(segment, 2) = "DP" Then
                            myOrder.ShippingAddress = NAD(segment, "DP", myOrder.ShippingAddress)
                        End If
                        If GetC(segment, 2) = "ST" Then
                            myOrder.ShippingAddress = NAD(segment, "ST", myOrder.ShippingAddress)
                            ' Document code 126 in BGM sets bgm126Found, which makes the ST address
                            ' also appear as text in the header info.
                            If bgm126Found Or Main.selectedProfile.SpecialCode.Contains("1026") And String.IsNullOrEmpty(myOrder.ShippingAddress.MiddleName) Then
                                ' And binds tighter than Or in the condition above. A BGM 126
                                ' document therefore always adds the address text, while special
                                ' code 1026 adds it only when the shipping address has no
                                ' MiddleName. The first address block is assigned; later ones
                                ' follow after a blank line.
                                If String.IsNullOrEmpty(myOrder.OrderInfoVor) Then
                                    myOrder.OrderInfoVor = GenerateAddressText(segment, "Lieferadresse:")
                                Else
                                    myOrder.OrderInfoVor &= vbNewLine & vbNewLine & GenerateAddressText(segment, "Lieferadresse:")
                                End If
                            End If
                        End If
                        ' A configured default customer number replaces the segment-driven
                        ' customer resolution below, and NAD segments then do not update the
                        ' billing address.
                        If Main.selectedProfile.OrderClientIdDefaultChk Then
                            myOrder.CustomerID = Main.selectedProfile.OrderClientIdDefault
                        Else
                            ' The billing party is taken from BY segments, or from IV segments
                            ' when special code 1022 is set. The billing address call runs for
                            ' every NAD segment with that qualifier.
                            Dim billingQualifier As String = "BY"
                            If Main.selectedProfile.SpecialCode.Contains("1022") Then
                                billingQualifier = "IV"
                            End If
                            myOrder.BillingAddress = NAD(segment, billingQualifier, myOrder.BillingAddress)
                            ' WS segments set the customer number in one of three ways: from
                            ' absender under special code 1026, from a 13-character GLN, or from
                            ' whatever value the segment holds.
                            If GetC(segment, 2) = "WS" Then
                                If Main.selectedProfile.SpecialCode.Contains("1026") Then
                                    ' Under 1026, only the first WS sets the customer, and the
                                    ' lookup uses absender rather than the segment's GLN. The GLN
                                    ' and shipping address are then taken from this WS segment.
                                    If String.IsNullOrEmpty(myOrder.CustomerID) Then
                                        myOrder.CustomerID = absender
                                        ' Index 0 keeps the raw value without a lookup. Indexes
                                        ' below 7 also match the numbered column, so index 3
                                        ' searches szUserdefined3. Any higher index searches only
                                        ' Anschrift_Zusatz. A hit replaces the value with
                                        ' KundenNr; a miss logs an error and sets Main.er.
                                        Select Case Main.selectedProfile.OrderClientIdIdx
                                            Case 0
                                            Case Is < 7
                                                If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlLiteralValue(myOrder.CustomerID) & "'") Then
                                                    myOrder.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlLiteralValue(myOrder.CustomerID) & "'")
                                                Else
                                                    RaiseEvent Message("Kundennummer zu GLN " & myOrder.CustomerID & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                    Main.er = True
                                                End If
                                            Case Else
                                                If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "'") Then
                                                    myOrder.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "'")
                                                Else
                                                    RaiseEvent Message("Kundennummer zu GLN " & myOrder.CustomerID & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                                    Main.er = True
                                                End If
                                        End Select
                                        myOrder = GetOrderGLN(myOrder, "WS", segment)
                                        myOrder.ShippingAddress = NAD(segment, "WS", myOrder.ShippingAddress)
                                    End If
                                ElseIf GetC(segment, 3).Length = 13 Then
                                    myOrder.CustomerID = GetC(segment, 3)
                                    billingQualifier = "WS"
                                Else
                                    myOrder.CustomerID = GetC(segment, 3)
                                End If
                            End If
                            ' For the billing party, the GLN in element 3 becomes the customer
                            ' number and is resolved with the same index rules as the 1026 branch.
                            If Main.selectedProfile.OrderClientIdChk And GetC(segment, 2) = billingQualifier Then
                                myOrder.CustomerID = GetC(segment, 3)
                                Select Case Main.selectedProfile.OrderClientIdIdx
                                    Case 0
                                    Case Is < 7
                                        If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlLiteralValue(myOrder.CustomerID) & "'") Then
                                            myOrder.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "' OR szUserdefined" & Main.selectedProfile.OrderClientIdIdx & " = '" & SqlLiteralValue(myOrder.CustomerID) & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & myOrder.CustomerID & " im Kundenfreifeld nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            Main.er = True
                                        End If
                                    Case Else
                                        If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "'") Then
                                            myOrder.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteralValue(myOrder.CustomerID) & "'")
                                        Else
                                            RaiseEvent Message("Kundennummer zu GLN " & myOrder.CustomerID & " im Adresszusatz nicht gefunden", "", frmTransferImport.LogIcons.Error)
                                            Main.er = True
                                        End If
                                End Select
                            End If
                        End If
                    Case "PAT"
                        'Zahlungsbedingungen
                    Case "PCD"
                        'Prozentuale Angabe
                        myOrder = PCD(segment, myOrder)
                    Case "PIA"
                        ''Zusätzliche Produktarchitekturen
                        myPos = PIA(segment, myPos)
                    Case "PRI"
                        'Preisdetails
                        myPos = PRI(segment, myPos)
                    Case "QTY"
                        'Mengenangaben
                        myPos = QTY(segment, myPos)
                    Case "RFF"
                        'Bezug
                        If Main.selectedProfile.OrderRFFAFFChk Then
                            ' With OrderRFFAFFChk each reference goes both into OrderInfoVor and,
                            ' followed by ";", into the chosen free field. Without it, only
                            ' OrderInfoVor receives the other RFF form.
                            If String.IsNullOrEmpty(myOrder.OrderInfoVor) Then
                                myOrder.OrderInfoVor = RFF(segment, True)
                            Else
                                myOrder.OrderInfoVor &= vbNewLine & RFF(segment, True)
                            End If
                            Select Case Main.selectedProfile.OrderRFFAFFFreifeld
                                Case 1
                                    myOrder.OrderInfo &= RFF(segment, True) & ";"
                                Case 2
                                    myOrder.OrderInfo2 &= RFF(segment, True) & ";"
                                Case 3
                                    myOrder.OrderInfo3 &= RFF(segment, True) & ";"
                                Case 4
                                    myOrder.OrderInfo4 &= RFF(segment, True) & ";"
                                Case 5
                                    myOrder.OrderInfo5 &= RFF(segment, True) & ";"
                                Case 6
                                    myOrder.OrderInfo6 &= RFF(segment, True) & ";"
                            End Select
                        Else
                            If String.IsNullOrEmpty(myOrder.OrderInfoVor) Then
                                myOrder.OrderInfoVor = RFF(segment, False)
                            Else
                                myOrder.OrderInfoVor &= vbNewLine & RFF(segment, False)
                            End If
                        End If

                        '---Sammelbestellnummer
                        'AA,IU, ACD
                        If GetC(segment, 2) = "ACD" Then
                            ' The collective order number is assigned rather than appended. If it
                            ' targets the same free field as OrderRFFAFFFreifeld, the references
                            ' gathered there so far are replaced.
                            Select Case Main.selectedProfile.OrderSammelbestellnummerFreifeld
                                Case "1"
                                    myOrder.OrderInfo = GetC(segment, 2, 1)
                                Case "2"
                                    myOrder.OrderInfo2 = GetC(segment, 2, 1)
                                Case "3"
                                    myOrder.OrderInfo3 = GetC(segment, 2, 1)
                                Case "4"
                                    myOrder.OrderInfo4 = GetC(segment, 2, 1)
                                Case "5"
                                    myOrder.OrderInfo5 = GetC(segment, 2, 1)
                                Case "6"
                                    myOrder.OrderInfo6 = GetC(segment, 2, 1)
                            End Select
                        End If
                        ' The text position is built from the old ID before the collective number
                        ' replaces it. teilbestellPrefix then carries the old ID with a colon for the
                        ' following LIN segments.
                        If GetC(segment, 2) = "ACD" And Main.selectedProfile.OrdersZusammenfassen And Main.selectedProfile.OrdersZusammenfassenUeber = Profile.ZusammenfassenAuftraege.Auftragsnummer Then
                            ' The text position is added straight to Items. It therefore appears
                            ' ahead of the still pending myPos, which is committed only at the
                            ' next LIN, at the next ALC or after the loop.
                            Dim textPos As New Item
                            textPos.PosTyp = PosTyp.Textposition
                            textPos.Desc = "Teilbestellung :" & myOrder.ID
                            teilbestellPrefix = myOrder.ID & ":"
                            myOrder.Items.Add(textPos)
                            myOrder.ID = GetC(segment, 2, 1)
                        End If

                    Case "TAX"
                    Case "TDT"
                        ' TDT always overwrites the delivery method, while TOD fills it only when
                        ' it is still empty, so a non-empty TDT value wins whichever segment comes
                        ' first.
                        myOrder.OrderLieferart = TDT(segment)
                    Case "TOD"
                        If String.IsNullOrEmpty(myOrder.OrderLieferart) Then
                            myOrder.OrderLieferart = TOD(segment)
                        End If
                    Case "UNB"
                        'datenaustauschköpfe
                        Try
                            ' Element 8 of the interchange header is taken as the EDI order type.
                            ' If it is missing, the exception is swallowed and the type is left as
                            ' it was.
                            myOrder.OrderInternalInfo.EDIOrderType = segment(8)(0)
                        Catch ex As Exception

                        End Try
                    Case "UNS"


                    Case "UNT"

                    Case "ALI"

                    Case "LOC"

                    Case Else
                        ' Any tag not listed above, including ones that appear only in other
                        ' message versions, rejects the whole order. Tags listed with empty cases
                        ' are accepted without effect.
                        Main.er = True
                        RaiseEvent Message("unbekannter Key '" & segment(1)(0) & "' in Datei enthalten", "", frmTransferImport.LogIcons.Error)
                End Select
            Else
                ' An empty segment is treated as an error rather than skipped.
                Main.er = True
                RaiseEvent Message("Collection ist leer", "", frmTransferImport.LogIcons.Error)
            End If
        Next

        ' Main.er is never reset in this function, so a True value set before the call also yields
        ' Nothing, even for a clean message.
        If Main.er Then
            Return Nothing
        Else
            ' The last pending position has no later LIN or ALC to commit it. It is added here
            ' without the ItemsZusammenfassen merge and is the one commit that sets PosTyp to
            ' Standard.
            If myPos.OrderQuantity > 0 Then
                myPos.PosTyp = PosTyp.Standard
                If Main.selectedProfile.EDIEinzelpreisAusLexware Then
                    myPos.EinzelpreisAusLexware = True
                Else
                    myPos.EinzelpreisAusLexware = False
                End If
                myOrder.Items.Add(myPos)
            End If

            ' Every order leaves here with the order type set to AuswahlCombobox, whatever the
            ' message contained.
            myOrder.Ordertype = Ordertype.AuswahlCombobox

            ' The order ID is put in front as "B:<ID>;". With ID 4711 and free field 2 already
            ' holding "R1;", the field becomes "B:4711;R1;". Without OrderRFFAFFChk, the prefix
            ' goes in front of OrderInfoVor instead.
            If Main.selectedProfile.OrderRFFAFFChk Then
                Select Case Main.selectedProfile.OrderRFFAFFFreifeld
                    Case 1
                        myOrder.OrderInfo = "B:" & myOrder.ID & ";" & myOrder.OrderInfo
                    Case 2
                        myOrder.OrderInfo2 = "B:" & myOrder.ID & ";" & myOrder.OrderInfo2
                    Case 3
                        myOrder.OrderInfo3 = "B:" & myOrder.ID & ";" & myOrder.OrderInfo3
                    Case 4
                        myOrder.OrderInfo4 = "B:" & myOrder.ID & ";" & myOrder.OrderInfo4
                    Case 5
                        myOrder.OrderInfo5 = "B:" & myOrder.ID & ";" & myOrder.OrderInfo5
                    Case 6
                        myOrder.OrderInfo6 = "B:" & myOrder.ID & ";" & myOrder.OrderInfo6
                End Select
            Else
                myOrder.OrderInfoVor = "B:" & myOrder.ID & ";" & myOrder.OrderInfoVor
            End If

            ' This runs after the "B:" prefix was built, so the info fields keep the full ID while
            ' the order ID is shortened.
            If Main.selectedProfile.SpecialCode.Contains("1026") Then
                If myOrder.ID.Contains(".") Then
                    ' Split with a limit of 2 removes everything up to the first dot. For example,
                    ' "12.345.6" becomes "345.6".
                    myOrder.ID = Split(myOrder.ID, ".", 2)(1)
                End If
            End If
            Return myOrder
        End If
    End Function

    ''' <summary>
    ''' Escapes values for the SQL text built above by doubling each apostrophe, so "O'Neil" becomes
    ''' "O''Neil". Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlLiteralValue(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

#End Region

End Class
