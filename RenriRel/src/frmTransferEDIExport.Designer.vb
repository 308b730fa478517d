Partial Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferEDIExport))
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = New System.Windows.Forms.ColumnHeader()
        Me.colDesc = New System.Windows.Forms.ColumnHeader()
        Me.colRow = New System.Windows.Forms.ColumnHeader()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbFreifeldGLNRG = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbFreifeldGLNLS = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtGLN = New System.Windows.Forms.TextBox()
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.btnftp = New System.Windows.Forms.Button()
        Me.cmbExportartEDI = New System.Windows.Forms.ComboBox()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.grpExportSettingsEDI = New System.Windows.Forms.GroupBox()
        Me.btnEDIAktualisieren = New System.Windows.Forms.Button()
        Me.chkStorno = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cmbEDIFreifeldkennung = New System.Windows.Forms.ComboBox()
        Me.txtEDIVorauswahlBestellnummer = New System.Windows.Forms.TextBox()
        Me.chkEDIVorauswahlBestellnummer = New System.Windows.Forms.CheckBox()
        Me.chkeinEDIFile = New System.Windows.Forms.CheckBox()
        Me.chkGLNonly = New System.Windows.Forms.CheckBox()
        Me.cmbSendungsummer = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtArtikelNrnoExport = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbLSNrAus = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbFirmenlistGLN = New System.Windows.Forms.ComboBox()
        Me.chkEDIExportAll = New System.Windows.Forms.CheckBox()
        Me.cmbEAN = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbAuftrasKennung = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmbEDIAuftragsnummer = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.chkLieferKWExport = New System.Windows.Forms.CheckBox()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.grpEDI_Artikelexport = New System.Windows.Forms.GroupBox()
        Me.txtEmpfängerGLN = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.grpOttoArtikelExport = New System.Windows.Forms.GroupBox()
        Me.cmbPrice = New System.Windows.Forms.ComboBox()
        Me.cmbPriceold = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.btnImagepath = New System.Windows.Forms.Button()
        Me.txtImagePath = New System.Windows.Forms.TextBox()
        Me.txtLKZ = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.tExport = New System.Windows.Forms.Timer(Me.components)
        Me.grpLog.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.grpExportSettingsEDI.SuspendLayout()
        Me.grpEDI_Artikelexport.SuspendLayout()
        Me.grpOttoArtikelExport.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpLog
        '
        Me.grpLog.BackColor = System.Drawing.Color.Transparent
        Me.grpLog.Controls.Add(Me.lstLog)
        Me.grpLog.Location = New System.Drawing.Point(370, 4)
        Me.grpLog.Name = "grpLog"
        Me.grpLog.Size = New System.Drawing.Size(522, 390)
        Me.grpLog.TabIndex = 15
        Me.grpLog.TabStop = False
        Me.grpLog.Text = "Logdatei"
        '
        'lstLog
        '
        Me.lstLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstLog.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colIcon, Me.colDesc, Me.colRow})
        Me.lstLog.FullRowSelect = True
        Me.lstLog.HideSelection = False
        Me.lstLog.LargeImageList = Me.imgIcons
        Me.lstLog.Location = New System.Drawing.Point(10, 19)
        Me.lstLog.MultiSelect = False
        Me.lstLog.Name = "lstLog"
        Me.lstLog.RightToLeftLayout = True
        Me.lstLog.Size = New System.Drawing.Size(500, 360)
        Me.lstLog.SmallImageList = Me.imgIcons
        Me.lstLog.TabIndex = 0
        Me.lstLog.UseCompatibleStateImageBehavior = False
        Me.lstLog.View = System.Windows.Forms.View.Details
        '
        'colIcon
        '
        Me.colIcon.Text = ""
        Me.colIcon.Width = 24
        '
        'colDesc
        '
        Me.colDesc.Text = "Ausgabe"
        Me.colDesc.Width = 372
        '
        'colRow
        '
        Me.colRow.Text = "Zeit"
        Me.colRow.Width = 87
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "accept.png")
        Me.imgIcons.Images.SetKeyName(1, "error.png")
        Me.imgIcons.Images.SetKeyName(2, "exclamation.png")
        Me.imgIcons.Images.SetKeyName(3, "information.png")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbFreifeldGLNRG)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.cmbFreifeldGLNLS)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtGLN)
        Me.GroupBox1.Location = New System.Drawing.Point(263, 389)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 117)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "GLN Zuweisung"
        Me.GroupBox1.Visible = False
        '
        'cmbFreifeldGLNRG
        '
        Me.cmbFreifeldGLNRG.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFreifeldGLNRG.FormattingEnabled = True
        Me.cmbFreifeldGLNRG.Items.AddRange(New Object() {"Kundennummer", "Kundenfreifeld 1", "Kundenfreifeld 2", "Kundenfreifeld 3", "Kundenfreifeld 4", "Kundenfreifeld 5", "Kundenfreifeld 6"})
        Me.cmbFreifeldGLNRG.Location = New System.Drawing.Point(206, 21)
        Me.cmbFreifeldGLNRG.Name = "cmbFreifeldGLNRG"
        Me.cmbFreifeldGLNRG.Size = New System.Drawing.Size(121, 21)
        Me.cmbFreifeldGLNRG.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(30, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(137, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Rechnungsempfänger GLN"
        '
        'cmbFreifeldGLNLS
        '
        Me.cmbFreifeldGLNLS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFreifeldGLNLS.FormattingEnabled = True
        Me.cmbFreifeldGLNLS.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbFreifeldGLNLS.Location = New System.Drawing.Point(206, 51)
        Me.cmbFreifeldGLNLS.Name = "cmbFreifeldGLNLS"
        Me.cmbFreifeldGLNLS.Size = New System.Drawing.Size(121, 21)
        Me.cmbFreifeldGLNLS.TabIndex = 10
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(30, 84)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(73, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Lieferant GLN"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(30, 54)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(114, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Warenempfänger GLN"
        '
        'txtGLN
        '
        Me.txtGLN.Location = New System.Drawing.Point(206, 81)
        Me.txtGLN.Name = "txtGLN"
        Me.txtGLN.Size = New System.Drawing.Size(121, 20)
        Me.txtGLN.TabIndex = 8
        '
        'grpStart
        '
        Me.grpStart.Controls.Add(Me.btnftp)
        Me.grpStart.Controls.Add(Me.cmbExportartEDI)
        Me.grpStart.Controls.Add(Me.btnExport)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 56)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Export"
        '
        'btnftp
        '
        Me.btnftp.Location = New System.Drawing.Point(219, 20)
        Me.btnftp.Name = "btnftp"
        Me.btnftp.Size = New System.Drawing.Size(28, 23)
        Me.btnftp.TabIndex = 1
        Me.btnftp.Text = "ftp"
        Me.btnftp.UseVisualStyleBackColor = True
        '
        'cmbExportartEDI
        '
        Me.cmbExportartEDI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExportartEDI.FormattingEnabled = True
        Me.cmbExportartEDI.Items.AddRange(New Object() {"Auftragsexport", "Artikelexport"})
        Me.cmbExportartEDI.Location = New System.Drawing.Point(33, 22)
        Me.cmbExportartEDI.Name = "cmbExportartEDI"
        Me.cmbExportartEDI.Size = New System.Drawing.Size(178, 21)
        Me.cmbExportartEDI.TabIndex = 1
        '
        'btnExport
        '
        Me.btnExport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExport.Location = New System.Drawing.Point(251, 20)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(83, 23)
        Me.btnExport.TabIndex = 0
        Me.btnExport.Text = "Export starten"
        Me.btnExport.UseVisualStyleBackColor = False
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "*.edi"
        Me.SaveFileDialog.Filter = "*.edi Dateien|*.edi"
        '
        'grpExportSettingsEDI
        '
        Me.grpExportSettingsEDI.Controls.Add(Me.btnEDIAktualisieren)
        Me.grpExportSettingsEDI.Controls.Add(Me.chkStorno)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label13)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbEDIFreifeldkennung)
        Me.grpExportSettingsEDI.Controls.Add(Me.txtEDIVorauswahlBestellnummer)
        Me.grpExportSettingsEDI.Controls.Add(Me.chkEDIVorauswahlBestellnummer)
        Me.grpExportSettingsEDI.Controls.Add(Me.chkeinEDIFile)
        Me.grpExportSettingsEDI.Controls.Add(Me.chkGLNonly)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbSendungsummer)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label10)
        Me.grpExportSettingsEDI.Controls.Add(Me.txtArtikelNrnoExport)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label9)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbLSNrAus)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label8)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbFirmenlistGLN)
        Me.grpExportSettingsEDI.Controls.Add(Me.chkEDIExportAll)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbEAN)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label7)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbAuftrasKennung)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label3)
        Me.grpExportSettingsEDI.Controls.Add(Me.cmbEDIAuftragsnummer)
        Me.grpExportSettingsEDI.Controls.Add(Me.Label1)
        Me.grpExportSettingsEDI.Controls.Add(Me.DateTimePicker)
        Me.grpExportSettingsEDI.Location = New System.Drawing.Point(12, 66)
        Me.grpExportSettingsEDI.Name = "grpExportSettingsEDI"
        Me.grpExportSettingsEDI.Size = New System.Drawing.Size(349, 328)
        Me.grpExportSettingsEDI.TabIndex = 19
        Me.grpExportSettingsEDI.TabStop = False
        Me.grpExportSettingsEDI.Text = "Einstellungen Aufträge"
        '
        'btnEDIAktualisieren
        '
        Me.btnEDIAktualisieren.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnEDIAktualisieren.Location = New System.Drawing.Point(251, 15)
        Me.btnEDIAktualisieren.Name = "btnEDIAktualisieren"
        Me.btnEDIAktualisieren.Size = New System.Drawing.Size(83, 23)
        Me.btnEDIAktualisieren.TabIndex = 2
        Me.btnEDIAktualisieren.Text = "aktualisieren"
        Me.btnEDIAktualisieren.UseVisualStyleBackColor = False
        '
        'chkStorno
        '
        Me.chkStorno.AutoSize = True
        Me.chkStorno.Location = New System.Drawing.Point(96, 70)
        Me.chkStorno.Name = "chkStorno"
        Me.chkStorno.Size = New System.Drawing.Size(57, 17)
        Me.chkStorno.TabIndex = 13
        Me.chkStorno.Text = "Storno"
        Me.chkStorno.UseVisualStyleBackColor = True
        Me.chkStorno.Visible = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(25, 146)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(83, 13)
        Me.Label13.TabIndex = 35
        Me.Label13.Text = "Auftragsnummer"
        '
        'cmbEDIFreifeldkennung
        '
        Me.cmbEDIFreifeldkennung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEDIFreifeldkennung.DropDownWidth = 200
        Me.cmbEDIFreifeldkennung.FormattingEnabled = True
        Me.cmbEDIFreifeldkennung.Location = New System.Drawing.Point(157, 118)
        Me.cmbEDIFreifeldkennung.Name = "cmbEDIFreifeldkennung"
        Me.cmbEDIFreifeldkennung.Size = New System.Drawing.Size(177, 21)
        Me.cmbEDIFreifeldkennung.TabIndex = 34
        Me.cmbEDIFreifeldkennung.Visible = False
        '
        'txtEDIVorauswahlBestellnummer
        '
        Me.txtEDIVorauswahlBestellnummer.Enabled = False
        Me.txtEDIVorauswahlBestellnummer.Location = New System.Drawing.Point(157, 191)
        Me.txtEDIVorauswahlBestellnummer.Name = "txtEDIVorauswahlBestellnummer"
        Me.txtEDIVorauswahlBestellnummer.Size = New System.Drawing.Size(177, 20)
        Me.txtEDIVorauswahlBestellnummer.TabIndex = 33
        '
        'chkEDIVorauswahlBestellnummer
        '
        Me.chkEDIVorauswahlBestellnummer.AutoSize = True
        Me.chkEDIVorauswahlBestellnummer.Location = New System.Drawing.Point(28, 191)
        Me.chkEDIVorauswahlBestellnummer.Name = "chkEDIVorauswahlBestellnummer"
        Me.chkEDIVorauswahlBestellnummer.Size = New System.Drawing.Size(94, 17)
        Me.chkEDIVorauswahlBestellnummer.TabIndex = 32
        Me.chkEDIVorauswahlBestellnummer.Text = "Bestellnummer"
        Me.chkEDIVorauswahlBestellnummer.UseVisualStyleBackColor = True
        '
        'chkeinEDIFile
        '
        Me.chkeinEDIFile.AutoSize = True
        Me.chkeinEDIFile.Enabled = False
        Me.chkeinEDIFile.Location = New System.Drawing.Point(227, 169)
        Me.chkeinEDIFile.Name = "chkeinEDIFile"
        Me.chkeinEDIFile.Size = New System.Drawing.Size(113, 17)
        Me.chkeinEDIFile.TabIndex = 31
        Me.chkeinEDIFile.Text = "in eine Exportdatei"
        Me.chkeinEDIFile.UseVisualStyleBackColor = True
        Me.chkeinEDIFile.Visible = False
        '
        'chkGLNonly
        '
        Me.chkGLNonly.AutoSize = True
        Me.chkGLNonly.Location = New System.Drawing.Point(28, 95)
        Me.chkGLNonly.Name = "chkGLNonly"
        Me.chkGLNonly.Size = New System.Drawing.Size(125, 17)
        Me.chkGLNonly.TabIndex = 30
        Me.chkGLNonly.Text = "nur Aufträge mit GLN"
        Me.chkGLNonly.UseVisualStyleBackColor = True
        '
        'cmbSendungsummer
        '
        Me.cmbSendungsummer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSendungsummer.FormattingEnabled = True
        Me.cmbSendungsummer.Items.AddRange(New Object() {"keine", "Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbSendungsummer.Location = New System.Drawing.Point(157, 271)
        Me.cmbSendungsummer.Name = "cmbSendungsummer"
        Me.cmbSendungsummer.Size = New System.Drawing.Size(177, 21)
        Me.cmbSendungsummer.TabIndex = 28
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(25, 274)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(92, 13)
        Me.Label10.TabIndex = 27
        Me.Label10.Text = "Sendungsnummer"
        '
        'txtArtikelNrnoExport
        '
        Me.txtArtikelNrnoExport.Location = New System.Drawing.Point(157, 297)
        Me.txtArtikelNrnoExport.Name = "txtArtikelNrnoExport"
        Me.txtArtikelNrnoExport.Size = New System.Drawing.Size(177, 20)
        Me.txtArtikelNrnoExport.TabIndex = 25
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(25, 292)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(114, 26)
        Me.Label9.TabIndex = 24
        Me.Label9.Text = "nicht zu exportierende " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Artikelnummern"
        '
        'cmbLSNrAus
        '
        Me.cmbLSNrAus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLSNrAus.FormattingEnabled = True
        Me.cmbLSNrAus.Items.AddRange(New Object() {"aus LS", "Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6", "<nicht vorhanden>"})
        Me.cmbLSNrAus.Location = New System.Drawing.Point(157, 246)
        Me.cmbLSNrAus.Name = "cmbLSNrAus"
        Me.cmbLSNrAus.Size = New System.Drawing.Size(177, 21)
        Me.cmbLSNrAus.TabIndex = 23
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(25, 249)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(85, 13)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "LS-Nummerr aus"
        '
        'cmbFirmenlistGLN
        '
        Me.cmbFirmenlistGLN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFirmenlistGLN.DropDownWidth = 200
        Me.cmbFirmenlistGLN.Enabled = False
        Me.cmbFirmenlistGLN.FormattingEnabled = True
        Me.cmbFirmenlistGLN.Location = New System.Drawing.Point(157, 93)
        Me.cmbFirmenlistGLN.Name = "cmbFirmenlistGLN"
        Me.cmbFirmenlistGLN.Size = New System.Drawing.Size(177, 21)
        Me.cmbFirmenlistGLN.TabIndex = 21
        '
        'chkEDIExportAll
        '
        Me.chkEDIExportAll.AutoSize = True
        Me.chkEDIExportAll.Location = New System.Drawing.Point(28, 169)
        Me.chkEDIExportAll.Name = "chkEDIExportAll"
        Me.chkEDIExportAll.Size = New System.Drawing.Size(198, 17)
        Me.chkEDIExportAll.TabIndex = 11
        Me.chkEDIExportAll.Text = "alle unmarkierten Aufträge ab Datum"
        Me.chkEDIExportAll.UseVisualStyleBackColor = True
        '
        'cmbEAN
        '
        Me.cmbEAN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEAN.FormattingEnabled = True
        Me.cmbEAN.Items.AddRange(New Object() {"EAN Feld", "Artikelfreifeld 1", "Artikelfreifeld 2", "Artikelfreifeld 3", "Artikelfreifeld 4", "Artikelfreifeld 5", "Artikelfreifeld 6", "Artikelnummer", "<keine>"})
        Me.cmbEAN.Location = New System.Drawing.Point(157, 221)
        Me.cmbEAN.Name = "cmbEAN"
        Me.cmbEAN.Size = New System.Drawing.Size(177, 21)
        Me.cmbEAN.TabIndex = 8
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(25, 223)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(29, 13)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "EAN"
        '
        'cmbAuftrasKennung
        '
        Me.cmbAuftrasKennung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAuftrasKennung.FormattingEnabled = True
        Me.cmbAuftrasKennung.Location = New System.Drawing.Point(157, 68)
        Me.cmbAuftrasKennung.Name = "cmbAuftrasKennung"
        Me.cmbAuftrasKennung.Size = New System.Drawing.Size(177, 21)
        Me.cmbAuftrasKennung.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Auftragsart"
        '
        'cmbEDIAuftragsnummer
        '
        Me.cmbEDIAuftragsnummer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEDIAuftragsnummer.DropDownWidth = 200
        Me.cmbEDIAuftragsnummer.FormattingEnabled = True
        Me.cmbEDIAuftragsnummer.Location = New System.Drawing.Point(157, 143)
        Me.cmbEDIAuftragsnummer.Name = "cmbEDIAuftragsnummer"
        Me.cmbEDIAuftragsnummer.Size = New System.Drawing.Size(177, 21)
        Me.cmbEDIAuftragsnummer.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Aufträge ab"
        '
        'DateTimePicker
        '
        Me.DateTimePicker.Location = New System.Drawing.Point(157, 44)
        Me.DateTimePicker.Name = "DateTimePicker"
        Me.DateTimePicker.Size = New System.Drawing.Size(177, 20)
        Me.DateTimePicker.TabIndex = 1
        Me.DateTimePicker.Value = New Date(2011, 12, 14, 0, 0, 0, 0)
        '
        'chkLieferKWExport
        '
        Me.chkLieferKWExport.AutoSize = True
        Me.chkLieferKWExport.Location = New System.Drawing.Point(614, 389)
        Me.chkLieferKWExport.Name = "chkLieferKWExport"
        Me.chkLieferKWExport.Size = New System.Drawing.Size(266, 30)
        Me.chkLieferKWExport.TabIndex = 26
        Me.chkLieferKWExport.Text = "Liefertermin aus Vorbemerkungen mit exportieren" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Format in Vorbemerkung: ""Liefertermin: ca. " &
    "KW xx"""
        Me.chkLieferKWExport.UseVisualStyleBackColor = True
        Me.chkLieferKWExport.Visible = False
        '
        'grpEDI_Artikelexport
        '
        Me.grpEDI_Artikelexport.Controls.Add(Me.txtEmpfängerGLN)
        Me.grpEDI_Artikelexport.Controls.Add(Me.Label12)
        Me.grpEDI_Artikelexport.Location = New System.Drawing.Point(12, 66)
        Me.grpEDI_Artikelexport.Name = "grpEDI_Artikelexport"
        Me.grpEDI_Artikelexport.Size = New System.Drawing.Size(349, 328)
        Me.grpEDI_Artikelexport.TabIndex = 29
        Me.grpEDI_Artikelexport.TabStop = False
        Me.grpEDI_Artikelexport.Text = "Einstellungen Artikel"
        '
        'txtEmpfängerGLN
        '
        Me.txtEmpfängerGLN.Location = New System.Drawing.Point(150, 33)
        Me.txtEmpfängerGLN.Name = "txtEmpfängerGLN"
        Me.txtEmpfängerGLN.Size = New System.Drawing.Size(184, 20)
        Me.txtEmpfängerGLN.TabIndex = 25
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(30, 36)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(83, 13)
        Me.Label12.TabIndex = 24
        Me.Label12.Text = "Empfänger GLN"
        '
        'grpOttoArtikelExport
        '
        Me.grpOttoArtikelExport.Controls.Add(Me.cmbPrice)
        Me.grpOttoArtikelExport.Controls.Add(Me.cmbPriceold)
        Me.grpOttoArtikelExport.Controls.Add(Me.Label16)
        Me.grpOttoArtikelExport.Controls.Add(Me.Label15)
        Me.grpOttoArtikelExport.Controls.Add(Me.Label14)
        Me.grpOttoArtikelExport.Controls.Add(Me.btnImagepath)
        Me.grpOttoArtikelExport.Controls.Add(Me.txtImagePath)
        Me.grpOttoArtikelExport.Controls.Add(Me.txtLKZ)
        Me.grpOttoArtikelExport.Controls.Add(Me.Label11)
        Me.grpOttoArtikelExport.Location = New System.Drawing.Point(12, 66)
        Me.grpOttoArtikelExport.Name = "grpOttoArtikelExport"
        Me.grpOttoArtikelExport.Size = New System.Drawing.Size(349, 328)
        Me.grpOttoArtikelExport.TabIndex = 30
        Me.grpOttoArtikelExport.TabStop = False
        Me.grpOttoArtikelExport.Text = "Einstellungen Artikelexport Otto"
        '
        'cmbPrice
        '
        Me.cmbPrice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPrice.FormattingEnabled = True
        Me.cmbPrice.Items.AddRange(New Object() {"1", "2", "3"})
        Me.cmbPrice.Location = New System.Drawing.Point(131, 100)
        Me.cmbPrice.Name = "cmbPrice"
        Me.cmbPrice.Size = New System.Drawing.Size(47, 21)
        Me.cmbPrice.TabIndex = 9
        '
        'cmbPriceold
        '
        Me.cmbPriceold.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPriceold.FormattingEnabled = True
        Me.cmbPriceold.Items.AddRange(New Object() {"1", "2", "3"})
        Me.cmbPriceold.Location = New System.Drawing.Point(278, 100)
        Me.cmbPriceold.Name = "cmbPriceold"
        Me.cmbPriceold.Size = New System.Drawing.Size(47, 21)
        Me.cmbPriceold.TabIndex = 8
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(195, 103)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(77, 13)
        Me.Label16.TabIndex = 7
        Me.Label16.Text = "Preisgruppe alt"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(28, 103)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(97, 13)
        Me.Label15.TabIndex = 6
        Me.Label15.Text = "Preisgruppe aktuell"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(28, 68)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(54, 13)
        Me.Label14.TabIndex = 5
        Me.Label14.Text = "Bilderpfad"
        '
        'btnImagepath
        '
        Me.btnImagepath.Location = New System.Drawing.Point(297, 65)
        Me.btnImagepath.Name = "btnImagepath"
        Me.btnImagepath.Size = New System.Drawing.Size(28, 23)
        Me.btnImagepath.TabIndex = 2
        Me.btnImagepath.Text = "..."
        Me.btnImagepath.UseVisualStyleBackColor = True
        '
        'txtImagePath
        '
        Me.txtImagePath.Location = New System.Drawing.Point(100, 65)
        Me.txtImagePath.Name = "txtImagePath"
        Me.txtImagePath.Size = New System.Drawing.Size(191, 20)
        Me.txtImagePath.TabIndex = 4
        '
        'txtLKZ
        '
        Me.txtLKZ.Location = New System.Drawing.Point(202, 29)
        Me.txtLKZ.Name = "txtLKZ"
        Me.txtLKZ.Size = New System.Drawing.Size(125, 20)
        Me.txtLKZ.TabIndex = 1
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(30, 32)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(141, 13)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "LKZ ( Lieferantenkennziffer )"
        '
        'tExport
        '
        Me.tExport.Interval = 60000
        '
        'frmTransferEDIExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.Controls.Add(Me.grpExportSettingsEDI)
        Me.Controls.Add(Me.grpOttoArtikelExport)
        Me.Controls.Add(Me.grpEDI_Artikelexport)
        Me.Controls.Add(Me.chkLieferKWExport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferEDIExport"
        Me.Text = "frmTransfer"
        Me.grpLog.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpStart.ResumeLayout(False)
        Me.grpExportSettingsEDI.ResumeLayout(False)
        Me.grpExportSettingsEDI.PerformLayout()
        Me.grpEDI_Artikelexport.ResumeLayout(False)
        Me.grpEDI_Artikelexport.PerformLayout()
        Me.grpOttoArtikelExport.ResumeLayout(False)
        Me.grpOttoArtikelExport.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub


End Class
