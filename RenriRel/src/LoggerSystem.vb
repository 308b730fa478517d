''' <summary>
''' Writes timestamped lines to RenriRel.log in the application folder. The one-argument overload
''' appends to it. Passing replace as True deletes the old log first so that a fresh one starts.
''' Exceptions while writing are caught and ignored, so logging does not stop the caller.
''' </summary>
Module LoggerSystem
    Public AppDataPath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\TormeLio\RenriRel"
    Public AppPath As String = My.Application.Info.DirectoryPath

    Sub AddSystemLog(ByVal msg As String)
        AddSystemLog(msg, False)
    End Sub
    Sub AddSystemLog(ByVal msg As String, replace As Boolean)
        Try
            If System.IO.File.Exists(AppPath & "\RenriRel.log") And replace = True Then
                System.IO.File.Delete(AppPath & "\RenriRel.log")
            End If
            ' The second argument is the append flag. When replace is False the line is added to
            ' the end; otherwise a new file is created.
            Dim objWriter As New System.IO.StreamWriter(AppPath & "\RenriRel.log", Not replace)


            objWriter.WriteLine("[" & Now.ToString("dd.MM.yyyy HH:mm:ss") & "] " & msg)
            objWriter.Close()
        Catch ex As Exception

        End Try

    End Sub

End Module
