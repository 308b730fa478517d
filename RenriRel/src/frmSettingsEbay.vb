Partial Public Class frmSettingsEbay
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets the active profile to the import defaults. Only these three settings are written;
    ''' every other profile value stays as it was, and selectedProfile must already be set.
    ''' </summary>
    Private Sub LoadStandard()
        ' The row layout is set here. ShowProfile turns this value into the checked state of
        ' rdOrderExRow and rdOrderExOne, so only those two values select a radio.
        selectedProfile.TableFormat = Profile.tblFormat.AuftragProExcelZeile
        ' Zero leaves no spacing between the items of an order.
        selectedProfile.OrderItemAbstand = 0
        ' ShowProfile uses csvType directly as the position in cmbCSVType, so this enum value's
        ' number must match the item order of that combo.
        selectedProfile.csvType = Profile.csvTypelist.semikolongetrennt
    End Sub

    ''' <summary>
    ''' Fills the lists, starts watching the profile folder and shows Main.selectedProfile. A
    ''' profile that was never saved (no selectedProfilePath) gets the eBay defaults first.
    ''' </summary>
    Private Sub frmSettingsEbay_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' FillColumns recurses into child controls, so combos inside nested group boxes and panels
        ' get their 1 to 100 lists too. This must happen before ShowProfile, because WinForms
        ' throws if SelectedIndex is set past the end of an empty combo.
        For Each grp As Control In {grpAnschrift, GroupBox4, GroupBox8, GroupBox11, pnlAuftragsangaben}
            FillColumns(grp)
        Next
        ' The loop runs from 1 through Count, so CompanyPaths is indexed 1-based here. ShowProfile
        ' later finds LexwareDatabase among these entries with FindStringExact.
        For i = 1 To lc.CompanyPaths.Count
            cmbLexwareDatabase.Items.Add(lc.CompanyPaths(i))
        Next
        ' CreateDirectory does nothing if the folder exists. Without it, setting
        ' FileSystemWatcher.Path and the GetFiles call in the list refresh would throw on a first
        ' run.
        IO.Directory.CreateDirectory(Serializer.ProfilePath)
        FileSystemWatcher.Path = Serializer.ProfilePath
        FileSystemWatcher.EnableRaisingEvents = True
        ' The watcher reports only later changes, so the list is filled once by hand here. The
        ' call also sets the button states through lstProfile_Click.
        FileSystemWatcher_ProfileListChanged(Nothing, Nothing)
        ' LoadStandard runs before ShowProfile so that the controls show the defaults and not the
        ' unset values.
        If String.IsNullOrEmpty(selectedProfilePath) Then LoadStandard()
        ShowProfile()
    End Sub

    ''' <summary>
    ''' Column and row combos list 1 to 100; their index is the 0-based column or row that the
    ''' import reads. Combos that already have items (enums, free fields) keep them.
    ''' </summary>
    Private Sub FillColumns(parent As Control)
        ' Recursion goes into every child, not only containers, so a combo found at any depth
        ' under the group is handled.
        For Each c As Control In parent.Controls
            ' The Items.Count check keeps combos that already have items from getting numbers
            ' added after their own entries.
            If TypeOf c Is ComboBox AndAlso CType(c, ComboBox).Items.Count = 0 Then
                ' Item text is the position plus one: a stored column index of 4 selects the fifth
                ' item, "5". Without these items, any stored index of 0 or more would throw when
                ' assigned.
                CType(c, ComboBox).Items.AddRange(Enumerable.Range(1, 100).Select(Function(i) CStr(i)).ToArray)
            End If
            FillColumns(c)
        Next
    End Sub

    ''' <summary>
    ''' Shows Main.selectedProfile in the controls. Each assignment raises the control's handler,
    ''' which writes the same value back (see frmSettingsEbay.Handlers.vb). ImportStartZeile,
    ''' ItemNrFreifeldIdx and AdresseText1toFreifeld are stored one above the combo position. A radio
    ''' group's handler writes the whole group, so the groups are set from the values read before.
    ''' </summary>
    Private Sub ShowProfile()
        With selectedProfile
            ' FindStringExact returns -1 when the stored database is not in the list.
            ' SelectedIndex -1 just leaves the combo without a selection.
            cmbLexwareDatabase.SelectedIndex = cmbLexwareDatabase.FindStringExact(.LexwareDatabase)
            ' These assignments raise the TextChanged handlers below, which copy the same text
            ' back into the profile.
            txtInput.Text = .Importpath : txtOutput.Text = .Exportpath
            ' ImportStartZeile is a 1-based row number. For example, a value of 3 gives index 2,
            ' which shows "3".
            cmbCSVType.SelectedIndex = .csvType : cmbImportAbZeile.SelectedIndex = .ImportStartZeile - 1
            ' Example: checking rbnImportOrders can uncheck its siblings, and their handlers
            ' rewrite ImportAdress and ImportItems before those radios are assigned. importData
            ' still holds the values from before the rewrite.
            Dim importData = {.ImportOrders, .ImportAdress, .ImportItems}, tableFormat = .TableFormat, pos = .CreateOrderPosAs
            rbnImportOrders.Checked = importData(0) : rbnImportAdress.Checked = importData(1) : rbnImportItems.Checked = importData(2)
            ' Each radio gets the result of a comparison, so a TableFormat equal to neither value
            ' leaves both radios unchecked.
            rdOrderExOne.Checked = (tableFormat = Profile.tblFormat.AuftragProExcelDatei) : rdOrderExRow.Checked = (tableFormat = Profile.tblFormat.AuftragProExcelZeile)
            ' The same pattern applies to the three position modes. If CreateOrderPosAs matches
            ' none of them, no radio in the group is checked.
            rbnStammArtikelOnly.Checked = (pos = Profile.OrderPosFormat.nur_Stammartikel) : rbnManuelPosOnly.Checked = (pos = Profile.OrderPosFormat.nur_manuelle_Positionen) : rbnCheckAddManuellePos.Checked = (pos = Profile.OrderPosFormat.unbekannte_als_manuelle_Position)
            chkCreateStammartikel.Checked = .CreateArtikel : chkArtikelnummer.Checked = .CheckArtikelnummer : chkArtikelbestand.Checked = .CheckArtikelLagerbestand
            ' Standardsteuer is converted with CStr and matched as text against the tax combo's
            ' items. Preisangaben is used directly as an item position.
            cmb_Standardsteueer.SelectedIndex = cmb_Standardsteueer.FindStringExact(CStr(.Standardsteuer)) : cmb_brutto_netto.SelectedIndex = .Preisangaben : chkSteuerbarUmsatz.Checked = .WebOrdersUmsatzsteuerbar
            ' Each address field has three controls: a checkbox, a column combo and a second
            ' combo. The Idx values here go unshifted into SelectedIndex.
            chkAnrede.Checked = .AdresseAnrede : cmbAnrede.SelectedIndex = .AdresseAnredeIdx : cmbAnredeZ.SelectedIndex = .AdresseAnredeZIdx
            chkFirma.Checked = .AdresseFirma : cmbFirma.SelectedIndex = .AdresseFirmaIdx : cmbFirmaZ.SelectedIndex = .AdresseFirmaZIdx
            chkName.Checked = .AdresseName : cmbName.SelectedIndex = .AdresseNameIdx : cmbNameZ.SelectedIndex = .AdresseNameZIdx
            chkVorname.Checked = .AdresseVorname : cmbVorname.SelectedIndex = .AdresseVornameIdx : cmbVornameZ.SelectedIndex = .AdresseVornameZIdx
            chkZusatz.Checked = .AdresseZusatz : cmbZusatz.SelectedIndex = .AdresseZusatzIdx : cmbZusatzZ.SelectedIndex = .AdresseZusatzZIdx
            chkAnsprech.Checked = .AdresseAnsprech : cmbAnsprech.SelectedIndex = .AdresseAnsprechIdx : cmbAnsprechZ.SelectedIndex = .AdresseAnsprechZIdx
            chkStrasse.Checked = .AdresseStrasse : cmbStrasse.SelectedIndex = .AdresseStrasseIdx : cmbStrasseZ.SelectedIndex = .AdresseStrasseZIdx
            chkHausnummer.Checked = .AdresseHausnummer : cmbHausnummer.SelectedIndex = .AdresseHausnummerIdx : cmbHausnummerZ.SelectedIndex = .AdresseHausnummerZIdx
            chkOrt.Checked = .AdresseOrt : cmbOrt.SelectedIndex = .AdresseOrtIdx : cmbOrtZ.SelectedIndex = .AdresseOrtZIdx
            chkPLZ.Checked = .AdressePLZ : cmbPLZ.SelectedIndex = .AdressePLZIdx : cmbPLZZ.SelectedIndex = .AdressePLZZIdx
            chkLand.Checked = .AdresseLand : cmbLand.SelectedIndex = .AdresseLandIdx : cmbLandZ.SelectedIndex = .AdresseLandZIdx
            chkTel1.Checked = .AdresseTel1 : cmbTel1.SelectedIndex = .AdresseTel1Idx : cmbTel1Z.SelectedIndex = .AdresseTel1ZIdx
            chkTel2.Checked = .AdresseTel2 : cmbTel2.SelectedIndex = .AdresseTel2Idx : cmbTel2Z.SelectedIndex = .AdresseTel2ZIdx
            chkTel3.Checked = .AdresseTel3 : cmbTel3.SelectedIndex = .AdresseTel3Idx : cmbTel3Z.SelectedIndex = .AdresseTel3ZIdx
            chkMobil.Checked = .AdresseMobil : cmbMobil.SelectedIndex = .AdresseMobilIdx : cmbMobilZ.SelectedIndex = .AdresseMobilZIdx
            chkFax.Checked = .AdresseFax : cmbFax.SelectedIndex = .AdresseFaxIdx : cmbFaxZ.SelectedIndex = .AdresseFaxZIdx
            chkEmail.Checked = .AdresseEmail : cmbEmail.SelectedIndex = .AdresseEmailIdx : cmbEmailZ.SelectedIndex = .AdresseEmailZIdx
            chkemail2.Checked = .AdresseEmail2 : cmbemail2.SelectedIndex = .AdresseEmail2Idx : cmbEmail2Z.SelectedIndex = .AdresseEmail2ZIdx
            chkWeb.Checked = .AdresseWeb : cmbWeb.SelectedIndex = .AdresseWebIdx : cmbWebZ.SelectedIndex = .AdresseWebZIdx
            chkClientNo.Checked = .OrderClientIdChk : cmbClientNo.SelectedIndex = .OrderClientIdIdx : cmbClientNoZ.SelectedIndex = .OrderClientIdZIdx
            ' Unlike its neighbours, the free-field target is stored 1-based. A stored 1 selects
            ' index 0, shown as "1".
            chkFreifeldText1.Checked = .AdresseFreifeldText1Chk : cmbText1.SelectedIndex = .AdresseFreifeldText1Idx : cmbText1ToFreifeld.SelectedIndex = .AdresseText1toFreifeld - 1
            ' Both radios come from the same Boolean, one negated, so exactly one of them ends up
            ' checked.
            rbnClientNoStatic.Checked = .OrderClientIDStaticChk : rbnKundendatenVerwenden.Checked = Not .OrderClientIDStaticChk : txtClientNoStatic.Text = .OrderClientIDStatic : chkKundennummer.Checked = .CheckKundennummer
            chkCreateClient.Checked = .CreateClient : chkUpdateClient.Checked = .UpdateClient : chkLieferanschrift.Checked = .LieferAnschrift : chkLieferAdrAsKdLieferadr.Checked = .UpdateLieferadresse
            chkItemNo.Checked = .OrderItemNoChk : cmbItemNo.SelectedIndex = .OrderItemNoIdx : chkQty.Checked = .OrderItemQtyChk : cmbQty.SelectedIndex = .OrderItemQtyIdx
            ' OrderItemAbstand is used directly as the combo position, so the 0 from LoadStandard
            ' selects the first item.
            chkQtyGift.Checked = .OrderItemQtyGiftChk : cmbQtyGift.SelectedIndex = .OrderItemQtyGiftIdx : cmbArtikelabstand.SelectedIndex = .OrderItemAbstand
            chkItemMatchcode.Checked = .ItemMatchcodeChk : cmbItemMatchcode.SelectedIndex = .ItemMatchcodeIdx : chkItemBezeichnung.Checked = .ItemBezeichnungChk : cmbItemBezeichnung.SelectedIndex = .ItemBezeichnungIdx
            chkItemBeschreibung.Checked = .ItemBeschreibungChk : cmbItemBeschreibung.SelectedIndex = .ItemBeschreibungIdx
            chkItemBeschreibungNeverFilled.Checked = .ItemBeschreibungLeer : chkItemBeschreibungMischenChk.Checked = .ItemBeschreibungMischen
            chkItemEinzelpreis.Checked = .ItemEinzelpreisChk : cmbItemEinzelpreis.SelectedIndex = .ItemEinzelpreisIdx : cmbPreisePro.SelectedIndex = .ItemPreisePro
            ' ItemNrFreifeldIdx is stored one higher than the combo position, just like the
            ' free-field target above.
            chkItemSteuer.Checked = .ItemSteuerChk : cmbItemSteuer.SelectedIndex = .ItemSteuerIdx : chkItemNrFreifeld.Checked = .ItemNrFreifeldChk : cmbItemNrFreifeld.SelectedIndex = .ItemNrFreifeldIdx - 1
            chkOrderNumber.Checked = .OrderNumberChk : cmbOrderNumber.SelectedIndex = .OrderNumberIdx : cmbOrderNumberL.SelectedIndex = .OrderNumberLIdx
            chkOrderID.Checked = .OrderIDChk : cmbOrderID.SelectedIndex = .OrderIDIdx : cmbOrderIDL.SelectedIndex = .OrderIDLIdx
            chkOrderDate.Checked = .OrderDateChk : cmbOrderDate.SelectedIndex = .OrderDateIdx : cmbOrderDateL.SelectedIndex = .OrderDateLIdx
            chkOrderInfo.Checked = .OrderInfoChk : cmbOrderInfo.SelectedIndex = .OrderInfoIdx : cmbOrderInfoL.SelectedIndex = .OrderInfoLIdx
            chkOrderInfo2.Checked = .OrderInfo2Chk : cmbOrderInfo2.SelectedIndex = .OrderInfo2Idx : cmbOrderInfo2L.SelectedIndex = .OrderInfo2LIdx
            chkOrderInfo3.Checked = .OrderInfo3Chk : cmbOrderInfo3.SelectedIndex = .OrderInfo3Idx : cmbOrderInfo3L.SelectedIndex = .OrderInfo3LIdx
            chkOrderInfo4.Checked = .OrderInfo4Chk : cmbOrderInfo4.SelectedIndex = .OrderInfo4Idx : cmbOrderInfo4L.SelectedIndex = .OrderInfo4LIdx
            chkOrderInfo5.Checked = .OrderInfo5Chk : cmbOrderInfo5.SelectedIndex = .OrderInfo5Idx : cmbOrderInfo5L.SelectedIndex = .OrderInfo5LIdx
            chkOrderInfo6.Checked = .OrderInfo6Chk : cmbOrderInfo6.SelectedIndex = .OrderInfo6Idx : cmbOrderInfo6L.SelectedIndex = .OrderInfo6LIdx
            chkLieferdatum.Checked = .OrderDeliveryDateChk : cmbLieferdatum.SelectedIndex = .OrderDeliveryDateIdx
            chkZahlmethod.Checked = .OrderPaymentIdChk : cmbPayment.SelectedIndex = .OrderPaymentIdIdx : cmbPaymentL.SelectedIndex = .OrderPaymentIdZIdx
            chkNL.Checked = .OrderNLChk : cmbNL.SelectedIndex = .OrderNLIdx : cmbNLL.SelectedIndex = .OrderNLLIdx : txtNLBezeichnung.Text = .OrderNLBezeichnung
            ' OrdersZusammenfassenUeber is stored as the item position in cmbZusammenfassen.
            chkOrdersZusammenfassen.Checked = .OrdersZusammenfassen : cmbZusammenfassen.SelectedIndex = .OrdersZusammenfassenUeber : chkOrdersLieferInBeschreibung.Checked = .OrdersShippingAddressInDescription
        End With
    End Sub

    Private Sub txtInput_TextChanged(sender As Object, e As EventArgs) Handles txtInput.TextChanged
        ' This runs on every keystroke. It also runs when ShowProfile or the browse button sets
        ' the text, so the profile always matches the box.
        selectedProfile.Importpath = txtInput.Text
    End Sub
    Private Sub txtOutput_TextChanged(sender As Object, e As EventArgs) Handles txtOutput.TextChanged
        selectedProfile.Exportpath = txtOutput.Text
    End Sub
    Private Sub cmdBrowseInput_Click(sender As Object, e As EventArgs) Handles cmdBrowseInput.Click
        ' Only the text box is set here. Its TextChanged handler then updates the profile. On
        ' Cancel, nothing changes.
        If fbdFolder.ShowDialog() = DialogResult.OK Then txtInput.Text = fbdFolder.SelectedPath
    End Sub
    Private Sub cmdBrowseOutput_Click(sender As Object, e As EventArgs) Handles cmdBrowseOutput.Click
        ' Both browse buttons share the fbdFolder dialog, so this one opens at whatever folder was
        ' last chosen.
        If fbdFolder.ShowDialog() = DialogResult.OK Then txtOutput.Text = fbdFolder.SelectedPath
    End Sub

