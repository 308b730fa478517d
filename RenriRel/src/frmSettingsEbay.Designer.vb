<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettingsEbay
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnSaveNew As System.Windows.Forms.Button
    Friend WithEvents fbdFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FileSystemWatcher As System.IO.FileSystemWatcher
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmb_Standardsteueer As System.Windows.Forms.ComboBox
    Friend WithEvents cmb_brutto_netto As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnManuelPosOnly As System.Windows.Forms.RadioButton
    Friend WithEvents chkCreateStammartikel As System.Windows.Forms.CheckBox
    Friend WithEvents rbnCheckAddManuellePos As System.Windows.Forms.RadioButton
    Friend WithEvents rbnStammArtikelOnly As System.Windows.Forms.RadioButton
    Friend WithEvents grpEinstellungKundendaten As System.Windows.Forms.GroupBox
    Friend WithEvents chkCreateClient As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents rdOrderExRow As System.Windows.Forms.RadioButton
    Friend WithEvents rdOrderExOne As System.Windows.Forms.RadioButton
    Friend WithEvents grpMandant As System.Windows.Forms.GroupBox
    Friend WithEvents cmbLexwareDatabase As System.Windows.Forms.ComboBox
    Friend WithEvents grpFolder As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdBrowseOutput As System.Windows.Forms.Button
    Friend WithEvents txtOutput As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdBrowseInput As System.Windows.Forms.Button
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabKundendaten As System.Windows.Forms.TabPage
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents btnRename As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnLaden As System.Windows.Forms.Button
    Friend WithEvents grpProfile As System.Windows.Forms.GroupBox
    Friend WithEvents lstProfile As System.Windows.Forms.ListBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbImportAbZeile As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbItemNo As System.Windows.Forms.ComboBox
    Friend WithEvents chkQty As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemNo As System.Windows.Forms.CheckBox
    Friend WithEvents txtClientNoStatic As System.Windows.Forms.TextBox
    Friend WithEvents cmbQty As System.Windows.Forms.ComboBox
    Friend WithEvents cmbArtikelabstand As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkOrdersZusammenfassen As System.Windows.Forms.CheckBox
    Friend WithEvents grpAnschrift As System.Windows.Forms.GroupBox
    Friend WithEvents chkWeb As System.Windows.Forms.CheckBox
    Friend WithEvents chkEmail As System.Windows.Forms.CheckBox
    Friend WithEvents chkFax As System.Windows.Forms.CheckBox
    Friend WithEvents chkTel3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrt As System.Windows.Forms.CheckBox
    Friend WithEvents chkHausnummer As System.Windows.Forms.CheckBox
    Friend WithEvents chkStrasse As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnsprech As System.Windows.Forms.CheckBox
    Friend WithEvents chkZusatz As System.Windows.Forms.CheckBox
    Friend WithEvents chkVorname As System.Windows.Forms.CheckBox
    Friend WithEvents chkName As System.Windows.Forms.CheckBox
    Friend WithEvents chkFirma As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnrede As System.Windows.Forms.CheckBox
    Friend WithEvents cmbWeb As System.Windows.Forms.ComboBox
    Friend WithEvents cmbEmail As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFax As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbLand As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPLZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrt As System.Windows.Forms.ComboBox
    Friend WithEvents cmbHausnummer As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStrasse As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAnsprech As System.Windows.Forms.ComboBox
    Friend WithEvents cmbZusatz As System.Windows.Forms.ComboBox
    Friend WithEvents cmbVorname As System.Windows.Forms.ComboBox
    Friend WithEvents cmbName As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFirma As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAnrede As System.Windows.Forms.ComboBox
    Friend WithEvents chkTel2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkTel1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkLand As System.Windows.Forms.CheckBox
    Friend WithEvents chkPLZ As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkSteuerbarUmsatz As System.Windows.Forms.CheckBox
    Friend WithEvents cmbClientZahlungshinweise As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbKundengruppe As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cmbBranche As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbVersand As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents chkLieferanschrift As System.Windows.Forms.CheckBox
    Friend WithEvents cmbMobil As System.Windows.Forms.ComboBox
    Friend WithEvents chkMobil As System.Windows.Forms.CheckBox
    Friend WithEvents cmbemail2 As System.Windows.Forms.ComboBox
    Friend WithEvents chkemail2 As System.Windows.Forms.CheckBox
    Friend WithEvents pnlAdrZeile1 As System.Windows.Forms.Panel
    Friend WithEvents cmbAnredeZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFirmaZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbNameZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbVornameZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbZusatzZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAnsprechZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbStrasseZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbHausnummerZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrtZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPLZZ As System.Windows.Forms.ComboBox
    Friend WithEvents pnlAdrZeile2 As System.Windows.Forms.Panel
    Friend WithEvents cmbLandZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel1Z As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel2Z As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTel3Z As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMobilZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbFaxZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbEmailZ As System.Windows.Forms.ComboBox
    Friend WithEvents cmbEmail2Z As System.Windows.Forms.ComboBox
    Friend WithEvents cmbWebZ As System.Windows.Forms.ComboBox
    Friend WithEvents rbnImportItems As System.Windows.Forms.RadioButton
    Friend WithEvents rbnImportAdress As System.Windows.Forms.RadioButton
    Friend WithEvents rbnImportOrders As System.Windows.Forms.RadioButton
    Friend WithEvents cmbClientNo As System.Windows.Forms.ComboBox
    Friend WithEvents cmbClientNoZ As System.Windows.Forms.ComboBox
    Friend WithEvents chkClientNo As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents rbnKundendatenVerwenden As System.Windows.Forms.RadioButton
    Friend WithEvents rbnClientNoStatic As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbItemBezeichnung As System.Windows.Forms.ComboBox
    Friend WithEvents cmbItemBeschreibung As System.Windows.Forms.ComboBox
    Friend WithEvents cmbItemMatchcode As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemMatchcode As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemBeschreibung As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemBezeichnung As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbItemSteuer As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemSteuer As System.Windows.Forms.CheckBox
    Friend WithEvents cmbItemNrFreifeld As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemNrFreifeld As System.Windows.Forms.CheckBox
    Friend WithEvents cmbItemEinzelpreis As System.Windows.Forms.ComboBox
    Friend WithEvents chkItemEinzelpreis As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents chkOrdersLieferInBeschreibung As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderDate As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderDateL As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderDate As System.Windows.Forms.ComboBox
    Friend WithEvents chkLieferAdrAsKdLieferadr As System.Windows.Forms.CheckBox
    Friend WithEvents btnImport As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkUpdateClient As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPreisePro As System.Windows.Forms.ComboBox
    Friend WithEvents chkQtyGift As System.Windows.Forms.CheckBox
    Friend WithEvents cmbQtyGift As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderNumberL As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderNumber As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderNumber As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfoL As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderInfo As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo As System.Windows.Forms.ComboBox
    Friend WithEvents pnlAuftragsangaben As System.Windows.Forms.Panel
    Friend WithEvents chkOrderID As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderID As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderIDL As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderInfo3 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo3 As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderInfo2 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfo3L As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfo2L As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox13 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbCSVType As System.Windows.Forms.ComboBox
    Friend WithEvents chkArtikelnummer As System.Windows.Forms.CheckBox
    Friend WithEvents chkKundennummer As System.Windows.Forms.CheckBox
    Friend WithEvents chkArtikelbestand As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemBeschreibungNeverFilled As System.Windows.Forms.CheckBox
    Friend WithEvents chkOrderInfo6 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo6 As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderInfo5 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo5 As System.Windows.Forms.ComboBox
    Friend WithEvents chkOrderInfo4 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbOrderInfo4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfo6L As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfo5L As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOrderInfo4L As System.Windows.Forms.ComboBox
    Friend WithEvents cmbZusammenfassen As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPayment As System.Windows.Forms.ComboBox
    Friend WithEvents chkZahlmethod As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPaymentL As System.Windows.Forms.ComboBox
    Friend WithEvents cmbNL As System.Windows.Forms.ComboBox
    Friend WithEvents chkNL As System.Windows.Forms.CheckBox
    Friend WithEvents txtNLBezeichnung As System.Windows.Forms.TextBox
    Friend WithEvents cmbNLL As System.Windows.Forms.ComboBox
    Friend WithEvents cmbText1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmbText1ToFreifeld As System.Windows.Forms.ComboBox
    Friend WithEvents chkFreifeldText1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkItemBeschreibungMischenChk As System.Windows.Forms.CheckBox
    Friend WithEvents cmbLieferdatum As System.Windows.Forms.ComboBox
    Friend WithEvents chkLieferdatum As System.Windows.Forms.CheckBox

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fbdFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.FileSystemWatcher = New System.IO.FileSystemWatcher()
        Me.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnSaveNew = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabKundendaten = New System.Windows.Forms.TabPage()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.grpMandant = New System.Windows.Forms.GroupBox()
        Me.cmbLexwareDatabase = New System.Windows.Forms.ComboBox()
        Me.grpFolder = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.cmdBrowseInput = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtOutput = New System.Windows.Forms.TextBox()
        Me.cmdBrowseOutput = New System.Windows.Forms.Button()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.cmbCSVType = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbImportAbZeile = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rbnImportOrders = New System.Windows.Forms.RadioButton()
        Me.rbnImportAdress = New System.Windows.Forms.RadioButton()
        Me.rbnImportItems = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rdOrderExOne = New System.Windows.Forms.RadioButton()
        Me.rdOrderExRow = New System.Windows.Forms.RadioButton()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.rbnStammArtikelOnly = New System.Windows.Forms.RadioButton()
        Me.rbnManuelPosOnly = New System.Windows.Forms.RadioButton()
        Me.rbnCheckAddManuellePos = New System.Windows.Forms.RadioButton()
        Me.chkCreateStammartikel = New System.Windows.Forms.CheckBox()
        Me.chkArtikelnummer = New System.Windows.Forms.CheckBox()
        Me.chkArtikelbestand = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmb_Standardsteueer = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmb_brutto_netto = New System.Windows.Forms.ComboBox()
        Me.chkSteuerbarUmsatz = New System.Windows.Forms.CheckBox()
        Me.grpAnschrift = New System.Windows.Forms.GroupBox()
        Me.pnlAdrZeile1 = New System.Windows.Forms.Panel()
        Me.pnlAdrZeile2 = New System.Windows.Forms.Panel()
        Me.chkAnrede = New System.Windows.Forms.CheckBox()
        Me.cmbAnrede = New System.Windows.Forms.ComboBox()
        Me.cmbAnredeZ = New System.Windows.Forms.ComboBox()
        Me.chkFirma = New System.Windows.Forms.CheckBox()
        Me.cmbFirma = New System.Windows.Forms.ComboBox()
        Me.cmbFirmaZ = New System.Windows.Forms.ComboBox()
        Me.chkName = New System.Windows.Forms.CheckBox()
        Me.cmbName = New System.Windows.Forms.ComboBox()
        Me.cmbNameZ = New System.Windows.Forms.ComboBox()
        Me.chkVorname = New System.Windows.Forms.CheckBox()
        Me.cmbVorname = New System.Windows.Forms.ComboBox()
        Me.cmbVornameZ = New System.Windows.Forms.ComboBox()
        Me.chkZusatz = New System.Windows.Forms.CheckBox()
        Me.cmbZusatz = New System.Windows.Forms.ComboBox()
        Me.cmbZusatzZ = New System.Windows.Forms.ComboBox()
        Me.chkAnsprech = New System.Windows.Forms.CheckBox()
        Me.cmbAnsprech = New System.Windows.Forms.ComboBox()
        Me.cmbAnsprechZ = New System.Windows.Forms.ComboBox()
        Me.chkStrasse = New System.Windows.Forms.CheckBox()
        Me.cmbStrasse = New System.Windows.Forms.ComboBox()
        Me.cmbStrasseZ = New System.Windows.Forms.ComboBox()
        Me.chkHausnummer = New System.Windows.Forms.CheckBox()
        Me.cmbHausnummer = New System.Windows.Forms.ComboBox()
        Me.cmbHausnummerZ = New System.Windows.Forms.ComboBox()
        Me.chkOrt = New System.Windows.Forms.CheckBox()
        Me.cmbOrt = New System.Windows.Forms.ComboBox()
        Me.cmbOrtZ = New System.Windows.Forms.ComboBox()
        Me.chkPLZ = New System.Windows.Forms.CheckBox()
        Me.cmbPLZ = New System.Windows.Forms.ComboBox()
        Me.cmbPLZZ = New System.Windows.Forms.ComboBox()
        Me.chkLand = New System.Windows.Forms.CheckBox()
        Me.cmbLand = New System.Windows.Forms.ComboBox()
        Me.cmbLandZ = New System.Windows.Forms.ComboBox()
        Me.chkTel1 = New System.Windows.Forms.CheckBox()
        Me.cmbTel1 = New System.Windows.Forms.ComboBox()
        Me.cmbTel1Z = New System.Windows.Forms.ComboBox()
        Me.chkTel2 = New System.Windows.Forms.CheckBox()
        Me.cmbTel2 = New System.Windows.Forms.ComboBox()
        Me.cmbTel2Z = New System.Windows.Forms.ComboBox()
        Me.chkTel3 = New System.Windows.Forms.CheckBox()
        Me.cmbTel3 = New System.Windows.Forms.ComboBox()
        Me.cmbTel3Z = New System.Windows.Forms.ComboBox()
        Me.chkMobil = New System.Windows.Forms.CheckBox()
        Me.cmbMobil = New System.Windows.Forms.ComboBox()
        Me.cmbMobilZ = New System.Windows.Forms.ComboBox()
        Me.chkFax = New System.Windows.Forms.CheckBox()
        Me.cmbFax = New System.Windows.Forms.ComboBox()
        Me.cmbFaxZ = New System.Windows.Forms.ComboBox()
        Me.chkEmail = New System.Windows.Forms.CheckBox()
        Me.cmbEmail = New System.Windows.Forms.ComboBox()
        Me.cmbEmailZ = New System.Windows.Forms.ComboBox()
        Me.chkemail2 = New System.Windows.Forms.CheckBox()
        Me.cmbemail2 = New System.Windows.Forms.ComboBox()
        Me.cmbEmail2Z = New System.Windows.Forms.ComboBox()
        Me.chkWeb = New System.Windows.Forms.CheckBox()
        Me.cmbWeb = New System.Windows.Forms.ComboBox()
        Me.cmbWebZ = New System.Windows.Forms.ComboBox()
        Me.chkClientNo = New System.Windows.Forms.CheckBox()
        Me.cmbClientNo = New System.Windows.Forms.ComboBox()
        Me.cmbClientNoZ = New System.Windows.Forms.ComboBox()
        Me.chkFreifeldText1 = New System.Windows.Forms.CheckBox()
        Me.cmbText1 = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cmbText1ToFreifeld = New System.Windows.Forms.ComboBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.rbnKundendatenVerwenden = New System.Windows.Forms.RadioButton()
        Me.rbnClientNoStatic = New System.Windows.Forms.RadioButton()
        Me.txtClientNoStatic = New System.Windows.Forms.TextBox()
        Me.chkKundennummer = New System.Windows.Forms.CheckBox()
        Me.grpEinstellungKundendaten = New System.Windows.Forms.GroupBox()
        Me.chkCreateClient = New System.Windows.Forms.CheckBox()
        Me.chkUpdateClient = New System.Windows.Forms.CheckBox()
        Me.chkLieferanschrift = New System.Windows.Forms.CheckBox()
        Me.chkLieferAdrAsKdLieferadr = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbClientZahlungshinweise = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbBranche = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbKundengruppe = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cmbVersand = New System.Windows.Forms.ComboBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkItemNo = New System.Windows.Forms.CheckBox()
        Me.cmbItemNo = New System.Windows.Forms.ComboBox()
        Me.chkQty = New System.Windows.Forms.CheckBox()
        Me.cmbQty = New System.Windows.Forms.ComboBox()
        Me.chkQtyGift = New System.Windows.Forms.CheckBox()
        Me.cmbQtyGift = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbArtikelabstand = New System.Windows.Forms.ComboBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.chkItemMatchcode = New System.Windows.Forms.CheckBox()
        Me.cmbItemMatchcode = New System.Windows.Forms.ComboBox()
        Me.chkItemBezeichnung = New System.Windows.Forms.CheckBox()
        Me.cmbItemBezeichnung = New System.Windows.Forms.ComboBox()
        Me.chkItemBeschreibung = New System.Windows.Forms.CheckBox()
        Me.cmbItemBeschreibung = New System.Windows.Forms.ComboBox()
        Me.chkItemBeschreibungNeverFilled = New System.Windows.Forms.CheckBox()
        Me.chkItemBeschreibungMischenChk = New System.Windows.Forms.CheckBox()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.chkItemEinzelpreis = New System.Windows.Forms.CheckBox()
        Me.cmbItemEinzelpreis = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.cmbPreisePro = New System.Windows.Forms.ComboBox()
        Me.chkItemSteuer = New System.Windows.Forms.CheckBox()
        Me.cmbItemSteuer = New System.Windows.Forms.ComboBox()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.chkItemNrFreifeld = New System.Windows.Forms.CheckBox()
        Me.cmbItemNrFreifeld = New System.Windows.Forms.ComboBox()
        Me.pnlAuftragsangaben = New System.Windows.Forms.Panel()
        Me.chkOrderNumber = New System.Windows.Forms.CheckBox()
        Me.cmbOrderNumber = New System.Windows.Forms.ComboBox()
        Me.cmbOrderNumberL = New System.Windows.Forms.ComboBox()
        Me.chkOrderID = New System.Windows.Forms.CheckBox()
        Me.cmbOrderID = New System.Windows.Forms.ComboBox()
        Me.cmbOrderIDL = New System.Windows.Forms.ComboBox()
        Me.chkOrderDate = New System.Windows.Forms.CheckBox()
        Me.cmbOrderDate = New System.Windows.Forms.ComboBox()
        Me.cmbOrderDateL = New System.Windows.Forms.ComboBox()
        Me.chkLieferdatum = New System.Windows.Forms.CheckBox()
        Me.cmbLieferdatum = New System.Windows.Forms.ComboBox()
        Me.chkZahlmethod = New System.Windows.Forms.CheckBox()
        Me.cmbPayment = New System.Windows.Forms.ComboBox()
        Me.cmbPaymentL = New System.Windows.Forms.ComboBox()
        Me.chkNL = New System.Windows.Forms.CheckBox()
        Me.cmbNL = New System.Windows.Forms.ComboBox()
        Me.cmbNLL = New System.Windows.Forms.ComboBox()
        Me.txtNLBezeichnung = New System.Windows.Forms.TextBox()
        Me.chkOrderInfo = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfoL = New System.Windows.Forms.ComboBox()
        Me.chkOrderInfo2 = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo2 = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfo2L = New System.Windows.Forms.ComboBox()
        Me.chkOrderInfo3 = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo3 = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfo3L = New System.Windows.Forms.ComboBox()
        Me.chkOrderInfo4 = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo4 = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfo4L = New System.Windows.Forms.ComboBox()
        Me.chkOrderInfo5 = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo5 = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfo5L = New System.Windows.Forms.ComboBox()
        Me.chkOrderInfo6 = New System.Windows.Forms.CheckBox()
        Me.cmbOrderInfo6 = New System.Windows.Forms.ComboBox()
        Me.cmbOrderInfo6L = New System.Windows.Forms.ComboBox()
        Me.chkOrdersZusammenfassen = New System.Windows.Forms.CheckBox()
        Me.cmbZusammenfassen = New System.Windows.Forms.ComboBox()
        Me.chkOrdersLieferInBeschreibung = New System.Windows.Forms.CheckBox()
        Me.grpProfile = New System.Windows.Forms.GroupBox()
        Me.lstProfile = New System.Windows.Forms.ListBox()
        Me.btnLaden = New System.Windows.Forms.Button()
        Me.btnImport = New System.Windows.Forms.Button()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.btnRename = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        'FileSystemWatcher
        Me.FileSystemWatcher.Filter = "*.xml"
        Me.FileSystemWatcher.SynchronizingObject = Me
        'OpenFileDialog
        Me.OpenFileDialog.Filter = "Profil (*.xml)|*.xml"
        Me.btnSave.Location = New System.Drawing.Point(746, 373)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(150, 23)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Profil Speichern"
        Me.btnSaveNew.Location = New System.Drawing.Point(590, 373)
        Me.btnSaveNew.Name = "btnSaveNew"
        Me.btnSaveNew.Size = New System.Drawing.Size(150, 23)
        Me.btnSaveNew.TabIndex = 1
        Me.btnSaveNew.Text = "neues Profil anlegen"
        'TabControl1
        Me.TabControl1.Appearance = System.Windows.Forms.TabAppearance.FlatButtons
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabKundendaten)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(900, 369)
        Me.TabControl1.TabIndex = 2
        'TabPage2
        Me.TabPage2.BackColor = System.Drawing.Color.White
        Me.TabPage2.Controls.Add(Me.grpMandant)
        Me.TabPage2.Controls.Add(Me.grpFolder)
        Me.TabPage2.Controls.Add(Me.GroupBox13)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Text = "allg. Einstellungen"
        'TabKundendaten
        Me.TabKundendaten.BackColor = System.Drawing.Color.White
        Me.TabKundendaten.Controls.Add(Me.grpAnschrift)
        Me.TabKundendaten.Controls.Add(Me.GroupBox7)
        Me.TabKundendaten.Controls.Add(Me.grpEinstellungKundendaten)
        Me.TabKundendaten.Controls.Add(Me.GroupBox5)
        Me.TabKundendaten.Name = "TabKundendaten"
        Me.TabKundendaten.Text = "Kundendaten"
        'TabPage4
        Me.TabPage4.BackColor = System.Drawing.Color.White
        Me.TabPage4.Controls.Add(Me.GroupBox4)
        Me.TabPage4.Controls.Add(Me.GroupBox8)
        Me.TabPage4.Controls.Add(Me.GroupBox11)
        Me.TabPage4.Controls.Add(Me.GroupBox12)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Text = "Artikeldaten"
        'TabPage6
        Me.TabPage6.BackColor = System.Drawing.Color.White
        Me.TabPage6.Controls.Add(Me.pnlAuftragsangaben)
        Me.TabPage6.Controls.Add(Me.chkOrdersZusammenfassen)
        Me.TabPage6.Controls.Add(Me.cmbZusammenfassen)
        Me.TabPage6.Controls.Add(Me.chkOrdersLieferInBeschreibung)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Text = "Auftragsdaten"
        'TabPage1
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.grpProfile)
        Me.TabPage1.Controls.Add(Me.btnLaden)
        Me.TabPage1.Controls.Add(Me.btnImport)
        Me.TabPage1.Controls.Add(Me.btnExport)
        Me.TabPage1.Controls.Add(Me.btnRename)
        Me.TabPage1.Controls.Add(Me.btnDelete)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Text = "Profilverwaltung"
        'grpMandant
        Me.grpMandant.Controls.Add(Me.cmbLexwareDatabase)
        Me.grpMandant.Location = New System.Drawing.Point(8, 6)
        Me.grpMandant.Name = "grpMandant"
        Me.grpMandant.Size = New System.Drawing.Size(408, 53)
        Me.grpMandant.TabIndex = 0
        Me.grpMandant.Text = "Lexwaremandant wählen"
        Me.cmbLexwareDatabase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLexwareDatabase.Location = New System.Drawing.Point(16, 19)
        Me.cmbLexwareDatabase.Name = "cmbLexwareDatabase"
        Me.cmbLexwareDatabase.Size = New System.Drawing.Size(374, 21)
        Me.cmbLexwareDatabase.TabIndex = 0
        'grpFolder
        Me.grpFolder.Controls.Add(Me.Label4)
        Me.grpFolder.Controls.Add(Me.txtInput)
        Me.grpFolder.Controls.Add(Me.cmdBrowseInput)
        Me.grpFolder.Controls.Add(Me.Label3)
        Me.grpFolder.Controls.Add(Me.txtOutput)
        Me.grpFolder.Controls.Add(Me.cmdBrowseOutput)
        Me.grpFolder.Location = New System.Drawing.Point(8, 65)
        Me.grpFolder.Name = "grpFolder"
        Me.grpFolder.Size = New System.Drawing.Size(408, 113)
        Me.grpFolder.TabIndex = 1
        Me.grpFolder.Text = "Pfade und Dateien"
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(8, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Importverzeichnis:"
        Me.txtInput.Location = New System.Drawing.Point(11, 37)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(346, 20)
        Me.txtInput.TabIndex = 1
        Me.cmdBrowseInput.Location = New System.Drawing.Point(363, 36)
        Me.cmdBrowseInput.Name = "cmdBrowseInput"
        Me.cmdBrowseInput.Size = New System.Drawing.Size(27, 20)
        Me.cmdBrowseInput.TabIndex = 2
        Me.cmdBrowseInput.Text = "..."
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 65)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Ablageverzeichnis:"
        Me.txtOutput.Location = New System.Drawing.Point(11, 81)
        Me.txtOutput.Name = "txtOutput"
        Me.txtOutput.Size = New System.Drawing.Size(346, 20)
        Me.txtOutput.TabIndex = 4
        Me.cmdBrowseOutput.Location = New System.Drawing.Point(363, 80)
        Me.cmdBrowseOutput.Name = "cmdBrowseOutput"
        Me.cmdBrowseOutput.Size = New System.Drawing.Size(27, 20)
        Me.cmdBrowseOutput.TabIndex = 5
        Me.cmdBrowseOutput.Text = "..."
        'GroupBox13
        Me.GroupBox13.Controls.Add(Me.cmbCSVType)
        Me.GroupBox13.Controls.Add(Me.Label5)
        Me.GroupBox13.Controls.Add(Me.cmbImportAbZeile)
        Me.GroupBox13.Location = New System.Drawing.Point(8, 184)
        Me.GroupBox13.Name = "GroupBox13"
        Me.GroupBox13.Size = New System.Drawing.Size(408, 53)
        Me.GroupBox13.TabIndex = 2
        Me.GroupBox13.Text = "Dateiformat"
        Me.cmbCSVType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCSVType.Items.AddRange(New Object() {"Excel (xls)", "Semikolon getrennt", "Komma getrennt", "Tabulator getrennt", "Direktimport Komma", "Direktimport Komma Kunde", "Direktimport Komma Lieferant", "Pipe getrennt", "Direktimport Semikolon", "Direktimport Semikolon Kunde", "Direktimport Semikolon Lieferant", "Semikolon getrennt Kunde", "Komma getrennt Kunde", "Tabulator getrennt Kunde", "Pipe getrennt Kunde", "Direktimport Semikolon Projekt", "Direktimport Komma Projekt", "Komma getrennt Auftrag", "Semikolon getrennt Auftrag"})
        Me.cmbCSVType.Location = New System.Drawing.Point(16, 19)
        Me.cmbCSVType.Name = "cmbCSVType"
        Me.cmbCSVType.Size = New System.Drawing.Size(200, 21)
        Me.cmbCSVType.TabIndex = 0
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(230, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Import ab Zeile:"
        Me.cmbImportAbZeile.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbImportAbZeile.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.cmbImportAbZeile.Location = New System.Drawing.Point(330, 19)
        Me.cmbImportAbZeile.Name = "cmbImportAbZeile"
        Me.cmbImportAbZeile.Size = New System.Drawing.Size(60, 21)
        Me.cmbImportAbZeile.TabIndex = 2
        'GroupBox3
        Me.GroupBox3.Controls.Add(Me.rbnImportOrders)
        Me.GroupBox3.Controls.Add(Me.rbnImportAdress)
        Me.GroupBox3.Controls.Add(Me.rbnImportItems)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 243)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(200, 91)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.Text = "zu importierende Daten"
        Me.rbnImportOrders.AutoSize = True
        Me.rbnImportOrders.Location = New System.Drawing.Point(11, 20)
        Me.rbnImportOrders.Name = "rbnImportOrders"
        Me.rbnImportOrders.TabIndex = 0
        Me.rbnImportOrders.Text = "Auftragsdaten importieren"
        Me.rbnImportAdress.AutoSize = True
        Me.rbnImportAdress.Enabled = False
        Me.rbnImportAdress.Location = New System.Drawing.Point(11, 43)
        Me.rbnImportAdress.Name = "rbnImportAdress"
        Me.rbnImportAdress.TabIndex = 1
        Me.rbnImportAdress.Text = "Adressdaten importieren"
        Me.rbnImportItems.AutoSize = True
        Me.rbnImportItems.Enabled = False
        Me.rbnImportItems.Location = New System.Drawing.Point(11, 66)
        Me.rbnImportItems.Name = "rbnImportItems"
        Me.rbnImportItems.TabIndex = 2
        Me.rbnImportItems.Text = "Artikeldaten importieren"
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.rdOrderExOne)
        Me.GroupBox1.Controls.Add(Me.rdOrderExRow)
        Me.GroupBox1.Location = New System.Drawing.Point(216, 243)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 91)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.Text = "Tabellenformat"
        Me.rdOrderExOne.AutoSize = True
        Me.rdOrderExOne.Location = New System.Drawing.Point(11, 20)
        Me.rdOrderExOne.Name = "rdOrderExOne"
        Me.rdOrderExOne.TabIndex = 0
        Me.rdOrderExOne.Text = "ein Auftrag pro Datei"
        Me.rdOrderExRow.AutoSize = True
        Me.rdOrderExRow.Location = New System.Drawing.Point(11, 43)
        Me.rdOrderExRow.Name = "rdOrderExRow"
        Me.rdOrderExRow.TabIndex = 1
        Me.rdOrderExRow.Text = "ein Auftrag pro Zeile"
        'GroupBox6
        Me.GroupBox6.Controls.Add(Me.rbnStammArtikelOnly)
        Me.GroupBox6.Controls.Add(Me.rbnManuelPosOnly)
        Me.GroupBox6.Controls.Add(Me.rbnCheckAddManuellePos)
        Me.GroupBox6.Controls.Add(Me.chkCreateStammartikel)
        Me.GroupBox6.Controls.Add(Me.chkArtikelnummer)
        Me.GroupBox6.Controls.Add(Me.chkArtikelbestand)
        Me.GroupBox6.Location = New System.Drawing.Point(422, 6)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(462, 160)
        Me.GroupBox6.TabIndex = 5
        Me.GroupBox6.Text = "Einstellungen Auftragspositionen"
        Me.rbnStammArtikelOnly.AutoSize = True
        Me.rbnStammArtikelOnly.Location = New System.Drawing.Point(19, 20)
        Me.rbnStammArtikelOnly.Name = "rbnStammArtikelOnly"
        Me.rbnStammArtikelOnly.TabIndex = 0
        Me.rbnStammArtikelOnly.Text = "nur Stammartikelpositionen verwenden"
        Me.rbnManuelPosOnly.AutoSize = True
        Me.rbnManuelPosOnly.Location = New System.Drawing.Point(19, 43)
        Me.rbnManuelPosOnly.Name = "rbnManuelPosOnly"
        Me.rbnManuelPosOnly.TabIndex = 1
        Me.rbnManuelPosOnly.Text = "nur manuelle Positionen verwenden"
        Me.rbnCheckAddManuellePos.AutoSize = True
        Me.rbnCheckAddManuellePos.Location = New System.Drawing.Point(19, 66)
        Me.rbnCheckAddManuellePos.Name = "rbnCheckAddManuellePos"
        Me.rbnCheckAddManuellePos.TabIndex = 2
        Me.rbnCheckAddManuellePos.Text = "bei fehlendem Stammartikel manuelle Positionen verwenden"
        Me.chkCreateStammartikel.AutoSize = True
        Me.chkCreateStammartikel.Location = New System.Drawing.Point(19, 89)
        Me.chkCreateStammartikel.Name = "chkCreateStammartikel"
        Me.chkCreateStammartikel.TabIndex = 3
        Me.chkCreateStammartikel.Text = "fehlende Stammartikel anlegen"
        Me.chkArtikelnummer.AutoSize = True
        Me.chkArtikelnummer.Location = New System.Drawing.Point(19, 112)
        Me.chkArtikelnummer.Name = "chkArtikelnummer"
        Me.chkArtikelnummer.TabIndex = 4
        Me.chkArtikelnummer.Text = "Artikelnummer prüfen"
        Me.chkArtikelbestand.AutoSize = True
        Me.chkArtikelbestand.Location = New System.Drawing.Point(19, 135)
        Me.chkArtikelbestand.Name = "chkArtikelbestand"
        Me.chkArtikelbestand.TabIndex = 5
        Me.chkArtikelbestand.Text = "Lagerbestand prüfen"
        'GroupBox2
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.cmb_Standardsteueer)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.cmb_brutto_netto)
        Me.GroupBox2.Controls.Add(Me.chkSteuerbarUmsatz)
        Me.GroupBox2.Location = New System.Drawing.Point(422, 172)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(462, 80)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.Text = "Steuer und Preise"
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Standardsteuersatz (%):"
        Me.cmb_Standardsteueer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_Standardsteueer.Items.AddRange(New Object() {"19", "16", "7", "5", "0"})
        Me.cmb_Standardsteueer.Location = New System.Drawing.Point(160, 19)
        Me.cmb_Standardsteueer.Name = "cmb_Standardsteueer"
        Me.cmb_Standardsteueer.Size = New System.Drawing.Size(80, 21)
        Me.cmb_Standardsteueer.TabIndex = 1
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Preisangaben in der Datei:"
        Me.cmb_brutto_netto.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_brutto_netto.Items.AddRange(New Object() {"Brutto", "Netto"})
        Me.cmb_brutto_netto.Location = New System.Drawing.Point(160, 46)
        Me.cmb_brutto_netto.Name = "cmb_brutto_netto"
        Me.cmb_brutto_netto.Size = New System.Drawing.Size(80, 21)
        Me.cmb_brutto_netto.TabIndex = 3
        Me.chkSteuerbarUmsatz.AutoSize = True
        Me.chkSteuerbarUmsatz.Location = New System.Drawing.Point(260, 21)
        Me.chkSteuerbarUmsatz.Name = "chkSteuerbarUmsatz"
        Me.chkSteuerbarUmsatz.TabIndex = 4
        Me.chkSteuerbarUmsatz.Text = "steuerbarer Umsatz"
        'grpAnschrift
        Me.grpAnschrift.Controls.Add(Me.pnlAdrZeile1)
        Me.grpAnschrift.Controls.Add(Me.pnlAdrZeile2)
        Me.grpAnschrift.Controls.Add(Me.chkAnrede)
        Me.grpAnschrift.Controls.Add(Me.cmbAnrede)
        Me.grpAnschrift.Controls.Add(Me.chkFirma)
        Me.grpAnschrift.Controls.Add(Me.cmbFirma)
        Me.grpAnschrift.Controls.Add(Me.chkName)
        Me.grpAnschrift.Controls.Add(Me.cmbName)
        Me.grpAnschrift.Controls.Add(Me.chkVorname)
        Me.grpAnschrift.Controls.Add(Me.cmbVorname)
        Me.grpAnschrift.Controls.Add(Me.chkZusatz)
        Me.grpAnschrift.Controls.Add(Me.cmbZusatz)
        Me.grpAnschrift.Controls.Add(Me.chkAnsprech)
        Me.grpAnschrift.Controls.Add(Me.cmbAnsprech)
        Me.grpAnschrift.Controls.Add(Me.chkStrasse)
        Me.grpAnschrift.Controls.Add(Me.cmbStrasse)
        Me.grpAnschrift.Controls.Add(Me.chkHausnummer)
        Me.grpAnschrift.Controls.Add(Me.cmbHausnummer)
        Me.grpAnschrift.Controls.Add(Me.chkOrt)
        Me.grpAnschrift.Controls.Add(Me.cmbOrt)
        Me.grpAnschrift.Controls.Add(Me.chkPLZ)
        Me.grpAnschrift.Controls.Add(Me.cmbPLZ)
        Me.grpAnschrift.Controls.Add(Me.chkLand)
        Me.grpAnschrift.Controls.Add(Me.cmbLand)
        Me.grpAnschrift.Controls.Add(Me.chkTel1)
        Me.grpAnschrift.Controls.Add(Me.cmbTel1)
        Me.grpAnschrift.Controls.Add(Me.chkTel2)
        Me.grpAnschrift.Controls.Add(Me.cmbTel2)
        Me.grpAnschrift.Controls.Add(Me.chkTel3)
        Me.grpAnschrift.Controls.Add(Me.cmbTel3)
        Me.grpAnschrift.Controls.Add(Me.chkMobil)
        Me.grpAnschrift.Controls.Add(Me.cmbMobil)
        Me.grpAnschrift.Controls.Add(Me.chkFax)
        Me.grpAnschrift.Controls.Add(Me.cmbFax)
        Me.grpAnschrift.Controls.Add(Me.chkEmail)
        Me.grpAnschrift.Controls.Add(Me.cmbEmail)
        Me.grpAnschrift.Controls.Add(Me.chkemail2)
        Me.grpAnschrift.Controls.Add(Me.cmbemail2)
        Me.grpAnschrift.Controls.Add(Me.chkWeb)
        Me.grpAnschrift.Controls.Add(Me.cmbWeb)
        Me.grpAnschrift.Controls.Add(Me.chkClientNo)
        Me.grpAnschrift.Controls.Add(Me.cmbClientNo)
        Me.grpAnschrift.Controls.Add(Me.cmbClientNoZ)
        Me.grpAnschrift.Controls.Add(Me.chkFreifeldText1)
        Me.grpAnschrift.Controls.Add(Me.cmbText1)
        Me.grpAnschrift.Controls.Add(Me.Label11)
        Me.grpAnschrift.Controls.Add(Me.cmbText1ToFreifeld)
        Me.grpAnschrift.Location = New System.Drawing.Point(8, 6)
        Me.grpAnschrift.Name = "grpAnschrift"
        Me.grpAnschrift.Size = New System.Drawing.Size(600, 328)
        Me.grpAnschrift.TabIndex = 0
        Me.grpAnschrift.Text = "Anschrift (Spalte / Zeile)"
        'pnlAdrZeile1
        Me.pnlAdrZeile1.Controls.Add(Me.cmbAnredeZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbFirmaZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbNameZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbVornameZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbZusatzZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbAnsprechZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbStrasseZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbHausnummerZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbOrtZ)
        Me.pnlAdrZeile1.Controls.Add(Me.cmbPLZZ)
        Me.pnlAdrZeile1.Location = New System.Drawing.Point(215, 15)
        Me.pnlAdrZeile1.Name = "pnlAdrZeile1"
        Me.pnlAdrZeile1.Size = New System.Drawing.Size(60, 270)
        Me.pnlAdrZeile1.TabIndex = 0
        'pnlAdrZeile2
        Me.pnlAdrZeile2.Controls.Add(Me.cmbLandZ)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbTel1Z)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbTel2Z)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbTel3Z)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbMobilZ)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbFaxZ)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbEmailZ)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbEmail2Z)
        Me.pnlAdrZeile2.Controls.Add(Me.cmbWebZ)
        Me.pnlAdrZeile2.Location = New System.Drawing.Point(495, 15)
        Me.pnlAdrZeile2.Name = "pnlAdrZeile2"
        Me.pnlAdrZeile2.Size = New System.Drawing.Size(60, 243)
        Me.pnlAdrZeile2.TabIndex = 1
        Me.chkAnrede.AutoSize = True
        Me.chkAnrede.Location = New System.Drawing.Point(10, 20)
        Me.chkAnrede.Name = "chkAnrede"
        Me.chkAnrede.TabIndex = 2
        Me.chkAnrede.Text = "Anrede"
        Me.cmbAnrede.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAnrede.Enabled = False
        Me.cmbAnrede.Location = New System.Drawing.Point(120, 18)
        Me.cmbAnrede.Name = "cmbAnrede"
        Me.cmbAnrede.Size = New System.Drawing.Size(90, 21)
        Me.cmbAnrede.TabIndex = 3
        Me.cmbAnredeZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAnredeZ.Enabled = False
        Me.cmbAnredeZ.Location = New System.Drawing.Point(0, 3)
        Me.cmbAnredeZ.Name = "cmbAnredeZ"
        Me.cmbAnredeZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbAnredeZ.TabIndex = 0
        Me.chkFirma.AutoSize = True
        Me.chkFirma.Location = New System.Drawing.Point(10, 47)
        Me.chkFirma.Name = "chkFirma"
        Me.chkFirma.TabIndex = 4
        Me.chkFirma.Text = "Firma"
        Me.cmbFirma.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFirma.Enabled = False
        Me.cmbFirma.Location = New System.Drawing.Point(120, 45)
        Me.cmbFirma.Name = "cmbFirma"
        Me.cmbFirma.Size = New System.Drawing.Size(90, 21)
        Me.cmbFirma.TabIndex = 5
        Me.cmbFirmaZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFirmaZ.Enabled = False
        Me.cmbFirmaZ.Location = New System.Drawing.Point(0, 30)
        Me.cmbFirmaZ.Name = "cmbFirmaZ"
        Me.cmbFirmaZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbFirmaZ.TabIndex = 1
        Me.chkName.AutoSize = True
        Me.chkName.Location = New System.Drawing.Point(10, 74)
        Me.chkName.Name = "chkName"
        Me.chkName.TabIndex = 6
        Me.chkName.Text = "Name"
        Me.cmbName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbName.Enabled = False
        Me.cmbName.Location = New System.Drawing.Point(120, 72)
        Me.cmbName.Name = "cmbName"
        Me.cmbName.Size = New System.Drawing.Size(90, 21)
        Me.cmbName.TabIndex = 7
        Me.cmbNameZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNameZ.Enabled = False
        Me.cmbNameZ.Location = New System.Drawing.Point(0, 57)
        Me.cmbNameZ.Name = "cmbNameZ"
        Me.cmbNameZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbNameZ.TabIndex = 2
        Me.chkVorname.AutoSize = True
        Me.chkVorname.Location = New System.Drawing.Point(10, 101)
        Me.chkVorname.Name = "chkVorname"
        Me.chkVorname.TabIndex = 8
        Me.chkVorname.Text = "Vorname"
        Me.cmbVorname.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVorname.Enabled = False
        Me.cmbVorname.Location = New System.Drawing.Point(120, 99)
        Me.cmbVorname.Name = "cmbVorname"
        Me.cmbVorname.Size = New System.Drawing.Size(90, 21)
        Me.cmbVorname.TabIndex = 9
        Me.cmbVornameZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVornameZ.Enabled = False
        Me.cmbVornameZ.Location = New System.Drawing.Point(0, 84)
        Me.cmbVornameZ.Name = "cmbVornameZ"
        Me.cmbVornameZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbVornameZ.TabIndex = 3
        Me.chkZusatz.AutoSize = True
        Me.chkZusatz.Location = New System.Drawing.Point(10, 128)
        Me.chkZusatz.Name = "chkZusatz"
        Me.chkZusatz.TabIndex = 10
        Me.chkZusatz.Text = "Zusatz"
        Me.cmbZusatz.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZusatz.Enabled = False
        Me.cmbZusatz.Location = New System.Drawing.Point(120, 126)
        Me.cmbZusatz.Name = "cmbZusatz"
        Me.cmbZusatz.Size = New System.Drawing.Size(90, 21)
        Me.cmbZusatz.TabIndex = 11
        Me.cmbZusatzZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZusatzZ.Enabled = False
        Me.cmbZusatzZ.Location = New System.Drawing.Point(0, 111)
        Me.cmbZusatzZ.Name = "cmbZusatzZ"
        Me.cmbZusatzZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbZusatzZ.TabIndex = 4
        Me.chkAnsprech.AutoSize = True
        Me.chkAnsprech.Location = New System.Drawing.Point(10, 155)
        Me.chkAnsprech.Name = "chkAnsprech"
        Me.chkAnsprech.TabIndex = 12
        Me.chkAnsprech.Text = "Ansprechpartner"
        Me.cmbAnsprech.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAnsprech.Enabled = False
        Me.cmbAnsprech.Location = New System.Drawing.Point(120, 153)
        Me.cmbAnsprech.Name = "cmbAnsprech"
        Me.cmbAnsprech.Size = New System.Drawing.Size(90, 21)
        Me.cmbAnsprech.TabIndex = 13
        Me.cmbAnsprechZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAnsprechZ.Enabled = False
        Me.cmbAnsprechZ.Location = New System.Drawing.Point(0, 138)
        Me.cmbAnsprechZ.Name = "cmbAnsprechZ"
        Me.cmbAnsprechZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbAnsprechZ.TabIndex = 5
        Me.chkStrasse.AutoSize = True
        Me.chkStrasse.Location = New System.Drawing.Point(10, 182)
        Me.chkStrasse.Name = "chkStrasse"
        Me.chkStrasse.TabIndex = 14
        Me.chkStrasse.Text = "Straße"
        Me.cmbStrasse.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStrasse.Enabled = False
        Me.cmbStrasse.Location = New System.Drawing.Point(120, 180)
        Me.cmbStrasse.Name = "cmbStrasse"
        Me.cmbStrasse.Size = New System.Drawing.Size(90, 21)
        Me.cmbStrasse.TabIndex = 15
        Me.cmbStrasseZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStrasseZ.Enabled = False
        Me.cmbStrasseZ.Location = New System.Drawing.Point(0, 165)
        Me.cmbStrasseZ.Name = "cmbStrasseZ"
        Me.cmbStrasseZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbStrasseZ.TabIndex = 6
        Me.chkHausnummer.AutoSize = True
        Me.chkHausnummer.Location = New System.Drawing.Point(10, 209)
        Me.chkHausnummer.Name = "chkHausnummer"
        Me.chkHausnummer.TabIndex = 16
        Me.chkHausnummer.Text = "Hausnummer"
        Me.cmbHausnummer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHausnummer.Enabled = False
        Me.cmbHausnummer.Location = New System.Drawing.Point(120, 207)
        Me.cmbHausnummer.Name = "cmbHausnummer"
        Me.cmbHausnummer.Size = New System.Drawing.Size(90, 21)
        Me.cmbHausnummer.TabIndex = 17
        Me.cmbHausnummerZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbHausnummerZ.Enabled = False
        Me.cmbHausnummerZ.Location = New System.Drawing.Point(0, 192)
        Me.cmbHausnummerZ.Name = "cmbHausnummerZ"
        Me.cmbHausnummerZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbHausnummerZ.TabIndex = 7
        Me.chkOrt.AutoSize = True
        Me.chkOrt.Location = New System.Drawing.Point(10, 236)
        Me.chkOrt.Name = "chkOrt"
        Me.chkOrt.TabIndex = 18
        Me.chkOrt.Text = "Ort"
        Me.cmbOrt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrt.Enabled = False
        Me.cmbOrt.Location = New System.Drawing.Point(120, 234)
        Me.cmbOrt.Name = "cmbOrt"
        Me.cmbOrt.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrt.TabIndex = 19
        Me.cmbOrtZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrtZ.Enabled = False
        Me.cmbOrtZ.Location = New System.Drawing.Point(0, 219)
        Me.cmbOrtZ.Name = "cmbOrtZ"
        Me.cmbOrtZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbOrtZ.TabIndex = 8
        Me.chkPLZ.AutoSize = True
        Me.chkPLZ.Location = New System.Drawing.Point(10, 263)
        Me.chkPLZ.Name = "chkPLZ"
        Me.chkPLZ.TabIndex = 20
        Me.chkPLZ.Text = "PLZ"
        Me.cmbPLZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPLZ.Enabled = False
        Me.cmbPLZ.Location = New System.Drawing.Point(120, 261)
        Me.cmbPLZ.Name = "cmbPLZ"
        Me.cmbPLZ.Size = New System.Drawing.Size(90, 21)
        Me.cmbPLZ.TabIndex = 21
        Me.cmbPLZZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPLZZ.Enabled = False
        Me.cmbPLZZ.Location = New System.Drawing.Point(0, 246)
        Me.cmbPLZZ.Name = "cmbPLZZ"
        Me.cmbPLZZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbPLZZ.TabIndex = 9
        Me.chkLand.AutoSize = True
        Me.chkLand.Location = New System.Drawing.Point(290, 20)
        Me.chkLand.Name = "chkLand"
        Me.chkLand.TabIndex = 22
        Me.chkLand.Text = "Land"
        Me.cmbLand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLand.Enabled = False
        Me.cmbLand.Location = New System.Drawing.Point(400, 18)
        Me.cmbLand.Name = "cmbLand"
        Me.cmbLand.Size = New System.Drawing.Size(90, 21)
        Me.cmbLand.TabIndex = 23
        Me.cmbLandZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLandZ.Enabled = False
        Me.cmbLandZ.Location = New System.Drawing.Point(0, 3)
        Me.cmbLandZ.Name = "cmbLandZ"
        Me.cmbLandZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbLandZ.TabIndex = 0
        Me.chkTel1.AutoSize = True
        Me.chkTel1.Location = New System.Drawing.Point(290, 47)
        Me.chkTel1.Name = "chkTel1"
        Me.chkTel1.TabIndex = 24
        Me.chkTel1.Text = "Telefon 1"
        Me.cmbTel1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel1.Enabled = False
        Me.cmbTel1.Location = New System.Drawing.Point(400, 45)
        Me.cmbTel1.Name = "cmbTel1"
        Me.cmbTel1.Size = New System.Drawing.Size(90, 21)
        Me.cmbTel1.TabIndex = 25
        Me.cmbTel1Z.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel1Z.Enabled = False
        Me.cmbTel1Z.Location = New System.Drawing.Point(0, 30)
        Me.cmbTel1Z.Name = "cmbTel1Z"
        Me.cmbTel1Z.Size = New System.Drawing.Size(55, 21)
        Me.cmbTel1Z.TabIndex = 1
        Me.chkTel2.AutoSize = True
        Me.chkTel2.Location = New System.Drawing.Point(290, 74)
        Me.chkTel2.Name = "chkTel2"
        Me.chkTel2.TabIndex = 26
        Me.chkTel2.Text = "Telefon 2"
        Me.cmbTel2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel2.Enabled = False
        Me.cmbTel2.Location = New System.Drawing.Point(400, 72)
        Me.cmbTel2.Name = "cmbTel2"
        Me.cmbTel2.Size = New System.Drawing.Size(90, 21)
        Me.cmbTel2.TabIndex = 27
        Me.cmbTel2Z.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel2Z.Enabled = False
        Me.cmbTel2Z.Location = New System.Drawing.Point(0, 57)
        Me.cmbTel2Z.Name = "cmbTel2Z"
        Me.cmbTel2Z.Size = New System.Drawing.Size(55, 21)
        Me.cmbTel2Z.TabIndex = 2
        Me.chkTel3.AutoSize = True
        Me.chkTel3.Location = New System.Drawing.Point(290, 101)
        Me.chkTel3.Name = "chkTel3"
        Me.chkTel3.TabIndex = 28
        Me.chkTel3.Text = "Telefon 3"
        Me.cmbTel3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel3.Enabled = False
        Me.cmbTel3.Location = New System.Drawing.Point(400, 99)
        Me.cmbTel3.Name = "cmbTel3"
        Me.cmbTel3.Size = New System.Drawing.Size(90, 21)
        Me.cmbTel3.TabIndex = 29
        Me.cmbTel3Z.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTel3Z.Enabled = False
        Me.cmbTel3Z.Location = New System.Drawing.Point(0, 84)
        Me.cmbTel3Z.Name = "cmbTel3Z"
        Me.cmbTel3Z.Size = New System.Drawing.Size(55, 21)
        Me.cmbTel3Z.TabIndex = 3
        Me.chkMobil.AutoSize = True
        Me.chkMobil.Location = New System.Drawing.Point(290, 128)
        Me.chkMobil.Name = "chkMobil"
        Me.chkMobil.TabIndex = 30
        Me.chkMobil.Text = "Mobil"
        Me.cmbMobil.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMobil.Enabled = False
        Me.cmbMobil.Location = New System.Drawing.Point(400, 126)
        Me.cmbMobil.Name = "cmbMobil"
        Me.cmbMobil.Size = New System.Drawing.Size(90, 21)
        Me.cmbMobil.TabIndex = 31
        Me.cmbMobilZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMobilZ.Enabled = False
        Me.cmbMobilZ.Location = New System.Drawing.Point(0, 111)
        Me.cmbMobilZ.Name = "cmbMobilZ"
        Me.cmbMobilZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbMobilZ.TabIndex = 4
        Me.chkFax.AutoSize = True
        Me.chkFax.Location = New System.Drawing.Point(290, 155)
        Me.chkFax.Name = "chkFax"
        Me.chkFax.TabIndex = 32
        Me.chkFax.Text = "Fax"
        Me.cmbFax.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFax.Enabled = False
        Me.cmbFax.Location = New System.Drawing.Point(400, 153)
        Me.cmbFax.Name = "cmbFax"
        Me.cmbFax.Size = New System.Drawing.Size(90, 21)
        Me.cmbFax.TabIndex = 33
        Me.cmbFaxZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFaxZ.Enabled = False
        Me.cmbFaxZ.Location = New System.Drawing.Point(0, 138)
        Me.cmbFaxZ.Name = "cmbFaxZ"
        Me.cmbFaxZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbFaxZ.TabIndex = 5
        Me.chkEmail.AutoSize = True
        Me.chkEmail.Location = New System.Drawing.Point(290, 182)
        Me.chkEmail.Name = "chkEmail"
        Me.chkEmail.TabIndex = 34
        Me.chkEmail.Text = "E-Mail"
        Me.cmbEmail.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmail.Enabled = False
        Me.cmbEmail.Location = New System.Drawing.Point(400, 180)
        Me.cmbEmail.Name = "cmbEmail"
        Me.cmbEmail.Size = New System.Drawing.Size(90, 21)
        Me.cmbEmail.TabIndex = 35
        Me.cmbEmailZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmailZ.Enabled = False
        Me.cmbEmailZ.Location = New System.Drawing.Point(0, 165)
        Me.cmbEmailZ.Name = "cmbEmailZ"
        Me.cmbEmailZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbEmailZ.TabIndex = 6
        Me.chkemail2.AutoSize = True
        Me.chkemail2.Location = New System.Drawing.Point(290, 209)
        Me.chkemail2.Name = "chkemail2"
        Me.chkemail2.TabIndex = 36
        Me.chkemail2.Text = "E-Mail 2"
        Me.cmbemail2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbemail2.Enabled = False
        Me.cmbemail2.Location = New System.Drawing.Point(400, 207)
        Me.cmbemail2.Name = "cmbemail2"
        Me.cmbemail2.Size = New System.Drawing.Size(90, 21)
        Me.cmbemail2.TabIndex = 37
        Me.cmbEmail2Z.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEmail2Z.Enabled = False
        Me.cmbEmail2Z.Location = New System.Drawing.Point(0, 192)
        Me.cmbEmail2Z.Name = "cmbEmail2Z"
        Me.cmbEmail2Z.Size = New System.Drawing.Size(55, 21)
        Me.cmbEmail2Z.TabIndex = 7
        Me.chkWeb.AutoSize = True
        Me.chkWeb.Location = New System.Drawing.Point(290, 236)
        Me.chkWeb.Name = "chkWeb"
        Me.chkWeb.TabIndex = 38
        Me.chkWeb.Text = "Internet"
        Me.cmbWeb.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWeb.Enabled = False
        Me.cmbWeb.Location = New System.Drawing.Point(400, 234)
        Me.cmbWeb.Name = "cmbWeb"
        Me.cmbWeb.Size = New System.Drawing.Size(90, 21)
        Me.cmbWeb.TabIndex = 39
        Me.cmbWebZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbWebZ.Enabled = False
        Me.cmbWebZ.Location = New System.Drawing.Point(0, 219)
        Me.cmbWebZ.Name = "cmbWebZ"
        Me.cmbWebZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbWebZ.TabIndex = 8
        Me.chkClientNo.AutoSize = True
        Me.chkClientNo.Location = New System.Drawing.Point(290, 263)
        Me.chkClientNo.Name = "chkClientNo"
        Me.chkClientNo.TabIndex = 40
        Me.chkClientNo.Text = "Kundennummer"
        Me.cmbClientNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClientNo.Enabled = False
        Me.cmbClientNo.Location = New System.Drawing.Point(400, 261)
        Me.cmbClientNo.Name = "cmbClientNo"
        Me.cmbClientNo.Size = New System.Drawing.Size(90, 21)
        Me.cmbClientNo.TabIndex = 41
        Me.cmbClientNoZ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClientNoZ.Location = New System.Drawing.Point(495, 261)
        Me.cmbClientNoZ.Name = "cmbClientNoZ"
        Me.cmbClientNoZ.Size = New System.Drawing.Size(55, 21)
        Me.cmbClientNoZ.TabIndex = 42
        Me.chkFreifeldText1.AutoSize = True
        Me.chkFreifeldText1.Location = New System.Drawing.Point(10, 290)
        Me.chkFreifeldText1.Name = "chkFreifeldText1"
        Me.chkFreifeldText1.TabIndex = 43
        Me.chkFreifeldText1.Text = "Text 1"
        Me.cmbText1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbText1.Enabled = False
        Me.cmbText1.Location = New System.Drawing.Point(120, 288)
        Me.cmbText1.Name = "cmbText1"
        Me.cmbText1.Size = New System.Drawing.Size(90, 21)
        Me.cmbText1.TabIndex = 44
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(220, 291)
        Me.Label11.Name = "Label11"
        Me.Label11.TabIndex = 45
        Me.Label11.Text = "in Kundenfreifeld:"
        Me.cmbText1ToFreifeld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbText1ToFreifeld.Enabled = False
        Me.cmbText1ToFreifeld.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        Me.cmbText1ToFreifeld.Location = New System.Drawing.Point(330, 288)
        Me.cmbText1ToFreifeld.Name = "cmbText1ToFreifeld"
        Me.cmbText1ToFreifeld.Size = New System.Drawing.Size(60, 21)
        Me.cmbText1ToFreifeld.TabIndex = 46
        'GroupBox7
        Me.GroupBox7.Controls.Add(Me.rbnKundendatenVerwenden)
        Me.GroupBox7.Controls.Add(Me.rbnClientNoStatic)
        Me.GroupBox7.Controls.Add(Me.txtClientNoStatic)
        Me.GroupBox7.Controls.Add(Me.chkKundennummer)
        Me.GroupBox7.Location = New System.Drawing.Point(614, 6)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(270, 100)
        Me.GroupBox7.TabIndex = 1
        Me.GroupBox7.Text = "Kundennummer"
        Me.rbnKundendatenVerwenden.AutoSize = True
        Me.rbnKundendatenVerwenden.Location = New System.Drawing.Point(11, 20)
        Me.rbnKundendatenVerwenden.Name = "rbnKundendatenVerwenden"
        Me.rbnKundendatenVerwenden.TabIndex = 0
        Me.rbnKundendatenVerwenden.Text = "Kundennummer aus der Datei"
        Me.rbnClientNoStatic.AutoSize = True
        Me.rbnClientNoStatic.Location = New System.Drawing.Point(11, 43)
        Me.rbnClientNoStatic.Name = "rbnClientNoStatic"
        Me.rbnClientNoStatic.TabIndex = 1
        Me.rbnClientNoStatic.Text = "feste Kundennummer:"
        Me.txtClientNoStatic.Enabled = False
        Me.txtClientNoStatic.Location = New System.Drawing.Point(165, 42)
        Me.txtClientNoStatic.Name = "txtClientNoStatic"
        Me.txtClientNoStatic.Size = New System.Drawing.Size(95, 20)
        Me.txtClientNoStatic.TabIndex = 2
        Me.chkKundennummer.AutoSize = True
        Me.chkKundennummer.Location = New System.Drawing.Point(11, 70)
        Me.chkKundennummer.Name = "chkKundennummer"
        Me.chkKundennummer.TabIndex = 3
        Me.chkKundennummer.Text = "Kundennummer prüfen"
        'grpEinstellungKundendaten
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkCreateClient)
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkUpdateClient)
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkLieferanschrift)
        Me.grpEinstellungKundendaten.Controls.Add(Me.chkLieferAdrAsKdLieferadr)
        Me.grpEinstellungKundendaten.Location = New System.Drawing.Point(614, 112)
        Me.grpEinstellungKundendaten.Name = "grpEinstellungKundendaten"
        Me.grpEinstellungKundendaten.Size = New System.Drawing.Size(270, 105)
        Me.grpEinstellungKundendaten.TabIndex = 2
        Me.grpEinstellungKundendaten.Text = "Einstellung Kundendaten"
        Me.chkCreateClient.AutoSize = True
        Me.chkCreateClient.Location = New System.Drawing.Point(11, 20)
        Me.chkCreateClient.Name = "chkCreateClient"
        Me.chkCreateClient.TabIndex = 0
        Me.chkCreateClient.Text = "neue Kunden anlegen"
        Me.chkUpdateClient.AutoSize = True
        Me.chkUpdateClient.Location = New System.Drawing.Point(11, 40)
        Me.chkUpdateClient.Name = "chkUpdateClient"
        Me.chkUpdateClient.TabIndex = 1
        Me.chkUpdateClient.Text = "Kundendaten aktualisieren"
        Me.chkLieferanschrift.AutoSize = True
        Me.chkLieferanschrift.Location = New System.Drawing.Point(11, 60)
        Me.chkLieferanschrift.Name = "chkLieferanschrift"
        Me.chkLieferanschrift.TabIndex = 2
        Me.chkLieferanschrift.Text = "Lieferanschrift übernehmen"
        Me.chkLieferAdrAsKdLieferadr.AutoSize = True
        Me.chkLieferAdrAsKdLieferadr.Location = New System.Drawing.Point(11, 80)
        Me.chkLieferAdrAsKdLieferadr.Name = "chkLieferAdrAsKdLieferadr"
        Me.chkLieferAdrAsKdLieferadr.TabIndex = 3
        Me.chkLieferAdrAsKdLieferadr.Text = "Lieferanschrift beim Kunden speichern"
        'GroupBox5
        Me.GroupBox5.Controls.Add(Me.Label7)
        Me.GroupBox5.Controls.Add(Me.cmbClientZahlungshinweise)
        Me.GroupBox5.Controls.Add(Me.Label8)
        Me.GroupBox5.Controls.Add(Me.cmbBranche)
        Me.GroupBox5.Controls.Add(Me.Label9)
        Me.GroupBox5.Controls.Add(Me.cmbKundengruppe)
        Me.GroupBox5.Controls.Add(Me.Label10)
        Me.GroupBox5.Controls.Add(Me.cmbVersand)
        Me.GroupBox5.Location = New System.Drawing.Point(614, 223)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(270, 111)
        Me.GroupBox5.TabIndex = 3
        Me.GroupBox5.Text = "Vorgaben für neue Kunden"
        Me.GroupBox5.Visible = False
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Zahlungshinweis:"
        Me.cmbClientZahlungshinweise.Location = New System.Drawing.Point(110, 19)
        Me.cmbClientZahlungshinweise.Name = "cmbClientZahlungshinweise"
        Me.cmbClientZahlungshinweise.Size = New System.Drawing.Size(150, 21)
        Me.cmbClientZahlungshinweise.TabIndex = 1
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 45)
        Me.Label8.Name = "Label8"
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Branche:"
        Me.cmbBranche.Location = New System.Drawing.Point(110, 42)
        Me.cmbBranche.Name = "cmbBranche"
        Me.cmbBranche.Size = New System.Drawing.Size(150, 21)
        Me.cmbBranche.TabIndex = 3
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 68)
        Me.Label9.Name = "Label9"
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "Kundengruppe:"
        Me.cmbKundengruppe.Location = New System.Drawing.Point(110, 65)
        Me.cmbKundengruppe.Name = "cmbKundengruppe"
        Me.cmbKundengruppe.Size = New System.Drawing.Size(150, 21)
        Me.cmbKundengruppe.TabIndex = 5
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 91)
        Me.Label10.Name = "Label10"
        Me.Label10.TabIndex = 6
        Me.Label10.Text = "Versand:"
        Me.cmbVersand.Location = New System.Drawing.Point(110, 88)
        Me.cmbVersand.Name = "cmbVersand"
        Me.cmbVersand.Size = New System.Drawing.Size(150, 21)
        Me.cmbVersand.TabIndex = 7
        'GroupBox4
        Me.GroupBox4.Controls.Add(Me.chkItemNo)
        Me.GroupBox4.Controls.Add(Me.cmbItemNo)
        Me.GroupBox4.Controls.Add(Me.chkQty)
        Me.GroupBox4.Controls.Add(Me.cmbQty)
        Me.GroupBox4.Controls.Add(Me.chkQtyGift)
        Me.GroupBox4.Controls.Add(Me.cmbQtyGift)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.cmbArtikelabstand)
        Me.GroupBox4.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(430, 130)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.Text = "Positionen"
        Me.chkItemNo.AutoSize = True
        Me.chkItemNo.Location = New System.Drawing.Point(10, 20)
        Me.chkItemNo.Name = "chkItemNo"
        Me.chkItemNo.TabIndex = 0
        Me.chkItemNo.Text = "Artikelnummer"
        Me.cmbItemNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemNo.Enabled = False
        Me.cmbItemNo.Location = New System.Drawing.Point(170, 18)
        Me.cmbItemNo.Name = "cmbItemNo"
        Me.cmbItemNo.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemNo.TabIndex = 1
        Me.chkQty.AutoSize = True
        Me.chkQty.Location = New System.Drawing.Point(10, 47)
        Me.chkQty.Name = "chkQty"
        Me.chkQty.TabIndex = 2
        Me.chkQty.Text = "Menge"
        Me.cmbQty.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbQty.Enabled = False
        Me.cmbQty.Location = New System.Drawing.Point(170, 45)
        Me.cmbQty.Name = "cmbQty"
        Me.cmbQty.Size = New System.Drawing.Size(90, 21)
        Me.cmbQty.TabIndex = 3
        Me.chkQtyGift.AutoSize = True
        Me.chkQtyGift.Location = New System.Drawing.Point(10, 74)
        Me.chkQtyGift.Name = "chkQtyGift"
        Me.chkQtyGift.TabIndex = 4
        Me.chkQtyGift.Text = "Gratismenge"
        Me.cmbQtyGift.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbQtyGift.Enabled = False
        Me.cmbQtyGift.Location = New System.Drawing.Point(170, 72)
        Me.cmbQtyGift.Name = "cmbQtyGift"
        Me.cmbQtyGift.Size = New System.Drawing.Size(90, 21)
        Me.cmbQtyGift.TabIndex = 5
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Spaltenabstand der Artikel:"
        Me.cmbArtikelabstand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbArtikelabstand.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20"})
        Me.cmbArtikelabstand.Location = New System.Drawing.Point(170, 99)
        Me.cmbArtikelabstand.Name = "cmbArtikelabstand"
        Me.cmbArtikelabstand.Size = New System.Drawing.Size(60, 21)
        Me.cmbArtikelabstand.TabIndex = 7
        'GroupBox8
        Me.GroupBox8.Controls.Add(Me.chkItemMatchcode)
        Me.GroupBox8.Controls.Add(Me.cmbItemMatchcode)
        Me.GroupBox8.Controls.Add(Me.chkItemBezeichnung)
        Me.GroupBox8.Controls.Add(Me.cmbItemBezeichnung)
        Me.GroupBox8.Controls.Add(Me.chkItemBeschreibung)
        Me.GroupBox8.Controls.Add(Me.cmbItemBeschreibung)
        Me.GroupBox8.Controls.Add(Me.chkItemBeschreibungNeverFilled)
        Me.GroupBox8.Controls.Add(Me.chkItemBeschreibungMischenChk)
        Me.GroupBox8.Location = New System.Drawing.Point(8, 142)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(430, 192)
        Me.GroupBox8.TabIndex = 1
        Me.GroupBox8.Text = "Artikeltexte"
        Me.chkItemMatchcode.AutoSize = True
        Me.chkItemMatchcode.Location = New System.Drawing.Point(10, 20)
        Me.chkItemMatchcode.Name = "chkItemMatchcode"
        Me.chkItemMatchcode.TabIndex = 0
        Me.chkItemMatchcode.Text = "Matchcode"
        Me.cmbItemMatchcode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemMatchcode.Enabled = False
        Me.cmbItemMatchcode.Location = New System.Drawing.Point(170, 18)
        Me.cmbItemMatchcode.Name = "cmbItemMatchcode"
        Me.cmbItemMatchcode.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemMatchcode.TabIndex = 1
        Me.chkItemBezeichnung.AutoSize = True
        Me.chkItemBezeichnung.Location = New System.Drawing.Point(10, 47)
        Me.chkItemBezeichnung.Name = "chkItemBezeichnung"
        Me.chkItemBezeichnung.TabIndex = 2
        Me.chkItemBezeichnung.Text = "Bezeichnung"
        Me.cmbItemBezeichnung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemBezeichnung.Enabled = False
        Me.cmbItemBezeichnung.Location = New System.Drawing.Point(170, 45)
        Me.cmbItemBezeichnung.Name = "cmbItemBezeichnung"
        Me.cmbItemBezeichnung.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemBezeichnung.TabIndex = 3
        Me.chkItemBeschreibung.AutoSize = True
        Me.chkItemBeschreibung.Location = New System.Drawing.Point(10, 74)
        Me.chkItemBeschreibung.Name = "chkItemBeschreibung"
        Me.chkItemBeschreibung.TabIndex = 4
        Me.chkItemBeschreibung.Text = "Beschreibung"
        Me.cmbItemBeschreibung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemBeschreibung.Enabled = False
        Me.cmbItemBeschreibung.Location = New System.Drawing.Point(170, 72)
        Me.cmbItemBeschreibung.Name = "cmbItemBeschreibung"
        Me.cmbItemBeschreibung.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemBeschreibung.TabIndex = 5
        Me.chkItemBeschreibungNeverFilled.AutoSize = True
        Me.chkItemBeschreibungNeverFilled.Location = New System.Drawing.Point(10, 101)
        Me.chkItemBeschreibungNeverFilled.Name = "chkItemBeschreibungNeverFilled"
        Me.chkItemBeschreibungNeverFilled.TabIndex = 6
        Me.chkItemBeschreibungNeverFilled.Text = "Beschreibung nie füllen"
        Me.chkItemBeschreibungMischenChk.AutoSize = True
        Me.chkItemBeschreibungMischenChk.Location = New System.Drawing.Point(10, 124)
        Me.chkItemBeschreibungMischenChk.Name = "chkItemBeschreibungMischenChk"
        Me.chkItemBeschreibungMischenChk.TabIndex = 7
        Me.chkItemBeschreibungMischenChk.Text = "Beschreibung mischen"
        'GroupBox11
        Me.GroupBox11.Controls.Add(Me.chkItemEinzelpreis)
        Me.GroupBox11.Controls.Add(Me.cmbItemEinzelpreis)
        Me.GroupBox11.Controls.Add(Me.Label12)
        Me.GroupBox11.Controls.Add(Me.cmbPreisePro)
        Me.GroupBox11.Controls.Add(Me.chkItemSteuer)
        Me.GroupBox11.Controls.Add(Me.cmbItemSteuer)
        Me.GroupBox11.Location = New System.Drawing.Point(446, 6)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(438, 103)
        Me.GroupBox11.TabIndex = 2
        Me.GroupBox11.Text = "Preise und Steuer"
        Me.chkItemEinzelpreis.AutoSize = True
        Me.chkItemEinzelpreis.Location = New System.Drawing.Point(10, 20)
        Me.chkItemEinzelpreis.Name = "chkItemEinzelpreis"
        Me.chkItemEinzelpreis.TabIndex = 0
        Me.chkItemEinzelpreis.Text = "Einzelpreis"
        Me.cmbItemEinzelpreis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemEinzelpreis.Enabled = False
        Me.cmbItemEinzelpreis.Location = New System.Drawing.Point(170, 18)
        Me.cmbItemEinzelpreis.Name = "cmbItemEinzelpreis"
        Me.cmbItemEinzelpreis.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemEinzelpreis.TabIndex = 1
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(10, 48)
        Me.Label12.Name = "Label12"
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Preisangabe:"
        Me.cmbPreisePro.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPreisePro.Enabled = False
        Me.cmbPreisePro.Items.AddRange(New Object() {"Stückpreis", "Gesamtpreis", "Stückpreis in ct", "Gesamtpreis in ct", "Stückpreis in 1/10 ct", "Gesamtpreis in 1/10 ct", "Stückpreis in 1/100 ct", "Gesamtpreis in 1/100 ct"})
        Me.cmbPreisePro.Location = New System.Drawing.Point(170, 45)
        Me.cmbPreisePro.Name = "cmbPreisePro"
        Me.cmbPreisePro.Size = New System.Drawing.Size(180, 21)
        Me.cmbPreisePro.TabIndex = 3
        Me.chkItemSteuer.AutoSize = True
        Me.chkItemSteuer.Location = New System.Drawing.Point(10, 74)
        Me.chkItemSteuer.Name = "chkItemSteuer"
        Me.chkItemSteuer.TabIndex = 4
        Me.chkItemSteuer.Text = "Steuersatz"
        Me.cmbItemSteuer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemSteuer.Enabled = False
        Me.cmbItemSteuer.Location = New System.Drawing.Point(170, 72)
        Me.cmbItemSteuer.Name = "cmbItemSteuer"
        Me.cmbItemSteuer.Size = New System.Drawing.Size(90, 21)
        Me.cmbItemSteuer.TabIndex = 5
        'GroupBox12
        Me.GroupBox12.Controls.Add(Me.chkItemNrFreifeld)
        Me.GroupBox12.Controls.Add(Me.cmbItemNrFreifeld)
        Me.GroupBox12.Location = New System.Drawing.Point(446, 115)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(438, 53)
        Me.GroupBox12.TabIndex = 3
        Me.GroupBox12.Text = "Artikelnummer in Artikelfreifeld"
        Me.chkItemNrFreifeld.AutoSize = True
        Me.chkItemNrFreifeld.Location = New System.Drawing.Point(10, 20)
        Me.chkItemNrFreifeld.Name = "chkItemNrFreifeld"
        Me.chkItemNrFreifeld.TabIndex = 0
        Me.chkItemNrFreifeld.Text = "Artikelfreifeld:"
        Me.cmbItemNrFreifeld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbItemNrFreifeld.Enabled = False
        Me.cmbItemNrFreifeld.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6"})
        Me.cmbItemNrFreifeld.Location = New System.Drawing.Point(170, 18)
        Me.cmbItemNrFreifeld.Name = "cmbItemNrFreifeld"
        Me.cmbItemNrFreifeld.Size = New System.Drawing.Size(60, 21)
        Me.cmbItemNrFreifeld.TabIndex = 1
        'pnlAuftragsangaben
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderNumber)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderNumber)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderNumberL)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderID)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderID)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderIDL)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderDate)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderDate)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderDateL)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkLieferdatum)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbLieferdatum)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkZahlmethod)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbPayment)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbPaymentL)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkNL)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbNL)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbNLL)
        Me.pnlAuftragsangaben.Controls.Add(Me.txtNLBezeichnung)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfoL)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo2)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo2)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo2L)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo3)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo3)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo3L)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo4)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo4)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo4L)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo5)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo5)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo5L)
        Me.pnlAuftragsangaben.Controls.Add(Me.chkOrderInfo6)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo6)
        Me.pnlAuftragsangaben.Controls.Add(Me.cmbOrderInfo6L)
        Me.pnlAuftragsangaben.Location = New System.Drawing.Point(8, 6)
        Me.pnlAuftragsangaben.Name = "pnlAuftragsangaben"
        Me.pnlAuftragsangaben.Size = New System.Drawing.Size(580, 328)
        Me.pnlAuftragsangaben.TabIndex = 0
        Me.chkOrderNumber.AutoSize = True
        Me.chkOrderNumber.Location = New System.Drawing.Point(3, 5)
        Me.chkOrderNumber.Name = "chkOrderNumber"
        Me.chkOrderNumber.TabIndex = 0
        Me.chkOrderNumber.Text = "Auftragsnummer"
        Me.cmbOrderNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderNumber.Enabled = False
        Me.cmbOrderNumber.Location = New System.Drawing.Point(140, 3)
        Me.cmbOrderNumber.Name = "cmbOrderNumber"
        Me.cmbOrderNumber.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderNumber.TabIndex = 1
        Me.cmbOrderNumberL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderNumberL.Enabled = False
        Me.cmbOrderNumberL.Location = New System.Drawing.Point(235, 3)
        Me.cmbOrderNumberL.Name = "cmbOrderNumberL"
        Me.cmbOrderNumberL.Size = New System.Drawing.Size(55, 21)
        Me.cmbOrderNumberL.TabIndex = 2
        Me.chkOrderID.AutoSize = True
        Me.chkOrderID.Location = New System.Drawing.Point(3, 32)
        Me.chkOrderID.Name = "chkOrderID"
        Me.chkOrderID.TabIndex = 3
        Me.chkOrderID.Text = "Bestellnummer"
        Me.cmbOrderID.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderID.Enabled = False
        Me.cmbOrderID.Location = New System.Drawing.Point(140, 30)
        Me.cmbOrderID.Name = "cmbOrderID"
        Me.cmbOrderID.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderID.TabIndex = 4
        Me.cmbOrderIDL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderIDL.Enabled = False
        Me.cmbOrderIDL.Location = New System.Drawing.Point(235, 30)
        Me.cmbOrderIDL.Name = "cmbOrderIDL"
        Me.cmbOrderIDL.Size = New System.Drawing.Size(55, 21)
        Me.cmbOrderIDL.TabIndex = 5
        Me.chkOrderDate.AutoSize = True
        Me.chkOrderDate.Location = New System.Drawing.Point(3, 59)
        Me.chkOrderDate.Name = "chkOrderDate"
        Me.chkOrderDate.TabIndex = 6
        Me.chkOrderDate.Text = "Auftragsdatum"
        Me.cmbOrderDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderDate.Enabled = False
        Me.cmbOrderDate.Location = New System.Drawing.Point(140, 57)
        Me.cmbOrderDate.Name = "cmbOrderDate"
        Me.cmbOrderDate.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderDate.TabIndex = 7
        Me.cmbOrderDateL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderDateL.Enabled = False
        Me.cmbOrderDateL.Location = New System.Drawing.Point(235, 57)
        Me.cmbOrderDateL.Name = "cmbOrderDateL"
        Me.cmbOrderDateL.Size = New System.Drawing.Size(55, 21)
        Me.cmbOrderDateL.TabIndex = 8
        Me.chkLieferdatum.AutoSize = True
        Me.chkLieferdatum.Location = New System.Drawing.Point(3, 86)
        Me.chkLieferdatum.Name = "chkLieferdatum"
        Me.chkLieferdatum.TabIndex = 9
        Me.chkLieferdatum.Text = "Lieferdatum"
        Me.cmbLieferdatum.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLieferdatum.Enabled = False
        Me.cmbLieferdatum.Location = New System.Drawing.Point(140, 84)
        Me.cmbLieferdatum.Name = "cmbLieferdatum"
        Me.cmbLieferdatum.Size = New System.Drawing.Size(90, 21)
        Me.cmbLieferdatum.TabIndex = 10
        Me.chkZahlmethod.AutoSize = True
        Me.chkZahlmethod.Location = New System.Drawing.Point(3, 113)
        Me.chkZahlmethod.Name = "chkZahlmethod"
        Me.chkZahlmethod.TabIndex = 11
        Me.chkZahlmethod.Text = "Zahlungsart"
        Me.cmbPayment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPayment.Enabled = False
        Me.cmbPayment.Location = New System.Drawing.Point(140, 111)
        Me.cmbPayment.Name = "cmbPayment"
        Me.cmbPayment.Size = New System.Drawing.Size(90, 21)
        Me.cmbPayment.TabIndex = 12
        Me.cmbPaymentL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPaymentL.Enabled = False
        Me.cmbPaymentL.Location = New System.Drawing.Point(235, 111)
        Me.cmbPaymentL.Name = "cmbPaymentL"
        Me.cmbPaymentL.Size = New System.Drawing.Size(55, 21)
        Me.cmbPaymentL.TabIndex = 13
        Me.chkNL.AutoSize = True
        Me.chkNL.Location = New System.Drawing.Point(3, 140)
        Me.chkNL.Name = "chkNL"
        Me.chkNL.TabIndex = 14
        Me.chkNL.Text = "Versandkosten"
        Me.cmbNL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNL.Enabled = False
        Me.cmbNL.Location = New System.Drawing.Point(140, 138)
        Me.cmbNL.Name = "cmbNL"
        Me.cmbNL.Size = New System.Drawing.Size(90, 21)
        Me.cmbNL.TabIndex = 15
        Me.cmbNLL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNLL.Location = New System.Drawing.Point(235, 138)
        Me.cmbNLL.Name = "cmbNLL"
        Me.cmbNLL.Size = New System.Drawing.Size(55, 21)
        Me.cmbNLL.TabIndex = 16
        Me.txtNLBezeichnung.Enabled = False
        Me.txtNLBezeichnung.Location = New System.Drawing.Point(140, 165)
        Me.txtNLBezeichnung.Name = "txtNLBezeichnung"
        Me.txtNLBezeichnung.Size = New System.Drawing.Size(150, 20)
        Me.txtNLBezeichnung.TabIndex = 17
        Me.chkOrderInfo.AutoSize = True
        Me.chkOrderInfo.Location = New System.Drawing.Point(300, 5)
        Me.chkOrderInfo.Name = "chkOrderInfo"
        Me.chkOrderInfo.TabIndex = 18
        Me.chkOrderInfo.Text = "Auftragsinfo 1"
        Me.cmbOrderInfo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo.Enabled = False
        Me.cmbOrderInfo.Location = New System.Drawing.Point(437, 3)
        Me.cmbOrderInfo.Name = "cmbOrderInfo"
        Me.cmbOrderInfo.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo.TabIndex = 19
        Me.cmbOrderInfoL.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfoL.Enabled = False
        Me.cmbOrderInfoL.Location = New System.Drawing.Point(532, 3)
        Me.cmbOrderInfoL.Name = "cmbOrderInfoL"
        Me.cmbOrderInfoL.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfoL.TabIndex = 20
        Me.chkOrderInfo2.AutoSize = True
        Me.chkOrderInfo2.Location = New System.Drawing.Point(300, 32)
        Me.chkOrderInfo2.Name = "chkOrderInfo2"
        Me.chkOrderInfo2.TabIndex = 21
        Me.chkOrderInfo2.Text = "Auftragsinfo 2"
        Me.cmbOrderInfo2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo2.Enabled = False
        Me.cmbOrderInfo2.Location = New System.Drawing.Point(437, 30)
        Me.cmbOrderInfo2.Name = "cmbOrderInfo2"
        Me.cmbOrderInfo2.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo2.TabIndex = 22
        Me.cmbOrderInfo2L.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo2L.Enabled = False
        Me.cmbOrderInfo2L.Location = New System.Drawing.Point(532, 30)
        Me.cmbOrderInfo2L.Name = "cmbOrderInfo2L"
        Me.cmbOrderInfo2L.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfo2L.TabIndex = 23
        Me.chkOrderInfo3.AutoSize = True
        Me.chkOrderInfo3.Location = New System.Drawing.Point(300, 59)
        Me.chkOrderInfo3.Name = "chkOrderInfo3"
        Me.chkOrderInfo3.TabIndex = 24
        Me.chkOrderInfo3.Text = "Auftragsinfo 3"
        Me.cmbOrderInfo3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo3.Enabled = False
        Me.cmbOrderInfo3.Location = New System.Drawing.Point(437, 57)
        Me.cmbOrderInfo3.Name = "cmbOrderInfo3"
        Me.cmbOrderInfo3.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo3.TabIndex = 25
        Me.cmbOrderInfo3L.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo3L.Enabled = False
        Me.cmbOrderInfo3L.Location = New System.Drawing.Point(532, 57)
        Me.cmbOrderInfo3L.Name = "cmbOrderInfo3L"
        Me.cmbOrderInfo3L.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfo3L.TabIndex = 26
        Me.chkOrderInfo4.AutoSize = True
        Me.chkOrderInfo4.Location = New System.Drawing.Point(300, 86)
        Me.chkOrderInfo4.Name = "chkOrderInfo4"
        Me.chkOrderInfo4.TabIndex = 27
        Me.chkOrderInfo4.Text = "Auftragsinfo 4"
        Me.cmbOrderInfo4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo4.Enabled = False
        Me.cmbOrderInfo4.Location = New System.Drawing.Point(437, 84)
        Me.cmbOrderInfo4.Name = "cmbOrderInfo4"
        Me.cmbOrderInfo4.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo4.TabIndex = 28
        Me.cmbOrderInfo4L.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo4L.Enabled = False
        Me.cmbOrderInfo4L.Location = New System.Drawing.Point(532, 84)
        Me.cmbOrderInfo4L.Name = "cmbOrderInfo4L"
        Me.cmbOrderInfo4L.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfo4L.TabIndex = 29
        Me.chkOrderInfo5.AutoSize = True
        Me.chkOrderInfo5.Location = New System.Drawing.Point(300, 113)
        Me.chkOrderInfo5.Name = "chkOrderInfo5"
        Me.chkOrderInfo5.TabIndex = 30
        Me.chkOrderInfo5.Text = "Auftragsinfo 5"
        Me.cmbOrderInfo5.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo5.Enabled = False
        Me.cmbOrderInfo5.Location = New System.Drawing.Point(437, 111)
        Me.cmbOrderInfo5.Name = "cmbOrderInfo5"
        Me.cmbOrderInfo5.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo5.TabIndex = 31
        Me.cmbOrderInfo5L.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo5L.Enabled = False
        Me.cmbOrderInfo5L.Location = New System.Drawing.Point(532, 111)
        Me.cmbOrderInfo5L.Name = "cmbOrderInfo5L"
        Me.cmbOrderInfo5L.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfo5L.TabIndex = 32
        Me.chkOrderInfo6.AutoSize = True
        Me.chkOrderInfo6.Location = New System.Drawing.Point(300, 140)
        Me.chkOrderInfo6.Name = "chkOrderInfo6"
        Me.chkOrderInfo6.TabIndex = 33
        Me.chkOrderInfo6.Text = "Auftragsinfo 6"
        Me.cmbOrderInfo6.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo6.Enabled = False
        Me.cmbOrderInfo6.Location = New System.Drawing.Point(437, 138)
        Me.cmbOrderInfo6.Name = "cmbOrderInfo6"
        Me.cmbOrderInfo6.Size = New System.Drawing.Size(90, 21)
        Me.cmbOrderInfo6.TabIndex = 34
        Me.cmbOrderInfo6L.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderInfo6L.Enabled = False
        Me.cmbOrderInfo6L.Location = New System.Drawing.Point(532, 138)
        Me.cmbOrderInfo6L.Name = "cmbOrderInfo6L"
        Me.cmbOrderInfo6L.Size = New System.Drawing.Size(45, 21)
        Me.cmbOrderInfo6L.TabIndex = 35
        Me.chkOrdersZusammenfassen.AutoSize = True
        Me.chkOrdersZusammenfassen.Location = New System.Drawing.Point(594, 10)
        Me.chkOrdersZusammenfassen.Name = "chkOrdersZusammenfassen"
        Me.chkOrdersZusammenfassen.TabIndex = 1
        Me.chkOrdersZusammenfassen.Text = "Aufträge zusammenfassen über:"
        Me.cmbZusammenfassen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbZusammenfassen.Enabled = False
        Me.cmbZusammenfassen.Items.AddRange(New Object() {"Kundennummer", "E-Mail", "Auftragsnummer", "Bestellnummer", "Adresse", "Projektnummer", "Debitorennummer"})
        Me.cmbZusammenfassen.Location = New System.Drawing.Point(612, 33)
        Me.cmbZusammenfassen.Name = "cmbZusammenfassen"
        Me.cmbZusammenfassen.Size = New System.Drawing.Size(150, 21)
        Me.cmbZusammenfassen.TabIndex = 2
        Me.chkOrdersLieferInBeschreibung.AutoSize = True
        Me.chkOrdersLieferInBeschreibung.Location = New System.Drawing.Point(594, 65)
        Me.chkOrdersLieferInBeschreibung.Name = "chkOrdersLieferInBeschreibung"
        Me.chkOrdersLieferInBeschreibung.TabIndex = 3
        Me.chkOrdersLieferInBeschreibung.Text = "Lieferanschrift in die Beschreibung"
        'grpProfile
        Me.grpProfile.Controls.Add(Me.lstProfile)
        Me.grpProfile.Location = New System.Drawing.Point(8, 6)
        Me.grpProfile.Name = "grpProfile"
        Me.grpProfile.Size = New System.Drawing.Size(213, 328)
        Me.grpProfile.TabIndex = 0
        Me.grpProfile.Text = "gespeicherte Profile"
        Me.lstProfile.Location = New System.Drawing.Point(6, 19)
        Me.lstProfile.Name = "lstProfile"
        Me.lstProfile.Sorted = True
        Me.lstProfile.Size = New System.Drawing.Size(201, 303)
        Me.lstProfile.TabIndex = 0
        Me.btnLaden.Enabled = False
        Me.btnLaden.Location = New System.Drawing.Point(227, 195)
        Me.btnLaden.Name = "btnLaden"
        Me.btnLaden.Size = New System.Drawing.Size(150, 23)
        Me.btnLaden.TabIndex = 1
        Me.btnLaden.Text = "Profil laden"
        Me.btnImport.Location = New System.Drawing.Point(227, 224)
        Me.btnImport.Name = "btnImport"
        Me.btnImport.Size = New System.Drawing.Size(150, 23)
        Me.btnImport.TabIndex = 2
        Me.btnImport.Text = "Profil importieren"
        Me.btnExport.Enabled = False
        Me.btnExport.Location = New System.Drawing.Point(227, 253)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(150, 23)
        Me.btnExport.TabIndex = 3
        Me.btnExport.Text = "Profil exportieren"
        Me.btnRename.Enabled = False
        Me.btnRename.Location = New System.Drawing.Point(227, 282)
        Me.btnRename.Name = "btnRename"
        Me.btnRename.Size = New System.Drawing.Size(150, 23)
        Me.btnRename.TabIndex = 4
        Me.btnRename.Text = "Profil umbenennen"
        Me.btnDelete.Enabled = False
        Me.btnDelete.Location = New System.Drawing.Point(227, 311)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(150, 23)
        Me.btnDelete.TabIndex = 5
        Me.btnDelete.Text = "Profil löschen"
        'frmSettingsEbay
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 400)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnSaveNew)
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmSettingsEbay"
        CType(Me.FileSystemWatcher, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub
End Class
