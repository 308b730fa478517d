' Prepares data rows for an EDI text format and handles two output tasks: printing a file and
' building a barcode string. FixTable runs FixRow over every row, which replaces nulls with type
' defaults and escapes string values in place. SendToPrinter starts one print process per
' configured copy, logging through the Message event. CalculateNVEBarcode computes a mod-103 check
' value and wraps the number via GS1LetterString.
Imports RenriRel.frmTransferImport

Partial Public Class EDI

    Private Function FixRow(row As DataRow) As DataRow
        For cc = 0 To row.ItemArray.Count - 1
            If IsDBNull(row(cc)) Then
                ' A null DateTime becomes 1970-01-01, a numeric or Boolean null becomes 0 and any
                ' other type becomes an empty string, so no null value ever reaches the string
                ' escaping below.
                Select Case row.Table.Columns(cc).DataType.ToString.Replace("System.", "")
                    Case "DateTime"
                        row(cc) = New Date(1970, 1, 1, 0, 0, 0)
                    Case "UInt16", "Int16", "UInt32", "Int32", "UInt64", "Int64", "Single", "Double", "Decimal", "Byte", "Boolean"
                        row(cc) = 0
                    Case Else
                        row(cc) = ""
                End Select
            End If
            ' A null string column has just become "", so IsNullOrEmpty skips it. Only
            ' System.String columns are escaped.
            If (row.Table.Columns(cc).DataType.ToString() = "System.String" And Not String.IsNullOrEmpty(row(cc))) Then
                ' "?" must be doubled first. Otherwise the "?" added by the later escapes would be
                ' doubled again: "a+b" gives "a?+b", not "a??+b".
                row(cc) = Replace(row(cc), "?", "??")
                row(cc) = Replace(row(cc), "+", "?+")
                row(cc) = Replace(row(cc), "'", "?'")
                row(cc) = Replace(row(cc), ":", "?:")
            End If
        Next
        Return row
    End Function

    ''' <summary>
    ''' Rows are changed in place by FixRow, so assigning to the loop variable adds nothing. A
    ''' Nothing table is returned unchanged.
    ''' </summary>
    Private Function FixTable(dt As DataTable) As DataTable
        If Not dt Is Nothing Then
            For Each row As DataRow In dt.Rows
                row = FixRow(row)
            Next
        End If
        Return dt
    End Function
    Private Sub SendToPrinter(file2print As String)
        If Not selectedProfile.PrintAuto Then Exit Sub
        ' Each copy runs a separate process that is started, waited on and closed in turn.
        For i = 1 To selectedProfile.FOBAnzahlAusdrucke
            Dim ProcessInfo As New ProcessStartInfo
            RaiseEvent Message("Datei " & file2print & " wird für Druck vorbereitet", "", LogIcons.Info)
            If Not String.IsNullOrEmpty(selectedProfile.Adobereaderpath) Then
                ' A path containing AcroRd32.exe is called directly with /t, the file and the
                ' printer. Any other path, or none, uses the shell's PrintTo verb instead.
                If selectedProfile.Adobereaderpath.Contains("AcroRd32.exe") Then
                    ProcessInfo.FileName = selectedProfile.Adobereaderpath
                    ProcessInfo.Arguments = " /t " & Chr(34) & file2print & Chr(34) & " " & Chr(34) & selectedProfile.Printer & Chr(34)
                Else
                    ProcessInfo.Verb = "PrintTo"
                    ProcessInfo.FileName = file2print
                    ProcessInfo.Arguments = Chr(34) & selectedProfile.Printer & Chr(34)
                End If
            Else
                ProcessInfo.Verb = "PrintTo"
                ProcessInfo.FileName = file2print
                ProcessInfo.Arguments = Chr(34) & selectedProfile.Printer & Chr(34)
            End If
            ProcessInfo.CreateNoWindow = True
            ProcessInfo.WindowStyle = ProcessWindowStyle.Normal
            Dim MyProcess As New Process
            MyProcess.StartInfo = ProcessInfo
            Try
                MyProcess.Start()
                RaiseEvent Message("Datei " & file2print & " wird gedruckt", "", LogIcons.Success)
            Catch ex As Exception
                RaiseEvent Message("Datei " & file2print & " Druckfehler " & ex.Message, "", LogIcons.Error)
            End Try
            ' The wait, and the close-or-kill step below, ignore their own exceptions. A failed
            ' start still reaches Dispose this way.
            Try
                MyProcess.WaitForInputIdle()
                Threading.Thread.Sleep(10000)
            Catch ex As Exception
            End Try
            Try
                If Not MyProcess.CloseMainWindow() Then
                    MyProcess.Kill()
                End If
            Catch ex As Exception
            End Try
            MyProcess.Dispose()
        Next

    End Sub

    Function CalculateNVEBarcode(nve As String) As String
        Dim v As Integer
        Dim ret As String
        Dim t As Integer = 0
        ' Digit pairs get weights 2, 3, 4 and so on. For "0012", t = 2*0 + 3*12 = 36, plus 207
        ' gives 243, and 243 Mod 103 = 37, so "0012" + "37" is appended.
        For i As Integer = 2 To nve.Length / 2 + 1
            t = t + i * CDbl(nve.Substring((i - 2) * 2, 2))
        Next
        t = t + 207
        v = t Mod 103
        ret = "ÑÕ"
        ret = ret & GS1LetterString(nve & v.ToString("00"))
        ret = ret & "ã"
        Return ret
    End Function
End Class