#Region "Profilverwaltung"
    ''' <summary>
    ''' A profile is the file &lt;name&gt;.xml in Serializer.ProfilePath; lstProfile shows the names.
    ''' The global profile in the same folder has no extension and is not listed.
    ''' </summary>
    Private Function ProfileFile(name As String) As String
        ' Example: the name "Shop" becomes Shop.xml inside ProfilePath, which is the same form the
        ' list shows without its extension.
        Return IO.Path.Combine(Serializer.ProfilePath, name & ".xml")
    End Function

    ''' <summary>
    ''' The list is rebuilt in full on every create, delete or rename. This makes saving under a new
    ''' name, import, rename and delete all show up without an explicit refresh.
    ''' </summary>
    Private Sub FileSystemWatcher_ProfileListChanged(sender As Object, e As EventArgs) Handles FileSystemWatcher.Created, FileSystemWatcher.Deleted, FileSystemWatcher.Renamed
        lstProfile.Items.Clear()
        ' The *.xml filter is what keeps the global profile, which has no extension, out of the
        ' list.
        For Each f In IO.Directory.GetFiles(Serializer.ProfilePath, "*.xml")
            lstProfile.Items.Add(IO.Path.GetFileNameWithoutExtension(f))
        Next
        ' Clear drops any selection, so the button states are recomputed and the selection buttons
        ' end up disabled.
        lstProfile_Click(Nothing, Nothing)
    End Sub

    Private Sub lstProfile_Click(sender As Object, e As EventArgs) Handles lstProfile.Click
        ' Laden, Export, Umbenennen and Löschen act on the selected profile.
        Dim gewählt As Boolean = lstProfile.SelectedIndex >= 0
        btnLaden.Enabled = gewählt : btnExport.Enabled = gewählt : btnRename.Enabled = gewählt : btnDelete.Enabled = gewählt
    End Sub

    Private Sub btnLaden_Click(sender As Object, e As EventArgs) Handles btnLaden.Click, lstProfile.MouseDoubleClick
        ' A double-click on an empty part of the list arrives here with no selection, so it is
        ' ignored.
        If lstProfile.SelectedIndex < 0 Then Return
        frmMain.LoadProfile(ProfileFile(lstProfile.SelectedItem))
        frmMain.SaveStandardProfile()
        ' ShowProfile reads selectedProfile again, so the controls show whatever LoadProfile left
        ' there.
        ShowProfile()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' A profile that has no file yet cannot be overwritten, so the user is asked for a name
        ' instead.
        If String.IsNullOrEmpty(selectedProfilePath) Then
            btnSaveNew_Click(sender, e)
        Else
            Serializer.SerializeProfile(selectedProfile, selectedProfilePath, GetType(Profile))
        End If
    End Sub

    ''' <summary>
    ''' Saves the current settings under a new name, which then becomes the active profile file and
    ''' the one the next start opens (as a loaded profile does).
    ''' </summary>
    Private Sub btnSaveNew_Click(sender As Object, e As EventArgs) Handles btnSaveNew.Click
        Dim name As String = InputBox("Name des neuen Profils:", "neues Profil anlegen")
        ' InputBox returns "" both on Cancel and when the text is empty. Either way, nothing is
        ' saved.
        If name = "" Then Return
        ' The path is set before serializing, so later plain saves go to this new file. The
        ' watcher's Created event adds the name to the list.
        selectedProfilePath = ProfileFile(name)
        Serializer.SerializeProfile(selectedProfile, selectedProfilePath, GetType(Profile))
        frmMain.SaveStandardProfile()
    End Sub

    Private Sub btnRename_Click(sender As Object, e As EventArgs) Handles btnRename.Click
        ' The button is enabled only while an item is selected, so SelectedItem is set here.
        Dim alt As String = ProfileFile(lstProfile.SelectedItem)
        ' The current name is offered as the default text.
        Dim name As String = InputBox("neuer Name des Profils:", "Profil umbenennen", lstProfile.SelectedItem)
        If name = "" Then Return
        ' File.Move throws if a profile with the new name already exists.
        IO.File.Move(alt, ProfileFile(name))
        Dim datei = Function(p As String) p?.Substring(p.LastIndexOfAny({"\"c, "/"c}) + 1) ' the profile's file name, after "\" or "/"
        ' Only file names are compared. For example, both "C:\P\Shop.xml" and "D:/x/Shop.xml" give
        ' "Shop.xml". An unsaved profile has no path, so datei returns Nothing, which does not
        ' match and is not repointed.
        If datei(alt) = datei(selectedProfilePath) Then selectedProfilePath = ProfileFile(name)
        ' If the renamed file was the startup profile, the global profile must point to the new
        ' name and is saved again right away.
        If datei(alt) = datei(globalProfile.Standardprofildatei) Then
            globalProfile.Standardprofildatei = ProfileFile(name)
            ' This file is written without an extension, so the *.xml listing still skips it.
            Serializer.SerializeProfile(globalProfile, Serializer.ProfilePath & "\" & lic.License.LicenseType, GetType(ProfileGlobal))
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ' The file is deleted only on Yes. The watcher's Deleted event then removes the name from
        ' the list.
        If MessageBox.Show("Profil " & lstProfile.SelectedItem & " löschen?", "Profil löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            IO.File.Delete(ProfileFile(lstProfile.SelectedItem))
        End If
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        If OpenFileDialog.ShowDialog() = DialogResult.OK Then
            ' The file keeps its name. Without overwrite, File.Copy throws if that name already
            ' exists. A file not ending in .xml is copied but never listed.
            IO.File.Copy(OpenFileDialog.FileName, IO.Path.Combine(Serializer.ProfilePath, IO.Path.GetFileName(OpenFileDialog.FileName)))
        End If
    End Sub

    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
            ' The copy is named after the list entry plus .xml, and overwrite is True, so an
            ' existing file with that name in the target folder is replaced.
            IO.File.Copy(ProfileFile(lstProfile.SelectedItem), IO.Path.Combine(FolderBrowserDialog.SelectedPath, lstProfile.SelectedItem & ".xml"), True)
        End If
    End Sub
#End Region

End Class
