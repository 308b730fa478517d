Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports System.Xml.XPath
Imports LexCom.Base.Package.Forms
Imports RenriRel.Common
Imports Renci.SshNet
Imports RestSharp

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

#Region "Typen"
    ''' <summary>
    ''' Members without an explicit value continue from the one before, so Angebot through
    ''' Rechnungskorrektur are 0 to 4, and Lieferantengutschrift, which follows Eingangsrechnung =
    ''' 18, is 19.
    ''' </summary>
    Public Enum Type
        Angebot
        Auftragsbestätigung
        Lieferschein
        Rechnung
        Rechnungskorrektur
        Internetauftrag = 8
        Proformarechnung = 13
        Bestellanfrage = 15
        Bestellung = 5
        Wareneingang = 16
        Eingangsrechnung = 18
        Lieferantengutschrift
        Gutschrift = 34
    End Enum
    ''' <summary>
    ''' Short codes with the same numbers as Type, member by member: RG is 3 like Rechnung, and LG
    ''' is 19 like Lieferantengutschrift. A number read as one enum therefore names the matching
    ''' member of the other.
    ''' </summary>
    Public Enum TypeShort
        AG
        AB
        LS
        RG
        IA = 8
        PR = 13
        BA = 15
        B = 5
        WE = 16
        ER = 18
        LG
        GT = 34
    End Enum
    Enum Statustypes As Integer
        Standard
        BestellanfrageItem
    End Enum
#End Region
#Region "LogIcon"
    Enum LogIcons As Integer
        NoIcon = -1 '//Use empty icon to keep sync. icon usage with message
        Success = 0
        Exclamation = 1
        [Error] = 2
        Info = 3
    End Enum

#End Region
#Region "Sicherung"
    Structure sicherungfile
        Dim name As String
        Dim datum As Date
    End Structure
