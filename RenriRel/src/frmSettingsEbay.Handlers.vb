Partial Public Class frmSettingsEbay
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every handler here writes straight into Main.selectedProfile, so a change reaches the
    ''' profile as soon as the control changes, with no apply step in this form. Each handler uses
    ''' Main.selectedProfile without a check, so it must be set before any event fires. Setting
    ''' Checked, SelectedIndex or Text from code raises the same events, so filling the controls
    ''' from a profile also writes each value back.
    ''' </summary>
    Private Sub chkMobil_CheckedChanged(sender As Object, e As EventArgs) Handles chkMobil.CheckedChanged
        ' Unchecking writes False and disables the combos but leaves their selected items in
        ' place. Enabling a combo again does not raise SelectedIndexChanged, so checking the box
        ' later writes neither index.
        Main.selectedProfile.AdresseMobil = chkMobil.Checked
        ' The box enables both combos of the pair. The profile keeps their indices while they are
        ' disabled, since the index handlers do not look at the box.
        cmbMobil.Enabled = chkMobil.Checked
        ' cmbMobilZ is the second combo of the mobile pair. Its position is stored as
        ' AdresseMobilZIdx by cmbMobilZ_SelectedIndexChanged further down.
        cmbMobilZ.Enabled = chkMobil.Checked
    End Sub

    Private Sub cmbMobil_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbMobil.SelectedIndexChanged
        ' Index handlers store the combo position, not the item text. Reordering or inserting
        ' items in a combo changes what stored profiles mean. With no item selected, SelectedIndex
        ' is -1 and that -1 is stored.
        Main.selectedProfile.AdresseMobilIdx = cmbMobil.SelectedIndex
    End Sub

    ''' <summary>
    ''' The second e-mail pair works like the mobile pair: the box writes AdresseEmail2 and switches
    ''' cmbemail2 together with cmbEmail2Z.
    ''' </summary>
    Private Sub chkemail2_CheckedChanged(sender As Object, e As EventArgs) Handles chkemail2.CheckedChanged
        Main.selectedProfile.AdresseEmail2 = chkemail2.Checked
        cmbemail2.Enabled = chkemail2.Checked
        ' Both combos of the pair always get the same Enabled value as the box, so this handler
        ' never enables one without the other.
        cmbEmail2Z.Enabled = chkemail2.Checked
    End Sub

    Private Sub cmbemail2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbemail2.SelectedIndexChanged
        ' There is no +1 shift here, so the first item of cmbemail2 is stored as 0, as with the
        ' other address indices.
        Main.selectedProfile.AdresseEmail2Idx = cmbemail2.SelectedIndex
    End Sub

    ''' <summary>
    ''' From here to cmbemail2Z, each Z handler stores the position of one address column's second
    ''' combo as AdresseXZIdx. None of them reads its box; the chkX handlers further down only
    ''' enable or disable these combos.
    ''' </summary>
    Private Sub cmbAnredeZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAnredeZ.SelectedIndexChanged
        Main.selectedProfile.AdresseAnredeZIdx = cmbAnredeZ.SelectedIndex
    End Sub

    ''' <summary>
    ''' Assigning SelectedIndex from code raises this event even while the combo is disabled, so
    ''' AdresseFirmaZIdx can change while chkFirma is off.
    ''' </summary>
    Private Sub cmbFirmaZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFirmaZ.SelectedIndexChanged
        Main.selectedProfile.AdresseFirmaZIdx = cmbFirmaZ.SelectedIndex
    End Sub

    Private Sub cmbNameZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNameZ.SelectedIndexChanged
        Main.selectedProfile.AdresseNameZIdx = cmbNameZ.SelectedIndex
    End Sub

    Private Sub cmbVornameZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbVornameZ.SelectedIndexChanged
        Main.selectedProfile.AdresseVornameZIdx = cmbVornameZ.SelectedIndex
    End Sub

    Private Sub cmbZusatzZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZusatzZ.SelectedIndexChanged
        Main.selectedProfile.AdresseZusatzZIdx = cmbZusatzZ.SelectedIndex
    End Sub

    Private Sub cmbAnsprechZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAnsprechZ.SelectedIndexChanged
        Main.selectedProfile.AdresseAnsprechZIdx = cmbAnsprechZ.SelectedIndex
    End Sub

    Private Sub cmbStrasseZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStrasseZ.SelectedIndexChanged
        Main.selectedProfile.AdresseStrasseZIdx = cmbStrasseZ.SelectedIndex
    End Sub

    Private Sub cmbHausnummerZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHausnummerZ.SelectedIndexChanged
        Main.selectedProfile.AdresseHausnummerZIdx = cmbHausnummerZ.SelectedIndex
    End Sub

    Private Sub cmbOrtZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrtZ.SelectedIndexChanged
        Main.selectedProfile.AdresseOrtZIdx = cmbOrtZ.SelectedIndex
    End Sub

    Private Sub cmbPLZZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPLZZ.SelectedIndexChanged
        Main.selectedProfile.AdressePLZZIdx = cmbPLZZ.SelectedIndex
    End Sub

    Private Sub cmbLandZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLandZ.SelectedIndexChanged
        Main.selectedProfile.AdresseLandZIdx = cmbLandZ.SelectedIndex
    End Sub

    ''' <summary>
    ''' The three phone columns each keep their own pair of indices. Nothing here compares them, so
    ''' two phone columns may hold the same position.
    ''' </summary>
    Private Sub cmbTel1Z_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel1Z.SelectedIndexChanged
        Main.selectedProfile.AdresseTel1ZIdx = cmbTel1Z.SelectedIndex
    End Sub

    Private Sub cmbTel2Z_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel2Z.SelectedIndexChanged
        Main.selectedProfile.AdresseTel2ZIdx = cmbTel2Z.SelectedIndex
    End Sub

    Private Sub cmbTel3Z_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel3Z.SelectedIndexChanged
        Main.selectedProfile.AdresseTel3ZIdx = cmbTel3Z.SelectedIndex
    End Sub

    Private Sub cmbFaxZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFaxZ.SelectedIndexChanged
        Main.selectedProfile.AdresseFaxZIdx = cmbFaxZ.SelectedIndex
    End Sub

    ''' <summary>
    ''' cmbEmailZ pairs with chkEmail, the first e-mail column. The second column uses cmbEmail2Z
    ''' and AdresseEmail2ZIdx below.
    ''' </summary>
    Private Sub cmbEmailZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEmailZ.SelectedIndexChanged
        Main.selectedProfile.AdresseEmailZIdx = cmbEmailZ.SelectedIndex
    End Sub

    Private Sub cmbWebZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWebZ.SelectedIndexChanged
        Main.selectedProfile.AdresseWebZIdx = cmbWebZ.SelectedIndex
    End Sub

    ''' <summary>
    ''' AdresseMobilZIdx is written only here. chkMobil_CheckedChanged enables this combo but does
    ''' not write its index.
    ''' </summary>
    Private Sub cmbMobilZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbMobilZ.SelectedIndexChanged
        Main.selectedProfile.AdresseMobilZIdx = cmbMobilZ.SelectedIndex
    End Sub

    ''' <summary>
    ''' Visual Basic names are not case-sensitive, so the lower-case e in the method name and
    ''' cmbEmail2Z in the Handles clause do not matter; the clause names the same control that
    ''' chkemail2 switches.
    ''' </summary>
    Private Sub cmbemail2Z_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEmail2Z.SelectedIndexChanged
        Main.selectedProfile.AdresseEmail2ZIdx = cmbEmail2Z.SelectedIndex
    End Sub

    Private Sub cmbClientNoZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbClientNoZ.SelectedIndexChanged
        ' cmbClientNoZ has no checkbox in this form, so its index is stored whenever the selection
        ' changes.
        Main.selectedProfile.OrderClientIdZIdx = cmbClientNoZ.SelectedIndex
    End Sub
    ''' <summary>
    ''' In the item handlers Enabled is set before the profile is written, the reverse of the
    ''' address handlers. The order has no effect because neither step reads the other.
    ''' </summary>
    Private Sub chkItemMatchcode_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemMatchcode.CheckedChanged
        cmbItemMatchcode.Enabled = chkItemMatchcode.Checked
        Main.selectedProfile.ItemMatchcodeChk = chkItemMatchcode.Checked
    End Sub

    ''' <summary>
    ''' ItemMatchcodeIdx is the plain combo position, so the first item is 0. Compare
    ''' ItemNrFreifeldIdx below, which is shifted by one.
    ''' </summary>
    Private Sub cmbItemMatchcode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemMatchcode.SelectedIndexChanged
        Main.selectedProfile.ItemMatchcodeIdx = cmbItemMatchcode.SelectedIndex
    End Sub

    ''' <summary>
    ''' chkItemBeschreibungNeverFilled_CheckedChanged also sets cmbItemBeschreibung.Enabled, so
    ''' whichever of the two handlers runs last decides whether the combo is enabled.
    ''' </summary>
    Private Sub chkItemBeschreibung_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemBeschreibung.CheckedChanged
        cmbItemBeschreibung.Enabled = chkItemBeschreibung.Checked
        Main.selectedProfile.ItemBeschreibungChk = chkItemBeschreibung.Checked
    End Sub

    ''' <summary>
    ''' ItemBeschreibungIdx is stored whatever the never-filled and Mischen boxes hold, because this
    ''' handler reads neither of them.
    ''' </summary>
    Private Sub cmbItemBeschreibung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemBeschreibung.SelectedIndexChanged
        Main.selectedProfile.ItemBeschreibungIdx = cmbItemBeschreibung.SelectedIndex
    End Sub

    ''' <summary>
    ''' The name column follows the Matchcode pattern: the box enables one combo and writes
    ''' ItemBezeichnungChk, and the combo writes ItemBezeichnungIdx.
    ''' </summary>
    Private Sub chkItemBezeichnung_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemBezeichnung.CheckedChanged
        cmbItemBezeichnung.Enabled = chkItemBezeichnung.Checked
        Main.selectedProfile.ItemBezeichnungChk = chkItemBezeichnung.Checked
    End Sub

    Private Sub cmbItemBezeichnung_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemBezeichnung.SelectedIndexChanged
        Main.selectedProfile.ItemBezeichnungIdx = cmbItemBezeichnung.SelectedIndex
    End Sub


    ''' <summary>
    ''' The tax column box switches only cmbItemSteuer. The default tax rate picked in
    ''' cmb_Standardsteueer is stored separately as Standardsteuer.
    ''' </summary>
    Private Sub chkItemSteuer_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemSteuer.CheckedChanged
        cmbItemSteuer.Enabled = chkItemSteuer.Checked
        Main.selectedProfile.ItemSteuerChk = chkItemSteuer.Checked
    End Sub

    ''' <summary>
    ''' ItemSteuerIdx holds a combo position, while Standardsteuer further down holds the number
    ''' read from the item text.
    ''' </summary>
    Private Sub cmbItemSteuer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemSteuer.SelectedIndexChanged
        Main.selectedProfile.ItemSteuerIdx = cmbItemSteuer.SelectedIndex
    End Sub
    ''' <summary>
    ''' The Handles clause binds this handler to chkItemNrFreifeld.
    ''' </summary>
    Private Sub chkItemNrFreifeld_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemNrFreifeld.CheckedChanged
        cmbItemNrFreifeld.Enabled = chkItemNrFreifeld.Checked
        Main.selectedProfile.ItemNrFreifeldChk = chkItemNrFreifeld.Checked
    End Sub

    Private Sub cmbItemNrFreifeld_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemNrFreifeld.SelectedIndexChanged
        ' The stored value is one above the combo position. The first item (index 0) is saved as
        ' 1, the third (2) as 3, and no selection (-1) as 0. Code that loads this value into the
        ' combo must subtract 1.
        Main.selectedProfile.ItemNrFreifeldIdx = cmbItemNrFreifeld.SelectedIndex + 1
    End Sub
    ''' <summary>
    ''' The unit price box writes the profile first and then switches two combos, the same order as
    ''' in the address handlers.
    ''' </summary>
    Private Sub chkItemEinzelpreis_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemEinzelpreis.CheckedChanged
        Main.selectedProfile.ItemEinzelpreisChk = chkItemEinzelpreis.Checked
        cmbItemEinzelpreis.Enabled = chkItemEinzelpreis.Checked
        ' Besides its own combo, the unit price box also switches cmbPreisePro, whose index is
        ' stored as ItemPreisePro.
        cmbPreisePro.Enabled = chkItemEinzelpreis.Checked
    End Sub

    ''' <summary>
    ''' ItemEinzelpreisIdx and ItemPreisePro are separate values. chkItemEinzelpreis switches both
    ''' combos but writes neither index.
    ''' </summary>
    Private Sub cmbItemEinzelpreis_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemEinzelpreis.SelectedIndexChanged
        Main.selectedProfile.ItemEinzelpreisIdx = cmbItemEinzelpreis.SelectedIndex
    End Sub

    ''' <summary>
    ''' Plain flags like this one only write the profile and enable or disable no other control.
    ''' </summary>
    Private Sub chkOrdersLieferInBeschreibung_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrdersLieferInBeschreibung.CheckedChanged
        Main.selectedProfile.OrdersShippingAddressInDescription = chkOrdersLieferInBeschreibung.Checked
    End Sub

    ''' <summary>
    ''' The order date has a value combo and an L combo. The box enables both, and their positions
    ''' are stored as OrderDateIdx and OrderDateLIdx.
    ''' </summary>
    Private Sub chkOrderDate_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderDate.CheckedChanged
        Main.selectedProfile.OrderDateChk = chkOrderDate.Checked
        cmbOrderDate.Enabled = chkOrderDate.Checked
        cmbOrderDateL.Enabled = chkOrderDate.Checked
    End Sub

    Private Sub cmbOrderDate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderDate.SelectedIndexChanged
        Main.selectedProfile.OrderDateIdx = cmbOrderDate.SelectedIndex
    End Sub
    ''' <summary>
    ''' The L combo index is written whether or not chkOrderDate is checked, because this handler
    ''' does not read the box.
    ''' </summary>
    Private Sub cmbOrderDateL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderDateL.SelectedIndexChanged
        Main.selectedProfile.OrderDateLIdx = cmbOrderDateL.SelectedIndex
    End Sub
    ''' <summary>
    ''' UpdateLieferadresse only mirrors the box, and no other control depends on it here.
    ''' </summary>
    Private Sub chkLieferAdrAsKdLieferadr_CheckedChanged(sender As Object, e As EventArgs) Handles chkLieferAdrAsKdLieferadr.CheckedChanged
        Main.selectedProfile.UpdateLieferadresse = chkLieferAdrAsKdLieferadr.Checked
    End Sub

    ''' <summary>
    ''' UpdateClient and CreateClient are set by separate boxes, and neither handler changes the
    ''' other box.
    ''' </summary>
    Private Sub chkUpdateClient_CheckedChanged(sender As Object, e As EventArgs) Handles chkUpdateClient.CheckedChanged
        Main.selectedProfile.UpdateClient = chkUpdateClient.Checked
    End Sub

    ''' <summary>
    ''' cmbPreisePro is enabled by chkItemEinzelpreis, but its index is stored here even while that
    ''' box is off.
    ''' </summary>
    Private Sub cmbPreisePro_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPreisePro.SelectedIndexChanged
        Main.selectedProfile.ItemPreisePro = cmbPreisePro.SelectedIndex
    End Sub

    ''' <summary>
    ''' Order info 1 follows the order date pattern: one box writing OrderInfoChk and switching a
    ''' value combo and an L combo. Infos 2 to 6 repeat it below with numbered names.
    ''' </summary>
    Private Sub chkOrderInfo_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo.CheckedChanged
        Main.selectedProfile.OrderInfoChk = chkOrderInfo.Checked
        cmbOrderInfo.Enabled = chkOrderInfo.Checked
        cmbOrderInfoL.Enabled = chkOrderInfo.Checked
    End Sub

    Private Sub cmbOrderInfo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo.SelectedIndexChanged
        Main.selectedProfile.OrderInfoIdx = cmbOrderInfo.SelectedIndex
    End Sub
    Private Sub cmbOrderInfoL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfoL.SelectedIndexChanged
        Main.selectedProfile.OrderInfoLIdx = cmbOrderInfoL.SelectedIndex
    End Sub

    ''' <summary>
    ''' These combo handlers come before their box handler. Handles binds each method to its
    ''' control, so the order of methods in this file has no effect.
    ''' </summary>
    Private Sub cmbOrderNumber_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderNumber.SelectedIndexChanged
        Main.selectedProfile.OrderNumberIdx = cmbOrderNumber.SelectedIndex
    End Sub
    Private Sub cmbOrderNumberL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderNumberL.SelectedIndexChanged
        Main.selectedProfile.OrderNumberLIdx = cmbOrderNumberL.SelectedIndex
    End Sub
    ''' <summary>
    ''' chkOrderNumber writes OrderNumberChk and enables both cmbOrderNumber and cmbOrderNumberL,
    ''' like the other order info boxes.
    ''' </summary>
    Private Sub chkOrderNumber_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderNumber.CheckedChanged
        Main.selectedProfile.OrderNumberChk = chkOrderNumber.Checked
        cmbOrderNumber.Enabled = chkOrderNumber.Checked
        cmbOrderNumberL.Enabled = chkOrderNumber.Checked
    End Sub


    ''' <summary>
    ''' The order ID uses the same value and L pattern, with its positions stored as OrderIDIdx and
    ''' OrderIDLIdx.
    ''' </summary>
    Private Sub chkOrderID_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderID.CheckedChanged
        Main.selectedProfile.OrderIDChk = chkOrderID.Checked
        cmbOrderID.Enabled = chkOrderID.Checked
        cmbOrderIDL.Enabled = chkOrderID.Checked
    End Sub

    Private Sub cmbOrderID_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderID.SelectedIndexChanged
        Main.selectedProfile.OrderIDIdx = cmbOrderID.SelectedIndex
    End Sub
    Private Sub cmbOrderIDL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderIDL.SelectedIndexChanged
        Main.selectedProfile.OrderIDLIdx = cmbOrderIDL.SelectedIndex
    End Sub

    ''' <summary>
    ''' This box switches only cmbQtyGift, whereas the order info boxes switch two combos each.
    ''' </summary>
    Private Sub chkQtyGift_CheckedChanged(sender As Object, e As EventArgs) Handles chkQtyGift.CheckedChanged
        Main.selectedProfile.OrderItemQtyGiftChk = chkQtyGift.Checked
        cmbQtyGift.Enabled = chkQtyGift.Checked
    End Sub

    ''' <summary>
    ''' cmbQtyGift and cmbQty are stored under separate properties, OrderItemQtyGiftIdx and
    ''' OrderItemQtyIdx, and each has its own box.
    ''' </summary>
    Private Sub cmbQtyGift_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQtyGift.SelectedIndexChanged
        Main.selectedProfile.OrderItemQtyGiftIdx = cmbQtyGift.SelectedIndex
    End Sub

    ''' <summary>
    ''' For each n from 2 to 6, the box writes OrderInfonChk and enables cmbOrderInfon and
    ''' cmbOrderInfonL. The matching index handlers follow below.
    ''' </summary>
    Private Sub chkOrderInfo2_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo2.CheckedChanged
        Main.selectedProfile.OrderInfo2Chk = chkOrderInfo2.Checked
        cmbOrderInfo2.Enabled = chkOrderInfo2.Checked
        cmbOrderInfo2L.Enabled = chkOrderInfo2.Checked
    End Sub

    Private Sub chkOrderInfo3_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo3.CheckedChanged
        Main.selectedProfile.OrderInfo3Chk = chkOrderInfo3.Checked
        cmbOrderInfo3.Enabled = chkOrderInfo3.Checked
        cmbOrderInfo3L.Enabled = chkOrderInfo3.Checked
    End Sub

    Private Sub chkOrderInfo4_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo4.CheckedChanged
        Main.selectedProfile.OrderInfo4Chk = chkOrderInfo4.Checked
        cmbOrderInfo4.Enabled = chkOrderInfo4.Checked
        cmbOrderInfo4L.Enabled = chkOrderInfo4.Checked
    End Sub

    Private Sub chkOrderInfo5_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo5.CheckedChanged
        Main.selectedProfile.OrderInfo5Chk = chkOrderInfo5.Checked
        cmbOrderInfo5.Enabled = chkOrderInfo5.Checked
        cmbOrderInfo5L.Enabled = chkOrderInfo5.Checked
    End Sub

    Private Sub chkOrderInfo6_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrderInfo6.CheckedChanged
        Main.selectedProfile.OrderInfo6Chk = chkOrderInfo6.Checked
        cmbOrderInfo6.Enabled = chkOrderInfo6.Checked
        cmbOrderInfo6L.Enabled = chkOrderInfo6.Checked
    End Sub

    ''' <summary>
    ''' The five value combos store OrderInfo2Idx to OrderInfo6Idx as plain positions, with -1 when
    ''' nothing is selected.
    ''' </summary>
    Private Sub cmbOrderInfo2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo2.SelectedIndexChanged
        Main.selectedProfile.OrderInfo2Idx = cmbOrderInfo2.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo3.SelectedIndexChanged
        Main.selectedProfile.OrderInfo3Idx = cmbOrderInfo3.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo4_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo4.SelectedIndexChanged
        Main.selectedProfile.OrderInfo4Idx = cmbOrderInfo4.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo5_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo5.SelectedIndexChanged
        Main.selectedProfile.OrderInfo5Idx = cmbOrderInfo5.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo6_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo6.SelectedIndexChanged
        Main.selectedProfile.OrderInfo6Idx = cmbOrderInfo6.SelectedIndex
    End Sub
    ''' <summary>
    ''' The L combos store OrderInfo2LIdx to OrderInfo6LIdx the same way, without reading their
    ''' boxes.
    ''' </summary>
    Private Sub cmbOrderInfo2L_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo2L.SelectedIndexChanged
        Main.selectedProfile.OrderInfo2LIdx = cmbOrderInfo2L.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo3L_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo3L.SelectedIndexChanged
        Main.selectedProfile.OrderInfo3LIdx = cmbOrderInfo3L.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo4L_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo4L.SelectedIndexChanged
        Main.selectedProfile.OrderInfo4LIdx = cmbOrderInfo4L.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo5L_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo5L.SelectedIndexChanged
        Main.selectedProfile.OrderInfo5LIdx = cmbOrderInfo5L.SelectedIndex
    End Sub

    Private Sub cmbOrderInfo6L_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrderInfo6L.SelectedIndexChanged
        Main.selectedProfile.OrderInfo6LIdx = cmbOrderInfo6L.SelectedIndex
    End Sub

    Private Sub cmbCSVType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCSVType.SelectedIndexChanged
        ' csvType is the position in cmbCSVType, so the item order in that combo fixes the stored
        ' value.
        Main.selectedProfile.csvType = cmbCSVType.SelectedIndex
    End Sub

    ''' <summary>
    ''' CheckArtikelnummer is written before the other box is cleared, so it already holds True when
    ''' chkCreateStammartikel_CheckedChanged runs and writes CreateArtikel = False.
    ''' </summary>
    Private Sub chkArtikelnummer_CheckedChanged(sender As Object, e As EventArgs) Handles chkArtikelnummer.CheckedChanged
        Main.selectedProfile.CheckArtikelnummer = chkArtikelnummer.Checked
        ' Checking Artikelnummer clears chkCreateStammartikel, which raises that box's
        ' CheckedChanged if it was checked. Unchecking Artikelnummer leaves chkCreateStammartikel
        ' as it is.
        If chkArtikelnummer.Checked Then chkCreateStammartikel.Checked = False
    End Sub
    ''' <summary>
    ''' CheckKundennummer is a plain flag. Unlike the article number box, it clears no other option.
    ''' </summary>
    Private Sub chkKundennummer_CheckedChanged(sender As Object, e As EventArgs) Handles chkKundennummer.CheckedChanged
        Main.selectedProfile.CheckKundennummer = chkKundennummer.Checked
    End Sub
    ''' <summary>
    ''' CheckArtikelLagerbestand only mirrors the box, and no control is enabled or disabled with
    ''' it.
    ''' </summary>
    Private Sub chkArtikelbestand_CheckedChanged(sender As Object, e As EventArgs) Handles chkArtikelbestand.CheckedChanged
        Main.selectedProfile.CheckArtikelLagerbestand = chkArtikelbestand.Checked
    End Sub

    ''' <summary>
    ''' Disabling chkItemBeschreibung does not change its Checked value, so ItemBeschreibungChk
    ''' keeps whatever it held while the never-filled box is on.
    ''' </summary>
    Private Sub chkItemBeschreibungNeverFilled_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemBeschreibungNeverFilled.CheckedChanged
        chkItemBeschreibung.Enabled = Not chkItemBeschreibungNeverFilled.Checked
        ' Not binds tighter than And, so this reads (Not NeverFilled) And Beschreibung. The combo
        ' is enabled only when the never-filled box is off and the description box is on. Both
        ' operands are Boolean, so And evaluates both sides.
        cmbItemBeschreibung.Enabled = Not chkItemBeschreibungNeverFilled.Checked And chkItemBeschreibung.Checked
        ' ItemBeschreibungLeer is written before the Mischen box is cleared. When the nested
        ' Mischen handler runs, Leer is already True, and it sets ItemBeschreibungMischen to
        ' False.
        Main.selectedProfile.ItemBeschreibungLeer = chkItemBeschreibungNeverFilled.Checked
        ' The never-filled and Mischen options exclude each other. Clearing the other box raises
        ' its handler, but that handler only clears when its own box is checked, so the pair
        ' cannot bounce back and forth.
        If chkItemBeschreibungNeverFilled.Checked Then chkItemBeschreibungMischenChk.Checked = False
    End Sub

    ''' <summary>
    ''' OrdersZusammenfassenUeber is the plain position in cmbZusammenfassen, the combo that
    ''' chkOrdersZusammenfassen enables.
    ''' </summary>
    Private Sub cmbZusammenfassen_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZusammenfassen.SelectedIndexChanged
        Main.selectedProfile.OrdersZusammenfassenUeber = cmbZusammenfassen.SelectedIndex
    End Sub
    ''' <summary>
    ''' The payment box writes OrderPaymentIdChk and switches both cmbPayment and cmbPaymentL, like
    ''' the order info boxes.
    ''' </summary>
    Private Sub chkZahlmethod_CheckedChanged(sender As Object, e As EventArgs) Handles chkZahlmethod.CheckedChanged
        Main.selectedProfile.OrderPaymentIdChk = chkZahlmethod.Checked
        cmbPayment.Enabled = chkZahlmethod.Checked
        cmbPaymentL.Enabled = chkZahlmethod.Checked
    End Sub

    ''' <summary>
    ''' OrderPaymentIdIdx is the plain position, with -1 stored when no item is selected.
    ''' </summary>
    Private Sub cmbPayment_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPayment.SelectedIndexChanged
        Main.selectedProfile.OrderPaymentIdIdx = cmbPayment.SelectedIndex
    End Sub

    Private Sub cmbPaymentL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPaymentL.SelectedIndexChanged
        ' cmbPaymentL stores into OrderPaymentIdZIdx, while the other L combos store into
        ' properties ending in LIdx.
        Main.selectedProfile.OrderPaymentIdZIdx = cmbPaymentL.SelectedIndex
    End Sub

    ''' <summary>
    ''' chkNL writes OrderNLChk and enables the combo and the name box listed below.
    ''' </summary>
    Private Sub chkNL_CheckedChanged(sender As Object, e As EventArgs) Handles chkNL.CheckedChanged
        Main.selectedProfile.OrderNLChk = chkNL.Checked
        cmbNL.Enabled = chkNL.Checked
        ' This box switches cmbNL and the name text box. cmbNLL is not switched here and keeps its
        ' own state.
        txtNLBezeichnung.Enabled = chkNL.Checked
    End Sub
    Private Sub cmbNL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNL.SelectedIndexChanged
        Main.selectedProfile.OrderNLIdx = cmbNL.SelectedIndex
    End Sub
    Private Sub txtNLBezeichnung_TextChanged(sender As Object, e As EventArgs) Handles txtNLBezeichnung.TextChanged
        ' The profile is written first, so an emptied box briefly stores an empty string. For
        ' example, deleting all characters writes "" here, and the check below then replaces it
        ' with the default before the handler returns.
        Main.selectedProfile.OrderNLBezeichnung = txtNLBezeichnung.Text
        ' An empty name is never kept, because clearing the box refills it with the default at
        ' once. Assigning Text here raises TextChanged again, but with a non-empty value, so the
        ' handler runs only one extra time.
        If String.IsNullOrEmpty(Main.selectedProfile.OrderNLBezeichnung) Then
            ' The profile already holds the default before Text is assigned. The nested
            ' TextChanged therefore reads a non-empty value and skips this block.
            Main.selectedProfile.OrderNLBezeichnung = "Versand & Verpackung"
            txtNLBezeichnung.Text = "Versand & Verpackung"
        End If
    End Sub
    ''' <summary>
    ''' OrderNLLIdx is stored whether chkNL is on or off, because this handler does not read the
    ''' box.
    ''' </summary>
    Private Sub cmbNLL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNLL.SelectedIndexChanged
        Main.selectedProfile.OrderNLLIdx = cmbNLL.SelectedIndex
    End Sub

    ''' <summary>
    ''' Free field text 1 uses one box for two combos: it writes AdresseFreifeldText1Chk and enables
    ''' cmbText1ToFreifeld and cmbText1.
    ''' </summary>
    Private Sub chkFreifeldText1_CheckedChanged(sender As Object, e As EventArgs) Handles chkFreifeldText1.CheckedChanged
        Main.selectedProfile.AdresseFreifeldText1Chk = chkFreifeldText1.Checked
        cmbText1ToFreifeld.Enabled = chkFreifeldText1.Checked
        cmbText1.Enabled = chkFreifeldText1.Checked
    End Sub

    Private Sub cmbText1ToFreifeld_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbText1ToFreifeld.SelectedIndexChanged
        ' This uses the same one-based shift as ItemNrFreifeldIdx. Combo index 0 is stored as 1,
        ' and -1 (no selection) becomes 0.
        Main.selectedProfile.AdresseText1toFreifeld = cmbText1ToFreifeld.SelectedIndex + 1
    End Sub
    ''' <summary>
    ''' AdresseFreifeldText1Idx is the plain position, while its partner AdresseText1toFreifeld
    ''' above is shifted by one.
    ''' </summary>
    Private Sub cmbText1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbText1.SelectedIndexChanged
        Main.selectedProfile.AdresseFreifeldText1Idx = cmbText1.SelectedIndex
    End Sub

    ''' <summary>
    ''' The flag is written before the other box is cleared. If never-filled was checked, its
    ''' handler then runs, writes ItemBeschreibungLeer = False, enables chkItemBeschreibung again
    ''' and sets cmbItemBeschreibung.Enabled from chkItemBeschreibung.Checked.
    ''' </summary>
    Private Sub chkItemBeschreibungMischenChk_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemBeschreibungMischenChk.CheckedChanged
        Main.selectedProfile.ItemBeschreibungMischen = chkItemBeschreibungMischenChk.Checked
        ' This mirrors the rule in the never-filled handler: checking either box clears the other.
        If chkItemBeschreibungMischenChk.Checked Then chkItemBeschreibungNeverFilled.Checked = False ' Dont use both settings at the same time
    End Sub

    Private Sub chkLieferdatum_CheckedChanged(sender As Object, e As EventArgs) Handles chkLieferdatum.CheckedChanged
        ' The delivery date box switches only cmbLieferdatum; there is no second combo for this
        ' field.
        Main.selectedProfile.OrderDeliveryDateChk = chkLieferdatum.Checked
        cmbLieferdatum.Enabled = chkLieferdatum.Checked
    End Sub

    ''' <summary>
    ''' OrderDeliveryDateIdx is the plain position in cmbLieferdatum.
    ''' </summary>
    Private Sub cmbLieferdatum_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLieferdatum.SelectedIndexChanged
        Main.selectedProfile.OrderDeliveryDateIdx = cmbLieferdatum.SelectedIndex
    End Sub

    ''' <summary>
    ''' The base address columns follow chkMobil and cmbMobil: the box writes AdresseX and switches
    ''' cmbX and cmbXZ, the combo writes AdresseXIdx.
    ''' </summary>
    Private Sub chkAnrede_CheckedChanged(sender As Object, e As EventArgs) Handles chkAnrede.CheckedChanged
        ' The colons put three statements on one line. They run left to right, doing the same
        ' steps as the separate lines in chkMobil_CheckedChanged.
        Main.selectedProfile.AdresseAnrede = chkAnrede.Checked : cmbAnrede.Enabled = chkAnrede.Checked : cmbAnredeZ.Enabled = chkAnrede.Checked
    End Sub
    Private Sub cmbAnrede_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAnrede.SelectedIndexChanged
        Main.selectedProfile.AdresseAnredeIdx = cmbAnrede.SelectedIndex
    End Sub
    Private Sub chkAnsprech_CheckedChanged(sender As Object, e As EventArgs) Handles chkAnsprech.CheckedChanged
        Main.selectedProfile.AdresseAnsprech = chkAnsprech.Checked : cmbAnsprech.Enabled = chkAnsprech.Checked : cmbAnsprechZ.Enabled = chkAnsprech.Checked
    End Sub
    Private Sub cmbAnsprech_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAnsprech.SelectedIndexChanged
        Main.selectedProfile.AdresseAnsprechIdx = cmbAnsprech.SelectedIndex
    End Sub
    ''' <summary>
    ''' chkEmail covers only the first e-mail column. chkemail2 above handles the second column with
    ''' its own properties.
    ''' </summary>
    Private Sub chkEmail_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmail.CheckedChanged
        Main.selectedProfile.AdresseEmail = chkEmail.Checked : cmbEmail.Enabled = chkEmail.Checked : cmbEmailZ.Enabled = chkEmail.Checked
    End Sub
    Private Sub cmbEmail_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbEmail.SelectedIndexChanged
        Main.selectedProfile.AdresseEmailIdx = cmbEmail.SelectedIndex
    End Sub
    Private Sub chkFax_CheckedChanged(sender As Object, e As EventArgs) Handles chkFax.CheckedChanged
        Main.selectedProfile.AdresseFax = chkFax.Checked : cmbFax.Enabled = chkFax.Checked : cmbFaxZ.Enabled = chkFax.Checked
    End Sub
    Private Sub cmbFax_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFax.SelectedIndexChanged
        Main.selectedProfile.AdresseFaxIdx = cmbFax.SelectedIndex
    End Sub
    Private Sub chkFirma_CheckedChanged(sender As Object, e As EventArgs) Handles chkFirma.CheckedChanged
        Main.selectedProfile.AdresseFirma = chkFirma.Checked : cmbFirma.Enabled = chkFirma.Checked : cmbFirmaZ.Enabled = chkFirma.Checked
    End Sub
    Private Sub cmbFirma_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFirma.SelectedIndexChanged
        Main.selectedProfile.AdresseFirmaIdx = cmbFirma.SelectedIndex
    End Sub
    Private Sub chkHausnummer_CheckedChanged(sender As Object, e As EventArgs) Handles chkHausnummer.CheckedChanged
        Main.selectedProfile.AdresseHausnummer = chkHausnummer.Checked : cmbHausnummer.Enabled = chkHausnummer.Checked : cmbHausnummerZ.Enabled = chkHausnummer.Checked
    End Sub
    Private Sub cmbHausnummer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbHausnummer.SelectedIndexChanged
        Main.selectedProfile.AdresseHausnummerIdx = cmbHausnummer.SelectedIndex
    End Sub
    Private Sub chkLand_CheckedChanged(sender As Object, e As EventArgs) Handles chkLand.CheckedChanged
        Main.selectedProfile.AdresseLand = chkLand.Checked : cmbLand.Enabled = chkLand.Checked : cmbLandZ.Enabled = chkLand.Checked
    End Sub
    Private Sub cmbLand_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLand.SelectedIndexChanged
        Main.selectedProfile.AdresseLandIdx = cmbLand.SelectedIndex
    End Sub
    Private Sub chkName_CheckedChanged(sender As Object, e As EventArgs) Handles chkName.CheckedChanged
        Main.selectedProfile.AdresseName = chkName.Checked : cmbName.Enabled = chkName.Checked : cmbNameZ.Enabled = chkName.Checked
    End Sub
    Private Sub cmbName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbName.SelectedIndexChanged
        Main.selectedProfile.AdresseNameIdx = cmbName.SelectedIndex
    End Sub
    ''' <summary>
    ''' Ort and PLZ are separate columns with separate flags and indices, and nothing in these
    ''' handlers links them.
    ''' </summary>
    Private Sub chkOrt_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrt.CheckedChanged
        Main.selectedProfile.AdresseOrt = chkOrt.Checked : cmbOrt.Enabled = chkOrt.Checked : cmbOrtZ.Enabled = chkOrt.Checked
    End Sub
    Private Sub cmbOrt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOrt.SelectedIndexChanged
        Main.selectedProfile.AdresseOrtIdx = cmbOrt.SelectedIndex
    End Sub
    Private Sub chkPLZ_CheckedChanged(sender As Object, e As EventArgs) Handles chkPLZ.CheckedChanged
        Main.selectedProfile.AdressePLZ = chkPLZ.Checked : cmbPLZ.Enabled = chkPLZ.Checked : cmbPLZZ.Enabled = chkPLZ.Checked
    End Sub
    Private Sub cmbPLZ_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPLZ.SelectedIndexChanged
        Main.selectedProfile.AdressePLZIdx = cmbPLZ.SelectedIndex
    End Sub
    Private Sub chkStrasse_CheckedChanged(sender As Object, e As EventArgs) Handles chkStrasse.CheckedChanged
        Main.selectedProfile.AdresseStrasse = chkStrasse.Checked : cmbStrasse.Enabled = chkStrasse.Checked : cmbStrasseZ.Enabled = chkStrasse.Checked
    End Sub
    Private Sub cmbStrasse_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStrasse.SelectedIndexChanged
        Main.selectedProfile.AdresseStrasseIdx = cmbStrasse.SelectedIndex
    End Sub
    Private Sub chkTel1_CheckedChanged(sender As Object, e As EventArgs) Handles chkTel1.CheckedChanged
        Main.selectedProfile.AdresseTel1 = chkTel1.Checked : cmbTel1.Enabled = chkTel1.Checked : cmbTel1Z.Enabled = chkTel1.Checked
    End Sub
    Private Sub cmbTel1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel1.SelectedIndexChanged
        Main.selectedProfile.AdresseTel1Idx = cmbTel1.SelectedIndex
    End Sub
    Private Sub chkTel2_CheckedChanged(sender As Object, e As EventArgs) Handles chkTel2.CheckedChanged
        Main.selectedProfile.AdresseTel2 = chkTel2.Checked : cmbTel2.Enabled = chkTel2.Checked : cmbTel2Z.Enabled = chkTel2.Checked
    End Sub
    Private Sub cmbTel2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel2.SelectedIndexChanged
        Main.selectedProfile.AdresseTel2Idx = cmbTel2.SelectedIndex
    End Sub
    Private Sub chkTel3_CheckedChanged(sender As Object, e As EventArgs) Handles chkTel3.CheckedChanged
        Main.selectedProfile.AdresseTel3 = chkTel3.Checked : cmbTel3.Enabled = chkTel3.Checked : cmbTel3Z.Enabled = chkTel3.Checked
    End Sub
    Private Sub cmbTel3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTel3.SelectedIndexChanged
        Main.selectedProfile.AdresseTel3Idx = cmbTel3.SelectedIndex
    End Sub
    Private Sub chkVorname_CheckedChanged(sender As Object, e As EventArgs) Handles chkVorname.CheckedChanged
        Main.selectedProfile.AdresseVorname = chkVorname.Checked : cmbVorname.Enabled = chkVorname.Checked : cmbVornameZ.Enabled = chkVorname.Checked
    End Sub
    Private Sub cmbVorname_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbVorname.SelectedIndexChanged
        Main.selectedProfile.AdresseVornameIdx = cmbVorname.SelectedIndex
    End Sub
    Private Sub chkWeb_CheckedChanged(sender As Object, e As EventArgs) Handles chkWeb.CheckedChanged
        Main.selectedProfile.AdresseWeb = chkWeb.Checked : cmbWeb.Enabled = chkWeb.Checked : cmbWebZ.Enabled = chkWeb.Checked
    End Sub
    Private Sub cmbWeb_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWeb.SelectedIndexChanged
        Main.selectedProfile.AdresseWebIdx = cmbWeb.SelectedIndex
    End Sub
    Private Sub chkZusatz_CheckedChanged(sender As Object, e As EventArgs) Handles chkZusatz.CheckedChanged
        Main.selectedProfile.AdresseZusatz = chkZusatz.Checked : cmbZusatz.Enabled = chkZusatz.Checked : cmbZusatzZ.Enabled = chkZusatz.Checked
    End Sub
    Private Sub cmbZusatz_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZusatz.SelectedIndexChanged
        Main.selectedProfile.AdresseZusatzIdx = cmbZusatz.SelectedIndex
    End Sub

    ''' <summary>
    ''' The customer number box switches one combo, cmbClientNo, not two like the address boxes.
    ''' cmbClientNoZ is left as it is.
    ''' </summary>
    Private Sub chkClientNo_CheckedChanged(sender As Object, e As EventArgs) Handles chkClientNo.CheckedChanged
        Main.selectedProfile.OrderClientIdChk = chkClientNo.Checked : cmbClientNo.Enabled = chkClientNo.Checked
    End Sub
    Private Sub cmbClientNo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbClientNo.SelectedIndexChanged
        Main.selectedProfile.OrderClientIdIdx = cmbClientNo.SelectedIndex
    End Sub
    ''' <summary>
    ''' The item number and quantity boxes each write their Chk flag and enable a single combo.
    ''' </summary>
    Private Sub chkItemNo_CheckedChanged(sender As Object, e As EventArgs) Handles chkItemNo.CheckedChanged
        Main.selectedProfile.OrderItemNoChk = chkItemNo.Checked : cmbItemNo.Enabled = chkItemNo.Checked
    End Sub
    Private Sub cmbItemNo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbItemNo.SelectedIndexChanged
        Main.selectedProfile.OrderItemNoIdx = cmbItemNo.SelectedIndex
    End Sub
    Private Sub chkQty_CheckedChanged(sender As Object, e As EventArgs) Handles chkQty.CheckedChanged
        Main.selectedProfile.OrderItemQtyChk = chkQty.Checked : cmbQty.Enabled = chkQty.Checked
    End Sub
    Private Sub cmbQty_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbQty.SelectedIndexChanged
        Main.selectedProfile.OrderItemQtyIdx = cmbQty.SelectedIndex
    End Sub
    Private Sub chkOrdersZusammenfassen_CheckedChanged(sender As Object, e As EventArgs) Handles chkOrdersZusammenfassen.CheckedChanged
        Main.selectedProfile.OrdersZusammenfassen = chkOrdersZusammenfassen.Checked : cmbZusammenfassen.Enabled = chkOrdersZusammenfassen.Checked
    End Sub
    ''' <summary>
    ''' CreateClient only mirrors the box. It is not tied to UpdateClient or to the customer number
    ''' check.
    ''' </summary>
    Private Sub chkCreateClient_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateClient.CheckedChanged
        Main.selectedProfile.CreateClient = chkCreateClient.Checked
    End Sub
    ''' <summary>
    ''' chkArtikelnummer_CheckedChanged can clear this box, and then this handler runs and writes
    ''' CreateArtikel = False. Checking this box does not clear chkArtikelnummer, so the rule works
    ''' in one direction.
    ''' </summary>
    Private Sub chkCreateStammartikel_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateStammartikel.CheckedChanged
        Main.selectedProfile.CreateArtikel = chkCreateStammartikel.Checked
    End Sub
    ''' <summary>
    ''' LieferAnschrift only mirrors the box, and no control depends on it here.
    ''' </summary>
    Private Sub chkLieferanschrift_CheckedChanged(sender As Object, e As EventArgs) Handles chkLieferanschrift.CheckedChanged
        Main.selectedProfile.LieferAnschrift = chkLieferanschrift.Checked
    End Sub
    ''' <summary>
    ''' WebOrdersUmsatzsteuerbar only mirrors the box, and no control is switched with it.
    ''' </summary>
    Private Sub chkSteuerbarUmsatz_CheckedChanged(sender As Object, e As EventArgs) Handles chkSteuerbarUmsatz.CheckedChanged
        Main.selectedProfile.WebOrdersUmsatzsteuerbar = chkSteuerbarUmsatz.Checked
    End Sub

    ''' <summary>
    ''' With no selection, SelectedIndex -1 gives ImportStartZeile = 0, a value below the first row.
    ''' </summary>
    Private Sub cmbImportAbZeile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbImportAbZeile.SelectedIndexChanged
        ' The first item is row 1: ImportStartZeile is the record number, one above the position.
        Main.selectedProfile.ImportStartZeile = cmbImportAbZeile.SelectedIndex + 1
    End Sub
    ''' <summary>
    ''' OrderItemAbstand is the plain position, so the first item is 0, unlike the start row above,
    ''' which is shifted by one.
    ''' </summary>
    Private Sub cmbArtikelabstand_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbArtikelabstand.SelectedIndexChanged
        Main.selectedProfile.OrderItemAbstand = cmbArtikelabstand.SelectedIndex
    End Sub
    ''' <summary>
    ''' Preisangaben is the position in cmb_brutto_netto, so reordering that combo's items changes
    ''' what stored profiles mean.
    ''' </summary>
    Private Sub cmb_brutto_netto_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_brutto_netto.SelectedIndexChanged
        Main.selectedProfile.Preisangaben = cmb_brutto_netto.SelectedIndex
    End Sub

    ''' <summary>
    ''' These two store the item text, not the position. A value that is not in the list leaves
    ''' the combo without selection, and that keeps the profile value as it was.
    ''' </summary>
    Private Sub cmb_Standardsteueer_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_Standardsteueer.SelectedIndexChanged
        ' Val reads the leading number in the text, with a period as the decimal separator. For
        ' example, "19" gives 19 and "7.5 %" gives 7.5. The guard skips -1, when no item is
        ' selected.
        If cmb_Standardsteueer.SelectedIndex >= 0 Then Main.selectedProfile.Standardsteuer = Val(cmb_Standardsteueer.Text)
    End Sub
    Private Sub cmbLexwareDatabase_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLexwareDatabase.SelectedIndexChanged
        If cmbLexwareDatabase.SelectedIndex >= 0 Then Main.selectedProfile.LexwareDatabase = cmbLexwareDatabase.Text
        ' The chosen company is connected at once, as frmMain.LoadProfile connects a loaded profile's.
        lc.Company = Main.selectedProfile.LexwareDatabase
        ' lc.Company is assigned even when the guard above skipped the copy, so with no selection
        ' it gets the name already in the profile. frmMain.LexwareCheck runs only when
        ' ConnectToCompany returns True. Setting SelectedIndex from code also starts this
        ' connection attempt.
        If lc.ConnectToCompany() Then frmMain.LexwareCheck()
    End Sub

    ''' <summary>
    ''' Each group of radio buttons shares one handler that reads the whole group, so the profile
    ''' follows whichever button is checked after the switch.
    ''' </summary>
    Private Sub rbnPos_CheckedChanged(sender As Object, e As EventArgs) Handles rbnStammArtikelOnly.CheckedChanged, rbnManuelPosOnly.CheckedChanged, rbnCheckAddManuellePos.CheckedChanged
        ' A switch can raise this handler twice, once for the button turning off and once for the
        ' one turning on. Each run reads all three buttons, so after the last run the value
        ' matches the checked button. With none checked, CreateOrderPosAs keeps its value.
        If rbnStammArtikelOnly.Checked Then Main.selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.nur_Stammartikel
        If rbnManuelPosOnly.Checked Then Main.selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.nur_manuelle_Positionen
        If rbnCheckAddManuellePos.Checked Then Main.selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
    End Sub
    Private Sub rbnImport_CheckedChanged(sender As Object, e As EventArgs) Handles rbnImportOrders.CheckedChanged, rbnImportAdress.CheckedChanged, rbnImportItems.CheckedChanged
        ' Unlike rbnPos, all three flags are written on every run, so with no button checked all
        ' three become False. With rbnImportItems checked, the result is ImportOrders False,
        ' ImportAdress False, ImportItems True.
        Main.selectedProfile.ImportOrders = rbnImportOrders.Checked : Main.selectedProfile.ImportAdress = rbnImportAdress.Checked : Main.selectedProfile.ImportItems = rbnImportItems.Checked
    End Sub
    Private Sub rdOrderEx_CheckedChanged(sender As Object, e As EventArgs) Handles rdOrderExOne.CheckedChanged, rdOrderExRow.CheckedChanged
        ' Only rdOrderExRow is tested. If it is checked the value is AuftragProExcelZeile;
        ' anything else, even neither button checked, gives AuftragProExcelDatei.
        Main.selectedProfile.TableFormat = If(rdOrderExRow.Checked, Profile.tblFormat.AuftragProExcelZeile, Profile.tblFormat.AuftragProExcelDatei)
    End Sub
    ''' <summary>
    ''' Only rbnClientNoStatic is read. Choosing rbnKundendatenVerwenden raises this handler as
    ''' well, which writes False and disables the text box.
    ''' </summary>
    Private Sub rbnClientNoStatic_CheckedChanged(sender As Object, e As EventArgs) Handles rbnClientNoStatic.CheckedChanged, rbnKundendatenVerwenden.CheckedChanged
        ' A static customer number overrides the one read from the file (csvImportEbay.GetOrder).
        Main.selectedProfile.OrderClientIDStaticChk = rbnClientNoStatic.Checked : txtClientNoStatic.Enabled = rbnClientNoStatic.Checked
    End Sub
    Private Sub txtClientNoStatic_TextChanged(sender As Object, e As EventArgs) Handles txtClientNoStatic.TextChanged
        ' The text is stored exactly as typed, with no trimming and no default, unlike
        ' txtNLBezeichnung. An empty box stores an empty string, and the value stays while the box
        ' is disabled.
        Main.selectedProfile.OrderClientIDStatic = txtClientNoStatic.Text
    End Sub

End Class
