<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferMeiappsExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferMeiappsExport))
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRow = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.cmbExportType = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnExportDirBox = New System.Windows.Forms.Button()
        Me.txtExportDir = New System.Windows.Forms.TextBox()
        Me.grpOrders = New System.Windows.Forms.GroupBox()
        Me.cmbClient = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.cmborderType = New System.Windows.Forms.ComboBox()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpOrders.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpLog
        '
        Me.grpLog.BackColor = System.Drawing.Color.Transparent
        Me.grpLog.Controls.Add(Me.lstLog)
        Me.grpLog.Location = New System.Drawing.Point(373, 3)
        Me.grpLog.Name = "grpLog"
        Me.grpLog.Size = New System.Drawing.Size(522, 390)
        Me.grpLog.TabIndex = 16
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
        'grpStart
        '
        Me.grpStart.Controls.Add(Me.cmbExportType)
        Me.grpStart.Controls.Add(Me.Label1)
        Me.grpStart.Controls.Add(Me.btnExport)
        Me.grpStart.Location = New System.Drawing.Point(12, 3)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 56)
        Me.grpStart.TabIndex = 17
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Export"
        '
        'cmbExportType
        '
        Me.cmbExportType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExportType.FormattingEnabled = True
        Me.cmbExportType.Location = New System.Drawing.Point(84, 22)
        Me.cmbExportType.Name = "cmbExportType"
        Me.cmbExportType.Size = New System.Drawing.Size(126, 21)
        Me.cmbExportType.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(17, 25)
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
        Me.btnExport.Text = "Export Starten"
        Me.btnExport.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnExportDirBox)
        Me.GroupBox1.Controls.Add(Me.txtExportDir)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 65)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 56)
        Me.GroupBox1.TabIndex = 18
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
        'grpOrders
        '
        Me.grpOrders.BackColor = System.Drawing.Color.White
        Me.grpOrders.Controls.Add(Me.cmbClient)
        Me.grpOrders.Controls.Add(Me.Label5)
        Me.grpOrders.Controls.Add(Me.Label4)
        Me.grpOrders.Controls.Add(Me.Label3)
        Me.grpOrders.Controls.Add(Me.Label2)
        Me.grpOrders.Controls.Add(Me.dateTo)
        Me.grpOrders.Controls.Add(Me.dateFrom)
        Me.grpOrders.Controls.Add(Me.cmborderType)
        Me.grpOrders.Location = New System.Drawing.Point(12, 127)
        Me.grpOrders.Name = "grpOrders"
        Me.grpOrders.Size = New System.Drawing.Size(349, 266)
        Me.grpOrders.TabIndex = 19
        Me.grpOrders.TabStop = False
        Me.grpOrders.Text = "Aufträge Auswahl"
        '
        'cmbClient
        '
        Me.cmbClient.DropDownHeight = 212
        Me.cmbClient.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClient.FormattingEnabled = True
        Me.cmbClient.IntegralHeight = False
        Me.cmbClient.Location = New System.Drawing.Point(14, 37)
        Me.cmbClient.Name = "cmbClient"
        Me.cmbClient.Size = New System.Drawing.Size(320, 21)
        Me.cmbClient.TabIndex = 8
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(11, 101)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(58, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Auftragsart"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Kunde"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(199, 61)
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
        Me.dateTo.CustomFormat = "dd.MMMM.yyyy"
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateTo.Location = New System.Drawing.Point(202, 77)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(132, 20)
        Me.dateTo.TabIndex = 2
        '
        'dateFrom
        '
        Me.dateFrom.CustomFormat = "dd.MMMM.yyyy"
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dateFrom.Location = New System.Drawing.Point(14, 77)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(132, 20)
        Me.dateFrom.TabIndex = 1
        '
        'cmborderType
        '
        Me.cmborderType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmborderType.FormattingEnabled = True
        Me.cmborderType.Location = New System.Drawing.Point(14, 117)
        Me.cmborderType.Name = "cmborderType"
        Me.cmborderType.Size = New System.Drawing.Size(132, 21)
        Me.cmborderType.TabIndex = 0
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
        'frmTransferMeiappsExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.grpOrders)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferMeiappsExport"
        Me.Text = "frmTransferMeiappsExport"
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.grpStart.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.grpOrders.ResumeLayout(False)
        Me.grpOrders.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpLog As System.Windows.Forms.GroupBox
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRow As System.Windows.Forms.ColumnHeader
    Friend WithEvents grpStart As System.Windows.Forms.GroupBox
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnExportDirBox As System.Windows.Forms.Button
    Friend WithEvents txtExportDir As System.Windows.Forms.TextBox
    Friend WithEvents grpOrders As System.Windows.Forms.GroupBox
    Friend WithEvents cmbClient As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmborderType As System.Windows.Forms.ComboBox
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents cmbExportType As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
End Class
