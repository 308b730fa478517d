<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferExportgallatec
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferExportgallatec))
        Me.grpOrders = New System.Windows.Forms.GroupBox()
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.cmbPharmStatus = New System.Windows.Forms.ComboBox()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbAuftragsNr = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmborderType = New System.Windows.Forms.ComboBox()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRow = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.tExport = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtDatum = New System.Windows.Forms.Label()
        Me.cmbPharmStatusPack = New System.Windows.Forms.ComboBox()
        Me.btnStatusSetzen = New System.Windows.Forms.Button()
        Me.cmbSN = New System.Windows.Forms.ComboBox()
        Me.cmbCharge = New System.Windows.Forms.ComboBox()
        Me.cmbArtikel = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnStatistikExport = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.grpOrders.SuspendLayout()
        Me.grpLog.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOrders
        '
        Me.grpOrders.BackColor = System.Drawing.Color.White
        Me.grpOrders.Controls.Add(Me.Button1)
        Me.grpOrders.Controls.Add(Me.btnRefresh)
        Me.grpOrders.Controls.Add(Me.cmbPharmStatus)
        Me.grpOrders.Controls.Add(Me.btnExport)
        Me.grpOrders.Controls.Add(Me.Label6)
        Me.grpOrders.Controls.Add(Me.cmbAuftragsNr)
        Me.grpOrders.Controls.Add(Me.Label5)
        Me.grpOrders.Controls.Add(Me.cmborderType)
        Me.grpOrders.Location = New System.Drawing.Point(15, 4)
        Me.grpOrders.Name = "grpOrders"
        Me.grpOrders.Size = New System.Drawing.Size(349, 148)
        Me.grpOrders.TabIndex = 14
        Me.grpOrders.TabStop = False
        Me.grpOrders.Text = "Aufträge Auswahl"
        '
        'btnRefresh
        '
        Me.btnRefresh.Location = New System.Drawing.Point(14, 73)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(150, 23)
        Me.btnRefresh.TabIndex = 12
        Me.btnRefresh.Text = "aktualisieren"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'cmbPharmStatus
        '
        Me.cmbPharmStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPharmStatus.FormattingEnabled = True
        Me.cmbPharmStatus.Location = New System.Drawing.Point(14, 110)
        Me.cmbPharmStatus.Name = "cmbPharmStatus"
        Me.cmbPharmStatus.Size = New System.Drawing.Size(150, 21)
        Me.cmbPharmStatus.TabIndex = 11
        '
        'btnExport
        '
        Me.btnExport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExport.Location = New System.Drawing.Point(238, 73)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(96, 60)
        Me.btnExport.TabIndex = 0
        Me.btnExport.Text = "Status aller " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Positionen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "setzen"
        Me.btnExport.UseVisualStyleBackColor = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(181, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(83, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Auftragsnummer"
        '
        'cmbAuftragsNr
        '
        Me.cmbAuftragsNr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAuftragsNr.FormattingEnabled = True
        Me.cmbAuftragsNr.Location = New System.Drawing.Point(184, 37)
        Me.cmbAuftragsNr.Name = "cmbAuftragsNr"
        Me.cmbAuftragsNr.Size = New System.Drawing.Size(150, 21)
        Me.cmbAuftragsNr.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 21)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Auftragsart"
        '
        'cmborderType
        '
        Me.cmborderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmborderType.FormattingEnabled = True
        Me.cmborderType.Location = New System.Drawing.Point(14, 37)
        Me.cmborderType.Name = "cmborderType"
        Me.cmborderType.Size = New System.Drawing.Size(150, 21)
        Me.cmborderType.TabIndex = 0
        '
        'dateFrom
        '
        Me.dateFrom.CustomFormat = "dd.MM.yyyy - 00:00:00"
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateFrom.Location = New System.Drawing.Point(147, 22)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(99, 20)
        Me.dateFrom.TabIndex = 1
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
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "*.csv"
        Me.SaveFileDialog.Filter = "*.csv Dateien|*.csv"
        '
        'tExport
        '
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtDatum)
        Me.GroupBox2.Controls.Add(Me.cmbPharmStatusPack)
        Me.GroupBox2.Controls.Add(Me.btnStatusSetzen)
        Me.GroupBox2.Controls.Add(Me.cmbSN)
        Me.GroupBox2.Controls.Add(Me.cmbCharge)
        Me.GroupBox2.Controls.Add(Me.cmbArtikel)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(15, 238)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(349, 156)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Artikel Auswahl"
        '
        'txtDatum
        '
        Me.txtDatum.AutoSize = True
        Me.txtDatum.Location = New System.Drawing.Point(58, 61)
        Me.txtDatum.Name = "txtDatum"
        Me.txtDatum.Size = New System.Drawing.Size(0, 13)
        Me.txtDatum.TabIndex = 13
        Me.txtDatum.Visible = False
        '
        'cmbPharmStatusPack
        '
        Me.cmbPharmStatusPack.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPharmStatusPack.FormattingEnabled = True
        Me.cmbPharmStatusPack.Location = New System.Drawing.Point(14, 119)
        Me.cmbPharmStatusPack.Name = "cmbPharmStatusPack"
        Me.cmbPharmStatusPack.Size = New System.Drawing.Size(150, 21)
        Me.cmbPharmStatusPack.TabIndex = 12
        '
        'btnStatusSetzen
        '
        Me.btnStatusSetzen.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnStatusSetzen.Location = New System.Drawing.Point(170, 117)
        Me.btnStatusSetzen.Name = "btnStatusSetzen"
        Me.btnStatusSetzen.Size = New System.Drawing.Size(164, 25)
        Me.btnStatusSetzen.TabIndex = 6
        Me.btnStatusSetzen.Text = "Status setzen"
        Me.btnStatusSetzen.UseVisualStyleBackColor = False
        '
        'cmbSN
        '
        Me.cmbSN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSN.FormattingEnabled = True
        Me.cmbSN.Location = New System.Drawing.Point(124, 89)
        Me.cmbSN.Name = "cmbSN"
        Me.cmbSN.Size = New System.Drawing.Size(210, 21)
        Me.cmbSN.TabIndex = 5
        '
        'cmbCharge
        '
        Me.cmbCharge.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCharge.FormattingEnabled = True
        Me.cmbCharge.Location = New System.Drawing.Point(124, 58)
        Me.cmbCharge.Name = "cmbCharge"
        Me.cmbCharge.Size = New System.Drawing.Size(210, 21)
        Me.cmbCharge.TabIndex = 4
        '
        'cmbArtikel
        '
        Me.cmbArtikel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbArtikel.FormattingEnabled = True
        Me.cmbArtikel.Location = New System.Drawing.Point(124, 27)
        Me.cmbArtikel.Name = "cmbArtikel"
        Me.cmbArtikel.Size = New System.Drawing.Size(210, 21)
        Me.cmbArtikel.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 92)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(74, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Seriennummer"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 61)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Charge"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(36, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Artikel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnStatistikExport)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.dateTo)
        Me.GroupBox1.Controls.Add(Me.dateFrom)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 152)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 86)
        Me.GroupBox1.TabIndex = 19
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Export gemeldeter Artikel"
        '
        'btnStatistikExport
        '
        Me.btnStatistikExport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnStatistikExport.Location = New System.Drawing.Point(252, 20)
        Me.btnStatistikExport.Name = "btnStatistikExport"
        Me.btnStatistikExport.Size = New System.Drawing.Size(82, 52)
        Me.btnStatistikExport.TabIndex = 13
        Me.btnStatistikExport.Text = "Statistik exportieren"
        Me.btnStatistikExport.UseVisualStyleBackColor = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(121, 54)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(20, 13)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "bis"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(27, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(114, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Lieferscheindatum von"
        '
        'dateTo
        '
        Me.dateTo.CustomFormat = "dd.MM.yyyy - 00:00:00"
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateTo.Location = New System.Drawing.Point(147, 50)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(99, 20)
        Me.dateTo.TabIndex = 2
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(184, 73)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(48, 58)
        Me.Button1.TabIndex = 13
        Me.Button1.Text = "Status" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "zurück" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "setzen"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmTransferExportgallatec
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpLog)
        Me.Controls.Add(Me.grpOrders)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferExportgallatec"
        Me.Text = "frmTransfer"
        Me.grpOrders.ResumeLayout(False)
        Me.grpOrders.PerformLayout()
        Me.grpLog.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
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
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents cmborderType As System.Windows.Forms.ComboBox
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbAuftragsNr As System.Windows.Forms.ComboBox
    Friend WithEvents tExport As System.Windows.Forms.Timer
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbPharmStatus As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbPharmStatusPack As System.Windows.Forms.ComboBox
    Friend WithEvents btnStatusSetzen As System.Windows.Forms.Button
    Friend WithEvents cmbSN As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCharge As System.Windows.Forms.ComboBox
    Friend WithEvents cmbArtikel As System.Windows.Forms.ComboBox
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnStatistikExport As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtDatum As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
