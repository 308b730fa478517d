Imports System.Data
Imports System.Data.SQLite
Imports System.Linq

Public Class sqlite

    ''' <summary>
    ''' The member names, not the numbers, are what GetNextDocNumber uses: typ.ToString gives
    ''' "invCounter" or "estCounter" as the keyID row in keyValue.
    ''' </summary>
    Public Enum CounterType
        invCounter = 3
        estCounter = 0
    End Enum
    ''' <summary>
    ''' Log line for the import form; every caller in this class passes an empty zeile and picks an
    ''' icon from frmTransferImport.LogIcons.
    ''' </summary>
    Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    ''' <summary>
    ''' The insert loops first raise (1, 0) to reset, then raise one event per row with the row
    ''' count (InsertItems adds one) as max and 1 as the step.
    ''' </summary>
    Event ProgressBar(max As Integer, inc As Integer)
    ''' <summary>
    ''' Single connection shared by every query and insert; Open sets it for reading a received
    ''' database, the export method below sets it for a newly created one, and Close closes it.
    ''' </summary>
    Private sqlConnect As SQLiteConnection
    ''' <summary>
    ''' Created only in the database-creating export method and reused by InsertItems, InsertOrders
    ''' and InsertClients, each replacing its CommandText, so those must run after that method on
    ''' the same instance.
    ''' </summary>
    Private sqlCommand As SQLiteCommand

    ''' <summary>
    ''' Returns True once a connection is open on the database file, which may be given directly as
    ''' .sqlite or as an archive that DecompressData extracts; extraction errors are shown in a
    ''' message box and give False.
    ''' </summary>
    Function Open(path As String) As Boolean
        Try
            path = DecompressData(path)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        ' DecompressData returns Nothing when extraction fails or the archive holds no .sqlite
        ' file.
        If path IsNot Nothing Then
            sqlConnect = New SQLiteConnection("Data Source=" + path)
            sqlConnect.Open()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the files DecompressData extracted into the tmp folder before closing; a failure to
    ''' delete, for example when nothing is there, is ignored.
    ''' </summary>
    Public Sub Close()
        Try
            Kill(AppDataPath + "\tmp\*.*")
        Catch ex As Exception
        End Try

        ' Close may be called without a successful Open, in which case there is no connection to
        ' close.
        If sqlConnect IsNot Nothing Then
            sqlConnect.Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds one IPlugin.Order per document row written on the device and stamps each with the
    ''' editor name found for the database's renrirel key; rows exported by InsertOrders carry a
    ''' fromdevicename marker and are excluded here, so exported documents are not imported again.
    ''' </summary>
    Function ImportOrders() As Collection
        Dim col As Collection = New Collection
        Dim dt As DataTable
        ' The renrirel value is the device key that CheckBearbeiter registers; GetBearbeiter maps
        ' it through the editor list and yields an empty name when it is not listed.
        Dim bearbeiter As String = GetBearbeiter(GetValue("SELECT value FROM keyValue WHERE keyID = 'renrirel'"))

        ' Rows with a null fromdevicename must be named explicitly, since the <> comparison alone
        ' is not true for NULL in SQL.
        dt = GetTable("SELECT * FROM document WHERE fromdevicename <> 'Lexware' OR fromdevicename IS NULL")
        Dim MaxEst As Integer
        Dim MaxInv As Integer
        Dim MaxPo As Integer
        Dim MaxCrn As Integer
        Dim order As Object

        RaiseEvent Message("In der Datenbank befinden sich " & dt.Rows.Count & " neue Aufträge", "", frmTransferImport.LogIcons.Info)

        For Each Row As DataRow In dt.Rows
            ' forSql is False because these values are read back as data, not pasted into SQL; the
            ' queries built from them double their quotes themselves in GetOrder and
            ' GetBillingAdress.
            Row = FixRow(Row, False)
            ' Tracks the highest document number per type; a row of any other type is still
            ' imported, and GetOrder's Case Else decides its type.
            Select Case Row("type")
                Case "est"
                    MaxEst = Math.Max(Row("documentNumber"), MaxEst)
                Case "inv"
                    MaxInv = Math.Max(Row("documentNumber"), MaxInv)
                Case "po"
                    MaxPo = Math.Max(Row("documentNumber"), MaxPo)
                Case "crn"
                    MaxCrn = Math.Max(Row("documentNumber"), MaxCrn)
            End Select
            order = GetOrder(Row)
            If order IsNot Nothing Then
                order.Bearbeiter = bearbeiter
                col.Add(order)
            End If
        Next

        Return col
    End Function

    ''' <summary>
    ''' Assembles an order from a fixed document row: billing and shipping addresses, number, type,
    ''' date, the customer's listID and its items; the row must already have passed FixRow so that
    ''' text columns are strings rather than DBNull.
    ''' </summary>
    Function GetOrder(row As DataRow) As IPlugin.Order
        Dim order As IPlugin.Order = New IPlugin.Order
        Dim obj As Object
        Dim dt As DataTable

        obj = GetBillingAdress(row)
        If obj IsNot Nothing Then order.BillingAddress = obj
        obj = GetShippingAdress(row)
        If obj IsNot Nothing Then order.ShippingAddress = obj
        ' The document number serves as both ID and OrderNumber.
        order.ID = row("documentNumber")
        order.OrderNumber = row("documentNumber")

        ' Reverses the type codes written by InsertOrders (est, po, inv, crn); any other type
        ' falls back to AuswahlCombobox.
        Select Case row("type")
            Case "est" : order.Ordertype = IPlugin.Ordertype.Angebot
            Case "inv" : order.Ordertype = IPlugin.Ordertype.Rechnung
            Case "po" : order.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
            Case "crn" : order.Ordertype = IPlugin.Ordertype.Rechnungskorrektur
            Case Else : order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        End Select

        ' Dates are stored as eight-digit yyyyMMdd text on Android and as day counts otherwise;
        ' ConvertToTime decodes either form.
        order.OrderDate = ConvertToTime(row("documentDate"))

        ' The customer is found by matching all three billing lines; Android keeps customers in
        ' client, the other profile in contact, as InsertClients writes them. Without a match
        ' GetValue returns Nothing for CustomerID.
        If selectedProfile.MobilAndroid Then
            order.CustomerID = GetValue("SELECT listID FROM client WHERE billingaddress1 = '" & Replace(row("addressLine1"), "'", "''") & "' AND billingaddress2 = '" & Replace(row("addressLine2"), "'", "''") & "'" & " AND billingaddress3 = '" & Replace(row("addressLine3"), "'", "''") & "'")
        Else
            order.CustomerID = GetValue("SELECT listID FROM contact WHERE billingaddress1 = '" & Replace(row("addressLine1"), "'", "''") & "' AND billingaddress2 = '" & Replace(row("addressLine2"), "'", "''") & "'" & " AND billingaddress3 = '" & Replace(row("addressLine3"), "'", "''") & "'")
        End If

        ' Items belong to their document through documentID; each item row is fixed with forSql
        ' False for the same reason as the document row.
        dt = GetTable("SELECT * FROM item WHERE documentID = '" & Replace(row("documentID"), "'", "''") & "'")
        If dt IsNot Nothing Then
            order.Items = New Collection
            For Each itemRow As DataRow In dt.Rows
                itemRow = FixRow(itemRow, False)
                obj = GetProduct(itemRow)
                If obj IsNot Nothing Then
                    order.Items.Add(obj)
                End If
            Next
        End If

        Return order
    End Function

    ''' <summary>
    ''' Fills an address from the document's billing lines and, when a matching customer exists,
    ''' adds the phone, mobile, fax and website stored with that customer.
    ''' </summary>
    Function GetBillingAdress(row As DataRow) As Object
        Dim adr As IPlugin.Address = New IPlugin.Address
        Dim a() As String
        Dim dr As DataRow

        If row("addressLine3") <> "" Then
            a = Split(row("addressLine3"), " ", 2)
            If IsNumeric(a(0)) And a.Length = 2 Then
                adr.PostCode = a(0)
                adr.City = a(1)
            Else
                adr.City = a(0)
            End If
        End If
        adr.Street = row("addressLine2")
        ' An empty addressLine1 means a private person whose name is in contactName; otherwise
        ' contactName is the company and addressLine1 the person, which is how InsertOrders writes
        ' company and first and last name.
        If String.IsNullOrEmpty(row("addressLine1")) Then
            ' Split with a limit of 2 cuts at the first space only, so "A B C" gives FirstName A
            ' and LastName "B C"; a single word becomes the LastName.
            a = Split(row("contactName"), " ", 2)
            If a.Length = 2 Then
                adr.FirstName = a(0)
                adr.LastName = a(1)
            Else
                adr.LastName = a(0)
            End If
        Else
            adr.Company = row("contactName")
            a = Split(row("addressLine1"), " ", 2)
            If a.Length = 2 Then
                adr.FirstName = a(0)
                adr.LastName = a(1)
            Else
                adr.LastName = a(0)
            End If
        End If
        adr.eMail = row("emailRecipient")

        ' The lookup is skipped when all three lines are empty, so a blank address is not matched
        ' against customers stored with blank billing lines.
        If Not String.IsNullOrEmpty(row("addressLine1") & row("addressLine2") & row("addressLine3")) Then
            If selectedProfile.MobilAndroid Then
                dr = GetRow("SELECT * FROM client WHERE billingaddress1 = '" & Replace(row("addressLine1"), "'", "''") & "' AND billingaddress2 = '" & Replace(row("addressLine2"), "'", "''") & "'" & " AND billingaddress3 = '" & Replace(row("addressLine3"), "'", "''") & "'")
            Else
                dr = GetRow("SELECT * FROM contact WHERE billingaddress1 = '" & Replace(row("addressLine1"), "'", "''") & "' AND billingaddress2 = '" & Replace(row("addressLine2"), "'", "''") & "'" & " AND billingaddress3 = '" & Replace(row("addressLine3"), "'", "''") & "'")
            End If
            ' Without a matching customer these contact fields stay unset.
            If dr IsNot Nothing Then
                adr.Telephone = dr("phone")
                adr.Mobil = dr("mobile")
                adr.Telefax = dr("fax")
                adr.Web = dr("website")
            End If
        End If

        Return adr
    End Function

    Function GetShippingAdress(row As DataRow) As Object
        Dim adr As IPlugin.Address = New IPlugin.Address
        Dim a() As String

        a = Split(row("shippingAddressLine3"), " ", 2)
        If IsNumeric(a(0)) And a.Length = 2 Then
            adr.PostCode = a(0)
            adr.City = a(1)
        Else
            adr.City = a(0)
        End If
        adr.Street = row("shippingAddressLine2")
        a = Split(row("shippingAddressLine1"), " ", 2)
        If a.Length = 2 Then
            adr.FirstName = a(0)
            adr.LastName = a(1)
        Else
            adr.LastName = a(0)
        End If

        Return adr
    End Function

    ''' <summary>
    ''' Turns an item row into an IPlugin.Item with gross prices: the stored rate is net, and each
    ''' set tax flag multiplies it by its rate.
    ''' </summary>
    Function GetProduct(row As DataRow) As Object
        Dim it As IPlugin.Item = New IPlugin.Item

        it.ItemNo = row("code")
        it.Name = row("description")
        it.Einzelpreis = row("rate")
        it.OrderQuantity = row("quantity")
        ' "Y" is the flag InsertOrders writes for the non-Android profile and "1" the one for
        ' Android. Example: rate 10 with checktax1 gives 11.9, and quantity 2 then gives
        ' OrderPrice 23.8. When both flags are set, both factors apply and Tax keeps the later 7.
        If row("checktax1") = "Y" Or row("checktax1") = "1" Then
            it.Tax = 19
            it.Einzelpreis *= 1.19
        End If
        If row("checktax2") = "Y" Or row("checktax2") = "1" Then
            it.Tax = 7
            it.Einzelpreis *= 1.07
        End If
        it.OrderPrice = it.Einzelpreis * it.OrderQuantity
        ' A line with neither price nor quantity is treated as a text position.
        If it.Einzelpreis = 0 And it.OrderQuantity = 0 Then
            it.PosTyp = IPlugin.PosTyp.Textposition
        End If

        Return it
    End Function

