' Holds profile settings in public fields with no logic of its own, including an array of
' three-field Profil records.
Imports System.Collections

Public Class ProfileGlobal

#Region "Variablendefinition"

    Public Structure Profil
        Dim Dateikennung As String
        Dim Profildatei As String
        Dim Auftragsart As Integer
    End Structure

    ''' <summary>
    ''' Starts at -1 rather than the Integer default of 0.
    ''' </summary>
    Public Lizenztyp As Integer = -1
    Public Bearbeiterliste As New ArrayList
    Public Standardauftragsart As Integer
    Public Standardprofildatei As String
    ''' <summary>
    ''' Declared without a size, so it stays Nothing until code assigns or ReDims it.
    ''' </summary>
    Public Profilwechsel() As Profil

#End Region

End Class
