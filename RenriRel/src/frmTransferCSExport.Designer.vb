<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferCSExport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferCSExport))
        Me.grpOrders = New System.Windows.Forms.GroupBox
        Me.cmbClientNo = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmbAuftragsNr = New System.Windows.Forms.ComboBox
        Me.cmbClient = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.dateTo = New System.Windows.Forms.DateTimePicker
        Me.dateFrom = New System.Windows.Forms.DateTimePicker
        Me.cmborderType = New System.Windows.Forms.ComboBox
        Me.clbAuftrag = New System.Windows.Forms.CheckedListBox
        Me.grpClients = New System.Windows.Forms.GroupBox
        Me.grpArtikel = New System.Windows.Forms.GroupBox
        Me.chkExpNurInternetartikel = New System.Windows.Forms.CheckBox
        Me.chkcsvExportBrutto = New System.Windows.Forms.CheckBox
        Me.lstWarengrp = New System.Windows.Forms.ListBox
        Me.grpLog = New System.Windows.Forms.GroupBox
        Me.lstLog = New System.Windows.Forms.ListView
        Me.colIcon = New System.Windows.Forms.ColumnHeader
        Me.colDesc = New System.Windows.Forms.ColumnHeader
        Me.colRow = New System.Windows.Forms.ColumnHeader
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox
        Me.chkExportSysFiles = New System.Windows.Forms.CheckBox
        Me.cmbExportType = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnExport = New System.Windows.Forms.Button
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.btnExportDirBox = New System.Windows.Forms.Button
        Me.txtExportDir = New System.Windows.Forms.TextBox
        Me.tExport = New System.Windows.Forms.Timer(Me.components)
        Me.grpOrders.SuspendLayout()
        Me.grpArtikel.SuspendLayout()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOrders
        '
        Me.grpOrders.BackColor = System.Drawing.Color.White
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
        Me.Label7.Location = New System.Drawing.Point(181, 23)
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
        Me.Label6.Size = New System.Drawing.Size(83, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Auftragsnummer"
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
        Me.Label5.Location = New System.Drawing.Point(11, 140)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Auftragsart"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 23)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(84, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Kunde/Lieferant"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 101)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "bis"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "von"
        '
        'dateTo
        '
        Me.dateTo.CustomFormat = "dd.MM.yyyy - HH:mm:ss"
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateTo.Location = New System.Drawing.Point(14, 115)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(150, 20)
        Me.dateTo.TabIndex = 2
        '
        'dateFrom
        '
        Me.dateFrom.CustomFormat = "dd.MM.yyyy - HH:mm:ss"
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateFrom.Location = New System.Drawing.Point(14, 76)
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
        'chkExpNurInternetartikel
        '
        Me.chkExpNurInternetartikel.AutoSize = True
        Me.chkExpNurInternetartikel.Location = New System.Drawing.Point(171, 204)
        Me.chkExpNurInternetartikel.Name = "chkExpNurInternetartikel"
        Me.chkExpNurInternetartikel.Size = New System.Drawing.Size(163, 17)
        Me.chkExpNurInternetartikel.TabIndex = 1
        Me.chkExpNurInternetartikel.Text = "nur Internetartikel exportieren"
        Me.chkExpNurInternetartikel.UseVisualStyleBackColor = True
        '
        'chkcsvExportBrutto
        '
        Me.chkcsvExportBrutto.AutoSize = True
        Me.chkcsvExportBrutto.Location = New System.Drawing.Point(14, 204)
        Me.chkcsvExportBrutto.Name = "chkcsvExportBrutto"
        Me.chkcsvExportBrutto.Size = New System.Drawing.Size(140, 17)
        Me.chkcsvExportBrutto.TabIndex = 0
        Me.chkcsvExportBrutto.Text = "Preise brutto exportieren"
        Me.chkcsvExportBrutto.UseVisualStyleBackColor = True
        '
        'lstWarengrp
        '
        Me.lstWarengrp.FormattingEnabled = True
        Me.lstWarengrp.Location = New System.Drawing.Point(14, 21)
        Me.lstWarengrp.Name = "lstWarengrp"
        Me.lstWarengrp.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstWarengrp.Size = New System.Drawing.Size(319, 173)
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
        '
        'frmTransferCSExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.Controls.Add(Me.grpOrders)
        Me.Controls.Add(Me.grpClients)
        Me.Controls.Add(Me.grpArtikel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferCSExport"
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
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbClient As System.Windows.Forms.ComboBox
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnExportDirBox As System.Windows.Forms.Button
    Friend WithEvents txtExportDir As System.Windows.Forms.TextBox
    Friend WithEvents chkExportSysFiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkcsvExportBrutto As System.Windows.Forms.CheckBox
    Friend WithEvents chkExpNurInternetartikel As System.Windows.Forms.CheckBox
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbAuftragsNr As System.Windows.Forms.ComboBox
    Friend WithEvents lstWarengrp As System.Windows.Forms.ListBox
    Friend WithEvents clbAuftrag As System.Windows.Forms.CheckedListBox
    Friend WithEvents cmbClientNo As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tExport As System.Windows.Forms.Timer
End Class
