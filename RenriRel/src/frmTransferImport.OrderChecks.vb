' Checks imported orders against the database and rewrites them before import. Missing customer
' numbers are filled in from the billing e-mail or address. Customer and article identifiers kept
' in user-defined fields are mapped to the real numbers. The order type is set by whether the
' number belongs to a customer or a supplier, and orders without a customer are split per article
' supplier. The Bestellbestand helpers sum ordered quantities per article key and batch into a
' DataTable of (Nr, Qty, Charge) rows; CheckBestellungAuslieferbar reads rows of that shape by
' article name. SaveShopfactoryFileIncLog writes the output XML and the log into a fresh
' timestamped folder.
Imports System.IO
Imports System.Xml
Imports LexPDF4Net
Imports LexOfficeCode
Imports RestSharp
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False at the first item whose row is found by name, belongs to a stock-managed
    ''' article and has less stock than its Qty. Items with no matching row, or with more than one,
    ''' are skipped, so an empty order returns True.
    ''' </summary>
    Private Function CheckBestellungAuslieferbar(order As IPlugin.Order, dt As DataTable) As Boolean
        For Each itm In order.Items
            Dim item As IPlugin.Item = DirectCast(itm, IPlugin.Item)
            ' Single quotes are doubled for the DataTable filter syntax, e.g. a name O'Neil
            ' becomes Nr = 'O''Neil'.
            Dim rows = dt.Select("Nr = '" & Replace(item.Name, "'", "''") & "'")
            If rows.Count = 1 Then
                Dim row As DataRow = rows(0)
                ' Only articles flagged bStatus_lager = 1 are checked; other articles never block
                ' delivery.
                If Main.lc.GetValue($"SELECT bStatus_lager FROM FK_Artikel WHERE Bezeichnung = '{Replace(row("Nr").ToString(), "'", "''")}'") = 1 Then
                    ' The comparison uses the row's Qty rather than the item's own quantity, so a
                    ' table that sums several lines per article checks their total against stock.
                    If GetLagerbestand(row("Nr"), "Bezeichnung") < row("Qty") Then
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Acts only when CustomerID is empty. It first looks for an exact e-mail match, then, if that
    ''' found nothing and at least one address part is set, for a customer matching company, last
    ''' name, first name and city together. The order is changed in place and returned.
    ''' </summary>
    Private Function AddClientNumberToOrder(o As IPlugin.Order) As IPlugin.Order
        If String.IsNullOrEmpty(o.CustomerID) Then
            ' Both operands of And are evaluated. A Nothing e-mail compares equal to "" in VB, so
            ' the test is False without an exception.
            If o.BillingAddress.eMail IsNot Nothing And o.BillingAddress.eMail <> "" Then
                o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(o.BillingAddress.eMail, "'", "''") & "'")
            End If
            If String.IsNullOrEmpty(o.CustomerID) AndAlso (o.BillingAddress.Company IsNot Nothing Or o.BillingAddress.LastName IsNot Nothing Or o.BillingAddress.FirstName IsNot Nothing Or o.BillingAddress.City IsNot Nothing) Then
                ' A missing part concatenates as '' and ISNULL(column,'') turns NULL columns into
                ' '', so an order without a company matches customers whose Anschrift_Firma is
                ' NULL or empty.
                o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & Replace(o.BillingAddress.Company, "'", "''") & "','') AND ISNULL(Anschrift_Name,'')=ISNULL('" & Replace(o.BillingAddress.LastName, "'", "''") & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & Replace(o.BillingAddress.FirstName, "'", "''") & "','') AND ISNULL(Anschrift_Ort,'')=ISNULL('" & Replace(o.BillingAddress.City, "'", "''") & "','')")
            End If
        End If
        Return o
    End Function

    ''' <summary>
    ''' Applies the same two-step lookup as AddClientNumberToOrder to every order and collects the
    ''' orders into a new Collection in input order; the two copies must be kept in step when the
    ''' matching rules change.
    ''' </summary>
    Private Function AddClientNumbersToOrders(c As Collection) As Collection
        Dim tmpCol As New Collection
        For Each o As IPlugin.Order In c
            If String.IsNullOrEmpty(o.CustomerID) Then
                If o.BillingAddress.eMail IsNot Nothing And o.BillingAddress.eMail <> "" Then
                    o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(o.BillingAddress.eMail, "'", "''") & "'")
                End If
                If String.IsNullOrEmpty(o.CustomerID) AndAlso (o.BillingAddress.Company IsNot Nothing Or o.BillingAddress.LastName IsNot Nothing Or o.BillingAddress.FirstName IsNot Nothing Or o.BillingAddress.City IsNot Nothing) Then
                    o.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & Replace(o.BillingAddress.Company, "'", "''") & "','') AND ISNULL(Anschrift_Name,'')=ISNULL('" & Replace(o.BillingAddress.LastName, "'", "''") & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & Replace(o.BillingAddress.FirstName, "'", "''") & "','') AND ISNULL(Anschrift_Ort,'')=ISNULL('" & Replace(o.BillingAddress.City, "'", "''") & "','')")
                End If
            End If
            tmpCol.Add(o)
        Next
        Return tmpCol
    End Function

    ''' <summary>
    ''' The folder name is the current time under the profile's Exportpath. If that folder exists, "
    ''' (2)", " (3)" and so on are tried until one is free. MkDir runs outside the Try, so a failure
    ''' to create the folder is not caught here.
    ''' </summary>
    Private Sub SaveShopfactoryFileIncLog()
        Dim exportdir = Main.selectedProfile.Exportpath & "\" & Now.ToString("yyyy-MM-dd HH.mm.ss")
        If Directory.Exists(exportdir) Then
            Dim suffix = 2
            While Directory.Exists(exportdir & " (" & suffix & ")")
                suffix += 1
            End While
            exportdir &= " (" & suffix & ")"
        End If
        exportdir &= "\"
        MkDir(exportdir)
        ' The "lf" counter is raised before anything is written, so it also counts runs whose file
        ' writing then fails.
        Main.rw.SaveC("lf", Main.rw.ReadC("lf", 0) + 1)
        Try
            xmlShopfactory.Close(exportdir & "shopfactory.xml")
            SaveLog(exportdir & "ImportLog.txt")
        Catch ex As IOException
            AddLog(ex.Message, "", LogIcons.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Treats the incoming CustomerID as a value stored in customer field szUserdefined&lt;N&gt;,
    ''' where N is the profile's CheckKundenIDFreifeldNr spliced into the column name. On a hit, the
    ''' ID is replaced with that customer's KundenNr. On a miss, an error is logged and the original
    ''' ID is kept.
    ''' </summary>
    Public Function RecalcClientIDs(col As Collection) As Collection
        Dim tmpCol As New Collection
        For Each o As IPlugin.Order In col
            Dim tmpO As IPlugin.Order = o
            If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE szUserdefined" & Main.selectedProfile.CheckKundenIDFreifeldNr & " = '" & Replace(o.CustomerID, "'", "''") & "'") Then
                tmpO.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE szUserdefined" & Main.selectedProfile.CheckKundenIDFreifeldNr & " = '" & Replace(o.CustomerID, "'", "''") & "'")
            Else
                AddLog("Kunde " & o.CustomerID & " wurde nicht im Kundenfreifeld " & Main.selectedProfile.CheckKundenIDFreifeldNr & " gefunden", "", LogIcons.Error)
            End If
            tmpO.Items = New Collection
            For Each i As IPlugin.Item In o.Items
                tmpO.Items.Add(i)
            Next
            tmpCol.Add(tmpO)
        Next
        Return tmpCol
    End Function

    ''' <summary>
    ''' Runs up to three independent mappings per item, each switched on by its own profile flag:
    ''' article number, EAN and matchcode. A value is replaced only if it is not found in its own
    ''' column but is found in szUserdefined&lt;CheckArtikelIDFreifeldNr&gt;. For example, ItemNo
    ''' "A1" that is not an ArtikelNr but sits in that field of article 1000 becomes "1000". All
    ''' three mappings share the same field number.
    ''' </summary>
    Public Function RecalcItemIDs(col As Collection) As Collection
        Dim tmpCol As New Collection
        For Each o As IPlugin.Order In col
            Dim tmpO As IPlugin.Order = o
            tmpO.Items = New Collection
            For Each i As IPlugin.Item In o.Items
                If Main.selectedProfile.OrderItemNoChk AndAlso Not Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(i.ItemNo, "'", "''") & "'") AndAlso Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.ItemNo, "'", "''") & "'") Then
                    i.ItemNo = Main.lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.ItemNo, "'", "''") & "'")
                End If
                If Main.selectedProfile.ItemEANChk AndAlso Not Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(i.EAN, "'", "''") & "'") AndAlso Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.EAN, "'", "''") & "'") Then
                    i.EAN = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.EAN, "'", "''") & "'")
                End If
                If Main.selectedProfile.ItemMatchcodeChk AndAlso Not Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE Matchcode = '" & Replace(i.Matchcode, "'", "''") & "'") AndAlso Main.lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.Matchcode, "'", "''") & "'") Then
                    i.Matchcode = Main.lc.GetValue("SELECT Matchcode FROM FK_Artikel WHERE szUserdefined" & Main.selectedProfile.CheckArtikelIDFreifeldNr & " = '" & Replace(i.Matchcode, "'", "''") & "'")
                End If
                tmpO.Items.Add(i)
            Next
            tmpCol.Add(tmpO)
        Next
        Return tmpCol
    End Function

    ''' <summary>
    ''' A number found among customers makes the order an Angebot; a number found only among
    ''' suppliers makes it a Bestellung. Customers are checked first, so a number present in both
    ''' tables counts as a customer. Orders with an empty or unknown number pass through unchanged.
    ''' </summary>
    Public Function AuftragWeWaScan(col As Collection) As Collection
        Dim tmpCol As Collection = New Collection()
        For Each order As IPlugin.Order In col
            If Not String.IsNullOrEmpty(order.CustomerID) Then
                If Main.lc.CheckExistance("SELECT KundenNr FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") Then
                    order.CustomerID = Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'")
                    order.Ordertype = IPlugin.Ordertype.Angebot
                ElseIf Main.lc.CheckExistance("SELECT LieferantenNr FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(order.CustomerID, "'", "''") & "'") Then
                    order.CustomerID = Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(order.CustomerID, "'", "''") & "'")
                    order.Ordertype = IPlugin.Ordertype.Bestellung
                End If
            End If
            tmpCol.Add(order)
        Next

        Return tmpCol
    End Function

    ''' <summary>
    ''' Regroups the items of customer-less orders into one new order per supplier and project
    ''' number, typed from the selected cmbImportType entry.
    ''' </summary>
    Public Function Lieferantenaufträge(col As Collection) As Collection
        Dim tmpCol As Collection = New Collection()
        Dim tmpString As String
        Dim found As Boolean = False

        For Each order As IPlugin.Order In col
            If Not String.IsNullOrEmpty(order.CustomerID) Then
                ' As soon as an order with a CustomerID is reached, the untouched input is
                ' returned and any grouping built so far is dropped.
                Return col
            End If
            For Each itm In order.Items
                Dim item As IPlugin.Item = DirectCast(itm, IPlugin.Item)
                found = False
                If Main.lc.CheckExistance("SELECT LieferantenNr FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") Then
                    tmpString = Main.lc.GetValue("SELECT LieferantenNr FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'")
                Else
                    ' Without a supply source, the profile's default number is used when enabled.
                    ' Otherwise Main.er is set, the error is logged and Nothing is returned, which
                    ' the caller must handle.
                    If Main.selectedProfile.OrderClientIdDefaultChk Then
                        tmpString = Main.selectedProfile.OrderClientIdDefault
                    Else
                        Main.er = True
                        AddLog("Artikel  '" & item.ItemNo & "' wurde kein Lieferant zugeordnet", "", LogIcons.[Error])
                        Return Nothing
                    End If
                End If
                ' Collection indexes start at 1. Example: items A (supplier S1, project P), B (S2,
                ' P) and C (S1, P) give two orders, S1 holding A and C and S2 holding B.
                For i As Integer = 1 To tmpCol.Count
                    If tmpCol(i).CustomerID = tmpString AndAlso tmpCol(i).OrderProjektNr = order.OrderProjektNr Then
                        tmpCol(i).Items.add(item)
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    Dim tmpOrder = New IPlugin.Order()
                    tmpOrder.Ordertype = cmbImportType.SelectedItem("Kennung").ToString()
                    tmpOrder.CustomerID = tmpString
                    tmpOrder.OrderProjektNr = order.OrderProjektNr
                    tmpOrder.Items = New Collection()
                    tmpOrder.Items.Add(item)
                    tmpCol.Add(tmpOrder)
                End If
            Next
        Next
        Return tmpCol
    End Function

    ''' <summary>
    ''' Only acts for the Excel/CSV file types. The scanner block picks the WA entry when clientNo
    ''' is a customer and the WE entry otherwise. The later auto-import block runs afterwards and
    ''' can override that choice. Entries are matched by Bezeichnung; the last matching index wins,
    ''' and with no match SelectedIndex stays as it was.
    ''' </summary>
    Private Sub ChangecmbImportType_Autoimport(clientNo As String)
        If (Main.Lictype.FileType = Main.FileType.ExcelCSVImport Or Main.Lictype.FileType = Main.FileType.csvOhneExcelImport) And chkautomatischerImportScanner.Checked Then
            If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(clientNo, "'", "''") & "'") Then
                For i As Integer = 0 To cmbImportType.Items.Count - 1
                    If cmbAutoImportKennungWA.SelectedItem("Bezeichnung") = cmbImportType.Items(i)("Bezeichnung") Then cmbImportType.SelectedIndex = i
                Next
            Else
                For i As Integer = 0 To cmbImportType.Items.Count - 1
                    If cmbAutoImportKennungWE.SelectedItem("Bezeichnung") = cmbImportType.Items(i)("Bezeichnung") Then cmbImportType.SelectedIndex = i
                Next
            End If
        End If

        ' Special code "1086" in the profile enables this block even when chkImportautomatik is
        ' unchecked.
        If (Main.Lictype.FileType = Main.FileType.ExcelCSVImport Or Main.Lictype.FileType = Main.FileType.csvOhneExcelImport) And (chkImportautomatik.Checked Or Main.selectedProfile.SpecialCode.Contains("1086")) Then
            ' A negative Kennung in an auto-import combo disables that branch. A number that is
            ' neither a customer nor a supplier leaves the selection unchanged.
            If cmbAutoImportDatKennungWA.SelectedItem("Kennung") >= 0 AndAlso Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(clientNo, "'", "''") & "'") Then
                For i As Integer = 0 To cmbImportType.Items.Count - 1
                    If cmbAutoImportDatKennungWA.SelectedItem("Bezeichnung") = cmbImportType.Items(i)("Bezeichnung") Then cmbImportType.SelectedIndex = i
                Next
            ElseIf cmbAutoImportDatKennungWE.SelectedItem("Kennung") >= 0 AndAlso Main.lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(clientNo, "'", "''") & "'") Then
                For i As Integer = 0 To cmbImportType.Items.Count - 1
                    If cmbAutoImportDatKennungWE.SelectedItem("Bezeichnung") = cmbImportType.Items(i)("Bezeichnung") Then cmbImportType.SelectedIndex = i
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keys rows on ItemNo plus Charge and adds OrderQuantity + OrderQuantityGift to a matching
    ''' row, or else appends a row in the positional order Nr, Qty, Charge, with an empty Charge
    ''' stored as "". Example: lines of article 100 with quantities 2 + gift 1 and then 3 leave a
    ''' single row with Qty 6. The same DataTable is returned after being changed in place.
    ''' </summary>
    Private Function Bestellbestand(dt As DataTable, item As IPlugin.Item) As DataTable
        For Each dr As DataRow In dt.Rows
            If dr("Nr") = item.ItemNo And dr("Charge") = item.Charge Then
                dr("Qty") += item.OrderQuantity + item.OrderQuantityGift
                Return dt
            End If
        Next
        dt.Rows.Add(item.ItemNo, item.OrderQuantity + item.OrderQuantityGift, IIf(String.IsNullOrEmpty(item.Charge), "", item.Charge))
        Return dt
    End Function
    ''' <summary>
    ''' Same accumulation as Bestellbestand, keyed on Matchcode instead of the article number.
    ''' </summary>
    Private Function BestellbestandMatchcode(dt As DataTable, item As IPlugin.Item) As DataTable
        For Each dr As DataRow In dt.Rows
            If dr("Nr") = item.Matchcode And dr("Charge") = item.Charge Then
                dr("Qty") += item.OrderQuantity + item.OrderQuantityGift
                Return dt
            End If
        Next
        dt.Rows.Add(item.Matchcode, item.OrderQuantity + item.OrderQuantityGift, IIf(String.IsNullOrEmpty(item.Charge), "", item.Charge))
        Return dt
    End Function
    ''' <summary>
    ''' Same accumulation as Bestellbestand, keyed on EAN.
    ''' </summary>
    Private Function BestellbestandEAN(dt As DataTable, item As IPlugin.Item) As DataTable
        For Each dr As DataRow In dt.Rows
            If dr("Nr") = item.EAN And dr("Charge") = item.Charge Then
                dr("Qty") += item.OrderQuantity + item.OrderQuantityGift
                Return dt
            End If
        Next
        dt.Rows.Add(item.EAN, item.OrderQuantity + item.OrderQuantityGift, IIf(String.IsNullOrEmpty(item.Charge), "", item.Charge))
        Return dt
    End Function
    ''' <summary>
    ''' Same accumulation keyed on Name, which is the key that CheckBestellungAuslieferbar uses to
    ''' look rows up.
    ''' </summary>
    Private Function BestellbestandBezeichnung(dt As DataTable, item As IPlugin.Item) As DataTable
        For Each dr As DataRow In dt.Rows
            If dr("Nr") = item.Name And dr("Charge") = item.Charge Then
                dr("Qty") += item.OrderQuantity + item.OrderQuantityGift
                Return dt
            End If
        Next
        dt.Rows.Add(item.Name, item.OrderQuantity + item.OrderQuantityGift, IIf(String.IsNullOrEmpty(item.Charge), "", item.Charge))
        Return dt
    End Function
End Class
