' Renders orders to PDF files, then prints and mails them, and also sends mail notices and fires
' the import button on timer ticks. PrintWithFOP exports the order to XML through ExportLxXML and
' runs an external java process that applies an XSL template (Vorlage) to make the PDF. It then
' passes that file to SendToPrinter, mails it through Sendmail if the profile asks for it, moves
' the XML into an xml4pdf folder and can open the PDF. printPDF is a second route that builds the
' PDF with PdfSharp from the FK_Auftrag row, its positions and a sender line from GetAbsender,
' after FixRow has replaced DBNull values. Each mail method builds its own SmtpClient from the
' SMTP settings of Main.selectedProfile.
Imports System.IO
Imports System.Threading
Imports LexCom.Base
Imports LexCom.Export
Imports LexCom.Export.AEB
Imports LexCom.Export.TXT
Imports LexCom.Export.XML
Imports LexCom.XML
Imports LexCom.XMLBase
Imports System.Net
Imports System.Net.Mail
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports LexCom.Logger

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False when the template is empty, when no XML data file was produced, or when an
    ''' exception reaches the outer Catch. Otherwise it returns True, even if printing or mailing
    ''' failed, because those steps only write log entries.
    ''' </summary>
    Public Function PrintWithFOP(ByVal AuftragsNr As String, ByVal AuftragsKennung As IPlugin.Ordertype, ByVal Vorlage As String, ByVal Mandant As String,
                                  Optional ByVal pdfÜberschrift As String = "") As Boolean
        Dim selectedOutputFilexml As String

        Dim selectedOutputFolder = Main.selectedProfile.AuftragsExPDFDir
        Dim p = New Process()
        ' With no heading given, the Bezeichnung of the FK_Nummerkreis row for this order type is
        ' used, with "ä" written as "ae". That text becomes the prefix of the PDF file name.
        If String.IsNullOrEmpty(pdfÜberschrift) Then
            pdfÜberschrift = Main.lc.GetValue("SELECT Bezeichnung FROM FK_Nummerkreis WHERE Kennung = '" & AuftragsKennung & "'").ToString.Replace("ä", "ae")
        End If

        ' The prefix is kept only when pdfDateinamemitAuftragsart is set, and then gets a trailing
        ' dash, so "Angebot" becomes "Angebot-". Otherwise it is cleared, even if the caller
        ' passed one, and the file is named by the number alone.
        If Main.selectedProfile.pdfDateinamemitAuftragsart Then

            pdfÜberschrift &= "-"
        Else
            pdfÜberschrift = String.Empty
        End If

        ' With createPDFRG the PDF goes into a subfolder named after Mandant below
        ' AuftragsExPDFDir, and that folder is created on demand.
        If Main.selectedProfile.createPDFRG Then
            selectedOutputFolder = selectedOutputFolder & "\" & Mandant
            If Not Directory.Exists(selectedOutputFolder) Then
                Directory.CreateDirectory(selectedOutputFolder)
            End If
        End If

        Try
            ' The XML is exported before the template check. When a check fails, the method
            ' returns before the later move to xml4pdf, so the data file stays where ExportLxXML
            ' wrote it.
            selectedOutputFilexml = ExportLxXML(AuftragsNr, AuftragsKennung, pdfÜberschrift)
            If String.IsNullOrEmpty(Vorlage) Then
                AddLog("eine Druckvorlage ist für den Auftragstyp nicht hinterlegt, " & AuftragsKennung.ToString & " " & AuftragsNr, "", LogIcons.Error)
                Return False
            End If

            If Not File.Exists(selectedOutputFilexml) Then
                AddLog("eine Datendatei zur Druckvorlage konnte nicht erstellt werden, " & AuftragsKennung.ToString & " " & AuftragsNr, "", LogIcons.Error)
                Return False

            End If

            ' AuftragsNr may be replaced by the BestellNr for the file name. The original is kept
            ' because the mail address lookup and the bStatus_gemailt update must still find the
            ' FK_Auftrag row by its order number.
            Dim AuftragsNrOriginal As String = AuftragsNr
            If Main.selectedProfile.pdfDateinamemitBestellnummer Then

                ' The same query runs twice: first to test whether a BestellNr is present, then to
                ' take it.
                If Not String.IsNullOrEmpty(Main.lc.GetValue("SELECT BestellNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")) Then
                    AuftragsNr = Main.lc.GetValue("SELECT BestellNr FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'")
                End If

            End If
            AddLog("Druck Vorlage erfolgreich erstellt, " & pdfÜberschrift & AuftragsNr, "", LogIcons.Success)

            p.StartInfo.FileName = "java" 'Name of the file. 
            ' fop.jar and fop.xconf are relative paths, so they are resolved against the current
            ' working directory. The output name is prefix & number & ".pdf", e.g.
            ' "Rechnung-10023.pdf". Java needs the system's path separator.
            p.StartInfo.Arguments = ("-jar fop.jar -c fop.xconf -xsl " & ControlChars.Quote & Vorlage & ControlChars.Quote & " -xml " & ControlChars.Quote & selectedOutputFilexml & ControlChars.Quote & " -pdf " & ControlChars.Quote & selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf" & ControlChars.Quote).Replace("\"c, Path.DirectorySeparatorChar)
            p.StartInfo.ErrorDialog = True
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            AddLog("Datei " & pdfÜberschrift & AuftragsNr & ".pdf wird erstellt", "", LogIcons.Info)

            ' WaitForExit allows java up to 30 seconds. After that the method goes on whether or
            ' not the process has ended, and the success message is logged without checking the
            ' exit code.
            p.Start() 'Start the process 
            Try
                p.WaitForExit(30000)
                System.Threading.Thread.Sleep(250)
                AddLog("Datei " & pdfÜberschrift & AuftragsNr & ".pdf erstellt", "", LogIcons.Success)
            Catch ex As Exception
                AddLog(ex.Message, "", LogIcons.Error)
            End Try
            System.Threading.Thread.Sleep(250)

            ' FileInUse gets the finished PDF path before printing; its return value is not used
            ' here.
            FileInUse(selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf")
            System.Threading.Thread.Sleep(250)
            SendToPrinter(selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf")
            System.Threading.Thread.Sleep(250)
            ' A mail is sent only when chkSendPDFMail is set and the PDF exists. The recipient is
            ' the Anschrift_Email of the order, and bStatus_gemailt is set to 1 only when Sendmail
            ' returns True.
            If Main.selectedProfile.chkSendPDFMail Then
                If File.Exists(selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf") Then
                    If Sendmail(Main.lc.GetValue("SELECT Anschrift_Email FROM FK_Auftrag WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNrOriginal, "'", "''") & "'"), selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf") Then
                        Main.lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gemailt = 1 WHERE AuftragsKennung = '" & AuftragsKennung & "' AND AuftragsNr = '" & Replace(AuftragsNrOriginal, "'", "''") & "'")
                    Else
                        AddLog(pdfÜberschrift & " " & AuftragsNr & ", Mailversand fehlgeschlagen", "", LogIcons.Error)
                    End If
                Else
                    AddLog(pdfÜberschrift & " " & AuftragsNr & ", Mailversand fehlgeschlagen, PDF File existiert nicht", "", LogIcons.Error)
                End If
            End If
            System.Threading.Thread.Sleep(250)
            ' File.Move throws if the target exists, so a file of the same name already in
            ' Exportpath\xml4pdf is deleted first and the newest XML replaces it.
            If Not Directory.Exists(Main.selectedProfile.Exportpath & "\xml4pdf") Then Directory.CreateDirectory(Main.selectedProfile.Exportpath & "\xml4pdf")
            If File.Exists(Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(selectedOutputFilexml)) Then
                File.Delete(Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(selectedOutputFilexml))
            End If
            File.Move(selectedOutputFilexml, Main.selectedProfile.Exportpath & "\xml4pdf\" & Path.GetFileName(selectedOutputFilexml))

            ' DocumentAutoopen opens the PDF with whatever program the shell links to .pdf files.
            ' A failure here is ignored so that the method still returns True.
            If Main.selectedProfile.DocumentAutoopen Then

                Try
                    System.Diagnostics.Process.Start(selectedOutputFolder & "\" & pdfÜberschrift & AuftragsNr & ".pdf")
                Catch ce As Exception

                End Try
            End If

        Catch ex As Exception
            ' The outer Catch covers the export, the file checks, the java start, the mail and the
            ' XML move. It logs, shows the message in a dialog box and returns False.
            AddLog("FOP PDF Erzeugung fehlgeschlagen, " & pdfÜberschrift & " " & AuftragsNr, "", LogIcons.Error)
            AddLog(ex.Message, "", LogIcons.Error)
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless PrintAuto is set. It starts one print process per copy,
    ''' FOBAnzahlAusdrucke times, so a count of zero or less prints nothing.
    ''' </summary>
    Private Sub SendToPrinter(file2print As String)
        If Main.selectedProfile.PrintAuto Then
            For counter As Integer = 1 To Main.selectedProfile.FOBAnzahlAusdrucke
                Dim psi = New ProcessStartInfo()
                AddLog("Datei " & file2print & " wird für Druck vorbereitet", "", LogIcons.Info)
                ' A reader path containing AcroRd32.exe is called directly with "/t file printer".
                ' Any other path, or an empty one, uses the shell "PrintTo" verb on the PDF and
                ' passes the printer name as the argument.
                If Not String.IsNullOrEmpty(Main.selectedProfile.Adobereaderpath) Then
                    If Main.selectedProfile.Adobereaderpath.Contains("AcroRd32.exe") Then
                        psi.FileName = Main.selectedProfile.Adobereaderpath
                        psi.Arguments = " /t " & ControlChars.Quote & file2print & ControlChars.Quote & " " & ControlChars.Quote & Main.selectedProfile.Printer & ControlChars.Quote
                    Else
                        psi.Verb = "PrintTo"
                        psi.FileName = file2print
                        psi.Arguments = ControlChars.Quote & Main.selectedProfile.Printer & ControlChars.Quote
                    End If
                Else
                    psi.Verb = "PrintTo"
                    psi.FileName = file2print
                    psi.Arguments = ControlChars.Quote & Main.selectedProfile.Printer & ControlChars.Quote
                End If
                psi.CreateNoWindow = True
                psi.WindowStyle = ProcessWindowStyle.Normal
                Dim pProcess As New Process()
                pProcess.StartInfo = psi
                Try
                    pProcess.Start()
                    AddLog("Datei " & file2print & " wird gedruckt", "", LogIcons.Success)

                Catch lex As Exception
                    AddLog("Datei " & file2print & " Druckfehler " & lex.Message, "", LogIcons.Error)

                End Try
                ' WaitForInputIdle throws when the process failed to start or has no message loop,
                ' and that exception is swallowed. The fixed 10-second pause still applies per
                ' copy, so three copies take at least 30 seconds.
                Try
                    pProcess.WaitForInputIdle()
                    System.Threading.Thread.Sleep(10000)
                Catch ex As Exception

                End Try
                Try

                    ' The print process is asked to close its main window, and is killed if that
                    ' request fails, so each copy starts with a fresh process.
                    If Not pProcess.CloseMainWindow Then
                        pProcess.Kill()
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills every DBNull field of the row in place and returns the same row; Nothing passes
    ''' through unchanged. DateTime columns get the date literal below, numeric and Boolean columns
    ''' get 0 (False for a Boolean), and all other types get "". For example, a null Int32 becomes
    ''' 0.
    ''' </summary>
    Shared Function FixRow(ByVal row As DataRow) As DataRow
        If Not row Is Nothing Then
            For i = 0 To row.ItemArray.Count - 1
                If IsDBNull(row(i)) Then
                    ' The type name is compared without its "System." prefix, so System.Int32 is
                    ' matched as "Int32".
                    Select Case row.Table.Columns(i).DataType.ToString.Replace("System.", "")
                        Case "DateTime"
                            row(i) = #1/1/1970#
                        Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean"
                            row(i) = 0
                        Case Else
                            row(i) = ""
                    End Select

                End If
            Next
        End If
        Return row
    End Function


    ''' <summary>
    ''' Builds one line of the form "szName szName2, szStrasse szHausnummer, szPlz szOrt, country",
    ''' skipping empty parts. Each query takes only the single row that GetRow returns.
    ''' </summary>
    Private Function GetAbsender() As String
        Dim _Absender = ""
        Dim rAbsender = Main.lc.GetRow("Select szName, szName2 FROM LX_FIRMA")
        Dim rAbsender2 = FixRow(rAbsender)
        If Not rAbsender2 Is Nothing Then

            _Absender = rAbsender2("szName")
            If Not String.IsNullOrEmpty(rAbsender2("szName2")) Then
                _Absender &= " " & rAbsender2("szName2")
            End If
        End If
        ' Joins the company address with LX_LAND to get the country name. FixRow turns nulls into
        ' "", so the IsNullOrEmpty checks below skip those parts.
        rAbsender = FixRow(Main.lc.GetRow("Select a.szStrasse, a.szHausnummer, a.szPlz, a.szOrt, l.szName FROM LX_FIRMA_ADRESSE a, LX_LAND l WHERE a.lID_Land = l.lID_Land"))
        If Not rAbsender Is Nothing Then
            If Not String.IsNullOrEmpty(rAbsender("szStrasse")) Then _Absender &= ", " & rAbsender("szStrasse")
            If Not String.IsNullOrEmpty(rAbsender("szHausnummer")) Then _Absender &= " " & rAbsender("szHausnummer")
            If Not String.IsNullOrEmpty(rAbsender("szPlz")) Then _Absender &= ", " & rAbsender("szPlz")
            If Not String.IsNullOrEmpty(rAbsender("szOrt")) Then _Absender &= " " & rAbsender("szOrt")
            If Not String.IsNullOrEmpty(rAbsender("szName")) Then _Absender &= ", " & rAbsender("szName")
        End If
        Return _Absender
    End Function

    ''' <summary>
    ''' Loads the FK_Auftrag row for importtyp and the number and returns False if there is none.
    ''' The PDF is then built by PdfSharp.SavePDF with the Inland template, and bStatus_gedruckt is
    ''' set to 1 only after the save succeeds.
    ''' </summary>
    Private Function printPDF(ByVal AuftragsNr As String, ByVal importtyp As Type) As Boolean
        Dim _pdf = New PdfSharp
        Dim sqlCommand As String
        sqlCommand = "Select * FROM FK_Auftrag WHERE AuftragsKennung = '" & importtyp & "' AND AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "'"

        Dim Beleg = Main.lc.GetRow(sqlCommand)
        If Not Beleg Is Nothing Then
            Beleg = FixRow(Beleg)
        Else
            AddLog("es existiert kein Lieferschein " & AuftragsNr, "", LogIcons.Error)
            Return False
        End If

        Dim _Absender As String = GetAbsender()

        ' Positions are selected by the AuftragsNr taken from the loaded row, with single quotes
        ' doubled for the SQL literal.
        Dim dtPositions = Main.lc.GetTable("SELECT * FROM FK_AuftragPos WHERE AuftragsKennung = '" & importtyp & "' AND AuftragsNr = '" & Replace(Beleg("AuftragsNr"), "'", "''") & "'")
        Try
            _pdf.SavePDF(importtyp, AuftragsNr, _Absender, "", Beleg, dtPositions, PdfSharp.Vorlage.Inland)
        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
            AddLog("Fehler beim Erstellen/Speichern der PDF Datei", "", LogIcons.Error)
            Return False
        End Try

        Main.lc.ExecuteNonQuery("UPDATE FK_Auftrag SET bStatus_gedruckt = 1 WHERE AuftragsKennung = '" & importtyp & "' AND AuftragsNr = '" & Replace(Beleg("AuftragsNr"), "'", "''") & "'")

        Return True
    End Function

    Private Sub SendErrormail(body As String)
        ' Empty paths fail File.Exists, so this overload sends the body with no attachments.
        SendErrormail("", "", body)

    End Sub

    ''' <summary>
    ''' Sends to the profile's Mailto address with the profile subject and attaches each of the two
    ''' files that exists. Errors are only logged. The Finally block disposes the message and its
    ''' attachments, which also releases the attached files.
    ''' </summary>
    Private Sub SendErrormail(file1 As String, file2 As String, Optional body As String = "Fehler bei Dateiimport, genaue Details befinden sich in der Log- und Importdatei im Anhang")
        Dim msg = New MailMessage()
        Dim basicAuthenticationInfo = New NetworkCredential()
        basicAuthenticationInfo.UserName = Main.selectedProfile.smtpuser
        basicAuthenticationInfo.Password = Main.selectedProfile.smtppass
        msg.IsBodyHtml = False
        Dim data As Attachment
        Dim client = New SmtpClient()
        client.EnableSsl = Main.selectedProfile.chkSSL
        client.Host = Main.selectedProfile.smtpserver
        client.Port = Main.selectedProfile.smtpport

        client.UseDefaultCredentials = False
        client.Credentials = basicAuthenticationInfo
        Try
            msg.From = New MailAddress(Main.selectedProfile.Mailfrom)
            msg.To.Add(Main.selectedProfile.Mailto)
            msg.Subject = Main.selectedProfile.MailBetreff
            msg.Body = body
            If File.Exists(file1) Then
                data = New Attachment(file1)
                msg.Attachments.Add(data)
            End If
            If File.Exists(file2) Then
                data = New Attachment(file2)
                msg.Attachments.Add(data)
            End If


            client.Send(msg)

        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
        Finally
            msg.Dispose()
            client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the PDF to Empfänger with MailText as the body. It returns False only when building or
    ''' sending the mail throws; with chkSendPDFMail off it sends nothing and returns True.
    ''' </summary>
    Private Function Sendmail(Empfänger As String, File As String) As Boolean
        If Main.selectedProfile.chkSendPDFMail Then
            Dim msg = New MailMessage()
            Dim basicAuthenticationInfo = New NetworkCredential()
            basicAuthenticationInfo.UserName = Main.selectedProfile.smtpuser
            basicAuthenticationInfo.Password = Main.selectedProfile.smtppass
            msg.IsBodyHtml = False
            Dim data As Attachment
            Dim client = New SmtpClient()
            client.EnableSsl = Main.selectedProfile.chkSSL
            client.Host = Main.selectedProfile.smtpserver
            client.Port = Main.selectedProfile.smtpport

            client.UseDefaultCredentials = False
            client.Credentials = basicAuthenticationInfo
            Try
                msg.From = New MailAddress(Main.selectedProfile.Mailfrom)
                msg.To.Add(Empfänger)
                msg.Subject = Main.selectedProfile.MailBetreff
                msg.Body = Main.selectedProfile.MailText
                If System.IO.File.Exists(File) Then
                    data = New Attachment(File)
                    msg.Attachments.Add(data)
                End If
                client.Send(msg)

            Catch ex As Exception
                AddLog("Sendmail " & ex.Message, "", LogIcons.Error)
                Return False
            Finally
                msg.Dispose()
                client.Dispose()
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gated by chkSendInfoMail rather than chkSendPDFMail. An empty File skips the attachment, and
    ''' as with the other overload a disabled flag still returns True.
    ''' </summary>
    Private Function Sendmail(Empfänger As String, Body As String, File As String) As Boolean
        If Main.selectedProfile.chkSendInfoMail Then
            Dim msg = New MailMessage()
            Dim basicAuthenticationInfo = New NetworkCredential()
            basicAuthenticationInfo.UserName = Main.selectedProfile.smtpuser
            basicAuthenticationInfo.Password = Main.selectedProfile.smtppass
            msg.IsBodyHtml = False
            Dim data As Attachment
            Dim client = New SmtpClient()
            client.EnableSsl = Main.selectedProfile.chkSSL
            client.Host = Main.selectedProfile.smtpserver
            client.Port = Main.selectedProfile.smtpport

            client.UseDefaultCredentials = False
            client.Credentials = basicAuthenticationInfo
            Try
                msg.From = New MailAddress(Main.selectedProfile.Mailfrom)
                msg.To.Add(Empfänger)
                msg.Subject = Main.selectedProfile.MailBetreff
                msg.Body = Body
                If Not String.IsNullOrEmpty(File) Then
                    If System.IO.File.Exists(File) Then
                        data = New Attachment(File)
                        msg.Attachments.Add(data)
                    End If
                End If
                client.Send(msg)

            Catch ex As Exception
                AddLog("Sendmail " & ex.Message, "", LogIcons.Error)
                Return False

            End Try
        End If
        Return True
    End Function

    Private Sub ImportTimer_Tick(sender As Object, e As EventArgs) Handles ImportTimer.Tick
        ' An import is triggered only when Read("Automatik", False) returns True and Main.isbusy
        ' is False, so ticks that arrive while an import runs are dropped.
        If Main.rw.Read("Automatik", False) = True And Not Main.isbusy Then
            btnImport.PerformClick()
        End If
    End Sub

    Private Sub timerScannerimport10s_Tick(sender As Object, e As EventArgs) Handles timerScannerimport10s.Tick
        ' Clicks the import button on every tick, without the Automatik or busy checks that
        ' ImportTimer applies.
        btnImport.PerformClick()
    End Sub

End Class
