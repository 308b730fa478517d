<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettingsEDI
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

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

    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnSaveNew As System.Windows.Forms.Button
    Friend WithEvents fbdFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FileSystemWatcher As System.IO.FileSystemWatcher
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnImportItems As System.Windows.Forms.RadioButton
    Friend WithEvents rbnImportAdress As System.Windows.Forms.RadioButton
    Friend WithEvents rbnImportOrders As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnManuelPosOnly As System.Windows.Forms.RadioButton
    Friend WithEvents chkCreateStammartikel As System.Windows.Forms.CheckBox
    Friend WithEvents rbnCheckAddManuellePos As System.Windows.Forms.RadioButton
    Friend WithEvents rbnStammArtikelOnly As System.Windows.Forms.RadioButton
    Friend WithEvents grpEinstellungKundendaten As System.Windows.Forms.GroupBox
    Friend WithEvents chkUpdateClient As System.Windows.Forms.CheckBox
    Friend WithEvents chkCreateClient As System.Windows.Forms.CheckBox
    Friend WithEvents grpMandant As System.Windows.Forms.GroupBox
    Friend WithEvents cmbLexwareDatabase As System.Windows.Forms.ComboBox
    Friend WithEvents grpFolder As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdBrowseOutput As System.Windows.Forms.Button
    Friend WithEvents txtOutput As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdBrowseInput As System.Windows.Forms.Button
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkLagerbuchung As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbDebit As System.Windows.Forms.ComboBox
    Friend WithEvents chkDebit As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents btnRename As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnLaden As System.Windows.Forms.Button
    Friend WithEvents grpProfile As System.Windows.Forms.GroupBox
    Friend WithEvents lstProfile As System.Windows.Forms.ListBox
    Friend WithEvents cmbVersand As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmbKundengruppe As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmbBranche As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbClientZahlungshinweise As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkArtikelnummer As System.Windows.Forms.CheckBox
    Friend WithEvents chkClientNoDefault As System.Windows.Forms.CheckBox
    Friend WithEvents cmbClientNoDefault As System.Windows.Forms.ComboBox
    Friend WithEvents chkFreifeldGLNRG As System.Windows.Forms.CheckBox
    Friend WithEvents cmbFreifeldGLNRG As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents chkFreifeldGLNWEE As System.Windows.Forms.CheckBox
    Friend WithEvents cmbFreifeldGLNWEE As System.Windows.Forms.ComboBox
    Friend WithEvents chkFreifeldGLNWE As System.Windows.Forms.CheckBox
    Friend WithEvents cmbFreifeldGLNWE As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtGLN As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkVersanddatum As System.Windows.Forms.CheckBox
    Friend WithEvents cmbVersanddatumFreifeld As System.Windows.Forms.ComboBox
    Friend WithEvents chkMarkierung As System.Windows.Forms.CheckBox
    Friend WithEvents cmbMarkierung As System.Windows.Forms.ComboBox
    Friend WithEvents cmbItemNrFreifeld As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemNrFreifeld As System.Windows.Forms.CheckBox
    Friend WithEvents chkImportdate As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemDescription As System.Windows.Forms.CheckBox
    Friend WithEvents chkPreiseausLexware As System.Windows.Forms.CheckBox
    Friend WithEvents chkArtikelZusammenfassen As System.Windows.Forms.CheckBox
    Friend WithEvents cmbStandardbearbeiter As System.Windows.Forms.ComboBox
    Friend WithEvents chkStandardbearbeiter As System.Windows.Forms.CheckBox
    Friend WithEvents chkEDIAbsender As System.Windows.Forms.CheckBox
    Friend WithEvents cmbEDIAbsenderFF As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemPosNr As System.Windows.Forms.CheckBox
    Friend WithEvents cmbRFFAFF As System.Windows.Forms.ComboBox
    Friend WithEvents chkRFFAFF As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderACDzusammenfassen As System.Windows.Forms.CheckBox
    Friend WithEvents chkdescrmischen As System.Windows.Forms.CheckBox
    Friend WithEvents chkbestellnr As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkKontakt As System.Windows.Forms.CheckBox
    Friend WithEvents cmbSammelbestellnummer As System.Windows.Forms.ComboBox
    Friend WithEvents chkSammelbestellnummer As System.Windows.Forms.CheckBox
    Friend WithEvents chkEDIExportBearbeiter As System.Windows.Forms.CheckBox
    Friend WithEvents chkKundengruppe As CheckBox
    Friend WithEvents clbKundengruppe As CheckedListBox
    Friend WithEvents chkNoAnschriftInKoptext As CheckBox
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents cmbEDIDaticodierung As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents CheckAuftragsartwählbar As CheckBox
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents ChkPositionMitCharge As CheckBox
    Friend WithEvents ChkImportAsNotiz As CheckBox
    Friend WithEvents chkMarkierungX As CheckBox
    Friend WithEvents ChkEDIArtikelNrOnly As CheckBox
End Class