#Region "Data export"

    ''' <summary>
    ''' Creates a fresh device database at file: an existing file is deleted first so that opening
    ''' the connection creates an empty one, then the script from InsertCompanyData runs as a single
    ''' command. The counter arguments take effect only when
    ''' selectedProfile.NummernkreisausVertreter is set.
    ''' </summary>
    Function CreateDBInvoice2go(file As String, Optional taxes As DataTable = Nothing, Optional Bearbeiterserial As String = "", Optional AG As String = "0", Optional AB As String = "0", Optional RG As String = "0", Optional GS As String = "0") As Boolean
        If IO.File.Exists(file) Then
            Try
                IO.File.Delete(file)
            Catch ex As Exception
                RaiseEvent Message("Error 1224, Initialisierung der Datei fehlgeschlagen", "", frmTransferImport.LogIcons.Error)
                Return False
            End Try
        End If

        ' The connection and sqlCommand set here stay open for the InsertItems, InsertOrders and
        ' InsertClients calls that follow.
        sqlConnect = New SQLiteConnection("Data Source=" + file)
        sqlConnect.Open()

        sqlCommand = New SQLiteCommand
        sqlCommand.Connection = sqlConnect
        sqlCommand.CommandText = InsertCompanyData(taxes, Bearbeiterserial, AG, AB, RG, GS)
        Try
            sqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            RaiseEvent Message("Error 1225, " & ex.Message, "", frmTransferImport.LogIcons.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills the numbered &gt;&gt; placeholders of the creation script held in resources and
    ''' returns the finished SQL text.
    ''' </summary>
    Private Function InsertCompanyData(taxes As DataTable, Bearbeiterserial As String, AG As String, AB As String, RG As String, GS As String) As String
        ' Without NummernkreisausVertreter the four counters come from the profile, overriding
        ' whatever the caller passed.
        If Not selectedProfile.NummernkreisausVertreter Then
            AG = selectedProfile.OrderNummernkreisAG
            AB = selectedProfile.OrderNummernkreisAB
            RG = selectedProfile.OrderNummernkreisRG
            GS = selectedProfile.OrderNummernkreisGS
        End If

        Dim write As String

        ' The placeholders map >>11 to AG, >>12 to RG, >>13 to AB and >>14 to GS, note the order.
        ' The iOS script gets each counter plus one: VB converts the string to a number for +, so
        ' "41" + 1 is 42; Android gets "41" as given.
        If selectedProfile.MobilAndroid Then
            write = String.Copy(My.Resources.invoice2goDBCreateAndroid)
            write = write.Replace(">>11", AG)
            write = write.Replace(">>12", RG)
            write = write.Replace(">>13", AB)
            write = write.Replace(">>14", GS)
        Else
            write = String.Copy(My.Resources.invoice2goDBCreateiOS)
            write = write.Replace(">>11", AG + 1)
            write = write.Replace(">>12", RG + 1)
            write = write.Replace(">>13", AB + 1)
            write = write.Replace(">>14", GS + 1)
        End If


        write = write.Replace(">>01", selectedProfile.Firmenname)
        write = write.Replace(">>02", selectedProfile.Firmenanschrift1)
        write = write.Replace(">>03", selectedProfile.Firmenanschrift2)
        write = write.Replace(">>04", selectedProfile.Firmenanschrift3)
        write = write.Replace(">>05", selectedProfile.Firmenkontakt1)
        write = write.Replace(">>06", selectedProfile.Firmenkontakt2)
        write = write.Replace(">>07", selectedProfile.Firmenkontakt3)
        write = write.Replace(">>08", selectedProfile.Firmenkontakt4)
        write = write.Replace(">>09", selectedProfile.Firmenkontakt5)
        ' Placeholder >>10 becomes a three-line bank block: bank name, then "BLZ" with the bank
        ' code, then "KtoNr." with the account number, separated by CR LF.
        write = write.Replace(">>10", selectedProfile.Firmenbankname & vbCrLf & "BLZ " & selectedProfile.FirmenbankBLZ & vbCrLf & "KtoNr." & selectedProfile.Firmenkontonummer)
        ' One tax row sets a single rate and a tax count of 1 in >>19, leaving >>16 and >>18 as
        ' they are; any other row count, or no table, writes the two rates 19 and 7 with a count
        ' of 2.
        If taxes IsNot Nothing Then
            If taxes.Rows.Count = 1 Then
                write = write.Replace(">>15", taxes.Rows(0)("dftProzent"))
                write = write.Replace(">>17", "MwSt." & taxes.Rows(0)("dftProzent") & "%")
                write = write.Replace(">>19", "1")
            Else
                write = write.Replace(">>15", "19")
                write = write.Replace(">>17", "MwSt.19%")
                write = write.Replace(">>16", "7")
                write = write.Replace(">>18", "MwSt.7%")
                write = write.Replace(">>19", "2")
            End If
        Else
            write = write.Replace(">>15", "19")
            write = write.Replace(">>17", "MwSt.19%")
            write = write.Replace(">>16", "7")
            write = write.Replace(">>18", "MwSt.7%")
            write = write.Replace(">>19", "2")
        End If

        ' Without a serial, >>20 gets the MD5 of a random non-negative integer, which GetMd5Hash
        ' returns as 32 upper-case hex characters.
        If String.IsNullOrEmpty(Bearbeiterserial) Then
            Dim rnd As Random = New Random()
            write = write.Replace(">>20", GetMd5Hash(rnd.Next))
        Else
            write = write.Replace(">>20", Bearbeiterserial)
        End If

        Return write
    End Function

    ''' <summary>
    ''' Writes each article row of dt into the product table through the shared sqlCommand; a null
    ''' table counts as success with nothing written, and the first failing insert stops the loop
    ''' with False, leaving the rows before it inserted.
    ''' </summary>
    Function InsertItems(dt As DataTable) As Boolean
        RaiseEvent ProgressBar(1, 0)
        If dt Is Nothing Then Return True

        For Each row As DataRow In dt.Rows
            ' FixRow with forSql doubles single quotes because the values are pasted between
            ' quotes in the INSERT text below; nulls become empty strings or 0.
            row = FixRow(row)
            ' Max is the row count plus one with a step of 1 per row; DoEvents lets the form
            ' repaint between inserts.
            RaiseEvent ProgressBar(dt.Rows.Count + 1, 1)
            Application.DoEvents()

            ' The branches differ only in the taxable value, '1' for Android and 'Y' otherwise,
            ' and in whether Beschreibung is appended on a new line after Bezeichnung when the
            ' ExportInklBeschreibung value converts to True.
            If selectedProfile.MobilAndroid Then
                If CBool(rw.Read("ExportInklBeschreibung", CStr(False), "")) Then
                    ' The price is turned to text and any comma replaced by a dot, so "12,5" is
                    ' written as 12.5 whatever the decimal separator of the current culture.
                    sqlCommand.CommandText = "INSERT INTO product(code, description, rate, taxable, cost, category, listID, syncStatus) VALUES ('" & row("ArtikelNr") & "','" & row("Bezeichnung") & vbCrLf & row("Beschreibung") & "','" & row("Vk_preis_eur").ToString.Replace(",", ".") & "','1','0','','','pending')"
                Else
                    sqlCommand.CommandText = "INSERT INTO product(code, description, rate, taxable, cost, category, listID, syncStatus) VALUES ('" & row("ArtikelNr") & "','" & row("Bezeichnung") & "','" & row("Vk_preis_eur").ToString.Replace(",", ".") & "','1','0','','','pending')"
                End If
            Else
                If CBool(rw.Read("ExportInklBeschreibung", CStr(False), "")) Then
                    sqlCommand.CommandText = "INSERT INTO product(code, description, rate, taxable, cost, category, listID, syncStatus) VALUES ('" & row("ArtikelNr") & "','" & row("Bezeichnung") & vbCrLf & row("Beschreibung") & "','" & row("Vk_preis_eur").ToString.Replace(",", ".") & "','Y','0','','','pending')"
                Else
                    sqlCommand.CommandText = "INSERT INTO product(code, description, rate, taxable, cost, category, listID, syncStatus) VALUES ('" & row("ArtikelNr") & "','" & row("Bezeichnung") & "','" & row("Vk_preis_eur").ToString.Replace(",", ".") & "','Y','0','','','pending')"
                End If
            End If
            Try
                sqlCommand.ExecuteNonQuery()
            Catch ex As Exception
                RaiseEvent Message("Error 1226 " & ex.Message, "", frmTransferImport.LogIcons.Error)
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes each order that has items into document and its items into item, linked by a
    ''' documentID allocated as the table's current maximum plus one; orders without items are
    ''' skipped and logged, and any failed insert returns False.
    ''' </summary>
    Function InsertOrders(dtOrders As DataTable, dtOrderItems As DataTable) As Boolean
        Dim documentID As Integer
        Dim BillAdr As String
        Dim ContactName As String
        Dim sqlBuilder As sqliteBuilder
        Dim rowsItems As DataRow()

        RaiseEvent ProgressBar(1, 0)
        If dtOrders Is Nothing Then Return True

        For Each row As DataRow In dtOrders.Rows
            RaiseEvent ProgressBar(dtOrders.Rows.Count, 1)
            Application.DoEvents()

            row = FixRow(row)

            ' Computed before the item check; a skipped order inserts nothing, so the next order
            ' gets the same value again. GetMax returns 0 on an empty table, so the first document
            ' gets 1.
            documentID = GetMax("document", "documentID") + 1
            ' Matching both number and AuftragsKennung keeps items of different document kinds
            ' that share a number apart.
            rowsItems = dtOrderItems.Select("AuftragsNr = '" & row("AuftragsNr") & "' AND AuftragsKennung = '" & row("AuftragsKennung") & "'")
            If rowsItems.Count = 0 Then
                RaiseEvent Message("Auftragsnummer " & row("AuftragsNr") & " enthält keine Artikel, wird übersprungen", "", frmTransferImport.LogIcons.Info)
                Continue For
            Else
                ' contactName receives the company (empty for private persons) and addressLine1
                ' the person's name; GetBillingAdress relies on this split when documents are read
                ' back.
                ContactName = row("Anschrift_Vorname") & " " & row("Anschrift_Name")
                BillAdr = IIf(row("Anschrift_Firma") = "", "", row("Anschrift_Firma"))

                sqlBuilder = New sqliteBuilder
                sqlBuilder.AddParameter("documentID", documentID)
                sqlBuilder.AddParameter("contactName", BillAdr)
                sqlBuilder.AddParameter("emailRecipient", row("Anschrift_Email"))
                sqlBuilder.AddParameter("addressLine1", ContactName)
                sqlBuilder.AddParameter("addressLine2", row("Anschrift_Strasse") & " " & row("Anschrift_HausNr"))
                sqlBuilder.AddParameter("addressLine3", row("Anschrift_Plz") & " " & row("Anschrift_Ort"))
                ' The shipping name is "Company, First Last" when a company exists, otherwise
                ' "First Last".
                sqlBuilder.AddParameter("shippingAddressLine1", IIf(row("Anschrift_Firma") = "", "", row("Anschrift_Firma") & ", ") & row("Anschrift_Vorname") & " " & row("Anschrift_Name"))
                sqlBuilder.AddParameter("shippingAddressLine2", row("Anschrift_Strasse") & " " & row("Anschrift_HausNr"))
                sqlBuilder.AddParameter("shippingAddressLine3", row("Anschrift_Plz") & " " & row("Anschrift_Ort"))
                sqlBuilder.AddParameter("documentNumber", row("AuftragsNr"))
                ' ConvertTime yields yyyyMMdd text on Android and a day count from its base date
                ' otherwise; the FixRow null date becomes "0" or 1000001 respectively.
                sqlBuilder.AddParameter("documentDate", ConvertTime(row("Datum_erfassung")))
                sqlBuilder.AddParameter("terms", "7")
                sqlBuilder.AddParameter("taxrate1", "19")
                sqlBuilder.AddParameter("taxrate2", "7")
                sqlBuilder.AddParameter("shippingAmount", "0")
                sqlBuilder.AddParameter("discount", "0")
                sqlBuilder.AddParameter("deposit", "0")
                ' The empty-date values differ per profile to match ConvertTime: "0" on Android
                ' and 1000001 otherwise.
                If selectedProfile.MobilAndroid Then
                    sqlBuilder.AddParameter("taxExclusive", "1")
                    sqlBuilder.AddParameter("shippingDate", "0")
                Else
                    sqlBuilder.AddParameter("taxExclusive", "Y")
                    sqlBuilder.AddParameter("shippingDate", "1000001")
                End If
                ' Only invoices (AuftragsKennung 3) carry the delivery method.
                sqlBuilder.AddParameter("shippingVia", IIf(row("AuftragsKennung") = 3, row("Konditionen_Lieferart"), ""))
                sqlBuilder.AddParameter("shippingTrackingNo", "")
                sqlBuilder.AddParameter("shippingFOB", row("BestellNr"))
                ' An unset payment date converts to "0" or 1000001, which marks the document
                ' unpaid; any other date marks it fully paid.
                sqlBuilder.AddParameter("documentStatus", IIf(ConvertTime(row("Datum_zahlung")) = "0" Or ConvertTime(row("Datum_zahlung")) = "1000001", "nicht bezahlt", "Fully Paid"))
                sqlBuilder.AddParameter("partPayment", "0")
                sqlBuilder.AddParameter("datePaid", ConvertTime(row("Datum_zahlung")))
                sqlBuilder.AddParameter("comment", row("Texte_Kopftext"))
                sqlBuilder.AddParameter("createdDate", ConvertTime(row("System_created")))
                ' Kennung 0, 1, 3 and 4 map to est, po, inv and crn; any other value adds no type
                ' column.
                Select Case row("AuftragsKennung")
                    Case 0 : sqlBuilder.AddParameter("type", "est")
                    Case 1 : sqlBuilder.AddParameter("type", "po")
                    Case 3 : sqlBuilder.AddParameter("type", "inv")
                    Case 4 : sqlBuilder.AddParameter("type", "crn")
                End Select

                sqlBuilder.AddParameter("outputStatus", "not send")
                sqlBuilder.AddParameter("syncStatus", "pending")
                sqlBuilder.AddParameter("latitude", "999")
                sqlBuilder.AddParameter("longitude", "999")
                sqlBuilder.AddParameter("folder", "")
                sqlBuilder.AddParameter("salesperson", "")
                ' ImportOrders filters on this marker, so exported documents are not read back as
                ' new orders.
                sqlBuilder.AddParameter("fromdevicename", "Lexware")

                sqlCommand.CommandText = sqlBuilder.InsertCommand("document")
                Try
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    ' The failing SQL is shown and logged before the error text so the offending
                    ' values are visible.
                    MsgBox(sqlCommand.CommandText)
                    RaiseEvent Message(sqlCommand.CommandText, "", frmTransferImport.LogIcons.Error)
                    RaiseEvent Message("Error 1227 " & ex.Message, "", frmTransferImport.LogIcons.Error)
                    Return False
                End Try

                For Each RowItem As DataRow In rowsItems
                    RowItem = FixRow(RowItem)
                    sqlBuilder = New sqliteBuilder
                    ' PosTyp 3 lines are written with code "NL" and their position text as
                    ' description.
                    If RowItem("PosTyp") = 3 Then
                        sqlBuilder.AddParameter("code", "NL")
                        sqlBuilder.AddParameter("description", RowItem("PosText"))
                    Else
                        sqlBuilder.AddParameter("code", RowItem("ArtikelNr"))
                        ' With ExportInklPosBeschreibung true the position text follows the
                        ' article name on a new line.
                        If CBool(rw.Read("ExportInklPosBeschreibung", CStr(False), "")) Then
                            sqlBuilder.AddParameter("description", RowItem("Artikel_Bezeichnung") & vbCrLf & RowItem("PosText"))
                        Else
                            sqlBuilder.AddParameter("description", RowItem("Artikel_Bezeichnung"))
                        End If
                    End If
                    ' rate is Summen_netto_nach_Aufrab divided by Artikel_Menge, e.g. 30 over 3
                    ' gives 10; a zero quantity writes the sum itself, avoiding a division by
                    ' zero. Decimal commas become dots as in InsertItems.
                    sqlBuilder.AddParameter("rate", If(CDbl(RowItem("Artikel_Menge")) = 0, RowItem("Summen_netto_nach_Aufrab"), RowItem("Summen_netto_nach_Aufrab") / RowItem("Artikel_Menge")).ToString.Replace(",", "."))
                    sqlBuilder.AddParameter("quantity", RowItem("Artikel_Menge").ToString.Replace(",", "."))
                    sqlBuilder.AddParameter("taxratemulti", 0)
                    ' The tax rate becomes two flags, checktax1 for 19 and checktax2 for 7,
                    ' written "1"/"0" on Android and "Y"/"N" otherwise; GetProduct accepts both
                    ' spellings. Any other rate leaves both flags off.
                    If selectedProfile.MobilAndroid Then
                        If RowItem("Summen_ust_proz") = 19 Then
                            sqlBuilder.AddParameter("checktax1", "1")
                        Else
                            sqlBuilder.AddParameter("checktax1", "0")
                        End If
                        If RowItem("Summen_ust_proz") = 7 Then
                            sqlBuilder.AddParameter("checktax2", "1")
                        Else
                            sqlBuilder.AddParameter("checktax2", "0")
                        End If
                    Else
                        If RowItem("Summen_ust_proz") = 19 Then
                            sqlBuilder.AddParameter("checktax1", "Y")
                        Else
                            sqlBuilder.AddParameter("checktax1", "N")
                        End If
                        If RowItem("Summen_ust_proz") = 7 Then
                            sqlBuilder.AddParameter("checktax2", "Y")
                        Else
                            sqlBuilder.AddParameter("checktax2", "N")
                        End If
                    End If
                    sqlBuilder.AddParameter("discountrate", "0")
                    ' Links the item to the document row inserted just above.
                    sqlBuilder.AddParameter("documentID", documentID)
                    sqlCommand.CommandText = sqlBuilder.InsertCommand("item")

                    Try
                        sqlCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        RaiseEvent Message("Error 1228 " & ex.Message, "", frmTransferImport.LogIcons.Error)
                        Return False
                    End Try
                Next
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Inserts one customer row per entry, into client on Android and into contact otherwise,
    ''' building the INSERT text directly; the first failure returns False.
    ''' </summary>
    Function InsertClients(dtClients As DataTable) As Boolean
        Dim BillAdr As String
        Dim ContactName As String
        Dim ShippingAddress As String

        RaiseEvent ProgressBar(1, 0)
        If dtClients Is Nothing Then Return True

        For Each row As DataRow In dtClients.Rows
            RaiseEvent ProgressBar(dtClients.Rows.Count, 1)
            Application.DoEvents()

            row = FixRow(row)
            ' BillAdr is the company or, for a private person, the person; ShippingAddress, stored
            ' as billingaddress1, holds the person only when there is a company and is empty
            ' otherwise.
            ContactName = row("Anschrift_Vorname") & " " & row("Anschrift_Name")
            BillAdr = IIf(row("Anschrift_Firma") = "", ContactName, row("Anschrift_Firma"))
            ShippingAddress = IIf(row("Anschrift_Firma") = "", "", ContactName)

            If selectedProfile.MobilAndroid Then
                ' When all six checked delivery fields are empty, the shipping columns repeat the
                ' billing data.
                If row("Liefer_Vorname") = "" And row("Liefer_Name") = "" And row("Liefer_Firma") = "" And row("Liefer_Strasse") = "" And row("Liefer_HausNr") = "" And row("Liefer_Ort") = "" Then
                    sqlCommand.CommandText = "INSERT INTO client(listID, syncstatus, contactname, billingname, billingaddress1, billingaddress2, billingaddress3, shippingname, shippingaddress1, shippingaddress2, shippingaddress3, phone, mobile, fax, pager, email, website, other, notes, terms, territory, taxnumber) " &
                                        "VALUES ('" & row("KundenNr") & "','pending','" & ContactName & "','" & BillAdr & "','" & ShippingAddress & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "','" & BillAdr & "','" & BillAdr & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "'," &
                                   "'" & row("Anschrift_Tel1") & "','" & row("Anschrift_MobilTel") & "','" & row("Anschrift_Fax") & "','" & "" & "','" & row("Anschrift_Email") & "','" & row("Anschrift_Web") & "','" & "" & "','" & row("Bemerkung") & "'," &
                                   "'" & "" & "','" & "" & "','" & "" & "')"
                Else
                    ' ShippingAddressComp falls back to the billing person's name when no delivery
                    ' company is given; it fills both shippingname and shippingaddress1.
                    Dim ShippingContactName As String = row("Liefer_Vorname") & " " & row("Liefer_Name")
                    Dim ShippingAddressComp As String = IIf(row("Liefer_Firma") = "", ContactName, row("Liefer_Firma"))

                    sqlCommand.CommandText = "INSERT INTO client(listID, syncstatus, contactname, billingname, billingaddress1, billingaddress2, billingaddress3, shippingname, shippingaddress1, shippingaddress2, shippingaddress3, phone, mobile, fax, pager, email, website, other, notes, terms, territory, taxnumber) " &
                                        "VALUES ('" & row("KundenNr") & "','pending','" & ContactName & "','" & BillAdr & "','" & ShippingAddress & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "','" & ShippingAddressComp & "','" & ShippingAddressComp & "','" & row("Liefer_Strasse") & " " & row("Liefer_HausNr") & "','" & row("Liefer_Plz") & " " & row("Liefer_Ort") & "'," &
                                   "'" & row("Anschrift_Tel1") & "','" & row("Anschrift_MobilTel") & "','" & row("Anschrift_Fax") & "','" & "" & "','" & row("Anschrift_Email") & "','" & row("Anschrift_Web") & "','" & "" & "','" & row("Bemerkung") & "'," &
                                   "'" & "" & "','" & "" & "','" & "" & "')"
                End If
            Else
                ' The contact table takes two more columns, latitude and longitude, written as
                ' '0'; without delivery data shippingname gets the person and shippingaddress1 the
                ' company, unlike the client variant.
                If row("Liefer_Vorname") = "" And row("Liefer_Name") = "" And row("Liefer_Firma") = "" And row("Liefer_Strasse") = "" And row("Liefer_HausNr") = "" And row("Liefer_Ort") = "" Then

                    sqlCommand.CommandText = "INSERT INTO contact(listID, syncstatus, contactname, billingname, billingaddress1, billingaddress2, billingaddress3, shippingname, shippingaddress1, shippingaddress2, shippingaddress3, phone, mobile, fax, pager, email, website, other, notes, terms, territory, taxnumber, latitude, longitude) " &
                                        "VALUES ('" & row("KundenNr") & "','pending','" & ContactName & "','" & BillAdr & "','" & ShippingAddress & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "','" & row("Anschrift_Vorname") & " " & row("Anschrift_Name") & "','" & row("Anschrift_Firma") & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "'," &
                                   "'" & row("Anschrift_Tel1") & "','" & row("Anschrift_MobilTel") & "','" & row("Anschrift_Fax") & "','" & "" & "','" & row("Anschrift_Email") & "','" & row("Anschrift_Web") & "','" & "" & "','" & row("Bemerkung") & "'," &
                                   "'" & "" & "','" & "" & "','" & "" & "','0','0')"
                Else
                    Dim ShippingContactName As String = row("Liefer_Vorname") & " " & row("Liefer_Name")
                    Dim ShippingAddressComp As String = IIf(row("Liefer_Firma") = "", ContactName, row("Liefer_Firma"))
                    sqlCommand.CommandText = "INSERT INTO contact(listID, syncstatus, contactname, billingname, billingaddress1, billingaddress2, billingaddress3, shippingname, shippingaddress1, shippingaddress2, shippingaddress3, phone, mobile, fax, pager, email, website, other, notes, terms, territory, taxnumber, latitude, longitude) " &
                                        "VALUES ('" & row("KundenNr") & "','pending','" & ContactName & "','" & BillAdr & "','" & ShippingAddress & "','" & row("Anschrift_Strasse") & " " & row("Anschrift_HausNr") & "','" & row("Anschrift_Plz") & " " & row("Anschrift_Ort") & "','" & ShippingAddressComp & "','" & ShippingAddressComp & "','" & row("Liefer_Strasse") & " " & row("Liefer_HausNr") & "','" & row("Liefer_Plz") & " " & row("Liefer_Ort") & "'," &
                                   "'" & row("Anschrift_Tel1") & "','" & row("Anschrift_MobilTel") & "','" & row("Anschrift_Fax") & "','" & "" & "','" & row("Anschrift_Email") & "','" & row("Anschrift_Web") & "','" & "" & "','" & row("Bemerkung") & "'," &
                                   "'" & "" & "','" & "" & "','" & "" & "','0','0')"
                End If
            End If

            Try
                sqlCommand.ExecuteNonQuery()
            Catch ex As Exception
                RaiseEvent Message("Error 1228 " & ex.Message, "", frmTransferImport.LogIcons.Error)
                Return False
            End Try
        Next

        Return True
    End Function

    ''' <summary>
    ''' Increments the keyValue counter named by the enum member and returns its value from before
    ''' the increment: 41 becomes 42 in the table and 41 is returned.
    ''' </summary>
    Private Function GetNextDocNumber(typ As CounterType) As Integer
        ExecuteNonQuery("UPDATE keyValue SET value = value + 1 WHERE keyID = '" & typ.ToString & "'")
        Return CInt(GetValue("SELECT value FROM keyValue WHERE keyID = '" & typ.ToString & "'")) - 1
    End Function

    ''' <summary>
    ''' Receives the null date FixRow writes for empty DateTime columns, so empty dates reach the
    ''' branches below as that value.
    ''' </summary>
    Private Function ConvertTime(d As Date)
        ' Only for LicenseType "5" is the date encoded; otherwise the Date is returned unchanged.
        If Main.lic.License.LicenseType = CStr(5) Then
            If selectedProfile.MobilAndroid Then
                Dim d3 As String = d.ToString("yyyyMMdd")
                ' The FixRow null date is encoded as "0", the empty value the document table uses
                ' on Android.
                If d3 = "19700101" Then Return "0"
                Return d3
            Else
                ' Days since the base date, e.g. 30 days later gives 30; earlier dates, including
                ' the FixRow null date, give a negative span and are stored as 1000001.
                Dim d2 As TimeSpan = d.Subtract("2000-01-01")
                Dim d3 As Integer = d2.Days
                If d2.Days < 0 Then d3 = 1000001
                Return d3
            End If
        Else
            Return d
        End If
    End Function

    ''' <summary>
    ''' Decodes a stored date: eight-character yyyyMMdd text on Android is rebuilt as yyyy-MM-dd for
    ''' CDate, and other lengths such as "0" give Nothing, the default Date; otherwise the text is a
    ''' day count added to the base date.
    ''' </summary>
    Private Function ConvertToTime(d As String) As Date
        If selectedProfile.MobilAndroid Then
            If d.Length = 8 Then
                Return CDate(d.Substring(0, 4) & "-" & d.Substring(4, 2) & "-" & d.Substring(6, 2))
            Else
                Return Nothing
            End If
        Else
            Return CDate("2000-01-01").AddDays(d)
        End If
    End Function

#End Region

#Region "Query & Command"

    ''' <summary>
    ''' Wraps the text in a command and runs it on the shared connection.
    ''' </summary>
    Public Sub ExecuteNonQuery(str As String)
        ExecuteNonQuery(New SQLiteCommand(str))
    End Sub

    ''' <summary>
    ''' Binds the command to the shared connection; on failure it throws an SQLiteException whose
    ''' message carries the original error and the SQL text.
    ''' </summary>
    Sub ExecuteNonQuery(cmd As SQLiteCommand)
        Try
            cmd.Connection = sqlConnect
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            Throw New SQLiteException(SQLiteErrorCode.Error, ex.Message & vbCrLf & cmd.CommandText)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a query and returns its first result table; Fill errors are swallowed and leave the
    ''' DataSet without tables, so a failing query returns Nothing rather than throwing, and callers
    ''' test for Nothing.
    ''' </summary>
    Function GetTable(command As String) As DataTable
        Dim dst As DataSet = New DataSet
        Dim cmd As SQLiteCommand = New SQLiteCommand(command, sqlConnect)
        Dim adp As SQLiteDataAdapter = New SQLiteDataAdapter(cmd)

        Try
            adp.Fill(dst)
        Catch ex As Exception
        Finally
            adp.Dispose()
            cmd.Dispose()
        End Try

        Try
            If dst.Tables.Count > 0 Then Return dst.Tables(0)
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shortcut for SELECT * FROM table WHERE whereClause, with both parts inserted as given.
    ''' </summary>
    Function GetTable(table As String, whereClause As String) As DataTable
        Return GetTable("SELECT * FROM " & table & " WHERE " & whereClause)
    End Function

    Function GetRow(command As String) As DataRow
        Return GetRow(command, True)
    End Function

    ''' <summary>
    ''' Returns the first row only, or Nothing for a failed or empty query; with autoFix the row
    ''' goes through FixRow with forSql, so nulls are replaced and text quotes doubled.
    ''' </summary>
    Function GetRow(command As String, autoFix As Boolean) As DataRow
        Dim dt As DataTable = GetTable(command)

        If dt Is Nothing Then Return Nothing
        If dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            If autoFix Then row = FixRow(row)
            Return row
        End If
        Return Nothing
    End Function

    Function GetRow(table As String, whereClause As String) As DataRow
        Return GetRow(table, whereClause, True)
    End Function

    ''' <summary>
    ''' Same as the command form, built on the table and where-clause overload of GetTable.
    ''' </summary>
    Function GetRow(table As String, whereClause As String, autoFix As Boolean) As DataRow
        Dim dt As DataTable = GetTable(table, whereClause)

        If dt Is Nothing Then Return Nothing
        If dt.Rows.Count > 0 Then
            Dim row As DataRow = dt.Rows(0)
            If autoFix Then row = FixRow(row)
            Return row
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' First column of the first row, read through GetRow with autoFix on; Nothing when no row
    ''' comes back.
    ''' </summary>
    Function GetValue(command As String) As Object
        Dim dr As DataRow
        dr = GetRow(command)

        If dr Is Nothing Then Return Nothing
        If dr.ItemArray.Count > 0 Then
            Return dr(0)
        Else
            Return Nothing
        End If
    End Function

    Function GetValue(command As String, autoFix As Boolean) As Object
        Dim dr As DataRow
        dr = GetRow(command, autoFix)

        If dr Is Nothing Then Return Nothing
        If dr.ItemArray.Count > 0 Then
            Return dr(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the named column instead of the first one.
    ''' </summary>
    Function GetValue(table As String, whereClause As String, column As String) As Object
        Dim dr As DataRow
        dr = GetRow(table, whereClause)

        If dr Is Nothing Then Return Nothing
        If dr.ItemArray.Count > 0 Then
            Return dr(column)
        Else
            Return Nothing
        End If
    End Function

    Function GetValue(table As String, whereClause As String, column As String, autoFix As Boolean) As Object
        Dim dr As DataRow
        dr = GetRow(table, whereClause, autoFix)

        If dr Is Nothing Then Return Nothing
        If dr.ItemArray.Count > 0 Then
            Return dr(column)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' MAX over an empty table is NULL; whether FixRow turns it into an empty string or no row
    ''' comes back, CStr gives "" and 0 is returned. An empty document table thus gives 0, and
    ''' InsertOrders starts at documentID 1.
    ''' </summary>
    Function GetMax(table As String, field As String) As Object
        Dim maxValue As Object = GetValue("SELECT MAX(" & field & ") AS MaxVal FROM " & table)
        If CStr(maxValue) <> "" Then
            Return maxValue
        Else
            Return 0
        End If
    End Function

    Function GetMax(table As String, field As String, whereClause As String) As Object
        Dim maxValue As Object = GetValue("SELECT MAX(" & field & ") AS MaxVal FROM " & table & " WHERE " & whereClause)
        If CStr(maxValue) <> "" Then
            Return maxValue
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' True when the query returns at least one row; a failing query also counts as not existing.
    ''' </summary>
    Function CheckExistance(command As String) As Boolean
        Return GetRow(command) IsNot Nothing
    End Function

    Function CheckExistance(table As String, whereClause As String) As Boolean
        Return GetRow(table, whereClause) IsNot Nothing
    End Function

    ''' <summary>
    ''' Replaces nulls by column type. With forSql, text values also get their single quotes doubled
    ''' for the SQL literals they are put into; imported rows keep their text as it is.
    ''' </summary>
    Function FixRow(row As DataRow, Optional forSql As Boolean = True) As DataRow
        ' Walks the columns by index; nulls get a value matching the column's type so later
        ' comparisons and concatenations need no DBNull checks.
        For i = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(i)) Then
                Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                    ' This null date is the value ConvertTime maps to "0" or 1000001.
                    Case "DateTime" : row(i) = #1/1/1970#
                    Case "UInt16" : row(i) = 0
                    Case "Int16" : row(i) = 0
                    Case "UInt32" : row(i) = 0
                    Case "Int32" : row(i) = 0
                    Case "UInt64" : row(i) = 0
                    Case "Int64" : row(i) = 0
                    Case "Single" : row(i) = 0
                    Case "Double" : row(i) = 0
                    Case "Decimal" : row(i) = 0
                    Case "Byte" : row(i) = 0
                    ' Text and any type not listed get an empty string.
                    Case Else : row(i) = ""
                End Select
            Else
                If forSql AndAlso TypeOf row(i) Is String Then
                    row(i) = CStr(row(i)).Replace("'", "''")
                End If
            End If
        Next

        Return row
    End Function

