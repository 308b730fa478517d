<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.EinstellungenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FehlerAnzeigenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SonstigesAnzeigenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InformationenAnzeigenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ErfolgeAnzeigenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.BestellanfragenGenerierenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SupervisorpasswortToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlPage = New System.Windows.Forms.Panel()
        Me.barFiles = New System.Windows.Forms.ProgressBar()
        Me.barLines = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EinstellungenToolStripMenuItem, Me.ImportToolStripMenuItem, Me.ExportToolStripMenuItem, Me.LogToolStripMenuItem, Me.ExtrasToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(901, 24)
        Me.EinstellungenToolStripMenuItem.Name = "EinstellungenToolStripMenuItem"
        Me.EinstellungenToolStripMenuItem.Text = "Einstellungen"
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Text = "Import"
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Text = "Export"
        Me.LogToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FehlerAnzeigenToolStripMenuItem, Me.SonstigesAnzeigenToolStripMenuItem, Me.InformationenAnzeigenToolStripMenuItem, Me.ErfolgeAnzeigenToolStripMenuItem})
        Me.LogToolStripMenuItem.Name = "LogToolStripMenuItem"
        Me.LogToolStripMenuItem.Text = "Protokoll"
        Me.FehlerAnzeigenToolStripMenuItem.Checked = True
        Me.FehlerAnzeigenToolStripMenuItem.CheckOnClick = True
        Me.FehlerAnzeigenToolStripMenuItem.Name = "FehlerAnzeigenToolStripMenuItem"
        Me.FehlerAnzeigenToolStripMenuItem.Text = "Fehler anzeigen"
        Me.SonstigesAnzeigenToolStripMenuItem.Checked = True
        Me.SonstigesAnzeigenToolStripMenuItem.CheckOnClick = True
        Me.SonstigesAnzeigenToolStripMenuItem.Name = "SonstigesAnzeigenToolStripMenuItem"
        Me.SonstigesAnzeigenToolStripMenuItem.Text = "Sonstiges anzeigen"
        Me.InformationenAnzeigenToolStripMenuItem.Checked = True
        Me.InformationenAnzeigenToolStripMenuItem.CheckOnClick = True
        Me.InformationenAnzeigenToolStripMenuItem.Name = "InformationenAnzeigenToolStripMenuItem"
        Me.InformationenAnzeigenToolStripMenuItem.Text = "Informationen anzeigen"
        Me.ErfolgeAnzeigenToolStripMenuItem.Checked = True
        Me.ErfolgeAnzeigenToolStripMenuItem.CheckOnClick = True
        Me.ErfolgeAnzeigenToolStripMenuItem.Name = "ErfolgeAnzeigenToolStripMenuItem"
        Me.ErfolgeAnzeigenToolStripMenuItem.Text = "Erfolge anzeigen"
        Me.ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BestellanfragenGenerierenToolStripMenuItem, Me.SupervisorpasswortToolStripMenuItem})
        Me.ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        Me.ExtrasToolStripMenuItem.Text = "Extras"
        Me.BestellanfragenGenerierenToolStripMenuItem.Name = "BestellanfragenGenerierenToolStripMenuItem"
        Me.BestellanfragenGenerierenToolStripMenuItem.Text = "Bestellanfragen generieren"
        Me.BestellanfragenGenerierenToolStripMenuItem.Visible = False
        Me.SupervisorpasswortToolStripMenuItem.Name = "SupervisorpasswortToolStripMenuItem"
        Me.SupervisorpasswortToolStripMenuItem.Text = "Lexware Supervisorpasswort..."
        '
        'pnlPage
        '
        Me.pnlPage.Location = New System.Drawing.Point(0, 24)
        Me.pnlPage.Name = "pnlPage"
        Me.pnlPage.Size = New System.Drawing.Size(901, 400)
        '
        'barFiles
        '
        Me.barFiles.Location = New System.Drawing.Point(4, 428)
        Me.barFiles.Name = "barFiles"
        Me.barFiles.Size = New System.Drawing.Size(893, 10)
        Me.barFiles.Visible = False
        '
        'barLines
        '
        Me.barLines.Location = New System.Drawing.Point(4, 440)
        Me.barLines.Name = "barLines"
        Me.barLines.Size = New System.Drawing.Size(893, 10)
        Me.barLines.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(4, 452)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(893, 18)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(901, 472)
        Me.Controls.Add(Me.pnlPage)
        Me.Controls.Add(Me.barFiles)
        Me.Controls.Add(Me.barLines)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "RenriRel"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents EinstellungenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FehlerAnzeigenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SonstigesAnzeigenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InformationenAnzeigenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ErfolgeAnzeigenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtrasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BestellanfragenGenerierenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SupervisorpasswortToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pnlPage As System.Windows.Forms.Panel
    Friend WithEvents barFiles As System.Windows.Forms.ProgressBar
    Friend WithEvents barLines As System.Windows.Forms.ProgressBar
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