#End Region
#Region "Label"
    ''' <summary>
    ''' Returns a new collection of the same orders. Each order gets CustomerID set to the part of
    ''' id before the first "-" (for example "10023-Shop" gives "10023"), and each item gets its
    ''' ItemNo looked up in FK_Artikel by its Matchcode.
    ''' </summary>
    Private Function UpdateOrderCol(col As Collection, id As String) As Collection
        Dim tempReturnCollection As New Collection
        Dim tempOrder As IPlugin.Order
        Dim tempitems As New Collection
        For Each order As Object In col
            tempOrder = DirectCast(order, IPlugin.Order)
            tempOrder.CustomerID = id.Split("-")(0)
            For Each itzem In tempOrder.Items
                Dim tempitem As IPlugin.Item = DirectCast(itzem, IPlugin.Item)
                ' Single quotes in the matchcode are doubled so the value stays inside the SQL
                ' string literal. The same escaped text is used for both the existence check and
                ' the lookup.
                If lc.CheckExistance("FK_Artikel", "Matchcode = '" & Replace(tempitem.Matchcode, "'", "''") & "'") Then
                    tempitem.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE Matchcode = '" & Replace(tempitem.Matchcode, "'", "''") & "'")
                Else
                    ' An unknown matchcode leaves ItemNo as it was, logs an error and sets er to
                    ' True. The item is still added below, so the order keeps all its positions.
                    AddLog("Matchcode " & tempitem.Matchcode & " ist im Lexware nicht vorhanden", "", LogIcons.Error)
                    er = True
                End If

                tempitems.Add(tempitem)
            Next
            tempOrder.Items = tempitems
            tempReturnCollection.Add(tempOrder)
        Next
        Return tempReturnCollection
    End Function
    ''' <summary>
    ''' Looks at the order's discount items in turn. The first one whose Desc is found in column A
    ''' of tempUserObject yields column B of that row, and this value is returned even when
    ''' FK_Vertreter has no matching szBezeichnung (that case is only logged). Returns "" when no
    ''' discount item matches.
    ''' </summary>
    Private Function GetVertreterFromXLS(ByVal order As IPlugin.Order) As String
        For Each itzem In order.Items
            Dim tempitem As IPlugin.Item = DirectCast(itzem, IPlugin.Item)
            If tempitem.IsDiscount Then
                Try
                    ' When no row matches, FirstOrDefault gives Nothing and reading Item("B")
                    ' throws. The Catch turns that into a log entry, and the loop moves on to the
                    ' next discount item.
                    Dim tmpString2 As String = tempUserObject.Select($"A = '{tempitem.Desc}'").FirstOrDefault().Item("B")
                    If Not lc.CheckExistance($"SELECT lID FROM FK_Vertreter WHERE szBezeichnung = '{Replace(tmpString2, "'", "''")}'") Then
                        AddLog($"Vertreter mit dem Matchcode {tempitem.Desc} nicht vorhanden", "", LogIcons.Exclamation)
                    End If
                    Return tmpString2
                Catch ex As Exception
                    AddLog($"{tempitem.Desc} ist nicht in der Codeliste vorhanden", "", LogIcons.Exclamation)
                End Try
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Checks whether the file can be opened for exclusive read/write, with up to 21 tries (attempt
    ''' 0 to 20) and a 50 ms pause after each try made on an existing file. The first successful
    ''' open ends the loop with False. Otherwise the result is that of the last try on an existing
    ''' file. A file that never exists gives False with no pause at all.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        Dim inUse As Boolean = False
        For attempt = 0 To 20
            If File.Exists(sFile) Then
                Try
                    Dim fileNumber As Short = CShort(FreeFile())
                    ' OpenShare.LockReadWrite fails while another process holds the file open, and
                    ' that failure is what reaches the Catch below.
                    FileOpen(fileNumber, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                    FileClose(fileNumber)
                    inUse = False
                    Thread.Sleep(50)
                Catch ex As Exception
                    AddLog(ex.Message, "", LogIcons.Info)
                    inUse = True
                    Thread.Sleep(50)
                    Continue For
                End Try
                Exit For
            End If
        Next
        Return inUse
    End Function
    ''' <summary>
    ''' Sorts the 1-based Collection in place by ItemNo and returns the same instance. For each
    ''' position titer, any later item with a smaller ItemNo is removed and reinserted before titer,
    ''' so the smallest remaining item ends up at titer. For example, ItemNos 3,1,2 become 1,3,2 and
    ''' then 1,2,3.
    ''' </summary>
    Private Function SortItems(items As Collection) As Collection
        For titer = 1 To items.Count - 1
            For iter = titer + 1 To items.Count
                ' DoEvents lets the form repaint while the nested loops run over long item lists.
                Application.DoEvents()
                If items(titer).ItemNo > items(iter).ItemNo Then
                    Dim tempitem = items(iter)
                    ' Removing at iter and inserting before titer shifts positions titer to iter-1
                    ' one place right. The count is unchanged, so the inner loop can go on with
                    ' iter+1, and position titer now holds the new smallest item to compare
                    ' against.
                    items.Remove(iter)
                    items.Add(tempitem, Before:=titer)
                End If

            Next
        Next
        Return items
    End Function
    ''' <summary>
    ''' Keeps the last digits characters, not the first: Trimleft("ABC123", 4) returns "C123".
    ''' Nothing, "" and strings no longer than digits come back unchanged.
    ''' </summary>
    Friend Shared Function Trimleft(ByVal src As String, ByVal digits As Integer) As String
        If Not String.IsNullOrEmpty(src) AndAlso src.Length > digits Then
            src = src.Substring(src.Length - digits)
        End If
        Return src
    End Function
#End Region

#Region "Automatik"
    ''' <summary>
    ''' The timer is stopped while the handler runs, so a slow pass is not entered again by the next
    ''' tick. The Created event with empty names feeds the same path the file watcher uses.
    ''' </summary>
    Private Sub tRefreshftp_Tick(sender As Object, e As EventArgs) Handles tRefreshftp.Tick
        tRefreshftp.Stop()
        fswFiles_ImportantChanges(Nothing, New System.IO.FileSystemEventArgs(IO.WatcherChangeTypes.Created, "", ""))
        tRefreshftp.Start()
    End Sub

    ''' <summary>
    ''' Runs the import at most once per day, and only for license type 21 when isbusy is not set.
    ''' </summary>
    Private Sub timerImport1XamTag_Tick(sender As Object, e As EventArgs) Handles timerImport1XamTag.Tick
        Try
            If lic.License.LicenseType = 21 And isbusy = False Then
                ' The stored value is a day of the month. Defaulting to yesterday's day makes the
                ' very first run differ from today, so it starts. Only the day number is compared.
                If rw.Read("timerImport1XamTag", Now.AddDays(-1).Day) <> Now.Day Then
                    isbusy = True
                    AddLog("Import 1 x pro Tag :: Start", "", LogIcons.Info)
                    UpdateFileList()
                    isbusy = False
                    btnImport_Click(Nothing, Nothing)

                    ' The day is saved only after the import returns. An exception skips this
                    ' line, so the next tick tries again.
                    rw.Save("timerImport1XamTag", Now.Day)
                    AddLog("Import 1 x pro Tag :: Ende", "", LogIcons.Success)
                End If
            End If
        Catch ex As Exception
            AddLog(ex.Message, "", LogIcons.Error)
            isbusy = False
        End Try
    End Sub
#End Region
#Region "XSL"
    ''' <summary>
    ''' Returns the Excel list path stored under LFXMLS001. When that path is empty or the file is
    ''' gone, it asks the user for one and saves the choice for later calls.
    ''' </summary>
    Private Function GetxXLSFileName() As String
        Dim tempfile As String = rw.Read("LFXMLS001")
        Dim fso As Object
        fso = CreateObject("Scripting.FileSystemObject")
        If fso.FileExists(tempfile) = False Then
            tempfile = ""
        End If

        If tempfile = "" Then
            OpenFileDialog.Title = "Excel Datei mit Gutscheincodes festlegen"
            If OpenFileDialog.ShowDialog = DialogResult.OK Then
                tempfile = OpenFileDialog.FileName
                rw.Save("LFXMLS001", tempfile)
                AddLog("Liste mit Gutscheincodes wird verwendet", "", LogIcons.Info)
                AddLog(tempfile, "", LogIcons.Info)
            Else
                AddLog("Liste mit Gutscheincodes nicht vorhanden", "", LogIcons.Info)
                ' Cancel on this question opens the file dialog again through a recursive call. OK
                ' accepts working without the list, and "" is returned.
                If MessageBox.Show("Liste mit Gutscheincodes wird nicht verwendet", "Nachfrage", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Cancel Then
                    tempfile = GetxXLSFileName()
                End If
            End If
        Else
            AddLog("Liste mit Gutscheincodes wird verwendet", "", LogIcons.Info)
            AddLog(tempfile, "", LogIcons.Info)
        End If
        Return tempfile
    End Function
#End Region
    Private Function FixRow4xsl(row As DataRow) As DataRow
        If row Is Nothing Then
        Else
            For loopVar = 0 To row.ItemArray.Count() - 1
                Dim temptype As String

                If IsDBNull(row(loopVar)) Then
                Else
                    temptype = row.Table.Columns(loopVar).DataType.ToString()
                    temptype = temptype.Replace("System.", "")

                    Select Case temptype
                        Case "DateTime"
                        Case "UInt16"
                        Case "Int16"
                        Case "UInt32"
                        Case "Int32"
                        Case "UInt64"
                        Case "Int64"
                        Case "Single"
                        Case "Double"
                        Case "Decimal"
                        Case "Byte"

                    End Select
                End If
            Next
        End If

        Return row
    End Function
    ''' <summary>
    ''' Returns mandant when it is among lc.CompanyPaths and a test connection to it succeeds.
    ''' Otherwise it tells the user and returns the first path in CompanyPaths that connects. If
    ''' nothing connects, mandant comes back unchanged. A connection test that throws counts as a
    ''' failure.
    ''' </summary>
    Private Function FindWorkingMandant(mandant As String) As String
        ' CompanyPaths is read from index 1 to Count, i.e. as a 1-based list.
        For i = 1 To lc.CompanyPaths.Count
            If mandant = lc.CompanyPaths(i) Then
                Try
                    If lc.TestConnectToCompany(lc.CompanyPaths(i)) Then
                        Return mandant
                    End If
                Catch
                End Try
            End If
        Next
        For i = 1 To lc.CompanyPaths.Count
            Try
                If lc.TestConnectToCompany(lc.CompanyPaths(i)) Then
                    MessageBox.Show("Mandant " & mandant & " ist nicht verfügbar, Mandant " & lc.CompanyPaths(i) & " wird verwendet", "Fehler verfügbarkeit Mandant", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return lc.CompanyPaths(i)

                End If
            Catch ex As Exception

            End Try
        Next
        Return mandant
    End Function

End Class

Public Class Parser
    ''' <summary>
    ''' Evaluates command as a Visual Basic expression: it compiles the expression in memory as the
    ''' body of a shared function and then invokes that function. For example, "2 * (3 + 4)" sets
    ''' value to 14 and returns True. Any compile error returns False and leaves value untouched.
    ''' Exceptions raised while running the expression or converting its result are not caught here.
    ''' </summary>
    Public Shared Function TryParseCommand(ByVal command As String, ByRef value As Double) As Boolean
        Dim provider As Microsoft.VisualBasic.VBCodeProvider = New Microsoft.VisualBasic.VBCodeProvider()
        Dim parameters As System.CodeDom.Compiler.CompilerParameters = New System.CodeDom.Compiler.CompilerParameters()
        parameters.GenerateExecutable = False
        parameters.GenerateInMemory = True
        ' Build a method to run the method for the formula
        Dim txtforEvaluation As String =
            "Imports System" & Environment.NewLine &
            "Namespace ns " & Environment.NewLine &
            "Public Class class1" & Environment.NewLine &
            "Public Shared Function Evaluate()" & Environment.NewLine &
            "Return " & command & Environment.NewLine &
            "End Function" & Environment.NewLine &
            "End Class" & Environment.NewLine &
            "End Namespace"
        ' Compile the code
        Dim results As System.CodeDom.Compiler.CompilerResults = provider.CompileAssemblyFromSource(parameters, txtforEvaluation)
        ' Check for errors
        If results.Errors.Count > 0 Then
            Return False
        Else
            ' If everything is OK then call the function and get back the result in double format
            Dim f As System.Reflection.MethodInfo = results.CompiledAssembly.GetType("ns.class1").GetMethod("Evaluate")
            value = Convert.ToDouble(f.Invoke(Nothing, Nothing))
            Return True
        End If
    End Function
End Class
