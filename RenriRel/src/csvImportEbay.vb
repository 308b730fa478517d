' Turns delimited text exports into IPlugin.Order objects, and turns tagged client lines into
' orders that carry address and contact data. Open creates the shared StreamReader. ImportOrders
' then reads the whole text at once, while ImportClient reads it line by line, so only one import
' should run per Open, followed by close. For orders, selectedProfile supplies the column
' positions, delimiter, start row and merge rules. GetOrder or GetOrderOne build the orders from
' records parsed by SplitCSVString and leave items, addresses, payment and perks to the Get
' helpers. ImportOrders reports progress through the Message event and turns exceptions into
' messages.
Imports System.IO
Imports System.Text

Public Class csvImportEbay

    ''' <summary>
    ''' Set only by Open. ImportOrders reads it to the end and ImportClient reads until EndOfStream,
    ''' so either import exhausts the reader.
    ''' </summary>
    Private stream As StreamReader
    Enum Zusammenfassen
        Kundennummer
        Email
        Auftragsnummer
        Bestellnummer
        Adresse
    End Enum
    ''' <summary>
    ''' Raised for each status line of an order import. zeile carries the row number converted to
    ''' text, or an empty string for messages about the whole file, and icon picks the log symbol.
    ''' </summary>
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' Opens path with the system default encoding and lets a byte order mark override it. Any
    ''' exception yields False and leaves stream unassigned, so callers must check the result before
    ''' calling ImportOrders, ImportClient or close.
    ''' </summary>
    Public Function Open(ByVal path As String) As Boolean
        Try
            stream = New StreamReader(path, Encoding.Default, True)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Releases the reader created by Open, so a successful Open must come first.
    ''' </summary>
    Public Sub close()
        stream.Close()
    End Sub

    ''' <summary>
    ''' Returns a Collection of orders shaped by selectedProfile.TableFormat: one order for the
    ''' whole file, or one per record, optionally merged by a chosen key. Record numbers start at
    ''' ImportStartZeile. Failures set er and are reported through Message instead of propagating.
    ''' </summary>
    Public Function ImportOrders() As Collection
        Dim collOrders As Collection = New Collection()
        ' The full text is kept in memory because SplitCSVString parses it again from the top for
        ' every record it is asked for.
        Dim ordertxt As String = stream.ReadToEnd
        ' SplitCSVString treats this as a 1-based record number, so a start row of 2 skips one
        ' header record.
        Dim linecounter As Integer = selectedProfile.ImportStartZeile
        Dim orderOne As Object
        Select Case selectedProfile.TableFormat
            Case Profile.tblFormat.AuftragProExcelDatei
                Try
                    RaiseEvent Message("Datei wird gelesen", "", frmTransferImport.LogIcons.Info)
                    ' Every record from linecounter on becomes an item of a single order. When
                    ' GetOrderOne rejects the file it returns Nothing and no order is added.
                    orderOne = GetOrderOne(ordertxt, linecounter)
                    If Not (orderOne Is Nothing) Then
                        ' GetOrderOne's own record checks can already have set er, so an order
                        ' that is returned can still be reported as read with errors.
                        If er = True Then
                            RaiseEvent Message("Datei wurde mit Fehlern gelesen", "", frmTransferImport.LogIcons.Error)
                        Else
                            RaiseEvent Message("Datei erfolgreich gelesen", "", frmTransferImport.LogIcons.Success)
                        End If

                        collOrders.Add(orderOne)


                    Else
                        er = True
                        RaiseEvent Message("Datei enthält nicht verwertbare Daten", "", frmTransferImport.LogIcons.Info)
                    End If
                Catch ex As Exception
                    er = True
                    RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                    RaiseEvent Message("Order nicht erfolgreich gelesen", "", frmTransferImport.LogIcons.Error)
                End Try

            Case Profile.tblFormat.AuftragProExcelZeile
                Dim order As Object = Nothing
                Do
                    ' order is reset on each pass, so the loop condition sees Nothing at the end
                    ' of the data and also when GetOrder rejects a record or throws. In each of
                    ' these cases reading stops after this record.
                    order = Nothing
                    RaiseEvent Message("Zeile " & linecounter & " wird gelesen", linecounter, frmTransferImport.LogIcons.Info)
                    Try
                        ' Once linecounter passes the last record, SplitCSVString returns Nothing
                        ' and GetOrder passes that Nothing straight back, which is how this loop
                        ' detects the end of the file.
                        order = GetOrder(SplitCSVString(ordertxt, linecounter), linecounter)
                        If Not (order Is Nothing) Then
                            RaiseEvent Message("Auftragsposition erfolgreich übertragen", linecounter, frmTransferImport.LogIcons.Success)
                            ' Merging folds a record into an earlier order that shares the
                            ' configured key. The record's items are appended to that order, and
                            ' with OrderNLChk its first perk amount is added to that order's first
                            ' perk. Records that match nothing become new orders.
                            If selectedProfile.OrdersZusammenfassen Then
                                Select Case selectedProfile.OrdersZusammenfassenUeber
                                    Case Profile.ZusammenfassenAuftraege.Auftragsnummer
                                        ' A record with no order number cannot match anything, so
                                        ' it is added as its own order.
                                        If order.OrderNumber IsNot Nothing Then
                                            ' Collection indexes start at 1 and the items are
                                            ' accessed late-bound; the first earlier order with an
                                            ' equal OrderNumber takes the items.
                                            For i = 1 To collOrders.Count
                                                If collOrders.Item(i).OrderNumber = order.OrderNumber Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Auftragsnummer: " & order.OrderNumber, linecounter, frmTransferImport.LogIcons.Info)
                                                    For Each itm As IPlugin.Item In order.Items
                                                        collOrders.Item(i).Items.Add(itm)
                                                    Next
                                                    ' The summed perk replaces the whole Perks list of
                                                    ' the earlier order and leaves exactly one entry: an
                                                    ' earlier 5.00 and a new 3.50 give a single perk of
                                                    ' 8.50. The earlier order must already hold a perk,
                                                    ' because Perks(1) is read directly.
                                                    If selectedProfile.OrderNLChk = True And order.Perks IsNot Nothing Then
                                                        Dim Perk As IPlugin.Perk = CType(collOrders.Item(i).Perks(1), IPlugin.Perk)
                                                        Perk.Amount += order.Perks(1).Amount
                                                        collOrders.Item(i).Perks.Clear()
                                                        collOrders.Item(i).Perks.Add(Perk)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Auftragsnummer: " & order.OrderNumber, linecounter, frmTransferImport.LogIcons.Success)
                                                    ' Jumps past every Add below to the end of the Try
                                                    ' block, so a merged record is not also stored as a
                                                    ' separate order. The other key cases use the same
                                                    ' jump.
                                                    GoTo nextItem
                                                End If
                                            Next
                                        End If
                                        ' Reached when no earlier order has the same order number,
                                        ' or when this record has none.
                                        collOrders.Add(order)

                                    Case Profile.ZusammenfassenAuftraege.Bestellnummer
                                        ' Same scheme as the order-number case, keyed on order.ID
                                        ' as read from the OrderIDIdx column.
                                        If order.ID IsNot Nothing Then
                                            For i = 1 To collOrders.Count
                                                If collOrders.Item(i).ID = order.ID Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Bestellnummer: " & order.ID, linecounter, frmTransferImport.LogIcons.Info)
                                                    For Each itm As IPlugin.Item In order.Items
                                                        collOrders.Item(i).Items.Add(itm)
                                                    Next
                                                    If selectedProfile.OrderNLChk = True And order.Perks IsNot Nothing Then
                                                        Dim Perk As IPlugin.Perk = CType(collOrders.Item(i).Perks(1), IPlugin.Perk)
                                                        Perk.Amount += order.Perks(1).Amount
                                                        collOrders.Item(i).Perks.Clear()
                                                        collOrders.Item(i).Perks.Add(Perk)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Bestellnummer: " & order.ID, linecounter, frmTransferImport.LogIcons.Success)
                                                    GoTo nextItem
                                                End If
                                            Next
                                        End If
                                        collOrders.Add(order)
                                    Case Profile.ZusammenfassenAuftraege.Email
                                        ' The e-mail addresses are compared with = exactly as read
                                        ' from the file, so any difference in their text yields
                                        ' separate orders.
                                        If order.BillingAddress.eMail IsNot Nothing Then
                                            For i = 1 To collOrders.Count
                                                If collOrders.Item(i).BillingAddress.eMail = order.BillingAddress.eMail Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, Email: " & order.BillingAddress.eMail, linecounter, frmTransferImport.LogIcons.Info)
                                                    For Each itm As IPlugin.Item In order.Items
                                                        collOrders.Item(i).Items.Add(itm)
                                                    Next
                                                    If selectedProfile.OrderNLChk = True And order.Perks IsNot Nothing Then
                                                        Dim Perk As IPlugin.Perk = CType(collOrders.Item(i).Perks(1), IPlugin.Perk)
                                                        Perk.Amount += order.Perks(1).Amount
                                                        collOrders.Item(i).Perks.Clear()
                                                        collOrders.Item(i).Perks.Add(Perk)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, Email: " & order.BillingAddress.eMail, linecounter, frmTransferImport.LogIcons.Success)
                                                    GoTo nextItem
                                                End If
                                            Next
                                        End If
                                        collOrders.Add(order)

                                    Case Profile.ZusammenfassenAuftraege.Kundennummer
                                        If order.CustomerID IsNot Nothing Then
                                            For i = 1 To collOrders.Count
                                                If collOrders.Item(i).CustomerID = order.CustomerID Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & order.CustomerID, linecounter, frmTransferImport.LogIcons.Info)
                                                    For Each itm As IPlugin.Item In order.Items
                                                        collOrders.Item(i).Items.Add(itm)
                                                    Next
                                                    If selectedProfile.OrderNLChk = True And order.Perks IsNot Nothing Then
                                                        Dim Perk As IPlugin.Perk = CType(collOrders.Item(i).Perks(1), IPlugin.Perk)
                                                        Perk.Amount += order.Perks(1).Amount
                                                        collOrders.Item(i).Perks.Clear()
                                                        collOrders.Item(i).Perks.Add(Perk)
                                                    End If
                                                    RaiseEvent Message("Auftrag zusammengefasst, KdNr: " & order.CustomerID, linecounter, frmTransferImport.LogIcons.Success)
                                                    GoTo nextItem
                                                End If
                                            Next
                                        End If
                                        collOrders.Add(order)

                                    Case Profile.ZusammenfassenAuftraege.Adresse
                                        ' GetAdressString joins its parts with &, which always
                                        ' yields a String, so every record reaches the comparison
                                        ' loop even when its address fields are empty.
                                        If GetAdressString(CType(order.BillingAddress, IPlugin.Address)) IsNot Nothing Then
                                            For i = 1 To collOrders.Count
                                                ' Two orders match when their joined first name,
                                                ' last name, street, postcode and city are equal.
                                                If GetAdressString(CType(collOrders.Item(i).BillingAddress, IPlugin.Address)) = GetAdressString(CType(order.BillingAddress, IPlugin.Address)) Then
                                                    RaiseEvent Message("Auftrag wird zusammengefasst, KdNr: " & order.CustomerID, linecounter, frmTransferImport.LogIcons.Info)
                                                    For Each itm As IPlugin.Item In order.Items
                                                        collOrders.Item(i).Items.Add(itm)
                                                    Next
                                                    If selectedProfile.OrderNLChk = True And order.Perks IsNot Nothing Then
                                                        Dim Perk As IPlugin.Perk = CType(collOrders.Item(i).Perks(1), IPlugin.Perk)
                                                        Perk.Amount += order.Perks(1).Amount
                                                        collOrders.Item(i).Perks.Clear()
                                                        collOrders.Item(i).Perks.Add(Perk)
                                                    End If
                                                    RaiseEvent Message("Auftrag für " & GetAdressString(CType(order.BillingAddress, IPlugin.Address)) & " zusammengefasst.", linecounter, frmTransferImport.LogIcons.Success)
                                                    GoTo nextItem
                                                End If
                                            Next
                                        End If
                                        collOrders.Add(order)
                                End Select
                            Else
                                collOrders.Add(order)
                            End If
                        End If

' Target of the merge jumps. It sits inside the Try, so a jump never leaves the protected block.
nextItem:
                    Catch ex As Exception
                        ' order is still Nothing at this point, so after these messages the loop
                        ' also ends.
                        er = True
                        RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                        RaiseEvent Message("Zeile nicht erfolgreich gelesen, wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                    End Try
                    ' Moves to the next record number for the next call to SplitCSVString, which
                    ' again starts parsing from the top.
                    linecounter += 1

                Loop While Not order Is Nothing

                ' linecounter now points one past the record that ended the loop.
                RaiseEvent Message("Dateiende wurde erreicht", linecounter, frmTransferImport.LogIcons.Info)
        End Select
        Return collOrders
    End Function

    ''' <summary>
    ''' Passes each raw line through decode and folds it into one Collection, which GetiClientData
    ''' rebuilds and returns. The result holds the orders built from the tagged lines.
    ''' </summary>
    Public Function ImportClient() As Collection
        Dim collI As New Collection
        While Not stream.EndOfStream
            ' GetiClientData may return a new Collection instead of the one passed in, so the
            ' result is reassigned on every line.
            collI = GetiClientData(collI, decode(stream.ReadLine))
        End While
        Return collI
    End Function

#Region "Gets iClients"
    ''' <summary>
    ''' Handles one tagged line: its rowid attribute names the record and its Table attribute
    ''' decides which elements are copied into orders. Address and company lines write only into
    ''' orders whose Bearbeiter text holds this rowid wrapped in commas. Communication lines instead
    ''' match orders by customer number.
    ''' </summary>
    Private Function GetiClientData(ByVal col As Collection, ByVal line As String) As Collection
        Dim id As Object = GetiKey("rowid", line)
        Dim data As String = ""
        Select Case GetiKey("Table", line)
            Case "address"
                ' For an address line, companyRefNo decides whether the rowid is attached to
                ' existing orders with that customer number or whether a new order is created.
                data = GetString("companyRefNo", line)
                col = CheckiCollection(col, id, data)
                col = GetiData(id, "street", line, col)
                col = GetiData(id, "companyRefNo", line, col)
                col = GetiData(id, "addressNo", line, col)
                col = GetiData(id, "postalCode", line, col)
                col = GetiData(id, "city", line, col)
                col = GetiData(id, "country", line, col)
            Case "communication"
                ' data runs before type, so this line's value lands only in a field that an
                ' earlier line with the same rowid has marked. The type step then marks a field
                ' with this rowid.
                col = GetComData(id, "data", line, col)
                col = GetComData(id, "type", line, col)
            Case "company"
                ' Without a customer number, CheckiCollection creates a new order unless some
                ' order already carries this rowid.
                col = CheckiCollection(col, id)
                col = GetiData(id, "companyNo", line, col)
                col = GetiData(id, "companyName", line, col)
        End Select
        ' A closing DELETE tag removes every order that carries this line's rowid. All other
        ' orders are added to a new Collection, which is returned.
        If line.Contains("</DELETE>") Then
            Dim collDelete As Collection = New Collection
            For Each order As IPlugin.Order In col
                Dim ordDelete As IPlugin.Order = order
                ' The commas around the id make the match exact: ",12," is not found in
                ' ",112,,5,", while ",5," is.
                If Not ordDelete.Bearbeiter.Contains("," & id & ",") Then
                    collDelete.Add(ordDelete)
                End If
            Next
            Return collDelete
        End If
        Return col
    End Function

    ''' <summary>
    ''' Walks every order into a new Collection and changes contact fields on the way. For type, the
    ''' field named by the type element (mobile, tel or email) is set to the rowid on orders whose
    ''' CustomerID equals the line's companyRefNo. For data, the field that currently equals the
    ''' rowid is overwritten with the data element.
    ''' </summary>
    Private Function GetComData(ByVal id As Object, ByVal val As String, ByVal line As String, ByVal col As Collection) As Collection
        Dim collCom As Collection = New Collection
        For Each order As IPlugin.Order In col
            Select Case val
                Case "type"
                    If order.CustomerID = GetString("companyRefNo", line) Then
                        Select Case GetString(val, line)
                            Case "mobile"
                                order.BillingAddress.Mobil = id
                            Case "tel"
                                order.BillingAddress.Telephone = id
                            Case "email"
                                order.BillingAddress.eMail = id
                        End Select
                    End If
                Case "data"
                    ' Select Case compares id with each field in turn, so only the first field
                    ' equal to the rowid is replaced.
                    Select Case id
                        Case order.BillingAddress.Mobil
                            order.BillingAddress.Mobil = GetString(val, line)
                        Case order.BillingAddress.Telephone
                            order.BillingAddress.Telephone = GetString(val, line)
                        Case order.BillingAddress.eMail
                            order.BillingAddress.eMail = GetString(val, line)
                    End Select
            End Select
            collCom.Add(order)
        Next
        Return collCom
    End Function

    ''' <summary>
    ''' Returns the text between the first &lt;val&gt; and the first &lt;/val&gt; in line, or
    ''' Nothing when either tag is missing. For "&lt;city&gt;Bonn&lt;/city&gt;" with val "city", the
    ''' start is 0 + 4 + 2 = 6 and the length is 10 - 0 - 4 - 2 = 4, which gives "Bonn".
    ''' </summary>
    Private Function GetString(ByVal val As String, ByVal line As String) As String
        If line.Contains("<" & val & ">") And line.Contains("</" & val & ">") Then
            Return line.Substring(line.IndexOf("<" & val & ">") + val.Length + 2, line.IndexOf("</" & val & ">") - line.IndexOf("<" & val & ">") - val.Length - 2)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes one element of the line into every order tagged with id. If the element is absent,
    ''' the incoming Collection is returned untouched; otherwise the orders are re-added to a new
    ''' Collection, which is returned.
    ''' </summary>
    Private Function GetiData(ByVal id As Object, ByVal val As String, ByVal line As String, ByVal col As Collection) As Collection
        Dim data As String = GetString(val, line)
        If Not data Is Nothing Then
            Dim collData As Collection = New Collection
            For Each order As IPlugin.Order In col
                If order.Bearbeiter.Contains("," & id & ",") Then
                    Select Case val
                        Case "street"
                            order.BillingAddress.Street = data
                        Case "companyRefNo"
                            ' companyRefNo and companyNo both set CustomerID, so whichever is
                            ' processed last for an order wins.
                            order.CustomerID = data
                        Case "companyNo"
                            order.CustomerID = data
                        Case "addressNo"
                        Case "postalCode"
                            order.BillingAddress.PostCode = data
                        Case "city"
                            order.BillingAddress.City = data
                        Case "companyName"
                            order.BillingAddress.Company = data
                        Case "country"
                            order.BillingAddress.Country = data
                    End Select
                End If
                collData.Add(order)
            Next
            Return collData
        Else
            Return col
        End If
    End Function
    ''' <summary>
    ''' Reads an attribute written as val="...". It removes everything up to the first occurrence of
    ''' val, plus val and three further characters, and returns the rest up to the next double
    ''' quote. It returns Nothing when the attribute text is absent.
    ''' </summary>
    Private Function GetiKey(ByVal val As String, ByVal line As String) As Object
        If line.Contains(val & "=""") Then
            line = line.Remove(0, line.IndexOf(val) + val.Length + 3)
            Return line.Substring(0, line.IndexOf(""""))
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Builds the key for address merging. First name Alpha, last name Beta, street Main 1,
    ''' postcode 12345 and city Town give "Alpha Beta, Main 1, 12345 Town".
    ''' </summary>
    Private Function GetAdressString(ByVal adr As IPlugin.Address) As String
        Return adr.FirstName & " " & adr.LastName & ", " & adr.Street & ", " & adr.PostCode & " " & adr.City
    End Function


    ''' <summary>
    ''' Attaches a rowid to orders, or creates an order for it. A Nothing id, or an id already
    ''' present in some Bearbeiter, leaves col unchanged. With a non-empty KdNr, each order whose
    ''' CustomerID equals it gets ",id," appended. Only when none matched is a new order tagged
    ''' ",id," added to col itself.
    ''' </summary>
    Private Function CheckiCollection(ByVal col As Collection, ByVal id As Object, Optional ByVal KdNr As String = "") As Collection
        Dim colAdd As Collection = New Collection
        Dim kdExists As Boolean = False
        If id Is Nothing Then Return col
        For Each order As IPlugin.Order In col
            If order.Bearbeiter.Contains("," & id & ",") Then
                Return col
            End If
        Next
        For Each order As IPlugin.Order In col
            Dim ords As IPlugin.Order = order
            ' An empty KdNr never matches, so company lines, which pass none, fall through to
            ' creating a new order.
            If ords.CustomerID = KdNr And Not String.IsNullOrEmpty(KdNr) Then
                Dim ordNew As IPlugin.Order = ords
                ordNew.Bearbeiter &= "," & id & ","
                colAdd.Add(ordNew)
                kdExists = True
            Else
                colAdd.Add(ords)
            End If
        Next
        If kdExists Then Return colAdd
        Dim om As IPlugin.Order = New IPlugin.Order
        ' A single tag gives ",7,", and appending another id later gives ",7,,9,", the form the
        ' Contains checks rely on.
        om.Bearbeiter = "," & id & ","
        col.Add(om)
        Return col
    End Function
#End Region

    ''' <summary>
    ''' Builds one order from all records starting at linecounter, each record being one item, and
    ''' stops when SplitCSVString returns Nothing. Any exception rejects the whole file by returning
    ''' Nothing, and so does a non-positive quantity under the license name checked below.
    ''' </summary>
    Private Function GetOrderOne(ByVal txt As String, ByVal linecounter As Integer) As Object

        ' dtzeilen collects the extra positions counted by CollectGalrebexPositionen: the id, a
        ' count in value, and the tags already counted.
        Dim orderone As New IPlugin.Order, orderitem As IPlugin.Item
        Dim dtzeilen As New DataTable
        dtzeilen.Columns.Add("id")
        dtzeilen.Columns.Add("value")
        dtzeilen.Columns.Add("tag")
        orderone.PaymentMethod = New IPlugin.PaymentMethod
        ' The payment type is only preset when the profile asks for it; otherwise the new
        ' PaymentMethod keeps its defaults.
        If selectedProfile.OrderGrundzahlartChk = True Then
            orderone.PaymentMethod.MethodType = selectedProfile.OrderGrundzahlart
        End If
        orderone.Items = New Collection
        ' The condition parses the record once and the body parses it again, each time from the
        ' top of the text.
        Do While Not SplitCSVString(txt, linecounter) Is Nothing
            ' Each pass parses the whole text again, so this call keeps the UI responsive while
            ' large files are read.
            Application.DoEvents()

            Try
                Dim line As String() = SplitCSVString(txt, linecounter)
                orderitem = GetOrderItem(line)
                orderitem.InternalInfo.line = linecounter
                ' Items with zero or negative quantity are not added. Outside the checked license
                ' they are skipped without a message, but their gift quantity is still added.
                If orderitem.OrderQuantity > 0 Then
                    orderone.Items.Add(orderitem)
                    ' Only under this license name is the order date read from each record, so the
                    ' last record with a valid date decides it. The extra positions are also
                    ' counted here, from columns 7 and 45.
                    If lic.License.Name = "LFHASA" Then
                        If selectedProfile.OrderDateChk = True Then
                            If IsDate(line(selectedProfile.OrderDateIdx)) Then
                                orderone.OrderDate = line(selectedProfile.OrderDateIdx)
                                ' Accepted years run from 1990 to the current year plus 100. Any
                                ' other year falls back to Now and marks the file as read with
                                ' errors.
                                If orderone.OrderDate.Year < 1990 Or orderone.OrderDate.Year > Now.Year + 100 Then
                                    er = True
                                    orderone.OrderDate = Now
                                    RaiseEvent Message("Auftragsdatum  ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
                                End If
                            Else
                                er = True
                                orderone.OrderDate = Now
                                RaiseEvent Message("Auftragsdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
                            End If
                        End If
                        dtzeilen = CollectGalrebexPositionen(dtzeilen, line(7), line(45))
                    End If
                Else
                    ' Under this license, a record without a positive quantity rejects the whole
                    ' file, not only that record.
                    If lic.License.Name = "LFHASA" Then
                        er = True
                        RaiseEvent Message("Stückzahl entspricht nicht der Vorgabe", linecounter, frmTransferImport.LogIcons.Error)
                        Return Nothing
                    End If
                End If
                If orderitem.OrderQuantityGift > 0 Then
                    orderone.Items.Add(ItemAsGift(orderitem))
                End If
                RaiseEvent Message("Zeile " & linecounter & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                linecounter += 1
            Catch ex As Exception
                er = True
                RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Artikeldaten nicht erfolgreich gelesen, Zeile wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                Return Nothing
            End Try
        Loop
        ' Each collected position becomes an item whose matchcode is "#" plus its id and whose
        ' quantity is its count. No Einzelpreis is set for these items, and EinzelpreisAusLexware
        ' is True.
        If lic.License.Name = "LFHASA" Then
            For Each row As DataRow In dtzeilen.Rows
                orderitem = New IPlugin.Item
                orderitem.OrderQuantity = row("value")
                orderitem.Matchcode = "#" & row("id")
                orderitem.EinzelpreisAusLexware = True
                orderone.Items.Add(orderitem)
            Next
        End If

        orderone.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        Return orderone
    End Function
    ''' <summary>
    ''' Turns one parsed record into an order, taking each field only where the profile enables it
    ''' and reading it from its configured column. It returns Nothing for a Nothing record, which is
    ''' how ImportOrders detects the end, and also when an item column fails.
    ''' </summary>
    Private Function GetOrder(ByVal line() As String, ByVal linecounter As Integer) As Object

        Dim Order As New IPlugin.Order
        Dim inc As Integer = 0
        If line Is Nothing Then
            Return Nothing
        End If
        If selectedProfile.OrderClientIdChk = True Then
            Order.CustomerID = line(selectedProfile.OrderClientIdIdx)
            RaiseEvent Message("Kundennummer " & Order.CustomerID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If
        ' A static customer number overrides one read from the column.
        If selectedProfile.OrderClientIDStaticChk = True Then
            Order.CustomerID = selectedProfile.OrderClientIDStatic
        End If
        If selectedProfile.OrderInfoVorChk Then
            Order.OrderInfoVor = line(selectedProfile.OrderInfoVorIdx)
        End If
        If selectedProfile.OrderInfoNachChk Then
            Order.OrderInfoNach = line(selectedProfile.OrderInfoNachIdx)
        End If
        If selectedProfile.OrderInfoChk Then
            Order.OrderInfo = line(selectedProfile.OrderInfoIdx)
        End If
        If selectedProfile.OrderInfo2Chk Then
            Order.OrderInfo2 = line(selectedProfile.OrderInfo2Idx)
        End If
        If selectedProfile.OrderInfo3Chk Then
            Order.OrderInfo3 = line(selectedProfile.OrderInfo3Idx)
        End If
        If selectedProfile.OrderInfo4Chk Then
            Order.OrderInfo4 = line(selectedProfile.OrderInfo4Idx)
        End If
        If selectedProfile.OrderInfo5Chk Then
            Order.OrderInfo5 = line(selectedProfile.OrderInfo5Idx)
        End If
        If selectedProfile.OrderInfo6Chk Then
            Order.OrderInfo6 = line(selectedProfile.OrderInfo6Idx)
        End If
        If selectedProfile.OrderInfoChk Or selectedProfile.OrderInfo2Chk Or selectedProfile.OrderInfo3Chk Or selectedProfile.OrderInfo4Chk Or selectedProfile.OrderInfo5Chk Or selectedProfile.OrderInfo6Chk Then
            RaiseEvent Message("Auftragsinformation erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If
        If selectedProfile.OrderIDChk = True Then
            Order.ID = line(selectedProfile.OrderIDIdx)
            RaiseEvent Message("Bestellnummer " & Order.ID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If
        If selectedProfile.OrderNumberChk Then
            ' OrderNumberSuffix goes in front of the column value and OrderNumberPräfix after it:
            ' suffix "A-", value "100" and präfix "-X" give "A-100-X". IIf first turns a Nothing
            ' or empty setting into an empty string.
            Order.OrderNumber = IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix), "", selectedProfile.OrderNumberSuffix) & line(selectedProfile.OrderNumberIdx) & IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix), "", selectedProfile.OrderNumberPräfix)
            RaiseEvent Message("Auftragsnummer " & Order.OrderNumber & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)

            ' This branch runs when a präfix or suffix is configured, no customer number has been
            ' read yet, and OrderPosAnhängen is set. It then looks up KundenNr in the FK_Auftrag
            ' row with AuftragsKennung 1 whose AuftragsNr equals the plain column value, without
            ' präfix or suffix.
            If (Not String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix) Or Not String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix)) And String.IsNullOrEmpty(Order.CustomerID) And selectedProfile.OrderPosAnhängen = True Then
                RaiseEvent Message("Präfix/Suffix " & selectedProfile.OrderNumberPräfix & " und Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Auftragsnummer aus der AB genommen", linecounter, frmTransferImport.LogIcons.Info)
                ' Single quotes in the column value are doubled before the value is placed inside
                ' the SQL string literal.
                If lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(line(selectedProfile.OrderNumberIdx), "'", "''") & "'") Then
                    Order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(line(selectedProfile.OrderNumberIdx), "'", "''") & "'")
                    RaiseEvent Message("Kundennummer " & Order.CustomerID & " aus Auftragsbestätigung " & line(selectedProfile.OrderNumberIdx) & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                Else
                    RaiseEvent Message("Kundennummer aus Auftragsbestätigung " & line(selectedProfile.OrderNumberIdx) & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                End If
            End If
        End If

        ' The billing address is always built; the delivery address is built only when
        ' LieferAnschrift is set.
        Order.BillingAddress = GetAdress(line)
        If selectedProfile.LieferAnschrift = True Then
            Order.ShippingAddress = GetLieferAdress(line)
        End If
        Order.PaymentMethod = GetPayment(line)
        Order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        ' A date column that does not parse leaves OrderDate as it was, marks the read as
        ' erroneous, and the record is still processed.
        If selectedProfile.OrderDateChk = True Then
            If IsDate(line(selectedProfile.OrderDateIdx)) Then
                Order.OrderDate = line(selectedProfile.OrderDateIdx)
                Order.OrderDeliveryDate = Order.OrderDate

            Else
                er = True
                RaiseEvent Message("Auftragsdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
            End If
        Else
            Order.OrderDate = Now
            Order.OrderDeliveryDate = Order.OrderDate
        End If
        ' The delivery date is set once more here: from its own column when that is enabled and
        ' parsable, otherwise to Now.
        If selectedProfile.OrderDeliveryDateChk = True Then
            If IsDate(line(selectedProfile.OrderDeliveryDateIdx)) Then
                Order.OrderDeliveryDate = line(selectedProfile.OrderDeliveryDateIdx)
            Else
                Order.OrderDeliveryDate = Now
            End If
        Else
            Order.OrderDeliveryDate = Now
        End If
        ' Range checks apply only to dates read from columns. A year below 1990 or beyond the
        ' current year plus 100 is replaced by Now.
        If selectedProfile.OrderDeliveryDateChk Then
            If Order.OrderDeliveryDate.Year < 1990 Or Order.OrderDeliveryDate.Year > Now.Year + 100 Then
                Order.OrderDeliveryDate = Now
                er = True
                RaiseEvent Message("Lieferdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If
        If selectedProfile.OrderDateChk Then
            If Order.OrderDate.Year < 1990 Or Order.OrderDate.Year > Now.Year + 100 Then
                Order.OrderDate = Now
                er = True
                RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If
        Dim orderitem As IPlugin.Item
        Order.Items = New Collection
        ' And binds tighter than Or, so the loop runs while any enabled item column, shifted by
        ' inc, still lies inside the record. With the item number at column 10, OrderItemAbstand 5
        ' and 22 fields, inc takes 0, 5 and 10 (columns 10, 15 and 20) and the loop stops at 15,
        ' provided the other enabled columns are also out of range.
        While selectedProfile.OrderItemNoChk And (selectedProfile.OrderItemNoIdx + inc) < line.Count Or selectedProfile.OrderItemQtyChk And (selectedProfile.OrderItemQtyIdx + inc) < line.Length Or selectedProfile.ItemEinzelpreisChk And (selectedProfile.ItemEinzelpreisIdx + inc) < line.Length
            Try
                orderitem = GetOrderItem(line, inc)
                ' Blocks without an item number are not added, but their gift quantity still is.
                If Not String.IsNullOrEmpty(orderitem.ItemNo) Then Order.Items.Add(orderitem)
                If orderitem.OrderQuantityGift > 0 Then
                    Order.Items.Add(ItemAsGift(orderitem))
                End If
                ' The perk columns do not shift with inc, so each pass rebuilds the same
                ' single-entry Perks list. An amount of zero leaves Perks as it was.
                If selectedProfile.OrderNLChk = True Then
                    If Not GetNL(line) Is Nothing Then
                        Order.Perks = New Collection
                        Order.Perks.Add(GetNL(line))
                    End If
                End If
            Catch ex As Exception
                er = True
                RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Spalte: " & selectedProfile.OrderItemNoIdx + inc & " (ff.) Artikeldaten nicht erfolgreich gelesen, Zeile wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                ' Returning Nothing drops the whole record, and in ImportOrders it also ends the
                ' read loop.
                Return Nothing
            End Try
            ' An OrderItemAbstand of zero means the record holds exactly one item block.
            If selectedProfile.OrderItemAbstand > 0 Then
                inc += selectedProfile.OrderItemAbstand
            Else
                Exit While
            End If


        End While

        Return Order
    End Function


    ''' <summary>
    ''' Reads one item from the record and shifts every item column by inc, so repeated item blocks
    ''' in one record can be read. Only the description and name columns are read unconditionally;
    ''' every other field depends on its profile flag.
    ''' </summary>
    Private Function GetOrderItem(ByVal line() As String, Optional ByVal inc As Integer = 0) As IPlugin.Item
        Dim orderitem As New IPlugin.Item
        orderitem.IsDiscount = False
        If selectedProfile.OrderItemNoChk = True Then
            orderitem.ItemNo = line(selectedProfile.OrderItemNoIdx + inc)
        End If
        If selectedProfile.OrderItemQtyChk = True Then
            ' Dots become commas before the text is converted to the numeric quantity, so the
            ' conversion needs a culture that reads a comma as the decimal separator. Without a
            ' quantity column the quantity is 1.
            orderitem.OrderQuantity = Replace(line(selectedProfile.OrderItemQtyIdx + inc), ".", ",")
        Else
            orderitem.OrderQuantity = 1
        End If
        If selectedProfile.OrderItemQtyGiftChk = True Then
            orderitem.OrderQuantityGift = Replace(line(selectedProfile.OrderItemQtyGiftIdx + inc), ".", ",")
        End If
        If selectedProfile.ItemSteuerChk Then
            ' The percent sign is dropped, and a value below 1 is read as a fraction: "0.19"
            ' becomes 19, while "19%" stays 19.
            orderitem.Tax = Replace(Replace(line(selectedProfile.ItemSteuerIdx + inc), ".", ","), "%", "")
            If orderitem.Tax < 1 Then orderitem.Tax = Math.Round(orderitem.Tax * 100, 2)
        End If

        ' The two-character sequence \n in the cell is turned into a real line break.
        orderitem.Desc = Replace(line(selectedProfile.ItemBeschreibungIdx + inc), "\n", vbNewLine)
        orderitem.Name = Replace(line(selectedProfile.ItemBezeichnungIdx + inc), "\n", vbNewLine)
        If selectedProfile.ItemMatchcodeChk = True Then
            orderitem.Matchcode = line(selectedProfile.ItemMatchcodeIdx + inc)
        Else
            ' Without a matchcode column, the item number is used as matchcode as well.
            orderitem.Matchcode = orderitem.ItemNo
        End If
        If selectedProfile.ItemEANChk = True Then
            orderitem.EAN = line(selectedProfile.ItemEANIdx + inc)
        End If
        If selectedProfile.ItemBestandChk Then
            orderitem.StockQuantity = GetDbl(line(selectedProfile.ItemBestandIdx + inc))
        End If
        If selectedProfile.ItemEinheitChk Then
            orderitem.Einheit = line(selectedProfile.ItemEinheitIdx + inc)
        End If
        If selectedProfile.ItemGewichtChk Then
            orderitem.Weight = GetDbl(line(selectedProfile.ItemGewichtIdx + inc))
            ' Weights are converted to kilograms and rounded to five decimals: 1500 grams give 1.5
            ' and 0.2 tonnes give 200.
            Select Case selectedProfile.ItemGewichtsangaben
                Case Profile.Gewichtsangaben.Gramm
                    orderitem.Weight = Math.Round(orderitem.Weight / 1000, 5)
                Case Profile.Gewichtsangaben.Kilogramm
                    orderitem.Weight = orderitem.Weight
                Case Profile.Gewichtsangaben.Tonnen
                    orderitem.Weight = Math.Round(orderitem.Weight * 1000, 5)
            End Select
        End If
        If selectedProfile.ItemLagerortChk Then
            orderitem.Lagerort = line(selectedProfile.ItemLagerortIdx + inc)
        End If
        If selectedProfile.ItemEinzelpreisChk Then

            If Not line(selectedProfile.ItemEinzelpreisIdx + inc) Is Nothing Then
                ' Stueckpreis takes the cell as the unit price. Gesamtpreis divides the cell by
                ' the quantity, so 30 for 4 pieces gives 7.5. Without a quantity column the cell
                ' is used as it is, and a quantity of zero or less leaves the price unset.
                Select Case selectedProfile.ItemPreisePro
                    Case Profile.Artikelpreis.Stueckpreis
                        orderitem.Einzelpreis = GetDbl(line(selectedProfile.ItemEinzelpreisIdx + inc))
                    Case Profile.Artikelpreis.Gesamtpreis
                        If selectedProfile.OrderItemQtyChk = True Then
                            If orderitem.OrderQuantity > 0 Then
                                ' The division converts the cell to a number before GetDbl sees
                                ' it, so here GetDbl only receives the quotient.
                                orderitem.Einzelpreis = GetDbl(line(selectedProfile.ItemEinzelpreisIdx + inc) / orderitem.OrderQuantity)
                            End If
                        Else
                            orderitem.Einzelpreis = GetDbl(line(selectedProfile.ItemEinzelpreisIdx + inc))
                        End If
                End Select
                ' False marks a price taken from the file. A Nothing cell or a disabled price
                ' column sets the flag to True instead.
                orderitem.EinzelpreisAusLexware = False
            Else
                orderitem.EinzelpreisAusLexware = True
            End If
        Else
            orderitem.EinzelpreisAusLexware = True
        End If
        If selectedProfile.ItemRabattProzChk Then
            If Not line(selectedProfile.ItemRabattProzIdx + inc) Is Nothing Then
                ' An x in the discount column, upper or lower case, means a full discount:
                ' DiscValue(100) gives 1.
                If line(selectedProfile.ItemRabattProzIdx + inc).ToLower = "x" Then
                    orderitem.Discount = DiscValue(100)
                Else
                    Select Case selectedProfile.ItemRabattangabeIn
                        ' All four amount modes store the cell unchanged in DiscountAmount. Only
                        ' Prozent is converted, into a fraction by DiscValue.
                        Case Profile.DiscountInput.BetragGesamt
                            orderitem.DiscountAmount = GetDbl(line(selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.BetragProStück
                            orderitem.DiscountAmount = GetDbl(line(selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.ctBetragGesamt
                            orderitem.DiscountAmount = GetDbl(line(selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.ctBetragProStück
                            orderitem.DiscountAmount = GetDbl(line(selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.Prozent
                            orderitem.Discount = DiscValue(GetDbl(line(selectedProfile.ItemRabattProzIdx + inc)))
                    End Select
                End If
            End If
        End If
        Return orderitem
    End Function

    ''' <summary>
    ''' Builds the billing address from the enabled columns. The street is assembled from two
    ''' columns and a last name with spaces is split, so the order of assignments here matters.
    ''' </summary>
    Private Function GetAdress(ByVal line() As String) As IPlugin.Address
        Dim adress As IPlugin.Address = New IPlugin.Address
        If selectedProfile.AdresseAnrede = True Then
            adress.Title = line(selectedProfile.AdresseAnredeIdx)
        End If
        If selectedProfile.AdresseAnsprech = True Then
            adress.Ansprech = line(selectedProfile.AdresseAnsprechIdx)
        End If
        If selectedProfile.AdresseEmail = True Then
            adress.eMail = line(selectedProfile.AdresseEmailIdx)
        End If
        If selectedProfile.AdresseEmail2 = True Then
            adress.eMail2 = line(selectedProfile.AdresseEmail2Idx)
        End If
        If selectedProfile.AdresseFax = True Then
            adress.Telefax = line(selectedProfile.AdresseFaxIdx)
        End If
        If selectedProfile.AdresseFirma = True Then
            adress.Company = line(selectedProfile.AdresseFirmaIdx)
        End If
        If selectedProfile.AdresseHausnummer = True Then
            ' The house number is stored first with a leading space so the street column can be
            ' put in front of it later: "Main" and "5" give "Main 5". Without a street column the
            ' street stays " 5".
            adress.Street = " " & line(selectedProfile.AdresseHausnummerIdx)
        End If
        If selectedProfile.AdresseLand = True Then
            adress.Country = line(selectedProfile.AdresseLandIdx)
        End If
        If selectedProfile.AdresseName = True Then
            adress.LastName = line(selectedProfile.AdresseNameIdx)
        End If
        If selectedProfile.AdresseVorname = True Then
            adress.FirstName = line(selectedProfile.AdresseVornameIdx)
        End If
        ' Reversing, splitting at the first space and reversing back cuts the name at its last
        ' space. "Alpha Beta Gamma" gives last name "Gamma" and first name "Alpha Beta", replacing
        ' any first name read above; a name without a space is left as read.
        Dim parts As String() = Split(StrReverse(adress.LastName), " ", 2)
        If parts.Count > 1 Then
            adress.FirstName = StrReverse(parts(1))
            adress.LastName = StrReverse(parts(0))
        End If
        If selectedProfile.AdresseOrt = True Then
            adress.City = line(selectedProfile.AdresseOrtIdx)
        End If
        If selectedProfile.AdressePLZ = True Then
            adress.PostCode = line(selectedProfile.AdressePLZIdx)
        End If
        If selectedProfile.AdresseStrasse = True Then
            adress.Street = line(selectedProfile.AdresseStrasseIdx) & adress.Street
        End If
        If selectedProfile.AdresseTel1 = True Then
            adress.Telephone = line(selectedProfile.AdresseTel1Idx)
        End If
        If selectedProfile.AdresseTel2 = True Then
            adress.Telephone2 = line(selectedProfile.AdresseTel2Idx)
        End If
        If selectedProfile.AdresseTel3 = True Then
            adress.Telephone3 = line(selectedProfile.AdresseTel3Idx)
        End If
        If selectedProfile.AdresseMobil = True Then
            adress.Mobil = line(selectedProfile.AdresseMobilIdx)
        End If
        If selectedProfile.AdresseWeb = True Then
            adress.Web = line(selectedProfile.AdresseWebIdx)
        End If
        If selectedProfile.AdresseZusatz = True Then
            adress.MiddleName = line(selectedProfile.AdresseZusatzIdx)
        End If
        If selectedProfile.AdresseFreifeldText1Chk Then
            adress.FreifeldText1 = line(selectedProfile.AdresseFreifeldText1Idx)
        End If
        Return adress
    End Function

    ''' <summary>
    ''' Builds the delivery address with the same street and house-number assembly as GetAdress.
    ''' First and last name come only from their own columns and are not split.
    ''' </summary>
    Private Function GetLieferAdress(ByVal line() As String) As IPlugin.Address
        Dim adressD As IPlugin.Address = New IPlugin.Address
        If selectedProfile.LieferAnrede = True Then
            adressD.Title = line(selectedProfile.LieferAnredeIdx)
        End If
        If selectedProfile.LieferAnsprech = True Then
            adressD.Ansprech = line(selectedProfile.LieferAnsprechIdx)
        End If
        If selectedProfile.LieferEmail = True Then
            adressD.eMail = line(selectedProfile.LieferEmailIdx)
        End If
        ' Both e-mail fields are cut to at most 60 characters.
        If adressD.eMail.Length > 60 Then adressD.eMail = adressD.eMail.Substring(0, 60)
        If selectedProfile.LieferEmail2 = True Then
            adressD.eMail2 = line(selectedProfile.LieferEmail2Idx)
        End If
        If adressD.eMail2.Length > 60 Then adressD.eMail2 = adressD.eMail2.Substring(0, 60)
        If selectedProfile.LieferFax = True Then
            adressD.Telefax = line(selectedProfile.LieferFaxIdx)
        End If
        If selectedProfile.LieferFirma = True Then
            adressD.Company = line(selectedProfile.LieferFirmaIdx)
        End If
        If selectedProfile.LieferHausnummer = True Then
            adressD.Street = " " & line(selectedProfile.LieferHausnummerIdx)
        End If
        If selectedProfile.LieferLand = True Then
            adressD.Country = line(selectedProfile.LieferLandIdx)
        End If
        If selectedProfile.LieferName = True Then
            adressD.LastName = line(selectedProfile.LieferNameIdx)
        End If
        If selectedProfile.LieferOrt = True Then
            adressD.City = line(selectedProfile.LieferOrtIdx)
        End If
        If selectedProfile.LieferPLZ = True Then
            adressD.PostCode = line(selectedProfile.LieferPLZIdx)
        End If
        If selectedProfile.LieferStrasse = True Then
            adressD.Street = line(selectedProfile.LieferStrasseIdx) & adressD.Street
        End If
        If selectedProfile.LieferTel1 = True Then
            adressD.Telephone = line(selectedProfile.LieferTel1Idx)
        End If
        If selectedProfile.LieferTel2 = True Then
            adressD.Telephone2 = line(selectedProfile.LieferTel2Idx)
        End If
        If selectedProfile.LieferTel3 = True Then
            adressD.Telephone3 = line(selectedProfile.LieferTel3Idx)
        End If
        If selectedProfile.LieferMobil = True Then
            adressD.Mobil = line(selectedProfile.LieferMobilIdx)
        End If
        If selectedProfile.LieferVorname = True Then
            adressD.FirstName = line(selectedProfile.LieferVornameIdx)
        End If
        If selectedProfile.LieferWeb = True Then
            adressD.Web = line(selectedProfile.LieferWebIdx)
        End If
        If selectedProfile.LieferZusatz = True Then
            adressD.MiddleName = line(selectedProfile.LieferZusatzIdx)
        End If
        Return adressD
    End Function

    ''' <summary>
    ''' Builds a single perk from the OrderNLIdx column, using OrderNLBezeichnung as both title and
    ''' key. It returns Nothing when the amount is zero, so no perk is added for such records.
    ''' </summary>
    Private Function GetNL(ByVal line() As String) As Object
        Dim perk As New IPlugin.Perk
        perk.Title = selectedProfile.OrderNLBezeichnung
        perk.Key = selectedProfile.OrderNLBezeichnung
        ' Tax comes from the first item's tax column, without an item offset, under the same rules
        ' as in GetOrderItem, so "0.07" gives 7. Without that column, and whenever the result is
        ' zero, Standardsteuer is used.
        If selectedProfile.ItemSteuerChk Then
            perk.Tax = Replace(Replace(line(selectedProfile.ItemSteuerIdx), ".", ","), "%", "")
            If perk.Tax < 1 Then perk.Tax = Math.Round(perk.Tax * 100, 2)
        Else
            perk.Tax = selectedProfile.Standardsteuer
        End If
        If perk.Tax = 0 Then perk.Tax = selectedProfile.Standardsteuer

        ' The amount is passed as the file gives it; under a gross-price profile AddPerk nets it.
        perk.Amount = GetDbl(line(selectedProfile.OrderNLIdx))
        If perk.Amount = 0 Then Return Nothing
        Return perk
    End Function

    ''' <summary>
    ''' Takes the payment text from its column. The method becomes Lastschrift only when bank code,
    ''' bank name and account number are all non-empty, and the owner is added only when
    ''' BankabweichenderInhaber is set.
    ''' </summary>
    Private Function GetPayment(ByVal line() As String) As IPlugin.PaymentMethod
        Dim Payment As New IPlugin.PaymentMethod
        If selectedProfile.OrderPaymentIdChk = True Then
            Payment.MethodText = line(selectedProfile.OrderPaymentIdIdx)
        End If
        If selectedProfile.Bank = True Then
            If line(selectedProfile.BankBLZIdx) <> "" And line(selectedProfile.BanknameIdx) <> "" And line(selectedProfile.BankKtoNrIdx) <> "" Then
                Payment.MethodType = IPlugin.PaymentMethodType.Lastschrift

                Payment.BankAccount = line(selectedProfile.BankKtoNrIdx)
                Payment.BankCode = line(selectedProfile.BankBLZIdx)
                Payment.BankName = line(selectedProfile.BanknameIdx)
                If selectedProfile.BankabweichenderInhaber = True Then
                    Payment.BankOwner = line(selectedProfile.BankKtoInhIdx)
                End If
            End If
        End If
        Return Payment
    End Function
    ''' <summary>
    ''' Treats values of 1 or more as percentages and turns them into a fraction rounded to four
    ''' decimals; smaller values pass unchanged. So 15 gives 0.15, 0.15 stays 0.15, and 1 gives
    ''' 0.01.
    ''' </summary>
    Private Function DiscValue(ByVal disc As Double) As Double
        If disc >= 1 Then
            disc = Math.Round(disc / 100, 4)
        End If
        Return disc
    End Function
    ''' <summary>
    ''' Makes the parsed item a free gift line: the quantity becomes OrderQuantityGift and all
    ''' price, total and tax fields become zero. EinzelpreisAusLexware is False, as for items whose
    ''' price was read from the file.
    ''' </summary>
    Private Function ItemAsGift(ByVal item As IPlugin.Item) As IPlugin.Item
        item.OrderPrice = 0
        item.Einzelpreis = 0
        item.EinzelpreisAusLexware = False
        item.OrderQuantity = item.OrderQuantityGift
        item.RowTotal = 0
        item.Tax = 0
        item.TaxAmount = 0
        Return item
    End Function
#Region "Private Functions"

    ''' <summary>
    ''' Removes "EUR" and returns 0 for empty text. Otherwise it turns commas into dots and lets Val
    ''' read the number, skipping blanks and stopping at the first character it cannot use, so
    ''' "12,50 EUR" gives 12.5.
    ''' </summary>
    Private Function GetDbl(ByVal txt As String) As Double
        txt = Replace(txt, "EUR", "")
        Return IIf(txt = "", 0, Val(Replace(txt, ",", ".")))
    End Function
    ''' <summary>
    ''' Returns the fields of the row-th record of the whole text, parsing from the start on every
    ''' call with the delimiter chosen by selectedProfile.csvType and with trimmed fields. Blank
    ''' lines are not counted, because the parser skips them. A row of zero or less returns Nothing,
    ''' and so does a row past the last record, because ReadFields then returns Nothing.
    ''' </summary>
    Private Function SplitCSVString(ByVal line As String, ByVal row As Integer) As String()
        Dim cell As Object = Nothing
        ' TextFieldParser reads from a stream, so the text is turned into UTF-8 bytes, which the
        ' parser decodes back as UTF-8.
        Dim byteArray() As Byte = Encoding.UTF8.GetBytes(line)
        Dim memStream As New MemoryStream(byteArray)
        Using TfParser As New Microsoft.VisualBasic.FileIO.TextFieldParser(memStream)
            With TfParser
                .TextFieldType = FileIO.FieldType.Delimited
                Select Case selectedProfile.csvType
                    Case Profile.csvTypelist.kommagetrennt
                        .Delimiters = New String() {","}
                    Case Profile.csvTypelist.semikolongetrennt
                        .Delimiters = New String() {";"}
                    Case Profile.csvTypelist.tabgetrennt
                        .Delimiters = New String() {vbTab}
                End Select
                .TrimWhiteSpace = True
            End With
            ' Reading row times leaves cell holding the last record read. Quoted fields may span
            ' lines, so a record is not always one physical line.
            For i = 1 To row
                cell = TfParser.ReadFields
            Next
        End Using
        memStream.Dispose()

        Return cell
    End Function
    ''' <summary>
    ''' Repairs text whose UTF-8 bytes were read with the default code page. The string is turned
    ''' back into those bytes, decoded as UTF-8, and returned in the default encoding. With a
    ''' single-byte Western code page, a "ü" that arrived as two characters comes back as one.
    ''' </summary>
    Private Function decode(ByVal txt As String) As String
        Dim b = Encoding.Convert(Encoding.UTF8, Encoding.Default, Encoding.Default.GetBytes(txt))
        Return Encoding.Default.GetString(b)
    End Function
    ''' <summary>
    ''' Counts extra positions per id in dt. A tag that is already recorded is ignored. Otherwise
    ''' the id is the text after the last "#" in txt, and its row is either created with a count of
    ''' 1 or has its count raised and the tag appended.
    ''' </summary>
    Private Function CollectGalrebexPositionen(ByVal dt As DataTable, ByVal txt As String, ByVal tag As String) As DataTable
        ' Each tag is stored wrapped in #, so the LIKE test matches whole tags only: A1 is not
        ' found inside "#A10#".
        If dt.Select("tag LIKE '%#" & tag & "#%'").Count > 0 Then
            Return dt
        Else
            Dim parts As String() = Split(txt, "#")
            ' "X#123" with tag A1 adds row 123 with value 1 and tag "#A1#". "Y#123" with tag B2
            ' then gives value 2 and tag "#A1##B2#", and a second A1 changes nothing.
            If dt.Select("id = '" & parts(parts.Count - 1) & "'").Count = 0 Then
                dt.Rows.Add(parts(parts.Count - 1), 1, "#" & tag & "#")
            Else
                For Each dr As DataRow In dt.Rows
                    If dr("id") = parts(parts.Count - 1) Then
                        dr("value") += 1
                        dr("tag") &= "#" & tag & "#"
                    End If
                Next
            End If
        End If
        Return dt
    End Function
#End Region

End Class
