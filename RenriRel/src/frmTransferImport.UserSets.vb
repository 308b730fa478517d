' Runs an automatic reorder pass on a timer, reformats scanner input and applies customer-specific
' changes to imported orders, depending on the license and on the special codes of the selected
' profile. The timer pass reads articles below minimum stock that have a priority-1 supplier. It
' skips articles that already have a pending request or an undelivered order, groups the rest into
' one order request per supplier and hands each one to Order. The import helpers share the
' database access lc, the Lexware version lexV, selectedProfile and the license lic. LoadUserSets
' fills tempUserObject for two license names.
Imports RenriRel.IPlugin

Imports Sap.Data.SQLAnywhere
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Data.OleDb
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

#Region " Form Controls "
#End Region

#Region " Timer "
    ''' <summary>
    ''' Builds order requests in memory first, then submits them all at the end, so every supplier
    ''' gets a single request however many of its articles are short.
    ''' </summary>
    Public Sub BestTimer_Tick(sender As Object, e As EventArgs) Handles BestTimer.Tick
        AddLog("Bestellautomatik :: Start", "", LogIcons.Info)
        Dim dtAutomaticOrders As DataTable
        Dim dtCheckOrders As DataTable
        ' Before version 2018, stock and minimum stock sit on the article row. From 2018 on they
        ' come from the per-warehouse tables, and only warehouse 1 is read.
        If lexV < 2018 Then
            dtAutomaticOrders = lc.GetTable("SELECT * FROM FK_Artikel a, FK_ArtikelBezugsQ b WHERE a.bStatus_lager = 1 AND a.Menge_bestand + a.Menge_bestellt - a.Menge_minbestand < 0 AND a.ArtikelNr = b.ArtikelNr AND b.LieferPrio = 1")
            ' Records of kind 15 with their positions are loaded once and filtered in memory per
            ' article below. The same query is used in both branches.
            dtCheckOrders = lc.GetTable("SELECT * FROM FK_Auftrag a, FK_AuftragPos p WHERE a.AuftragsKennung = p.AuftragsKennung and a.AuftragsNr = p.AuftragsNr and a.AuftragsKennung = 15")
        Else
            dtAutomaticOrders = lc.GetTable("SELECT * FROM FK_Artikel a, FK_ArtikelBezugsQ b, FK_LagerBestand l, FK_ArtikelBestandOptionen o WHERE o.lArtikelId = a.SheetNr AND o.lLagerId = 1 AND l.lLagerId = 1 AND l.lArtikelId = a.SheetNr AND a.bStatus_lager = 1 AND l.Bestand + l.Menge_Bestellt - o.Mindestbestand < 0 AND a.ArtikelNr = b.ArtikelNr AND b.LieferPrio = 1")
            dtCheckOrders = lc.GetTable("SELECT * FROM FK_Auftrag a, FK_AuftragPos p WHERE a.AuftragsKennung = p.AuftragsKennung and a.AuftragsNr = p.AuftragsNr and a.AuftragsKennung = 15")
        End If
        ' When no article is below minimum, nothing is created and only the start and end entries
        ' are logged.
        If dtAutomaticOrders IsNot Nothing AndAlso dtAutomaticOrders.Rows.Count > 0 Then
            Dim orders As New Collection
            Dim addedtoorder As Boolean = False
            For Each dr As DataRow In dtAutomaticOrders.Rows
                ' There are three outcomes for an article that already has kind-15 records. If any
                ' record is not forwarded, the article is skipped. If one is forwarded, the kind-5
                ' record it points to is checked. Otherwise the article is reordered.
                If dtCheckOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "'").Count > 0 Then
                    If dtCheckOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "' AND bStatus_weitergefuehrt = 0").Count > 0 Then
                        AddLog("Bestellautomatik: Artikel '" & dr.Item("ArtikelNr") & "' offene Bestellanfrage vorhanden", "", LogIcons.Info)
                        Continue For
                    Else
                        If dtCheckOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "' AND bStatus_weitergefuehrt = 1").Count > 0 Then
                            ' Only the first forwarded row's Verweis_weiter_in_nr is followed. The
                            ' query already restricts the result to kind-5 records with
                            ' bStatus_geliefert = 0.
                            Dim dtOrders As DataTable = lc.GetTable("SELECT * FROM FK_Auftrag a, FK_AuftragPos p WHERE a.bStatus_geliefert = 0 AND a.AuftragsKennung = p.AuftragsKennung and a.AuftragsNr = p.AuftragsNr AND a.AuftragsKennung = 5 AND SheetNr = '" & dtCheckOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "' AND bStatus_weitergefuehrt = 1").FirstOrDefault.Item("Verweis_weiter_in_nr") & "'")
                            If dtOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "'").Count > 0 Then
                                If dtOrders.Select("ArtikelNr = '" & dr.Item("ArtikelNr") & "'").FirstOrDefault.Item("bStatus_geliefert") = "0" Then
                                    AddLog("Bestellautomatik: Artikel '" & dr.Item("ArtikelNr") & "' offene Bestellung vorhanden", "", LogIcons.Info)
                                    Continue For
                                End If
                            End If
                        End If
                    End If
                End If
                ' The search for the supplier's request starts again for every article. A supplier
                ' whose request was created earlier in this pass gets the article appended instead
                ' of a second request.
                addedtoorder = False
                Dim addOrder As IPlugin.Order
                For Each o In orders
                    Dim ibo As IPlugin.Order = CType(o, IPlugin.Order)
                    If ibo.CustomerID = dr.Item("LieferantenNr") Then
                        ' Order is existing, add article with supplier to existing supplier list item
                        Dim ibi As New IPlugin.Item
                        ibi.ItemNo = dr.Item("ArtikelNr")
                        ibi.OrderQuantity = dr.Item("BestellMenge_default")
                        ' The unit price is the purchase price divided by the price factor,
                        ' rounded to 4 places. For example, Ek_preis_eur 12.50 with factor 100
                        ' gives 0.125, and 40 pieces give a RowTotal of 5.0.
                        ibi.Einzelpreis = Math.Round((dr.Item("Ek_preis_eur") / dr.Item("dftEk_Preisfaktor")), 4)
                        ibi.RowTotal = Math.Round(((dr.Item("Ek_preis_eur") / dr.Item("dftEk_Preisfaktor")) * dr.Item("BestellMenge_default")), 4)
                        ibo.Items.Add(ibi)
                        addedtoorder = True
                        AddLog("Bestellautomatik :: Artikel '" & dr.Item("ArtikelNr") & "' zu Bestellanfrage hinzugefügt", "", LogIcons.Info)
                    End If
                Next
                ' Reached only when no request for this LieferantenNr exists yet in orders.
                If Not addedtoorder Then
                    ' New Supplier in Order, create new order
                    Dim ibo As New IPlugin.Order
                    ibo.Ordertype = Ordertype.Bestellanfrage
                    ibo.CustomerID = dr.Item("LieferantenNr")
                    ibo.Items = New Collection()
                    Dim ibi As New IPlugin.Item
                    ibi.ItemNo = dr.Item("ArtikelNr")
                    ibi.OrderQuantity = dr.Item("BestellMenge_default")
                    ibi.Einzelpreis = Math.Round((dr.Item("Ek_preis_eur") / dr.Item("dftEk_Preisfaktor")), 4)
                    ibi.RowTotal = Math.Round(((dr.Item("Ek_preis_eur") / dr.Item("dftEk_Preisfaktor")) * dr.Item("BestellMenge_default")), 4)
                    ibo.Items.Add(ibi)
                    orders.Add(ibo)
                    AddLog("Bestellautomatik :: Artikel '" & dr.Item("ArtikelNr") & "' zu neuer Bestellanfrage hinzugefügt", "", LogIcons.Info)
                End If
            Next ' Each dr As DataRow In dtAutomaticOrders.Rows
            AddLog("Bestellautomatik :: " & orders.Count & " Bestellanfragen angelegt", "", LogIcons.Info)
            For Each o In orders
                Dim ibo As IPlugin.Order = CType(o, IPlugin.Order)
                ' Each request is passed on together with the total number of requests created in
                ' this pass.
                Order(ibo, orders.Count, Statustypes.Standard, "")
            Next
        End If
        AddLog("Bestellautomatik :: Ende", "", LogIcons.Info)
    End Sub
