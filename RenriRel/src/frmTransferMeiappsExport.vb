' Builds a form that exports articles, customers or orders as MEiAPPS XML through an XMLMeiapps
' writer and shows the progress in a word-wrapped log list. Load fills the export-type, customer
' and order-type combo boxes and restores saved settings, and only then reattaches the change
' handlers. Each filter change passes its value to rw.Save and logs a fresh order count. The
' export button reads the selection held in oType, cleans DBNull values with FixRow/FixTable, and
' passes tables or single rows to the writer. The writer's Message and ProgressBar events feed
' back into the log and into frmMain's progress bars.
Imports RenriRel.XMLMeiapps
Public Class frmTransferMeiappsExport
    ''' <summary>
    ''' Each value doubles as the ImageIndex of a log line and as the index into the label array in
    ''' SaveLog, so Success..Info must stay 0..3. NoIcon (-1) means no image.
    ''' </summary>
    Enum LogIcons
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum


    ''' <summary>
    ''' Set only by cmbExportType_SelectedIndexChanged, and btnExport_Click branches on it.
    ''' </summary>
    Private oType As Type

    Enum Type
        Artikelexport = 0
        Kundenexport = 1
        Orderexport = 2
    End Enum
    Private WithEvents meiappsWriter As New XMLMeiapps
    Private Sub frmTransfer_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The handlers are detached while the controls are filled, so setting DataSource and
        ' SelectedIndex does not write settings back or log order counts halfway through setup.
        RemoveHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        RemoveHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        RemoveHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        RemoveHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        RemoveHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged

        AddLog("MEiAPPS XML Export")

        Dim tb As New DataTable
        tb.Columns.Add("Kennung")
        tb.Columns.Add("Bezeichnung")
        ' Character 21 of the license code unlocks article and customer export and character 22
        ' unlocks order export, so the table can have zero, two or three rows.
        If (lic.License.Code.Substring(21, 1) = "A") Then
            tb.Rows.Add(0, "Artikelexport")
            tb.Rows.Add(1, "Kundenexport")
        End If
        If (lic.License.Code.Substring(22, 1) = "A") Then
            tb.Rows.Add(2, "Auftragsexport")
        End If
        cmbExportType.DataSource = tb
        cmbExportType.DisplayMember = "Bezeichnung"

        tb = lc.GetTable("SELECT KundenNr, Matchcode FROM FK_Kunde ORDER BY Matchcode")

        ' The separator row gets KundenNr "" and the last row gets "%". Because KundenNr is used
        ' with LIKE in the order queries, "%" matches every customer, and selecting the last row
        ' (index Count - 1) makes "alle Kunden" the default.
        tb.Rows.Add("", "---------------------------------------------------------------------------------------------------------------------------------------------------------------")
        tb.Rows.Add("%", "alle Kunden")

        cmbClient.DataSource = tb
        cmbClient.DisplayMember = "Matchcode"
        cmbClient.SelectedIndex = tb.Rows.Count - 1

        tb = New DataTable
        tb.Columns.Add("Kennung")
        tb.Columns.Add("Bezeichnung")

        ' Kennung holds a ready-made SQL list that is inserted directly after IN in the order
        ' queries.
        tb.Rows.Add("(0,1,2,3,8)", "alle Auftragsarten")

        tb.Rows.Add("(0)", "Angebot")
        tb.Rows.Add("(1)", "Auftragsbestätigung")
        tb.Rows.Add("(2)", "Lieferschein")
        tb.Rows.Add("(3)", "Rechnung")
        tb.Rows.Add("(8)", "Internetauftrag")

        cmborderType.DataSource = tb
        cmborderType.DisplayMember = "Bezeichnung"
        cmborderType.SelectedIndex = rw.Read("SelectedExportOrderType", "0", "")

        txtExportDir.Text = rw.Read("ExportDir", "", "")
        dateFrom.Value = rw.Read("ExportOrderTimeStart", Now(), "")
        dateTo.Value = rw.Read("ExportOrderTimeEnd", Now(), "")
        ' The handlers are reattached before the stored export type is applied, so that assignment
        ' fires cmbExportType_SelectedIndexChanged, which sets oType. The stored value is a combo
        ' index, not a Type value, and it refers to the license-filtered list.
        AddHandler cmbExportType.SelectedIndexChanged, AddressOf cmbExportType_SelectedIndexChanged
        AddHandler cmbClient.SelectedIndexChanged, AddressOf cmbClient_SelectedIndexChanged
        AddHandler dateFrom.ValueChanged, AddressOf dateFrom_ValueChanged
        AddHandler dateTo.ValueChanged, AddressOf dateTo_ValueChanged
        AddHandler cmborderType.SelectedIndexChanged, AddressOf cmborderType_SelectedIndexChanged
        Try
            ' If the stored index is out of range for the rows the license allowed, the exception
            ' is swallowed and oType keeps its default.
            cmbExportType.SelectedIndex = rw.Read("SelectedExportType", Type.Artikelexport, "")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub meiappsWriter_Message(message As String, zeile As String, icon As LogIcons) Handles meiappsWriter.Message
        AddLog(message, zeile, icon)
    End Sub

    Private Sub meiappsWriter_ProgressBar(max As Integer, inc As Integer) Handles meiappsWriter.ProgressBar
        ' A max of 0 leaves the maximum unchanged. An inc of 0 or less resets the bar instead of
        ' stepping it.
        If max > 0 Then frmMain.barLines.Maximum = max
        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Wraps msg at word boundaries into lines of about 70 characters, each a ListView row: image
    ''' column, text, then time or row. For example, twenty 5-letter words (6 characters each with
    ''' their space) go 11 to the first line, since 66 + 5 &gt; 70, and 9 to the second.
    ''' </summary>
    Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        Dim s() As String = Split(msg, " ")

        Dim l As ListViewItem

        Dim i As String = ""
        For Each c As String In s
            ' i carries a trailing space after each word, so the limit compares the built line
            ' plus the next word.
            If (i.Length + c.Length) > 70 Then
                l = lstLog.Items.Add("")
                If (i <> "" And icon > LogIcons.NoIcon) Then
                    l.ImageIndex = icon
                End If
                l.SubItems.Add(i)

                If (row = "") Then
                    l.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    l.SubItems.Add(row)
                End If
                ' Tag holds the time stamp that SaveLog uses to pick which lines to write. Here it
                ' is set only when the overflowing word is not made solely of hyphens, and the
                ' final line below gets no Tag.
                If (c.Replace("-", "") <> "") Then
                    l.Tag = Now
                End If
                lstLog.TopItem = l

                i = c & " "
            Else
                i &= c & " "
            End If
        Next

        l = lstLog.Items.Add("")
        If (i <> "" And icon > LogIcons.NoIcon) Then
            l.ImageIndex = icon
        End If

        l.SubItems.Add(i)

        If (row = "") Then
            l.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            l.SubItems.Add(row)
        End If

        If lstLog.Items.Count > 0 Then lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        Me.Update()
    End Sub

    ''' <summary>
    ''' Clears every time stamp so that a later SaveLog writes nothing from the entries logged so
    ''' far.
    ''' </summary>
    Public Sub ResetLog()
        For Each l As ListViewItem In lstLog.Items
            l.Tag = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Speichert das Ereignisprotokoll in einer Datei
    ''' </summary>
    ''' <param name="fileName">Dieser Parameter enthält den Pfad zur Logdatei.</param>
    Public Sub SaveLog(ByVal fileName As String)
        Dim s As New System.IO.StreamWriter(fileName)
        ' Indexed by ImageIndex, matching LogIcons Success..Info.
        Dim r() As String = {"Erfolgreich",
        "Warnung",
        "Error",
        "Information"}

        s.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        s.WriteLine(Space(100).Replace(" ", "-"))

        For Each l As ListViewItem In lstLog.Items
            ' Only lines with a time stamp in Tag are written. The Tag is cleared after writing,
            ' so each line is saved at most once across repeated calls.
            If (l.Tag IsNot Nothing) Then
                s.WriteLine()
                If (l.ImageIndex >= 0) Then
                    s.WriteLine(CDate(l.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & r(l.ImageIndex) & "]")
                    s.WriteLine(l.SubItems(1).Text)
                    s.WriteLine("Zeile: " & l.SubItems(2).Text)
                Else
                    s.WriteLine(CDate(l.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    s.WriteLine(l.SubItems(1).Text)
                    s.WriteLine("Zeile: " & l.SubItems(2).Text)

                End If
                l.Tag = Nothing
            End If
        Next
        s.Close()
    End Sub

    Private Function GetOrderCount() As Integer
        ' Must match GetOrders' filter: order types from cmborderType, capture date inclusive from
        ' dateFrom to dateTo by day, not continued (bStatus_weitergefuehrt <> 1), and the customer
        ' pattern with single quotes doubled.
        Return (lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd") & "' AND Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd") & "' AND bStatus_weitergefuehrt <>1 AND KundenNr LIKE '" & Replace(cmbClient.SelectedItem("KundenNr").ToString(), "'", "''") & "'"))
    End Function

    Private Function GetArtikelCount() As Integer
        Return (lc.GetValue("SELECT COUNT(*) FROM FK_Artikel"))
    End Function

    Private Function GetKundenCount() As Integer
        Return (lc.GetValue("SELECT COUNT(*) FROM FK_Kunde"))
    End Function

    Private Sub btnExportDirBox_Click(sender As Object, e As EventArgs) Handles btnExportDirBox.Click
        If FolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtExportDir.Text = FolderBrowserDialog.SelectedPath
        End If
    End Sub


    Private Sub txtExportDir_TextChanged(sender As Object, e As EventArgs) Handles txtExportDir.TextChanged
        rw.Save("ExportDir", txtExportDir.Text, "")
    End Sub

    Private Sub dateFrom_ValueChanged(sender As Object, e As EventArgs) Handles dateFrom.ValueChanged
        rw.Save("ExportOrderTimeStart", dateFrom.Value, "")
        ' Each of the four filter handlers logs the recount, so changing any filter updates the
        ' count immediately.
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value.ToString("dd.MMMM yyyy") & " bis " & dateTo.Value.ToString("dd.MMMM yyyy") & " ermittelt", Now.ToString("HH:mm:ss"))
    End Sub

    Private Sub dateTo_ValueChanged(sender As Object, e As EventArgs) Handles dateTo.ValueChanged
        rw.Save("ExportOrderTimeEnd", dateTo.Value, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value.ToString("dd.MMMM yyyy") & " bis " & dateTo.Value.ToString("dd.MMMM yyyy") & " ermittelt", Now.ToString("HH:mm:ss"))
    End Sub

    Private Sub cmborderType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmborderType.SelectedIndexChanged
        rw.Save("SelectedExportOrderType", cmborderType.SelectedIndex, "")
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value.ToString("dd.MMMM yyyy") & " bis " & dateTo.Value.ToString("dd.MMMM yyyy") & " ermittelt", Now.ToString("HH:mm:ss"))
    End Sub

    Private Sub cmbClient_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbClient.SelectedIndexChanged
        AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value.ToString("dd.MMMM yyyy") & " bis " & dateTo.Value.ToString("dd.MMMM yyyy") & " ermittelt", Now.ToString("HH:mm:ss"))
    End Sub

    ''' <summary>
    ''' Demo licenses are checked first: once the value read by rw.ReadC("lf") reaches UseCounter,
    ''' the license file is deleted and the export stops.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click

        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If (rw.ReadC("lf", "0") >= lic.License.UseCounter) Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)

                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")

                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei")
            End If
        End If

        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0

        ' Article and customer exports run as one call each, so an exception aborts the whole
        ' export and is only logged. Orders are exported one at a time, so a failing order is
        ' logged by number and the loop continues.
        Select Case oType
            Case Type.Artikelexport
                Try
                    meiappsWriter.ExportArtikel(FixTable(GetArtikel()))
                Catch exc As Exception
                    AddLog(exc.Message, , LogIcons.Error)
                End Try
                Exit Select
            Case Type.Kundenexport

                Try
                    meiappsWriter.ExportKunden(FixTable(GetKunden))
                Catch exc As Exception
                    AddLog(exc.Message, , LogIcons.Error)
                End Try
                Exit Select

            Case Type.Orderexport
                For Each row As DataRow In GetOrders()
                    Try
                        meiappsWriter.ExportOrders(FixRow(row), FixTable(GetOrderItems(row("AuftragsNr"))), GetFirmaAdress())
                    Catch exc As Exception
                        AddLog("Auftrag " & row("AuftragsNr") & " konnte nicht exportiert werden", , LogIcons.Error)
                        AddLog(exc.Message, , LogIcons.Error)
                    End Try
                Next

                Exit Select
        End Select
        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False


    End Sub

    ''' <summary>
    ''' Replaces DBNull values row by row while stepping barLines from 0 to the row count. It then
    ''' advances barFiles once per table, which for order export means once per order.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        frmMain.barLines.Maximum = dt.Rows.Count
        frmMain.barLines.Value = 0

        For Each row As DataRow In dt.Rows
            frmMain.barLines.Value += 1

            ' The DataRow is a reference, so FixRow's changes land in dt itself; the reassignment
            ' only changes the loop variable.
            row = FixRow(row)

        Next
        frmMain.barFiles.Value += 1

        Return dt
    End Function

    ''' <summary>
    ''' The type name is compared without its "System." prefix; for example, "System.Int32" becomes
    ''' "Int32". DBNull becomes 1970-01-01 for dates, 0 for the listed numeric and Boolean types, and "" for
    ''' everything else.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        ' Changes are written into the row itself, so the returned row is the same row that was
        ' passed in.
        For x As Integer = 0 To row.ItemArray.Count - 1
            If (IsDBNull(row(x))) Then
                Select Case row.Table.Columns(x).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row(x) = #1/1/1970#
                    Case "Int16", "UInt16", "Int32", "UInt32", "Int64", "UInt64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row(x) = 0
                    Case Else
                        row(x) = ""

                End Select

            End If
        Next

        Return row
    End Function

    ''' <summary>
    ''' Joins name, street, house number, postal code and city with spaces, skipping empty parts.
    ''' For example, name "A", street "B", empty number, postal code "C" and empty city give "A B C"
    ''' once the trailing space is trimmed.
    ''' </summary>
    Private Function GetFirmaAdress() As String
        Dim r As String = ""
        Dim s As String = lc.GetValue("SELECT szName FROM LX_FIRMA")
        If (s <> "") Then r &= s & " "

        s = lc.GetValue("SELECT szStrasse FROM LX_FIRMA_ADRESSE")
        If (s <> "") Then r &= s & " "

        s = lc.GetValue("SELECT szHausnummer FROM LX_FIRMA_ADRESSE")
        If (s <> "") Then r &= s & " "

        s = lc.GetValue("SELECT szPlz FROM LX_FIRMA_ADRESSE")
        If (s <> "") Then r &= s & " "

        s = lc.GetValue("SELECT szOrt FROM LX_FIRMA_ADRESSE")
        If (s <> "") Then r &= s & " "

        r = Trim(r)
        Return r
    End Function

    Private Function GetOrders() As DataRow()
        ' Joins each order with its customer, so an order whose KundenNr has no FK_Kunde row is
        ' not exported even though GetOrderCount counts it. Sorted by capture date.
        Return (lc.GetTable("SELECT * FROM FK_Auftrag a, FK_Kunde k WHERE a.KundenNr = k.KundenNr AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd") & "' AND a.bStatus_weitergefuehrt <>1 AND a.KundenNr LIKE '" & Replace(cmbClient.SelectedItem("KundenNr").ToString(), "'", "''") & "' ORDER BY a.Datum_erfassung")).Select
    End Function

    Private Function GetKunden() As DataTable
        ' Inner join on the payment-term name, so customers without a matching FK_Zahlungsbed row
        ' are left out, while GetKundenCount counts all customers.
        Return (lc.GetTable("SELECT * FROM FK_Kunde a, FK_Zahlungsbed b WHERE b.Name = a.Konditionen_Zahlungsbedingung"))
    End Function

    Private Function GetArtikel() As DataTable
        ' Only prices with MengeNr 1 and PreisgrpNr 1 are taken, and articles without such a price
        ' row are left out of the export but still counted by GetArtikelCount.
        Return (lc.GetTable("SELECT a.Bezeichnung, a.ArtikelNr, a.WarengrpNr, a.Einheit, b.Vk_preis_eur FROM FK_Artikel a, FK_Preismatrix b WHERE a.ArtikelNr = b.ArtikelNr AND b.MengeNr = 1 AND b.PreisgrpNr = 1"))
    End Function

    Private Function GetOrderItems(Order As String) As DataTable
        ' Positions are filtered by the same order-type list as the orders, as well as by order
        ' number.
        Return (lc.GetTable("SELECT * FROM FK_AuftragPos WHERE AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") & " AND AuftragsNr  = '" & Replace(Order, "'", "''") & "'"))

    End Function

    Private Sub cmbExportType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbExportType.SelectedIndexChanged
        ' Kennung is stored as text in the table and is converted to Type here.
        oType = cmbExportType.SelectedItem("Kennung")
        rw.Save("SelectedExportType", cmbExportType.SelectedIndex, "")

        Select Case oType
            ' Only order export uses the date, customer and order-type filters, so grpOrders is
            ' enabled only in this case.
            Case Type.Orderexport
                grpOrders.Enabled = True
                AddLog(GetOrderCount() & " Aufträge vom " & dateFrom.Value & " bis " & dateTo.Value & " ermittelt", Now.ToString("HH:mm:ss"))
            Case Type.Artikelexport
                grpOrders.Enabled = False
                AddLog(GetArtikelCount() & " Artikel ermittelt", Now.ToString("HH:mm:ss"))
            Case Type.Kundenexport
                grpOrders.Enabled = False
                AddLog(GetKundenCount() & " Kunden ermittelt", Now.ToString("HH:mm:ss"))
        End Select

    End Sub
End Class
