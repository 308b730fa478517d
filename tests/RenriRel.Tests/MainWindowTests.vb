Imports LexLicUpd
Imports RenriRel.My

''' <summary>The main window's own jobs: the log filter, the purchase requests and the voucher table of two licences.</summary>
Public Class MainWindowTests
    Const Strato = "<Orders><Order><OrderNumber>S-1</OrderNumber><CreationDate>2026-12-01</CreationDate>" &
                   "<Addresses><BillingAddress><Company>Stern GmbH</Company><LastName>Stern</LastName><Street>Weg 2</Street><Zipcode>10115</Zipcode><City>Berlin</City><Country>DE</Country></BillingAddress></Addresses>" &
                   "<LineItems><LineItem><Id>ST-1</Id><Name>Tasse</Name><Quantity>2</Quantity><UnitPrice>5.00</UnitPrice><TotalPrice>10.00</TotalPrice><TaxRate>19</TaxRate></LineItem>" &
                   "<LineItemSalesDiscount><Id>GS-77</Id><TotalPrice>-1.00</TotalPrice></LineItemSalesDiscount></LineItems></Order></Orders>"

    ''' <summary>
    ''' Starts the program as TestProgram.Start does, but with a licence of the given name, runs the
    ''' setup on the open window, writes the files (name, content, …) and presses btnImport.
    ''' </summary>
    Private Function Import(licName As String, setup As Action, ParamArray files() As String) As frmTransferImport
        Dim profile = TestProgram.ImportProfile()
        profile.CreateClient = True
        profile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position
        profile.Standardsteuer = 19
        MyProject.Forms.frmMain = Nothing
        lic.License = New License With {.Name = licName, .Code = StrDup(23, "A"c), .LicenseType = Main.FileType.epagesXML, .UseCounter = 1000, .GUID = "test"}
        selectedProfile = profile
        MyProject.Forms.frmMain.Show()
        Application.DoEvents()
        setup()
        For i = 0 To files.Length - 1 Step 2
            IO.File.WriteAllText(profile.Importpath & files(i), files(i + 1))
        Next
        Dim page = MyProject.Forms.frmTransferImport
        page.cmbImportType.SelectedIndex = 1
        page.UpdateFileList()
        TestProgram.Dialogs = TestProgram.Answer(Sub() page.btnImport.PerformClick())
        Return page
    End Function

    <Fact>
    Public Sub SwitchingOffErfolgeAnzeigenHidesOnlyTheSuccessRows()
        Dim page = Import("Test", Sub() MyProject.Forms.frmMain.ErfolgeAnzeigenToolStripMenuItem.PerformClick(), "a.xml", Strato, "b.xml", "<Orders><Order>")
        Dim icons = page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageIndex).ToList
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        Assert.False(MyProject.Forms.frmMain.ErfolgeAnzeigenToolStripMenuItem.Checked)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE BestellNr = 'S-1'"), log)
        Assert.DoesNotContain(frmTransferImport.LogIcons.Success, icons)
        Assert.Contains(frmTransferImport.LogIcons.Error, icons)
        Assert.Contains(frmTransferImport.LogIcons.Info, icons)
    End Sub

    <Fact>
    Public Sub BestellanfragenGenerierenAsksTheSupplierForAnArticleBelowItsMinimum()
        Dim window = TestProgram.Start(Main.FileType.epagesXML, New Profile With {.LexwareDatabase = "Best" & Guid.NewGuid.ToString("N"), .SpecialCode = "1028", .OrderItemNoChk = True, .CreateOrderPosAs = Profile.OrderPosFormat.nur_Stammartikel})
        TestProgram.Insert("FK_Lieferant", "LieferantenNr", "70001", "Anschrift_Firma", "Holz AG")
        TestProgram.Insert("FK_Artikel", "ArtikelNr", "B-1", "Bezeichnung", "Brett", "bStatus_lager", 1, "SheetNr", 7)
        TestProgram.Insert("FK_ArtikelBezugsQ", "ArtikelNr", "B-1", "LieferantenNr", "70001", "LieferPrio", 1, "Ek_preis_eur", 12.5, "dftEk_Preisfaktor", 1, "BestellMenge_default", 10)
        TestProgram.Insert("FK_LagerBestand", "lArtikelId", 7, "lLagerId", 1, "Bestand", 2)
        TestProgram.Insert("FK_ArtikelBestandOptionen", "lArtikelId", 7, "lLagerId", 1, "Mindestbestand", 5)
        Assert.True(window.BestellanfragenGenerierenToolStripMenuItem.Available)
        Dim dialogs = TestProgram.Answer(Sub() window.BestellanfragenGenerierenToolStripMenuItem.PerformClick())
        Dim log = TestProgram.Log(MyProject.Forms.frmTransferImport) & vbLf & String.Join(vbLf, dialogs)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 15 AND LieferantenNr = '70001'"), log)
        Assert.Equal(10.0, CDbl(lc.GetValue("SELECT Artikel_Menge FROM FK_AuftragPos WHERE AuftragsKennung = 15 AND ArtikelNr = 'B-1'")))
    End Sub

    <Fact>
    Public Sub TheVoucherTableOfLfxmls001GivesTheOrderItsRepresentative()
        Dim xlsx = TestProgram.NewFolder() & "/codes.xlsx"
        Using wb As New ClosedXML.Excel.XLWorkbook
            Dim ws = wb.AddWorksheet("Codes")
            ws.Cell(1, 1).Value = "GS-77"
            ws.Cell(1, 2).Value = "Meier"
            wb.SaveAs(xlsx)
        End Using
        rw.Save("LFXMLS001", xlsx)
        Dim page = Import("LFXMLS001", Sub() TestProgram.Insert("FK_Vertreter", "lID", 4, "szBezeichnung", "Meier"), "s.xml", Strato)
        Dim log = TestProgram.Log(page) & vbLf & String.Join(vbLf, TestProgram.Dialogs)
        Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE BestellNr = 'S-1' AND lVertreterID = 4"), log)
    End Sub
End Class
