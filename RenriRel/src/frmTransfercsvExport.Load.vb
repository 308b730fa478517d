Partial Public Class frmTransfercsvExport
    ''' <summary>
    ''' Each value above NoIcon is used directly as the ImageIndex of a log line in AddLog, so the
    ''' order here must match the log's image list; NoIcon (-1) leaves the line without an image.
    ''' </summary>
    Enum LogIcons
        NoIcon = -1
        Success
        Exclamation
        [Error]
        Info
    End Enum

    ''' <summary>
    ''' The values are the Kennung of the export types in cmbExportType (SetImportTypes).
    ''' </summary>
    Public Enum Type
        Artikelexport = 0
        Kundenexport = 1
        Orderexport = 2
        Lagermiete = 3
    End Enum

    ''' <summary>
    ''' All main goods groups start selected. Tag holds every goods group number for the
    ''' WarengrpNr IN (...) filters, so subgroups are included; a change of the selection
    ''' rebuilds it (lstWarengrp_SelectedIndexChanged). It runs before SetImportTypes,
    ''' whose restored export type already counts articles.
    ''' </summary>
    Private Sub frmTransfer_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only top-level groups (Parent = 0) are listed; their subgroups reach the queries through
        ' Tag alone.
        lstWarengrp.DataSource = lc.GetTable("SELECT Bezeichnung, WarengrpNr FROM FK_Warengruppe WHERE Parent = 0")
        lstWarengrp.DisplayMember = "Bezeichnung"
        ' The handler is attached only afterwards with AddHandler, so selecting every item here
        ' does not rebuild Tag once per item.
        For i As Integer = 0 To lstWarengrp.Items.Count - 1
            lstWarengrp.SetSelected(i, True)
        Next
        ' Tag starts from all goods groups, subgroups included, so it matches the full selection
        ' without walking the tree: rows 1, 5 and 12 give "1,5,12".
        lstWarengrp.Tag = ""
        For Each row As DataRow In lc.GetTable("SELECT WarengrpNr FROM FK_Warengruppe").Rows
            ' A comma goes before every number except the first.
            If Not String.IsNullOrEmpty(lstWarengrp.Tag) Then lstWarengrp.Tag &= ","
            lstWarengrp.Tag &= row("WarengrpNr").ToString
        Next
        ' Attached only after the initial selection and Tag are complete, so only later changes by
        ' the user rebuild Tag.
        AddHandler lstWarengrp.SelectedIndexChanged, AddressOf lstWarengrp_SelectedIndexChanged

        txtExportDir.Text = rw.Read("ExportDir", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp\", "")
        ' Tag must already be filled here, because the restored export type runs queries that put
        ' Tag into their IN lists.
        SetImportTypes()
        ' Brings the group of the restored export type to the front, also when the stored index
        ' equals the current one and the handler did not run.
        If cmbExportType.SelectedIndex >= 0 Then cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The selected main goods groups and all their subgroups form the Tag, as in frmTransferCSExport.
    ''' </summary>
    Private Sub lstWarengrp_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' All groups are loaded once and then expanded in memory, level by level, from the
        ' selected main groups.
        Dim gruppen As DataTable = lc.GetTable("SELECT WarengrpNr, Parent FROM FK_Warengruppe")
        Dim nummern As New List(Of String)
        For Each item As DataRowView In lstWarengrp.SelectedItems
            nummern.Add(item("WarengrpNr").ToString)
        Next
        ' An index loop rather than For Each, because nummern grows while it is walked. Example:
        ' selecting 1 with group 4 under 1 and 9 under 4: i=0 adds "4", i=1 adds "9", i=2 adds
        ' nothing, giving "1,4,9".
        Dim i As Integer = 0
        Do While i < nummern.Count
            For Each row As DataRow In gruppen.Rows
                ' Parent and number are compared as text.
                If row("Parent").ToString = nummern(i) Then nummern.Add(row("WarengrpNr").ToString)
            Next
            i += 1
        Loop
        lstWarengrp.Tag = String.Join(",", nummern)
        ' Re-runs the export type handler so that whatever it shows is based on the new Tag.
        cmbExportType_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub frmTransfer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        csvex = Nothing
        ftpserver = Nothing
    End Sub

    ''' <summary>
    ''' Only the Mobilager export (special code 1090) reads the warehouse choice.
    ''' </summary>
    Private Sub frmTransfer_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Contains is a substring test, so any special code text that includes 1090 shows the
        ' warehouse choice; the combo simply follows the label.
        lblExpLager.Visible = selectedProfile.SpecialCode.Contains("1090")
        cmbExpLager.Visible = lblExpLager.Visible
    End Sub

    ''' <summary>
    ''' Wraps msg at spaces into lines of about 70 characters, each a ListViewItem with the icon in
    ''' the first column, the text in the second and row (or the current time when row is empty) in
    ''' the third.
    ''' </summary>
    Public Sub AddLog(msg As String,
                      Optional row As String = "",
                      Optional icon As LogIcons = LogIcons.Info)
        Dim zeilen As String() = Split(msg, " ")
        Dim item As ListViewItem
        Dim txt As String = ""
        For Each w In zeilen
            ' The line is flushed once the next word would push it past 70 characters; txt keeps a
            ' trailing space per word. Example: txt of 65 characters and an 8-letter word give 73,
            ' so txt becomes a line and the word starts the next one.
            If txt.Length + w.Length > 70 Then
                item = lstLog.Items.Add("")
                ' The icon is set only on lines with text; a first word longer than 70 characters
                ' flushes an empty txt, giving a blank line without an icon.
                If Not txt = "" And icon > LogIcons.NoIcon Then item.ImageIndex = icon
                item.SubItems.Add(txt)
                If row = "" Then
                    item.SubItems.Add(Now.ToString("HH:mm:ss"))
                Else
                    item.SubItems.Add(row)
                End If
                ' Wrapped lines get a time in Tag as well, so SaveLog writes every part of a
                ' message.
                item.Tag = Now
                lstLog.TopItem = item
                txt = w & " "
            Else
                txt &= w & " "
            End If
        Next
        ' The remaining text always becomes a last line, so even an empty msg adds one line,
        ' without an icon.
        item = lstLog.Items.Add("")
        If Not txt = "" And icon > LogIcons.NoIcon Then item.ImageIndex = icon
        item.SubItems.Add(txt)
        If row = "" Then
            item.SubItems.Add(Now.ToString("HH:mm:ss"))
        Else
            item.SubItems.Add(row)
        End If
        ' A time in Tag marks the line as not yet saved; SaveLog writes only such lines.
        item.Tag = Now
        If lstLog.Items.Count > 0 Then lstLog.Items(lstLog.Items.Count - 1).EnsureVisible()
        ' Repaints the form at once, so the log shows progress while long work keeps the UI thread
        ' busy.
        Update()
    End Sub

    ''' <summary>
    ''' DBNull becomes 1970-01-01, 0 or "" by column type, in place. With progress the line bar
    ''' follows the rows and the file bar moves on by one; the export counts these steps in
    ''' barFiles.Maximum.
    ''' </summary>
    Private Function FixTable(ByVal dt As DataTable, ByVal progress As Boolean) As DataTable
        ' Nothing passes straight through, and neither progress bar is touched.
        If dt Is Nothing Then Return Nothing
        If progress Then
            frmMain.barLines.Maximum = dt.Rows.Count
            frmMain.barLines.Value = 0
        End If
        For Each row As DataRow In dt.Rows
            If progress Then
                ' Setting Value above Maximum throws; that error is swallowed so the bar never
                ' stops the export.
                Try
                    frmMain.barLines.Value += 1
                Catch ex As Exception
                End Try
            End If
            frmTransferImport.FixRow(row)
        Next
        If progress Then
            Try
                ' One step per table, matching the count the export puts in barFiles.Maximum.
                frmMain.barFiles.Value += 1
            Catch ex As Exception
            End Try
        End If
        Return dt
    End Function

#Region "Abfragen"
    ''' <summary>
    ''' Orders with their positions for the i-Deal files, not yet exported, in the chosen range.
    ''' </summary>
    Private Function GetOrder() As DataTable
        ' Joining on both AuftragsNr and AuftragsKennung gives one row per position, with its
        ' order's columns repeated. Both dates are inclusive bounds, and quotes in the client
        ' number are doubled.
        Dim sql As String = "SELECT * FROM FK_Auftrag a, FK_AuftragPos b WHERE a.bStatus_exportiert = 0 AND a.AuftragsKennung IN " & cmborderType.SelectedItem("Kennung") &
            " AND a.Datum_erfassung >= '" & dateFrom.Value.ToString("yyyy-MM-dd HH:mm:ss") & "' AND a.Datum_erfassung <= '" & dateTo.Value.ToString("yyyy-MM-dd HH:mm:ss") &
            "' AND a.KundenNr LIKE '" & Convert.ToString(cmbClient.SelectedItem("KundenNr")).Replace("'", "''") & "' AND a.AuftragsNr = b.AuftragsNr AND a.AuftragsKennung = b.AuftragsKennung"
        ' The text "alle Aufträge" means no filter on the order number.
        If cmbAuftragsNr.Text <> "alle Aufträge" Then sql &= " AND a.AuftragsNr = '" & cmbAuftragsNr.Text.Replace("'", "''") & "'"
        Return lc.GetTable(sql & " ORDER BY a.System_created")
    End Function

    Private Function GetClients() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Kunde")
    End Function

    Private Function GetFK_Artikel(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            ' Web shop mode only adds bStatus_WebShop = 1; both variants take the goods groups
            ' from Tag.
            Return lc.GetTable("SELECT * FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ") AND bStatus_WebShop = 1 ORDER BY ArtikelNr")
        Else
            Return lc.GetTable("SELECT * FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ") ORDER BY ArtikelNr")
        End If
    End Function

    Private Function GetFK_ArtikelBezugsQ() As DataTable
        ' Only the supplier with LieferPrio 1 for each article, together with that supplier's
        ' data.
        Return lc.GetTable("SELECT * FROM FK_Lieferant l, FK_ArtikelBezugsQ b WHERE l.LieferantenNr = b.LieferantenNr AND b.LieferPrio = 1")
    End Function

    Private Function GetFK_Warengruppe() As DataTable
        ' The subquery takes the single newest datGueltigAb over all joined tax rules, not one per
        ' account, so only rules valid from that date are returned.
        Return lc.GetTable("SELECT * FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer AND s.datGueltigAb = (SELECT MAX(s.datGueltigAb) FROM FK_Warengruppe w, BH_Steuerautomatik s, BH_STEUERSCHLUESSEL p WHERE w.Kontierung_inland = s.lKonto AND p.lNr = s.lSteuer)")
    End Function

    Private Function GetBarcoce() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Barcode")
    End Function

    Private Function GetEK() As DataTable
        Return lc.GetTable("SELECT * FROM FK_ArtikelBezugsQ WHERE LieferPrio = 1")
    End Function

    Private Function GetVK() As DataTable
        ' Prices at quantity level 1 in the profile's export price group.
        Return lc.GetTable("SELECT * FROM FK_Preismatrix WHERE MengeNr = 1 AND PreisgrpNr = " & selectedProfile.PreisgruppeExport)
    End Function

    Private Function GetVertreter() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Vertreter")
    End Function

    Private Function GetZahlungsbedingungen() As DataTable
        ' The only query here passed through FixTable with progress, so it moves barFiles on by
        ' one.
        Return FixTable(lc.GetTable("SELECT * FROM FK_Zahlungsbed"), True)
    End Function

    Private Function GetPriceTypeDesc() As DataTable
        Return lc.GetTable("SELECT * FROM FK_Preisgruppe")
    End Function

    Private Function GetItems(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            ' The join with FK_Artikel_Produktgruppe gives one row per product group an article
            ' belongs to.
            Return lc.GetTable("SELECT * FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st, FK_Artikel_Produktgruppe ap WHERE ap.ArtikelID = b.ArtikelID AND a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            ' Takes the newest tax rule per account through the correlated subquery; the aliases
            ' give the same column names as the web shop tables.
            Return lc.GetTable("SELECT a.ArtikelNr, a.Bezeichnung, a.Beschreibung, a.Beschreibung AS DescriptDt, a.Einheit, a.WarengrpNr AS `Produktgruppe-ID`, a.szHauptbarcode, ss.dftProzent AS Steuersatz FROM FK_Artikel a, FK_Warengruppe wgrp, BH_STEUERAUTOMATIK sa, BH_STEUERSCHLUESSEL ss WHERE a.WarengrpNr = wgrp.WarengrpNr AND wgrp.Kontierung_inland = sa.lKonto AND sa.datGueltigAb = (SELECT MAX(datGueltigAb) FROM BH_STEUERAUTOMATIK WHERE lKonto = sa.lKonto) AND sa.lSteuer = ss.lNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
    End Function

    Private Function GetPricelist(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            ' Prices are divided by the article's Vk_Preisfaktor; only positive prices are kept,
            ' one row per quantity level and price group.
            Return lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a, FK_Artikel_WEB aw WHERE aw.ArtikelNr = a.ArtikelNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr AND a.bStatus_WebShop = 1")
        Else
            Return lc.GetTable("SELECT a.ArtikelNr, p.Vk_preis_eur/a.Vk_Preisfaktor as Vk_preis_eur, Einheit, Menge, PreisgrpNr FROM FK_Preismatrix p, FK_Menge m, FK_Artikel a WHERE m.ArtikelNr = p.ArtikelNr AND m.MengenNr = p.MengeNr AND p.Vk_preis_eur > 0 AND p.ArtikelNr = a.ArtikelNr AND a.WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
    End Function

    ''' <summary>
    ''' The web shop's product groups, or else the goods groups under the same column names.
    ''' </summary>
    Private Function GetProduktgruppen(ByVal internetOnly As Boolean) As DataTable
        If internetOnly Then
            Return lc.GetTable("SELECT * FROM FK_Produktgruppe")
        Else
            ' The aliases repeat the column names of FK_Produktgruppe, so the export reads both
            ' sources alike.
            Return lc.GetTable("SELECT WarengrpNr AS ID, Bezeichnung AS NameDt, Parent AS `Parent-ID` FROM FK_Warengruppe")
        End If
    End Function

    Private Function GetItemCount(ByVal internetOnly As Boolean) As Integer
        If internetOnly Then
            ' Counts without the product group join, so an article in several product groups
            ' counts once here but gives several rows in GetItems.
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel a, FK_Artikel_WEB b, FK_Steuersatz_Web st WHERE a.WarengrpNr IN (" & lstWarengrp.Tag & ") AND a.ArtikelNr = b.ArtikelNr AND st.ID = b.SteuersatzID AND a.bStatus_WebShop = 1")
        Else
            Return lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE WarengrpNr IN (" & lstWarengrp.Tag & ")")
        End If
    End Function

    Private Function GetClientCount() As Integer
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Kunde")
    End Function

    Private Function GetSuppliersCount() As Integer
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Lieferant")
    End Function

    ''' <summary>
    ''' Suppliers whose customer number at the supplier is one of our customers, as
    ''' CmbKundeLieferantMiete lists them.
    ''' </summary>
    Private Function GetSuppliersMatchCount() As Integer
        Return lc.GetValue("SELECT COUNT(*) FROM FK_Lieferant l, FK_Kunde k WHERE l.KundenNr_beim_Lieferanten = k.KundenNr")
    End Function
#End Region
End Class
