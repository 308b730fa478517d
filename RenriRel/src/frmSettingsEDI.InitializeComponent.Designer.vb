Partial Class frmSettingsEDI
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnSaveNew = New System.Windows.Forms.Button()
        Me.fbdFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.FileSystemWatcher = New System.IO.FileSystemWatcher()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.btnRename = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnLaden = New System.Windows.Forms.Button()
        Me.grpProfile = New System.Windows.Forms.GroupBox()
        Me.lstProfile = New System.Windows.Forms.ListBox()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkMarkierungX = New System.Windows.Forms.CheckBox()
        Me.chkEDIAbsender = New System.Windows.Forms.CheckBox()
        Me.cmbEDIAbsenderFF = New System.Windows.Forms.ComboBox()
        Me.chkVersanddatum = New System.Windows.Forms.CheckBox()
        Me.cmbRFFAFF = New System.Windows.Forms.ComboBox()
        Me.cmbVersanddatumFreifeld = New System.Windows.Forms.ComboBox()
        Me.chkRFFAFF = New System.Windows.Forms.CheckBox()
        Me.chkMarkierung = New System.Windows.Forms.CheckBox()
        Me.cmbMarkierung = New System.Windows.Forms.ComboBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtGLN = New System.Windows.Forms.TextBox()
        Me.chkFreifeldGLNWEE = New System.Windows.Forms.CheckBox()
        Me.cmbFreifeldGLNWEE = New System.Windows.Forms.ComboBox()
        Me.chkFreifeldGLNWE = New System.Windows.Forms.CheckBox()
        Me.cmbFreifeldGLNWE = New System.Windows.Forms.ComboBox()
        Me.chkFreifeldGLNRG = New System.Windows.Forms.CheckBox()
        Me.cmbFreifeldGLNRG = New System.Windows.Forms.ComboBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ChkImportAsNotiz = New System.Windows.Forms.CheckBox()
        Me.CheckAuftragsartwählbar = New System.Windows.Forms.CheckBox()
        Me.chkNoAnschriftInKoptext = New System.Windows.Forms.CheckBox()
        Me.chkKundengruppe = New System.Windows.Forms.CheckBox()
        Me.clbKundengruppe = New System.Windows.Forms.CheckedListBox()
        Me.chkEDIExportBearbeiter = New System.Windows.Forms.CheckBox()
        Me.cmbSammelbestellnummer = New System.Windows.Forms.ComboBox()
        Me.chkSammelbestellnummer = New System.Windows.Forms.CheckBox()
        Me.chkKontakt = New System.Windows.Forms.CheckBox()
        Me.chkbestellnr = New System.Windows.Forms.CheckBox()
        Me.chkOrderACDzusammenfassen = New System.Windows.Forms.CheckBox()
        Me.cmbStandardbearbeiter = New System.Windows.Forms.ComboBox()
        Me.chkStandardbearbeiter = New System.Windows.Forms.CheckBox()
        Me.chkImportdate = New System.Windows.Forms.CheckBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.chkClientNoDefault = New System.Windows.Forms.CheckBox()
        Me.cmbClientNoDefault = New System.Windows.Forms.ComboBox()
        Me.cmbDebit = New System.Windows.Forms.ComboBox()
        Me.chkDebit = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ChkPositionMitCharge = New System.Windows.Forms.CheckBox()
        Me.chkItemDescription = New System.Windows.Forms.CheckBox()
        Me.chkdescrmischen = New System.Windows.Forms.CheckBox()
        Me.chkItemPosNr = New System.Windows.Forms.CheckBox()
        Me.chkLagerbuchung = New System.Windows.Forms.CheckBox()
        Me.chkArtikelZusammenfassen = New System.Windows.Forms.CheckBox()
        Me.cmbItemNrFreifeld = New System.Windows.Forms.ComboBox()
        Me.chkPreiseausLexware = New System.Windows.Forms.CheckBox()
        Me.chkItemNrFreifeld = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.cmbEDIDaticodierung = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rbnImportItems = New System.Windows.Forms.RadioButton()
        Me.rbnImportAdress = New System.Windows.Forms.RadioButton()
        Me.rbnImportOrders = New System.Windows.Forms.RadioButton()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.chkArtikelnummer = New System.Windows.Forms.CheckBox()
        Me.rbnManuelPosOnly = New System.Windows.Forms.RadioButton()
        Me.chkCreateStammartikel = New System.Windows.Forms.CheckBox()
        Me.rbnCheckAddManuellePos = New System.Windows.Forms.RadioButton()
        Me.rbnStammArtikelOnly = New System.Windows.Forms.RadioButton()
        Me.grpEinstellungKundendaten = New System.Windows.Forms.GroupBox()
        Me.cmbVersand = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbKundengruppe = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbBranche = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbClientZahlungshinweise = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkUpdateClient = New System.Windows.Forms.CheckBox()
        Me.chkCreateClient = New System.Windows.Forms.CheckBox()
        Me.grpMandant = New System.Windows.Forms.GroupBox()
        Me.cmbLexwareDatabase = New System.Windows.Forms.ComboBox()
        Me.grpFolder = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdBrowseOutput = New System.Windows.Forms.Button()
        Me.txtOutput = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmdBrowseInput = New System.Windows.Forms.Button()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.ChkEDIArtikelNrOnly = New System.Windows.Forms.CheckBox()
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage1.SuspendLayout()
        Me.grpProfile.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.grpEinstellungKundendaten.SuspendLayout()
        Me.grpMandant.SuspendLayout()
        Me.grpFolder.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnSave.Location = New System.Drawing.Point(746, 373)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(150, 23)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "Profil Speichern"
        Me.btnSave.UseVisualStyleBackColor = False
        '
        'btnSaveNew
        '
        Me.btnSaveNew.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnSaveNew.Location = New System.Drawing.Point(590, 373)
        Me.btnSaveNew.Name = "btnSaveNew"
        Me.btnSaveNew.Size = New System.Drawing.Size(150, 23)
        Me.btnSaveNew.TabIndex = 4
        Me.btnSaveNew.Text = "neues Profil anlegen"
        Me.btnSaveNew.UseVisualStyleBackColor = False
        '
        'FileSystemWatcher
        '
        Me.FileSystemWatcher.EnableRaisingEvents = True
        Me.FileSystemWatcher.SynchronizingObject = Me
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.btnImport)
        Me.TabPage1.Controls.Add(Me.btnExport)
        Me.TabPage1.Controls.Add(Me.btnRename)
        Me.TabPage1.Controls.Add(Me.btnDelete)
        Me.TabPage1.Controls.Add(Me.btnLaden)
        Me.TabPage1.Controls.Add(Me.grpProfile)
        Me.TabPage1.Location = New System.Drawing.Point(4, 25)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(892, 340)
        Me.TabPage1.TabIndex = 8
        Me.TabPage1.Text = "Profilverwaltung"
        '
        'btnImport
        '
        Me.btnImport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnImport.Location = New System.Drawing.Point(227, 224)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(150, 23)
        Me.btnImport.TabIndex = 7
        Me.btnImport.Text = "Profil importieren"
        Me.btnImport.UseVisualStyleBackColor = False
        '
        'btnExport
        '
        Me.btnExport.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnExport.Enabled = False
        Me.btnExport.Location = New System.Drawing.Point(227, 253)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(150, 23)
        Me.btnExport.TabIndex = 6
        Me.btnExport.Text = "Profil exportieren"
        Me.btnExport.UseVisualStyleBackColor = False
        '
        'btnRename
        '
        Me.btnRename.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnRename.Enabled = False
        Me.btnRename.Location = New System.Drawing.Point(227, 282)
        Me.btnRename.Name = "btnRename"
        Me.btnRename.Size = New System.Drawing.Size(150, 23)
        Me.btnRename.TabIndex = 5
        Me.btnRename.Text = "Profil umbenennen"
        Me.btnRename.UseVisualStyleBackColor = False
        '
        'btnDelete
        '
        Me.btnDelete.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnDelete.Enabled = False
        Me.btnDelete.Location = New System.Drawing.Point(227, 311)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(150, 23)
        Me.btnDelete.TabIndex = 4
        Me.btnDelete.Text = "Profil löschen"
        Me.btnDelete.UseVisualStyleBackColor = False
        '
        'btnLaden
        '
        Me.btnLaden.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.btnLaden.Enabled = False
        Me.btnLaden.Location = New System.Drawing.Point(227, 195)
        Me.btnLaden.Name = "btnLaden"
        Me.btnLaden.Size = New System.Drawing.Size(150, 23)
        Me.btnLaden.TabIndex = 2
        Me.btnLaden.Text = "Profil laden"
        Me.btnLaden.UseVisualStyleBackColor = False
        '
        'grpProfile
        '
        Me.grpProfile.Controls.Add(Me.lstProfile)
        Me.grpProfile.Location = New System.Drawing.Point(8, 6)
        Me.grpProfile.Name = "grpProfile"
        Me.grpProfile.Size = New System.Drawing.Size(213, 328)
        Me.grpProfile.TabIndex = 1
        Me.grpProfile.TabStop = False
        Me.grpProfile.Text = "gespeicherte Profile"
        '
        'lstProfile
        '
        Me.lstProfile.FormattingEnabled = True
        Me.lstProfile.Location = New System.Drawing.Point(6, 19)
        Me.lstProfile.Name = "lstProfile"
        Me.lstProfile.Size = New System.Drawing.Size(201, 303)
        Me.lstProfile.TabIndex = 0
        '
        'TabPage6
        '
        Me.TabPage6.BackColor = System.Drawing.Color.White
        Me.TabPage6.Controls.Add(Me.GroupBox5)
        Me.TabPage6.Controls.Add(Me.GroupBox4)
        Me.TabPage6.Controls.Add(Me.GroupBox1)
        Me.TabPage6.Controls.Add(Me.GroupBox7)
        Me.TabPage6.Location = New System.Drawing.Point(4, 25)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(892, 340)
        Me.TabPage6.TabIndex = 5
        Me.TabPage6.Text = "Auftragsdaten"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.chkMarkierungX)
        Me.GroupBox5.Controls.Add(Me.chkEDIAbsender)
        Me.GroupBox5.Controls.Add(Me.cmbEDIAbsenderFF)
        Me.GroupBox5.Controls.Add(Me.chkVersanddatum)
        Me.GroupBox5.Controls.Add(Me.cmbRFFAFF)
        Me.GroupBox5.Controls.Add(Me.cmbVersanddatumFreifeld)
        Me.GroupBox5.Controls.Add(Me.chkRFFAFF)
        Me.GroupBox5.Controls.Add(Me.chkMarkierung)
        Me.GroupBox5.Controls.Add(Me.cmbMarkierung)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 209)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(411, 125)
        Me.GroupBox5.TabIndex = 31
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Freifeldzuweisungen"
        '
        'chkMarkierungX
        '
        Me.chkMarkierungX.AutoSize = True
        Me.chkMarkierungX.Enabled = False
        Me.chkMarkierungX.Location = New System.Drawing.Point(106, 96)
        Me.chkMarkierungX.Name = "chkMarkierungX"
        Me.chkMarkierungX.Size = New System.Drawing.Size(125, 17)
        Me.chkMarkierungX.TabIndex = 70
        Me.chkMarkierungX.Text = "+'x' Marker für Export"
        Me.chkMarkierungX.UseVisualStyleBackColor = True
        '
        'chkEDIAbsender
        '
        Me.chkEDIAbsender.AutoSize = True
        Me.chkEDIAbsender.Location = New System.Drawing.Point(19, 48)
        Me.chkEDIAbsender.Name = "chkEDIAbsender"
        Me.chkEDIAbsender.Size = New System.Drawing.Size(71, 17)
        Me.chkEDIAbsender.TabIndex = 47
        Me.chkEDIAbsender.Text = "Absender"
        Me.chkEDIAbsender.UseVisualStyleBackColor = True
        '
        'cmbEDIAbsenderFF
        '
        Me.cmbEDIAbsenderFF.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEDIAbsenderFF.Enabled = False
        Me.cmbEDIAbsenderFF.FormattingEnabled = True
        Me.cmbEDIAbsenderFF.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbEDIAbsenderFF.Location = New System.Drawing.Point(237, 46)
        Me.cmbEDIAbsenderFF.Name = "cmbEDIAbsenderFF"
        Me.cmbEDIAbsenderFF.Size = New System.Drawing.Size(156, 21)
        Me.cmbEDIAbsenderFF.TabIndex = 46
        '
        'chkVersanddatum
        '
        Me.chkVersanddatum.AutoSize = True
        Me.chkVersanddatum.Location = New System.Drawing.Point(19, 24)
        Me.chkVersanddatum.Name = "chkVersanddatum"
        Me.chkVersanddatum.Size = New System.Drawing.Size(94, 17)
        Me.chkVersanddatum.TabIndex = 45
        Me.chkVersanddatum.Text = "Versanddatum"
        Me.chkVersanddatum.UseVisualStyleBackColor = True
        '
        'cmbRFFAFF
        '
        Me.cmbRFFAFF.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRFFAFF.Enabled = False
        Me.cmbRFFAFF.FormattingEnabled = True
        Me.cmbRFFAFF.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbRFFAFF.Location = New System.Drawing.Point(237, 70)
        Me.cmbRFFAFF.Name = "cmbRFFAFF"
        Me.cmbRFFAFF.Size = New System.Drawing.Size(156, 21)
        Me.cmbRFFAFF.TabIndex = 58
        '
        'cmbVersanddatumFreifeld
        '
        Me.cmbVersanddatumFreifeld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVersanddatumFreifeld.Enabled = False
        Me.cmbVersanddatumFreifeld.FormattingEnabled = True
        Me.cmbVersanddatumFreifeld.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbVersanddatumFreifeld.Location = New System.Drawing.Point(237, 22)
        Me.cmbVersanddatumFreifeld.Name = "cmbVersanddatumFreifeld"
        Me.cmbVersanddatumFreifeld.Size = New System.Drawing.Size(156, 21)
        Me.cmbVersanddatumFreifeld.TabIndex = 44
        '
        'chkRFFAFF
        '
        Me.chkRFFAFF.AutoSize = True
        Me.chkRFFAFF.Location = New System.Drawing.Point(19, 72)
        Me.chkRFFAFF.Name = "chkRFFAFF"
        Me.chkRFFAFF.Size = New System.Drawing.Size(167, 17)
        Me.chkRFFAFF.TabIndex = 57
        Me.chkRFFAFF.Text = "zusätzliche Referenzschlüssel"
        Me.chkRFFAFF.UseVisualStyleBackColor = True
        '
        'chkMarkierung
        '
        Me.chkMarkierung.AutoSize = True
        Me.chkMarkierung.Location = New System.Drawing.Point(19, 96)
        Me.chkMarkierung.Name = "chkMarkierung"
        Me.chkMarkierung.Size = New System.Drawing.Size(85, 17)
        Me.chkMarkierung.TabIndex = 47
        Me.chkMarkierung.Text = "Exportdatum"
        Me.chkMarkierung.UseVisualStyleBackColor = True
        '
        'cmbMarkierung
        '
        Me.cmbMarkierung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMarkierung.Enabled = False
        Me.cmbMarkierung.FormattingEnabled = True
        Me.cmbMarkierung.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6"})
        Me.cmbMarkierung.Location = New System.Drawing.Point(237, 94)
        Me.cmbMarkierung.Name = "cmbMarkierung"
        Me.cmbMarkierung.Size = New System.Drawing.Size(156, 21)
        Me.cmbMarkierung.TabIndex = 46
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label1)
        Me.GroupBox4.Controls.Add(Me.txtGLN)
        Me.GroupBox4.Controls.Add(Me.chkFreifeldGLNWEE)
        Me.GroupBox4.Controls.Add(Me.cmbFreifeldGLNWEE)
        Me.GroupBox4.Controls.Add(Me.chkFreifeldGLNWE)
        Me.GroupBox4.Controls.Add(Me.cmbFreifeldGLNWE)
        Me.GroupBox4.Controls.Add(Me.chkFreifeldGLNRG)
        Me.GroupBox4.Controls.Add(Me.cmbFreifeldGLNRG)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 79)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(411, 124)
        Me.GroupBox4.TabIndex = 9
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "GLN Zuweisungen / GLN Speicherort"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 97)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 13)
        Me.Label1.TabIndex = 48
        Me.Label1.Text = "eigene GLN Nummer"
        '
        'txtGLN
        '
        Me.txtGLN.Location = New System.Drawing.Point(237, 94)
        Me.txtGLN.Name = "txtGLN"
        Me.txtGLN.Size = New System.Drawing.Size(156, 20)
        Me.txtGLN.TabIndex = 49
        '
        'chkFreifeldGLNWEE
        '
        Me.chkFreifeldGLNWEE.AutoSize = True
        Me.chkFreifeldGLNWEE.Location = New System.Drawing.Point(19, 72)
        Me.chkFreifeldGLNWEE.Name = "chkFreifeldGLNWEE"
        Me.chkFreifeldGLNWEE.Size = New System.Drawing.Size(214, 17)
        Me.chkFreifeldGLNWEE.TabIndex = 47
        Me.chkFreifeldGLNWEE.Text = "Warenendempfänger ( Warenausgang )"
        Me.chkFreifeldGLNWEE.UseVisualStyleBackColor = True
        '
        'cmbFreifeldGLNWEE
        '
        Me.cmbFreifeldGLNWEE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFreifeldGLNWEE.Enabled = False
        Me.cmbFreifeldGLNWEE.FormattingEnabled = True
        Me.cmbFreifeldGLNWEE.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6", "Warenempfänger"})
        Me.cmbFreifeldGLNWEE.Location = New System.Drawing.Point(237, 70)
        Me.cmbFreifeldGLNWEE.Name = "cmbFreifeldGLNWEE"
        Me.cmbFreifeldGLNWEE.Size = New System.Drawing.Size(156, 21)
        Me.cmbFreifeldGLNWEE.TabIndex = 46
        '
        'chkFreifeldGLNWE
        '
        Me.chkFreifeldGLNWE.AutoSize = True
        Me.chkFreifeldGLNWE.Location = New System.Drawing.Point(19, 48)
        Me.chkFreifeldGLNWE.Name = "chkFreifeldGLNWE"
        Me.chkFreifeldGLNWE.Size = New System.Drawing.Size(196, 17)
        Me.chkFreifeldGLNWE.TabIndex = 45
        Me.chkFreifeldGLNWE.Text = "Warenempfänger ( Warenausgang )"
        Me.chkFreifeldGLNWE.UseVisualStyleBackColor = True
        '
        'cmbFreifeldGLNWE
        '
        Me.cmbFreifeldGLNWE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFreifeldGLNWE.DropDownWidth = 150
        Me.cmbFreifeldGLNWE.Enabled = False
        Me.cmbFreifeldGLNWE.FormattingEnabled = True
        Me.cmbFreifeldGLNWE.Items.AddRange(New Object() {"Auftragsfreifeld 1", "Auftragsfreifeld 2", "Auftragsfreifeld 3", "Auftragsfreifeld 4", "Auftragsfreifeld 5", "Auftragsfreifeld 6", "Lieferschein 'Zusatz'", "erste Lieferadresse 'Zusatz'"})
        Me.cmbFreifeldGLNWE.Location = New System.Drawing.Point(237, 46)
        Me.cmbFreifeldGLNWE.Name = "cmbFreifeldGLNWE"
        Me.cmbFreifeldGLNWE.Size = New System.Drawing.Size(156, 21)
        Me.cmbFreifeldGLNWE.TabIndex = 44
        '
        'chkFreifeldGLNRG
        '
        Me.chkFreifeldGLNRG.AutoSize = True
        Me.chkFreifeldGLNRG.Location = New System.Drawing.Point(19, 24)
        Me.chkFreifeldGLNRG.Name = "chkFreifeldGLNRG"
        Me.chkFreifeldGLNRG.Size = New System.Drawing.Size(183, 17)
        Me.chkFreifeldGLNRG.TabIndex = 43
        Me.chkFreifeldGLNRG.Text = "Rechnungsempfänger / Lieferant"
        Me.chkFreifeldGLNRG.UseVisualStyleBackColor = True
        '
        'cmbFreifeldGLNRG
        '
        Me.cmbFreifeldGLNRG.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFreifeldGLNRG.Enabled = False
        Me.cmbFreifeldGLNRG.FormattingEnabled = True
        Me.cmbFreifeldGLNRG.Items.AddRange(New Object() {"Kundennummer", "Kundenfreifeld 1", "Kundenfreifeld 2", "Kundenfreifeld 3", "Kundenfreifeld 4", "Kundenfreifeld 5", "Kundenfreifeld 6", "Adresse 'Zusatz'"})
        Me.cmbFreifeldGLNRG.Location = New System.Drawing.Point(237, 22)
        Me.cmbFreifeldGLNRG.Name = "cmbFreifeldGLNRG"
        Me.cmbFreifeldGLNRG.Size = New System.Drawing.Size(156, 21)
        Me.cmbFreifeldGLNRG.TabIndex = 42
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ChkImportAsNotiz)
        Me.GroupBox1.Controls.Add(Me.CheckAuftragsartwählbar)
        Me.GroupBox1.Controls.Add(Me.chkNoAnschriftInKoptext)
        Me.GroupBox1.Controls.Add(Me.chkKundengruppe)
        Me.GroupBox1.Controls.Add(Me.clbKundengruppe)
        Me.GroupBox1.Controls.Add(Me.chkEDIExportBearbeiter)
        Me.GroupBox1.Controls.Add(Me.cmbSammelbestellnummer)
        Me.GroupBox1.Controls.Add(Me.chkSammelbestellnummer)
        Me.GroupBox1.Controls.Add(Me.chkKontakt)
        Me.GroupBox1.Controls.Add(Me.chkbestellnr)
        Me.GroupBox1.Controls.Add(Me.chkOrderACDzusammenfassen)
        Me.GroupBox1.Controls.Add(Me.cmbStandardbearbeiter)
        Me.GroupBox1.Controls.Add(Me.chkStandardbearbeiter)
        Me.GroupBox1.Controls.Add(Me.chkImportdate)
        Me.GroupBox1.Location = New System.Drawing.Point(422, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(462, 328)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Auftragseinstellungen"
        '
        'ChkImportAsNotiz
        '
        Me.ChkImportAsNotiz.AutoSize = True
        Me.ChkImportAsNotiz.Location = New System.Drawing.Point(14, 266)
        Me.ChkImportAsNotiz.Name = "ChkImportAsNotiz"
        Me.ChkImportAsNotiz.Size = New System.Drawing.Size(172, 17)
        Me.ChkImportAsNotiz.TabIndex = 69
        Me.ChkImportAsNotiz.Text = "Importdatei als Notiz anhängen"
        Me.ChkImportAsNotiz.UseVisualStyleBackColor = True
        '
        'CheckAuftragsartwählbar
        '
        Me.CheckAuftragsartwählbar.AutoSize = True
        Me.CheckAuftragsartwählbar.Location = New System.Drawing.Point(14, 243)
        Me.CheckAuftragsartwählbar.Name = "CheckAuftragsartwählbar"
        Me.CheckAuftragsartwählbar.Size = New System.Drawing.Size(134, 17)
        Me.CheckAuftragsartwählbar.TabIndex = 68
        Me.CheckAuftragsartwählbar.Text = "Auftragsart auswählbar"
        Me.CheckAuftragsartwählbar.UseVisualStyleBackColor = True
        '
        'chkNoAnschriftInKoptext
        '
        Me.chkNoAnschriftInKoptext.AutoSize = True
        Me.chkNoAnschriftInKoptext.Location = New System.Drawing.Point(14, 195)
        Me.chkNoAnschriftInKoptext.Name = "chkNoAnschriftInKoptext"
        Me.chkNoAnschriftInKoptext.Size = New System.Drawing.Size(231, 17)
        Me.chkNoAnschriftInKoptext.TabIndex = 67
        Me.chkNoAnschriftInKoptext.Text = "Anschriften aus Vorbemerkungen entfernen"
        Me.chkNoAnschriftInKoptext.UseVisualStyleBackColor = True
        '
        'chkKundengruppe
        '
        Me.chkKundengruppe.AutoSize = True
        Me.chkKundengruppe.Location = New System.Drawing.Point(14, 75)
        Me.chkKundengruppe.Name = "chkKundengruppe"
        Me.chkKundengruppe.Size = New System.Drawing.Size(184, 17)
        Me.chkKundengruppe.TabIndex = 66
        Me.chkKundengruppe.Text = "Kundengruppe ( Warenausgang )"
        Me.chkKundengruppe.UseVisualStyleBackColor = True
        '
        'clbKundengruppe
        '
        Me.clbKundengruppe.Enabled = False
        Me.clbKundengruppe.FormattingEnabled = True
        Me.clbKundengruppe.Location = New System.Drawing.Point(248, 76)
        Me.clbKundengruppe.Name = "clbKundengruppe"
        Me.clbKundengruppe.Size = New System.Drawing.Size(199, 34)
        Me.clbKundengruppe.TabIndex = 33
        '
        'chkEDIExportBearbeiter
        '
        Me.chkEDIExportBearbeiter.AutoSize = True
        Me.chkEDIExportBearbeiter.Enabled = False
        Me.chkEDIExportBearbeiter.Location = New System.Drawing.Point(14, 27)
        Me.chkEDIExportBearbeiter.Name = "chkEDIExportBearbeiter"
        Me.chkEDIExportBearbeiter.Size = New System.Drawing.Size(346, 17)
        Me.chkEDIExportBearbeiter.TabIndex = 65
        Me.chkEDIExportBearbeiter.Text = "nur Aufträge dieser Kundengruppen / dieses Bearbeiters exportieren"
        Me.chkEDIExportBearbeiter.UseVisualStyleBackColor = True
        '
        'cmbSammelbestellnummer
        '
        Me.cmbSammelbestellnummer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSammelbestellnummer.Enabled = False
        Me.cmbSammelbestellnummer.FormattingEnabled = True
        Me.cmbSammelbestellnummer.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        Me.cmbSammelbestellnummer.Location = New System.Drawing.Point(283, 145)
        Me.cmbSammelbestellnummer.Name = "cmbSammelbestellnummer"
        Me.cmbSammelbestellnummer.Size = New System.Drawing.Size(49, 21)
        Me.cmbSammelbestellnummer.TabIndex = 64
        '
        'chkSammelbestellnummer
        '
        Me.chkSammelbestellnummer.AutoSize = True
        Me.chkSammelbestellnummer.Location = New System.Drawing.Point(14, 147)
        Me.chkSammelbestellnummer.Name = "chkSammelbestellnummer"
        Me.chkSammelbestellnummer.Size = New System.Drawing.Size(214, 17)
        Me.chkSammelbestellnummer.TabIndex = 63
        Me.chkSammelbestellnummer.Text = "Sammelbestellnummer in Auftragsfreifeld"
        Me.chkSammelbestellnummer.UseVisualStyleBackColor = True
        '
        'chkKontakt
        '
        Me.chkKontakt.AutoSize = True
        Me.chkKontakt.Location = New System.Drawing.Point(14, 219)
        Me.chkKontakt.Name = "chkKontakt"
        Me.chkKontakt.Size = New System.Drawing.Size(200, 17)
        Me.chkKontakt.TabIndex = 62
        Me.chkKontakt.Text = "Kontaktangaben in Vorbemerkungen"
        Me.chkKontakt.UseVisualStyleBackColor = True
        '
        'chkbestellnr
        '
        Me.chkbestellnr.AutoSize = True
        Me.chkbestellnr.Location = New System.Drawing.Point(14, 171)
        Me.chkbestellnr.Name = "chkbestellnr"
        Me.chkbestellnr.Size = New System.Drawing.Size(127, 17)
        Me.chkbestellnr.TabIndex = 61
        Me.chkbestellnr.Text = "Bestellnummer prüfen"
        Me.chkbestellnr.UseVisualStyleBackColor = True
        '
        'chkOrderACDzusammenfassen
        '
        Me.chkOrderACDzusammenfassen.AutoSize = True
        Me.chkOrderACDzusammenfassen.Location = New System.Drawing.Point(14, 123)
        Me.chkOrderACDzusammenfassen.Name = "chkOrderACDzusammenfassen"
        Me.chkOrderACDzusammenfassen.Size = New System.Drawing.Size(378, 17)
        Me.chkOrderACDzusammenfassen.TabIndex = 59
        Me.chkOrderACDzusammenfassen.Text = "Aufträge zusammenfassen (RFF+ACD) / Teilbestellnummer als Textposition"
        Me.chkOrderACDzusammenfassen.UseVisualStyleBackColor = True
        '
        'cmbStandardbearbeiter
        '
        Me.cmbStandardbearbeiter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStandardbearbeiter.Enabled = False
        Me.cmbStandardbearbeiter.FormattingEnabled = True
        Me.cmbStandardbearbeiter.Location = New System.Drawing.Point(248, 49)
        Me.cmbStandardbearbeiter.Name = "cmbStandardbearbeiter"
        Me.cmbStandardbearbeiter.Size = New System.Drawing.Size(199, 21)
        Me.cmbStandardbearbeiter.TabIndex = 55
        '
        'chkStandardbearbeiter
        '
        Me.chkStandardbearbeiter.AutoSize = True
        Me.chkStandardbearbeiter.Location = New System.Drawing.Point(14, 51)
        Me.chkStandardbearbeiter.Name = "chkStandardbearbeiter"
        Me.chkStandardbearbeiter.Size = New System.Drawing.Size(116, 17)
        Me.chkStandardbearbeiter.TabIndex = 54
        Me.chkStandardbearbeiter.Text = "Standardbearbeiter"
        Me.chkStandardbearbeiter.UseVisualStyleBackColor = True
        '
        'chkImportdate
        '
        Me.chkImportdate.AutoSize = True
        Me.chkImportdate.Location = New System.Drawing.Point(14, 99)
        Me.chkImportdate.Name = "chkImportdate"
        Me.chkImportdate.Size = New System.Drawing.Size(221, 17)
        Me.chkImportdate.TabIndex = 50
        Me.chkImportdate.Text = "Auftragsdatum auf Importzeitpunkt setzen"
        Me.chkImportdate.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.chkClientNoDefault)
        Me.GroupBox7.Controls.Add(Me.cmbClientNoDefault)
        Me.GroupBox7.Controls.Add(Me.cmbDebit)
        Me.GroupBox7.Controls.Add(Me.chkDebit)
        Me.GroupBox7.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(411, 74)
        Me.GroupBox7.TabIndex = 1
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Kundenangaben"
        '
        'chkClientNoDefault
        '
        Me.chkClientNoDefault.AutoSize = True
        Me.chkClientNoDefault.Location = New System.Drawing.Point(19, 46)
        Me.chkClientNoDefault.Name = "chkClientNoDefault"
        Me.chkClientNoDefault.Size = New System.Drawing.Size(142, 17)
        Me.chkClientNoDefault.TabIndex = 40
        Me.chkClientNoDefault.Text = "Standardkundennummer"
        Me.chkClientNoDefault.UseVisualStyleBackColor = True
        '
        'cmbClientNoDefault
        '
        Me.cmbClientNoDefault.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClientNoDefault.Enabled = False
        Me.cmbClientNoDefault.FormattingEnabled = True
        Me.cmbClientNoDefault.Location = New System.Drawing.Point(237, 44)
        Me.cmbClientNoDefault.Name = "cmbClientNoDefault"
        Me.cmbClientNoDefault.Size = New System.Drawing.Size(156, 21)
        Me.cmbClientNoDefault.TabIndex = 39
        '
        'cmbDebit
        '
        Me.cmbDebit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDebit.FormattingEnabled = True
        Me.cmbDebit.Location = New System.Drawing.Point(306, 20)
        Me.cmbDebit.Name = "cmbDebit"
        Me.cmbDebit.Size = New System.Drawing.Size(87, 21)
        Me.cmbDebit.TabIndex = 33
        '
        'chkDebit
        '
        Me.chkDebit.AutoSize = True
        Me.chkDebit.Location = New System.Drawing.Point(19, 22)
        Me.chkDebit.Name = "chkDebit"
        Me.chkDebit.Size = New System.Drawing.Size(186, 17)
        Me.chkDebit.TabIndex = 31
        Me.chkDebit.Text = "festes Debitorenkonto verwenden"
        Me.chkDebit.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.White
        Me.GroupBox2.Controls.Add(Me.ChkEDIArtikelNrOnly)
        Me.GroupBox2.Controls.Add(Me.ChkPositionMitCharge)
        Me.GroupBox2.Controls.Add(Me.chkItemDescription)
        Me.GroupBox2.Controls.Add(Me.chkdescrmischen)
        Me.GroupBox2.Controls.Add(Me.chkItemPosNr)
        Me.GroupBox2.Controls.Add(Me.chkLagerbuchung)
        Me.GroupBox2.Controls.Add(Me.chkArtikelZusammenfassen)
        Me.GroupBox2.Controls.Add(Me.cmbItemNrFreifeld)
        Me.GroupBox2.Controls.Add(Me.chkPreiseausLexware)
        Me.GroupBox2.Controls.Add(Me.chkItemNrFreifeld)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(429, 328)
        Me.GroupBox2.TabIndex = 32
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Artikeleinstellungen"
        '
        'ChkPositionMitCharge
        '
        Me.ChkPositionMitCharge.AutoSize = True
        Me.ChkPositionMitCharge.Location = New System.Drawing.Point(12, 183)
        Me.ChkPositionMitCharge.Name = "ChkPositionMitCharge"
        Me.ChkPositionMitCharge.Size = New System.Drawing.Size(149, 17)
        Me.ChkPositionMitCharge.TabIndex = 61
        Me.ChkPositionMitCharge.Text = "Positionsimport mit Charge"
        Me.ChkPositionMitCharge.UseVisualStyleBackColor = True
        '
        'chkItemDescription
        '
        Me.chkItemDescription.AutoSize = True
        Me.chkItemDescription.Location = New System.Drawing.Point(12, 44)
        Me.chkItemDescription.Name = "chkItemDescription"
        Me.chkItemDescription.Size = New System.Drawing.Size(194, 17)
        Me.chkItemDescription.TabIndex = 51
        Me.chkItemDescription.Text = "Artikelbeschreibung aus Importdatei"
        Me.chkItemDescription.UseVisualStyleBackColor = True
        '
        'chkdescrmischen
        '
        Me.chkdescrmischen.AutoSize = True
        Me.chkdescrmischen.Location = New System.Drawing.Point(12, 67)
        Me.chkdescrmischen.Name = "chkdescrmischen"
        Me.chkdescrmischen.Size = New System.Drawing.Size(197, 17)
        Me.chkdescrmischen.TabIndex = 60
        Me.chkdescrmischen.Text = "Beschreibungen aus beiden Quellen"
        Me.chkdescrmischen.UseVisualStyleBackColor = True
        '
        'chkItemPosNr
        '
        Me.chkItemPosNr.AutoSize = True
        Me.chkItemPosNr.Location = New System.Drawing.Point(12, 113)
        Me.chkItemPosNr.Name = "chkItemPosNr"
        Me.chkItemPosNr.Size = New System.Drawing.Size(186, 17)
        Me.chkItemPosNr.TabIndex = 56
        Me.chkItemPosNr.Text = "Positionsnummern aus Importdatei"
        Me.chkItemPosNr.UseVisualStyleBackColor = True
        '
        'chkLagerbuchung
        '
        Me.chkLagerbuchung.AutoSize = True
        Me.chkLagerbuchung.Location = New System.Drawing.Point(12, 21)
        Me.chkLagerbuchung.Name = "chkLagerbuchung"
        Me.chkLagerbuchung.Size = New System.Drawing.Size(158, 17)
        Me.chkLagerbuchung.TabIndex = 2
        Me.chkLagerbuchung.Text = "Reservierungen durchfühen"
        Me.chkLagerbuchung.UseVisualStyleBackColor = True
        '
        'chkArtikelZusammenfassen
        '
        Me.chkArtikelZusammenfassen.AutoSize = True
        Me.chkArtikelZusammenfassen.Location = New System.Drawing.Point(12, 136)
        Me.chkArtikelZusammenfassen.Name = "chkArtikelZusammenfassen"
        Me.chkArtikelZusammenfassen.Size = New System.Drawing.Size(232, 17)
        Me.chkArtikelZusammenfassen.TabIndex = 53
        Me.chkArtikelZusammenfassen.Text = "Artikel über Artikelnummer zusammenfassen"
        Me.chkArtikelZusammenfassen.UseVisualStyleBackColor = True
        '
        'cmbItemNrFreifeld
        '
        Me.cmbItemNrFreifeld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemNrFreifeld.Enabled = False
        Me.cmbItemNrFreifeld.FormattingEnabled = True
        Me.cmbItemNrFreifeld.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        Me.cmbItemNrFreifeld.Location = New System.Drawing.Point(281, 88)
        Me.cmbItemNrFreifeld.Name = "cmbItemNrFreifeld"
        Me.cmbItemNrFreifeld.Size = New System.Drawing.Size(49, 21)
        Me.cmbItemNrFreifeld.TabIndex = 49
        '
        'chkPreiseausLexware
        '
        Me.chkPreiseausLexware.AutoSize = True
        Me.chkPreiseausLexware.Location = New System.Drawing.Point(12, 159)
        Me.chkPreiseausLexware.Name = "chkPreiseausLexware"
        Me.chkPreiseausLexware.Size = New System.Drawing.Size(174, 17)
        Me.chkPreiseausLexware.TabIndex = 52
        Me.chkPreiseausLexware.Text = "Preise aus Lexware verwenden"
        Me.chkPreiseausLexware.UseVisualStyleBackColor = True
        '
        'chkItemNrFreifeld
        '
        Me.chkItemNrFreifeld.AutoSize = True
        Me.chkItemNrFreifeld.Location = New System.Drawing.Point(12, 90)
        Me.chkItemNrFreifeld.Name = "chkItemNrFreifeld"
        Me.chkItemNrFreifeld.Size = New System.Drawing.Size(240, 17)
        Me.chkItemNrFreifeld.TabIndex = 48
        Me.chkItemNrFreifeld.Text = "Artikelnummer aus Orderdatei im Artikelfreifeld"
        Me.chkItemNrFreifeld.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.White
        Me.TabPage2.Controls.Add(Me.GroupBox8)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.grpEinstellungKundendaten)
        Me.TabPage2.Controls.Add(Me.grpMandant)
        Me.TabPage2.Controls.Add(Me.grpFolder)
        Me.TabPage2.Location = New System.Drawing.Point(4, 25)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(892, 340)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "allg. Einstellungen"
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.cmbEDIDaticodierung)
        Me.GroupBox8.Controls.Add(Me.Label2)
        Me.GroupBox8.Location = New System.Drawing.Point(8, 184)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(408, 62)
        Me.GroupBox8.TabIndex = 9
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Dateiformat"
        '
        'cmbEDIDaticodierung
        '
        Me.cmbEDIDaticodierung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEDIDaticodierung.FormattingEnabled = True
        Me.cmbEDIDaticodierung.Items.AddRange(New Object() {"UTF-8", "ISO-8859-1"})
        Me.cmbEDIDaticodierung.Location = New System.Drawing.Point(269, 26)
        Me.cmbEDIDaticodierung.Name = "cmbEDIDaticodierung"
        Me.cmbEDIDaticodierung.Size = New System.Drawing.Size(121, 21)
        Me.cmbEDIDaticodierung.TabIndex = 39
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(150, 13)
        Me.Label2.TabIndex = 38
        Me.Label2.Text = "zu verwendender Zeichensatz"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rbnImportItems)
        Me.GroupBox3.Controls.Add(Me.rbnImportAdress)
        Me.GroupBox3.Controls.Add(Me.rbnImportOrders)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 252)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(408, 82)
        Me.GroupBox3.TabIndex = 8
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "zu importierende Daten"
        '
        'rbnImportItems
        '
        Me.rbnImportItems.AutoSize = True
        Me.rbnImportItems.Enabled = False
        Me.rbnImportItems.Location = New System.Drawing.Point(11, 61)
        Me.rbnImportItems.Name = "rbnImportItems"
        Me.rbnImportItems.Size = New System.Drawing.Size(135, 17)
        Me.rbnImportItems.TabIndex = 6
        Me.rbnImportItems.TabStop = True
        Me.rbnImportItems.Text = "Artikeldaten importieren"
        Me.rbnImportItems.UseVisualStyleBackColor = True
        '
        'rbnImportAdress
        '
        Me.rbnImportAdress.AutoSize = True
        Me.rbnImportAdress.Enabled = False
        Me.rbnImportAdress.Location = New System.Drawing.Point(11, 41)
        Me.rbnImportAdress.Name = "rbnImportAdress"
        Me.rbnImportAdress.Size = New System.Drawing.Size(138, 17)
        Me.rbnImportAdress.TabIndex = 5
        Me.rbnImportAdress.TabStop = True
        Me.rbnImportAdress.Text = "Adressdaten importieren"
        Me.rbnImportAdress.UseVisualStyleBackColor = True
        '
        'rbnImportOrders
        '
        Me.rbnImportOrders.AutoSize = True
        Me.rbnImportOrders.Location = New System.Drawing.Point(11, 21)
        Me.rbnImportOrders.Name = "rbnImportOrders"
        Me.rbnImportOrders.Size = New System.Drawing.Size(145, 17)
        Me.rbnImportOrders.TabIndex = 4
        Me.rbnImportOrders.TabStop = True
        Me.rbnImportOrders.Text = "Auftragsdaten importieren"
        Me.rbnImportOrders.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.chkArtikelnummer)
        Me.GroupBox6.Controls.Add(Me.rbnManuelPosOnly)
        Me.GroupBox6.Controls.Add(Me.chkCreateStammartikel)
        Me.GroupBox6.Controls.Add(Me.rbnCheckAddManuellePos)
        Me.GroupBox6.Controls.Add(Me.rbnStammArtikelOnly)
        Me.GroupBox6.Location = New System.Drawing.Point(422, 6)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(462, 129)
        Me.GroupBox6.TabIndex = 6
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Einstellungen Auftragspositionen"
        '
        'chkArtikelnummer
        '
        Me.chkArtikelnummer.AutoSize = True
        Me.chkArtikelnummer.Location = New System.Drawing.Point(38, 40)
        Me.chkArtikelnummer.Name = "chkArtikelnummer"
        Me.chkArtikelnummer.Size = New System.Drawing.Size(234, 17)
        Me.chkArtikelnummer.TabIndex = 15
        Me.chkArtikelnummer.Text = "Artikelnummern / Matchcodes vorher prüfen"
        Me.chkArtikelnummer.UseVisualStyleBackColor = True
        '
        'rbnManuelPosOnly
        '
        Me.rbnManuelPosOnly.AutoSize = True
        Me.rbnManuelPosOnly.Location = New System.Drawing.Point(19, 83)
        Me.rbnManuelPosOnly.Name = "rbnManuelPosOnly"
        Me.rbnManuelPosOnly.Size = New System.Drawing.Size(193, 17)
        Me.rbnManuelPosOnly.TabIndex = 13
        Me.rbnManuelPosOnly.Text = "nur manuelle Positionen verwenden"
        Me.rbnManuelPosOnly.UseVisualStyleBackColor = True
        '
        'chkCreateStammartikel
        '
        Me.chkCreateStammartikel.AutoSize = True
        Me.chkCreateStammartikel.Enabled = False
        Me.chkCreateStammartikel.Location = New System.Drawing.Point(38, 60)
        Me.chkCreateStammartikel.Name = "chkCreateStammartikel"
        Me.chkCreateStammartikel.Size = New System.Drawing.Size(171, 17)
        Me.chkCreateStammartikel.TabIndex = 12
        Me.chkCreateStammartikel.Text = "fehlende Stammartikel anlegen"
        Me.chkCreateStammartikel.UseVisualStyleBackColor = True
        '
        'rbnCheckAddManuellePos
        '
        Me.rbnCheckAddManuellePos.AutoSize = True
        Me.rbnCheckAddManuellePos.Location = New System.Drawing.Point(19, 106)
        Me.rbnCheckAddManuellePos.Name = "rbnCheckAddManuellePos"
        Me.rbnCheckAddManuellePos.Size = New System.Drawing.Size(307, 17)
        Me.rbnCheckAddManuellePos.TabIndex = 1
        Me.rbnCheckAddManuellePos.Text = "bei fehlendem Stammartikel manuelle Positionen verwenden"
        Me.rbnCheckAddManuellePos.UseVisualStyleBackColor = True
        '
        'rbnStammArtikelOnly
        '
        Me.rbnStammArtikelOnly.AutoSize = True
        Me.rbnStammArtikelOnly.Location = New System.Drawing.Point(19, 20)
        Me.rbnStammArtikelOnly.Name = "rbnStammArtikelOnly"
        Me.rbnStammArtikelOnly.Size = New System.Drawing.Size(207, 17)
        Me.rbnStammArtikelOnly.TabIndex = 0
        Me.rbnStammArtikelOnly.Text = "nur Stammartikelpositionen verwenden"
        Me.rbnStammArtikelOnly.UseVisualStyleBackColor = True
        '
        'grpEinstellungKundendaten
        '
        Me.grpEinstellungKundendaten.Controls.Add(Me.cmbVersand)
        Me.grpEinstellungKundendaten.Controls.Add(Me.Label10)
        Me.grpEinstellungKundendaten.Controls.Add(Me.cmbKundengruppe)
        Me.grpEinstellungKundendaten.Controls.Add(Me.Label9)
        Me.grpEinstellungKundendaten.Controls.Add(Me.cmbBranche)
        Me.grpEinstellungKundendaten.Controls.Add(Me.Label8)
        Me.grpEinstellungKundendaten.Controls.Add(Me.cmbClientZahlungshinweise)
        Me.grpEinstellungKundendaten.Controls.Add(Me.Label7)
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkUpdateClient)
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkCreateClient)
        Me.grpEinstellungKundendaten.Location = New System.Drawing.Point(422, 138)
        Me.grpEinstellungKundendaten.Name = "grpEinstellungKundendaten"
        Me.grpEinstellungKundendaten.Size = New System.Drawing.Size(462, 196)
        Me.grpEinstellungKundendaten.TabIndex = 5
        Me.grpEinstellungKundendaten.TabStop = False
        Me.grpEinstellungKundendaten.Text = "Einstellung Kundendaten"
        Me.grpEinstellungKundendaten.Visible = False
        '
        'cmbVersand
        '
        Me.cmbVersand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVersand.FormattingEnabled = True
        Me.cmbVersand.Location = New System.Drawing.Point(116, 132)
        Me.cmbVersand.Name = "cmbVersand"
        Me.cmbVersand.Size = New System.Drawing.Size(190, 21)
        Me.cmbVersand.TabIndex = 43
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(64, 136)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(46, 13)
        Me.Label10.TabIndex = 42
        Me.Label10.Text = "Versand"
        '
        'cmbKundengruppe
        '
        Me.cmbKundengruppe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKundengruppe.FormattingEnabled = True
        Me.cmbKundengruppe.Location = New System.Drawing.Point(116, 163)
        Me.cmbKundengruppe.Name = "cmbKundengruppe"
        Me.cmbKundengruppe.Size = New System.Drawing.Size(190, 21)
        Me.cmbKundengruppe.TabIndex = 41
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(35, 166)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(77, 13)
        Me.Label9.TabIndex = 40
        Me.Label9.Text = "Kundengruppe"
        '
        'cmbBranche
        '
        Me.cmbBranche.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBranche.FormattingEnabled = True
        Me.cmbBranche.Location = New System.Drawing.Point(116, 102)
        Me.cmbBranche.Name = "cmbBranche"
        Me.cmbBranche.Size = New System.Drawing.Size(121, 21)
        Me.cmbBranche.TabIndex = 39
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(63, 105)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 13)
        Me.Label8.TabIndex = 38
        Me.Label8.Text = "Branche"
        '
        'cmbClientZahlungshinweise
        '
        Me.cmbClientZahlungshinweise.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClientZahlungshinweise.FormattingEnabled = True
        Me.cmbClientZahlungshinweise.Location = New System.Drawing.Point(116, 72)
        Me.cmbClientZahlungshinweise.Name = "cmbClientZahlungshinweise"
        Me.cmbClientZahlungshinweise.Size = New System.Drawing.Size(121, 21)
        Me.cmbClientZahlungshinweise.TabIndex = 37
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(18, 75)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(92, 13)
        Me.Label7.TabIndex = 36
        Me.Label7.Text = "Zahlungshinweise"
        '
        'chkUpdateClient
        '
        Me.chkUpdateClient.AutoSize = True
        Me.chkUpdateClient.Location = New System.Drawing.Point(19, 43)
        Me.chkUpdateClient.Name = "chkUpdateClient"
        Me.chkUpdateClient.Size = New System.Drawing.Size(148, 17)
        Me.chkUpdateClient.TabIndex = 4
        Me.chkUpdateClient.Text = "Kundenadressen updaten"
        Me.chkUpdateClient.UseVisualStyleBackColor = True
        '
        'chkCreateClient
        '
        Me.chkCreateClient.AutoSize = True
        Me.chkCreateClient.Location = New System.Drawing.Point(19, 20)
        Me.chkCreateClient.Name = "chkCreateClient"
        Me.chkCreateClient.Size = New System.Drawing.Size(191, 17)
        Me.chkCreateClient.TabIndex = 3
        Me.chkCreateClient.Text = "fehlende Kundenadressen anlegen"
        Me.chkCreateClient.UseVisualStyleBackColor = True
        '
        'grpMandant
        '
        Me.grpMandant.Controls.Add(Me.cmbLexwareDatabase)
        Me.grpMandant.Location = New System.Drawing.Point(8, 6)
        Me.grpMandant.Name = "grpMandant"
        Me.grpMandant.Size = New System.Drawing.Size(408, 53)
        Me.grpMandant.TabIndex = 3
        Me.grpMandant.TabStop = False
        Me.grpMandant.Text = "Lexwaremandant wählen"
        '
        'cmbLexwareDatabase
        '
        Me.cmbLexwareDatabase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLexwareDatabase.FormattingEnabled = True
        Me.cmbLexwareDatabase.Location = New System.Drawing.Point(16, 19)
        Me.cmbLexwareDatabase.Name = "cmbLexwareDatabase"
        Me.cmbLexwareDatabase.Size = New System.Drawing.Size(374, 21)
        Me.cmbLexwareDatabase.TabIndex = 1
        '
        'grpFolder
        '
        Me.grpFolder.Controls.Add(Me.Label3)
        Me.grpFolder.Controls.Add(Me.cmdBrowseOutput)
        Me.grpFolder.Controls.Add(Me.txtOutput)
        Me.grpFolder.Controls.Add(Me.Label4)
        Me.grpFolder.Controls.Add(Me.cmdBrowseInput)
        Me.grpFolder.Controls.Add(Me.txtInput)
        Me.grpFolder.Location = New System.Drawing.Point(8, 65)
        Me.grpFolder.Name = "grpFolder"
        Me.grpFolder.Size = New System.Drawing.Size(408, 113)
        Me.grpFolder.TabIndex = 2
        Me.grpFolder.TabStop = False
        Me.grpFolder.Text = "Pfade und Dateien"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 65)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Ablageverzeichnis:"
        '
        'cmdBrowseOutput
        '
        Me.cmdBrowseOutput.Location = New System.Drawing.Point(363, 80)
        Me.cmdBrowseOutput.Name = "cmdBrowseOutput"
        Me.cmdBrowseOutput.Size = New System.Drawing.Size(27, 20)
        Me.cmdBrowseOutput.TabIndex = 10
        Me.cmdBrowseOutput.Text = "..."
        Me.cmdBrowseOutput.UseVisualStyleBackColor = True
        '
        'txtOutput
        '
        Me.txtOutput.Location = New System.Drawing.Point(11, 81)
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.Size = New System.Drawing.Size(346, 20)
        Me.txtOutput.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(92, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Importverzeichnis:"
        '
        'cmdBrowseInput
        '
        Me.cmdBrowseInput.Location = New System.Drawing.Point(363, 36)
        Me.cmdBrowseInput.Name = "cmdBrowseInput"
        Me.cmdBrowseInput.Size = New System.Drawing.Size(27, 20)
        Me.cmdBrowseInput.TabIndex = 7
        Me.cmdBrowseInput.Text = "..."
        Me.cmdBrowseInput.UseVisualStyleBackColor = True
        '
        'txtInput
        '
        Me.txtInput.Location = New System.Drawing.Point(11, 37)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(346, 20)
        Me.txtInput.TabIndex = 6
        '
        'TabControl1
        '
        Me.TabControl1.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(900, 369)
        Me.TabControl1.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.TabControl1.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.White
        Me.TabPage3.Controls.Add(Me.GroupBox2)
        Me.TabPage3.Location = New System.Drawing.Point(4, 25)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(892, 340)
        Me.TabPage3.TabIndex = 9
        Me.TabPage3.Text = "Artikeldaten"
        '
        'ChkEDIArtikelNrOnly
        '
        Me.ChkEDIArtikelNrOnly.AutoSize = True
        Me.ChkEDIArtikelNrOnly.Location = New System.Drawing.Point(12, 206)
        Me.ChkEDIArtikelNrOnly.Name = "ChkEDIArtikelNrOnly"
        Me.ChkEDIArtikelNrOnly.Size = New System.Drawing.Size(192, 17)
        Me.ChkEDIArtikelNrOnly.TabIndex = 62
        Me.ChkEDIArtikelNrOnly.Text = "nur nach Artikelnummer abgleichen"
        Me.ChkEDIArtikelNrOnly.UseVisualStyleBackColor = True
        '
        'frmSettingsEDI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Linen
        Me.ClientSize = New System.Drawing.Size(900, 400)
        Me.Controls.Add(Me.btnSaveNew)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.TabControl1)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmSettingsEDI"
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage1.ResumeLayout(False)
        Me.grpProfile.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.grpEinstellungKundendaten.ResumeLayout(False)
        Me.grpEinstellungKundendaten.PerformLayout()
        Me.grpMandant.ResumeLayout(False)
        Me.grpFolder.ResumeLayout(False)
        Me.grpFolder.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
