Imports System.IO

''' <summary>
''' Writes the files of frmTransfercsvExport: Openfile, one Write… call, Close. Every line goes
''' through WriteRow with the separator of the profile's csvType (";" when the type names none);
''' a field holding the separator, a quote or a line break is quoted.
''' </summary>
Public Class csvExport
    Private sw As StreamWriter
    Private sep As String = ";"

    Public Function Openfile(folder As String, fileName As String) As Boolean
        Select Case selectedProfile.csvType
            Case Profile.csvTypelist.kommagetrennt, Profile.csvTypelist.kommagetrennt_kunde, Profile.csvTypelist.kommagetrennt_Auftrag, Profile.csvTypelist.direktimport_komma, Profile.csvTypelist.direktimport_komma_kunde, Profile.csvTypelist.direktimport_komma_lieferant, Profile.csvTypelist.direktimport_komma_projekt
                sep = ","
            Case Profile.csvTypelist.tabgetrennt, Profile.csvTypelist.tabgetrennt_kunde
                sep = vbTab
            Case Profile.csvTypelist.pipegetrennt, Profile.csvTypelist.pipegetrennt_kunde
                sep = "|"
            Case Else
                sep = ";"
        End Select
        Try
            Directory.CreateDirectory(folder)
            sw = New StreamWriter(Path.Combine(folder, fileName), False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Close()
        If sw IsNot Nothing Then sw.Close()
        sw = Nothing
    End Sub

    ''' <summary>
    ''' Writes the table as it was selected, with a header line. kennung is the order-type list of
    ''' the export ("()" when none is passed); it does not change the file.
    ''' </summary>
    Public Function WriteOrders(orders As DataTable, kennung As Object) As Boolean
        Try
            WriteTable(orders, True, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub WriteDatatable2csv(dt As DataTable, header As Boolean, quote As Boolean)
        WriteTable(dt, header, quote)
    End Sub

    Public Sub WriteCsvClients(clients As DataTable)
        WriteTable(clients, True, True)
    End Sub

    Public Sub WriteCsvItemsTable(items As DataTable, lieferant As DataTable, warengrp As DataTable, barcode As DataTable, ek As DataTable, vk As DataTable, brutto As Boolean)
        WriteRow({"Artikelnummer", "Barcode", "Bezeichnung", "Einheit", "Warengruppe", "MwSt", "VK", "EK", "Lieferant"})
        WriteItems(items, lieferant, warengrp, barcode, ek, vk, brutto, 1, False)
    End Sub

    Public Sub WriteKasseItemsTable(items As DataTable, lieferant As DataTable, warengrp As DataTable, barcode As DataTable, ek As DataTable, vk As DataTable, brutto As Boolean, multi As Double)
        WriteItems(items, lieferant, warengrp, barcode, ek, vk, brutto, multi, True)
    End Sub

    Public Sub WriteKasseItemsTableNormal(items As DataTable, lieferant As DataTable, warengrp As DataTable, barcode As DataTable, ek As DataTable, vk As DataTable, brutto As Boolean, multi As Double)
        WriteItems(items, lieferant, warengrp, barcode, ek, vk, brutto, multi, False)
    End Sub

    Public Sub WriteKasseItemsQtyTable(items As DataTable, lieferant As DataTable, warengrp As DataTable, barcode As DataTable, ek As DataTable, vk As DataTable, brutto As Boolean)
        WriteItems(items, lieferant, warengrp, barcode, ek, vk, brutto, 1, True, True)
    End Sub

    ''' <summary>
    ''' One line per article with its main barcode; allBarcodes adds a line for each FK_Barcode entry
    ''' of the article. VK is netto, or brutto with the tax rate of the goods group; multi scales the
    ''' prices (1 writes euros with two decimals, 100 cents and so on). qty writes the short form
    ''' Artikelnummer, Barcode, 1 as the standard packing unit, VK.
    ''' </summary>
    Private Sub WriteItems(items As DataTable, lieferant As DataTable, warengrp As DataTable, barcode As DataTable, ek As DataTable, vk As DataTable, brutto As Boolean, multi As Double, allBarcodes As Boolean, Optional qty As Boolean = False)
        If items Is Nothing Then Return
        For Each item As DataRow In items.Rows
            Dim tax As Double = Num(Lookup(warengrp, "WarengrpNr", item("WarengrpNr"), "dftProzent"))
            Dim price As Double = Num(Lookup(vk, "ArtikelNr", item("ArtikelNr"), "Vk_preis_eur")) * If(brutto, 1 + tax / 100, 1)
            Dim codes As New List(Of Object) From {item("szHauptbarcode")}
            If allBarcodes AndAlso barcode IsNot Nothing Then codes.AddRange(barcode.Select("lArtikelID = " & item("SheetNr")).Select(Function(r) r("szBarcode")))
            For Each code In codes
                If qty Then
                    WriteRow({item("ArtikelNr"), code, 1, Money(price, multi)})
                Else
                    WriteRow({item("ArtikelNr"), code, item("Bezeichnung"), item("Einheit"), Lookup(warengrp, "WarengrpNr", item("WarengrpNr"), "Bezeichnung"), tax, Money(price, multi), Money(Num(Lookup(ek, "ArtikelNr", item("ArtikelNr"), "Ek_preis_eur")), multi), Lookup(lieferant, "ArtikelNr", item("ArtikelNr"), "LieferantenNr")})
                End If
            Next
        Next
    End Sub

#Region "i-Deal"
    ' Lexware columns are written under their own names, except address, communication, company and
    ' person, which carry the column names of i-Deal's tables as its transaction log reports them
    ' (csvImport.GetiClientData, csvImport.GetAdressiDeal).

    ''' <summary>
    ''' One line per position of GetOrder (FK_Auftrag joined with FK_AuftragPos).
    ''' </summary>
    Public Sub WriteiDealOrderTable(dt As DataTable)
        WriteTable(dt, True, True, "AuftragsNr", "AuftragsKennung", "Datum_erfassung", "KundenNr", "PosNr", "ArtikelNr", "Artikel_Bezeichnung", "Artikel_Menge", "Artikel_Einheit", "Summen_preis", "Summen_netto", "Summen_ust_proz")
    End Sub

    ''' <summary>
    ''' One line per order: the order's columns repeat on each of its position rows.
    ''' </summary>
    Public Sub WriteiDealInvoiceTable(dt As DataTable)
        If dt IsNot Nothing Then WriteTable(dt.DefaultView.ToTable(True, "AuftragsNr", "AuftragsKennung", "Datum_erfassung", "KundenNr", "Summen_netto_haupt", "Summen_ust_gesamt", "Summen_gesamt"), True, True)
    End Sub

    ''' <summary>
    ''' NameDt is the name of the article's product group, looked up by ID in produktgruppen.
    ''' </summary>
    Public Sub WriteiDealItemTable(dt As DataTable, produktgruppen As DataTable)
        If dt Is Nothing Then Return
        dt = dt.Copy()
        If Not dt.Columns.Contains("NameDt") Then dt.Columns.Add("NameDt")
        For Each row As DataRow In dt.Rows
            row("NameDt") = Lookup(produktgruppen, "ID", row("Produktgruppe-ID"), "NameDt")
        Next
        WriteTable(dt, True, True, "ArtikelNr", "Bezeichnung", "Einheit", "szHauptbarcode", "Steuersatz", "Produktgruppe-ID", "NameDt")
    End Sub

    Public Sub WriteiDealItemDescriptionTable(dt As DataTable)
        WriteTable(dt, True, True, "ArtikelNr", "DescriptDt")
    End Sub

    Public Sub WriteiDealPricelistTable(dt As DataTable)
        WriteTable(dt, True, True)
    End Sub

    Public Sub WriteiDealPriceTypeDescTable(dt As DataTable)
        WriteTable(dt, True, True)
    End Sub

    Public Sub WriteiDealPaymenttermsTable(dt As DataTable)
        WriteTable(dt, True, True)
    End Sub

    Public Sub WriteStaffTable(dt As DataTable)
        WriteTable(dt, True, True)
    End Sub

    Public Sub WriteiDealPersonTable(dt As DataTable)
        WriteTable(dt, True, True, "companyRefNo=KundenNr", "salutation=Anschrift_Anrede", "firstName=Anschrift_Vorname", "lastName=Anschrift_Name")
    End Sub

    Public Sub WriteiDealAddressTable(dt As DataTable)
        WriteTable(dt, True, True, "companyRefNo=KundenNr", "addressNo=SheetNr", "street=TRIM(Anschrift_Strasse + ' ' + Anschrift_HausNr)", "postalCode=Anschrift_Plz", "city=Anschrift_Ort", "country=Anschrift_Land")
    End Sub

    Public Sub WriteiDealCompanyTable(dt As DataTable)
        WriteTable(dt, True, True, "companyNo=KundenNr", "companyName=Anschrift_Firma", "vatIDValue=Kontierung_EG_ID_Nr")
    End Sub

    ''' <summary>
    ''' One line per filled number, with the types i-Deal uses (tel, mobile, email).
    ''' </summary>
    Public Sub WriteiDealCommunicationTable(dt As DataTable)
        If dt Is Nothing Then Return
        Dim types() As String = {"tel", "mobile", "email"}, cols() As String = {"Anschrift_Tel1", "Anschrift_MobilTel", "Anschrift_EMail"}
        WriteRow({"companyRefNo", "type", "data"})
        For Each row As DataRow In dt.Rows
            For i As Integer = 0 To 2
                If Convert.ToString(row(cols(i))) <> "" Then WriteRow({row("KundenNr"), types(i), row(cols(i))})
            Next
        Next
    End Sub

    ''' <summary>
    ''' The profile settings the other files are written with.
    ''' </summary>
    Public Sub WriteiDealConfigFile()
        WriteRow({"key", "value"})
        WriteRow({"priceGroup", selectedProfile.PreisgruppeExport})
        WriteRow({"taxRate", selectedProfile.Standardsteuer})
    End Sub
