Partial Class frmSettingsEDI
  Inherits System.Windows.Forms.Form

End Class
