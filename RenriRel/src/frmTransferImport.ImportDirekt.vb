' Writes the scanner input as a timestamped UTF-8 CSV into the profile's import folder, then calls
' ImportFiles with that file as the only checked list entry.
Imports System.IO

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    Private Sub ImportDirekt()
        If Not String.IsNullOrEmpty(txtInput.Text) Then
            RemoveHandle()
            ' A second import within the same second gets the same name and overwrites the file,
            ' since the writer does not append.
            Dim fname As String = Now.ToString("yyyy MM dd - HH mm ss") + ".csv"
            Dim sr As New StreamWriter(selectedProfile.Importpath + "\" + fname, False, System.Text.Encoding.UTF8)
            sr.Write(FormatScannereingabe(txtInput.Text))
            sr.Close()

            lstFiles.Items.Clear()
            lstFiles.Items.Add(fname, True)

            ImportFiles()
            AddHandle()
        End If
    End Sub
End Class
