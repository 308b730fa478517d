' Reports a status for serial-numbered packages through sec.SetStatus, either for all packages on
' the positions of a selected delivery note (AuftragsKennung 2) or for one package chosen by hand.
' Choosing an order loads its packages into cmbAuftragsNr.Tag. btnExport_Click reads that table,
' passes it to OrderExport, and then writes a "gemeldet" or "Statusfehler" marker into the order's
' FK_Auftrag user field. GetOrderCount lists only orders whose marker is 'x', and Button1_Click
' sets 'x' back. Serial numbers are stored as "date|charge|sn" strings in szSerienNr and are split
' in SQL at the first and second pipe. Messages from every step, and from sec through its Message
' event, go to the lstLog ListView, which SaveLog can write to a file, and tExport can run the
' export on an interval.
Imports System.Data.OleDb
Imports LexCom
Imports System.Text
Imports System.IO
Imports PdfSharp

Public Class frmTransferExportgallatec
    Public Enum Type As Integer
        Orderexport = 0
        Artikelexport = 1
        Kundenexport = 2
    End Enum

    ''' <summary>
    ''' The values double as ImageIndex into lstLog's image list and as the index into SaveLog's
    ''' Level array, so Success through Info must stay 0 to 3. NoIcon (-1) leaves an entry without
    ''' an icon.
    ''' </summary>
    Public Enum LogIcons As Integer
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum

    Private oType As Type
    Private WithEvents lx As New Lexware
    Private WithEvents sec As New securpharm
    Private Sub frmTransfer_FormClosed(sender As Object, e As EventArgs) Handles Me.FormClosed
        Me.sec = Nothing
    End Sub

    ''' <summary>
    ''' A demo license is used up once the counter read under "lf" reaches UseCounter. In that case
    ''' the license file is deleted and Load exits early, so the timer and combo boxes below are
    ''' never set up.
    ''' </summary>
    Private Sub frmTransfer_Load(sender As Object, e As EventArgs) Handles Me.Load
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateitransfers frei", "", LogIcons.Info)
            End If
        End If

        If lic.License.UseLimit > 0 Then
            ' Remaining file licenses are UseLimit minus rw.GetUserCount; for example 100 and 37
            ' give 63.
            AddLog("Sie haben noch " & (lic.License.UseLimit - rw.GetUserCount) & " Dateilizenzen frei", "", LogIcons.Info)
        End If

        'Timer setzen
        If selectedProfile.TimerExportSek > 0 Then
            Me.tExport.Enabled = True
            ' Timer intervals are in milliseconds, so a TimerExportSek of 30 gives 30000.
            Me.tExport.Interval = selectedProfile.TimerExportSek * 1000
            Me.tExport.Start()
            AddLog("Exporttimer ist aktiv, Zeitintervall " & selectedProfile.TimerExportSek & " Sekunden", "", LogIcons.Success)
        Else
            Me.tExport.Enabled = False
            Me.tExport.Stop()
        End If

        SetImportTypes()

    End Sub
    ''' <summary>
    ''' Builds a comma-separated list of quoted group numbers for the group and all its descendants,
    ''' depth first, for use inside an IN (...) clause. For example, group 10 with children 11 and
    ''' 12, where 12 has child 13, gives '10','11','12','13'.
    ''' </summary>
    Private Function GetSubGroup(id As String) As String
        Dim sReturn As String = "'" & SqlText(id) & "'"

        Dim dt As DataTable = lc.GetTable("SELECT WarengrpNr FROM FK_Warengruppe WHERE Parent = '" & SqlText(id) & "'")
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                sReturn &= "," & GetSubGroup(CStr(row.Item("WarengrpNr")))
            Next
        End If
        GetSubGroup = sReturn
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal; for example, O'Neil
    ''' becomes O''Neil. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlText(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Forwards sec's messages to the log, using the row text that sec supplies in place of the
    ''' time column.
    ''' </summary>
    Private Sub sec_Message(message As String, zeile As String, icon As LogIcons) Handles sec.Message
        AddLog(message, zeile, icon)


    End Sub
    ''' <summary>
    ''' Wraps the message at word boundaries into lstLog rows of about 60 characters. Column 0 holds
    ''' only the icon, SubItems(1) holds the text, and SubItems(2) holds either the current time or
    ''' the given row text.
    ''' </summary>
    Public Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional icon As LogIcons = LogIcons.Info)
        Dim arr() As String = Split(msg, " ")
        Dim lvItem As ListViewItem
        Dim comp As String = ""
        For Each s As String In arr
            ' A chunk is flushed once the next word would push it past 60 characters. Ten 6-letter
            ' words make 7-character chunks, so after eight words comp holds 56 characters, and 56
            ' + 6 = 62 flushes those eight words. If the first word alone exceeds 60, an empty row
            ' is flushed first.
            If (comp.Length + s.Length) > 60 Then
                lvItem = Me.lstLog.Items.Add("")
                ' The icon is shown only on rows with text and only when the icon is not NoIcon.
                If Not comp = "" And icon > LogIcons.NoIcon Then
                    lvItem.ImageIndex = icon
                End If
                lvItem.SubItems.Add(comp)
                If row = "" Then
                    lvItem.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    lvItem.SubItems.Add(row)
                End If
                ' SaveLog writes only rows whose Tag holds a time. A wrap forced by a word made
                ' only of dashes leaves this row untagged.
                If Not s.Replace("-", "") = "" Then
                    lvItem.Tag = Now
                End If
                Me.lstLog.TopItem = lvItem
                comp = s & " "
            Else
                comp &= s & " "
            End If
        Next

        ' The remaining chunk is always added as a final row, so even an empty message produces
        ' one row.
        lvItem = Me.lstLog.Items.Add("")
        If Not comp = "" And icon > LogIcons.NoIcon Then
            lvItem.ImageIndex = icon
        End If
        lvItem.SubItems.Add(comp)
        If row = "" Then
            lvItem.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            lvItem.SubItems.Add(row)
        End If
        ' Scrolls to the newest row, whichever branch added it.
        If lstLog.Items.Count > 0 Then
            lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        End If
        ' Repaints at once, so the log grows visibly during long synchronous loops such as
        ' OrderExport.
        Me.Update()
    End Sub

    ''' <summary>
    ''' Clearing every Tag makes the next SaveLog skip everything logged so far.
    ''' </summary>
    Public Sub ResetLog()
        For Each item As ListViewItem In lstLog.Items
            item.Tag = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Each call creates a new folder named export_yyyyMMdd-HHmmss under the profile's export path.
    ''' It moves the optional file there and writes the tagged log rows to fileName inside that
    ''' folder.
    ''' </summary>
    Public Sub SaveLog(ByVal fileName As String, Optional ByVal file As String = "")
        Dim dir As String = selectedProfile.Exportpath & Path.DirectorySeparatorChar & "export_" & Now.ToString("yyyyMMdd-HHmmss") & Path.DirectorySeparatorChar
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If
        If Not String.IsNullOrEmpty(file) Then
            Try
                ' A failed move is only logged, and the log file is still written.
                IO.File.Move(file, dir & System.IO.Path.GetFileName(file))
            Catch ex As Exception
                AddLog(file & " konnte nicht in die Ablage verschoben werden...", "", LogIcons.Error)
            End Try
        End If

        ' The StreamWriter path overload overwrites any existing file of that name.
        Dim w As New IO.StreamWriter(dir & fileName)
        Dim Level() As String = New String() {"Erfolgreich", "Warnung", "Error", "Information"}
        w.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        w.WriteLine(Space(100).Replace(" ", "-"))
        For Each item As ListViewItem In lstLog.Items
            If Not item.Tag Is Nothing Then
                w.WriteLine()
                If item.ImageIndex >= 0 Then
                    ' Level is indexed by ImageIndex, which matches LogIcons 0 to 3: Erfolgreich,
                    ' Warnung, Error, Information.
                    w.WriteLine(CDate(item.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & Level(item.ImageIndex) & "]")
                    w.WriteLine(item.SubItems(1).Text)
                    w.WriteLine("Zeile: " & item.SubItems(2).Text)
                Else
                    w.WriteLine(CDate(item.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    w.WriteLine(item.SubItems(1).Text)
                    w.WriteLine("Zeile: " & item.SubItems(2).Text)
                End If
                ' Untagging each written row keeps a later save from writing it again.
                item.Tag = Nothing
            End If
        Next
        w.Close()
    End Sub

    ''' <summary>
    ''' The order-type table holds one row. Its Kennung "(2)" is a parenthesised list that other
    ''' methods paste directly after IN in their SQL.
    ''' </summary>
    Public Sub SetImportTypes()
        'Importarten setzen

        Dim dt As New DataTable
        dt.Columns.Add("Kennung")
        dt.Columns.Add("Bezeichnung")

        dt.Rows.Add("(2)", "Lieferschein")

        Me.cmborderType.DataSource = dt
        Me.cmborderType.DisplayMember = "Bezeichnung"

        Try
            ' With a single row, only index 0 is valid. Any other stored value throws and falls
            ' back to 0.
            Me.cmborderType.SelectedIndex = rw.Read("SelectedExportOrderType", "0", "")
        Catch ex As Exception
            Me.cmborderType.SelectedIndex = 0
        End Try
        ' Enum.GetNames returns names in order of their values, and SelectedIndex is what gets
        ' sent to SetStatus. The index therefore equals the status value only while the enum runs
        ' 0, 1, 2, … without gaps.
        Me.cmbPharmStatus.DataSource = System.Enum.GetNames(GetType(securpharm.Packagestatus))
        Me.cmbPharmStatusPack.DataSource = System.Enum.GetNames(GetType(securpharm.Packagestatus))

        Try
            ' Only articles tracked by serial or charge number (fSerienChargenNr = 1) are listed,
            ' displayed as ArtikelNr - "Bezeichnung". If the query throws, the combo simply stays
            ' unbound.
            Me.cmbArtikel.DataSource = lc.GetTable("SELECT SheetNr, ArtikelNr, ArtikelNr + ' - ""' + Bezeichnung + '""' AS Anzeige FROM FK_Artikel WHERE fSerienChargenNr = 1 ORDER BY ArtikelNr ASC")
            Me.cmbArtikel.DisplayMember = "Anzeige"

        Catch ex As Exception

        End Try
        ' Restores the date range saved by the two ValueChanged handlers below, defaulting to
        ' today.
        Me.dateFrom.Value = rw.Read("ExportOrderTimeStart", Now.Date, "")
        Me.dateTo.Value = rw.Read("ExportOrderTimeEnd", Now.Date, "")
    End Sub

    Private Sub dateFrom_ValueChanged(sender As Object, e As EventArgs) Handles dateFrom.ValueChanged
        rw.Save("ExportOrderTimeStart", Me.dateFrom.Value, "")
    End Sub

    Private Sub dateTo_ValueChanged(sender As Object, e As EventArgs) Handles dateTo.ValueChanged
        rw.Save("ExportOrderTimeEnd", Me.dateTo.Value, "")
    End Sub

    Private Sub cmbAuftragsNr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAuftragsNr.SelectedIndexChanged
        ' Loads one row per package on the chosen order's positions into the combo's Tag;
        ' btnExport_Click later reads that table. szSerienNr is split into Datum, Charge and SN at
        ' the pipes, so "X|AB12|0001" gives Datum X, Charge AB12 and SN 0001.
        Me.cmbAuftragsNr.Tag = lc.GetTable("SELECT a.ArtikelNr, substring( substring(s.szSerienNr , charindex('|',s.szSerienNr )+1),0, charindex('|',substring(s.szSerienNr , charindex('|',s.szSerienNr )+1))) AS Charge, substring(substring(s.szSerienNr, charindex('|',s.szSerienNr)+1), charindex('|',substring(s.szSerienNr, charindex('|',s.szSerienNr)+1))+1) AS SN, substring(s.szSerienNr,0,charindex('|',s.szSerienNr)) AS Datum, p.szAuftragsNr AS AuftragsNr, p.lAuftragsKennung AS AuftragsKennung FROM FK_SerNrAuftPos p, FK_SerienNr s, FK_Artikel a WHERE a.SheetNr = s.lArtikelID AND  p.lSerienNrID = s.lID AND p.szAuftragsNr = '" & SqlText(Me.cmbAuftragsNr.SelectedItem("AuftragsNr")) & "' AND p.lAuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung"))

    End Sub

    Private Sub cmbArtikel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbArtikel.SelectedIndexChanged
        ' Lists the distinct charges of the selected article. Rebinding triggers cmbCharge's
        ' handler, which continues the chain of article, then charge, then serial number, then
        ' date.
        Me.cmbCharge.DataSource = lc.GetTable("SELECT DISTINCT (substring( substring(szSerienNr, charindex('|',szSerienNr)+1),0, charindex('|',substring(szSerienNr, charindex('|',szSerienNr)+1)))) AS Charge FROM FK_SerienNr WHERE lArtikelID = '" & SqlText(Me.cmbArtikel.SelectedItem("SheetNr")) & "' ORDER BY Charge")
        Me.cmbCharge.DisplayMember = "Charge"
    End Sub

    Private Sub cmbCharge_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCharge.SelectedIndexChanged
        ' The pattern '%|charge|%' matches only the middle segment, so a charge value cannot match
        ' inside the date or serial part.
        Me.cmbSN.DataSource = lc.GetTable("SELECT substring(substring(szSerienNr, charindex('|',szSerienNr)+1), charindex('|',substring(szSerienNr, charindex('|',szSerienNr)+1))+1) AS SN FROM FK_SerienNr WHERE szSerienNr LIKE '%|" & SqlText(Me.cmbCharge.SelectedItem("Charge")) & "|%' AND lArtikelID = '" & SqlText(Me.cmbArtikel.SelectedItem("SheetNr")) & "' ORDER BY SN")
        Me.cmbSN.DisplayMember = "SN"

    End Sub

    Private Sub cmbSN_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSN.SelectedIndexChanged
        ' The pattern ends in '|sn' with no trailing wildcard, so charge AB12 with serial number
        ' 0001 matches "X|AB12|0001" but not "X|AB12|00012".
        Me.txtDatum.Text = lc.GetValue("SELECT substring(szSerienNr,0,charindex('|',szSerienNr)) FROM FK_SerienNr WHERE lArtikelID = '" & SqlText(Me.cmbArtikel.SelectedItem("SheetNr")) & "' AND szSerienNr LIKE '%|" & SqlText(Me.cmbCharge.SelectedItem("Charge")) & "|" & SqlText(Me.cmbSN.SelectedItem("SN")) & "'")

    End Sub


    ''' <summary>
    ''' Returns the text between "stx":" and the next quote; for example, {"a":1,"stx":"R42"} gives
    ''' R42. Without the marker, index (1) throws, the exception is swallowed, and the function
    ''' returns Nothing.
    ''' </summary>
    Private Function Getreftx(value As String) As String
        If Not String.IsNullOrEmpty(value) Then
            Try
                Getreftx = Split(Split(value, """stx"":""")(1), """")(0)
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Finds the newest FK_Text entry (highest lID first) that contains "DISPENSE successful"
    ''' together with all four package values, then extracts its stx value the same way as the
    ''' overload above.
    ''' </summary>
    Private Function Getreftx(ArtikelNr As String, Charge As String, SN As String, datum As String) As String
        Dim res As String = lc.GetValue("SELECT szText FROM FK_Text WHERE szText LIKE '%DISPENSE successful%' AND szText LIKE '%" & SqlText(ArtikelNr) & "%' AND szText LIKE '%" & SqlText(Charge) & "%' AND szText LIKE '%" & SqlText(SN) & "%' AND szText LIKE '%" & SqlText(datum) & "%' ORDER BY lID DESC")

        If Not String.IsNullOrEmpty(res) Then
            Try
                Getreftx = Split(Split(res, """stx"":""")(1), """")(0)
            Catch ex As Exception

            End Try
        End If
    End Function

    Private Sub btnStatusSetzen_Click(sender As Object, e As EventArgs) Handles btnStatusSetzen.Click
        Dim ntxt As String = String.Empty
        Dim reftxt As String = String.Empty
        Dim reftx As String = String.Empty
        ' Only status positions above 7 send a reference. It is looked up from the log text first,
        ' and the value saved under "reftx" is used as a fallback.
        If Me.cmbPharmStatusPack.SelectedIndex > 7 Then
            reftx = Me.Getreftx(Me.cmbArtikel.SelectedItem("ArtikelNr"), Me.cmbCharge.SelectedItem("Charge"), Me.cmbSN.SelectedItem("SN"), Me.txtDatum.Text)

            If String.IsNullOrEmpty(reftx) Then
                reftx = rw.Read("reftx", "", "")
            End If
        End If

        ' ntxt and reftxt are passed in empty and read after the call, as the error text and the
        ' response text respectively.
        If sec.SetStatus(Me.cmbArtikel.SelectedItem("ArtikelNr"), Me.cmbCharge.SelectedItem("Charge"), Me.cmbSN.SelectedItem("SN"), Me.txtDatum.Text, Me.cmbPharmStatusPack.SelectedIndex, ntxt, reftxt, reftx) Then
            AddLog("Status " & Me.cmbArtikel.SelectedItem("ArtikelNr") & " | " & Me.cmbCharge.SelectedItem("Charge") & " | " & Me.cmbSN.SelectedItem("SN") & " | " & Me.txtDatum.Text & " Status " & Me.cmbPharmStatusPack.SelectedValue & " gesetzt", , LogIcons.Success)
        Else
            AddLog(ntxt, , LogIcons.Error)
        End If

        ' The stx part of a non-empty response is stored as the fallback for the next status call
        ' that needs a reference.
        If Not String.IsNullOrEmpty(reftxt) Then
            rw.Save("reftx", Getreftx(reftxt), "")
        End If
    End Sub


    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click

        ' Performs the same demo-license check as Load, here guarding each export run.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", "", LogIcons.Info)
            End If
        End If

        ' Disabling the group blocks a second export while this one runs. barFiles is reset to 0
        ' of 6.
        Me.grpOrders.Enabled = False
        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0
        frmMain.barFiles.Maximum = 6

        AddLog(rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", "") & " wird verwendet", , LogIcons.Info)

        Dim dt As Date = Now

        ' Tag is empty or Nothing until an order has been selected; in that case nothing is
        ' reported and only the UI is reset.
        If Not Me.cmbAuftragsNr.Tag Is Nothing AndAlso Me.cmbAuftragsNr.Tag.Rows.Count > 0 Then
            If OrderExport(Me.cmbAuftragsNr.Tag) Then
                AddLog("Positionen wurden erfolgreich gemeldet", , LogIcons.Success)

                ' The marker "gemeldet, yyyy-MM-dd" replaces 'x', so GetOrderCount no longer lists
                ' this order; Button1_Click puts 'x' back. The column name is built from
                ' SpecialCodeInfoString, which btnStatistikExport_Click also reads.
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined" + selectedProfile.SpecialCodeInfoString + " = 'gemeldet, " & Now.ToString("yyyy-MM-dd") & "' WHERE AuftragsNr = '" & SqlText(Me.cmbAuftragsNr.Tag.Rows(0).Item("AuftragsNr")) & "' AND AuftragsKennung = '" & SqlText(Me.cmbAuftragsNr.Tag.Rows(0).Item("AuftragsKennung")) & "'")
                ' Moving the start date to the click time and saving it means the next run counts
                ' from here.
                Me.dateFrom.Value = dt
                rw.Save("ExportOrderTimeStart", Me.dateFrom.Value, "")
                ' Refreshes the order list; the reported order now has its "gemeldet" marker and
                ' drops out.
                GetOrderCount()
            Else
                If Not Me.cmbAuftragsNr.Tag Is Nothing AndAlso Me.cmbAuftragsNr.Tag.Rows.Count > 0 Then
                    AddLog("bei (einigen) Positionen konnte der Status nicht geändert werden", , LogIcons.Error)
                    ' Unlike the success branch, this update matches the order by the combo text
                    ' and by any type in the Kennung list.
                    lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined" + selectedProfile.SpecialCodeInfoString + " = 'Statusfehler, " & Now.ToString("yyyy-MM-dd") & "' WHERE AuftragsNr = '" & SqlText(Me.cmbAuftragsNr.Text) & "' AND AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung"))
                    ' Setting er tells tExport_Tick not to advance dateFrom after this run.
                    er = True
                End If
            End If
        End If


        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
        Me.grpOrders.Enabled = True
    End Sub



    ''' <summary>
    ''' Sends the chosen cmbPharmStatus status for every package row and returns False if any call
    ''' fails with an error text. The loop still continues through the remaining rows. An empty
    ''' table returns True and logs 0.
    ''' </summary>
    Private Function OrderExport(ByVal dt As DataTable) As Boolean
        Dim ntxt As String = String.Empty
        Dim reftxt As String = String.Empty
        Dim i As Integer = 0

        OrderExport = True
        For Each row As DataRow In dt.Rows
            ntxt = String.Empty
            reftxt = String.Empty
            If sec.SetStatus(row.Item("ArtikelNr"), row.Item("Charge"), row.Item("SN"), row.Item("Datum"), Me.cmbPharmStatus.SelectedIndex, ntxt, reftxt, "") Then
                i += 1
                AddLog("Status " & row.Item("ArtikelNr") & " | " & row.Item("Charge") & " | " & row.Item("SN") & " | " & row.Item("Datum") & " Status " & Me.cmbPharmStatus.SelectedIndex.ToString & " gesetzt", , LogIcons.Success)
            Else
                ' A failure without an error text skips the order note for that package. A failure
                ' with text is logged and still gets the note.
                If Not String.IsNullOrEmpty(ntxt) Then
                    AddLog(ntxt, , LogIcons.Error)
                    OrderExport = False
                Else
                    Continue For
                End If
            End If
            ' The note carries reftxt together with "ArtikelNr | Charge | SN | Datum". For
            ' example, five rows with four successes and one texted failure log "4 Artikel" and
            ' return False.
            lx.AuftragNotizKontakt(row.Item("AuftragsKennung"), row.Item("AuftragsNr"), reftxt, False, row.Item("ArtikelNr") & " | " & row.Item("Charge") & " | " & row.Item("SN") & " | " & row.Item("Datum"))
        Next
        AddLog(i & " Artikel wurde gemeldet", , LogIcons.Success)
    End Function

    ''' <summary>
    ''' Returns the number of open orders (not cancelled, not exported) and rebinds cmbAuftragsNr to
    ''' their numbers, sorted ascending. The count and the list come from two separate queries.
    ''' </summary>
    Private Function GetOrderCount() As Integer
        Dim cmdText As String

        ' "(2)" is one of these Kennung values, so the listed type takes this branch. It filters
        ' on the 'x' marker and ignores dateFrom.
        If Me.cmborderType.SelectedItem("Kennung") = "(0)" Or Me.cmborderType.SelectedItem("Kennung") = "(1)" Or Me.cmborderType.SelectedItem("Kennung") = "(2)" Or Me.cmborderType.SelectedItem("Kennung") = "(3)" Or Me.cmborderType.SelectedItem("Kennung") = "(8)" Or Me.cmborderType.SelectedItem("Kennung") = "(0,1,2,3,8)" Then
            cmdText = "Select COUNT(*) FROM FK_Auftrag WHERE szUserdefined" + selectedProfile.SpecialCodeInfoString + " = 'x' AND bStatus_storniert = 0 AND bStatus_exportiert = 0 And AuftragsKennung In " & Me.cmborderType.SelectedItem("Kennung")
            GetOrderCount = lc.GetValue(cmdText)
            cmdText = "SELECT AuftragsNr FROM FK_Auftrag WHERE szUserdefined" & selectedProfile.SpecialCodeInfoString & " = 'x' AND bStatus_storniert = 0 AND bStatus_exportiert = 0 AND AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung")

            cmdText &= " ORDER BY AuftragsNr"
            Dim dtAuftragsNr As DataTable = lc.GetTable(cmdText)

            If GetOrderCount > 0 Then
                Me.cmbAuftragsNr.DataSource = dtAuftragsNr
                Me.cmbAuftragsNr.DisplayMember = "AuftragsNr"
                ' Selecting the last row (the highest AuftragsNr) fires
                ' cmbAuftragsNr_SelectedIndexChanged, which loads that order's packages into Tag.
                Me.cmbAuftragsNr.SelectedIndex = dtAuftragsNr.Rows.Count - 1
            Else
                ' With no open orders the combo is bound to the empty table and no index is set.
                Me.cmbAuftragsNr.DataSource = dtAuftragsNr
            End If
        Else
            Me.cmbAuftragsNr.Visible = True
            ' This branch filters by capture date from dateFrom onward instead of by marker. An
            ' empty result sets SelectedIndex to -1.
            cmdText = "SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_storniert = 0 AND bStatus_exportiert = 0 AND AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "'"
            GetOrderCount = lc.GetValue(cmdText)


            cmdText = "SELECT AuftragsNr FROM FK_Auftrag WHERE bStatus_storniert = 0 AND bStatus_exportiert = 0 AND AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "'"


            cmdText &= " ORDER BY AuftragsNr"
            Dim dtAuftragsNr As DataTable = lc.GetTable(cmdText)

            Me.cmbAuftragsNr.DataSource = dtAuftragsNr
            Me.cmbAuftragsNr.DisplayMember = "AuftragsNr"
            Me.cmbAuftragsNr.SelectedIndex = dtAuftragsNr.Rows.Count - 1

        End If
    End Function

    ''' <summary>
    ''' Only OrderItemAbstand = 0 is handled. In that case it returns the selected order's rows,
    ''' joined with its positions for the listed Kennung values or as bare header rows otherwise.
    ''' Any other setting logs an error and returns Nothing.
    ''' </summary>
    Private Function GetOrders() As DataTable
        Dim cmdText As String
        If selectedProfile.OrderItemAbstand = 0 Then
            If Me.cmborderType.SelectedItem("Kennung") = "(0)" Or Me.cmborderType.SelectedItem("Kennung") = "(1)" Or Me.cmborderType.SelectedItem("Kennung") = "(2)" Or Me.cmborderType.SelectedItem("Kennung") = "(3)" Or Me.cmborderType.SelectedItem("Kennung") = "(8)" Or Me.cmborderType.SelectedItem("Kennung") = "(0,1,2,3,8)" Then
                cmdText = "SELECT * FROM FK_Auftrag a, FK_AuftragPos ap WHERE a.bStatus_storniert = 0 AND a.bStatus_exportiert = 0 AND a.AuftragsKennung = ap.AuftragsKennung AND a.AuftragsNr = ap.AuftragsNr AND a.AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "'"

                cmdText &= " AND a.AuftragsNr = '" + SqlText(Me.cmbAuftragsNr.Text) + "'"
                GetOrders = lc.GetTable(cmdText)
            Else
                cmdText = "SELECT * FROM FK_Auftrag a WHERE a.bStatus_storniert = 0 AND a.bStatus_exportiert = 0 AND a.AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "'"

                cmdText &= " AND a.AuftragsNr = '" + SqlText(Me.cmbAuftragsNr.Text) + "'"
                GetOrders = lc.GetTable(cmdText)
            End If

        Else
            AddLog("Diese Exportart wird momentan nicht unterstützt", , LogIcons.Error)
            GetOrders = Nothing
        End If

    End Function

    Private Function GetItemCount(Optional ByVal internetOnly As Boolean = True) As Integer
        If internetOnly Then
            ' Counts only webshop articles that have both a web record and a web tax rate, since
            ' the inner joins drop articles missing either.
            GetItemCount = lc.GetValue("SELECT COUNT(*) FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st WHERE a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            GetItemCount = lc.GetValue("SELECT COUNT(*) FROM FK_Artikel")
        End If
    End Function

    Private Function GetClientCount() As Integer
        GetClientCount = lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
    End Function

    Private Function GetOrder() As DataTable
        ' Returns the selected order's header joined to each of its positions, captured no earlier
        ' than dateFrom, in position creation order.
        Dim cmdText As String = "SELECT * FROM FK_Auftrag a, FK_AuftragPos b WHERE a.bStatus_storniert = 0 AND a.bStatus_exportiert = 0 AND a.AuftragsKennung IN " & Me.cmborderType.SelectedItem("Kennung") & " AND a.Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.AuftragsNr = b.AuftragsNr AND a.AuftragsKennung = b.AuftragsKennung"

        cmdText += " AND a.AuftragsNr = '" + SqlText(Me.cmbAuftragsNr.Text) + "' "

        cmdText += " ORDER BY System_created"
        GetOrder = lc.GetTable(cmdText)
    End Function

    Private Function GetProduktgruppen(ByVal internetOnly As Boolean) As DataTable

        If internetOnly Then
            'nicht umstellen da eh veraltet
            GetProduktgruppen = lc.GetTable("SELECT * FROM FK_Produktgruppe")
        Else
            ' Renames the group columns to ID, NameDt and Parent-ID. The backticks quote the
            ' hyphenated alias.
            GetProduktgruppen = lc.GetTable("SELECT WarengrpNr AS ID, Bezeichnung AS NameDt, Parent AS `Parent-ID` FROM FK_Warengruppe")
        End If
    End Function

    Private Function GetVK() As DataTable
        ' Quantity tier 1 of the export price group configured in the profile.
        GetVK = lc.GetTable("SELECT * FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = " & selectedProfile.PreisgruppeExport)
    End Function

    Private Function GetEK() As DataTable
        ' Only the supplier source with priority 1 for each article.
        GetEK = lc.GetTable("SELECT * FROM FK_ArtikelBezugsQ WHERE LieferPrio = 1")
    End Function

    Private Function GetFK_ArtikelBezugsQ() As DataTable
        GetFK_ArtikelBezugsQ = lc.GetTable("SELECT * FROM FK_Lieferant l, FK_ArtikelBezugsQ b WHERE l.LieferantenNr = b.LieferantenNr AND b.LieferPrio = 1")
    End Function

    Private Function GetFK_Warengruppe() As DataTable
        ' The subquery takes the newest tax rule date that is not later than now. The join
        ' therefore keeps only the rules valid today.
        GetFK_Warengruppe = lc.GetTable("SELECT * FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer AND s.datGueltigAb = (SELECT FIRST(s.datGueltigAb) FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE s.datGueltigAb<= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' AND w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer ORDER BY s.datGueltigAb DESC)")
    End Function

    Private Function GetFK_Lieferant() As DataTable
        GetFK_Lieferant = lc.GetTable("SELECT * FROM FK_Lieferant")

    End Function

    Private Function GetBarcoce() As DataTable
        GetBarcoce = lc.GetTable("SELECT * FROM FK_Barcode")
    End Function

    Private Function GetFK_Artikel(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            GetFK_Artikel = lc.GetTable("SELECT * FROM FK_Artikel WHERE bStatus_WebShop = 1 ORDER BY ArtikelNr")
        Else
            GetFK_Artikel = lc.GetTable("SELECT * FROM FK_Artikel ORDER BY ArtikelNr")
        End If

    End Function


    Private Function GetItems(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            GetItems = lc.GetTable("SELECT * FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st, FK_Artikel_Produktgruppe ap WHERE ap.ArtikelID = b.ArtikelID AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            ' The tax rate is resolved per account: the newest BH_STEUERAUTOMATIK row not later
            ' than now for that account, joined to its tax key for the percentage.
            GetItems = lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, a.Beschreibung AS DescriptDt, a.Einheit, a.WarengrpNr AS `Produktgruppe-ID`, a.szHauptbarcode, ss.dftProzent AS Steuersatz FROM FK_Artikel a, FK_Warengruppe wgrp, BH_STEUERAUTOMATIK sa, BH_STEUERSCHLUESSEL ss WHERE a.WarengrpNr = wgrp.WarengrpNr AND wgrp.Kontierung_inland = sa.lKonto AND sa.datGueltigAb = (SELECT FIRST(datGueltigAb) FROM BH_STEUERAUTOMATIK WHERE lKonto = sa.lKonto AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "' ORDER BY datGueltigAb DESC) AND sa.lSteuer = ss.lNr")
        End If
    End Function


    Private Function GetVertreter() As DataTable
        GetVertreter = lc.GetTable("SELECT * FROM FK_Vertreter")

    End Function

    Private Function GetClients() As DataTable
        GetClients = lc.GetTable("SELECT * FROM FK_Kunde")
    End Function
    Private Function GetZahlungsbedingungen() As DataTable
        ' Runs through FixTable, so DBNull values are replaced and the progress bars advance.
        GetZahlungsbedingungen = FixTable(lc.GetTable("SELECT * FROM FK_Zahlungsbed"))
    End Function

    Private Function GetPricelist(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            ' The price is divided by the price factor. A price of 12.00 with factor 100 gives
            ' 0.12 per unit. Rows with a zero or negative price are left out.
            GetPricelist = lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a, FK_Artikel_WEB aw WHERE aw.ArtikelNr = a.ArtikelNr AND m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr AND a.bStatus_WebShop = 1")
        Else
            GetPricelist = lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a WHERE m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr")
        End If
    End Function


    Private Function GetPriceTypeDesc() As DataTable
        GetPriceTypeDesc = lc.GetTable("SELECT * FROM FK_Preisgruppe")
    End Function

    ''' <summary>
    ''' Replaces DBNull values in every row while advancing barLines once per row and barFiles once
    ''' per table. Nothing passes through unchanged without touching the bars.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        If Not dt Is Nothing Then
            frmMain.barLines.Maximum = dt.Rows.Count
            frmMain.barLines.Value = 0
            For Each row As DataRow In dt.Rows
                Try
                    ' Stepping past Maximum throws ArgumentOutOfRangeException. The Try keeps a
                    ' full bar from stopping the repair.
                    frmMain.barLines.Value += 1
                Catch ex As Exception

                End Try
                ' FixRow writes into the row itself, so the table is updated through it.
                row = FixRow(row)
            Next
            Try
                frmMain.barFiles.Value += 1
            Catch ex As Exception

            End Try
        End If
        FixTable = dt
    End Function

    ''' <summary>
    ''' Fills DBNull by column type: a fixed date for DateTime, 0 for numeric and Boolean types, "" otherwise.
    ''' The type name loses its "System." prefix, e.g. "System.Int32" becomes "Int32".
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For i As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row.Item(i)) Then
                Select Case row.Table.Columns.Item(i).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row.Item(i) = #1/1/1970#
                    Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row.Item(i) = 0
                    Case Else
                        row.Item(i) = ""
                End Select
            End If
        Next
        FixRow = row
    End Function

    ''' <summary>
    ''' On each tick it counts open orders and, if any exist, runs the export synchronously through
    ''' PerformClick.
    ''' </summary>
    Private Sub tExport_Tick(sender As Object, e As EventArgs) Handles tExport.Tick
        Dim dt As Date = Now
        Dim intOrders As Integer = GetOrderCount()
        If intOrders > 0 Then
            er = False
            AddLog("automatischer Export wird ausgeführt, " & intOrders & " Aufträge erkannt", , LogIcons.Info)
            Me.btnExport.PerformClick()
            ' Only a run without a status error moves dateFrom to the tick's start time. Its
            ' ValueChanged handler then saves it.
            If er = False Then
                Me.dateFrom.Value = dt
                Me.dateFrom.Refresh()
            End If

        End If
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' GetOrderCount also rebinds the order combo, so this refreshes the list as well as
        ' logging the count.
        AddLog(GetOrderCount() & " Aufträge ermittelt", Now.ToString("HH:mm:ss"), LogIcons.Info)
    End Sub

    Private Sub btnStatistikExport_Click(sender As Object, e As EventArgs) Handles btnStatistikExport.Click
        ' Lists positions of orders marked "gemeldet" whose article has a non-empty
        ' szUserdefined5. dateTo is widened by one day and compared with <, so orders captured at
        ' any time on the dateTo day are included.
        Dim sqlStr As String = "
SELECT p.AuftragsNr AS Lieferschein, p.ArtikelNr AS Artikel, ar.szUserdefined5 AS PC, p.Artikel_Menge AS MENGE, 
p.Artikel_Bezeichnung AS Bezeichnung, a.szUserdefined" & selectedProfile.SpecialCodeInfoString & " AS ngda
FROM FK_Auftrag a, FK_AuftragPos p, FK_Artikel ar
WHERE length(ar.szUserdefined5) >0 AND ar.ArtikelNr = p.ArtikelNr AND a.AuftragsKennung = p.AuftragsKennung AND a.AuftragsNr = p.AuftragsNr 
AND a.szUserdefined" & selectedProfile.SpecialCodeInfoString & " LIKE 'gemeldet%' AND Datum_erfassung >= '" & Me.dateFrom.Value.ToString("yyyy-MM-dd") & "' AND Datum_erfassung < '" & Me.dateTo.Value.Date.AddDays(1).ToString("yyyy-MM-dd") & "'
"
        Dim dt As DataTable = lc.GetTable(sqlStr)
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' Semicolon-separated, then written as UTF-8. A StreamWriter with Encoding.UTF8 writes
            ' a byte-order mark first.
            Dim strCsv As String = DataTableToCSV(dt, ";"c)
            Me.SaveFileDialog.InitialDirectory = rw.Read("SaveDir", "", "")
            Me.SaveFileDialog.FileName = "ngda_" & Me.dateFrom.Value.ToString("yyyy_MM_dd") & "-" & Me.dateTo.Value.ToString("yyyy_MM_dd") & ".csv"

            If Me.SaveFileDialog.ShowDialog = DialogResult.OK Then

                Dim w As New IO.StreamWriter(Me.SaveFileDialog.FileName, False, System.Text.Encoding.UTF8)
                w.Write(strCsv)
                w.Close()
                ' The chosen folder is remembered and offered as the start folder next time.
                rw.Save("SaveDir", IO.Path.GetDirectoryName(Me.SaveFileDialog.FileName), "")
                AddLog("Export der Auflistung erfolgreich, " & Me.SaveFileDialog.FileName, Now.ToString("HH:mm:ss"), LogIcons.Success)
            End If
        Else
            AddLog("Es konnten keine Daten zum Exportieren gefunden werden", Now.ToString("HH:mm:ss"), LogIcons.Info)
        End If
    End Sub

    ''' <summary>
    ''' Sets the marker back to 'x' for the given delivery note number (AuftragsKennung 2), so
    ''' GetOrderCount lists it again. InputBox returns an empty string on Cancel, in which case
    ''' nothing runs.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim belegnr As String = InputBox("Belegnummer des Lieferscheins: ", "Lieferscheinstatus Zurücksetzen")
        If Not String.IsNullOrEmpty(belegnr) Then
            Try
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined" & selectedProfile.SpecialCodeInfoString & " = 'x' WHERE AuftragsNr = '" & belegnr.Replace("'", "''") & "' AND AuftragsKennung = 2")
                AddLog("Status x in Lieferschein " & belegnr & " gesetzt", Now.ToString("HH:mm:ss"), LogIcons.Success)
            Catch ex As Exception
                AddLog("Fehler beim Zurücksetzen des Status von Lieferschein " & belegnr, Now.ToString("HH:mm:ss"), LogIcons.Error)
            End Try
        End If
    End Sub
End Class
