''' <summary>
''' Shows this form modally with a preset tax choice and returns the combo's text once it closes.
''' </summary>
Public Class frmAskSteuer

    Public Function GetInput(Optional ByVal groupboxtext As String = "") As String
        cmbTax.SelectedIndex = 2
        grp.Text = groupboxtext
        Me.ShowDialog()

        ' ShowDialog blocks until the form closes, so this reads the final selection.
        Return cmbTax.Text
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
