Imports System.IO
Imports System.Text

''' <summary>
''' Writes the monthly Intrastat declaration as a semicolon-separated CSV file for import into
''' IDEV: a header line, then one line per position. The reporter's data and codes come from the
''' settings frmTransferIDEVExport saves; combo indexes are turned into the official codes.
''' </summary>
Public Class IDEV
    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)
    Public Event ProgressBar(ByVal max As Integer, ByVal inc As Integer)

    Private sw As StreamWriter

    Public Function Open(ByVal file As String) As Boolean
        Try
            sw = New StreamWriter(file, False, Encoding.Default)
        Catch ex As Exception
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
            Return False
        End Try
        Return True
    End Function

    Public Sub Close()
        sw.Close()
    End Sub

    ''' <summary>
    ''' ea 0 is a dispatch (Versendung), 1 an arrival (Eingang). The goods number comes from the
    ''' article free field chosen on the page; a position without one makes the result False.
    ''' Mass and amount are rounded to whole kg and euros, and the partner country is the prefix of
    ''' its VAT ID (EL for Greece becomes GR).
    ''' </summary>
    Public Function WriteOrders(ByVal dt As DataTable, ByVal ea As Integer) As Boolean
        Dim monat As Date = CDate(rw.Read("From", Now, ""))
        Dim ursprung As Integer = CInt(rw.Read("Ursprung", 1, ""))
        Dim kopf As String = monat.ToString("MM") & ";" & monat.ToString("yyyy") & ";" & CInt(rw.Read("FinAmt", 1, "")).ToString("00") & ";" & rw.Read("SteuerNr", "", "") & ";" & rw.Read("UnterscheidungsNr", "000", "")
        Dim geschaeft As String = {11, 12, 13, 14, 19}(CInt(rw.Read("ArtdGesch", "0", ""))) & ";" & {1, 2, 3, 4, 5, 7, 8, 9}(CInt(rw.Read("Verkehrszweig", "0", "")))
        Dim warennr As New Dictionary(Of String, String)
        For Each a As DataRow In lc.GetTable("SELECT ArtikelNr, szUserdefined" & CInt(rw.Read("Warennummerfreifeld", 1, "")) & " FROM FK_Artikel").Rows
            warennr(a(0) & "") = a(1) & ""
        Next
        Dim ok As Boolean = True
        sw.WriteLine("Bezugsmonat;Bezugsjahr;Bundesland des Finanzamts;Steuernummer;Unterscheidungsnummer;Warennummer;Art des Geschäfts;Verkehrszweig;" & If(ea = 0, "Bestimmungsmitgliedstaat;Ursprungsregion", "Versendungsmitgliedstaat;Bestimmungsregion") & ";USt-IdNr. des Handelspartners;Eigenmasse;Rechnungsbetrag")
        RaiseEvent ProgressBar(dt.Rows.Count, 0)
        For Each row As DataRow In dt.Rows
            Dim wnr As String = ""
            warennr.TryGetValue(row("ArtikelNr") & "", wnr)
            If wnr = "" Then
                RaiseEvent Message("Artikel " & row("ArtikelNr") & " hat keine Warennummer", "", frmTransferImport.LogIcons.Error)
                ok = False
            End If
            sw.WriteLine(kopf & ";" & wnr & ";" & geschaeft & ";" & Left(row("Kontierung_EG_ID_Nr"), 2).Replace("EL", "GR") & ";" & If(ursprung = 17, "99", ursprung.ToString("00")) & ";" & row("Kontierung_EG_ID_Nr") & ";" & Math.Round(CDbl(row("Artikel_kg_Einheit")) * CDbl(row("Artikel_Menge")), MidpointRounding.AwayFromZero) & ";" & Math.Round(CDbl(row("Summen_netto_nach_Aufrab")), MidpointRounding.AwayFromZero))
            RaiseEvent ProgressBar(0, 1)
        Next
        Return ok
    End Function
End Class
