Imports System.IO

''' <summary>
''' The main window: checks the licence, sets Lictype from it, loads the profiles, connects the
''' Lexware company and hosts the settings, import and export pages of the licence's FileType.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        If lic.License Is Nothing Then
            lblStatus.Text = "keine gültige Lizenz gefunden"
            EinstellungenToolStripMenuItem.Visible = False
            ImportToolStripMenuItem.Visible = False
            ExportToolStripMenuItem.Visible = False
            Return
        End If
        Lictype = GetLictype(CType(CInt(lic.License.LicenseType), FileType))

        Dim globalPath = Serializer.ProfilePath & "\" & lic.License.LicenseType
        globalProfile = If(File.Exists(globalPath), Serializer.DeserializeProfile(globalPath, GetType(ProfileGlobal)), New ProfileGlobal)
        LoadProfile(globalProfile.Standardprofildatei)

        tray.Icon = Me.Icon
        tray.Text = Me.Text
        tray.Visible = True

        For Each page As Form In {Lictype.FormSettings, Lictype.FormImport, Lictype.FormExport}
            If page Is Nothing Then Continue For
            page.TopLevel = False
            page.FormBorderStyle = FormBorderStyle.None
            pnlPage.Controls.Add(page)
        Next
        EinstellungenToolStripMenuItem.Visible = Lictype.FormSettings IsNot Nothing
        ImportToolStripMenuItem.Visible = Lictype.FormImport IsNot Nothing
        ExportToolStripMenuItem.Visible = Lictype.FormExport IsNot Nothing
        ShowPage(If(Lictype.FormImport, Lictype.FormExport))
    End Sub

    ''' <summary>
    ''' The suffixes and pages of each FileType: which readers and writers each page calls.
    ''' </summary>
    Private Function GetLictype(ft As FileType) As lType
        Dim lt As New lType With {.FileType = ft, .Suffix = New Collection}
        Select Case ft
            Case FileType.ExcelCSVImport
                lt.Suffix.Add("*.xls") : lt.Suffix.Add("*.xlsx") : lt.Suffix.Add("*.csv")
            Case FileType.iDeal, FileType.csvOhneExcelImport, FileType.ebayCSV, FileType.gallatec
                lt.Suffix.Add("*.csv")
            Case FileType.Invoice2go
                lt.Suffix.Add("*.sqlite") : lt.Suffix.Add("*.zip")
            Case FileType.EDI, FileType.EDIVDA
                lt.Suffix.Add("*")
            Case FileType.TabInput, FileType.IDEV, FileType.PriteNix
            Case Else
                lt.Suffix.Add("*.xml")
        End Select
        If ft <> FileType.IDEV Then lt.FormImport = My.Forms.frmTransferImport
        Select Case ft
            Case FileType.EDI
                lt.FormSettings = My.Forms.frmSettingsEDI
                lt.FormExport = My.Forms.frmTransferEDIExport
            Case FileType.ebayCSV
                lt.FormSettings = My.Forms.frmSettingsEbay
            Case FileType.ExcelCSVImport
                lt.FormExport = My.Forms.frmTransferExcelExport
            Case FileType.csvOhneExcelImport, FileType.iDeal, FileType.iDealXML
                lt.FormExport = My.Forms.frmTransfercsvExport
            Case FileType.Invoice2go
                lt.FormExport = My.Forms.frmTransferSQLiteExport
            Case FileType.MeiappsXML
                lt.FormExport = My.Forms.frmTransferMeiappsExport
            Case FileType.IDEV
                lt.FormExport = My.Forms.frmTransferIDEVExport
            Case FileType.opencofakt
                lt.FormExport = My.Forms.frmTransferCSExport
            Case FileType.gallatec
                lt.FormExport = My.Forms.frmTransferExportgallatec
        End Select
        Return lt
    End Function

    ''' <summary>
    ''' Loads a profile file (a name in the profile folder or a full path) into selectedProfile and
    ''' connects its Lexware company. Without a file the program starts on a new Profile.
    ''' </summary>
    Public Sub LoadProfile(datei As String)
        If Not String.IsNullOrEmpty(datei) AndAlso Not Path.IsPathRooted(datei) Then datei = Serializer.ProfilePath & "\" & datei
        If Not String.IsNullOrEmpty(datei) AndAlso File.Exists(datei) Then
            selectedProfile = Serializer.DeserializeProfile(datei, GetType(Profile))
            selectedProfilePath = datei
        ElseIf selectedProfile Is Nothing Then
            selectedProfile = New Profile
        End If
        lc.Company = selectedProfile.LexwareDatabase
        If lc.ConnectToCompany() Then LexwareCheck()
    End Sub

    ''' <summary>
    ''' Picks the profile for an import file: a Dateikennung in the file name gives its Profildatei
    ''' and Auftragsart, else the file keeps the active profile and Auftragsart (its company is
    ''' connected again).
    ''' </summary>
    Public Sub ChangeProfile(importFile As String)
        Dim datei As String = Nothing
        Dim auftragsart As Integer
        If globalProfile.Profilwechsel IsNot Nothing Then
            For Each p In globalProfile.Profilwechsel
                If Not String.IsNullOrEmpty(p.Dateikennung) AndAlso Path.GetFileName(importFile).Contains(p.Dateikennung) Then
                    datei = p.Profildatei
                    auftragsart = p.Auftragsart
                    Exit For
                End If
            Next
        End If
        LoadProfile(datei)
        If String.IsNullOrEmpty(datei) Then Return
        For Each r As DataRowView In frmTransferImport.cmbImportType.Items
            If CInt(r("Kennung")) = auftragsart Then frmTransferImport.cmbImportType.SelectedItem = r
        Next
    End Sub

    ''' <summary>
    ''' Reads the Lexware version of the company database into lexV. Without a company (a first
    ''' start) it answers an empty version and leaves lexV as it is.
    ''' </summary>
    Public Function LexwareCheck() As String
        If String.IsNullOrEmpty(lc.Company) Then Return ""
        lexV = Val(lc.GetValue("SELECT lState FROM FK_Config WHERE szName = 'Version'"))
        Return CStr(lexV)
    End Function

    ''' <summary>
    ''' Makes the profile a settings page loaded or newly saved the one the next start opens: the
    ''' global profile's Standardprofildatei, saved where frmMain_Load reads it.
    ''' </summary>
    Public Sub SaveStandardProfile()
        globalProfile.Standardprofildatei = selectedProfilePath
        Serializer.SerializeProfile(globalProfile, Serializer.ProfilePath & "\" & lic.License.LicenseType, GetType(ProfileGlobal))
    End Sub

    Private Sub ShowPage(page As Form)
        For Each f As Form In pnlPage.Controls
            If f IsNot page Then f.Hide()
        Next
        If page IsNot Nothing Then page.Show()
    End Sub

    Private Sub EinstellungenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EinstellungenToolStripMenuItem.Click
        ShowPage(Lictype.FormSettings)
    End Sub

    Private Sub ImportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImportToolStripMenuItem.Click
        ShowPage(Lictype.FormImport)
    End Sub

    Private Sub ExportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExportToolStripMenuItem.Click
        ShowPage(Lictype.FormExport)
    End Sub

    Private Sub BestellanfragenGenerierenToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BestellanfragenGenerierenToolStripMenuItem.Click
        frmTransferImport.BestTimer_Tick(sender, e)
    End Sub

    Private Sub SupervisorpasswortToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SupervisorpasswortToolStripMenuItem.Click
        Using dlg As New GetPass
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        tray.Visible = False
    End Sub
End Class
