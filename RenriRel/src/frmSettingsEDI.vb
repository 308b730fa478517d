Partial Public Class frmSettingsEDI
    Inherits System.Windows.Forms.Form

    Private Sub chkdescrmischen_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkdescrmischen.CheckedChanged
        selectedProfile.ItemBeschreibungMischen = chkdescrmischen.Checked
        ' Mixing descriptions needs item descriptions, so checking this box also turns on the
        ' description option. Unchecking it leaves the description option as it is.
        If chkdescrmischen.Checked = True Then
            ' The profile is set directly as well as through the checkbox, so the profile is
            ' correct whatever the description box's own handler does.
            selectedProfile.ItemBeschreibungChk = True
            chkItemDescription.Checked = True
        End If
    End Sub

    Private Sub chkbestellnr_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkbestellnr.CheckedChanged
        selectedProfile.OrderIDExists = chkbestellnr.Checked
    End Sub

    Private Sub chkKontakt_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkKontakt.CheckedChanged
        selectedProfile.OrderKontakt = chkKontakt.Checked
    End Sub

    Private Sub chkSammelbestellnummer_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkSammelbestellnummer.CheckedChanged
        selectedProfile.OrderSammelbestellnummerChk = chkSammelbestellnummer.Checked
        ' The collective order number list can only be edited while its option is on.
        cmbSammelbestellnummer.Enabled = chkSammelbestellnummer.Checked
    End Sub

    ''' <summary>
    ''' This is the only place on this page that writes OrderEDIExportBearbeiter. The two handlers
    ''' that enable this box reach the profile only by clearing the box.
    ''' </summary>
    Private Sub chkEDIExportBearbeiter_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkEDIExportBearbeiter.CheckedChanged
        selectedProfile.OrderEDIExportBearbeiter = chkEDIExportBearbeiter.Checked

    End Sub

    Private Sub chkKundengruppe_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkKundengruppe.CheckedChanged
        ' Unchecking keeps Export_nach_Kundengruppen as it is. The stored group ids stay in the
        ' profile, so turning the box on again brings back the same selection.
        selectedProfile.chkExport_nach_Kundengruppen = chkKundengruppe.Checked
        clbKundengruppe.Enabled = chkKundengruppe.Checked
        ' Marking the EDI export editor is only offered while either the standard editor box or
        ' customer-group export is checked. This reads the standard editor box as it is at this
        ' moment.
        chkEDIExportBearbeiter.Enabled = chkStandardbearbeiter.Checked Or chkKundengruppe.Checked
        ' Clearing the disabled box raises chkEDIExportBearbeiter_CheckedChanged, which writes False to
        ' the profile, so a hidden option does not stay switched on.
        If chkEDIExportBearbeiter.Enabled = False Then chkEDIExportBearbeiter.Checked = False
    End Sub

    Private Sub chkNoAnschriftInKoptext_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkNoAnschriftInKoptext.CheckedChanged

        selectedProfile.OrdersEDI_Anschrift_in_Kopftext_entfernen = chkNoAnschriftInKoptext.Checked

    End Sub

    Private Sub CheckAuftragsartwählbar_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckAuftragsartwählbar.CheckedChanged
        selectedProfile.OrderEDIAuftragsartAuswahl = CheckAuftragsartwählbar.Checked
    End Sub
    Private Sub ChkPositionMitCharge_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles ChkPositionMitCharge.CheckedChanged
        selectedProfile.ItemChargeChk = ChkPositionMitCharge.Checked
    End Sub

    Private Sub ChkImportAsNotiz_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles ChkImportAsNotiz.CheckedChanged
        selectedProfile.Importfile2Notiz = ChkImportAsNotiz.Checked

    End Sub

    Private Sub chkMarkierungX_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkMarkierungX.CheckedChanged

        selectedProfile.OrderExportXmarkierungsfreifeldChk = chkMarkierungX.Checked

    End Sub

    Private Sub chkArtikelnummer_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkArtikelnummer.CheckedChanged
        selectedProfile.CheckArtikelnummer = chkArtikelnummer.Checked
    End Sub

    Private Sub chkLagerbuchung_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkLagerbuchung.CheckedChanged
        selectedProfile.OrderLagerbuchung = chkLagerbuchung.Checked
    End Sub

    Private Sub ChkEDIArtikelNrOnly_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles ChkEDIArtikelNrOnly.CheckedChanged
        selectedProfile.ChkEDIArtikelNrOnly = ChkEDIArtikelNrOnly.Checked

    End Sub

    ''' <summary>
    ''' Fills the lists and the controls from selectedProfile (again after Laden). Each assignment
    ''' raises the control's handler, which writes the same value back. chkEDIExportBearbeiter is
    ''' set last, after the two boxes that enable it, so their handlers do not clear it. A radio
    ''' group's handler writes the whole group, so the groups are set from the values read before.
    ''' </summary>
    Private Sub frmSettingsEDI_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        ' Creates the profile folder if it is missing and leaves an existing one as it is.
        ' FileSystemWatcher.Path rejects a folder that does not exist, and Directory.GetFiles in
        ' FileSystemWatcher_Changed needs the folder too.
        IO.Directory.CreateDirectory(Serializer.ProfilePath)
        FileSystemWatcher.Path = Serializer.ProfilePath
        ' The watcher reacts only to later Created, Deleted and Renamed events. So the profile
        ' list is filled by hand here, on the first load and on every reload after Laden.
        FileSystemWatcher_Changed(sender, e)
        ' Cleared first because btnLaden_Click runs this whole method again. Without it, each
        ' reload would append the company paths a second time.
        cmbLexwareDatabase.Items.Clear()
        ' lc.CompanyPaths is read from index 1 up to Count.
        For i = 1 To lc.CompanyPaths.Count
            cmbLexwareDatabase.Items.Add(lc.CompanyPaths(i))
        Next
        ' Filled before the combos below are selected, so FindStringExact can find the saved
        ' debtor account and customer. Selecting the company below can refill them again through
        ' cmbLexwareDatabase_SelectedIndexChanged.
        FillCompanyLists()
        ' FindStringExact gives -1 for a company not in the list, which leaves no selection. The
        ' handler writes the profile only for an index of 0 or more, so the stored company is
        ' kept.
        cmbLexwareDatabase.SelectedIndex = cmbLexwareDatabase.FindStringExact(selectedProfile.LexwareDatabase)
        txtInput.Text = selectedProfile.Importpath : txtOutput.Text = selectedProfile.Exportpath
        cmbEDIDaticodierung.SelectedIndex = selectedProfile.Dateicodierung
        Dim importData = {selectedProfile.ImportOrders, selectedProfile.ImportAdress, selectedProfile.ImportItems}, pos = selectedProfile.CreateOrderPosAs
        ' Assigning True to one button unchecks the others in its group. Each such change raises
        ' rbnImport_CheckedChanged.
        rbnImportOrders.Checked = importData(0) : rbnImportAdress.Checked = importData(1) : rbnImportItems.Checked = importData(2)
        ' Each of the three position formats checks only its own button. For example,
        ' unbekannte_als_manuelle_Position checks only rbnCheckAddManuellePos.
        rbnStammArtikelOnly.Checked = (pos = Profile.OrderPosFormat.nur_Stammartikel) : rbnManuelPosOnly.Checked = (pos = Profile.OrderPosFormat.nur_manuelle_Positionen) : rbnCheckAddManuellePos.Checked = (pos = Profile.OrderPosFormat.unbekannte_als_manuelle_Position)
        rbnPos_CheckedChanged(sender, e) ' also when the shown button did not change, so OrderItemNoChk follows it
        ' An account that is not in cmbDebit's list gives -1. It then stays in the profile,
        ' because cmbDebit_SelectedIndexChanged ignores -1.
        chkDebit.Checked = selectedProfile.DebitorenkontoFestChk : cmbDebit.SelectedIndex = cmbDebit.FindStringExact(selectedProfile.DebitorenkontoFest)
        chkClientNoDefault.Checked = selectedProfile.OrderClientIdDefaultChk : cmbClientNoDefault.SelectedIndex = cmbClientNoDefault.FindStringExact(selectedProfile.OrderClientIdDefault)
        txtGLN.Text = selectedProfile.GLNFirma
        chkFreifeldGLNRG.Checked = selectedProfile.OrderClientIdChk
        ' Unlike the free-field combos below, OrderClientIdIdx is the list index itself. Index 0
        ' selects the customer number entry and index 3 the customer free field 3.
        cmbFreifeldGLNRG.SelectedIndex = selectedProfile.OrderClientIdIdx
        chkFreifeldGLNWE.Checked = selectedProfile.OrderGLNWarenempfängerfreifeldChk
        ' Stored free fields count from 1 and the list from 0, so Auftragsfreifeld 3 selects index
        ' 2. A stored 0 gives -1, which is an empty selection.
        cmbFreifeldGLNWE.SelectedIndex = selectedProfile.OrderGLNWarenempfängerfreifeld - 1
        chkFreifeldGLNWEE.Checked = selectedProfile.OrderGLNWarenendempfängerfreifeldChk
        cmbFreifeldGLNWEE.SelectedIndex = selectedProfile.OrderGLNWarenendempfängerfreifeld - 1
        chkEDIAbsender.Checked = selectedProfile.OrderAbsenderEDIChk
        cmbEDIAbsenderFF.SelectedIndex = selectedProfile.OrderAbsenderEDIFF - 1
        chkVersanddatum.Checked = selectedProfile.DeliveryDateChk
        cmbVersanddatumFreifeld.SelectedIndex = selectedProfile.DeliveryDateFreifeld - 1
        chkRFFAFF.Checked = selectedProfile.OrderRFFAFFChk
        cmbRFFAFF.SelectedIndex = selectedProfile.OrderRFFAFFFreifeld - 1
        chkMarkierung.Checked = selectedProfile.OrderExportmarkierungsfreifeldChk
        cmbMarkierung.SelectedIndex = selectedProfile.OrderExportmarkierungsfreifeld - 1
        ' Set after chkMarkierung, so the stored value is the last one written, whatever
        ' chkMarkierung's handler cleared before.
        chkMarkierungX.Checked = selectedProfile.OrderExportXmarkierungsfreifeldChk
        chkItemNrFreifeld.Checked = selectedProfile.ItemNrFreifeldChk
        cmbItemNrFreifeld.SelectedIndex = selectedProfile.ItemNrFreifeldIdx - 1
        chkImportdate.Checked = Not selectedProfile.OrderDateChk
        chkItemDescription.Checked = selectedProfile.ItemBeschreibungChk
        ' Set after chkItemDescription. When this box turns on, its handler can still switch the
        ' description option on over a stored False.
        chkdescrmischen.Checked = selectedProfile.ItemBeschreibungMischen
        chkItemPosNr.Checked = selectedProfile.ItemPosNrAusDatei
        chkArtikelZusammenfassen.Checked = selectedProfile.ItemsZusammenfassen
        ' Checked only when orders are merged and the merge key is the order number. A profile
        ' that merges over another key shows the box unchecked.
        chkOrderACDzusammenfassen.Checked = selectedProfile.OrdersZusammenfassen And selectedProfile.OrdersZusammenfassenUeber = Profile.ZusammenfassenAuftraege.Auftragsnummer
        chkPreiseausLexware.Checked = selectedProfile.EDIEinzelpreisAusLexware
        chkbestellnr.Checked = selectedProfile.OrderIDExists
        chkKontakt.Checked = selectedProfile.OrderKontakt
        chkSammelbestellnummer.Checked = selectedProfile.OrderSammelbestellnummerChk
        cmbSammelbestellnummer.SelectedIndex = selectedProfile.OrderSammelbestellnummerFreifeld - 1
        chkNoAnschriftInKoptext.Checked = selectedProfile.OrdersEDI_Anschrift_in_Kopftext_entfernen
        CheckAuftragsartwählbar.Checked = selectedProfile.OrderEDIAuftragsartAuswahl
        ChkPositionMitCharge.Checked = selectedProfile.ItemChargeChk
        ChkImportAsNotiz.Checked = selectedProfile.Importfile2Notiz
        ChkEDIArtikelNrOnly.Checked = selectedProfile.ChkEDIArtikelNrOnly
        chkArtikelnummer.Checked = selectedProfile.CheckArtikelnummer : chkLagerbuchung.Checked = selectedProfile.OrderLagerbuchung
        cmbStandardbearbeiter.SelectedItem = selectedProfile.OrderBearbeiter
        chkStandardbearbeiter.Checked = selectedProfile.OrderBearbeiterChk
        chkKundengruppe.Checked = selectedProfile.chkExport_nach_Kundengruppen
        chkEDIExportBearbeiter.Checked = selectedProfile.OrderEDIExportBearbeiter
    End Sub

    ''' <summary>
    ''' The lists that come from the connected company, again when another company is chosen.
    ''' </summary>
    Private Sub FillCompanyLists()
        ' All four lists are cleared first, so choosing another company replaces their entries
        ' instead of adding to those of the previous one.
        cmbStandardbearbeiter.Items.Clear() : clbKundengruppe.Items.Clear() : cmbDebit.Items.Clear() : cmbClientNoDefault.Items.Clear()
        ' Debtor accounts are the ones Lexware.CreateDebtorsAccount makes: category 128.
        For Each row As DataRow In lc.GetTable("SELECT lNr FROM BH_Kontenplan WHERE ulKategorie = 128 ORDER BY lNr").Rows
            ' Added as text, so FindStringExact in frmSettingsEDI_Load can match the saved
            ' DebitorenkontoFest.
            cmbDebit.Items.Add(CStr(row("lNr")))
        Next
        For Each row As DataRow In lc.GetTable("SELECT KundenNr FROM FK_Kunde ORDER BY KundenNr").Rows
            ' Added as the raw column value. FindStringExact compares the shown text with
            ' OrderClientIdDefault.
            cmbClientNoDefault.Items.Add(row("KundenNr"))
        Next
        For Each row As DataRow In lc.GetTable("SELECT Text FROM FK_Bearbeiter ORDER BY Text").Rows
            cmbStandardbearbeiter.Items.Add(row("Text"))
        Next
        ' Set before the rows are added, so each entry shows szBezeichnung while the item itself
        ' stays the whole DataRowView.
        clbKundengruppe.DisplayMember = "szBezeichnung"
        ' Iterating DefaultView yields DataRowView items. These keep lID for
        ' clbKundengruppe_ItemCheck to read.
        For Each row As DataRowView In lc.GetTable("SELECT lID, szBezeichnung FROM FK_Kundengruppen ORDER BY szBezeichnung").DefaultView
            ' An entry starts checked when its lID is in Export_nach_Kundengruppen. Without that
            ' array, every group starts unchecked.
            clbKundengruppe.Items.Add(row, selectedProfile.Export_nach_Kundengruppen IsNot Nothing AndAlso selectedProfile.Export_nach_Kundengruppen.Contains(CInt(row("lID"))))
        Next
    End Sub

    Private Sub cmbLexwareDatabase_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbLexwareDatabase.SelectedIndexChanged
        ' With no selection the profile keeps its company, and the steps below connect that
        ' company again.
        If cmbLexwareDatabase.SelectedIndex >= 0 Then selectedProfile.LexwareDatabase = cmbLexwareDatabase.Text
        ' The chosen company is connected at once, as frmMain.LoadProfile connects a loaded profile's.
        lc.Company = selectedProfile.LexwareDatabase
        ' LexwareCheck runs only after a successful connection, so lexV keeps its old value when
        ' connecting fails. The lists are refilled either way.
        If lc.ConnectToCompany() Then frmMain.LexwareCheck()
        FillCompanyLists()
    End Sub

    Private Sub txtInput_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtInput.TextChanged
        ' Each keystroke updates the profile in memory. The profile file changes only through
        ' btnSave_Click.
        selectedProfile.Importpath = txtInput.Text
    End Sub

    Private Sub txtOutput_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtOutput.TextChanged
        selectedProfile.Exportpath = txtOutput.Text
    End Sub

    Private Sub cmdBrowseInput_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseInput.Click
        ' Cancelling the dialog leaves the path unchanged. A chosen folder reaches the profile
        ' through txtInput_TextChanged.
        If fbdFolder.ShowDialog() = DialogResult.OK Then txtInput.Text = fbdFolder.SelectedPath
    End Sub

    Private Sub cmdBrowseOutput_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseOutput.Click
        If fbdFolder.ShowDialog() = DialogResult.OK Then txtOutput.Text = fbdFolder.SelectedPath
    End Sub

    ''' <summary>
    ''' The list is in the order of Dateicodierung as EDI.Open reads it: 0 = UTF-8, 1 = ISO-8859-1.
    ''' </summary>
    Private Sub cmbEDIDaticodierung_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbEDIDaticodierung.SelectedIndexChanged
        selectedProfile.Dateicodierung = cmbEDIDaticodierung.SelectedIndex
    End Sub

    Private Sub rbnImport_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbnImportOrders.CheckedChanged, rbnImportAdress.CheckedChanged, rbnImportItems.CheckedChanged
        ' Each of the three buttons raises this handler as it turns on or off. Writing all three
        ' flags each time means the last call matches the buttons: switching from orders to items
        ' writes ImportItems True and the other two False.
        selectedProfile.ImportOrders = rbnImportOrders.Checked : selectedProfile.ImportAdress = rbnImportAdress.Checked : selectedProfile.ImportItems = rbnImportItems.Checked
    End Sub

    Private Sub rbnPos_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbnStammArtikelOnly.CheckedChanged, rbnManuelPosOnly.CheckedChanged, rbnCheckAddManuellePos.CheckedChanged
        ' The three checks are independent. With no button checked, CreateOrderPosAs keeps its
        ' previous value.
        If rbnStammArtikelOnly.Checked Then selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.nur_Stammartikel
        If rbnManuelPosOnly.Checked Then selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.nur_manuelle_Positionen
        If rbnCheckAddManuellePos.Checked Then selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        ' With nur manuelle Positionen this is False. frmMPInputBox then puts the "MP" code into
        ' the profile's ItemEANIdx column instead of OrderItemNoIdx.
        selectedProfile.OrderItemNoChk = Not rbnManuelPosOnly.Checked ' the import links a line to a master article only under this key
    End Sub

    ''' <summary>
    ''' A fixed debtor account and a default customer; a value not in the list keeps the profile's.
    ''' </summary>
    Private Sub chkDebit_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkDebit.CheckedChanged
        selectedProfile.DebitorenkontoFestChk = chkDebit.Checked
    End Sub

    Private Sub cmbDebit_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbDebit.SelectedIndexChanged
        If cmbDebit.SelectedIndex >= 0 Then selectedProfile.DebitorenkontoFest = cmbDebit.Text
    End Sub

    Private Sub chkClientNoDefault_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkClientNoDefault.CheckedChanged
        selectedProfile.OrderClientIdDefaultChk = chkClientNoDefault.Checked
        ' The combo is enabled only while the option is on. The stored customer stays in the
        ' profile when the option is turned off.
        cmbClientNoDefault.Enabled = chkClientNoDefault.Checked
    End Sub

    Private Sub cmbClientNoDefault_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbClientNoDefault.SelectedIndexChanged
        ' A selection of -1 leaves the stored customer. So a list that is cleared and refilled can
        ' still select it again in frmSettingsEDI_Load.
        If cmbClientNoDefault.SelectedIndex >= 0 Then selectedProfile.OrderClientIdDefault = cmbClientNoDefault.Text
    End Sub

    Private Sub txtGLN_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtGLN.TextChanged
        selectedProfile.GLNFirma = txtGLN.Text
    End Sub

    ''' <summary>
    ''' GLN of the invoice recipient / supplier: 0 = customer number, 1 to 6 = customer free field,
    ''' 7 = address supplement, as EDI.GetGLN and the NAD lookups read OrderClientIdIdx.
    ''' </summary>
    Private Sub chkFreifeldGLNRG_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkFreifeldGLNRG.CheckedChanged
        selectedProfile.OrderClientIdChk = chkFreifeldGLNRG.Checked
        cmbFreifeldGLNRG.Enabled = chkFreifeldGLNRG.Checked
    End Sub

    Private Sub cmbFreifeldGLNRG_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbFreifeldGLNRG.SelectedIndexChanged
        ' Stored as the list index, without the +1 used below. Index 0 stands for the customer
        ' number and index 7 for the address supplement.
        selectedProfile.OrderClientIdIdx = cmbFreifeldGLNRG.SelectedIndex
    End Sub

    ''' <summary>
    ''' The free-field combos below store the position plus one (Auftragsfreifeld 1 = 1), the number
    ''' the EDI code appends to szUserdefined. For the goods recipient 7 and 8 are the delivery
    ''' note and the first delivery address supplement, for the final recipient 7 is the goods recipient.
    ''' </summary>
    Private Sub chkFreifeldGLNWE_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkFreifeldGLNWE.CheckedChanged
        selectedProfile.OrderGLNWarenempfängerfreifeldChk = chkFreifeldGLNWE.Checked
        cmbFreifeldGLNWE.Enabled = chkFreifeldGLNWE.Checked
    End Sub

    Private Sub cmbFreifeldGLNWE_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbFreifeldGLNWE.SelectedIndexChanged
        ' Adds back the 1 that frmSettingsEDI_Load subtracts. The third entry, index 2, stores 3;
        ' index 6 stores 7, the delivery note.
        selectedProfile.OrderGLNWarenempfängerfreifeld = cmbFreifeldGLNWE.SelectedIndex + 1
    End Sub

    Private Sub chkFreifeldGLNWEE_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkFreifeldGLNWEE.CheckedChanged
        selectedProfile.OrderGLNWarenendempfängerfreifeldChk = chkFreifeldGLNWEE.Checked
        cmbFreifeldGLNWEE.Enabled = chkFreifeldGLNWEE.Checked
    End Sub

    Private Sub cmbFreifeldGLNWEE_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbFreifeldGLNWEE.SelectedIndexChanged
        ' Same rule as above: index 6 stores 7, which for the final recipient stands for the goods
        ' recipient.
        selectedProfile.OrderGLNWarenendempfängerfreifeld = cmbFreifeldGLNWEE.SelectedIndex + 1
    End Sub

    Private Sub chkEDIAbsender_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkEDIAbsender.CheckedChanged
        selectedProfile.OrderAbsenderEDIChk = chkEDIAbsender.Checked
        cmbEDIAbsenderFF.Enabled = chkEDIAbsender.Checked
    End Sub

    Private Sub cmbEDIAbsenderFF_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbEDIAbsenderFF.SelectedIndexChanged
        ' Same +1 rule. frmSettingsEDI_Load reads OrderAbsenderEDIFF - 1 back into this list.
        selectedProfile.OrderAbsenderEDIFF = cmbEDIAbsenderFF.SelectedIndex + 1
    End Sub

    Private Sub chkVersanddatum_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkVersanddatum.CheckedChanged
        selectedProfile.DeliveryDateChk = chkVersanddatum.Checked
        cmbVersanddatumFreifeld.Enabled = chkVersanddatum.Checked
    End Sub

    Private Sub cmbVersanddatumFreifeld_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbVersanddatumFreifeld.SelectedIndexChanged
        ' With no entry selected, SelectedIndex + 1 stores 0. frmSettingsEDI_Load turns that 0
        ' back into an empty selection.
        selectedProfile.DeliveryDateFreifeld = cmbVersanddatumFreifeld.SelectedIndex + 1
    End Sub

    Private Sub chkRFFAFF_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkRFFAFF.CheckedChanged
        selectedProfile.OrderRFFAFFChk = chkRFFAFF.Checked
        cmbRFFAFF.Enabled = chkRFFAFF.Checked
    End Sub

    Private Sub cmbRFFAFF_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbRFFAFF.SelectedIndexChanged
        selectedProfile.OrderRFFAFFFreifeld = cmbRFFAFF.SelectedIndex + 1
    End Sub

    Private Sub chkMarkierung_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkMarkierung.CheckedChanged
        selectedProfile.OrderExportmarkierungsfreifeldChk = chkMarkierung.Checked
        cmbMarkierung.Enabled = chkMarkierung.Checked
        ' The 'x' marker is read from the same free field, so it is offered only with the export
        ' date marking and cleared with it.
        chkMarkierungX.Enabled = chkMarkierung.Checked
        If chkMarkierungX.Enabled = False Then chkMarkierungX.Checked = False
    End Sub

    Private Sub cmbMarkierung_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbMarkierung.SelectedIndexChanged
        selectedProfile.OrderExportmarkierungsfreifeld = cmbMarkierung.SelectedIndex + 1
    End Sub

    Private Sub chkItemNrFreifeld_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkItemNrFreifeld.CheckedChanged
        cmbItemNrFreifeld.Enabled = chkItemNrFreifeld.Checked
        selectedProfile.ItemNrFreifeldChk = chkItemNrFreifeld.Checked
    End Sub

    Private Sub cmbItemNrFreifeld_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbItemNrFreifeld.SelectedIndexChanged
        selectedProfile.ItemNrFreifeldIdx = cmbItemNrFreifeld.SelectedIndex + 1
    End Sub

    Private Sub cmbSammelbestellnummer_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbSammelbestellnummer.SelectedIndexChanged
        selectedProfile.OrderSammelbestellnummerFreifeld = cmbSammelbestellnummer.SelectedIndex + 1
    End Sub

    ''' <summary>
    ''' Unchecked means the order date from the file is kept (OrderDateChk); checked means Lexware
    ''' stores the import time as the order date.
    ''' </summary>
    Private Sub chkImportdate_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkImportdate.CheckedChanged
        selectedProfile.OrderDateChk = Not chkImportdate.Checked
    End Sub

    Private Sub chkItemDescription_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkItemDescription.CheckedChanged
        ' chkdescrmischen_CheckedChanged also writes True here. Unchecking this box leaves
        ' ItemBeschreibungMischen on.
        selectedProfile.ItemBeschreibungChk = chkItemDescription.Checked
    End Sub

    Private Sub chkItemPosNr_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkItemPosNr.CheckedChanged
        selectedProfile.ItemPosNrAusDatei = chkItemPosNr.Checked
    End Sub

    Private Sub chkArtikelZusammenfassen_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkArtikelZusammenfassen.CheckedChanged
        selectedProfile.ItemsZusammenfassen = chkArtikelZusammenfassen.Checked
    End Sub

    ''' <summary>
    ''' The EDI parsers merge by RFF+ACD only when orders are merged by order number.
    ''' </summary>
    Private Sub chkOrderACDzusammenfassen_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkOrderACDzusammenfassen.CheckedChanged
        selectedProfile.OrdersZusammenfassen = chkOrderACDzusammenfassen.Checked
        ' Unchecking clears only OrdersZusammenfassen, and the key stays Auftragsnummer. Checking
        ' overwrites any other merge key the profile held.
        If chkOrderACDzusammenfassen.Checked Then selectedProfile.OrdersZusammenfassenUeber = Profile.ZusammenfassenAuftraege.Auftragsnummer
    End Sub

    Private Sub chkPreiseausLexware_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkPreiseausLexware.CheckedChanged
        selectedProfile.EDIEinzelpreisAusLexware = chkPreiseausLexware.Checked
    End Sub

    Private Sub chkStandardbearbeiter_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkStandardbearbeiter.CheckedChanged
        selectedProfile.OrderBearbeiterChk = chkStandardbearbeiter.Checked
        ' Unchecking disables the editor list but keeps OrderBearbeiter in the profile.
        cmbStandardbearbeiter.Enabled = chkStandardbearbeiter.Checked
        ' Same rule as in chkKundengruppe_CheckedChanged.
        chkEDIExportBearbeiter.Enabled = chkStandardbearbeiter.Checked Or chkKundengruppe.Checked
        If chkEDIExportBearbeiter.Enabled = False Then chkEDIExportBearbeiter.Checked = False
    End Sub

    Private Sub cmbStandardbearbeiter_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbStandardbearbeiter.SelectedIndexChanged
        ' Writes the shown text even when no entry is selected. It has no >= 0 check, unlike the
        ' debtor and customer lists.
        selectedProfile.OrderBearbeiter = cmbStandardbearbeiter.Text
    End Sub

    ''' <summary>
    ''' ItemCheck comes before the state changes, so the changed item is taken from e.NewValue.
    ''' </summary>
    Private Sub clbKundengruppe_ItemCheck(sender As System.Object, e As ItemCheckEventArgs) Handles clbKundengruppe.ItemCheck
        ' The id list is rebuilt from all entries on every click. So the stored array follows list
        ' order (by szBezeichnung), not click order.
        Dim ids As New List(Of Integer)
        For i As Integer = 0 To clbKundengruppe.Items.Count - 1
            ' For example, take entries A, B and C with A and C checked. Unchecking C gives
            ' e.Index 2 and NewValue Unchecked, so only A's lID is kept.
            If If(i = e.Index, e.NewValue = CheckState.Checked, clbKundengruppe.GetItemChecked(i)) Then ids.Add(clbKundengruppe.Items(i)("lID"))
        Next
        selectedProfile.Export_nach_Kundengruppen = ids.ToArray
    End Sub

