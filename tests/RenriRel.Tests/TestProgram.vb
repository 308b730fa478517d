Imports LexLicUpd
Imports RenriRel.My

''' <summary>
''' Starts the program as its application framework does, behind the licence check: the test hands
''' the program a License of the FileType under test (named licName), sets the profile, then opens frmMain.
''' </summary>
Module TestProgram
    Function Start(fileType As Main.FileType, Optional profile As Profile = Nothing, Optional licName As String = "Test") As frmMain
        MyProject.Forms.frmMain = Nothing
        lic.License = New License With {.Name = licName, .Code = StrDup(23, "A"c), .LicenseType = fileType, .UseCounter = 1000, .GUID = "test"}
        selectedProfile = If(profile, New Profile With {.LexwareDatabase = "Test" & Guid.NewGuid.ToString("N")})
        Dim window = MyProject.Forms.frmMain
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    ''' <summary>Inserts one row with the program's LexCommandBuilder: field, value, field, value, ….</summary>
    Sub Insert(table As String, ParamArray values() As Object)
        Dim cb As New LexCommandBuilder
        For i = 0 To values.Length - 1 Step 2
            cb.AddParameter(values(i), values(i + 1))
        Next
        lc.ExecuteNonQuery(cb.InsertCommand(table))
    End Sub

    ''' <summary>A new empty folder under the test run's HOME.</summary>
    Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>A port on 127.0.0.1 that nothing listens on: a listener's free port, the listener stopped again.</summary>
    Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start() : Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A profile for an import test: its own company, import and archive folders, no question
    ''' before a file that was already imported (special code 1058).
    ''' </summary>
    Function ImportProfile() As Profile
        Return New Profile With {.LexwareDatabase = "Imp" & Guid.NewGuid.ToString("N"), .Importpath = NewFolder() & "/", .Exportpath = NewFolder() & "/", .ImportOrders = True, .SpecialCode = "1058"}
    End Function

    ''' <summary>
    ''' Imports one file as the user does: the program starts with a licence of that FileType and
    ''' the profile, prepare (if given) fills the company or import folder, the file (if named) lies in
    ''' the import folder, the import page lists it and its button starts the import. Returns the page.
    ''' </summary>
    Function Import(fileType As Main.FileType, profile As Profile, fileName As String, content As String, Optional importType As Integer = -1, Optional prepare As Action = Nothing, Optional licName As String = "Test") As frmTransferImport
        Start(fileType, profile, licName)
        prepare?.Invoke()
        If fileName IsNot Nothing Then IO.File.WriteAllText(IO.Path.Combine(profile.Importpath, fileName), content)
        Dim page = MyProject.Forms.frmTransferImport
        If importType >= 0 Then page.cmbImportType.SelectedIndex = importType
        page.UpdateFileList()
        Dialogs = Answer(Sub() page.btnImport.PerformClick())
        Return page
    End Function

    ''' <summary>The texts of the dialogs the last Import answered.</summary>
    Public Dialogs As List(Of String)

    ''' <summary>
    ''' Runs the action while a user answers every modal dialog it opens with its default button
    ''' (OK), after typing input (if given) into its text box, and returns the dialogs' texts.
    ''' </summary>
    Function Answer(action As Action, Optional input As String = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                       texts.Add(If(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f), f.Text))
                                       If input IsNot Nothing Then f.Controls.OfType(Of TextBox).ToList.ForEach(Sub(tb) tb.Text = input)
                                       If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() Else f.Close()
                                   Next
                               End Sub
            t.Start()
            action()
            Application.DoEvents()
        End Using
        Return texts
    End Function

    ''' <summary>The texts the page logged, one row a line (sep "" joins the rows AddLog wrapped a long message into).</summary>
    Function Log(page As frmTransferImport, Optional sep As String = vbLf) As String
        Return String.Join(sep, page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
    End Function
End Module
