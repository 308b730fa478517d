Partial Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransfercsvExport))
        Me.grpOrders = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbZusatzprüfung = New System.Windows.Forms.ComboBox()
        Me.cmbClientNo = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbAuftragsNr = New System.Windows.Forms.ComboBox()
        Me.cmbClient = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.cmborderType = New System.Windows.Forms.ComboBox()
        Me.clbAuftrag = New System.Windows.Forms.CheckedListBox()
        Me.grpClients = New System.Windows.Forms.GroupBox()
        Me.grpArtikel = New System.Windows.Forms.GroupBox()
        Me.lblExpLager = New System.Windows.Forms.Label()
        Me.cmbExpLager = New System.Windows.Forms.ComboBox()
        Me.chkExpNurInternetartikel = New System.Windows.Forms.CheckBox()
        Me.chkcsvExportBrutto = New System.Windows.Forms.CheckBox()
        Me.lstWarengrp = New System.Windows.Forms.ListBox()
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = New System.Windows.Forms.ColumnHeader()
        Me.colDesc = New System.Windows.Forms.ColumnHeader()
        Me.colRow = New System.Windows.Forms.ColumnHeader()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.chkExportSysFiles = New System.Windows.Forms.CheckBox()
        Me.cmbExportType = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnExportDirBox = New System.Windows.Forms.Button()
        Me.txtExportDir = New System.Windows.Forms.TextBox()
        Me.tExport = New System.Windows.Forms.Timer(Me.components)
        Me.grpLagermiete = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.CmbKundeLieferantMiete = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CmbAuftragsartMiete = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtArtikelNrMiete = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.DateTimePickerTo = New System.Windows.Forms.DateTimePicker()
        Me.DateTimePickerFrom = New System.Windows.Forms.DateTimePicker()
        Me.grpOrders.SuspendLayout()
        Me.grpArtikel.SuspendLayout()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpLagermiete.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOrders
        '
        Me.grpOrders.BackColor = System.Drawing.Color.White
        Me.grpOrders.Controls.Add(Me.Label8)
        Me.grpOrders.Controls.Add(Me.cmbZusatzprüfung)
        Me.grpOrders.Controls.Add(Me.cmbClientNo)
        Me.grpOrders.Controls.Add(Me.Label7)
        Me.grpOrders.Controls.Add(Me.Label6)
        Me.grpOrders.Controls.Add(Me.cmbAuftragsNr)
        Me.grpOrders.Controls.Add(Me.cmbClient)
        Me.grpOrders.Controls.Add(Me.Label5)
        Me.grpOrders.Controls.Add(Me.Label4)
        Me.grpOrders.Controls.Add(Me.Label3)
        Me.grpOrders.Controls.Add(Me.Label2)
        Me.grpOrders.Controls.Add(Me.dateTo)
        Me.grpOrders.Controls.Add(Me.dateFrom)
        Me.grpOrders.Controls.Add(Me.cmborderType)
        Me.grpOrders.Controls.Add(Me.clbAuftrag)
        Me.grpOrders.Location = New System.Drawing.Point(12, 162)
        Me.grpOrders.Name = "grpOrders"
        Me.grpOrders.Size = New System.Drawing.Size(349, 232)
        Me.grpOrders.TabIndex = 14
        Me.grpOrders.TabStop = False
        Me.grpOrders.Text = "Aufträge Auswahl"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 181)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(75, 13)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "Zusatzprüfung"
        '
        'cmbZusatzprüfung
        '
        Me.cmbZusatzprüfung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZusatzprüfung.FormattingEnabled = True
        Me.cmbZusatzprüfung.Location = New System.Drawing.Point(15, 195)
        Me.cmbZusatzprüfung.Name = "cmbZusatzprüfung"
        Me.cmbZusatzprüfung.Size = New System.Drawing.Size(150, 21)
        Me.cmbZusatzprüfung.TabIndex = 15
        '
        'cmbClientNo
        '
        Me.cmbClientNo.DropDownHeight = 212
        Me.cmbClientNo.FormattingEnabled = True
        Me.cmbClientNo.IntegralHeight = False
        Me.cmbClientNo.Location = New System.Drawing.Point(184, 37)
        Me.cmbClientNo.Name = "cmbClientNo"
        Me.cmbClientNo.Size = New System.Drawing.Size(150, 21)
        Me.cmbClientNo.TabIndex = 13
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(181, 21)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(124, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "KundenNr/LieferantenNr"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(181, 62)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(156, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Auftragsnummer/Bestellnummer"
        '
        'cmbAuftragsNr
        '
        Me.cmbAuftragsNr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAuftragsNr.FormattingEnabled = True
        Me.cmbAuftragsNr.Location = New System.Drawing.Point(184, 77)
        Me.cmbAuftragsNr.Name = "cmbAuftragsNr"
        Me.cmbAuftragsNr.Size = New System.Drawing.Size(150, 21)
        Me.cmbAuftragsNr.TabIndex = 9
        '
        'cmbClient
        '
        Me.cmbClient.DropDownHeight = 212
        Me.cmbClient.FormattingEnabled = True
        Me.cmbClient.IntegralHeight = False
        Me.cmbClient.Location = New System.Drawing.Point(14, 37)
        Me.cmbClient.Name = "cmbClient"
        Me.cmbClient.Size = New System.Drawing.Size(150, 21)
        Me.cmbClient.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 139)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Auftragsart"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(84, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Kunde/Lieferant"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 99)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "bis"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "von"
        '
        'dateTo
        '
        Me.dateTo.CustomFormat = "dd.MM.yyyy - HH:mm:ss"
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateTo.Location = New System.Drawing.Point(14, 114)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(150, 20)
        Me.dateTo.TabIndex = 2
        '
        'dateFrom
        '
        Me.dateFrom.CustomFormat = "dd.MM.yyyy - HH:mm:ss"
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateFrom.Location = New System.Drawing.Point(14, 75)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(150, 20)
        Me.dateFrom.TabIndex = 1
        '
        'cmborderType
        '
        Me.cmborderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmborderType.FormattingEnabled = True
        Me.cmborderType.Location = New System.Drawing.Point(14, 154)
        Me.cmborderType.Name = "cmborderType"
        Me.cmborderType.Size = New System.Drawing.Size(150, 21)
        Me.cmborderType.TabIndex = 0
        '
        'clbAuftrag
        '
        Me.clbAuftrag.CheckOnClick = True
        Me.clbAuftrag.FormattingEnabled = True
        Me.clbAuftrag.Location = New System.Drawing.Point(184, 77)
        Me.clbAuftrag.Name = "clbAuftrag"
        Me.clbAuftrag.Size = New System.Drawing.Size(149, 139)
        Me.clbAuftrag.TabIndex = 11
        Me.clbAuftrag.Visible = False
        '
        'grpClients
        '
        Me.grpClients.BackColor = System.Drawing.Color.White
        Me.grpClients.Location = New System.Drawing.Point(12, 162)
        Me.grpClients.Name = "grpClients"
        Me.grpClients.Size = New System.Drawing.Size(349, 232)
        Me.grpClients.TabIndex = 15
        Me.grpClients.TabStop = False
        Me.grpClients.Text = "Kunden Auswahl"
        '
        'grpArtikel
        '
        Me.grpArtikel.BackColor = System.Drawing.Color.White
        Me.grpArtikel.Controls.Add(Me.lblExpLager)
        Me.grpArtikel.Controls.Add(Me.cmbExpLager)
        Me.grpArtikel.Controls.Add(Me.chkExpNurInternetartikel)
        Me.grpArtikel.Controls.Add(Me.chkcsvExportBrutto)
        Me.grpArtikel.Controls.Add(Me.lstWarengrp)
        Me.grpArtikel.Location = New System.Drawing.Point(12, 162)
        Me.grpArtikel.Name = "grpArtikel"
        Me.grpArtikel.Size = New System.Drawing.Size(349, 232)
        Me.grpArtikel.TabIndex = 16
        Me.grpArtikel.TabStop = False
        Me.grpArtikel.Text = "Artikelexport Auswahl Warengruppen"
        '
        'lblExpLager
        '
        Me.lblExpLager.AutoSize = True
        Me.lblExpLager.Location = New System.Drawing.Point(11, 200)
        Me.lblExpLager.Name = "lblExpLager"
        Me.lblExpLager.Size = New System.Drawing.Size(54, 13)
        Me.lblExpLager.TabIndex = 4
        Me.lblExpLager.Text = "aus Lager"
        Me.lblExpLager.Visible = False
        '
        'cmbExpLager
        '
        Me.cmbExpLager.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExpLager.FormattingEnabled = True
        Me.cmbExpLager.Location = New System.Drawing.Point(65, 197)
        Me.cmbExpLager.Name = "cmbExpLager"
        Me.cmbExpLager.Size = New System.Drawing.Size(99, 21)
        Me.cmbExpLager.TabIndex = 3
        Me.cmbExpLager.Visible = False
        '
        'chkExpNurInternetartikel
        '
        Me.chkExpNurInternetartikel.AutoSize = True
        Me.chkExpNurInternetartikel.Location = New System.Drawing.Point(14, 170)
        Me.chkExpNurInternetartikel.Name = "chkExpNurInternetartikel"
        Me.chkExpNurInternetartikel.Size = New System.Drawing.Size(163, 17)
        Me.chkExpNurInternetartikel.TabIndex = 1
        Me.chkExpNurInternetartikel.Text = "nur Internetartikel exportieren"
        Me.chkExpNurInternetartikel.UseVisualStyleBackColor = True
        '
        'chkcsvExportBrutto
        '
        Me.chkcsvExportBrutto.AutoSize = True
        Me.chkcsvExportBrutto.Location = New System.Drawing.Point(194, 170)
        Me.chkcsvExportBrutto.Name = "chkcsvExportBrutto"
        Me.chkcsvExportBrutto.Size = New System.Drawing.Size(140, 17)
        Me.chkcsvExportBrutto.TabIndex = 0
        Me.chkcsvExportBrutto.Text = "Preise brutto exportieren"
        Me.chkcsvExportBrutto.UseVisualStyleBackColor = True
        Me.chkcsvExportBrutto.Visible = False
        '
        'lstWarengrp
        '
        Me.lstWarengrp.FormattingEnabled = True
        Me.lstWarengrp.Location = New System.Drawing.Point(14, 21)
        Me.lstWarengrp.Name = "lstWarengrp"
        Me.lstWarengrp.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstWarengrp.Size = New System.Drawing.Size(320, 134)
        Me.lstWarengrp.TabIndex = 2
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
        'grpStart
        '
        Me.grpStart.Controls.Add(Me.chkExportSysFiles)
        Me.grpStart.Controls.Add(Me.cmbExportType)
        Me.grpStart.Controls.Add(Me.Label1)
        Me.grpStart.Controls.Add(Me.btnExport)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 90)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Auswahl und Export"
        '
        'chkExportSysFiles
        '
        Me.chkExportSysFiles.AutoSize = True
        Me.chkExportSysFiles.Location = New System.Drawing.Point(14, 58)
        Me.chkExportSysFiles.Name = "chkExportSysFiles"
        Me.chkExportSysFiles.Size = New System.Drawing.Size(166, 17)
        Me.chkExportSysFiles.TabIndex = 12
        Me.chkExportSysFiles.Text = "Systemdateien mit exportieren"
        Me.chkExportSysFiles.UseVisualStyleBackColor = True
        '
        'cmbExportType
        '
        Me.cmbExportType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExportType.FormattingEnabled = True
        Me.cmbExportType.Location = New System.Drawing.Point(87, 22)
        Me.cmbExportType.Name = "cmbExportType"
        Me.cmbExportType.Size = New System.Drawing.Size(126, 21)
        Me.cmbExportType.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Exportart:"
        '
        'btnExport
        '
        Me.btnExport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExport.Location = New System.Drawing.Point(234, 20)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(100, 23)
        Me.btnExport.TabIndex = 0
        Me.btnExport.Text = "Export starten"
        Me.btnExport.UseVisualStyleBackColor = False
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "*.csv"
        Me.SaveFileDialog.Filter = "*.csv Dateien|*.csv"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnExportDirBox)
        Me.GroupBox1.Controls.Add(Me.txtExportDir)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 100)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 56)
        Me.GroupBox1.TabIndex = 17
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Exportverzeichnis"
        '
        'btnExportDirBox
        '
        Me.btnExportDirBox.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExportDirBox.Location = New System.Drawing.Point(307, 19)
        Me.btnExportDirBox.Name = "btnExportDirBox"
        Me.btnExportDirBox.Size = New System.Drawing.Size(27, 23)
        Me.btnExportDirBox.TabIndex = 15
        Me.btnExportDirBox.Text = "..."
        Me.btnExportDirBox.UseVisualStyleBackColor = False
        '
        'txtExportDir
        '
        Me.txtExportDir.Location = New System.Drawing.Point(14, 21)
        Me.txtExportDir.Name = "txtExportDir"
        Me.txtExportDir.Size = New System.Drawing.Size(287, 20)
        Me.txtExportDir.TabIndex = 14
        Me.txtExportDir.WordWrap = False
        '
        'tExport
        '
        Me.tExport.Interval = 60000
        '
        'grpLagermiete
        '
        Me.grpLagermiete.Controls.Add(Me.Label13)
        Me.grpLagermiete.Controls.Add(Me.CmbKundeLieferantMiete)
        Me.grpLagermiete.Controls.Add(Me.Label12)
        Me.grpLagermiete.Controls.Add(Me.CmbAuftragsartMiete)
        Me.grpLagermiete.Controls.Add(Me.Label11)
        Me.grpLagermiete.Controls.Add(Me.txtArtikelNrMiete)
        Me.grpLagermiete.Controls.Add(Me.Label10)
        Me.grpLagermiete.Controls.Add(Me.Label9)
        Me.grpLagermiete.Controls.Add(Me.DateTimePickerTo)
        Me.grpLagermiete.Controls.Add(Me.DateTimePickerFrom)
        Me.grpLagermiete.Location = New System.Drawing.Point(12, 162)
        Me.grpLagermiete.Name = "grpLagermiete"
        Me.grpLagermiete.Size = New System.Drawing.Size(349, 232)
        Me.grpLagermiete.TabIndex = 1
        Me.grpLagermiete.TabStop = False
        Me.grpLagermiete.Text = "Lagerplatzmiete"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(12, 30)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(84, 13)
        Me.Label13.TabIndex = 9
        Me.Label13.Text = "Kunde/Lieferant"
        '
        'CmbKundeLieferantMiete
        '
        Me.CmbKundeLieferantMiete.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbKundeLieferantMiete.FormattingEnabled = True
        Me.CmbKundeLieferantMiete.Location = New System.Drawing.Point(133, 27)
        Me.CmbKundeLieferantMiete.Name = "CmbKundeLieferantMiete"
        Me.CmbKundeLieferantMiete.Size = New System.Drawing.Size(200, 21)
        Me.CmbKundeLieferantMiete.TabIndex = 8
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(11, 190)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(58, 13)
        Me.Label12.TabIndex = 7
        Me.Label12.Text = "Auftragsart"
        '
        'CmbAuftragsartMiete
        '
        Me.CmbAuftragsartMiete.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbAuftragsartMiete.FormattingEnabled = True
        Me.CmbAuftragsartMiete.Items.AddRange(New Object() {"Angebot", "Auftragsbestätigung", "Lieferschein", "Rechnung"})
        Me.CmbAuftragsartMiete.Location = New System.Drawing.Point(133, 185)
        Me.CmbAuftragsartMiete.Name = "CmbAuftragsartMiete"
        Me.CmbAuftragsartMiete.Size = New System.Drawing.Size(200, 21)
        Me.CmbAuftragsartMiete.TabIndex = 6
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(12, 149)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(117, 13)
        Me.Label11.TabIndex = 5
        Me.Label11.Text = "Artikelnummer für Miete"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtArtikelNrMiete
        '
        Me.txtArtikelNrMiete.Location = New System.Drawing.Point(170, 146)
        Me.txtArtikelNrMiete.Name = "txtArtikelNrMiete"
        Me.txtArtikelNrMiete.Size = New System.Drawing.Size(163, 20)
        Me.txtArtikelNrMiete.TabIndex = 4
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 109)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(20, 13)
        Me.Label10.TabIndex = 3
        Me.Label10.Text = "bis"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(12, 69)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(25, 13)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "von"
        '
        'DateTimePickerTo
        '
        Me.DateTimePickerTo.Location = New System.Drawing.Point(133, 107)
        Me.DateTimePickerTo.Name = "DateTimePickerTo"
        Me.DateTimePickerTo.Size = New System.Drawing.Size(200, 20)
        Me.DateTimePickerTo.TabIndex = 1
        '
        'DateTimePickerFrom
        '
        Me.DateTimePickerFrom.Location = New System.Drawing.Point(133, 68)
        Me.DateTimePickerFrom.Name = "DateTimePickerFrom"
        Me.DateTimePickerFrom.Size = New System.Drawing.Size(200, 20)
        Me.DateTimePickerFrom.TabIndex = 0
        '
        'frmTransfercsvExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.grpOrders)
        Me.Controls.Add(Me.grpArtikel)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.Controls.Add(Me.grpClients)
        Me.Controls.Add(Me.grpLagermiete)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransfercsvExport"
        Me.Text = "frmTransfer"
        Me.grpOrders.ResumeLayout(False)
        Me.grpOrders.PerformLayout()
        Me.grpArtikel.ResumeLayout(False)
        Me.grpArtikel.PerformLayout()
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.grpStart.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpLagermiete.ResumeLayout(False)
        Me.grpLagermiete.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpOrders As System.Windows.Forms.GroupBox
    Friend WithEvents grpLog As System.Windows.Forms.GroupBox
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRow As System.Windows.Forms.ColumnHeader
    Friend WithEvents grpStart As System.Windows.Forms.GroupBox
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbExportType As System.Windows.Forms.ComboBox
    Friend WithEvents grpClients As System.Windows.Forms.GroupBox
    Friend WithEvents grpArtikel As System.Windows.Forms.GroupBox
    Friend WithEvents cmborderType As System.Windows.Forms.ComboBox
End Class
