' Converts the segments of an EDIFACT message into order and item data. Each handler takes a
' segment split into a Collection, reads its values through GetC, GetCList or GetF, and either
' fills the passed order or item or returns a single extracted value. Unknown qualifier codes are
' reported through the Message event rather than thrown. SearchBySSCC instead reads the files in
' the profile's EDI directory directly, using the class's Open, stream and close members, and
' rebuilds an item for one package number from the segments that follow its GIN segment.
Imports System.IO
Imports RenriRel.frmTransferImport
Imports Renci.SshNet
Imports Sap.Data.SQLAnywhere
Imports RenriRel.frmTransferImport.LogIcons


Partial Public Class EDI


    ''' <summary>
    ''' Copies the party identifier into one of the six OrderInfo fields, chosen by a profile
    ''' setting. Qualifiers DP, ST and WS use one setting, and UC and SN use the other. With any
    ''' other qualifier, or a setting outside 1 to 6, the order is returned unchanged.
    ''' </summary>
    Private Function GetOrderGLN(order As IPlugin.Order, type As String, col As Collection) As IPlugin.Order

        Dim tempcustomfield As Integer

        Select Case type
            Case "DP", "ST", "WS"
                tempcustomfield = selectedProfile.OrderGLNWarenempfängerfreifeld
            Case "UC", "SN"
                tempcustomfield = selectedProfile.OrderGLNWarenendempfängerfreifeld
        End Select

        Select Case tempcustomfield
            Case 1
                order.OrderInfo = GetC(col, 3, 0, -1, "")
            Case 2
                order.OrderInfo2 = GetC(col, 3, 0, -1, "")
            Case 3
                order.OrderInfo3 = GetC(col, 3, 0, -1, "")
            Case 4
                order.OrderInfo4 = GetC(col, 3, 0, -1, "")
            Case 5
                order.OrderInfo5 = GetC(col, 3, 0, -1, "")
            Case 6
                order.OrderInfo6 = GetC(col, 3, 0, -1, "")
        End Select

        Return order
    End Function

    ''' <summary>
    ''' Files are searched newest first by creation time, so the most recent message that mentions
    ''' the SSCC wins.
    ''' </summary>
    Function SearchBySSCC(sscc As String, ByRef AddErrorlog As String) As IPlugin.Item
        '---Get last file
        Dim dirInfo = New DirectoryInfo(selectedProfile.csv_edi_Verzeichnis)
        Dim files = dirInfo.GetFiles().OrderByDescending(Function(p) p.CreationTime).ToArray()
        Dim item As New IPlugin.Item
        Dim col As Collection
        ' MHD starts at the current time and stays that way unless a DTM segment with qualifier
        ' 361 follows.
        item.MHD = Now

        For Each file In files
            Open(file.FullName, False)
            Dim lines() As String
            Try
                ' Line breaks are removed, an escaped apostrophe becomes a space, and the outer
                ' apostrophes are trimmed, so that splitting on apostrophe yields one segment per
                ' entry.
                lines = stream.ReadToEnd.Replace(Chr(13) + Chr(10), "").Replace(vbLf, "").Replace("?'", " ").Trim("'").Split("'")
                close()
            Catch ex As Exception
                ' If reading or preparing the file fails, the search stops at once and returns
                ' Nothing.
                AddErrorlog = "Vorbereitung der Daten fehlgeschlagen"
                Return Nothing
            End Try


            For i = 0 To lines.Count - 1

                ' Only an exact match on the whole segment text counts, so any trailing components
                ' after the SSCC prevent a match.
                If lines(i) = "GIN+BJ+" & sscc Then
                    For ii = i + 1 To lines.Count - 1
                        ' The escapes ?? and ?+ are swapped for control characters before
                        ' splitting on +, so escaped plus signs stay inside their element.
                        col = SplitSegments(lines(ii).Replace("??", vbBack).Replace("?+", vbLf).Split("+"))
                        Select Case GetC(col, 1, 0, -1, "")
                            Case "GIN"
                                item.Charge = GetC(col, 3, 0, -1, "")
                            Case "LIN"
                                If GetC(col, 4, 1, -1, "") = "SRV" Then item.EAN = GetC(col, 4, 0, -1, "")
                            Case "PIA"
                                If GetC(col, 3, 1, -1, "") = "SA" Then
                                    item.ItemNo = GetC(col, 3, 0, -1, "")
                                    item.Matchcode = GetC(col, 3, 0, -1, "")
                                End If
                            Case "IMD"
                                ' Each IMD segment appends to Desc without a separator.
                                item.Desc += GetC(col, 4, 3, -1, "")
                            Case "QTY"
                                item.OrderQuantity = GetC(col, 2, 1, -1, "")
                            Case "DTM"
                                item.MHD = DTM(col, "361", item.MHD)

                            ' The next CPS or PAC segment ends this package, and the item is
                            ' returned immediately.
                            Case "CPS", "PAC"
                                Return item
                        End Select
                    Next
                End If
            Next
        Next
        ' The message is set whenever no CPS or PAC ended the scan, even if a matching GIN was
        ' found. The partly filled or default item is still returned.
        AddErrorlog = "nicht gefundene NVE " & sscc
        Return item
    End Function

    ''' <summary>
    ''' Returns the incoming cid unchanged unless the segment's qualifier is UC.
    ''' </summary>
    Private Function GetClientID(col As Collection, cid As String) As String
        If GetC(col, 2, 0, -1, "") = "UC" Then
            cid = GetC(col, 3, 0, -1, "")
        End If
        Return cid
    End Function


    ''' <summary>
    ''' Resets the item's price, tax, discount and quantity fields to zero and returns the same
    ''' item. The segment's values are not read.
    ''' </summary>
    Private Function ALC(col As Collection, item As IPlugin.Item) As IPlugin.Item

        With item
            .Discount = 0
            .OrderPrice = 0
            .RowTotal = 0
            .Tax = 0
            .TaxAmount = 0
            .StockQuantity = 0
            .EinzelpreisAusLexware = False
            .Einzelpreis = 0
            .DiscountAmount = 0
            .OrderQuantity = 0
            .OrderQuantityGift = 0
        End With


        Return item


    End Function
    ''' <summary>
    ''' For each listed document name code, returns the document number read from position 3. Any
    ''' other code logs an error and sets er.
    ''' </summary>
    Private Function BGM(col As Collection) As String

        Select Case GetC(col, 2, 0, -1, "")
            Case "120"
                Return GetC(col, 3, 0, -1, "")
            Case "126"
                Return GetC(col, 3, 0, -1, "")
            Case "220"
                Return GetC(col, 3, 0, -1, "")
            Case "227"
                Return GetC(col, 3, 0, -1, "")
            Case "351"
                Return GetC(col, 3, 0, -1, "")
            Case "380"
                Return GetC(col, 3, 0, -1, "")
            Case "393"
                Return GetC(col, 3, 0, -1, "")
            Case "447"
                Return GetC(col, 3, 0, -1, "")
            Case "YK8"
                Return GetC(col, 3, 0, -1, "")
            Case "YS8"
                Return GetC(col, 3, 0, -1, "")
            Case "YA8"
                Return GetC(col, 3, 0, -1, "")
            Case "YC1"
                Return GetC(col, 3, 0, -1, "")
            Case "YC2"
                Return GetC(col, 3, 0, -1, "")
            Case "999"
                Return GetC(col, 3, 0, -1, "")

            Case Else
                RaiseEvent Message("unknown BGM Document name code BGM " & GetC(col, 2, 0, -1, ""), "", frmTransferImport.LogIcons.Error)
                er = True
                Return False
        End Select

    End Function

    Private Function CUX(col As Collection) As Boolean
        ' AndAlso stops after a failed usage check, so at most one error message is raised per
        ' segment.
        If CUXusagecodeCheck(GetC(col, 2, 0, -1, "")) = True AndAlso CUXidentificationCodeCheck(GetC(col, 2, 1, -1, "")) = True Then Return True
        Return False
    End Function

    Private Function CUXidentificationCodeCheck(ByVal code As String) As Boolean
        ' The comparison ignores case, and EUR is the only currency accepted.
        Select Case code.ToUpper
            Case "EUR"
                Return True
            Case Else
                RaiseEvent Message("unknown CUX identification code CUX " & code, "", frmTransferImport.LogIcons.Error)
                Return False
        End Select
    End Function

    Private Function CUXusagecodeCheck(code As String) As Boolean
        Select Case code
            Case "1"
                Return True

            Case "2"
                Return True

            Case Else
                RaiseEvent Message("unknown CUX usage code CUX " & code, "", frmTransferImport.LogIcons.Error)

        End Select
        Return False
    End Function

    ''' <summary>
    ''' Replaces d only when the segment has more than one element, its qualifier is known to
    ''' DTMCheck and it equals key. Otherwise the caller's value passes through, which lets callers
    ''' chain calls for different keys.
    ''' </summary>
    Private Function DTM(col As Collection, key As String, Optional d As Date = Nothing) As Date
        If col.Count > 1 AndAlso (DTMCheck(GetC(col, 2, 0, -1, "")) And key = GetC(col, 2, 0, -1, "")) Then
            d = DTMGetTime(col(2))
        End If
        Return d
    End Function

    ''' <summary>
    ''' The returned string is converted to Date implicitly. Where dashes are inserted, inserting at
    ''' index 6 before index 4 keeps index 4 valid, so an eight-digit value ends up in the
    ''' yyyy-MM-dd layout.
    ''' </summary>
    Private Function DTMGetTime([field]() As String) As Date
        Select Case GetF([field], 2)
            Case "10"
                Return GetF([field], 1)
            Case "76"
                Return GetF([field], 1)
            Case "102"
                Return GetF([field], 1).Insert(6, "-").Insert(4, "-")
            Case "203"
                ' Only the first ten characters, the date part, are kept from the longer value.
                Return GetF([field], 1).Insert(6, "-").Insert(4, "-").Substring(0, 10)
            Case "361"
                Return GetF([field], 1).Insert(6, "-").Insert(4, "-")

            Case "616"
                ' Finds the first day of January for which GetKW returns 2. Seven days earlier is
                ' week 1, and each further week adds 7 days. Week 05 adds 4 × 7 = 28 days.
                Dim ln As Integer = 1
                Dim iYear As Integer = GetF([field], 1).Substring(0, 4)
                Dim iWeek As Integer = GetF([field], 1).Substring(4, 2)

                While True
                    If GetKW(New Date(iYear, 1, ln)) = 2 Then Exit While

                    ln += 1
                End While

                Dim dNew As Date = New Date(iYear, 1, ln).AddDays(-7)

                ' Week 1 adds nothing, so the loop runs iWeek minus 1 times.
                For i As Integer = 2 To iWeek
                    dNew.AddDays(6)
                    dNew = dNew.AddDays(7)

                Next
                Return dNew

            Case Else
                ' An unlisted format is still accepted if the digits form a valid date once dashes
                ' are inserted.
                If IsDate(GetF([field], 1).Insert(6, "-").Insert(4, "-")) Then
                    Return GetF([field], 1).Insert(6, "-").Insert(4, "-")
                Else
                    RaiseEvent Message("unknown DTM Date or time or period format " & GetF([field], 3), "", frmTransferImport.LogIcons.Error)
                    Return Nothing

                End If

        End Select
    End Function

    ''' <summary>
    ''' Every qualifier not listed here raises an error message, even when the caller is only
    ''' checking it against a different key.
    ''' </summary>
    Private Function DTMCheck(ByVal code As String) As Boolean
        Select Case code
            Case "2"
                Return True
            Case "4"
                Return True
            Case "10"
                Return True
            Case "11"
                Return True
            Case "17"
                Return True
            Case "35"
                Return True
            Case "63"
                Return True
            Case "64"
                Return True
            Case "76"
                Return True
            Case "137"
                Return True
            Case "171"
                Return True
            Case "361"
                Return True

            Case Else
                RaiseEvent Message("unknown DTM Date or time or period function code DTM " & code, "", frmTransferImport.LogIcons.Error)
        End Select
        Return False
    End Function


    ''' <summary>
    ''' Returns the item for AAA, the order for DIN, ORI and ZZZ, and Nothing for any other
    ''' qualifier. Callers must therefore check which kind of object came back.
    ''' </summary>
    Private Function FTX(col As Collection, item As IPlugin.Item, order As IPlugin.Order)

        Select Case GetC(col, 2, 0, -1, "")
            Case "AAA"
                If String.IsNullOrEmpty(item.Desc) Then
                    item.Desc = GetCList(col(5), 0, 5, ",")
                Else
                    item.Desc = item.Desc & vbCrLf & GetCList(col(5), 0, 5, ",")
                End If

                Return item
            Case "DIN"
                ' DIN and ORI texts are appended to the order's preliminary remarks, with one line
                ' per segment.
                If String.IsNullOrEmpty(order.OrderInfoVor) Then
                    order.OrderInfoVor = GetCList(col(5), 0, 5, ",")
                Else
                    order.OrderInfoVor = order.OrderInfoVor & vbCrLf & GetCList(col(5), 0, 5, ",")
                End If
                Return order

            Case "ORI"
                If String.IsNullOrEmpty(order.OrderInfoVor) Then
                    order.OrderInfoVor = GetCList(col(5), 0, 5, ",")
                Else
                    order.OrderInfoVor = order.OrderInfoVor & vbCrLf & GetCList(col(5), 0, 5, ",")
                End If
                Return order

            Case "ZZZ"
                ' ZZZ text is taken only when the current item has neither an EAN nor an item
                ' number, meaning no line item has started yet.
                If String.IsNullOrEmpty(item.EAN & item.ItemNo) Then
                    If String.IsNullOrEmpty(order.OrderInfoVor) Then
                        ' The first ZZZ text is read with a count of 5 and later ones with 8, with
                        ' no separator between values.
                        order.OrderInfoVor = GetCList(col(5), 0, 5, "")
                    Else
                        order.OrderInfoVor = order.OrderInfoVor & vbCrLf & GetCList(col(5), 0, 8, "")
                    End If


                    ' With special code 1084, the shipping address is parsed from the accumulated
                    ' remarks. A failure is logged and the order keeps its previous address.
                    If selectedProfile.SpecialCode.Contains("1084") Then

                        Try
                            order.ShippingAddress = GetAdressFromKopftext1084(order.CustomerID, order.OrderInfoVor)

                        Catch ex As Exception
                            RaiseEvent Message("Adresse aus Vorbemerkungen - Fehler", "", frmTransferImport.LogIcons.Error)
                        End Try
                    End If

                End If

                Return order
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Builds an item's name and description from the qualifier at position 2. F fills the name
    ''' first and sends later text to the description. C branches again on position 4, and any
    ''' unlisted C subcode is silently ignored.
    ''' </summary>
    Private Function IMD(col As Collection, item As IPlugin.Item) As IPlugin.Item

        Select Case GetC(col, 2, 0, -1, "")

            Case "A"
                item.Name = GetCList(col(4), 3, 1, "")
                item.Desc = GetCList(col(4), 4, 1, "")
            Case "B"
                item.Name = GetCList(col(4), 3, 1, "")
            Case "F"
                If String.IsNullOrEmpty(item.Name) Then
                    item.Name = GetCList(col(4), 3, 3, "")

                Else
                    ' Each later F text ends with a line break, so repeated segments stack as
                    ' separate lines.
                    item.Desc = item.Desc & GetCList(col(4), 3, 3, "") & vbCrLf
                End If

            Case "C"
                Select Case GetC(col, 4, 0, -1, "")
                    Case "SP" 'describes the part or item
                        ' SP text is appended to both name and description.
                        item.Name = item.Name & GetCList(col(4), 3, 3, "")
                        item.Desc = item.Desc & GetCList(col(4), 3, 3, "")
                    Case "ZU"
                        item.Desc = item.Desc & GetCList(col(4), 3, 3, "") & vbCrLf
                    Case "EL"
                        item.Desc = item.Desc & "Eillieferung" & vbCrLf
                    Case "VL" 'volllieferung notwendig
                        item.Desc = item.Desc & "Volllieferung" & GetCList(col(4), 3, 3, "") & vbCrLf
                    Case "EV"
                        item.Desc = item.Desc & "Eil+Volllieferung" & GetCList(col(4), 3, 3, "") & vbCrLf
                End Select
            Case Else
                ' For an unknown format code, the item is returned unchanged after the message is
                ' logged.
                RaiseEvent Message("unknown description format code IMD " & GetC(col, 2, 0, -1, ""), "", frmTransferImport.LogIcons.Error)
        End Select
        Return item
    End Function

End Class
