Imports System.IO
Imports RenriRel.My

Public Class EbaySettingsTests
    Const Header = "Bestellnr;KdNr;Name;Straße;PLZ;Ort;Datum;ArtikelNr;Bezeichnung;Menge;Preis" & vbCrLf

    ''' <summary>
    ''' Opens the eBay settings page in frmMain on a new profile (eBay defaults, to be saved as name.xml;
    ''' 1026 keeps printing off, 1058 the "schon importiert" prompt) and sets the mapping of Header on it.
    ''' </summary>
    Private Function StartWithMapping(name As String) As frmSettingsEbay
        Dim p As New Profile With {.LexwareDatabase = "Ebay" & Guid.NewGuid.ToString("N"), .Importpath = TestProgram.NewFolder(), .Exportpath = TestProgram.NewFolder(), .SpecialCode = "1026,1058"}
        selectedProfilePath = Nothing
        rw.Save("Automatik", False, "")
        TestProgram.Start(Main.FileType.ebayCSV, p).EinstellungenToolStripMenuItem.PerformClick()
        selectedProfilePath = Path.Combine(Serializer.ProfilePath, name & ".xml") ' as btnSaveNew's name dialog would
        Dim page = MyProject.Forms.frmSettingsEbay
        With page
            .cmbImportAbZeile.SelectedIndex = 1 : .chkOrderID.Checked = True : .cmbOrderID.SelectedIndex = 0 : .chkClientNo.Checked = True : .cmbClientNo.SelectedIndex = 1
            .chkName.Checked = True : .cmbName.SelectedIndex = 2 : .chkStrasse.Checked = True : .cmbStrasse.SelectedIndex = 3
            .chkPLZ.Checked = True : .cmbPLZ.SelectedIndex = 4 : .chkOrt.Checked = True : .cmbOrt.SelectedIndex = 5 : .chkOrderDate.Checked = True : .cmbOrderDate.SelectedIndex = 6
            .chkItemNo.Checked = True : .cmbItemNo.SelectedIndex = 7 : .cmbItemBezeichnung.SelectedIndex = 8 : .cmbItemBeschreibung.SelectedIndex = 8
            .chkQty.Checked = True : .cmbQty.SelectedIndex = 9 : .chkItemEinzelpreis.Checked = True : .cmbItemEinzelpreis.SelectedIndex = 10 : .cmb_brutto_netto.SelectedIndex = Profile.preise.netto : .cmb_Standardsteueer.SelectedIndex = 0
            .chkOrdersZusammenfassen.Checked = True : .cmbZusammenfassen.SelectedIndex = Profile.ZusammenfassenAuftraege.Bestellnummer : .rbnCheckAddManuellePos.Checked = True
        End With
        Return page
    End Function

    Private Function Import(csv As String) As frmTransferImport
        File.WriteAllText(Path.Combine(selectedProfile.Importpath, "orders.csv"), Header & csv)
        MyProject.Forms.frmMain.ImportToolStripMenuItem.PerformClick()
        Dim imp = MyProject.Forms.frmTransferImport
        imp.UpdateFileList()
        imp.btnImport.PerformClick()
        Return imp
    End Function

    <Fact>
    Public Sub AMappingSetOnThePageSavedAndLoadedAgainIsWhatTheImportOfAnEbayOrderListUses()
        Dim name = "ebay" & Guid.NewGuid.ToString("N")
        Dim page = StartWithMapping(name)
        Try
            Assert.True(page.Visible)
            Assert.Equal(Profile.tblFormat.AuftragProExcelZeile, selectedProfile.TableFormat)
            page.btnSave.PerformClick()
            Assert.True(File.Exists(selectedProfilePath))
            For i = 1 To 30 ' the profile folder's watcher fills lstProfile through the form
                Threading.Thread.Sleep(100) : Application.DoEvents()
                If page.lstProfile.Items.Contains(name) Then Exit For
            Next
            page.cmbItemNo.SelectedIndex = 8
            page.TabControl1.SelectedTab = page.TabPage1 : page.lstProfile.SelectedItem = name : page.btnLaden.Enabled = True
            page.btnLaden.PerformClick()
            Assert.Equal({7, 7}, {selectedProfile.OrderItemNoIdx, page.cmbItemNo.SelectedIndex})
            Assert.Equal(selectedProfile.LexwareDatabase, lc.Company)

            ' An existing customer with a delivery address (Lexware.CreateOrder fails on one without), and the
            ' goods group of the standard tax, whose creation asks to check its accounts (Lexware.CreateClassOfGoods).
            lc.ExecuteNonQuery("INSERT INTO FK_Kunde (KundenNr, Anschrift_Name, Liefer_Ort, bKontierung_Umsaetze_Steuerbar) VALUES ('K900', 'Mustermann', 'Ort', 1)")
            lc.ExecuteNonQuery("INSERT INTO FK_Warengruppe (WarengrpNr, Bezeichnung) VALUES (1, 'RenriRel 19%')")
            Dim imp = Import("E-100;K900;Erika Mustermann;Weg 1;12345;Ort;01.12.2026;A1;Tasse;2;4,50" & vbCrLf & "E-100;K900;Erika Mustermann;Weg 1;12345;Ort;01.12.2026;B2;Teller;1;3,00" & vbCrLf)
            Dim log = String.Concat(imp.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
            Assert.Contains("Auftrag zusammengefasst, Bestellnummer: E-100", log)
            Dim auftrag = lc.GetTable("SELECT * FROM FK_Auftrag").Rows
            Assert.Equal(1, auftrag.Count)
            Assert.Equal({"K900", "E-100"}, {auftrag(0)("KundenNr"), auftrag(0)("BestellNr")})
            Dim pos = lc.GetTable("SELECT ArtikelNr, Artikel_Menge, Summen_preis FROM FK_AuftragPos ORDER BY ArtikelNr").Rows
            Assert.Equal({"A1", "2", "4.5", "B2", "1", "3"}, pos.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))).ToArray)
            Assert.Empty(Directory.GetFiles(selectedProfile.Importpath))
        Finally
            MyProject.Forms.frmMain.Close()
            File.Delete(Path.Combine(Serializer.ProfilePath, name & ".xml")) : File.Delete(Serializer.ProfilePath & "\" & CInt(Main.FileType.ebayCSV))
        End Try
    End Sub

    <Fact>
    Public Sub AnEmptyShippingLineNameIsRefilledAndABadOrderDateIsLoggedAndKeepsTheFileOutOfTheCompany()
        Dim page = StartWithMapping("ebay" & Guid.NewGuid.ToString("N"))
        Try
            page.txtNLBezeichnung.Text = ""
            Assert.Equal({"Versand & Verpackung", "Versand & Verpackung"}, {page.txtNLBezeichnung.Text, selectedProfile.OrderNLBezeichnung})

            Dim imp = Import("E-100;K900;Erika Mustermann;Weg 1;12345;Ort;gestern;A1;Tasse;2;4,50" & vbCrLf)
            Dim log = String.Concat(imp.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
            Assert.Contains("Auftragsdatum hat ein falsches Format", log)
            Assert.Contains("Es wurden Fehler beim Einlesen der Datei orders.csv festgestellt, Datei kann nicht importiert werden", log)
            Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag"))
            Assert.True(File.Exists(Path.Combine(selectedProfile.Importpath, "orders.csv")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loading the per-row profile "shop" after the per-file profile "alt" shows it and keeps it as it
    ''' was saved: per row, addresses to import. Renamed there, it stays the active profile and the one the
    ''' next start opens, also from a plain Standardprofildatei as the README writes it.
    ''' </summary>
    <Fact>
    Public Sub AProfileLoadedOnThePageIsShownAndKeptAsSaved()
        Dim company = "Ebay" & Guid.NewGuid.ToString("N"), alt = "alt" & Guid.NewGuid.ToString("N"), shop = "shop" & Guid.NewGuid.ToString("N")
        Serializer.SerializeProfile(New Profile With {.LexwareDatabase = company, .TableFormat = Profile.tblFormat.AuftragProExcelDatei, .ImportOrders = True}, Path.Combine(Serializer.ProfilePath, alt & ".xml"), GetType(Profile))
        Serializer.SerializeProfile(New Profile With {.LexwareDatabase = company, .TableFormat = Profile.tblFormat.AuftragProExcelZeile, .ImportOrders = False, .ImportAdress = True}, Path.Combine(Serializer.ProfilePath, shop & ".xml"), GetType(Profile))
        selectedProfilePath = Nothing
        TestProgram.Start(Main.FileType.ebayCSV, New Profile With {.LexwareDatabase = company}).EinstellungenToolStripMenuItem.PerformClick()
        Dim page = MyProject.Forms.frmSettingsEbay
        Try
            page.TabControl1.SelectedTab = page.TabPage1
            For Each name In {alt, shop}
                page.lstProfile.SelectedItem = name : page.btnLaden.Enabled = True
                page.btnLaden.PerformClick()
            Next
            Assert.Equal({Profile.tblFormat.AuftragProExcelZeile.ToString, "False", "True"}, {selectedProfile.TableFormat.ToString, CStr(selectedProfile.ImportOrders), CStr(selectedProfile.ImportAdress)})
            Assert.Equal({True, True}, {page.rdOrderExRow.Checked, page.rbnImportAdress.Checked})
            globalProfile.Standardprofildatei = shop & ".xml" : MyProject.Forms.frmMain.LoadProfile(globalProfile.Standardprofildatei) ' as a start from the README's global profile leaves it
            page.btnRename.Enabled = True
            TestProgram.Answer(Sub() page.btnRename.PerformClick(), shop & "neu")
            Dim aktiv = selectedProfilePath : selectedProfilePath = Nothing
            MyProject.Forms.frmMain.LoadProfile(Serializer.DeserializeProfile(Serializer.ProfilePath & "\" & CInt(Main.FileType.ebayCSV), GetType(ProfileGlobal)).Standardprofildatei) ' as the next start does
            Assert.Equal({Path.Combine(Serializer.ProfilePath, shop & "neu.xml"), Path.Combine(Serializer.ProfilePath, shop & "neu.xml")}, {aktiv, selectedProfilePath})
        Finally
            MyProject.Forms.frmMain.Close()
            For Each name In {alt, shop, shop & "neu"}
                File.Delete(Path.Combine(Serializer.ProfilePath, name & ".xml"))
            Next
            File.Delete(Serializer.ProfilePath & "\" & CInt(Main.FileType.ebayCSV)) : selectedProfilePath = Nothing
        End Try
    End Sub

    ''' <summary>The company chosen on the page is the one the program works in from then on.</summary>
    <Fact>
    Public Sub ACompanyChosenOnThePageIsConnected()
        Dim other = "Ebay" & Guid.NewGuid.ToString("N")
        lc.Company = other : lc.ConnectToCompany()
        selectedProfilePath = Nothing
        TestProgram.Start(Main.FileType.ebayCSV).EinstellungenToolStripMenuItem.PerformClick()
        Try
            TestProgram.Insert("FK_Kunde", "KundenNr", "K1")
            MyProject.Forms.frmSettingsEbay.cmbLexwareDatabase.SelectedItem = other
            Assert.Equal({other, other}, {selectedProfile.LexwareDatabase, lc.Company})
            Assert.False(lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = 'K1'"))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub
End Class
