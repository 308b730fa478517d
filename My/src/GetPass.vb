''' <summary>
''' Clicking the button or pressing Enter in the text box encrypts the typed text twice, hands the
''' hex result to RegistryWorker.SaveC under "master", and closes the form.
''' </summary>
Public Class GetPass
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim myEncrypter = New Encryption()
        Dim s = TextBox1.Text
        ' encodeString returns an empty string for empty input, so "." keeps the stored value
        ' non-empty.
        If String.IsNullOrEmpty(s) Then s = "."
        ' The inner hex output feeds the outer call: "." becomes 16 hex characters, then three
        ' 8-byte blocks, 48 characters.
        RegistryWorker.SaveC("master", myEncrypter.encodeString(myEncrypter.encodeString(s)))
        Me.Close()
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            Dim myEncrypter = New Encryption()
            Dim s = TextBox1.Text
            If String.IsNullOrEmpty(s) Then s = "."
            RegistryWorker.SaveC("master", myEncrypter.encodeString(myEncrypter.encodeString(s)))
            Me.Close()
        End If

    End Sub
End Class
