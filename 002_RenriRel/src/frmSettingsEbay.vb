Partial Public Class frmSettingsEbay
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets the active profile to the import defaults. Only these three settings are written;
    ''' every other profile value stays as it was, and selectedProfile must already be set.
    ''' </summary>
    Private Sub LoadStandard()
        selectedProfile.TableFormat = Profile.tblFormat.AuftragProExcelZeile
        ' Zero leaves no spacing between the items of an order.
        selectedProfile.OrderItemAbstand = 0
        selectedProfile.csvType = Profile.csvTypelist.semikolongetrennt
    End Sub

End Class
