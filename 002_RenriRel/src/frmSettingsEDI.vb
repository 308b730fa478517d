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

    Private Sub chkMarkEDIExport_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkEDIExportBearbeiter.CheckedChanged
        selectedProfile.OrderEDIExportBearbeiter = chkEDIExportBearbeiter.Checked

    End Sub

    Private Sub chkKundengruppe_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkKundengruppe.CheckedChanged
        selectedProfile.chkExport_nach_Kundengruppen = chkKundengruppe.Checked
        clbKundengruppe.Enabled = chkKundengruppe.Checked
        ' Marking the EDI export editor is only offered while either the standard editor box or
        ' customer-group export is checked. This reads the standard editor box as it is at this
        ' moment.
        chkEDIExportBearbeiter.Enabled = chkStandardbearbeiter.Checked Or chkKundengruppe.Checked
        ' Clearing the disabled box raises chkMarkEDIExport_CheckedChanged, which writes False to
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

    Private Sub chkMarkierungX_CheckedChanged(sender As System.Object, e As System.EventArgs)

        selectedProfile.OrderExportXmarkierungsfreifeldChk = chkMarkierungX.Checked

    End Sub

    Private Sub ChkEDIArtikelNrOnly_CheckedChanged(sender As System.Object, e As System.EventArgs)
        selectedProfile.ChkEDIArtikelNrOnly = ChkEDIArtikelNrOnly.Checked

    End Sub
End Class