#End Region

#Region " Import "
    ''' <summary>
    ''' Scannereingabe auswerten
    ''' </summary>
    ''' <param name="src">Scannereingabe</param>
    ''' <returns>formatierte Scannereingabe</returns>
    Private Function FormatScannereingabe(src As String) As String
        ' Returns an empty string for empty input. Without special code 1051 the input is returned
        ' unchanged.
        Dim retVal As String = ""

        If String.IsNullOrEmpty(src) Then
            retVal = String.Empty
        ElseIf selectedProfile.SpecialCode.Contains("1051") Then
            ' Multi-line input is needed. A single-line scan under code 1051 falls through and
            ' returns the empty retVal.
            If src.Contains(vbNewLine) Then
                Dim inArr() As String = Split(src, vbNewLine)
                ' ImportStartZeile is 1-based, and lines before it are kept unchanged. A line with
                ' more than 25 characters is reduced to characters 11-15, a comma, characters
                ' 20-22, a dot and characters 23-25. For example, if those positions hold 12345,
                ' 007 and 250, the line becomes "12345,007.250".
                For c As Integer = (selectedProfile.ImportStartZeile - 1) To inArr.Count - 1
                    If inArr(c).Length > 25 Then
                        retVal = inArr(c).Substring(11, 5) + ","
                        retVal += inArr(c).Substring(20, 3) + "." + inArr(c).Substring(23, 3)
                        inArr(c) = retVal
                    Else
                        ' Empty lines pass through untouched. A line of 1 to 25 characters aborts
                        ' the whole scan with an empty result.
                        If inArr(c).Length > 0 Then
                            AddLog("Fehler in den gescannten Daten, Eingabe zu kurz", "", LogIcons.Error)
                            retVal = ""
                            Return retVal
                        End If
                    End If
                Next
                ' The lines are joined again with a line break after each one, including the last.
                retVal = ""
                For Each line As String In inArr
                    retVal += line + vbNewLine
                Next
            End If
        Else
            retVal = src
        End If
        Return retVal
    End Function
#End Region

#Region " Sonderfunktionen für User "
    ''' <summary>
    ''' The eighth character of the license code decides whether the two automatic-import checkboxes
    ''' are shown.
    ''' </summary>
    Private Sub LoadUserSets()
        If lic.License.Code.Chars(7) = "A" Then
            chkImportautomatik.Visible = True
            chkautomatischerImportScanner.Visible = True
        Else
            chkImportautomatik.Visible = False
            chkautomatischerImportScanner.Visible = False
        End If

        If selectedProfile.SpecialCode.Contains("1002") Then
            ' Code 1002 only logs the stored order date here. Now is the fallback when none is
            ' stored.
            AddLog("Auftragsdatum gesetzt auf " & rw.Read("Auftragsdatum", Now, ""), "", LogIcons.Info)
        End If

        ' For these two license names, the voucher table is imported from Excel into
        ' tempUserObject. If the file cannot be opened, an error box is shown and tempUserObject
        ' is left as it was.
        Select Case lic.License.Name
            Case "LF001STRATO", "LFXMLS001" 'Gutscheintabelle
                Dim xls As New Excel
                If xls.Open(GetxXLSFileName, True, "") Then
                    tempUserObject = xls.ImportSheet
                    xls.Close()
                    xls.CloseApp()
                Else
                    MessageBox.Show("Konnte Gutscheintabelle nicht öffnen", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The two license names set VertreterID by looking up a representative name and then return at
    ''' once, so no special-code processing runs for them. For all other licenses, codes 1001, 1050
    ''' and 1081 run in that order and build on each other.
    ''' </summary>
    Private Function UpdateOrderWithSpecialUserValues(order As IPlugin.Order) As IPlugin.Order
        Select Case lic.License.Name
            Case "LFXMLS001"
                order.VertreterID = lc.GetValue("SELECT lID FROM FK_Vertreter WHERE szBezeichnung = '" & SqlText(GetVertreterFromXLS(order)) & "'")

                Return order
            Case "LF001STRATO"
                order.VertreterID = lc.GetValue("SELECT lID FROM FK_Vertreter WHERE szBezeichnung = '" & SqlText(GetVertreterFromXLS(order)) & "'")

                Return order

        End Select

        ' Code 1001 appends one item that carries the summed quantity of all items, with its price
        ' taken from Lexware. For example, quantities 2 and 3.5 add an item with 5.5. Because this
        ' runs before 1050, the added item also goes through that conversion.
        If selectedProfile.SpecialCode.Contains("1001") Then
            Dim guCount As Double
            For Each item As IPlugin.Item In order.Items
                guCount = guCount + item.OrderQuantity
            Next
            Dim tmp As New IPlugin.Item
            tmp.OrderQuantity = guCount
            tmp.ItemNo = selectedProfile.SpecialCodeInfoString
            tmp.EinzelpreisAusLexware = True
            order.Items.Add(tmp)
        End If

        ' Code 1050 clears the order ID and rebuilds the item list. An item that throws is left
        ' out of the new list, and er is set.
        If selectedProfile.SpecialCode.Contains("1050") Then
            order.ID = String.Empty
            Dim NewCol As New Collection
            For Each item As IPlugin.Item In order.Items
                Try
                    If Not String.IsNullOrEmpty(item.EAN) Then
                        ' An EAN is matched against the main barcode and all six user-defined
                        ' fields. The first article number returned replaces ItemNo.
                        If lc.CheckExistance("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode='" & SqlText(item.EAN) & "' OR szUserdefined1='" & SqlText(item.EAN) & "' OR szUserdefined2='" & SqlText(item.EAN) & "' OR szUserdefined3='" & SqlText(item.EAN) & "' OR szUserdefined4='" & SqlText(item.EAN) & "' OR szUserdefined5='" & SqlText(item.EAN) & "' OR szUserdefined6='" & SqlText(item.EAN) & "'") Then
                            item.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode='" & SqlText(item.EAN) & "' OR szUserdefined1='" & SqlText(item.EAN) & "' OR szUserdefined2='" & SqlText(item.EAN) & "' OR szUserdefined3='" & SqlText(item.EAN) & "' OR szUserdefined4='" & SqlText(item.EAN) & "' OR szUserdefined5='" & SqlText(item.EAN) & "' OR szUserdefined6='" & SqlText(item.EAN) & "'")
                        Else
                            AddLog("EAN Code " & item.EAN & " kann nicht im Lexware gefunden werden", "", LogIcons.Exclamation)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(item.ItemNo) Then
                        If lc.CheckExistance("SELECT ArtikelNr FROM FK_Artikel WHERE ArtikelNr='" & SqlText(item.ItemNo) & "'") Then
                            ' A numeric szUserdefined3 is treated as the pack size. Quantity is
                            ' divided by it and the price multiplied by it, so 24 pieces at 0.50
                            ' with size 12 become 2 at 6.00.
                            If IsNumeric(lc.GetValue("SELECT szUserdefined3 FROM FK_Artikel WHERE ArtikelNr='" & SqlText(item.ItemNo) & "'")) Then
                                item.OrderQuantity = Math.Round(item.OrderQuantity / lc.GetValue("SELECT szUserdefined3 FROM FK_Artikel WHERE ArtikelNr='" & SqlText(item.ItemNo) & "'"), 4)
                                item.Einzelpreis = Math.Round(item.Einzelpreis * lc.GetValue("SELECT szUserdefined3 FROM FK_Artikel WHERE ArtikelNr='" & SqlText(item.ItemNo) & "'"), 4)
                            Else
                                AddLog("Artikel " & item.ItemNo & " keine oder falsche Gebindegröße angegeben", "", LogIcons.Exclamation)
                            End If
                        Else
                            AddLog("Artikel " & item.ItemNo & " kann nicht im Lexware gefunden werden", "", LogIcons.Exclamation)
                        End If
                    End If
                    ' For incoming invoices, the imported price is kept instead of the Lexware
                    ' price on every item.
                    If order.Ordertype = IPlugin.Ordertype.Eingangsrechnung Then
                        item.EinzelpreisAusLexware = False
                    End If
                    NewCol.Add(item)
                Catch ex As Exception
                    er = True
                End Try
            Next
            order.Items = NewCol
        End If

        If selectedProfile.SpecialCode.Contains("1081") Then
            Dim NewCol As New Collection
            For Each item As IPlugin.Item In order.Items
                ' Decimal commas in szUserdefined6 are turned into dots before parsing. For
                ' example, "2,5" becomes "2.5", so a quantity of 4 becomes 10. Items without a
                ' value or with an unparsable one are kept unchanged.
                Dim userDef6 As String = lc.GetValue("SELECT REPLACE(szUserdefined6,',','.') FROM FK_Artikel WHERE ArtikelNr = '" & SqlText(item.ItemNo) & "'")
                If Not String.IsNullOrEmpty(userDef6) Then
                    Dim fakt As Double
                    If Parser.TryParseCommand(userDef6, fakt) Then
                        item.OrderQuantity = item.OrderQuantity * fakt
                    Else
                        AddLog("Artikel: " & item.ItemNo & ", hinterlegte Formel ist fehlerhaft", "", LogIcons.Info)
                    End If
                End If
                NewCol.Add(item)
            Next
            order.Items = NewCol
        End If
        Return order
    End Function

    ''' <summary>
    ''' Each Bearbeiterliste entry has the form "pattern;name". The first entry whose pattern occurs
    ''' in the file name counts, and an entry with an empty pattern matches every name.
    ''' </summary>
    Private Function CheckBearbeiterIdeal(filename As String) As Boolean
        For Each entr As String In globalProfile.Bearbeiterliste
            If filename.Contains(Split(entr, ";")(0)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the name part of the first matching entry, using the same matching as
    ''' CheckBearbeiterIdeal, or an empty string when nothing matches. A matching entry must contain
    ''' a ';'.
    ''' </summary>
    Private Function GetBearbeiterIdeal(filename As String) As String
        For Each entr As String In globalProfile.Bearbeiterliste
            If filename.Contains(Split(entr, ";")(0)) Then
                Return Split(entr, ";")(1)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Prüfspalte goes into the SQL as a column name of FK_Artikel, and only the value is escaped.
    ''' From version 2018 on, the stock of warehouse 1 is returned.
    ''' </summary>
    Private Function GetLagerbestand(Artikelkennnung As String, Prüfspalte As String) As Double
        If lexV < 2018 Then
            Return lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE " & Prüfspalte & " = '" & SqlText(Artikelkennnung) & "'")
        Else
            Return lc.GetValue("SELECT l.Bestand FROM FK_Artikel a, FK_LagerBestand l WHERE l.lLagerId = 1 AND a.SheetNr = l.lArtikelId AND a." & Prüfspalte & " = '" & SqlText(Artikelkennnung) & "'")
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a SQL string literal, turning O'Neil into
    ''' O''Neil. Nothing is returned as Nothing.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function
#End Region


End Class
