Imports System.IO
Imports RenriRel.My

''' <summary>The EDI settings page (FileType EDI, menu Einstellungen): its general settings and its profile list.</summary>
Public Class EdiSettingsTests

    ''' <summary>
    ''' The page shows the profile's company, folders, charset, import data, order positions, fixed
    ''' debtor account, default customer and the article checks as saved, when it opens and when the
    ''' profile is loaded again after changes, and writes what the user chooses there into the profile;
    ''' a chosen company is connected at once and its lists are shown; the order-position buttons decide
    ''' whether imported EDI lines become master-article positions.
    ''' </summary>
    <Fact>
    Public Sub TheGeneralSettingsShowTheProfileAsSavedAndTakeWhatTheUserChooses()
        Dim other = "EdiB" & Guid.NewGuid.ToString("N"), name = "Edi" & Guid.NewGuid.ToString("N")
        lc.Company = other : lc.ConnectToCompany()
        Dim p As New Profile With {.LexwareDatabase = "EdiA" & Guid.NewGuid.ToString("N"), .Importpath = TestProgram.NewFolder(), .Exportpath = TestProgram.NewFolder(), .Dateicodierung = 1,
            .ImportOrders = False, .ImportAdress = True, .CreateOrderPosAs = Profile.OrderPosFormat.nur_manuelle_Positionen,
            .DebitorenkontoFestChk = True, .DebitorenkontoFest = "10001", .OrderClientIdDefaultChk = True, .OrderClientIdDefault = "K1"}
        Serializer.SerializeProfile(p, Serializer.ProfilePath & "\" & name & ".xml", GetType(Profile))
        Dim window = TestProgram.Start(Main.FileType.EDI, p)
        Try
            TestProgram.Insert("BH_Kontenplan", "lNr", 10001, "ulKategorie", 128, "szBezeichnung", "Standard-Debitorenkonto")
            TestProgram.Insert("FK_Kunde", "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH")
            window.EinstellungenToolStripMenuItem.PerformClick()
            Dim page = MyProject.Forms.frmSettingsEDI
            ' What the page shows, and the profile's values behind the radio buttons.
            Dim shown = Function() {page.cmbLexwareDatabase.Text, page.txtInput.Text, page.txtOutput.Text, page.cmbEDIDaticodierung.Text, page.cmbDebit.Text, page.cmbClientNoDefault.Text,
                                     CStr(page.rbnImportAdress.Checked), CStr(page.rbnManuelPosOnly.Checked), CStr(page.chkDebit.Checked), CStr(page.chkClientNoDefault.Checked),
                                     CStr(page.chkArtikelnummer.Checked), CStr(page.chkLagerbuchung.Checked),
                                     CStr(selectedProfile.ImportOrders), CStr(selectedProfile.ImportAdress), selectedProfile.CreateOrderPosAs.ToString}
            Dim saved = {p.LexwareDatabase, p.Importpath, p.Exportpath, "ISO-8859-1", "10001", "K1", "True", "True", "True", "True", "False", "True", "False", "True", "nur_manuelle_Positionen"}
            Assert.Equal(saved, shown())

            Dim folder = TestProgram.NewFolder()
            page.fbdFolder.SelectedPath = folder
            TestProgram.Answer(Sub() page.cmdBrowseOutput.PerformClick())
            page.cmbEDIDaticodierung.SelectedIndex = 0 : page.rbnImportOrders.Checked = True : page.rbnCheckAddManuellePos.Checked = True : page.chkDebit.Checked = False
            page.chkArtikelnummer.Checked = True : page.chkLagerbuchung.Checked = False
            page.cmbLexwareDatabase.SelectedItem = other
            Assert.Equal({folder, "0", "True", "False", "unbekannte_als_manuelle_Position", "False", "True", "False", other}, {selectedProfile.Exportpath, CStr(selectedProfile.Dateicodierung), CStr(selectedProfile.ImportOrders), CStr(selectedProfile.ImportAdress), selectedProfile.CreateOrderPosAs.ToString, CStr(selectedProfile.DebitorenkontoFestChk), CStr(selectedProfile.CheckArtikelnummer), CStr(selectedProfile.OrderLagerbuchung), selectedProfile.LexwareDatabase})
            Assert.Equal(other, lc.Company)
            Assert.Equal({0, 0}, {page.cmbDebit.Items.Count, page.cmbClientNoDefault.Items.Count})
            Assert.False(lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = 'K1'"))

            page.TabControl1.SelectedTab = page.TabPage1
            page.lstProfile.SelectedItem = name
            page.btnLaden.PerformClick()
            Assert.Equal(saved, shown())

            ' EDI order lines under the position buttons: manual ones stay manual; master articles found by
            ' EAN are written with Lexware's id, text and price; the article check refuses an unknown EAN.
            TestProgram.Insert("FK_Artikel", "ArtikelNr", "A1", "Bezeichnung", "Artikel eins", "szHauptbarcode", "4012345678901", "SheetNr", 11)
            TestProgram.Insert("FK_Artikel", "ArtikelNr", "A2", "Bezeichnung", "Artikel zwei", "szHauptbarcode", "4012345678902", "SheetNr", 12)
            TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "MengeNr", 1, "PreisgrpNr", 1, "Vk_preis_eur", 12.5)
            Dim import = Sub(orders As String()) ' BestellNr, LIN and QTY segments, …
                             For i = 0 To orders.Length - 1 Step 2
                                 File.WriteAllText(Path.Combine(p.Importpath, orders(i) & ".edi"), "UNB+UNOC:3+4000000000024:14+4000000000017:14+261201:1200+1'UNH+1+ORDERS:D:96A:UN:EAN008'BGM+220+" & orders(i) &
                                                   "+9'DTM+137:20261201:102'NAD+BY+4000000000024::9++Muster GmbH+Weg 1+Berlin++12345+DE'" & orders(i + 1) & "UNS+S'UNT+8+1'UNZ+1+1'")
                             Next
                             window.ImportToolStripMenuItem.PerformClick()
                             MyProject.Forms.frmTransferImport.UpdateFileList()
                             TestProgram.Answer(Sub() MyProject.Forms.frmTransferImport.btnImport.PerformClick())
                         End Sub
            Dim positions = Function() String.Join(";", lc.GetTable("SELECT PosTyp, ArtikelNr, lArtikelID, Artikel_Bezeichnung, Artikel_Menge, dftArtikelpreisNetto FROM FK_AuftragPos ORDER BY PosTyp, ArtikelNr").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
            page.rbnImportOrders.Checked = True
            import({"PO-0", "LIN+1++4012345678901:EN'QTY+21:1'"})
            Assert.Equal("1 A1 0  1 0", positions())
            window.EinstellungenToolStripMenuItem.PerformClick()
            page.rbnStammArtikelOnly.Checked = True : page.chkPreiseausLexware.Checked = True
            import({"PO-1", "LIN+1++4012345678901:EN'QTY+21:3'", "PO-2", "LIN+1++4012345678902:EN'QTY+21:2'"})
            Dim written = "0 A1 11 Artikel eins 3 12,5;0 A2 12 Artikel zwei 2 0;1 A1 0  1 0"
            Assert.Equal(written, positions())
            import({"PO-3", "LIN+1++4099999999999:EN'QTY+21:1'"})
            Assert.Equal(written, positions())
            Assert.Contains("Lexware: Artikel mit Artikelkennung  nicht vorhanden", TestProgram.Log(MyProject.Forms.frmTransferImport))
            ' A profile whose file lacks the key (written by hand) takes it from the button shown, when loaded.
            Serializer.SerializeProfile(New Profile With {.LexwareDatabase = p.LexwareDatabase}, Serializer.ProfilePath & "\" & name & ".xml", GetType(Profile))
            window.EinstellungenToolStripMenuItem.PerformClick() : page.TabControl1.SelectedTab = page.TabPage1
            page.lstProfile.SelectedItem = name
            page.btnLaden.PerformClick()
            Assert.Equal({"nur_Stammartikel", "True"}, {selectedProfile.CreateOrderPosAs.ToString, CStr(selectedProfile.OrderItemNoChk)})
        Finally
            window.Close()
            File.Delete(Serializer.ProfilePath & "\" & name & ".xml") : File.Delete(Serializer.ProfilePath & "\" & CInt(Main.FileType.EDI)) : selectedProfilePath = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A profile selected in the list is renamed ("umbenennen", the active profile's file and the one
    ''' the next start opens follow, also from a plain Standardprofildatei as the README writes it) and
    ''' deleted ("löschen") through the list's buttons.
    ''' </summary>
    <Fact>
    Public Sub AProfileIsRenamedAndDeletedThroughTheButtonsOfTheProfileList()
        Dim name = "Edi" & Guid.NewGuid.ToString("N"), renamed = name & "neu"
        selectedProfilePath = Serializer.ProfilePath & "\" & name & ".xml"
        Dim window = TestProgram.Start(Main.FileType.EDI)
        Serializer.SerializeProfile(selectedProfile, selectedProfilePath, GetType(Profile))
        Try
            window.EinstellungenToolStripMenuItem.PerformClick()
            Dim page = MyProject.Forms.frmSettingsEDI
            page.TabControl1.SelectedTab = page.TabPage1
            page.lstProfile.SelectedItem = name
            page.btnLaden.PerformClick() : page.lstProfile.SelectedItem = name
            globalProfile.Standardprofildatei = name & ".xml" : window.LoadProfile(globalProfile.Standardprofildatei) ' as a start from the README's global profile leaves it
            Assert.True(page.btnRename.Enabled And page.btnDelete.Enabled)
            TestProgram.Answer(Sub() page.btnRename.PerformClick(), renamed)
            Assert.Equal({False, True}, {File.Exists(Serializer.ProfilePath & "\" & name & ".xml"), File.Exists(Serializer.ProfilePath & "\" & renamed & ".xml")})
            Dim aktiv = selectedProfilePath : selectedProfilePath = Nothing
            window.LoadProfile(Serializer.DeserializeProfile(Serializer.ProfilePath & "\" & CInt(Main.FileType.EDI), GetType(ProfileGlobal)).Standardprofildatei) ' as the next start does
            Assert.Equal({Serializer.ProfilePath & "\" & renamed & ".xml", Serializer.ProfilePath & "\" & renamed & ".xml"}, {aktiv, selectedProfilePath})

            For i = 1 To 30 ' the profile folder's watcher fills lstProfile through the form
                Threading.Thread.Sleep(100) : Application.DoEvents()
                If page.lstProfile.Items.Contains(renamed) Then Exit For
            Next
            page.lstProfile.SelectedItem = renamed
            TestProgram.Answer(Sub() page.btnDelete.PerformClick())
            Assert.False(File.Exists(Serializer.ProfilePath & "\" & renamed & ".xml"))
        Finally
            window.Close()
            File.Delete(Serializer.ProfilePath & "\" & renamed & ".xml") : File.Delete(Serializer.ProfilePath & "\" & CInt(Main.FileType.EDI)) : selectedProfilePath = Nothing
        End Try
    End Sub
End Class
