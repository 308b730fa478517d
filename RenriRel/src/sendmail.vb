' Sends one plain-text email over SMTP, with the server, port, SSL flag and login taken from
' selectedProfile and an optional file attached. The shared function builds the message and the
' client, then sends synchronously. Any failure is shown to the user in a message box and returned
' as False rather than thrown.
Imports System.Net.Mail
Imports System.IO
Imports System.Net
Public Class sendmail

    Public Shared Function Sendmail(ByVal mailfrom As String, ByVal mailto As String, ByVal file As String, ByVal head As String, ByVal body As String) As Boolean

        Dim mymail As MailMessage = Nothing
        Dim smtpclient As SmtpClient = Nothing
        Try

            mymail = New MailMessage()
            Dim cred As New NetworkCredential()
            cred.UserName = selectedProfile.smtpuser
            cred.Password = selectedProfile.smtppass
            mymail.IsBodyHtml = False

            smtpclient = New SmtpClient()
            smtpclient.EnableSsl = selectedProfile.chkSSL
            smtpclient.Host = selectedProfile.smtpserver
            ' CInt throws if smtpport is not numeric, which lands in the Catch and yields False.
            smtpclient.Port = CInt(selectedProfile.smtpport)
            smtpclient.UseDefaultCredentials = False
            smtpclient.Credentials = cred

            mymail.From = New MailAddress(mailfrom)

            mymail.To.Add(mailto)
            mymail.Subject = head
            mymail.Body = body
            ' If the path does not exist, the mail is sent without an attachment and no error is
            ' shown.
            If System.IO.File.Exists(file) Then
                Dim attachement As New System.Net.Mail.Attachment(file)
                mymail.Attachments.Add(attachement)
            End If

            smtpclient.Send(mymail)

        Catch ex As Exception
            MessageBox.Show("es ist ein Fehler beim Versenden der Email aufgetreten:" & vbCrLf & ex.Message, "Fehler Emailversand", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            ' Finally runs even after Return False, so the message and client are disposed on
            ' every path.
            If mymail IsNot Nothing Then mymail.Dispose()
            If smtpclient IsNot Nothing Then smtpclient.Dispose()
        End Try
        ' True is reached only when Send completed without an exception.
        Return True

    End Function

End Class