#Region "Profilverwaltung"
    ''' <summary>
    ''' lstProfile lists the profiles, the files &lt;name&gt;.xml in Serializer.ProfilePath. Laden makes the
    ''' selected one the active profile (frmMain.LoadProfile, as at start) and shows it; Speichern
    ''' writes selectedProfile to its file, neues Profil (or a profile without a file) to a new name.
    ''' A profile loaded or saved under a new name is the one the next start opens.
    ''' </summary>
    Private Sub FileSystemWatcher_Changed(sender As Object, e As EventArgs) Handles FileSystemWatcher.Created, FileSystemWatcher.Deleted, FileSystemWatcher.Renamed
        ' Rebuilt from the folder on each change. The names are shown without .xml, which the
        ' buttons below add back.
        lstProfile.Items.Clear()
        For Each f In IO.Directory.GetFiles(Serializer.ProfilePath, "*.xml")
            lstProfile.Items.Add(IO.Path.GetFileNameWithoutExtension(f))
        Next
        ' Clearing the list drops the selection. This call therefore disables the buttons that
        ' need a selected profile until one is picked again.
        lstProfile_SelectedIndexChanged(sender, e)
    End Sub

    Private Sub lstProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstProfile.SelectedIndexChanged
        ' btnLaden, btnExport, btnRename and btnDelete act on lstProfile.SelectedItem. Saving,
        ' saving as new and importing do not need a selection.
        btnLaden.Enabled = lstProfile.SelectedIndex >= 0
        btnExport.Enabled = btnLaden.Enabled : btnRename.Enabled = btnLaden.Enabled : btnDelete.Enabled = btnLaden.Enabled
    End Sub

    Private Sub btnLaden_Click(sender As Object, e As EventArgs) Handles btnLaden.Click, lstProfile.MouseDoubleClick
        ' A double-click also lands here, possibly with nothing selected, so the selection is
        ' checked first.
        If lstProfile.SelectedIndex < 0 Then Return
        ' The name is passed without a folder, and LoadProfile prefixes Serializer.ProfilePath, so
        ' "Kunde" loads ProfilePath\Kunde.xml. If the file has gone, the current profile and its
        ' path stay.
        frmMain.LoadProfile(lstProfile.SelectedItem & ".xml")
        ' Called after LoadProfile, so selectedProfilePath already points to the loaded file when
        ' it is recorded as the start profile.
        frmMain.SaveStandardProfile()
        ' Rereads every control and the company lists from the profile just loaded.
        frmSettingsEDI_Load(sender, e)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click, btnSaveNew.Click
        ' btnSave and btnSaveNew share this handler, and sender tells them apart. A profile that
        ' was never saved has no path and is treated like a new profile.
        If sender Is btnSaveNew OrElse String.IsNullOrEmpty(selectedProfilePath) Then
            Dim name As String = InputBox("Name des neuen Profils:", "neues Profil anlegen")
            ' InputBox returns an empty string on cancel, so nothing is saved then.
            If name = "" Then Return
            selectedProfilePath = Serializer.ProfilePath & "\" & name & ".xml"
            ' Records the new path as the start profile before the profile file itself is written.
            frmMain.SaveStandardProfile()
        End If
        ' Writing a new file raises the watcher's Created event, which adds the name to
        ' lstProfile.
        Serializer.SerializeProfile(selectedProfile, selectedProfilePath, GetType(Profile))
    End Sub

    Private Sub btnRename_Click(sender As Object, e As EventArgs) Handles btnRename.Click
        ' The old path is built before the prompt, which offers the current name as its default.
        Dim alt As String = Serializer.ProfilePath & "\" & lstProfile.SelectedItem & ".xml"
        Dim name As String = InputBox("neuer Name des Profils:", "Profil umbenennen", lstProfile.SelectedItem)
        If name = "" Then Return
        ' File.Move fails if a profile with the new name already exists.
        IO.File.Move(alt, Serializer.ProfilePath & "\" & name & ".xml")
        Dim datei = Function(p As String) p?.Substring(p.LastIndexOfAny({"\"c, "/"c}) + 1) ' the profile's file name, after "\" or "/"
        ' Compares file names only. selectedProfilePath is a full path, while Standardprofildatei
        ' may be a bare name or a path: "...\A.xml" and "A.xml" both give "A.xml".
        If datei(alt) = datei(selectedProfilePath) Then selectedProfilePath = Serializer.ProfilePath & "\" & name & ".xml"
        If datei(alt) = datei(globalProfile.Standardprofildatei) Then
            globalProfile.Standardprofildatei = Serializer.ProfilePath & "\" & name & ".xml"
            ' The changed start profile is saved at once. Otherwise LoadProfile at the next start
            ' would not find the old file and would begin with a new Profile.
            Serializer.SerializeProfile(globalProfile, Serializer.ProfilePath & "\" & lic.License.LicenseType, GetType(ProfileGlobal))
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' The file is removed only on Yes, and the watcher's Deleted event updates the list.
        ' selectedProfilePath is not changed, so saving would write the deleted profile again.
        If MessageBox.Show("Profil " & lstProfile.SelectedItem & " löschen?", "Profil löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            IO.File.Delete(Serializer.ProfilePath & "\" & lstProfile.SelectedItem & ".xml")
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            ' Copies under the same file name without overwriting, so an existing profile of that
            ' name makes File.Copy fail. Only copied .xml files appear in lstProfile.
            IO.File.Copy(OpenFileDialog.FileName, IO.Path.Combine(Serializer.ProfilePath, IO.Path.GetFileName(OpenFileDialog.FileName)))
        End If
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
            ' Overwrites a file of the same name in the chosen folder.
            IO.File.Copy(Serializer.ProfilePath & "\" & lstProfile.SelectedItem & ".xml", IO.Path.Combine(FolderBrowserDialog.SelectedPath, lstProfile.SelectedItem & ".xml"), True)
        End If
    End Sub
#End Region
End Class