#End Region

    ''' <summary>
    ''' MD5 of the UTF-8 bytes as 32 upper-case hex characters; x2 gives two lower-case hex digits
    ''' per byte before ToUpper.
    ''' </summary>
    Function GetMd5Hash(input As String) As String
        Dim data As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))
        Dim sBuilder As New System.Text.StringBuilder()
        For i As Integer = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        Return sBuilder.ToString().ToUpper
    End Function

    ''' <summary>
    ''' Bearbeiterliste entries have the form "key;name"; returns the name of the first entry whose
    ''' key matches, or an empty string.
    ''' </summary>
    Function GetBearbeiter(key As String) As String
        For Each zeile As String In globalProfile.Bearbeiterliste
            If key = Split(zeile, ";", -1)(0) Then Return Split(zeile, ";", -1)(1)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when the database's renrirel key is already listed. An unknown key is
    ''' added with a placeholder name while the license's UseCounter exceeds the list count, e.g. 3
    ''' allowed and 2 listed, and the profile is saved; the result is still False until a name is
    ''' assigned in the settings.
    ''' </summary>
    Function CheckBearbeiter() As Boolean
        Dim key As String = GetValue("SELECT value FROM keyValue WHERE keyID = 'renrirel'")

        ' An empty key is only logged; the list lookup still runs with it.
        If String.IsNullOrEmpty(key) Then RaiseEvent Message("keine Bearbeiterkennung in der zu importierenden Datenbank gefunden", "", frmTransferImport.LogIcons.Error)

        For Each zeile As String In globalProfile.Bearbeiterliste
            If key = Split(zeile, ";", -1)(0) Then Return True
        Next
        If lic.License.UseCounter - globalProfile.Bearbeiterliste.Count > 0 Then
            globalProfile.Bearbeiterliste.Add(key & ";hier Bearbeiter zuweisen")
            RaiseEvent Message("neuer Bearbeiterkennung gefunden, bitte zuerst in den Einstellungen einen Bearbeiter zuweisen", "", frmTransferImport.LogIcons.Exclamation)
            ' The profile file lies under the user's application data folder and is named by the
            ' license type.
            Serializer.SerializeProfile(globalProfile, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & _
                                        "\TormeLio\RenriRel\Profiles\" & lic.License.LicenseType, GetType(ProfileGlobal))
        Else
            RaiseEvent Message("keine weiteren Lizenzen für ein mobiles Gerät verfügbar", "", frmTransferImport.LogIcons.Error)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the path of a database file to open: a .sqlite path is returned as is, and anything
    ''' else is copied into the tmp folder as tmp.zip and extracted there through the Windows shell.
    ''' </summary>
    Private Function DecompressData(path As String) As String

        If path.EndsWith(".sqlite") Then
            Return path
        End If

        If Not IO.Directory.Exists(AppDataPath & "\tmp\") Then
            IO.Directory.CreateDirectory(AppDataPath & "\tmp\")
        End If
        ' The tmp folder is emptied first so the search below finds only files from this archive;
        ' deletion errors are ignored.
        Try
            Kill(AppDataPath & "\tmp\*.*")
        Catch ex As Exception
        End Try

        IO.File.Copy(path, AppDataPath & "\tmp\tmp.zip")

        Dim oShell As Shell32.IShellDispatch2
        Dim oFolder As Shell32.Folder

        oShell = CreateObject("Shell.Application")
        oFolder = oShell.NameSpace(AppDataPath & "\tmp\")

        If Not oFolder Is Nothing Then
            Try
                ' CopyHere extracts the archive's items into tmp; an exception here gives Nothing.
                oFolder.CopyHere(oShell.NameSpace(AppDataPath & "\tmp\tmp.zip").Items, Reflection.Missing.Value)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        IO.File.Delete(AppDataPath & "\tmp\tmp.zip")

        Dim oDir As New IO.DirectoryInfo(AppDataPath & "\tmp\")
        Dim oFile As IO.FileInfo

        ' The first file ending in .sqlite is returned; an archive without one gives Nothing,
        ' which Open reports as False.
        For Each oFile In oDir.GetFiles
            If oFile.Name.EndsWith(".sqlite") Then Return oFile.FullName
        Next

        Return Nothing
    End Function

End Class