#End Region

    ''' <summary>
    ''' map lists "header=column" (or just "column") in file order, all columns when empty. A source
    ''' that is no column is taken as a DataColumn expression, e.g. TRIM(a + ' ' + b); it stays empty
    ''' when the expression does not fit the table.
    ''' </summary>
    Private Sub WriteTable(dt As DataTable, header As Boolean, quote As Boolean, ParamArray map() As String)
        If dt Is Nothing Then Return
        Dim t As DataTable = dt.Copy()
        If map.Length = 0 Then map = (From c As DataColumn In t.Columns Select c.ColumnName).ToArray()
        Dim cols As New List(Of String)
        For Each m As String In map
            Dim src As String = m.Substring(m.IndexOf("=") + 1)
            If Not t.Columns.Contains(src) Then
                Dim c As DataColumn = t.Columns.Add()
                Try
                    c.Expression = src
                Catch ex As Exception
                End Try
                src = c.ColumnName
            End If
            cols.Add(src)
        Next
        If header Then WriteRow(map.Select(Function(m) m.Split("="c)(0)), quote)
        For Each row As DataRow In t.Rows
            WriteRow(cols.Select(Function(c) row(c)), quote)
        Next
    End Sub

    Private Sub WriteRow(values As IEnumerable, Optional quote As Boolean = True)
        Dim cells As New List(Of String)
        For Each v In values
            Dim s As String = Convert.ToString(v)
            If quote AndAlso (s.Contains(sep) OrElse s.Contains("""") OrElse s.Contains(vbCr) OrElse s.Contains(vbLf)) Then s = """" & s.Replace("""", """""") & """"
            cells.Add(s)
        Next
        sw.WriteLine(String.Join(sep, cells))
    End Sub

    ''' <summary>
    ''' col of the first row of dt whose key equals value, "" when there is none or dt lacks either column.
    ''' </summary>
    Private Function Lookup(dt As DataTable, key As String, value As Object, col As String) As Object
        If dt Is Nothing OrElse Not dt.Columns.Contains(key) OrElse Not dt.Columns.Contains(col) Then Return ""
        Dim rows() As DataRow = dt.Select("[" & key & "] = '" & Convert.ToString(value).Replace("'", "''") & "'")
        Return If(rows.Length > 0, rows(0)(col), "")
    End Function

    Private Function Num(value As Object) As Double
        Return If(IsNumeric(value), CDbl(value), 0)
    End Function

    Private Function Money(price As Double, multi As Double) As String
        Return If(multi = 1, price.ToString("0.00"), Math.Round(price * multi).ToString())
    End Function
End Class

Public Enum iDealType
    SystemConfiguration
    Orders
    Invoice
    Items
    Pricelist
    PriceTypeDesc
    ItemDescription
    Paymentterms
    Staff
    Person
    Adress
    Communication
    Company
End Enum
