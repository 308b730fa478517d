' Form event handlers for the EDI export screen that keep filter controls, panel visibility and
' the export button in step with the current selection. Most settings controls pass their new
' value as text to Main.rw.Save under a fixed key. Filter changes share one refresh path: count
' orders, enable or disable btnExport, rebind cmbEDIAuftragsnummer to GetOrders() and try to keep
' the previous selection. FormatArtikelStringSybase and JoinSqlLiterals turn the excluded-article
' text box into a quoted list. The FTP button edits the export address while hiding the stored
' password.
Imports System.Text.RegularExpressions
Imports RenriRel.Exporte

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' NoIcon is -1, outside the 0 to 3 range the other members use.
    ''' </summary>
    Enum LogIcons
        NoIcon = -1
        [Success] = 0
        [Exclamation] = 1
        [Error] = 2
        Info = 3
    End Enum



    Private Sub cmbFreifeldGLNL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFreifeldGLNLS.SelectedIndexChanged
        ' The selected index is passed as text, so -1 (no selection) is passed as "-1".
        Main.rw.Save("glnL", CStr(cmbFreifeldGLNLS.SelectedIndex), "")
    End Sub

    Private Sub cmbFreifeldGLNRG_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFreifeldGLNRG.SelectedIndexChanged
        Main.rw.Save("glnR", CStr(cmbFreifeldGLNRG.SelectedIndex), "")
    End Sub


    Private Sub cmbEAN_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEAN.SelectedIndexChanged
        Main.rw.Save("EAN", CStr(cmbEAN.SelectedIndex), "")
    End Sub

    Private Sub chkEDIExportAll_CheckedChanged(sender As Object, e As EventArgs) Handles chkEDIExportAll.CheckedChanged

        cmbEDIAuftragsnummer.Enabled = Not chkEDIExportAll.Checked
        ' The one-file option only makes sense when all orders are exported, so it follows
        ' chkEDIExportAll while single-order picking is disabled.
        chkeinEDIFile.Enabled = chkEDIExportAll.Checked
        If Not chkEDIExportAll.Checked Then
            ' Clearing chkeinEDIFile raises its own CheckedChanged, which passes the new False
            ' value on under "chkeinEDIFile".
            chkeinEDIFile.Checked = False
        End If
        Main.rw.Save("exall", CStr(chkEDIExportAll.Checked), "")
    End Sub

    Private Sub cmbLSNrAus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLSNrAus.SelectedIndexChanged
        Main.rw.Save("LSNrAus", CStr(cmbLSNrAus.SelectedIndex), "")
    End Sub

    Private Sub cmbSendungsummer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSendungsummer.SelectedIndexChanged
        Main.rw.Save("Sendungsummer", CStr(cmbSendungsummer.SelectedIndex), "")
    End Sub

    Private Sub txtArtikelNrnoExport_TextChanged(sender As Object, e As EventArgs) Handles txtArtikelNrnoExport.TextChanged
        Main.rw.Save("ArtikelNrnoExport", txtArtikelNrnoExport.Text, "")
    End Sub

    ''' <summary>
    ''' Semicolon wins over comma: "A,B;C" splits only on ';' into "A,B" and "C". Text with neither
    ''' separator is trimmed of outer quotes and has inner quotes doubled, so "O'Neil" becomes
    ''' "O''Neil" and empty text stays empty. No outer quotes are added to the result.
    ''' </summary>
    Function FormatArtikelStringSybase() As String
        Dim SybaseString As String = ""

        If txtArtikelNrnoExport.Text.Contains(";") Then
            SybaseString = JoinSqlLiterals(Split(txtArtikelNrnoExport.Text, ";"))
        ElseIf txtArtikelNrnoExport.Text.Contains(",") Then
            SybaseString = JoinSqlLiterals(Split(txtArtikelNrnoExport.Text, ","))
        Else
            SybaseString = txtArtikelNrnoExport.Text.Trim(CChar("'")).Replace("'", "''")
        End If

        Return SybaseString
    End Function

    ''' <summary>
    ''' Trims spaces from each key and strips a leading quote from the first key and a trailing
    ''' quote from the last. It doubles embedded quotes, then joins with "','". Example: "'A1;
    ''' B2;C3'" split on ';' gives "'A1", " B2", "C3'", which yields A1','B2','C3. An empty piece
    ''' such as in "A;;B" stays as '' between its neighbours. With one key, both trims apply to it.
    ''' </summary>
    Private Function JoinSqlLiterals(keys As String()) As String
        Dim parts(keys.Length - 1) As String
        For i As Integer = 0 To keys.Length - 1
            Dim akey As String = keys(i).Trim
            If i = 0 Then akey = akey.TrimStart(CChar("'"))
            If i = keys.Length - 1 Then akey = akey.TrimEnd(CChar("'"))
            parts(i) = akey.Replace("'", "''")
        Next
        Return String.Join("','", parts)
    End Function

    Private Sub chkLieferKWExport_CheckedChanged(sender As Object, e As EventArgs) Handles chkLieferKWExport.CheckedChanged
        Main.rw.Save("chkLieferKWExport", CStr(chkLieferKWExport.Checked), "")
    End Sub

    ''' <summary>
    ''' Builds a comma list from the profile's customer-group integers, e.g. {3, 7} gives "3,7". An
    ''' empty collection gives an empty string. The separator test works because CStr of an integer
    ''' is never empty.
    ''' </summary>
    Private Function KundengruppenlIDs_String() As String

        Dim retStr As String = String.Empty
        For Each akey As Integer In Main.selectedProfile.Export_nach_Kundengruppen
            If Not String.IsNullOrEmpty(retStr) Then
                retStr += ","
            End If
            retStr += CStr(akey)
        Next

        Return retStr
    End Function


    Private Sub cmbExportartEDI_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbExportartEDI.SelectedIndexChanged

        Main.rw.Save("cmbExportartEDI", CStr(cmbExportartEDI.SelectedIndex), "")

        ' Index 0 (or -1) keeps the settings panel in front. Any higher index switches to an
        ' article export panel.
        If cmbExportartEDI.SelectedIndex > 0 Then
            btnExport.Enabled = True

            ' A profile whose SpecialCode contains "1057" gets grpOttoArtikelExport in front. All
            ' others get grpEDI_Artikelexport.
            If Main.selectedProfile.SpecialCode.Contains("1057") Then

                AddLog(CStr(GetItemsCount()) & " Artikel gefunden, bereit für Export", "", LogIcons.Info)
                grpEDI_Artikelexport.SendToBack()
                grpExportSettingsEDI.SendToBack()
                grpOttoArtikelExport.BringToFront()

            Else
                AddLog(CStr(GetItemsCount()) & " Artikel gefunden, bereit für Export", "", LogIcons.Info)
                grpEDI_Artikelexport.BringToFront()
                grpOttoArtikelExport.SendToBack()
                grpExportSettingsEDI.SendToBack()


            End If

        Else

            grpExportSettingsEDI.BringToFront()
            grpOttoArtikelExport.SendToBack()
            grpEDI_Artikelexport.SendToBack()

            ' The order-identifier handler is called directly with Nothing for sender and e, so
            ' that handler must not use either argument.
            cmbAuftrasKennung_SelectedIndexChanged(Nothing, Nothing)


        End If
    End Sub

    Private Sub txtEmpfängerGLN_TextChanged(sender As Object, e As EventArgs) Handles txtEmpfängerGLN.TextChanged
        Main.rw.Save("txtEmpfängerGLN", txtEmpfängerGLN.Text, "")
    End Sub

    ''' <summary>
    ''' Also wired to chkStorno, so toggling either box refreshes the order list. chkGLNonly's state
    ''' is passed to Main.rw.Save either way.
    ''' </summary>
    Private Sub chkGLNonly_CheckedChanged(sender As Object, e As EventArgs) Handles chkGLNonly.CheckedChanged, chkStorno.CheckedChanged
        cmbFirmenlistGLN.Enabled = chkGLNonly.Checked
        Main.rw.Save("chkGLNonly", CStr(chkGLNonly.Checked), "")

        ' Skips the refresh while the form is hidden or no order identifier is chosen. This avoids
        ' counting and rebinding against an incomplete filter.
        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then

            If Main.selectedProfile.OrderExportmarkierungsfreifeldChk Then
                AddLog(CStr(GetOrderCount()) & " Aufträge gefunden, davon wurden " & CStr(GetMarkedOrderCount()) & " bereits exportiert", "", LogIcons.Info)
            Else
                AddLog(CStr(GetOrderCount()) & " Aufträge gefunden", "", LogIcons.Info)
            End If

            If GetOrderCount() > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            ' Remember the old position, rebind, then restore it if it still exists, otherwise
            ' pick the first row. For example, selIn 5 with 3 new rows selects row 0, and selIn -1
            ' also selects row 0.
            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    ' On an empty list, setting index 0 throws. The Catch discards that, leaving
                    ' the combo without a selection.
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub btnftp_Click(sender As Object, e As EventArgs) Handles btnftp.Click
        Dim ftpRegex As New Regex(":\S*:(?<string>(.*))@")
        ' The shown address leaves out the password; one without a password is shown as it is.
        Dim shownFtpAddress As String = Main.rw.Read("ExportOrderFolder", "", "").Replace(":" + ftpRegex.Match(Main.rw.Read("ExportOrderFolder", "", "")).Groups("string").ToString() + "@", "@")

        ' InputBox returns an empty string on Cancel, which the empty-input branch below treats as
        ' deleting the address, as the prompt warns.
        Dim ftpEingabe As String = InputBox("Bei Klick auf Abbruch wird der Zugang gelöscht!" & vbNewLine & vbNewLine & "FTP Zugang: ", "FTP Zugangsdaten", shownFtpAddress)
        ' The stored password is stripped from the input before comparing. Leaving the shown text
        ' untouched therefore counts as unchanged and keeps the stored password. With nothing
        ' stored and an empty input, both sides are empty and the "nothing changed" message
        ' appears.
        If ftpEingabe.Replace(":" + ftpRegex.Match(Main.rw.Read("ExportOrderFolder", "", "")).Groups("string").ToString() + "@", "@") <> shownFtpAddress Then
            If ftpEingabe.Contains("ftp://") Then
                ' The full input, password included, goes into the profile and to Main.rw.Save.
                ' The profile file is written only when a profile path is known.
                Main.selectedProfile.ExportpathExportmodul = ftpEingabe
                Main.rw.Save("ExportOrderFolder", ftpEingabe, "")
                If Not String.IsNullOrEmpty(Main.selectedProfilePath) Then Serializer.SerializeProfile(Main.selectedProfile, Main.selectedProfilePath, GetType(Profile))
                ' This runs after the save, so Read returns the new address and the new password
                ' is stripped from the log text.
                AddLog("neue FTP Verbindung hinterlegt " & ftpEingabe.Replace(":" + ftpRegex.Match(Main.rw.Read("ExportOrderFolder", "", "")).Groups("string").ToString() + "@", "@"), "", LogIcons.Info)
            ElseIf String.IsNullOrEmpty(ftpEingabe) Then
                Main.selectedProfile.ExportpathExportmodul = ""
                Main.rw.Save("ExportOrderFolder", "", "")
                If Not String.IsNullOrEmpty(Main.selectedProfilePath) Then Serializer.SerializeProfile(Main.selectedProfile, Main.selectedProfilePath, GetType(Profile))
                MessageBox.Show("FTP Angabe wurde entfernt", "ftp Verbindung", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("FTP Angabe ungültig, es wurde nichts gespeichert", "ftp Verbindung", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            MessageBox.Show("Es wurde nichts geändert", "ftp Verbindung", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Private Sub cmbFirmenlistGLN_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFirmenlistGLN.SelectedIndexChanged
        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then


            ' Unlike the other refresh handlers, this also enables export when an article export
            ' type is chosen, even with zero orders.
            If GetOrderCount() > 0 OrElse cmbExportartEDI.SelectedIndex > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub cmbEDIFreifeldkennung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEDIFreifeldkennung.SelectedIndexChanged
        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then


            If GetOrderCount() > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub txtLKZ_TextChanged(sender As Object, e As EventArgs) Handles txtLKZ.TextChanged
        Main.rw.Save("LKZ", txtLKZ.Text, "")
    End Sub

    Private Sub btnImagepath_Click(sender As Object, e As EventArgs) Handles btnImagepath.Click
        If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
            txtImagePath.Text = FolderBrowserDialog.SelectedPath
            Main.rw.Save("ImagePath", FolderBrowserDialog.SelectedPath, "")
        End If
    End Sub

    Private Sub cmbPriceold_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPriceold.SelectedIndexChanged
        Main.rw.Save("cmbPriceold", CStr(cmbPriceold.SelectedIndex), "")
    End Sub

    Private Sub cmbPrice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPrice.SelectedIndexChanged
        Main.rw.Save("cmbPrice", CStr(cmbPrice.SelectedIndex), "")
    End Sub

    Private Sub chkeinEDIFile_CheckedChanged(sender As Object, e As EventArgs) Handles chkeinEDIFile.CheckedChanged
        Main.rw.Save("chkeinEDIFile", CStr(chkeinEDIFile.Checked), "")
    End Sub

    Private Sub txtEDIVorauswahlBestellnummer_TextChanged(sender As Object, e As EventArgs) Handles txtEDIVorauswahlBestellnummer.TextChanged
        ' This log line runs before the visibility guard, so GetOrderCount and GetMarkedOrderCount
        ' are called on every text change, including while the form is hidden.
        AddLog(CStr(GetOrderCount()) & " Aufträge mit Best.Nr " & txtEDIVorauswahlBestellnummer.Text & " gefunden, davon wurden " & CStr(GetMarkedOrderCount()) & " bereits exportiert", "", LogIcons.Info)

        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then

            If GetOrderCount() > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub chkEDIVorauswahlBestellnummer_CheckedChanged(sender As Object, e As EventArgs) Handles chkEDIVorauswahlBestellnummer.CheckedChanged

        AddLog(CStr(GetOrderCount()) & " Aufträge gefunden, " & CStr(GetMarkedOrderCount()) & " bereits exportiert", "", LogIcons.Info)

        ' The order-number text box is usable only while the preselection option is ticked.
        txtEDIVorauswahlBestellnummer.Enabled = chkEDIVorauswahlBestellnummer.Checked

        If Me.Visible AndAlso cmbAuftrasKennung.SelectedIndex >= 0 Then

            If GetOrderCount() > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ShowLogInfo()
        ' The "already exported" count is reported only when the profile has
        ' OrderExportmarkierungsfreifeldChk set.
        If Main.selectedProfile.OrderExportmarkierungsfreifeldChk Then
            AddLog(CStr(GetOrderCount()) & " Aufträge gefunden, " & CStr(GetMarkedOrderCount()) & " bereits exportiert", "", LogIcons.Info)
        Else
            AddLog(CStr(GetOrderCount()) & " Aufträge gefunden", "", LogIcons.Info)
        End If
    End Sub

    Private Sub btnEDIAktualisieren_Click(sender As Object, e As EventArgs) Handles btnEDIAktualisieren.Click

        ' Unlike the change handlers, this ignores Me.Visible. It also rebinds the company list,
        ' shown by Anschrift_Zusatz, before refreshing orders.
        If cmbAuftrasKennung.SelectedIndex >= 0 Then

            ShowLogInfo()

            If GetOrderCount() > 0 OrElse cmbExportartEDI.SelectedIndex > 0 Then
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            cmbFirmenlistGLN.DataSource = GetFirma()
            cmbFirmenlistGLN.DisplayMember = "Anschrift_Zusatz"

            Dim selIn As Integer = cmbEDIAuftragsnummer.SelectedIndex
            cmbEDIAuftragsnummer.DataSource = GetOrders()
            cmbEDIAuftragsnummer.DisplayMember = "Anzeige"
            Try
                If cmbEDIAuftragsnummer.Items.Count > selIn AndAlso selIn >= 0 Then
                    cmbEDIAuftragsnummer.SelectedIndex = selIn
                Else
                    cmbEDIAuftragsnummer.SelectedIndex = 0
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub tExport_Tick(sender As Object, e As EventArgs) Handles tExport.Tick
        ' The timer runs the export through the button handler with Nothing arguments, so
        ' btnExport_Click must not use sender or e.
        btnExport_Click(Nothing, Nothing)
    End Sub
End Class
