' Reads a file of fixed-width 128-character text records and turns it into IPlugin.Order objects,
' each with IPlugin.Item lines. Open must run first to set the shared stream; ImportOrders then
' reads it all, groups the lines per order by their three-digit record code, and passes each group
' to GetOrder. GetOrder and GetOrderItem use the settings in selectedProfile to decide which
' fields fill which order and item properties, and GetValue cuts each field out of its record at a
' fixed offset. Errors are reported through the Message event and by setting the shared er flag;
' close releases the stream afterwards.
Imports System.IO
Public Class EDIVDA
    ''' <summary>
    ''' Reader opened by Open and emptied in one pass by ImportOrders; it stays Nothing until Open
    ''' succeeds.
    ''' </summary>
    Private stream As StreamReader

    ''' <summary>
    ''' Log channel for the import window; every call in this class passes an empty string as the
    ''' second argument.
    ''' </summary>
    Event Message(text As String, zeile As String, icon As frmTransferImport.LogIcons)

    Public Enum Zusammenfassen
        Kundennummer = 0
        Email = 1
        Auftragsnummer = 2
        Bestellnummer = 3
        Adresse = 4
        Debitorennummer = 5
    End Enum

    ''' <summary>
    ''' Each value equals the three-character prefix of a record line, which lets GetValue compare a
    ''' line's first three characters directly against it.
    ''' </summary>
    Public Enum Recordtypes
        Type_511 = 511
        Type_512 = 512
        Type_513 = 513
        Type_514 = 514
        Type_518 = 518
        Type_519 = 519
    End Enum

    ''' <summary>
    ''' Positions 0 to 5 of a record-type choice, as stored in the profile's Idx settings; GetValue
    ''' translates a position into the matching Recordtypes code.
    ''' </summary>
    Public Enum CombotToRecordtypes
        Type_511 = 0
        Type_512 = 1
        Type_513 = 2
        Type_514 = 3
        Type_518 = 4
        Type_519 = 5
    End Enum

    ''' <summary>
    ''' Profile LIdx settings are cast to this enum by position, so a value's ordinal is the stored
    ''' setting: AccountCoding is 0, Acquisitiondate is 1, and so on. Inserting, removing or
    ''' reordering members shifts every stored index. The CallOffDate members sort as text (1, 10 to
    ''' 13, then 2 to 9), while the Calloffquantity members run 1 to 13.
    ''' </summary>
    Public Enum itemtypes
        AccountCoding
        Acquisitiondate
        ArticleNumberOrderer
        ArticlenumberSupplier
        Blanks
        CallOffDate1
        CallOffDate10
        CallOffDate11
        CallOffDate12
        CallOffDate13
        CallOffDate2
        CallOffDate3
        CallOffDate4
        CallOffDate5
        CallOffDate6
        CallOffDate7
        CallOffDate8
        CallOffDate9
        Calloffquantity1
        Calloffquantity2
        Calloffquantity3
        Calloffquantity4
        Calloffquantity5
        Calloffquantity6
        Calloffquantity7
        Calloffquantity8
        Calloffquantity9
        Calloffquantity10
        Calloffquantity11
        Calloffquantity12
        Calloffquantity13
        CodeofOrderer
        ContractualPurchaseOrderNumber
        Cumulatedreceipts
        CustomerNumber
        CustomerPlant
        DeliveryCallOffdateNEW
        DeliveryCallOffdateOLD
        DeliveryCallOffnumberNEW
        DeliveryCallOffnumberOLD
        DeliverycalloffText1
        DeliverycalloffText2
        DeliverycalloffText3
        DeliveryInterval
        Deliverynotedate
        Deliverynotenumber
        Identificationuse
        Materialrelease
        ProductionRelease
        Quantityoflastconsignment
        RecordType
        RecordType511
        RecordType512
        RecordType513
        RecordType514
        RecordType517
        RecordType518
        RecordType519
        SupplierNumber
        Transmissiondate
        TransmissionNumberNew
        TransmissionNumberOld
        UnitofQuantity
        UnloadingPoint
        VersionNumber
        WarehouseLocation
    End Enum

    ''' <summary>
    ''' Prepares the shared stream for ImportOrders and returns False, instead of throwing, when the
    ''' reader cannot be created, for example when the path does not exist.
    ''' </summary>
    Public Function Open(path As String) As Boolean
        Try
            ' License type "2" reads the file as UTF-8 and any other type uses the system default
            ' code page; because the last argument is True, a byte order mark in the file takes
            ' precedence over either choice.
            If lic.License.LicenseType = CStr(2) Then
                ' UTF8
                stream = New StreamReader(path, System.Text.Encoding.UTF8, True)
            Else
                ' Default
                stream = New StreamReader(path, System.Text.Encoding.Default, True)
            End If
        Catch ex As Exception
            ' A failed open leaves stream unchanged, so ImportOrders and close must not be called
            ' after a False result.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Standalone full-file read with the same encoding rule as Open; it uses its own reader and
    ''' neither touches nor needs the shared stream. It returns Nothing when the file cannot be
    ''' opened.
    ''' </summary>
    Public Function ReadStream(path As String) As String
        Dim _reader As StreamReader
        Try
            If lic.License.LicenseType = CStr(2) Then
                ' UTF8
                _reader = New StreamReader(path, System.Text.Encoding.UTF8, True)
            Else
                ' Default
                _reader = New StreamReader(path, System.Text.Encoding.Default, True)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        ' The function name doubles as the result variable here; the reader is closed before
        ' returning so the file is not left locked.
        ReadStream = _reader.ReadToEnd()
        _reader.Close()

        Return ReadStream
    End Function

    ''' <summary>
    ''' Closes the reader created by Open; it must follow a successful Open.
    ''' </summary>
    Public Sub close()
        stream.Close()
    End Sub

    ''' <summary>
    ''' Reads the whole opened file and groups its lines into orders. It returns a Collection of
    ''' IPlugin.Order, or Nothing after logging an error and setting er, when reading fails, a line
    ''' has the wrong length, grouping throws, or no order is found.
    ''' </summary>
    Public Function ImportOrders() As Collection
        Dim result As String
        Dim orderstring As String = String.Empty
        Try
            ' The full text is kept in result because Get519 scans it again later, once for each
            ' order boundary.
            result = stream.ReadToEnd
        Catch ex As Exception
            RaiseEvent Message("Vorbereitung der Daten fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
            er = True
            Return Nothing
        End Try

        Dim recordGroup As New Collection
        Dim recordGroups As New Collection
        ' Lines are split on CR+LF only; a file with bare LF line ends arrives as one long line
        ' and stops at the length check below.
        For Each zeile As String In Split(result, vbCrLf)
            ' Empty lines, such as the one after a final CR+LF, are skipped. Any other length but
            ' 128 ends the whole import at once, before any order is built.
            If zeile.Length <> 128 And zeile.Length > 0 Then
                RaiseEvent Message("Prüfung der Daten fehlgeschlagen, Datensatzlänge weicht ab", "", frmTransferImport.LogIcons.Error)
                er = True
                Return Nothing
            End If
            If zeile.Length = 128 Then
                Try
                    ' Inside one group each record code is used as a Collection key, and adding
                    ' the same key twice throws. A group that receives, for example, two 513 lines
                    ' therefore lands in the catch below and stops the import.
                    Select Case zeile.Substring(0, 3)
                        ' A 511 line is only remembered here. It is copied into the group when the
                        ' next 512 arrives, so one 511 heads every order that follows it until
                        ' another 511 replaces it.
                        Case "511"
                            orderstring = zeile
                        Case "512"
                            ' A 512 starts a new order. If the current group already holds lines,
                            ' it is closed first and stored, because that group was never closed
                            ' by a 519 of its own.
                            If recordGroup.Count > 0 Then
                                ' Get519 searches the whole file, not the current group, so the
                                ' closed group receives the first 519 line in the file when that
                                ' line has the full 128 characters.
                                If Get519(result).Length = 128 Then
                                    recordGroup.Add(Get519(result), "519")
                                End If
                                recordGroups.Add(recordGroup)
                                recordGroup = New Collection
                            End If

                            ' Every group therefore begins with the remembered 511 line under key
                            ' "511", followed by its 512 line.
                            recordGroup.Add(orderstring, "511")
                            recordGroup.Add(zeile, "512")

                        Case "513"
                            recordGroup.Add(zeile, "513")
                        Case "514"
                            recordGroup.Add(zeile, "514")
                        Case "518"
                            recordGroup.Add(zeile, "518")
                        ' A 519 closes the current group, but only when that group has content. A
                        ' 519 with no group open is ignored, which keeps an empty group out of the
                        ' results.
                        Case "519"
                            If recordGroup.Count > 0 Then
                                recordGroup.Add(zeile, "519")
                                recordGroups.Add(recordGroup)
                                recordGroup = New Collection
                            End If
                        ' Other codes, such as 517, are passed over and do not appear in any
                        ' group.
                        Case Else

                    End Select

                Catch ex As Exception
                    ' The message includes the exception text, for instance the duplicate-key
                    ' error from Collection.Add.
                    RaiseEvent Message("Sortieren der Daten fehlgeschlagen, " & ex.Message, "", frmTransferImport.LogIcons.Error)
                    er = True
                    Return Nothing
                End Try
            End If
        Next
        ' Only groups closed by a 519 or by a following 512 are counted; lines after the last of
        ' those points are not added to recordGroups. The count only decides the wording: one
        ' order uses the singular, and zero ends the import with er set.
        If recordGroups.Count > 1 Then
            RaiseEvent Message(recordGroups.Count & " Aufträge erkannt", "", frmTransferImport.LogIcons.Info)
        ElseIf recordGroups.Count = 1 Then
            RaiseEvent Message(recordGroups.Count & " Auftrag erkannt", "", frmTransferImport.LogIcons.Info)
        Else
            RaiseEvent Message("keinen Auftrag erkannt, Import wird beendet", "", frmTransferImport.LogIcons.Info)
            er = True
            Return Nothing
        End If

        ' Each group becomes one order, in file order.
        Dim res As New Collection
        For Each c As Collection In recordGroups
            Dim CurrentOrder As Object = GetOrder(c)

            If CurrentOrder IsNot Nothing Then
                res.Add(CurrentOrder)
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Builds one order from a group whose lines are keyed by record code. Each header field is
    ''' filled only when its Chk flag is set in selectedProfile. The matching Idx setting picks the
    ''' record type by position, and the LIdx setting picks the field within that record, both as
    ''' positions in the enums above.
    ''' </summary>
    Private Function GetOrder(col As Collection) As IPlugin.Order
        Dim CurrentOrder As New IPlugin.Order
        CurrentOrder.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        CurrentOrder.Items = New Collection
        ' If a profile pairs a record type with a field that type does not contain, GetValue logs
        ' "Item Type unbekannt", sets er and returns an empty string. The order is still built
        ' with that property blank.
        If selectedProfile.OrderClientIdChk Then
            CurrentOrder.CustomerID = GetValue(col, CType(selectedProfile.OrderClientIdIdx, CombotToRecordtypes), CType(selectedProfile.OrderClientIdZIdx, itemtypes))
        End If
        If selectedProfile.OrderIDChk Then
            CurrentOrder.ID = GetValue(col, CType(selectedProfile.OrderIDIdx, CombotToRecordtypes), CType(selectedProfile.OrderIDLIdx, itemtypes))
        End If
        If selectedProfile.OrderInfoChk Then
            CurrentOrder.OrderInfo = GetValue(col, CType(selectedProfile.OrderInfoIdx, CombotToRecordtypes), CType(selectedProfile.OrderInfoLIdx, itemtypes))
        End If
        If selectedProfile.OrderInfo2Chk Then
            CurrentOrder.OrderInfo2 = GetValue(col, CType(selectedProfile.OrderInfo2Idx, CombotToRecordtypes), CType(selectedProfile.OrderInfo2LIdx, itemtypes))
        End If
        If selectedProfile.OrderInfo3Chk Then
            CurrentOrder.OrderInfo3 = GetValue(col, CType(selectedProfile.OrderInfo3Idx, CombotToRecordtypes), CType(selectedProfile.OrderInfo3LIdx, itemtypes))
        End If
        If selectedProfile.OrderInfo4Chk Then
            CurrentOrder.OrderInfo4 = GetValue(col, CType(selectedProfile.OrderInfo4Idx, CombotToRecordtypes), CType(selectedProfile.OrderInfo4LIdx, itemtypes))
        End If
        If selectedProfile.OrderInfo5Chk Then
            CurrentOrder.OrderInfo5 = GetValue(col, CType(selectedProfile.OrderInfo5Idx, CombotToRecordtypes), CType(selectedProfile.OrderInfo5LIdx, itemtypes))
        End If
        If selectedProfile.OrderInfo6Chk Then
            CurrentOrder.OrderInfo6 = GetValue(col, CType(selectedProfile.OrderInfo6Idx, CombotToRecordtypes), CType(selectedProfile.OrderInfo6LIdx, itemtypes))
        End If

        ' Call-off slots 1 to 5 come from the 513 record. Each slot is built twice, once for the
        ' Nothing test and once for the item that is added, so any message GetValue raises for a
        ' slot is logged twice.
        If GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity1) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity1))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity2) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity2))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity3) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity3))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity4) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity4))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity5) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_513, itemtypes.Calloffquantity5))
        End If

        ' Slots 6 to 13 come from the 514 record. When a group has no 514 line, GetValue returns
        ' an empty string, its Val is 0, and no items are added for these slots.
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity6) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity6))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity7) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity7))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity8) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity8))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity9) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity9))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity10) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity10))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity11) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity11))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity12) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity12))
        End If
        If GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity13) IsNot Nothing Then
            CurrentOrder.Items.Add(GetOrderItem(col, CombotToRecordtypes.Type_514, itemtypes.Calloffquantity13))
        End If
        Return CurrentOrder
    End Function

    ''' <summary>
    ''' Returns a new IPlugin.Item for one call-off slot, or Nothing when the slot's quantity is not
    ''' above 0. The return value and res are untyped, so the property assignments below are
    ''' resolved at run time.
    ''' </summary>
    Private Function GetOrderItem(col As Object, CombotToRecordtype As CombotToRecordtypes, itemtype As itemtypes)
        Dim res As Object
        ' Gibt es eine Menge
        If Val(GetValue(col, CombotToRecordtype, itemtype)) > 0 Then
            res = New IPlugin.Item

            ' Item number and unit come from the fields chosen in the profile, so every item of
            ' the same order receives the same values from the group's records.
            If selectedProfile.OrderItemNoChk Then
                res.ItemNo = GetValue(col, CType(selectedProfile.OrderItemNoIdx, CombotToRecordtypes), CType(selectedProfile.OrderItemNoLIdx, itemtypes))
            End If
            If selectedProfile.ItemEinheitChk Then
                res.Einheit = GetValue(col, CType(selectedProfile.ItemEinheitIdx, CombotToRecordtypes), CType(selectedProfile.ItemEinheitLIdx, itemtypes))
            End If
            ' The quantity is re-read and converted with Val in the same way as in the test above.
            res.OrderQuantity = Val(GetValue(col, CombotToRecordtype, itemtype))
            ' Each quantity slot takes its date from the CallOffDate field with the same number,
            ' read from the same record type the quantity came from.
            Select Case itemtype
                Case itemtypes.Calloffquantity1
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate1)))
                Case itemtypes.Calloffquantity2
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate2)))
                Case itemtypes.Calloffquantity3
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate3)))
                Case itemtypes.Calloffquantity4
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate4)))
                Case itemtypes.Calloffquantity5
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate5)))
                Case itemtypes.Calloffquantity6
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate6)))
                Case itemtypes.Calloffquantity7
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate7)))
                Case itemtypes.Calloffquantity8
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate8)))
                Case itemtypes.Calloffquantity9
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate9)))
                Case itemtypes.Calloffquantity10
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate10)))
                Case itemtypes.Calloffquantity11
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate11)))
                Case itemtypes.Calloffquantity12
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate12)))
                Case itemtypes.Calloffquantity13
                    res.itemDeliverydate = CDate(DateFormat(GetValue(col, CombotToRecordtype, itemtypes.CallOffDate13)))
            End Select
            Return res
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Turns a six-character year-month-day field into "20" plus the two-digit year, then month and
    ''' day, joined with dots. A field that is not six characters long, or not a valid date, such as
    ''' "000000" with month 00, yields today's date as "yyyy-MM-dd". The caller's CDate therefore
    ''' always receives a string that parses, and a missing or bad call-off date silently becomes
    ''' today.
    ''' </summary>
    Private Function DateFormat(src As String) As String
        If src.Length = 6 AndAlso IsDate("20" & src.Substring(0, 2) & "." & src.Substring(2, 2) & "." & src.Substring(4, 2)) Then
            Return "20" & src.Substring(0, 2) & "." & src.Substring(2, 2) & "." & src.Substring(4, 2)
        Else
            Return Now.ToString("yyyy-MM-dd")
        End If

    End Function
    ''' <summary>
    ''' Finds the group's line for the chosen record type and cuts one field from it at a fixed,
    ''' zero-based offset, then trims it. The result is an empty string when the group has no line
    ''' of that type, or when the type has no such field; the second case also logs a message and
    ''' sets er.
    ''' </summary>
    Private Function GetValue(col As Object, CombotToRecordtype As CombotToRecordtypes, item As itemtypes) As String
        Dim Recordtype As Recordtypes
        Dim row As String = ""
        ' Translates a list position into a record code: position 2, for example, becomes 513.
        Select Case CombotToRecordtype
            Case CombotToRecordtypes.Type_511
                Recordtype = Recordtypes.Type_511
            Case CombotToRecordtypes.Type_512
                Recordtype = Recordtypes.Type_512
            Case CombotToRecordtypes.Type_513
                Recordtype = Recordtypes.Type_513
            Case CombotToRecordtypes.Type_514
                Recordtype = Recordtypes.Type_514
            Case CombotToRecordtypes.Type_518
                Recordtype = Recordtypes.Type_518
            Case CombotToRecordtypes.Type_519
                Recordtype = Recordtypes.Type_519
        End Select
        ' Only the first line with a matching prefix is used. Within a group that line is unique
        ' anyway, because the Collection keys cannot repeat.
        For Each line As String In col
            If line.Substring(0, 3) = Recordtype Then
                row = line
                Exit For
            End If

        Next

        ' A missing record type yields an empty string without any message, for example a 514
        ' lookup in an order that only has a 513.
        If String.IsNullOrEmpty(row) Then
            Return ""
        End If
        ' Every offset plus its length stays within 128 characters (the furthest field ends at
        ' 125), so a row that passed the length check in ImportOrders cannot cause an out-of-range
        ' Substring.
        Select Case Recordtype
            Case Recordtypes.Type_511
                Select Case item
                    Case itemtypes.CustomerNumber
                        ' Substring(5, 9) takes characters 6 to 14 of the line; the first five
                        ' characters are not read as a field in any record type.
                        GetValue = row.Substring(5, 9)
                    Case itemtypes.SupplierNumber
                        GetValue = row.Substring(14, 9)
                    Case itemtypes.TransmissionNumberOld
                        GetValue = row.Substring(23, 5)
                    Case itemtypes.TransmissionNumberNew
                        GetValue = row.Substring(28, 5)
                    Case itemtypes.Transmissiondate
                        GetValue = row.Substring(33, 6)
                    Case Else
                        ' An unknown field still reaches the Trim at the end, so callers receive
                        ' an empty string rather than an exception.
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select

            Case Recordtypes.Type_512
                Select Case item
                    Case itemtypes.CustomerPlant
                        GetValue = row.Substring(5, 3)
                    Case itemtypes.DeliveryCallOffnumberNEW
                        GetValue = row.Substring(8, 9)
                    Case itemtypes.DeliveryCallOffdateNEW
                        GetValue = row.Substring(17, 6)
                    Case itemtypes.DeliveryCallOffnumberOLD
                        GetValue = row.Substring(23, 9)
                    Case itemtypes.DeliveryCallOffdateOLD
                        GetValue = row.Substring(32, 6)
                    Case itemtypes.ArticleNumberOrderer
                        GetValue = row.Substring(38, 22)
                    Case itemtypes.ArticlenumberSupplier
                        GetValue = row.Substring(60, 22)
                    Case itemtypes.ContractualPurchaseOrderNumber
                        GetValue = row.Substring(82, 12)
                    Case itemtypes.UnloadingPoint
                        GetValue = row.Substring(94, 5)
                    Case itemtypes.CodeofOrderer
                        GetValue = row.Substring(99, 4)
                    Case itemtypes.UnitofQuantity
                        GetValue = row.Substring(103, 2)
                    Case itemtypes.DeliveryInterval
                        GetValue = row.Substring(105, 1)
                    Case itemtypes.ProductionRelease
                        GetValue = row.Substring(106, 1)
                    Case itemtypes.Materialrelease
                        GetValue = row.Substring(107, 1)
                    Case itemtypes.Identificationuse
                        GetValue = row.Substring(108, 1)
                    Case itemtypes.AccountCoding
                        GetValue = row.Substring(109, 7)
                    Case itemtypes.WarehouseLocation
                        GetValue = row.Substring(116, 7)
                    Case Else
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select

            Case Recordtypes.Type_513
                Select Case item
                    Case itemtypes.Acquisitiondate
                        GetValue = row.Substring(5, 6)
                    Case itemtypes.Deliverynotenumber
                        GetValue = row.Substring(11, 8)
                    Case itemtypes.Deliverynotedate
                        GetValue = row.Substring(19, 6)
                    Case itemtypes.Quantityoflastconsignment
                        GetValue = row.Substring(25, 12)
                    Case itemtypes.Cumulatedreceipts
                        GetValue = row.Substring(37, 10)
                    Case itemtypes.CallOffDate1
                        GetValue = row.Substring(47, 6)
                    Case itemtypes.Calloffquantity1
                        GetValue = row.Substring(53, 9)
                    Case itemtypes.CallOffDate2
                        GetValue = row.Substring(62, 6)
                    Case itemtypes.Calloffquantity2
                        GetValue = row.Substring(68, 9)
                    Case itemtypes.CallOffDate3
                        GetValue = row.Substring(77, 6)
                    Case itemtypes.Calloffquantity3
                        GetValue = row.Substring(83, 9)
                    Case itemtypes.CallOffDate4
                        GetValue = row.Substring(92, 6)
                    Case itemtypes.Calloffquantity4
                        GetValue = row.Substring(98, 9)
                    Case itemtypes.CallOffDate5
                        GetValue = row.Substring(107, 6)
                    Case itemtypes.Calloffquantity5
                        GetValue = row.Substring(113, 9)

                    Case Else
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select

            Case Recordtypes.Type_514
                Select Case item
                    Case itemtypes.CallOffDate6
                        GetValue = row.Substring(5, 6)
                    Case itemtypes.Calloffquantity6
                        GetValue = row.Substring(11, 9)
                    Case itemtypes.CallOffDate7
                        GetValue = row.Substring(20, 6)
                    Case itemtypes.Calloffquantity7
                        GetValue = row.Substring(26, 9)
                    Case itemtypes.CallOffDate8
                        GetValue = row.Substring(35, 6)
                    Case itemtypes.Calloffquantity8
                        GetValue = row.Substring(41, 9)
                    Case itemtypes.CallOffDate9
                        GetValue = row.Substring(50, 6)
                    Case itemtypes.Calloffquantity9
                        GetValue = row.Substring(56, 9)
                    Case itemtypes.CallOffDate10
                        GetValue = row.Substring(65, 6)
                    Case itemtypes.Calloffquantity10
                        GetValue = row.Substring(71, 9)
                    Case itemtypes.CallOffDate11
                        GetValue = row.Substring(80, 6)
                    Case itemtypes.Calloffquantity11
                        GetValue = row.Substring(86, 9)
                    Case itemtypes.CallOffDate12
                        GetValue = row.Substring(95, 6)
                    Case itemtypes.Calloffquantity12
                        GetValue = row.Substring(101, 9)
                    Case itemtypes.CallOffDate13
                        GetValue = row.Substring(110, 6)
                    Case itemtypes.Calloffquantity13
                        GetValue = row.Substring(116, 9)

                    Case Else
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select

            ' A 518 line holds three 40-character text fields, at offsets 5, 45 and 85.
            Case Recordtypes.Type_518
                Select Case item
                    Case itemtypes.DeliverycalloffText1
                        GetValue = row.Substring(5, 40)
                    Case itemtypes.DeliverycalloffText2
                        GetValue = row.Substring(45, 40)
                    Case itemtypes.DeliverycalloffText3
                        GetValue = row.Substring(85, 40)
                    Case Else
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select

            ' The 519 line holds seven 7-character fields, one for each of the record codes 511,
            ' 512, 513, 514, 517, 518 and 519 in that order.
            Case Recordtypes.Type_519
                Select Case item
                    Case itemtypes.RecordType511
                        GetValue = row.Substring(5, 7)
                    Case itemtypes.RecordType512
                        GetValue = row.Substring(12, 7)
                    Case itemtypes.RecordType513
                        GetValue = row.Substring(19, 7)
                    Case itemtypes.RecordType514
                        GetValue = row.Substring(26, 7)
                    Case itemtypes.RecordType517
                        GetValue = row.Substring(33, 7)
                    Case itemtypes.RecordType518
                        GetValue = row.Substring(40, 7)
                    Case itemtypes.RecordType519
                        GetValue = row.Substring(47, 7)
                    Case Else
                        RaiseEvent Message("Item Type unbekannt", "", frmTransferImport.LogIcons.Error)
                        er = True
                        GetValue = ""
                End Select
            Case Else
                RaiseEvent Message("Record Type unbekannt", "", frmTransferImport.LogIcons.Error)
                er = True
                GetValue = ""
        End Select
        ' Fixed-width fields are padded, so trimming strips blanks; an all-blank field becomes an
        ' empty string, which Val in GetOrderItem treats as 0.
        GetValue = GetValue.Trim
    End Function

    ''' <summary>
    ''' Returns the first line in the entire text that starts with "519", or an empty string when
    ''' there is none. It is used as the closing record for a group that ended at the next 512.
    ''' </summary>
    Private Function Get519(src As String) As String
        ' Get519Record
        For Each zeile As String In Split(src, vbCrLf)
            If zeile.StartsWith("519") Then
                Get519 = zeile
                Exit Function
            End If
        Next
        Get519 = ""
    End Function


End Class
