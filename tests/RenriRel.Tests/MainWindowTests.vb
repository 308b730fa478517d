Imports RenriRel.My

''' <summary>The main window's own jobs: the log filter, the purchase requests and the voucher table of two licences.</summary>
Public Class MainWindowTests
    Const Strato = "<Orders><Order><OrderNumber>S-1</OrderNumber><CreationDate>2026-12-01</CreationDate>" &
                   "<Addresses><BillingAddress><Company>Stern GmbH</Company><LastName>Stern</LastName><Street>Weg 2</Street><Zipcode>10115</Zipcode><City>Berlin</City><Country>DE</Country></BillingAddress></Addresses>" &
                   "<LineItems><LineItem><Id>ST-1</Id><Name>Tasse</Name><Quantity>2</Quantity><UnitPrice>5.00</UnitPrice><TotalPrice>10.00</TotalPrice><TaxRate>19</TaxRate></LineItem>" &
                   "<LineItemSalesDiscount><Id>GS-77</Id><TotalPrice>-1.00</TotalPrice></LineItemSalesDiscount></LineItems></Order></Orders>"

    ''' <summary>A profile of its own company that creates the customers and takes unknown articles as manual positions.</summary>
    Private Shared Function NewProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        ' No article ST-1 is inserted by the tests that use this profile, so the order's line can
        ' only be booked as a manual position.
        p.CreateClient = True : p.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position : p.Standardsteuer = 19
        Return p
    End Function

    <Fact>
    Public Sub SwitchingOffErfolgeAnzeigenHidesOnlyTheSuccessRows()
        Dim p = NewProfile()
        Dim page = TestProgram.Import(Main.FileType.epagesXML, p, "a.xml", Strato, 1,
            Sub()
                ' The click runs in prepare, after frmMain is shown and before the import button
                ' is clicked, so the filter is already off when the import writes its rows. The
                ' Checked assertion below shows that one click leaves it unchecked.
                MyProject.Forms.frmMain.ErfolgeAnzeigenToolStripMenuItem.PerformClick()
                ' A truncated second XML file in the import folder makes the same run log an error
                ' row beside the booking of S-1. The test can then tell hidden success rows apart
                ' from an empty log.
                IO.File.WriteAllText(p.Importpath & "b.xml", "<Orders><Order>")
            End Sub)
        ' The rows are compared by ImageIndex, which holds frmTransferImport.LogIcons values.
        Dim icons = page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageIndex).ToList
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        Assert.False(MyProject.Forms.frmMain.ErfolgeAnzeigenToolStripMenuItem.Checked)
        ' S-1 is still booked, so the missing success icons come from the filter and not from a
        ' failed import.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE BestellNr = 'S-1'"), log)
        Assert.DoesNotContain(frmTransferImport.LogIcons.Success, icons)
        Assert.Contains(frmTransferImport.LogIcons.Error, icons)
        Assert.Contains(frmTransferImport.LogIcons.Info, icons)
    End Sub

    <Fact>
    Public Sub BestellanfragenGenerierenAsksTheSupplierForAnArticleBelowItsMinimum()
        Dim window = TestProgram.Start(Main.FileType.epagesXML, New Profile With {.LexwareDatabase = "Best" & Guid.NewGuid.ToString("N"), .SpecialCode = "1028", .OrderItemNoChk = True, .CreateOrderPosAs = Profile.OrderPosFormat.nur_Stammartikel})
        TestProgram.Insert("FK_Lieferant", "LieferantenNr", "70001", "Anschrift_Firma", "Holz AG")
        ' SheetNr 7 is the value the stock and stock-option rows below use as lArtikelId, which
        ' ties them to article B-1 in store 1.
        TestProgram.Insert("FK_Artikel", "ArtikelNr", "B-1", "Bezeichnung", "Brett", "bStatus_lager", 1, "SheetNr", 7)
        TestProgram.Insert("FK_ArtikelBezugsQ", "ArtikelNr", "B-1", "LieferantenNr", "70001", "LieferPrio", 1, "Ek_preis_eur", 12.5, "dftEk_Preisfaktor", 1, "BestellMenge_default", 10)
        TestProgram.Insert("FK_LagerBestand", "lArtikelId", 7, "lLagerId", 1, "Bestand", 2)
        ' A stock of 2 against a minimum of 5 puts B-1 below its minimum.
        TestProgram.Insert("FK_ArtikelBestandOptionen", "lArtikelId", 7, "lLagerId", 1, "Mindestbestand", 5)
        Assert.True(window.BestellanfragenGenerierenToolStripMenuItem.Available)
        ' Every dialog the run opens is answered with OK, and their texts are joined into the
        ' failure message.
        Dim dialogs = TestProgram.Answer(Sub() window.BestellanfragenGenerierenToolStripMenuItem.PerformClick())
        Dim log = TestProgram.Log(MyProject.Forms.frmTransferImport) & vbLf & String.Join(vbLf, dialogs)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 15 AND LieferantenNr = '70001'"), log)
        ' The expected 10 is the sourcing row's BestellMenge_default, not the shortfall 5 − 2 = 3.
        Assert.Equal(10.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsKennung = 15 AND ArtikelNr = 'B-1'")))
    End Sub

    <Fact>
    Public Sub WithSpecialCode1028ThePurchaseRequestsRunOnTheirOwn()
        TestProgram.Start(Main.FileType.epagesXML, New Profile With {.LexwareDatabase = "Best" & Guid.NewGuid.ToString("N"), .SpecialCode = "1028"})
        Dim page = MyProject.Forms.frmTransferImport
        ' The run waits for BestTimer, so its interval is shortened to 100 ms. The loop pumps
        ' messages with DoEvents so the timer can tick on this thread, and it gives up after 10
        ' seconds, leaving the assertion to report.
        page.BestTimer.Interval = 100
        Dim until = Now.AddSeconds(10)
        Do Until TestProgram.Log(page).Contains("Bestellautomatik :: Ende") OrElse Now > until
            Application.DoEvents()
        Loop
        Assert.Contains("Bestellautomatik :: Ende", TestProgram.Log(page))
    End Sub

    <Fact>
    Public Sub TheVoucherTableOfLfxmls001GivesTheOrderItsRepresentative()
        ' The table has one row: column 1 holds the voucher code that appears as the discount id
        ' in Strato, and column 2 holds a representative's name.
        Dim xlsx = TestProgram.NewFolder() & "/codes.xlsx"
        Using wb As New ClosedXML.Excel.XLWorkbook
            Dim ws = wb.AddWorksheet("Codes")
            ws.Cell(1, 1).Value = "GS-77"
            ws.Cell(1, 2).Value = "Meier"
            wb.SaveAs(xlsx)
        End Using
        ' The key is the same name that Import below gets as licName.
        rw.Save("LFXMLS001", xlsx)
        ' prepare runs after Start, so the FK_Vertreter row goes into the fresh company named by
        ' the new profile.
        Dim page = TestProgram.Import(Main.FileType.epagesXML, NewProfile(), "s.xml", Strato, 1, Sub() TestProgram.Insert("FK_Vertreter", "lID", 4, "szBezeichnung", "Meier"), "LFXMLS001")
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        ' GS-77 maps to Meier in the table, and Meier is lID 4, so the order should carry
        ' lVertreterID 4.
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE BestellNr = 'S-1' AND lVertreterID = 4"), log)
    End Sub

    ''' <summary>
    ''' A profile saved under a new name on the settings page, and then one loaded there, is the
    ''' profile the next start opens.
    ''' </summary>
    <Theory>
    <InlineData(CInt(Main.FileType.EDI))>
    <InlineData(CInt(Main.FileType.ebayCSV))>
    Public Sub TheProfileNewlySavedOrLoadedOnTheSettingsPageIsTheOneTheNextStartOpens(fileType As Integer)
        Dim neu = "neu" & Guid.NewGuid.ToString("N"), alt = "alt" & Guid.NewGuid.ToString("N")
        ' The global file is named by the file type's number. It is written by the program and
        ' deleted in Finally.
        Dim globalPath = Serializer.ProfilePath & "\" & fileType
        ' alt.xml is written first so that the load tab has a second profile to select.
        Serializer.SerializeProfile(New Profile With {.LexwareDatabase = alt}, IO.Path.Combine(Serializer.ProfilePath, alt & ".xml"), GetType(Profile))
        selectedProfilePath = Nothing
        ' Controls.Find searches the settings form recursively, and the first match is taken. An
        ' unknown name throws.
        Dim find = Function(name As String) Lictype.FormSettings.Controls.Find(name, True)(0)
        Try
            TestProgram.Start(fileType, New Profile With {.LexwareDatabase = neu}).EinstellungenToolStripMenuItem.PerformClick()
            ' The save-new dialog gets neu typed into its text box before OK.
            TestProgram.Answer(Sub() CType(find("btnSaveNew"), Button).PerformClick(), neu)
            ' With no profile given, Start sets a random company. An equal neu below therefore
            ' shows that the window loaded the saved profile itself.
            TestProgram.Start(fileType).EinstellungenToolStripMenuItem.PerformClick()
            Assert.Equal(neu, selectedProfile.LexwareDatabase)

            Dim laden = CType(find("btnLaden"), Button)
            ' The tab that holds btnLaden is selected before the list is filled and the button is
            ' clicked.
            CType(find("TabControl1"), TabControl).SelectedTab = laden.Parent
            CType(find("lstProfile"), ListBox).SelectedItem = alt : laden.Enabled = True ' as a click into the list does
            laden.PerformClick()
            TestProgram.Start(fileType)
            Assert.Equal(alt, selectedProfile.LexwareDatabase)
        Finally
            MyProject.Forms.frmMain.Close()
            ' File.Delete does not throw for a missing file, so cleanup also works when an
            ' assertion failed early.
            IO.File.Delete(IO.Path.Combine(Serializer.ProfilePath, neu & ".xml")) : IO.File.Delete(IO.Path.Combine(Serializer.ProfilePath, alt & ".xml")) : IO.File.Delete(globalPath)
            selectedProfilePath = Nothing
        End Try
    End Sub
End Class
