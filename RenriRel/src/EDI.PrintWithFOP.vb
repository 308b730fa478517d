' Reads fields out of parsed EDI segment data and turns an exported order into a printed PDF.
' Segment data arrives as a Collection of string arrays, indexed from 1, whose elements are fields
' indexed from 0. GetF guards the field index, while GetC and GetCByKey guard the collection index
' and can require a control field to match before returning a value. GenerateAddressText builds
' address blocks from such a collection. PrintWithFOP exports the order as XML, renders it with
' the FOP tool run through java, sends the PDF to the printer and can open it. Lookup failures set
' the shared er flag and raise the Message event.
Imports System.Linq
Imports RenriRel.Main
Imports System.Net.Mail
Imports System.IO


Partial Public Class EDI


    ''' <summary>
    ''' Returns field fid of element cid, or Defaultreturn when cid exceeds the count. With a
    ''' non-empty Defaultreturn, the field is returned only when field control_fid equals
    ''' control_value; for example, control_value "X" against a control field "Y" gives
    ''' Defaultreturn.
    ''' </summary>
    Private Function GetCByKey(ByVal c As Collection, ByVal cid As Integer, ByVal fid As Integer, ByVal control_fid As Integer, ByVal control_value As String, ByVal Defaultreturn As String) As String
        If String.IsNullOrEmpty(Defaultreturn) Then
            ' Only the upper bound is checked. The Collection is 1-based, so cid equal to Count is
            ' still valid.
            If c.Count >= cid Then
                Return GetF(c(cid), fid)
            Else
                er = True
                RaiseEvent Message("collection count error", "", frmTransferImport.LogIcons.Error)
                Return Defaultreturn
            End If

        Else
            If c.Count >= cid Then
                If GetF(c(cid), control_fid) = control_value Then
                    Return GetF(c(cid), fid)
                Else
                    Return Defaultreturn
                End If
            Else
                er = True
                RaiseEvent Message("collection count error", "", frmTransferImport.LogIcons.Error)
                Return Defaultreturn
            End If
        End If

    End Function


    ''' <summary>
    ''' Does the same lookup as GetCByKey, but the control check depends on control_value being
    ''' non-empty, and a count error returns "". With the defaults it reads field 0 with no control
    ''' check.
    ''' </summary>
    Private Function GetC(ByVal c As Collection, ByVal cid As Integer, Optional ByVal fid As Integer = 0, Optional ByVal control_fid As Integer = -1, Optional ByVal control_value As String = "") As String

        If String.IsNullOrEmpty(control_value) Then
            If c.Count >= cid Then
                Return GetF(c(cid), fid)
            Else
                er = True
                RaiseEvent Message("collection count error", "", frmTransferImport.LogIcons.Error)
                Return ""
            End If
        Else
            If c.Count >= cid Then
                If GetF(c(cid), control_fid) = control_value Then
                    Return GetF(c(cid), fid)
                End If
            Else
                er = True
                RaiseEvent Message("collection count error", "", frmTransferImport.LogIcons.Error)
                Return ""
            End If
        End If
    End Function

    Private Function GetF(ByVal field As String(), ByVal id As Integer) As String

        ' An array of length 3 holds indices 0 to 2, so id 2 passes and id 3 yields "".
        If field.Count >= id + 1 Then
            Return field(id)
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Builds a text block headed by key from a segment collection. Returns "" when a ten-element
    ''' collection yields no lines.
    ''' </summary>
    Private Function GenerateAddressText(ByVal col As Collection, ByVal key As String) As String
        Dim Adresse As String = ""
        If col.Count = 10 Then
            ' Nothing is collected unless NADCheck accepts the first field of element 2.
            If NADCheck(col(2)(0)) Then
                If Not String.IsNullOrEmpty(GetCList(col(5), 0, 5, "")) Then Adresse += GetCList(col(5), 0, 5, "") & vbNewLine
                If Not String.IsNullOrEmpty(GetCList(col(6), 0, 4, "")) Then Adresse += GetCList(col(6), 0, 4, "") & vbNewLine
                ' Elements 9 and 7 share one line, separated by a space: values "A" and "B" give
                ' "A B".
                If Not String.IsNullOrEmpty(GetC(col, 9, 0)) Then Adresse += GetC(col, 9, 0) & " "
                If Not String.IsNullOrEmpty(GetC(col, 7, 0)) Then Adresse += GetC(col, 7, 0) & vbNewLine
                If Not String.IsNullOrEmpty(GetC(col, 10, 0)) Then Adresse += GetC(col, 10, 0) & vbNewLine
                If String.IsNullOrEmpty(Adresse) Then Return ""
                ' A GLN has 13 digits. When present, it is appended to the collected lines.
                If Not String.IsNullOrEmpty(GetC(col, 3, 0)) AndAlso GetC(col, 3, 0).Length = 13 Then
                    Adresse &= "GLN " & GetC(col, 3, 0) & vbNewLine
                End If
            End If
        Else
            ' Collections of any other size contribute only the element 5 line, which is added
            ' even when it is empty.
            If NADCheck(col(2)(0)) Then
                Adresse += GetCList(col(5), 0, 5, "") & vbNewLine
            End If
        End If
        ' Every path that reaches this point gets the trailing line break, so a segment rejected
        ' by NADCheck returns just a line break.
        If Not String.IsNullOrEmpty(Adresse) Then Adresse = key & vbNewLine & Adresse
        Adresse &= vbNewLine
        Return Adresse
    End Function

    ''' <summary>
    ''' Returns True only after the PDF has been produced and sent to the printer. Template errors
    ''' and exceptions leave the Boolean default, False.
    ''' </summary>
    Private Function PrintWithFOP(ByVal AuftragsNr As String, ByVal AuftragsKennung As IPlugin.Ordertype, ByVal Vorlage As String, Optional ByVal pdfÜberschrift As String = "", Optional ByVal NVECol() As String = Nothing) As Boolean
        Dim cmd As New Process
        ' The heading also forms the PDF file name, heading-AuftragsNr.pdf.
        If String.IsNullOrEmpty(pdfÜberschrift) Then pdfÜberschrift = AuftragsKennung.ToString

        Try
            RaiseEvent Message("erstelle Druckvorlage " & pdfÜberschrift & " " & AuftragsNr & "...", "", frmTransferImport.LogIcons.Info)

            ' The XML is exported before the template is checked, so it is written even when no
            ' PDF follows.
            Dim xmldateiname As String = ExportLxXML(AuftragsNr, AuftragsKennung, pdfÜberschrift, NVECol)

            If String.IsNullOrEmpty(Vorlage) AndAlso Not File.Exists(Vorlage) Then
                RaiseEvent Message("eine Druckvorlage ist für den Auftragstyp nicht hinterlegt, " & pdfÜberschrift & " " & AuftragsNr, "", frmTransferImport.LogIcons.Error)

            ElseIf Not File.Exists(Vorlage) Then
                RaiseEvent Message("die Druckvorlage " & Vorlage & " ist nicht vorhanden", "", frmTransferImport.LogIcons.Error)

            Else
                RaiseEvent Message("Druckvorlage " & xmldateiname & " erfolgreich erstellt, " & pdfÜberschrift & " " & AuftragsNr, "", frmTransferImport.LogIcons.Success)

                cmd.StartInfo.FileName = "java"
                ' fop.jar and fop.xconf are relative paths, resolved against the working
                ' directory. Replace converts every backslash in the whole argument string,
                ' including the template and XML paths, to the platform separator.
                cmd.StartInfo.Arguments = ("-jar fop.jar -c fop.xconf -xsl """ & Vorlage & """ -xml """ & xmldateiname & """ -pdf """ & selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".pdf" & """").Replace("\"c, Path.DirectorySeparatorChar)
                cmd.StartInfo.ErrorDialog = True
                cmd.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

                cmd.Start()

                RaiseEvent Message("Datei " & selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".pdf wird erstellt", "", frmTransferImport.LogIcons.Success)

                ' The process is awaited before printing, followed by this fixed delay.
                cmd.WaitForExit()
                Threading.Thread.Sleep(5000)

                cmd.Close()

                ' The PDF path is rebuilt from the same parts used in the FOP arguments and must
                ' stay in step with them.
                SendToPrinter(selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".pdf")
                Threading.Thread.Sleep(2000)

                If selectedProfile.DocumentAutoopen = True Then
                    Try
                        ' Opens the PDF through the shell's file association. Any failure here is
                        ' ignored, so the method still returns True.
                        Process.Start(selectedProfile.AuftragsExPDFDir & "\" & pdfÜberschrift & "-" & AuftragsNr & ".pdf")
                    Catch ex As Exception

                    End Try

                End If
                Return True

            End If


        Catch ex As Exception
            RaiseEvent Message("FOP PDF Erzeugung fehlgeschlagen, " & pdfÜberschrift & " " & AuftragsNr, "", frmTransferImport.LogIcons.Error)
            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
        End Try
    End Function


End Class
