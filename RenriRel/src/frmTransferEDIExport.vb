' Partial export form holding designer controls and FTP, EDI and XMLOtto objects declared
' WithEvents, so their events can be handled elsewhere in the class.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmbEDIFreifeldkennung As ComboBox
    Friend WithEvents chkStorno As CheckBox
    Friend WithEvents btnEDIAktualisieren As Button
    Friend WithEvents tExport As Timer

    Private oType As Type
    ''' <summary>
    ''' These field initializers run before InitializeComponent in New.
    ''' </summary>
    Dim WithEvents ftpserver As New FTP
    Dim WithEvents edi As New EDI
    Dim WithEvents otto As New XMLOtto

    Public Sub New()
        InitializeComponent()
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only explicit disposal releases the container, and the Finally still disposes the
            ' base form if this throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
