Imports LexLicUpd
Imports RenriRel.My

Public Class StartTests
    <Fact>
    Public Sub WithoutLicenceTheMainWindowSaysSoAndOpensNoPage()
        MyProject.Forms.frmMain = Nothing
        lic.License = Nothing
        Dim window = MyProject.Forms.frmMain
        window.Show()
        Assert.Equal("keine gültige Lizenz gefunden", window.lblStatus.Text)
        Assert.Empty(window.pnlPage.Controls)
        window.Close()
    End Sub

    <Fact>
    Public Sub WithALicenceTheMainWindowLoadsTheProfileConnectsTheCompanyAndHostsTheImportPage()
        Dim company = "Start" & Guid.NewGuid.ToString("N")
        Dim profile As New Profile With {.LexwareDatabase = company}
        Serializer.SerializeProfile(profile, Serializer.ProfilePath & "\start.xml", GetType(Profile))
        Dim globalPath = Serializer.ProfilePath & "\" & CInt(Main.FileType.csvOhneExcelImport)
        Serializer.SerializeProfile(New ProfileGlobal With {.Standardprofildatei = "start.xml"}, globalPath, GetType(ProfileGlobal))

        Dim window = TestProgram.Start(Main.FileType.csvOhneExcelImport, Nothing)
        IO.File.Delete(globalPath)

        Assert.Equal(company, selectedProfile.LexwareDatabase)
        Assert.Equal(company, lc.Company)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Firma"))
        Assert.Same(MyProject.Forms.frmTransferImport, Lictype.FormImport)
        Assert.True(Lictype.FormImport.Visible)
        Assert.Contains(Lictype.FormImport, window.pnlPage.Controls.Cast(Of Control))
        window.Close()
    End Sub

    <Fact>
    Public Sub AFirstStartWithoutProfileAndCompanyOpensTheWindowAndTheImportPage()
        lc = New LexCom.LexComm("") ' as on a first start: no company connected
        Dim window = TestProgram.Start(Main.FileType.csvOhneExcelImport, New Profile)
        Assert.False(window.IsDisposed)
        Assert.Contains("Lexware Version:  ", TestProgram.Log(MyProject.Forms.frmTransferImport))
        window.Close()
    End Sub
End Class
