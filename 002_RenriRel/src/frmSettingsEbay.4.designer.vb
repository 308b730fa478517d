Partial Class frmSettingsEbay
    Inherits System.Windows.Forms.Form

End Class
