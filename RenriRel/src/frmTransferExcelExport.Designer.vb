<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferExcelExport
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferExcelExport))
        Me.grpOrders = New System.Windows.Forms.GroupBox()
        Me.cmbOrderNumber = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkLLExportAktivOnly = New System.Windows.Forms.CheckBox()
        Me.chkClientExportAktivOnly = New System.Windows.Forms.CheckBox()
        Me.chkInternetonlyTyp1 = New System.Windows.Forms.CheckBox()
        Me.cmbClient = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.cmborderType = New System.Windows.Forms.ComboBox()
        Me.chkExOpenfile = New System.Windows.Forms.CheckBox()
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = New System.Windows.Forms.ColumnHeader()
        Me.colDesc = New System.Windows.Forms.ColumnHeader()
        Me.colRow = New System.Windows.Forms.ColumnHeader()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.cmbExportType = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnExportDirBox = New System.Windows.Forms.Button()
        Me.txtExportDir = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnExcelVorlageBox = New System.Windows.Forms.Button()
        Me.txtExcelVorlage = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.grpClients = New System.Windows.Forms.GroupBox()
        Me.grpArtikel = New System.Windows.Forms.GroupBox()
        Me.chkLLExportAktivOnly2 = New System.Windows.Forms.CheckBox()
        Me.chkClientExportAktivOnly2 = New System.Windows.Forms.CheckBox()
        Me.chkExpNurInternetartikel = New System.Windows.Forms.CheckBox()
        Me.grpOrders.SuspendLayout()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grpArtikel.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOrders
        '
        Me.grpOrders.BackColor = System.Drawing.Color.White
        Me.grpOrders.Controls.Add(Me.cmbOrderNumber)
        Me.grpOrders.Controls.Add(Me.Label6)
        Me.grpOrders.Controls.Add(Me.chkLLExportAktivOnly)
        Me.grpOrders.Controls.Add(Me.chkClientExportAktivOnly)
        Me.grpOrders.Controls.Add(Me.chkInternetonlyTyp1)
        Me.grpOrders.Controls.Add(Me.cmbClient)
        Me.grpOrders.Controls.Add(Me.Label5)
        Me.grpOrders.Controls.Add(Me.Label4)
        Me.grpOrders.Controls.Add(Me.Label3)
        Me.grpOrders.Controls.Add(Me.Label2)
        Me.grpOrders.Controls.Add(Me.dateTo)
        Me.grpOrders.Controls.Add(Me.dateFrom)
        Me.grpOrders.Controls.Add(Me.cmborderType)
        Me.grpOrders.Controls.Add(Me.chkExOpenfile)
        Me.grpOrders.Location = New System.Drawing.Point(12, 193)
        Me.grpOrders.Name = "grpOrders"
        Me.grpOrders.Size = New System.Drawing.Size(349, 201)
        Me.grpOrders.TabIndex = 14
        Me.grpOrders.TabStop = False
        Me.grpOrders.Text = "Aufträge Auswahl"
        '
        'cmbOrderNumber
        '
        Me.cmbOrderNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderNumber.FormattingEnabled = True
        Me.cmbOrderNumber.Location = New System.Drawing.Point(184, 117)
        Me.cmbOrderNumber.Name = "cmbOrderNumber"
        Me.cmbOrderNumber.Size = New System.Drawing.Size(150, 21)
        Me.cmbOrderNumber.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(181, 100)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(83, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Auftragsnummer"
        '
        'chkLLExportAktivOnly
        '
        Me.chkLLExportAktivOnly.AutoSize = True
        Me.chkLLExportAktivOnly.Location = New System.Drawing.Point(14, 181)
        Me.chkLLExportAktivOnly.Name = "chkLLExportAktivOnly"
        Me.chkLLExportAktivOnly.Size = New System.Drawing.Size(235, 17)
        Me.chkLLExportAktivOnly.TabIndex = 11
        Me.chkLLExportAktivOnly.Text = "Lohnleistungenexport: nur aktive exportieren"
        Me.chkLLExportAktivOnly.UseVisualStyleBackColor = True
        '
        'chkClientExportAktivOnly
        '
        Me.chkClientExportAktivOnly.AutoSize = True
        Me.chkClientExportAktivOnly.Location = New System.Drawing.Point(14, 162)
        Me.chkClientExportAktivOnly.Name = "chkClientExportAktivOnly"
        Me.chkClientExportAktivOnly.Size = New System.Drawing.Size(240, 17)
        Me.chkClientExportAktivOnly.TabIndex = 10
        Me.chkClientExportAktivOnly.Text = "Kundenexport: nur aktive Kunden exportieren"
        Me.chkClientExportAktivOnly.UseVisualStyleBackColor = True
        '
        'chkInternetonlyTyp1
        '
        Me.chkInternetonlyTyp1.AutoSize = True
        Me.chkInternetonlyTyp1.Location = New System.Drawing.Point(14, 143)
        Me.chkInternetonlyTyp1.Name = "chkInternetonlyTyp1"
        Me.chkInternetonlyTyp1.Size = New System.Drawing.Size(227, 17)
        Me.chkInternetonlyTyp1.TabIndex = 9
        Me.chkInternetonlyTyp1.Text = "Artikelexport: nur Internetartikel exportieren"
        Me.chkInternetonlyTyp1.UseVisualStyleBackColor = True
        '
        'cmbClient
        '
        Me.cmbClient.DropDownHeight = 212
        Me.cmbClient.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClient.FormattingEnabled = True
        Me.cmbClient.IntegralHeight = False
        Me.cmbClient.Location = New System.Drawing.Point(14, 33)
        Me.cmbClient.Name = "cmbClient"
        Me.cmbClient.Size = New System.Drawing.Size(320, 21)
        Me.cmbClient.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 100)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Auftragsart"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 17)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Kunde"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(181, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(20, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "bis"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 61)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "von"
        '
        'dateTo
        '
        Me.dateTo.CustomFormat = "dd.MM.yyyy - HH:mm:ss"
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateTo.Location = New System.Drawing.Point(184, 75)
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
        Me.cmborderType.Location = New System.Drawing.Point(14, 117)
        Me.cmborderType.Name = "cmborderType"
        Me.cmborderType.Size = New System.Drawing.Size(150, 21)
        Me.cmborderType.TabIndex = 0
        '
        'chkExOpenfile
        '
        Me.chkExOpenfile.AutoSize = True
        Me.chkExOpenfile.Location = New System.Drawing.Point(184, 143)
        Me.chkExOpenfile.Name = "chkExOpenfile"
        Me.chkExOpenfile.Size = New System.Drawing.Size(136, 17)
        Me.chkExOpenfile.TabIndex = 14
        Me.chkExOpenfile.Text = "exportierte Datei öffnen"
        Me.chkExOpenfile.UseVisualStyleBackColor = True
        Me.chkExOpenfile.Visible = False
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
        Me.grpStart.Controls.Add(Me.cmbExportType)
        Me.grpStart.Controls.Add(Me.Label1)
        Me.grpStart.Controls.Add(Me.btnExport)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 58)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Auswahl und Export"
        '
        'cmbExportType
        '
        Me.cmbExportType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExportType.FormattingEnabled = True
        Me.cmbExportType.Location = New System.Drawing.Point(64, 22)
        Me.cmbExportType.Name = "cmbExportType"
        Me.cmbExportType.Size = New System.Drawing.Size(164, 21)
        Me.cmbExportType.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 13)
        Me.Label1.TabIndex = 12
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
        Me.GroupBox1.Location = New System.Drawing.Point(12, 68)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 58)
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
        Me.txtExportDir.ReadOnly = True
        Me.txtExportDir.Size = New System.Drawing.Size(287, 20)
        Me.txtExportDir.TabIndex = 14
        Me.txtExportDir.WordWrap = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnExcelVorlageBox)
        Me.GroupBox2.Controls.Add(Me.txtExcelVorlage)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 132)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(349, 55)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Excel Vorlage"
        '
        'btnExcelVorlageBox
        '
        Me.btnExcelVorlageBox.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExcelVorlageBox.Location = New System.Drawing.Point(307, 19)
        Me.btnExcelVorlageBox.Name = "btnExcelVorlageBox"
        Me.btnExcelVorlageBox.Size = New System.Drawing.Size(27, 23)
        Me.btnExcelVorlageBox.TabIndex = 15
        Me.btnExcelVorlageBox.Text = "..."
        Me.btnExcelVorlageBox.UseVisualStyleBackColor = False
        '
        'txtExcelVorlage
        '
        Me.txtExcelVorlage.Location = New System.Drawing.Point(14, 21)
        Me.txtExcelVorlage.Name = "txtExcelVorlage"
        Me.txtExcelVorlage.ReadOnly = True
        Me.txtExcelVorlage.Size = New System.Drawing.Size(287, 20)
        Me.txtExcelVorlage.TabIndex = 14
        Me.txtExcelVorlage.WordWrap = False
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        Me.OpenFileDialog.Filter = "Excel Dateien|*.xls*"
        '
        'grpClients
        '
        Me.grpClients.BackColor = System.Drawing.Color.White
        Me.grpClients.Location = New System.Drawing.Point(12, 193)
        Me.grpClients.Name = "grpClients"
        Me.grpClients.Size = New System.Drawing.Size(349, 201)
        Me.grpClients.TabIndex = 19
        Me.grpClients.TabStop = False
        Me.grpClients.Text = "Kunden Auswahl"
        '
        'grpArtikel
        '
        Me.grpArtikel.BackColor = System.Drawing.Color.White
        Me.grpArtikel.Controls.Add(Me.chkLLExportAktivOnly2)
        Me.grpArtikel.Controls.Add(Me.chkClientExportAktivOnly2)
        Me.grpArtikel.Controls.Add(Me.chkExpNurInternetartikel)
        Me.grpArtikel.Location = New System.Drawing.Point(12, 193)
        Me.grpArtikel.Name = "grpArtikel"
        Me.grpArtikel.Size = New System.Drawing.Size(349, 201)
        Me.grpArtikel.TabIndex = 17
        Me.grpArtikel.TabStop = False
        Me.grpArtikel.Text = "Stammdatenexport Optionen"
        '
        'chkLLExportAktivOnly2
        '
        Me.chkLLExportAktivOnly2.AutoSize = True
        Me.chkLLExportAktivOnly2.Location = New System.Drawing.Point(14, 71)
        Me.chkLLExportAktivOnly2.Name = "chkLLExportAktivOnly2"
        Me.chkLLExportAktivOnly2.Size = New System.Drawing.Size(235, 17)
        Me.chkLLExportAktivOnly2.TabIndex = 12
        Me.chkLLExportAktivOnly2.Text = "Lohnleistungenexport: nur aktive exportieren"
        Me.chkLLExportAktivOnly2.UseVisualStyleBackColor = True
        '
        'chkClientExportAktivOnly2
        '
        Me.chkClientExportAktivOnly2.AutoSize = True
        Me.chkClientExportAktivOnly2.Location = New System.Drawing.Point(14, 48)
        Me.chkClientExportAktivOnly2.Name = "chkClientExportAktivOnly2"
        Me.chkClientExportAktivOnly2.Size = New System.Drawing.Size(240, 17)
        Me.chkClientExportAktivOnly2.TabIndex = 11
        Me.chkClientExportAktivOnly2.Text = "Kundenexport: nur aktive Kunden exportieren"
        Me.chkClientExportAktivOnly2.UseVisualStyleBackColor = True
        '
        'chkExpNurInternetartikel
        '
        Me.chkExpNurInternetartikel.AutoSize = True
        Me.chkExpNurInternetartikel.Location = New System.Drawing.Point(14, 25)
        Me.chkExpNurInternetartikel.Name = "chkExpNurInternetartikel"
        Me.chkExpNurInternetartikel.Size = New System.Drawing.Size(227, 17)
        Me.chkExpNurInternetartikel.TabIndex = 1
        Me.chkExpNurInternetartikel.Text = "Artikelexport: nur Internetartikel exportieren"
        Me.chkExpNurInternetartikel.UseVisualStyleBackColor = True
        '
        'frmTransferExcelExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.Controls.Add(Me.grpOrders)
        Me.Controls.Add(Me.grpArtikel)
        Me.Controls.Add(Me.grpClients)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferExcelExport"
        Me.Text = "frmTransfer"
        Me.grpOrders.ResumeLayout(False)
        Me.grpOrders.PerformLayout()
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.grpStart.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.grpArtikel.ResumeLayout(False)
        Me.grpArtikel.PerformLayout()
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
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnExcelVorlageBox As System.Windows.Forms.Button
    Friend WithEvents txtExcelVorlage As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmbExportType As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents grpClients As System.Windows.Forms.GroupBox
    Friend WithEvents grpArtikel As System.Windows.Forms.GroupBox
    Friend WithEvents chkExpNurInternetartikel As System.Windows.Forms.CheckBox
    Friend WithEvents chkInternetonlyTyp1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkClientExportAktivOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkClientExportAktivOnly2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkLLExportAktivOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkLLExportAktivOnly2 As System.Windows.Forms.CheckBox
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents cmbOrderNumber As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkExOpenfile As System.Windows.Forms.CheckBox
End Class
