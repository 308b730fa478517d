<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferSQLiteExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferSQLiteExport))
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRow = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.txtBearbeiter = New System.Windows.Forms.Label()
        Me.cmbBearbeiter = New System.Windows.Forms.ComboBox()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbWarengruppe = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.chkInklBeschreibung = New System.Windows.Forms.CheckBox()
        Me.chkInternetOnly = New System.Windows.Forms.CheckBox()
        Me.cmbItemPriceGroup = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkExportItems = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkGS = New System.Windows.Forms.CheckBox()
        Me.chkAB = New System.Windows.Forms.CheckBox()
        Me.chkInklPosBeschreibung = New System.Windows.Forms.CheckBox()
        Me.chkAG = New System.Windows.Forms.CheckBox()
        Me.chkRG = New System.Windows.Forms.CheckBox()
        Me.DateTimePicker = New System.Windows.Forms.DateTimePicker()
        Me.chkOrderExport = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkClientExport = New System.Windows.Forms.CheckBox()
        Me.cmbVertreter = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbKundengruppe = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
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
        'grpStart
        '
        Me.grpStart.Controls.Add(Me.txtBearbeiter)
        Me.grpStart.Controls.Add(Me.cmbBearbeiter)
        Me.grpStart.Controls.Add(Me.btnImport)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 50)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Export"
        '
        'txtBearbeiter
        '
        Me.txtBearbeiter.AutoSize = True
        Me.txtBearbeiter.Location = New System.Drawing.Point(11, 20)
        Me.txtBearbeiter.Name = "txtBearbeiter"
        Me.txtBearbeiter.Size = New System.Drawing.Size(55, 13)
        Me.txtBearbeiter.TabIndex = 7
        Me.txtBearbeiter.Text = "Bearbeiter"
        '
        'cmbBearbeiter
        '
        Me.cmbBearbeiter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBearbeiter.FormattingEnabled = True
        Me.cmbBearbeiter.Location = New System.Drawing.Point(74, 17)
        Me.cmbBearbeiter.Name = "cmbBearbeiter"
        Me.cmbBearbeiter.Size = New System.Drawing.Size(142, 21)
        Me.cmbBearbeiter.TabIndex = 1
        '
        'btnImport
        '
        Me.btnImport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnImport.Location = New System.Drawing.Point(234, 15)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(100, 23)
        Me.btnImport.TabIndex = 0
        Me.btnImport.Text = "Export Starten"
        Me.btnImport.UseVisualStyleBackColor = False
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "*.sqlite"
        Me.SaveFileDialog.Filter = "*.sqlite Dateien|*.sqlite"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbWarengruppe)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.chkInklBeschreibung)
        Me.GroupBox2.Controls.Add(Me.chkInternetOnly)
        Me.GroupBox2.Controls.Add(Me.cmbItemPriceGroup)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.chkExportItems)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 60)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(349, 91)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Einstellungen Artikel"
        '
        'cmbWarengruppe
        '
        Me.cmbWarengruppe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWarengruppe.Enabled = False
        Me.cmbWarengruppe.FormattingEnabled = True
        Me.cmbWarengruppe.Location = New System.Drawing.Point(145, 63)
        Me.cmbWarengruppe.Name = "cmbWarengruppe"
        Me.cmbWarengruppe.Size = New System.Drawing.Size(189, 21)
        Me.cmbWarengruppe.TabIndex = 6
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(142, 43)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(164, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Artikel aus welcher Warengruppe"
        '
        'chkInklBeschreibung
        '
        Me.chkInklBeschreibung.AutoSize = True
        Me.chkInklBeschreibung.Enabled = False
        Me.chkInklBeschreibung.Location = New System.Drawing.Point(14, 65)
        Me.chkInklBeschreibung.Name = "chkInklBeschreibung"
        Me.chkInklBeschreibung.Size = New System.Drawing.Size(125, 17)
        Me.chkInklBeschreibung.TabIndex = 4
        Me.chkInklBeschreibung.Text = "inkl. Beschreibungen"
        Me.chkInklBeschreibung.UseVisualStyleBackColor = True
        '
        'chkInternetOnly
        '
        Me.chkInternetOnly.AutoSize = True
        Me.chkInternetOnly.Enabled = False
        Me.chkInternetOnly.Location = New System.Drawing.Point(14, 42)
        Me.chkInternetOnly.Name = "chkInternetOnly"
        Me.chkInternetOnly.Size = New System.Drawing.Size(108, 17)
        Me.chkInternetOnly.TabIndex = 3
        Me.chkInternetOnly.Text = "nur Internetartikel"
        Me.chkInternetOnly.UseVisualStyleBackColor = True
        '
        'cmbItemPriceGroup
        '
        Me.cmbItemPriceGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemPriceGroup.Enabled = False
        Me.cmbItemPriceGroup.FormattingEnabled = True
        Me.cmbItemPriceGroup.Items.AddRange(New Object() {"1", "2", "3"})
        Me.cmbItemPriceGroup.Location = New System.Drawing.Point(289, 17)
        Me.cmbItemPriceGroup.Name = "cmbItemPriceGroup"
        Me.cmbItemPriceGroup.Size = New System.Drawing.Size(45, 21)
        Me.cmbItemPriceGroup.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(142, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(144, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "zu exportierende Preisgruppe"
        '
        'chkExportItems
        '
        Me.chkExportItems.AutoSize = True
        Me.chkExportItems.Location = New System.Drawing.Point(14, 19)
        Me.chkExportItems.Name = "chkExportItems"
        Me.chkExportItems.Size = New System.Drawing.Size(110, 17)
        Me.chkExportItems.TabIndex = 0
        Me.chkExportItems.Text = "Artikel exportieren"
        Me.chkExportItems.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.chkGS)
        Me.GroupBox3.Controls.Add(Me.chkAB)
        Me.GroupBox3.Controls.Add(Me.chkInklPosBeschreibung)
        Me.GroupBox3.Controls.Add(Me.chkAG)
        Me.GroupBox3.Controls.Add(Me.chkRG)
        Me.GroupBox3.Controls.Add(Me.DateTimePicker)
        Me.GroupBox3.Controls.Add(Me.chkOrderExport)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 154)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(349, 120)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Einstellungen Aufträge"
        '
        'chkGS
        '
        Me.chkGS.AutoSize = True
        Me.chkGS.Location = New System.Drawing.Point(205, 68)
        Me.chkGS.Name = "chkGS"
        Me.chkGS.Size = New System.Drawing.Size(138, 17)
        Me.chkGS.TabIndex = 7
        Me.chkGS.Text = "Gutschriften exportieren"
        Me.chkGS.UseVisualStyleBackColor = True
        '
        'chkAB
        '
        Me.chkAB.AutoSize = True
        Me.chkAB.Location = New System.Drawing.Point(206, 45)
        Me.chkAB.Name = "chkAB"
        Me.chkAB.Size = New System.Drawing.Size(128, 17)
        Me.chkAB.TabIndex = 6
        Me.chkAB.Text = "AB als BS exportieren"
        Me.chkAB.UseVisualStyleBackColor = True
        '
        'chkInklPosBeschreibung
        '
        Me.chkInklPosBeschreibung.AutoSize = True
        Me.chkInklPosBeschreibung.Enabled = False
        Me.chkInklPosBeschreibung.Location = New System.Drawing.Point(14, 91)
        Me.chkInklPosBeschreibung.Name = "chkInklPosBeschreibung"
        Me.chkInklPosBeschreibung.Size = New System.Drawing.Size(166, 17)
        Me.chkInklPosBeschreibung.TabIndex = 5
        Me.chkInklPosBeschreibung.Text = "inkl. Positionsbeschreibungen"
        Me.chkInklPosBeschreibung.UseVisualStyleBackColor = True
        '
        'chkAG
        '
        Me.chkAG.AutoSize = True
        Me.chkAG.Enabled = False
        Me.chkAG.Location = New System.Drawing.Point(14, 68)
        Me.chkAG.Name = "chkAG"
        Me.chkAG.Size = New System.Drawing.Size(127, 17)
        Me.chkAG.TabIndex = 3
        Me.chkAG.Text = "Angebote exportieren"
        Me.chkAG.UseVisualStyleBackColor = True
        '
        'chkRG
        '
        Me.chkRG.AutoSize = True
        Me.chkRG.Enabled = False
        Me.chkRG.Location = New System.Drawing.Point(14, 45)
        Me.chkRG.Name = "chkRG"
        Me.chkRG.Size = New System.Drawing.Size(143, 17)
        Me.chkRG.TabIndex = 2
        Me.chkRG.Text = "Rechnungen exportieren"
        Me.chkRG.UseVisualStyleBackColor = True
        '
        'DateTimePicker
        '
        Me.DateTimePicker.Enabled = False
        Me.DateTimePicker.Location = New System.Drawing.Point(150, 19)
        Me.DateTimePicker.Name = "DateTimePicker"
        Me.DateTimePicker.Size = New System.Drawing.Size(184, 20)
        Me.DateTimePicker.TabIndex = 1
        Me.DateTimePicker.Value = New Date(2011, 12, 14, 0, 0, 0, 0)
        '
        'chkOrderExport
        '
        Me.chkOrderExport.AutoSize = True
        Me.chkOrderExport.Location = New System.Drawing.Point(14, 22)
        Me.chkOrderExport.Name = "chkOrderExport"
        Me.chkOrderExport.Size = New System.Drawing.Size(136, 17)
        Me.chkOrderExport.TabIndex = 0
        Me.chkOrderExport.Text = "Aufträge exportieren ab"
        Me.chkOrderExport.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkClientExport)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 278)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(349, 50)
        Me.GroupBox4.TabIndex = 20
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Einstellungen Kunden"
        '
        'chkClientExport
        '
        Me.chkClientExport.AutoSize = True
        Me.chkClientExport.Location = New System.Drawing.Point(14, 19)
        Me.chkClientExport.Name = "chkClientExport"
        Me.chkClientExport.Size = New System.Drawing.Size(118, 17)
        Me.chkClientExport.TabIndex = 0
        Me.chkClientExport.Text = "Kunden exportieren"
        Me.chkClientExport.UseVisualStyleBackColor = True
        '
        'cmbVertreter
        '
        Me.cmbVertreter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVertreter.FormattingEnabled = True
        Me.cmbVertreter.Location = New System.Drawing.Point(187, 32)
        Me.cmbVertreter.Name = "cmbVertreter"
        Me.cmbVertreter.Size = New System.Drawing.Size(147, 21)
        Me.cmbVertreter.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(184, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Vertreter"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Kundengruppe"
        '
        'cmbKundengruppe
        '
        Me.cmbKundengruppe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKundengruppe.FormattingEnabled = True
        Me.cmbKundengruppe.Location = New System.Drawing.Point(14, 32)
        Me.cmbKundengruppe.Name = "cmbKundengruppe"
        Me.cmbKundengruppe.Size = New System.Drawing.Size(147, 21)
        Me.cmbKundengruppe.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbVertreter)
        Me.GroupBox1.Controls.Add(Me.cmbKundengruppe)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 329)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(349, 65)
        Me.GroupBox1.TabIndex = 21
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filter für Kundendaten und Auftragsdaten"
        '
        'frmTransferSQLiteExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferSQLiteExport"
        Me.Text = "frmTransfer"
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.grpStart.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpLog As System.Windows.Forms.GroupBox
    Friend WithEvents lstLog As System.Windows.Forms.ListView
    Friend WithEvents colIcon As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDesc As System.Windows.Forms.ColumnHeader
    Friend WithEvents colRow As System.Windows.Forms.ColumnHeader
    Friend WithEvents grpStart As System.Windows.Forms.GroupBox
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbItemPriceGroup As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkExportItems As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DateTimePicker As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkOrderExport As System.Windows.Forms.CheckBox
    Friend WithEvents chkAG As System.Windows.Forms.CheckBox
    Friend WithEvents chkRG As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkClientExport As System.Windows.Forms.CheckBox
    Friend WithEvents cmbKundengruppe As System.Windows.Forms.ComboBox
    Friend WithEvents chkInternetOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkInklBeschreibung As System.Windows.Forms.CheckBox
    Friend WithEvents chkInklPosBeschreibung As System.Windows.Forms.CheckBox
    Friend WithEvents cmbVertreter As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbWarengruppe As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents chkAB As System.Windows.Forms.CheckBox
    Friend WithEvents cmbBearbeiter As System.Windows.Forms.ComboBox
    Friend WithEvents txtBearbeiter As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkGS As System.Windows.Forms.CheckBox
End Class
