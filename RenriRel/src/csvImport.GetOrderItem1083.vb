' Looks up a CSV line's first field as an SSCC in EDI data and rewrites the found item's Charge as
' a pipe-joined string.
Imports SytatiaCom.SytatiaAusgabe
Imports System.IO
Imports SytatiaCom.XMLData
Imports RenriRel.EdiModels

Partial Public Class csvImport


    Private Function GetOrderItem1083(line As String(), inc As Integer, lineindex As Integer) As Object
        Dim ssccMsg As String = ""

        ' Without an existing EDI folder the user must pick one, and cancelling returns Nothing
        ' before any lookup.
        If Not IO.Directory.Exists(selectedProfile.csv_edi_Verzeichnis) Then
            MessageBox.Show("Bitte jetzt das EDI Dateiverzeichnis angeben!", "Verzeichnis fehlt", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim FBD As New FolderBrowserDialog
            If FBD.ShowDialog = DialogResult.OK Then
                selectedProfile.csv_edi_Verzeichnis = FBD.SelectedPath
            Else
                Return Nothing
            End If
        End If

        Dim ediSource As New EDI
        ' "00123" is searched as "123", and the shortened value also goes into Charge.
        If line(0).StartsWith("00") Then
            line(0) = line(0).Substring(2)
        End If

        Dim item As Object = ediSource.SearchBySSCC(line(0), ssccMsg)

        ' An empty message means success, and Charge then holds MHD as yyMMdd, the SSCC, the old
        ' Charge and, if enabled, column ItemChargeLagerIdx.
        If String.IsNullOrEmpty(ssccMsg) Then
            If selectedProfile.ItemChargeLagerChk Then
                item.Charge = CDate(item.MHD).ToString("yyMMdd") + "|" + line(0) + "|" & item.Charge & "|" & line(selectedProfile.ItemChargeLagerIdx)
            Else
                item.Charge = CDate(item.MHD).ToString("yyMMdd") + "|" + line(0) + "|" & item.Charge & "|"
            End If
        Else
            ' A failed lookup still returns its item.
            er = True
            RaiseEvent Message(ssccMsg, "", frmTransferImport.LogIcons.Error)
        End If

        Return item
    End Function

End Class
