Imports LexLicUpd
Imports RenriRel.My

Public Class StartTests
    <Fact>
    Public Sub WithoutLicenceTheMainWindowSaysSoAndOpensNoPage()
        ' Clearing the My.Forms default instance makes the next access build a new frmMain, whose
        ' load sees the licence cleared below.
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
        ' The global file for csvOhneExcelImport names start.xml as the standard profile.
        Serializer.SerializeProfile(New ProfileGlobal With {.Standardprofildatei = "start.xml"}, globalPath, GetType(ProfileGlobal))

        ' Start puts a random company into selectedProfile. The assertion on company then proves
        ' that the window replaced it with start.xml.
        Dim window = TestProgram.Start(Main.FileType.csvOhneExcelImport, Nothing)
        ' The global file is deleted right after the start so that later starts of this file type
        ' do not read it.
        IO.File.Delete(globalPath)

        Assert.Equal(company, selectedProfile.LexwareDatabase)
        Assert.Equal(company, lc.Company)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Firma"))
        Assert.Same(MyProject.Forms.frmTransferImport, Lictype.FormImport)
        Assert.True(Lictype.FormImport.Visible)
        Assert.Contains(Lictype.FormImport, window.pnlPage.Controls.Cast(Of Control))
        window.Close()
    End Sub

    ''' <summary>
    ''' On a first start (no profile, no company) every page the menu offers opens with empty lists;
    ''' "Import starten" logs that no company is connected until one is chosen on the settings page.
    ''' </summary>
    <Fact>
    Public Sub AFirstStartWithoutProfileAndCompanyOpensEveryPageAndImportsOnceTheSettingsPageChoosesACompany()
        ' Every start in the loop runs against this empty connection.
        lc = New LexCom.LexComm("") ' as on a first start: no company connected
        For Each ft As Main.FileType In [Enum].GetValues(GetType(Main.FileType))
            Dim w = TestProgram.Start(ft, New Profile)
            ' Opening settings, export and import in turn, for each FileType value, must leave the
            ' window undisposed.
            w.EinstellungenToolStripMenuItem.PerformClick() : w.ExportToolStripMenuItem.PerformClick() : w.ImportToolStripMenuItem.PerformClick()
            Assert.False(w.IsDisposed, ft.ToString)
        Next
        Assert.Contains("Lexware Version:  ", TestProgram.Log(MyProject.Forms.frmTransferImport))

        Dim company = "First" & Guid.NewGuid.ToString("N"), p = TestProgram.ImportProfile()
        Call New LexCom.LexComm("") With {.Company = company}.ConnectToCompany()
        ' LexwareDatabase is cleared so the profile names no company and the first import must
        ' abort.
        p.LexwareDatabase = Nothing : p.OrderItemNoChk = True : p.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : p.OrderClientIdChk = True : p.OrderClientIdIdx = 1
        Dim edi = "UNB+UNOC:3+4000000000024:14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96A:UN:EAN008'BGM+220+PO-1+9'DTM+137:20261201:102'" &
                  "NAD+BY+4000000000024::9++Muster GmbH+Weg 1+Berlin++12345+DE'LIN+1++4012345678901:EN'QTY+21:3'UNS+S'UNT+8+1'UNZ+1+1'"
        Dim page = TestProgram.Import(Main.FileType.EDI, p, "order.edi", edi, 1)
        Assert.Contains("Keine Verbindung zum Lexwaremandant, Vorgang abgebrochen", TestProgram.Log(page))
        ' After the abort, the button's text is back to Import starten.
        Assert.Equal("Import starten", page.btnImport.Text)

        MyProject.Forms.frmMain.EinstellungenToolStripMenuItem.PerformClick()
        MyProject.Forms.frmSettingsEDI.cmbLexwareDatabase.SelectedItem = company
        ' szUserdefined1 equals the buyer identifier in the EDI text's NAD+BY segment, which lets
        ' the order find customer K1.
        TestProgram.Insert("FK_Kunde", "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH", "szUserdefined1", "4000000000024")
        MyProject.Forms.frmMain.ImportToolStripMenuItem.PerformClick()
        ' The file list is read again before the second click on the import button.
        page.UpdateFileList()
        TestProgram.Answer(Sub() page.btnImport.PerformClick())
        ' PO-1 is the order number in the BGM segment.
        Assert.Equal("PO-1", CStr(lc.GetValue("SELECT BestellNr FROM FK_Auftrag WHERE KundenNr = 'K1'")))
        MyProject.Forms.frmMain.Close()
    End Sub
End Class
