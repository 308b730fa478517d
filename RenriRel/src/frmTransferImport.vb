' Sets up a Windows Forms import dialog whose fields hold an FTP client and one importer object
' per source format, all created along with the form. The importers and the FTP client are
' declared WithEvents, so handler methods in the form can bind to their events through Handles
' clauses. The constructor builds the designer controls, and Dispose releases the designer's
' components before the base form cleans up.
Imports LexCom.Global_Variablen
Imports System.IO
Imports Renci.SshNet
Imports System.Collections.ObjectModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Field initializers, such as the New importer instances, run before this body, so those
    ''' objects already exist when InitializeComponent builds the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees that the base form is disposed even if releasing the components
        ' throws.
        Try
            ' Components are released only on an explicit Dispose, not when disposing is False
            ' during finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.

    'Wird vom Windows Form-Designer benötigt.
    Private WithEvents ftpserver As New FTP
    ''' <summary>
    ''' This is a Visual Basic Collection, so its items are indexed from 1.
    ''' </summary>
    Private importetFiles As New Collection

    Public oType As Type

    Private obj As System.IO.StreamReader
    Private esc As Boolean

    '* Zusätzliche "Kurzform" von Kennungen um Gross-Klein-Schreibung abzufalngen
    Private Kennung_kurz As String() = {"AG", "AB", "LS", "RG", "GS", "B", "SR", "AR", "IA", "KD", "LIEF", "ART", "PRJ", "PR", "ST", "BA", "WE", "RS", "ER", "LG", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "GT"}

    Private WithEvents xlsImport As New Excel
    Private WithEvents csv As New csvImport
    Private WithEvents xmlStrato As New XMLStratoBusiness
    Private WithEvents lx As New Lexware
    Private WithEvents xmlOpentrans As New XMLOpentrans
    Private WithEvents xmlShopfactory As New XMLShopfactory
    Private WithEvents invoice2go As New sqlite
    Private WithEvents afterbuy As New XMLAfterbuy
    Private WithEvents LexMOBIL As New LexMOBIL
    Private WithEvents LexwareXML As New XMLLexware
    Private WithEvents ZooXML As New XMLZoo
    Private WithEvents MeiappsXML As New XMLMeiapps
    Private WithEvents ebay As New csvImportEbay
    Private WithEvents EDI As New EDI
    Private WithEvents ideal As New iDeal
    Private WithEvents SobXML As New XMLSob
    Private WithEvents vda As New EDIVDA
    Private WithEvents HettichXML As New XMLHettich
    Private WithEvents cofakt As New XMLOpencofakt
    Private WithEvents TelvoliaXML As New XMLTelvolia
    Private WithEvents IxneRel As New XMLIxneRel

    Private zeile As Integer
    Private spalte As Integer
    Private secondExportFilename As String
End Class
