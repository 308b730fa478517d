Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports LexLicUpd
Imports System.Web
Imports System.Text.Encoding

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets this form's methods handle the XMLAldavel instance's events with Handles
    ''' clauses.
    ''' </summary>
    Private WithEvents AldavelXML As New XMLAldavel

End Class
