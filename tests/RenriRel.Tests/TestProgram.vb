Imports LexLicUpd
Imports RenriRel.My

''' <summary>
''' Starts the program as its application framework does, behind the licence check: the test hands
''' the program a License of the FileType under test, sets the profile, then opens frmMain.
''' </summary>
Module TestProgram
    Function Start(fileType As Main.FileType, Optional profile As Profile = Nothing) As frmMain
        MyProject.Forms.frmMain = Nothing
        lic.License = New License With {.Name = "Test", .Code = StrDup(23, "A"c), .LicenseType = fileType, .UseCounter = 1000, .GUID = "test"}
        selectedProfile = If(profile, New Profile With {.LexwareDatabase = "Test" & Guid.NewGuid.ToString("N")})
        Dim window = MyProject.Forms.frmMain
        window.Show()
        Application.DoEvents()
        Return window
    End Function

    ''' <summary>A new empty folder under the test run's HOME.</summary>
    Function NewFolder() As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(path)
        Return path
    End Function
End Module
