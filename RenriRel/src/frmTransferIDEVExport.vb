''' <summary>
''' Windows Forms screen that queries one month of order positions and hands them to an IDEV object,
''' which writes an export file while progress is logged in a list view. On load it runs the
''' demo-use check, fills the two code combo boxes and restores the inputs from rw.Read under the
''' same keys their change handlers pass to rw.Save. The export button repeats the demo check, asks
''' for a target path and calls Export. Export opens the file through idev, builds the table with
''' GetOrderitems and FixTable, and passes it with the cmbEA index to WriteOrders. The cmbEA index,
''' matching the Type enum, picks FK_Kunde or FK_Lieferant in both queries, and the picker's month
''' bounds them; idev's Message and ProgressBar events feed AddLog and frmMain's progress bars.
''' </summary>
Public Class frmTransferIDEVExport
    ''' <summary>
    ''' The values double as image indexes: AddLog assigns them to ImageIndex and SaveLog uses them
    ''' to index its label array, so 0 to 3 must stay in step with both; NoIcon (-1) leaves a row
    ''' without an image.
    ''' </summary>
    Public Enum LogIcons
        NoIcon = -1
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum

    ''' <summary>
    ''' The values match cmbEA's item positions; GetOrderitems and GetOrderitemsCount compare the
    ''' selected index against them, so reordering the combo items would swap the queries.
    ''' </summary>
    Enum [Type]
        Ausfuhr = 0
        Einfuhr = 1
    End Enum

    Dim oType As [Type]
    Private WithEvents idev As New IDEV

    Private Sub frmTransfer_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Setting a WithEvents field to Nothing detaches the Handles-wired idev_Message and
        ' idev_ProgressBar from the old instance, so its events no longer reach this closed form.
        idev = Nothing
    End Sub

    Private Sub frmTransfer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        lstLog.Items.Clear()

        AddLog("IDEV Intrahandelsstatistikexport ist bereit", , LogIcons.Info)
        ' Repaints now so the ready message is visible before the license checks and the count
        ' queries triggered below.
        Me.Update()

        ' Once the value rw.ReadC returns for "lf" reaches UseCounter, the license file named
        ' after the GUID is deleted and Exit Sub skips the rest of Load, so the combo boxes are
        ' never filled or restored.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateitransfers frei", , LogIcons.Info)
            End If
        End If

        If lic.License.UseLimit > 0 Then
            ' Example: UseLimit 10 and GetUserCount 3 log "Sie haben noch 7 Dateilizenzen frei".
            AddLog("Sie haben noch " & (lic.License.UseLimit - rw.GetUserCount()) & " Dateilizenzen frei", , LogIcons.Info)
        End If

        ' Runs first; each restore below fires its change handler, which passes the same value
        ' back to rw.Save, and the cmbEA and picker handlers also log a record count.
        SetArtDesGeschaefts()

        ' Stored 1-based: a stored 1 selects index 0, mirroring the +1 in
        ' cmbFinAmt_SelectedIndexChanged; Ursprung and Warennummerfreifeld follow the same rule.
        cmbFinAmt.SelectedIndex = CDbl(rw.Read("FinAmt", 1, "")) - 1
        ' EA is stored as the raw index; the count its handler logs uses the picker's value before
        ' From is restored at the end of this method.
        cmbEA.SelectedIndex = rw.Read("EA", 0, "")
        txtSteuerNr.Text = rw.Read("SteuerNr", "", "")
        txtUnterscheidungsnummer.Text = rw.Read("UnterscheidungsNr", "000", "")
        cmbUrsprung.SelectedIndex = CDbl(rw.Read("Ursprung", 1, "")) - 1
        cmbWarenNrFreifeld.SelectedIndex = CDbl(rw.Read("Warennummerfreifeld", 1, "")) - 1

        ' When the restored value differs, DateTimePickerFrom_ValueChanged fires and logs a second
        ' count, now for the restored month.
        DateTimePickerFrom.Value = rw.Read("From", Now, "")

    End Sub

    ''' <summary>
    ''' Each combo binds a two-column table (Kennung, Bezeichnung) and shows Bezeichnung; the stored
    ''' value is the row index, not Kennung, so inserting or reordering rows changes what a saved
    ''' index selects.
    ''' </summary>
    Public Sub SetArtDesGeschaefts()
        ' Assigning DataSource and SelectedIndex raises SelectedIndexChanged, which would pass a
        ' temporary index to rw.Save before the stored one is read; reattaching at the end keeps a
        ' single subscription even after repeated calls.
        RemoveHandler cmbArtdGesch.SelectedIndexChanged, AddressOf cmbArtdGesch_SelectedIndexChanged
        RemoveHandler cmbVerkehrszweig.SelectedIndexChanged, AddressOf cmbVerkehrszweig_SelectedIndexChanged

        Dim dt As New DataTable
        dt.Columns.Add("Kennung")
        dt.Columns.Add("Bezeichnung")
        dt.Rows.Add(New Object() {11, "Endgültiger Kauf/Verkauf"})
        dt.Rows.Add(New Object() {12, "Ansichts- oder Probesendungen, Sendungen mit Rückgaberecht und Kommissionsgeschäfte (einschließlich Konsignationslager)"})
        dt.Rows.Add(New Object() {13, "Kompensationsgeschäfte (Tauschhandel)"})
        dt.Rows.Add(New Object() {14, "Finanzierungsleasing (Mietkauf)"})
        dt.Rows.Add(New Object() {19, "Sonstiges"})
        cmbArtdGesch.DataSource = dt
        cmbArtdGesch.DisplayMember = "Bezeichnung"
        Try
            ' An index outside the five rows, or a value that cannot convert, throws and falls
            ' back to the first row.
            cmbArtdGesch.SelectedIndex = rw.Read("ArtdGesch", "0", "")
        Catch ex As Exception
            cmbArtdGesch.SelectedIndex = 0
        End Try

        dt = New DataTable
        dt.Columns.Add("Kennung")
        dt.Columns.Add("Bezeichnung")
        dt.Rows.Add(New Object() {1, "Seeverkehr"})
        dt.Rows.Add(New Object() {2, "Eisenbahnverkehr"})
        dt.Rows.Add(New Object() {3, "Straßenverkehr"})
        dt.Rows.Add(New Object() {4, "Luftverkehr"})
        dt.Rows.Add(New Object() {5, "Postsendungen"})
        dt.Rows.Add(New Object() {7, "Festinstallierte Transporteinrichtungen"})
        dt.Rows.Add(New Object() {8, "Binnenschifffahrt"})
        dt.Rows.Add(New Object() {9, "Eigener Antrieb"})

        cmbVerkehrszweig.DataSource = dt
        cmbVerkehrszweig.DisplayMember = "Bezeichnung"

        Try
            ' Same fallback for the eight-row list: any index from 8 up selects the first row.
            cmbVerkehrszweig.SelectedIndex = rw.Read("Verkehrszweig", "0", "")
        Catch ex As Exception
            cmbVerkehrszweig.SelectedIndex = 0
        End Try

        AddHandler cmbArtdGesch.SelectedIndexChanged, AddressOf cmbArtdGesch_SelectedIndexChanged
        AddHandler cmbVerkehrszweig.SelectedIndexChanged, AddressOf cmbVerkehrszweig_SelectedIndexChanged
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnImport.Click
        ' Repeats the Load check on every click; when it fails nothing below runs, so no dialog
        ' opens and the bars are left untouched.
        If lic.License.Name.ToUpper.StartsWith("DEMO") Then
            If CInt(rw.ReadC("lf", "0")) >= lic.License.UseCounter Then
                AddLog("RenriRel Demoversion abgelaufen", , LogIcons.Exclamation)
                Kill(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz.", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                AddLog("Sie haben in der Demo " & lic.License.UseCounter & " Dateiimporte frei", , LogIcons.Info)
            End If
        End If
        ' Bars are shown and zeroed before the dialog and hidden after it whether or not a file
        ' was chosen; FixTable and idev_ProgressBar advance them during Export.
        frmMain.barFiles.Visible = True
        frmMain.barLines.Visible = True
        frmMain.barFiles.Value = 0
        frmMain.barLines.Value = 0

        If SaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Export(SaveFileDialog.FileName)
        End If

        frmMain.barFiles.Visible = False
        frmMain.barLines.Visible = False
    End Sub

    ''' <summary>
    ''' An open failure only logs, and the query then never runs; when WriteOrders returns False the
    ''' file is closed and then deleted, so no partly filled file stays at the chosen path.
    ''' </summary>
    Private Sub Export(ByVal file As String)
        If idev.Open(file) Then
            ' The cmbEA index goes along so WriteOrders receives the same direction the query
            ' used.
            If idev.WriteOrders(FixTable(GetOrderitems()), cmbEA.SelectedIndex) Then
                AddLog("IDEV Datei erfolgreich erstellt", , LogIcons.Success)
                idev.Close()
            Else
                AddLog(file & " konnte aufgrund falscher Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", , LogIcons.Error)
                idev.Close()
                System.IO.File.Delete(file)
            End If
        Else
            AddLog(file & " konnte nicht zum Scheiben geöffnet werden", , LogIcons.Error)
        End If
    End Sub

    Private Sub idev_Message(ByVal message As String, ByVal zeile As String, ByVal icon As LogIcons) Handles idev.Message
        ' zeile fills the row's third column in place of the timestamp.
        AddLog(message, zeile, icon)
    End Sub

    ''' <summary>
    ''' A max above 0 replaces the maximum; an inc above 0 advances, anything else resets to 0.
    ''' Example: (0, 5) adds 5 under the current maximum; (120, 0) sets maximum 120 and restarts at
    ''' 0.
    ''' </summary>
    Private Sub idev_ProgressBar(ByVal max As Integer, ByVal inc As Integer) Handles idev.ProgressBar
        If max > 0 Then
            frmMain.barLines.Maximum = max
        End If

        If inc > 0 Then
            frmMain.barLines.Value += inc
        Else
            frmMain.barLines.Value = 0
        End If
    End Sub


    ''' <summary>
    ''' Wraps messages into rows of about 70 characters: words from Split accumulate with a trailing
    ''' space, and each full chunk becomes its own row with the icon and a time or row column.
    ''' </summary>
    Public Sub AddLog(ByVal msg As String, Optional ByVal row As String = "", Optional ByVal icon As LogIcons = LogIcons.Info)
        Dim tmp1() As String
        tmp1 = Split(msg)

        Dim x As ListViewItem
        Dim out As String = ""

        For Each h As String In tmp1
            ' Example: 66 characters gathered and a 6-character word give 72, so the 66 become a
            ' row and the word starts the next one. A first word over 70 meets an empty buffer,
            ' producing an empty row without icon.
            If (out.Length + h.Length) > 70 Then
                x = lstLog.Items.Add("")
                If out <> "" And icon > LogIcons.NoIcon Then
                    x.ImageIndex = icon
                End If
                x.SubItems.Add(out)
                If row = "" Then
                    x.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    x.SubItems.Add(row)
                End If

                ' Only rows emitted inside the loop get a Tag, and only when the next word is not
                ' made up solely of dashes; the final row after the loop never gets one, and
                ' SaveLog writes tagged rows only.
                If h.Replace("-", "") <> "" Then
                    x.Tag = Now
                End If

                ' Scrolls each wrapped row to the top of the list as it is added.
                lstLog.TopItem = x

                out = h & " "
            Else
                out = out & h & " "
            End If
        Next

        ' The leftover text always becomes the last row, carrying the icon when it is non-empty.
        x = lstLog.Items.Add("")
        If out <> "" And icon > LogIcons.NoIcon Then
            x.ImageIndex = icon
        End If
        x.SubItems.Add(out)
        If row = "" Then
            x.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            x.SubItems.Add(row)
        End If

        If lstLog.Items.Count > 0 Then
            lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        End If
        ' Export runs on this thread, so repainting here lets messages appear while it is still
        ' working.
        Me.Update()

    End Sub


    ''' <summary>
    ''' Clearing every Tag makes a later SaveLog skip all rows currently listed.
    ''' </summary>
    Public Sub ResetLog()
        For Each x As ListViewItem In lstLog.Items
            x.Tag = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Writes only tagged rows and clears each Tag after writing, so successive saves contain only
    ''' rows added since the last save or ResetLog; the StreamWriter constructor replaces an
    ''' existing file.
    ''' </summary>
    Public Sub SaveLog(ByVal fileName As String)
        Dim file As New System.IO.StreamWriter(fileName)

        ' Indexed by ImageIndex, so the order must follow LogIcons Success through Info (0 to 3).
        Dim icons() As String = {"Erfolgreich", "Warnung", "Error", "Information"}

        file.WriteLine("RenriRel - Logdatei (gespeichert am " & Now.ToString("dd.MM.yyyy") & " um " & Now.ToString("HH:mm") & " Uhr)")
        file.WriteLine(Space(100).Replace(" ", "-"))

        For Each x As ListViewItem In lstLog.Items
            If x.Tag IsNot Nothing Then
                file.WriteLine()
                ' Rows without an image (ImageIndex -1) skip the bracketed label, which would
                ' otherwise index outside the array.
                If x.ImageIndex >= 0 Then
                    file.WriteLine(CDate(x.Tag).ToString("dd.MM.yyyy HH:mm:ss") & " [" & icons(x.ImageIndex) & "]")
                    file.WriteLine(x.SubItems(1).Text)
                    file.WriteLine("Zeile: " & x.SubItems(2).Text)
                Else
                    file.WriteLine(CDate(x.Tag).ToString("dd.MM.yyyy HH:mm:ss"))
                    file.WriteLine(x.SubItems(1).Text)
                    file.WriteLine("Zeile: " & x.SubItems(2).Text)
                End If
                x.Tag = Nothing
            End If
        Next
        file.Close()
    End Sub

    ''' <summary>
    ''' Counts the rows GetOrderitems would select and returns lc.GetValue's result as text for the
    ''' log, or an empty string when cmbEA's index matches neither case, such as -1.
    ''' </summary>
    Private Function GetOrderitemsCount() As String
        Select Case cmbEA.SelectedIndex
            Case Type.Ausfuhr
                ' The window runs from day 1 of the picker's month at midnight up to, excluding,
                ' day 1 of the next month; on a 31st AddMonths(1) lands on the next month's last
                ' day, but only year and month are formatted, and December rolls into the next
                ' year. Only IDs starting with a listed two-letter prefix count.
                Return lc.GetValue("SELECT COUNT(*) FROM FK_AuftragPos p, FK_Auftrag a, FK_Kunde k WHERE a.bStatus_storniert = 0 AND k.KundenNr = a.KundenNr AND p.PosTyp = 0 AND a.Datum_erfassung >= '" & DateTimePickerFrom.Value.ToString("yyyy-MM-01 00:00:00.000") & "' AND a.Datum_erfassung < '" & DateTimePickerFrom.Value.AddMonths(1).ToString("yyyy-MM-01 00:00:00.000") & "' AND a.AuftragsKennung = 3 AND p.AuftragsKennung = a.AuftragsKennung and p.AuftragsNr = a.AuftragsNr AND (k.Kontierung_EG_ID_Nr LIKE 'AT%' OR k.Kontierung_EG_ID_Nr LIKE 'BE%' OR k.Kontierung_EG_ID_Nr LIKE 'BG%' OR k.Kontierung_EG_ID_Nr LIKE 'CY%' OR k.Kontierung_EG_ID_Nr LIKE 'CZ%' OR k.Kontierung_EG_ID_Nr LIKE 'DK%' OR k.Kontierung_EG_ID_Nr LIKE 'EE%' OR k.Kontierung_EG_ID_Nr LIKE 'EL%' OR k.Kontierung_EG_ID_Nr LIKE 'ES%' OR k.Kontierung_EG_ID_Nr LIKE 'FI%' OR k.Kontierung_EG_ID_Nr LIKE 'FR%' OR k.Kontierung_EG_ID_Nr LIKE 'GB%' OR k.Kontierung_EG_ID_Nr LIKE 'HR%' OR k.Kontierung_EG_ID_Nr LIKE 'HU%' OR k.Kontierung_EG_ID_Nr LIKE 'IE%' OR k.Kontierung_EG_ID_Nr LIKE 'IT%' OR k.Kontierung_EG_ID_Nr LIKE 'LT%' OR k.Kontierung_EG_ID_Nr LIKE 'LU%' OR k.Kontierung_EG_ID_Nr LIKE 'LV%' OR k.Kontierung_EG_ID_Nr LIKE 'MT%' OR k.Kontierung_EG_ID_Nr LIKE 'NL%' OR k.Kontierung_EG_ID_Nr LIKE 'PL%' OR k.Kontierung_EG_ID_Nr LIKE 'PT%' OR k.Kontierung_EG_ID_Nr LIKE 'RO%' OR k.Kontierung_EG_ID_Nr LIKE 'SE%' OR k.Kontierung_EG_ID_Nr LIKE 'SI%' OR k.Kontierung_EG_ID_Nr LIKE 'SK%')")
            Case Type.Einfuhr
                ' Same query against FK_Lieferant joined by LieferantenNr, with AuftragsKennung 16
                ' instead of 3.
                Return lc.GetValue("SELECT COUNT(*) FROM FK_AuftragPos p, FK_Auftrag a, FK_Lieferant k WHERE a.bStatus_storniert = 0 AND k.LieferantenNr = a.LieferantenNr AND p.PosTyp = 0 AND a.Datum_erfassung >= '" & DateTimePickerFrom.Value.ToString("yyyy-MM-01 00:00:00.000") & "' AND a.Datum_erfassung < '" & DateTimePickerFrom.Value.AddMonths(1).ToString("yyyy-MM-01 00:00:00.000") & "' AND a.AuftragsKennung = 16 AND p.AuftragsKennung = a.AuftragsKennung and p.AuftragsNr = a.AuftragsNr AND (k.Kontierung_EG_ID_Nr LIKE 'AT%' OR k.Kontierung_EG_ID_Nr LIKE 'BE%' OR k.Kontierung_EG_ID_Nr LIKE 'BG%' OR k.Kontierung_EG_ID_Nr LIKE 'CY%' OR k.Kontierung_EG_ID_Nr LIKE 'CZ%' OR k.Kontierung_EG_ID_Nr LIKE 'DK%' OR k.Kontierung_EG_ID_Nr LIKE 'EE%' OR k.Kontierung_EG_ID_Nr LIKE 'EL%' OR k.Kontierung_EG_ID_Nr LIKE 'ES%' OR k.Kontierung_EG_ID_Nr LIKE 'FI%' OR k.Kontierung_EG_ID_Nr LIKE 'FR%' OR k.Kontierung_EG_ID_Nr LIKE 'GB%' OR k.Kontierung_EG_ID_Nr LIKE 'HR%' OR k.Kontierung_EG_ID_Nr LIKE 'HU%' OR k.Kontierung_EG_ID_Nr LIKE 'IE%' OR k.Kontierung_EG_ID_Nr LIKE 'IT%' OR k.Kontierung_EG_ID_Nr LIKE 'LT%' OR k.Kontierung_EG_ID_Nr LIKE 'LU%' OR k.Kontierung_EG_ID_Nr LIKE 'LV%' OR k.Kontierung_EG_ID_Nr LIKE 'MT%' OR k.Kontierung_EG_ID_Nr LIKE 'NL%' OR k.Kontierung_EG_ID_Nr LIKE 'PL%' OR k.Kontierung_EG_ID_Nr LIKE 'PT%' OR k.Kontierung_EG_ID_Nr LIKE 'RO%' OR k.Kontierung_EG_ID_Nr LIKE 'SE%' OR k.Kontierung_EG_ID_Nr LIKE 'SI%' OR k.Kontierung_EG_ID_Nr LIKE 'SK%')")
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Uses the same filters as the count query, so the logged count reflects the rows exported;
    ''' any other cmbEA index returns Nothing.
    ''' </summary>
    Private Function GetOrderitems() As DataTable
        Select Case cmbEA.SelectedIndex
            Case Type.Ausfuhr
                Return lc.GetTable("SELECT p.ArtikelNr, p.Summen_netto_nach_Aufrab, p.Artikel_kg_Einheit, p.Artikel_Menge, a.Anschrift_Land, k.Kontierung_EG_ID_Nr, a.Verweis_weiter_in_nr FROM FK_AuftragPos p, FK_Auftrag a, FK_Kunde k WHERE a.bStatus_storniert = 0 AND k.KundenNr = a.KundenNr AND p.PosTyp = 0 AND a.Datum_erfassung >= '" & DateTimePickerFrom.Value.ToString("yyyy-MM-01 00:00:00.000") & "' AND a.Datum_erfassung < '" & DateTimePickerFrom.Value.AddMonths(1).ToString("yyyy-MM-01 00:00:00.000") & "' AND a.AuftragsKennung = 3 AND p.AuftragsKennung = a.AuftragsKennung and p.AuftragsNr = a.AuftragsNr AND (k.Kontierung_EG_ID_Nr LIKE 'AT%' OR k.Kontierung_EG_ID_Nr LIKE 'BE%' OR k.Kontierung_EG_ID_Nr LIKE 'BG%' OR k.Kontierung_EG_ID_Nr LIKE 'CY%' OR k.Kontierung_EG_ID_Nr LIKE 'CZ%' OR k.Kontierung_EG_ID_Nr LIKE 'DK%' OR k.Kontierung_EG_ID_Nr LIKE 'EE%' OR k.Kontierung_EG_ID_Nr LIKE 'EL%' OR k.Kontierung_EG_ID_Nr LIKE 'ES%' OR k.Kontierung_EG_ID_Nr LIKE 'FI%' OR k.Kontierung_EG_ID_Nr LIKE 'FR%' OR k.Kontierung_EG_ID_Nr LIKE 'GB%' OR k.Kontierung_EG_ID_Nr LIKE 'HR%' OR k.Kontierung_EG_ID_Nr LIKE 'HU%' OR k.Kontierung_EG_ID_Nr LIKE 'IE%' OR k.Kontierung_EG_ID_Nr LIKE 'IT%' OR k.Kontierung_EG_ID_Nr LIKE 'LT%' OR k.Kontierung_EG_ID_Nr LIKE 'LU%' OR k.Kontierung_EG_ID_Nr LIKE 'LV%' OR k.Kontierung_EG_ID_Nr LIKE 'MT%' OR k.Kontierung_EG_ID_Nr LIKE 'NL%' OR k.Kontierung_EG_ID_Nr LIKE 'PL%' OR k.Kontierung_EG_ID_Nr LIKE 'PT%' OR k.Kontierung_EG_ID_Nr LIKE 'RO%' OR k.Kontierung_EG_ID_Nr LIKE 'SE%' OR k.Kontierung_EG_ID_Nr LIKE 'SI%' OR k.Kontierung_EG_ID_Nr LIKE 'SK%')")
            Case Type.Einfuhr
                Return lc.GetTable("SELECT p.ArtikelNr, p.Summen_netto_nach_Aufrab, p.Artikel_kg_Einheit, p.Artikel_Menge, a.Anschrift_Land, k.Kontierung_EG_ID_Nr, a.Verweis_weiter_in_nr FROM FK_AuftragPos p, FK_Auftrag a, FK_Lieferant k WHERE a.bStatus_storniert = 0 AND k.LieferantenNr = a.LieferantenNr AND p.PosTyp = 0 AND a.Datum_erfassung >= '" & DateTimePickerFrom.Value.ToString("yyyy-MM-01 00:00:00.000") & "' AND a.Datum_erfassung < '" & DateTimePickerFrom.Value.AddMonths(1).ToString("yyyy-MM-01 00:00:00.000") & "' AND a.AuftragsKennung = 16 AND p.AuftragsKennung = a.AuftragsKennung and p.AuftragsNr = a.AuftragsNr AND (k.Kontierung_EG_ID_Nr LIKE 'AT%' OR k.Kontierung_EG_ID_Nr LIKE 'BE%' OR k.Kontierung_EG_ID_Nr LIKE 'BG%' OR k.Kontierung_EG_ID_Nr LIKE 'CY%' OR k.Kontierung_EG_ID_Nr LIKE 'CZ%' OR k.Kontierung_EG_ID_Nr LIKE 'DK%' OR k.Kontierung_EG_ID_Nr LIKE 'EE%' OR k.Kontierung_EG_ID_Nr LIKE 'EL%' OR k.Kontierung_EG_ID_Nr LIKE 'ES%' OR k.Kontierung_EG_ID_Nr LIKE 'FI%' OR k.Kontierung_EG_ID_Nr LIKE 'FR%' OR k.Kontierung_EG_ID_Nr LIKE 'GB%' OR k.Kontierung_EG_ID_Nr LIKE 'HR%' OR k.Kontierung_EG_ID_Nr LIKE 'HU%' OR k.Kontierung_EG_ID_Nr LIKE 'IE%' OR k.Kontierung_EG_ID_Nr LIKE 'IT%' OR k.Kontierung_EG_ID_Nr LIKE 'LT%' OR k.Kontierung_EG_ID_Nr LIKE 'LU%' OR k.Kontierung_EG_ID_Nr LIKE 'LV%' OR k.Kontierung_EG_ID_Nr LIKE 'MT%' OR k.Kontierung_EG_ID_Nr LIKE 'NL%' OR k.Kontierung_EG_ID_Nr LIKE 'PL%' OR k.Kontierung_EG_ID_Nr LIKE 'PT%' OR k.Kontierung_EG_ID_Nr LIKE 'RO%' OR k.Kontierung_EG_ID_Nr LIKE 'SE%' OR k.Kontierung_EG_ID_Nr LIKE 'SI%' OR k.Kontierung_EG_ID_Nr LIKE 'SK%')")
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Replaces DBNull cells row by row, advancing barLines once per row and barFiles once per
    ''' table; the rows are changed inside dt, so the same table is returned.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable) As DataTable
        frmMain.barLines.Maximum = dt.Rows.Count
        frmMain.barLines.Value = 0
        For Each row As DataRow In dt.Rows
            frmMain.barLines.Value += 1
            ' FixRow changes the row object itself, so the edits land in dt.
            row = FixRow(row)
        Next
        frmMain.barFiles.Value += 1
        Return dt
    End Function

    ''' <summary>
    ''' Each DBNull cell gets a default chosen by the column's DataType name without "System.": the
    ''' DateTime literal below for dates, 0 for numeric and Boolean types, an empty string for
    ''' everything else, including String; other cells stay as they are.
    ''' </summary>
    Private Function FixRow(ByVal row As DataRow) As DataRow
        For sp As Integer = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(sp)) Then
                Select Case row.Table.Columns(sp).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row(sp) = #1/1/1970#
                    Case "Int16", "UInt16", "Int32", "UInt32", "Int64", "UInt64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row(sp) = 0
                    Case Else
                        row(sp) = ""
                End Select
            End If
        Next

        Return row
    End Function

    Private Sub cmbFinAmt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFinAmt.SelectedIndexChanged
        ' Saved 1-based; Load subtracts 1 when restoring.
        rw.Save("FinAmt", cmbFinAmt.SelectedIndex + 1, "")
    End Sub

    Private Sub cmbEA_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbEA.SelectedIndexChanged
        ' Raw index; the count query then reruns so the log shows the record count for the newly
        ' chosen direction.
        rw.Save("EA", cmbEA.SelectedIndex, "")

        AddLog(GetOrderitemsCount() & " Datensätze gefunden", , LogIcons.Info)
    End Sub

    Private Sub txtSteuerNr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSteuerNr.TextChanged
        ' TextChanged fires on every edit, so each keystroke is passed to rw.Save.
        rw.Save("SteuerNr", txtSteuerNr.Text, "")
    End Sub

    Private Sub txtUnterscheidungsnummer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUnterscheidungsnummer.TextChanged
        rw.Save("UnterscheidungsNr", txtUnterscheidungsnummer.Text, "")
    End Sub

    Private Sub cmbUrsprung_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUrsprung.SelectedIndexChanged
        rw.Save("Ursprung", cmbUrsprung.SelectedIndex + 1, "")
    End Sub

    Private Sub cmbArtdGesch_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbArtdGesch.SelectedIndexChanged
        ' Raw index, not Kennung; SetArtDesGeschaefts detaches this handler while it binds.
        rw.Save("ArtdGesch", cmbArtdGesch.SelectedIndex, "")
    End Sub

    Private Sub cmbVerkehrszweig_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbVerkehrszweig.SelectedIndexChanged
        rw.Save("Verkehrszweig", cmbVerkehrszweig.SelectedIndex, "")
    End Sub

    Private Sub DateTimePickerFrom_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateTimePickerFrom.ValueChanged
        ' The full value is saved although only its year and month drive the queries; each change
        ' reruns the count query.
        rw.Save("From", DateTimePickerFrom.Value, "")

        AddLog(GetOrderitemsCount() & " Datensätze gefunden", , LogIcons.Info)
    End Sub

    Private Sub cmbWarenNrFreifeld_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWarenNrFreifeld.SelectedIndexChanged
        ' Saved 1-based like FinAmt and Ursprung.
        rw.Save("Warennummerfreifeld", cmbWarenNrFreifeld.SelectedIndex + 1, "")
    End Sub
End Class
