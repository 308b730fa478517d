<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransferIDEVExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransferIDEVExport))
        Me.grpLog = New System.Windows.Forms.GroupBox()
        Me.lstLog = New System.Windows.Forms.ListView()
        Me.colIcon = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDesc = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRow = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.grpStart = New System.Windows.Forms.GroupBox()
        Me.cmbEA = New System.Windows.Forms.ComboBox()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.DateTimePickerFrom = New System.Windows.Forms.DateTimePicker()
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmbWarenNrFreifeld = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbVerkehrszweig = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbArtdGesch = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbUrsprung = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtUnterscheidungsnummer = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSteuerNr = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbFinAmt = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grpLog.SuspendLayout()
        Me.grpStart.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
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
        Me.grpStart.Controls.Add(Me.cmbEA)
        Me.grpStart.Controls.Add(Me.btnImport)
        Me.grpStart.Controls.Add(Me.DateTimePickerFrom)
        Me.grpStart.Location = New System.Drawing.Point(12, 4)
        Me.grpStart.Name = "grpStart"
        Me.grpStart.Size = New System.Drawing.Size(349, 56)
        Me.grpStart.TabIndex = 16
        Me.grpStart.TabStop = False
        Me.grpStart.Text = "Statistikexport"
        '
        'cmbEA
        '
        Me.cmbEA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEA.FormattingEnabled = True
        Me.cmbEA.Items.AddRange(New Object() {"Ausfuhr (RG)"})
        Me.cmbEA.Location = New System.Drawing.Point(136, 23)
        Me.cmbEA.Name = "cmbEA"
        Me.cmbEA.Size = New System.Drawing.Size(91, 21)
        Me.cmbEA.TabIndex = 0
        '
        'btnImport
        '
        Me.btnImport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnImport.Location = New System.Drawing.Point(234, 20)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(100, 23)
        Me.btnImport.TabIndex = 0
        Me.btnImport.Text = "Export Starten"
        Me.btnImport.UseVisualStyleBackColor = False
        '
        'DateTimePickerFrom
        '
        Me.DateTimePickerFrom.CustomFormat = "MMMM yyyy"
        Me.DateTimePickerFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerFrom.Location = New System.Drawing.Point(15, 23)
        Me.DateTimePickerFrom.Name = "DateTimePickerFrom"
        Me.DateTimePickerFrom.Size = New System.Drawing.Size(114, 20)
        Me.DateTimePickerFrom.TabIndex = 0
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "*.edi"
        Me.SaveFileDialog.Filter = "*.asc Dateien|*.asc"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmbWarenNrFreifeld)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.cmbVerkehrszweig)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.cmbArtdGesch)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.cmbUrsprung)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.txtUnterscheidungsnummer)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.txtSteuerNr)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.cmbFinAmt)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 66)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(349, 328)
        Me.GroupBox3.TabIndex = 19
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Einstellungen Aufträge"
        '
        'cmbWarenNrFreifeld
        '
        Me.cmbWarenNrFreifeld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWarenNrFreifeld.FormattingEnabled = True
        Me.cmbWarenNrFreifeld.Items.AddRange(New Object() {"Artikelfreifeld 1", "Artikelfreifeld 2", "Artikelfreifeld 3", "Artikelfreifeld 4", "Artikelfreifeld 5", "Artikelfreifeld 6"})
        Me.cmbWarenNrFreifeld.Location = New System.Drawing.Point(110, 240)
        Me.cmbWarenNrFreifeld.Name = "cmbWarenNrFreifeld"
        Me.cmbWarenNrFreifeld.Size = New System.Drawing.Size(224, 21)
        Me.cmbWarenNrFreifeld.TabIndex = 14
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(16, 243)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(76, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Warennummer"
        '
        'cmbVerkehrszweig
        '
        Me.cmbVerkehrszweig.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVerkehrszweig.FormattingEnabled = True
        Me.cmbVerkehrszweig.Location = New System.Drawing.Point(110, 205)
        Me.cmbVerkehrszweig.Name = "cmbVerkehrszweig"
        Me.cmbVerkehrszweig.Size = New System.Drawing.Size(224, 21)
        Me.cmbVerkehrszweig.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 208)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(76, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "Verkehrszweig"
        '
        'cmbArtdGesch
        '
        Me.cmbArtdGesch.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbArtdGesch.FormattingEnabled = True
        Me.cmbArtdGesch.Location = New System.Drawing.Point(110, 170)
        Me.cmbArtdGesch.Name = "cmbArtdGesch"
        Me.cmbArtdGesch.Size = New System.Drawing.Size(224, 21)
        Me.cmbArtdGesch.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 173)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(97, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Art des Geschäftes"
        '
        'cmbUrsprung
        '
        Me.cmbUrsprung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbUrsprung.FormattingEnabled = True
        Me.cmbUrsprung.Items.AddRange(New Object() {"Schleswig-Holstein", "Hamburg", "Niedersachsen", "Bremen", "Nordrhein-Westfalen", "Hessen", "Rheinland-Pfalz", "Baden-Württemberg", "Bayern", "Saarland", "Berlin", "Brandenburg", "Mecklenburg-Vorpommern", "Sachsen", "Sachsen-Anhalt", "Thüringen", "ausländischer Ursprung"})
        Me.cmbUrsprung.Location = New System.Drawing.Point(110, 135)
        Me.cmbUrsprung.Name = "cmbUrsprung"
        Me.cmbUrsprung.Size = New System.Drawing.Size(224, 21)
        Me.cmbUrsprung.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 138)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(89, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Urspr.-/Zielregion"
        '
        'txtUnterscheidungsnummer
        '
        Me.txtUnterscheidungsnummer.Location = New System.Drawing.Point(234, 100)
        Me.txtUnterscheidungsnummer.Name = "txtUnterscheidungsnummer"
        Me.txtUnterscheidungsnummer.Size = New System.Drawing.Size(100, 20)
        Me.txtUnterscheidungsnummer.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 103)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Unterscheidungsnummer"
        '
        'txtSteuerNr
        '
        Me.txtSteuerNr.Location = New System.Drawing.Point(110, 65)
        Me.txtSteuerNr.Name = "txtSteuerNr"
        Me.txtSteuerNr.Size = New System.Drawing.Size(224, 20)
        Me.txtSteuerNr.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 68)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Steuernummer"
        '
        'cmbFinAmt
        '
        Me.cmbFinAmt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFinAmt.FormattingEnabled = True
        Me.cmbFinAmt.Items.AddRange(New Object() {"Schleswig-Holstein", "Hamburg", "Niedersachsen", "Bremen", "Nordrhein-Westfalen", "Hessen", "Rheinland-Pfalz", "Baden-Württemberg", "Bayern", "Saarland", "Berlin", "Brandenburg", "Mecklenburg-Vorpommern", "Sachsen", "Sachsen-Anhalt", "Thüringen"})
        Me.cmbFinAmt.Location = New System.Drawing.Point(110, 30)
        Me.cmbFinAmt.Name = "cmbFinAmt"
        Me.cmbFinAmt.Size = New System.Drawing.Size(224, 21)
        Me.cmbFinAmt.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Finanzamt"
        '
        'frmTransferIDEVExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 400)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.grpStart)
        Me.Controls.Add(Me.grpLog)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTransferIDEVExport"
        Me.Text = "frmTransfer"
        Me.grpLog.ResumeLayout(False)
        Me.grpStart.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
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
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DateTimePickerFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmbEA As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFinAmt As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSteuerNr As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtUnterscheidungsnummer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbUrsprung As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbArtdGesch As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbVerkehrszweig As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbWarenNrFreifeld As System.Windows.Forms.ComboBox
End Class
