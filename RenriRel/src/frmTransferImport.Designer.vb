Partial Class frmTransferImport
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferImport))
        Me.grpFiles = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbAutoImportDatKennungWE = New System.Windows.Forms.ComboBox()
        Me.cmbAutoImportDatKennungWA = New System.Windows.Forms.ComboBox()
        Me.chkImportautomatik = New System.Windows.Forms.CheckBox()
        Me.cmdUncheckAll = New System.Windows.Forms.Button()
        Me.cmdCheckAll = New System.Windows.Forms.Button()
        Me.lstFiles = New System.Windows.Forms.CheckedListBox()
        Me.fswFiles = New System.IO.FileSystemWatcher()
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRow = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.cmbImportType = New System.Windows.Forms.ComboBox()
        Me.Label = New System.Windows.Forms.Label()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.ImportTimer = New System.Windows.Forms.Timer(Me.components)
        Me.grpInput = New System.Windows.Forms.GroupBox()
        Me.btnExtraPosmP = New System.Windows.Forms.Button()
        Me.btnExtraPosTxt = New System.Windows.Forms.Button()
        Me.txtautomatischerImportEndtag = New System.Windows.Forms.TextBox()
        Me.chkautomatischerImportEndtag = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbAutoImportKennungWE = New System.Windows.Forms.ComboBox()
        Me.cmbAutoImportKennungWA = New System.Windows.Forms.ComboBox()
        Me.chkautomatischerImportScanner = New System.Windows.Forms.CheckBox()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.timerScannerimport10s = New System.Windows.Forms.Timer(Me.components)
        Me.BestTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tRefreshftp = New System.Windows.Forms.Timer(Me.components)
        Me.timerImport1XamTag = New System.Windows.Forms.Timer(Me.components)
        Me.grpFiles.SuspendLayout()
        CType(Me.fswFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.grpInput.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpFiles
        '
        Me.grpFiles.BackColor = System.Drawing.Color.White
        Me.grpFiles.Controls.Add(Me.Label3)
        Me.grpFiles.Controls.Add(Me.Label4)
        Me.grpFiles.Controls.Add(Me.cmbAutoImportDatKennungWE)
        Me.grpFiles.Controls.Add(Me.cmbAutoImportDatKennungWA)
        Me.grpFiles.Controls.Add(Me.chkImportautomatik)
        Me.grpFiles.Controls.Add(Me.cmdUncheckAll)
        Me.grpFiles.Controls.Add(Me.cmdCheckAll)
        Me.grpFiles.Controls.Add(Me.lstFiles)
        Me.grpFiles.Location = New System.Drawing.Point(12, 60)
        Me.grpFiles.Name = "grpFiles"
        Me.grpFiles.Size = New System.Drawing.Size(349, 334)
        Me.grpFiles.TabIndex = 14
        Me.grpFiles.TabStop = False
        Me.grpFiles.Text = "Dateien"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(178, 276)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(25, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "WE"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 276)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(25, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "WA"
        '
        'cmbAutoImportDatKennungWE
        '
        Me.cmbAutoImportDatKennungWE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutoImportDatKennungWE.Enabled = False
        Me.cmbAutoImportDatKennungWE.FormattingEnabled = True
        Me.cmbAutoImportDatKennungWE.Location = New System.Drawing.Point(213, 273)
        Me.cmbAutoImportDatKennungWE.Name = "cmbAutoImportDatKennungWE"
        Me.cmbAutoImportDatKennungWE.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoImportDatKennungWE.TabIndex = 10
        '
        'cmbAutoImportDatKennungWA
        '
        Me.cmbAutoImportDatKennungWA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutoImportDatKennungWA.Enabled = False
        Me.cmbAutoImportDatKennungWA.FormattingEnabled = True
        Me.cmbAutoImportDatKennungWA.Location = New System.Drawing.Point(44, 273)
        Me.cmbAutoImportDatKennungWA.Name = "cmbAutoImportDatKennungWA"
        Me.cmbAutoImportDatKennungWA.Size = New System.Drawing.Size(121, 21)
        Me.cmbAutoImportDatKennungWA.TabIndex = 9
        '
        'chkImportautomatik
        '
        Me.chkImportautomatik.AutoSize = True
        Me.chkImportautomatik.Location = New System.Drawing.Point(240, 305)
        Me.chkImportautomatik.Name = "chkImportautomatik"
        Me.chkImportautomatik.Size = New System.Drawing.Size(101, 17)
        Me.chkImportautomatik.TabIndex = 3
        Me.chkImportautomatik.Text = "Importautomatik"
        Me.chkImportautomatik.UseVisualStyleBackColor = True
        '
        'cmdUncheckAll
        '
        Me.cmdUncheckAll.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUncheckAll.Location = New System.Drawing.Point(126, 302)
        Me.cmdUncheckAll.Name = "cmdUncheckAll"
        Me.cmdUncheckAll.Size = New System.Drawing.Size(108, 21)
        Me.cmdUncheckAll.TabIndex = 2
        Me.cmdUncheckAll.Text = "Keine"
        Me.cmdUncheckAll.UseVisualStyleBackColor = False
        '
        'cmdCheckAll
        '
        Me.cmdCheckAll.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdCheckAll.Location = New System.Drawing.Point(14, 302)
        Me.cmdCheckAll.Name = "cmdCheckAll"
        Me.cmdCheckAll.Size = New System.Drawing.Size(106, 21)
        Me.cmdCheckAll.TabIndex = 1
        Me.cmdCheckAll.Text = "Alle"
        Me.cmdCheckAll.UseVisualStyleBackColor = False
        '
        'lstFiles
        '
        Me.lstFiles.CheckOnClick = True
        Me.lstFiles.FormattingEnabled = True
        Me.lstFiles.Location = New System.Drawing.Point(14, 19)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(320, 244)
        Me.lstFiles.TabIndex = 0
        '
        'fswFiles
        '
        Me.fswFiles.EnableRaisingEvents = True
        Me.fswFiles.SynchronizingObject = Me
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
        Me.colDesc.Width = 390
        '
        'colRow
        '
        Me.colRow.Text = "Zeile/Zeit"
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
        Me.grpStart.Controls.Add(Me.cmbImportType)
        Me.grpStart.Controls.Add(Me.Label)
        Me.grpStart.Controls.Add(Me.btnImport)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 50)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Auswahl und Import"
        '
        'cmbImportType
        '
        Me.cmbImportType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbImportType.FormattingEnabled = True
        Me.cmbImportType.Location = New System.Drawing.Point(93, 19)
        Me.cmbImportType.Name = "cmbImportType"
        Me.cmbImportType.Size = New System.Drawing.Size(130, 21)
        Me.cmbImportType.TabIndex = 11
        '
        'Label
        '
        Me.Label.AutoSize = True
        Me.Label.Location = New System.Drawing.Point(22, 22)
        Me.Label.Name = "Label"
        Me.Label.Size = New System.Drawing.Size(61, 13)
        Me.Label.TabIndex = 2
        Me.Label.Text = "Auftragsart:"
        '
        'btnImport
        '
        Me.btnImport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnImport.Location = New System.Drawing.Point(234, 17)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(100, 23)
        Me.btnImport.TabIndex = 0
        Me.btnImport.Text = "Import starten"
        Me.btnImport.UseVisualStyleBackColor = False
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'ImportTimer
        '
        Me.ImportTimer.Enabled = True
        Me.ImportTimer.Interval = 15000
        '
        'grpInput
        '
        Me.grpInput.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.grpInput.BackColor = System.Drawing.Color.White
        Me.grpInput.Controls.Add(Me.btnExtraPosmP)
        Me.grpInput.Controls.Add(Me.btnExtraPosTxt)
        Me.grpInput.Controls.Add(Me.txtautomatischerImportEndtag)
        Me.grpInput.Controls.Add(Me.chkautomatischerImportEndtag)
        Me.grpInput.Controls.Add(Me.Label2)
        Me.grpInput.Controls.Add(Me.Label1)
        Me.grpInput.Controls.Add(Me.cmbAutoImportKennungWE)
        Me.grpInput.Controls.Add(Me.cmbAutoImportKennungWA)
        Me.grpInput.Controls.Add(Me.chkautomatischerImportScanner)
        Me.grpInput.Controls.Add(Me.txtInput)
        Me.grpInput.Location = New System.Drawing.Point(12, 60)
        Me.grpInput.Name = "grpInput"
        Me.grpInput.Size = New System.Drawing.Size(349, 334)
        Me.grpInput.TabIndex = 4
        Me.grpInput.TabStop = False
        Me.grpInput.Text = "Direktimport / manuelle Eingabe"
        Me.grpInput.UseCompatibleTextRendering = True
        Me.grpInput.Visible = False
        '
        'btnExtraPosmP
        '
        Me.btnExtraPosmP.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExtraPosmP.Location = New System.Drawing.Point(68, 42)
        Me.btnExtraPosmP.Name = "btnExtraPosmP"
        Me.btnExtraPosmP.Size = New System.Drawing.Size(48, 23)
        Me.btnExtraPosmP.TabIndex = 14
        Me.btnExtraPosmP.Text = "MP"
        Me.btnExtraPosmP.UseVisualStyleBackColor = False
        Me.btnExtraPosmP.Visible = False
        '
        'btnExtraPosTxt
        '
        Me.btnExtraPosTxt.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExtraPosTxt.Location = New System.Drawing.Point(14, 42)
        Me.btnExtraPosTxt.Name = "btnExtraPosTxt"
        Me.btnExtraPosTxt.Size = New System.Drawing.Size(48, 23)
        Me.btnExtraPosTxt.TabIndex = 13
        Me.btnExtraPosTxt.Text = "TP"
        Me.btnExtraPosTxt.UseVisualStyleBackColor = False
        Me.btnExtraPosTxt.Visible = False
        '
        'txtautomatischerImportEndtag
        '
        Me.txtautomatischerImportEndtag.Enabled = False
        Me.txtautomatischerImportEndtag.Location = New System.Drawing.Point(304, 19)
        Me.txtautomatischerImportEndtag.MaxLength = 1
        Me.txtautomatischerImportEndtag.Name = "txtautomatischerImportEndtag"
        Me.txtautomatischerImportEndtag.Size = New System.Drawing.Size(30, 20)
        Me.txtautomatischerImportEndtag.TabIndex = 10
        '
        'chkautomatischerImportEndtag
        '
        Me.chkautomatischerImportEndtag.AutoSize = True
        Me.chkautomatischerImportEndtag.Location = New System.Drawing.Point(240, 21)
        Me.chkautomatischerImportEndtag.Name = "chkautomatischerImportEndtag"
        Me.chkautomatischerImportEndtag.Size = New System.Drawing.Size(60, 17)
        Me.chkautomatischerImportEndtag.TabIndex = 9
        Me.chkautomatischerImportEndtag.Text = "Endtag"
        Me.chkautomatischerImportEndtag.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(231, 47)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "WE"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(120, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "WA"
        '
        'cmbAutoImportKennungWE
        '
        Me.cmbAutoImportKennungWE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutoImportKennungWE.DropDownWidth = 120
        Me.cmbAutoImportKennungWE.Enabled = False
        Me.cmbAutoImportKennungWE.FormattingEnabled = True
        Me.cmbAutoImportKennungWE.Location = New System.Drawing.Point(258, 44)
        Me.cmbAutoImportKennungWE.Name = "cmbAutoImportKennungWE"
        Me.cmbAutoImportKennungWE.Size = New System.Drawing.Size(76, 21)
        Me.cmbAutoImportKennungWE.TabIndex = 6
        '
        'cmbAutoImportKennungWA
        '
        Me.cmbAutoImportKennungWA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAutoImportKennungWA.DropDownWidth = 120
        Me.cmbAutoImportKennungWA.Enabled = False
        Me.cmbAutoImportKennungWA.FormattingEnabled = True
        Me.cmbAutoImportKennungWA.Location = New System.Drawing.Point(147, 44)
        Me.cmbAutoImportKennungWA.Name = "cmbAutoImportKennungWA"
        Me.cmbAutoImportKennungWA.Size = New System.Drawing.Size(76, 21)
        Me.cmbAutoImportKennungWA.TabIndex = 5
        '
        'chkautomatischerImportScanner
        '
        Me.chkautomatischerImportScanner.AutoSize = True
        Me.chkautomatischerImportScanner.Location = New System.Drawing.Point(14, 21)
        Me.chkautomatischerImportScanner.Name = "chkautomatischerImportScanner"
        Me.chkautomatischerImportScanner.Size = New System.Drawing.Size(186, 17)
        Me.chkautomatischerImportScanner.TabIndex = 4
        Me.chkautomatischerImportScanner.Text = "autom.Import nach 10 s Inaktivität"
        Me.chkautomatischerImportScanner.UseVisualStyleBackColor = True
        '
        'txtInput
        '
        Me.txtInput.Location = New System.Drawing.Point(14, 75)
        Me.txtInput.Multiline = True
        Me.txtInput.Name = "txtInput"
        Me.txtInput.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtInput.Size = New System.Drawing.Size(320, 247)
        Me.txtInput.TabIndex = 0
        Me.txtInput.WordWrap = False
        '
        'timerScannerimport10s
        '
        Me.timerScannerimport10s.Interval = 10000
        '
        'BestTimer
        '
        Me.BestTimer.Interval = 60000
        '
        'tRefreshftp
        '
        Me.tRefreshftp.Interval = 90000
        '
        'timerImport1XamTag
        '
        Me.timerImport1XamTag.Interval = 100000
        '
        'frmTransferImport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.grpFiles)
        Me.Controls.Add(Me.grpInput)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferImport"
        Me.Text = "frmTransfer"
        Me.grpFiles.ResumeLayout(False)
        Me.grpFiles.PerformLayout()
        CType(Me.fswFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.grpStart.PerformLayout()
        Me.grpInput.ResumeLayout(False)
        Me.grpInput.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpFiles As System.Windows.Forms.GroupBox
    Friend WithEvents lstFiles As System.Windows.Forms.CheckedListBox
    Friend WithEvents fswFiles As System.IO.FileSystemWatcher
    Friend WithEvents grpLog As System.Windows.Forms.GroupBox
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRow As System.Windows.Forms.ColumnHeader
    Friend WithEvents grpStart As System.Windows.Forms.GroupBox
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents Label As System.Windows.Forms.Label
    Friend WithEvents cmbImportType As System.Windows.Forms.ComboBox
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkImportautomatik As System.Windows.Forms.CheckBox
    Friend WithEvents ImportTimer As System.Windows.Forms.Timer
    Friend WithEvents cmdUncheckAll As System.Windows.Forms.Button
    Friend WithEvents cmdCheckAll As System.Windows.Forms.Button
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents grpInput As System.Windows.Forms.GroupBox
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents chkautomatischerImportScanner As System.Windows.Forms.CheckBox
    Friend WithEvents timerScannerimport10s As System.Windows.Forms.Timer
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbAutoImportKennungWE As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAutoImportKennungWA As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbAutoImportDatKennungWE As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAutoImportDatKennungWA As System.Windows.Forms.ComboBox
    Friend WithEvents txtautomatischerImportEndtag As System.Windows.Forms.TextBox
    Friend WithEvents chkautomatischerImportEndtag As System.Windows.Forms.CheckBox
    Friend WithEvents btnExtraPosTxt As System.Windows.Forms.Button
    Friend WithEvents btnExtraPosmP As System.Windows.Forms.Button
    Friend WithEvents BestTimer As System.Windows.Forms.Timer
    Friend WithEvents tRefreshftp As System.Windows.Forms.Timer
    Friend WithEvents timerImport1XamTag As System.Windows.Forms.Timer
End Class
