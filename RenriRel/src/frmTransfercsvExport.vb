' Holds the designer-managed side of a Windows Forms export form: control fields, the component
' container and disposal. Controls are declared WithEvents, so handler methods elsewhere in the
' partial class can bind to them with Handles clauses. A csvExport and an FTP object are created
' with the form and are also WithEvents, so their events can be handled. The constructor must run
' InitializeComponent before any control field is used, because those fields stay Nothing until
' then.
Imports RenriRel.csvExport
Imports RenriRel.clsFileToMail
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' dateTo and dateFrom bound one date range, and DateTimePickerFrom and DateTimePickerTo form a
    ''' second range inside grpLagermiete.
    ''' </summary>
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmbClient As System.Windows.Forms.ComboBox
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents FolderBrowserDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnExportDirBox As System.Windows.Forms.Button
    Friend WithEvents txtExportDir As System.Windows.Forms.TextBox
    Friend WithEvents chkExportSysFiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkcsvExportBrutto As System.Windows.Forms.CheckBox
    Friend WithEvents chkExpNurInternetartikel As System.Windows.Forms.CheckBox
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbAuftragsNr As System.Windows.Forms.ComboBox
    Friend WithEvents lstWarengrp As System.Windows.Forms.ListBox
    Friend WithEvents clbAuftrag As System.Windows.Forms.CheckedListBox
    Friend WithEvents cmbClientNo As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    ''' <summary>
    ''' tExport is a Windows Forms timer, so its Tick handler runs on the UI thread.
    ''' </summary>
    Friend WithEvents tExport As System.Windows.Forms.Timer
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbZusatzprüfung As System.Windows.Forms.ComboBox
    Friend WithEvents grpLagermiete As System.Windows.Forms.GroupBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents DateTimePickerTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents DateTimePickerFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtArtikelNrMiete As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents CmbAuftragsartMiete As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents CmbKundeLieferantMiete As System.Windows.Forms.ComboBox
    Friend WithEvents lblExpLager As System.Windows.Forms.Label
    Friend WithEvents cmbExpLager As System.Windows.Forms.ComboBox

    Private oType As frmTransfercsvExport.Type
    ''' <summary>
    ''' Field initializers run before the constructor calls InitializeComponent, so these objects
    ''' exist before the controls do.
    ''' </summary>
    Private WithEvents csvex As csvExport = New csvExport()
    Private WithEvents ftpserver As New FTP()
    Private AutoExportError As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is still disposed if disposing the container
        ' throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True), and the
            ' Nothing check covers a container that was never created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
