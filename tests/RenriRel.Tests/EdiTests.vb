Imports PdfSharp.Pdf.IO
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports RenriRel.My

Public Class EdiTests
    Const Own = "4000000000017", Buyer = "4000000000024", Invoicee = "4000000000031", Delivery = "4000000000048", Ean = "4012345678901"

    ''' <summary>
    ''' Starts the program for FileType EDI (by default with a profile whose parties' GLNs come from the
    ''' order's free field 6, special code 1006), writes customer K1, article A1 and document 1000 of the
    ''' kennung into the company and opens the export page with the settings it restores. The export
    ''' timer is on (as for unattended exports), so exporting all documents asks for no folder.
    ''' </summary>
    Private Function StartExport(folder As String, kennung As Integer, Optional glns As String = "B:" & Buyer & ";I:" & Invoicee & ";D:" & Delivery, Optional p As Profile = Nothing, Optional all As Boolean = True) As frmTransferEDIExport
        Dim settings = {"exall", CStr(all), "akennung", CStr(kennung - 1), "cmbExportartEDI", "0", "ExportOrderFolder", folder, "ExportOrderTimeStart", Today.ToString, "LSNrAus", "7", "EAN", "0", "glnL", "0", "chkeinEDIFile", "False", "chkGLNonly", "False"}
        For i = 0 To settings.Length - 1 Step 2
            rw.Save(settings(i), settings(i + 1), "")
        Next
        p = If(p, New Profile With {.SpecialCode = "1006", .GLNFirma = Own})
        p.LexwareDatabase = "Edi" & Guid.NewGuid.ToString("N") : p.TimerExportSek = 3600
        p.OrderExportmarkierungsfreifeldChk = True : p.OrderExportmarkierungsfreifeld = 5
        Dim window = TestProgram.Start(Main.FileType.EDI, p)
        TestProgram.Insert("FK_Kunde", "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH", "szUserdefined1", Invoicee)
        TestProgram.Insert("FK_Artikel", "ArtikelNr", "A1", "Bezeichnung", "Artikel eins", "szHauptbarcode", Ean, "SheetNr", 1)
        TestProgram.Insert("FK_Auftrag", "AuftragsKennung", kennung, "AuftragsNr", "1000", "SheetNr", 7, "VorgangNr", 7, "KundenNr", "K1", "BestellNr", "B-77", "Anschrift_Ort", "Ort",
               "Datum_erfassung", Now, "tsLieferTermin", Today.AddDays(3), "Summen_netto_haupt", 20, "Summen_ust_gesamt", 3.8, "Summen_gesamt", 23.8, "Konditionen_Ziel_Tage", 30, "szUserdefined6", glns)
        TestProgram.Insert("FK_AuftragPos", "AuftragsKennung", kennung, "AuftragsNr", "1000", "ArtikelNr", "A1", "Artikel_Bezeichnung", "Artikel eins", "Artikel_Menge", 2, "PosTyp", 0, "szPosNr", "1", "LNr", 1, "PosText", "",
               "dftArtikelpreisNetto", 10, "Summen_netto", 20, "Summen_netto_nach_Aufrab", 20, "Summen_ust_proz", 19, "Summen_rabatt", 0, "Summen_rabatt_proz", 0)
        TestProgram.Insert("FK_PosSum", "AuftragsKennung", kennung, "AuftragsNr", "1000", "UstSatz", 19, "Summe_netto", 20, "UstSumme", 3.8)
        window.ExportToolStripMenuItem.PerformClick()
        Return MyProject.Forms.frmTransferEDIExport
    End Function

    Private Function Log(page As frmTransferEDIExport) As String
        Return String.Concat(page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
    End Function

    ''' <summary>The segments of a written EDIFACT file; UNT must count the segments from UNH to UNT.</summary>
    Private Function Segments(file As String) As String()
        Dim s = IO.File.ReadAllText(file).Split("'"c)
        Dim unh = Array.FindIndex(s, Function(x) x.StartsWith("UNH+")), unt = Array.FindIndex(s, Function(x) x.StartsWith("UNT+"))
        Assert.StartsWith($"UNT+{unt - unh + 1}+", s(unt))
        Return s
    End Function

    <Theory>
    <InlineData(1, "AB-", "UNH+7+ORDRSP:D:96A:UN:EAN008", "BGM+231+7+9", "NAD+BY+" & Buyer & "::9")>
    <InlineData(2, "LS-", "UNH+7+DESADV:D:96A:UN:EAN008", "BGM+351+1000+9", "NAD+BY+" & Buyer & "::9")>
    <InlineData(3, "RG-", "UNH+7+INVOIC:D:96A:UN:EAN008", "BGM+380+1000+9", "NAD+IV+" & Invoicee & "::9")>
    Public Sub ExportButtonWritesTheDocumentAsEdifactAndMarksIt(kennung As Integer, prefix As String, unh As String, bgm As String, nad As String)
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, kennung)
        Try
            page.btnExport.PerformClick()

            Dim s = Segments(Path.Combine(folder, prefix & "1000.edi"))
            Assert.StartsWith("UNB+UNOC:3+" & Own & ":14+" & Invoicee & ":14+", s(1))
            Assert.Equal({unh, bgm}, {s(2), s(3)})
            Assert.Contains(nad, s)
            Assert.Contains(s, Function(x) x.StartsWith("NAD+SU+" & Own & "::9"))
            Assert.Contains("LIN+1++" & Ean & ":EN", s)
            Assert.StartsWith(prefix & Today.ToString("yyyy-MM-dd"), CStr(lc.GetValue("SELECT szUserdefined5 FROM FK_Auftrag")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>A country without ISO code is reported and left out: the party's address ends with its postcode.</summary>
    <Fact>
    Public Sub InvoiceeWithACountryWithoutIsoCodeEndsItsAddressWithThePostcode()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3)
        Try
            lc.ExecuteNonQuery("UPDATE FK_Kunde SET Anschrift_Zusatz = '" & Invoicee & "', Anschrift_Plz = '10115', Anschrift_Land = 'Atlantis'")
            page.btnExport.PerformClick()
            Dim s = Segments(Path.Combine(folder, "RG-1000.edi"))
            Assert.Contains(s, Function(x) x.StartsWith("NAD+IV+" & Invoicee) AndAlso x.EndsWith("++10115"))
            Assert.Contains("Atlantis", Log(page))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>An own GLN of twelve digits gives no UNB, so the credit note is not written at all.</summary>
    <Fact>
    Public Sub CreditNoteWithAnOwnGlnOfTwelveDigitsIsNotWritten()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 4, p:=New Profile With {.SpecialCode = "1006 1094", .GLNFirma = "400000000001"})
        Try
            page.btnExport.PerformClick()
            Assert.Contains("eigene GLN Nummer wurde nicht angegeben", Log(page))
            Assert.Empty(Directory.GetFiles(folder))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OrderResponseRefersToTheOrderLineAsOrderNumberColonLine()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 1)
        Try
            page.btnExport.PerformClick()
            Assert.Contains("RFF+ON:1000:1", Segments(Path.Combine(folder, "AB-1000.edi")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>All invoices in one file (special code 1055): one was exported before and is skipped; UNZ counts the one written.</summary>
    <Fact>
    Public Sub BatchInvoiceFileCountsInItsUnzOnlyTheInvoicesWritten()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3, p:=New Profile With {.SpecialCode = "1006,1055", .GLNFirma = Own})
        TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 3, "AuftragsNr", "1001", "SheetNr", 8, "KundenNr", "K1", "Anschrift_Ort", "Ort", "Datum_erfassung", Now, "tsLieferTermin", Today, "szUserdefined5", "RG-2020-01-01 ")
        TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 2, "AuftragsNr", "900", "SheetNr", 9, "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH", "Anschrift_Ort", "Ort")
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Verweis_weiter_aus_nr = 9 WHERE AuftragsNr = '1000'")
        Try
            page.chkeinEDIFile.Checked = True
            page.btnEDIAktualisieren.PerformClick()
            page.btnExport.PerformClick()
            Dim s = Segments(Directory.GetFiles(folder, "RG-_*.edi").Single)
            Assert.Equal(1, s.Count(Function(x) x.StartsWith("UNH+")))
            Assert.StartsWith("UNZ+1+", s(s.Length - 2))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>The company refuses every change of its documents: the complete batch file stays, and the log says why.</summary>
    <Fact>
    Public Sub BatchInvoiceFileStaysWhenItsInvoicesCannotBeMarked()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3, p:=New Profile With {.SpecialCode = "1006,1055", .GLNFirma = Own})
        TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 2, "AuftragsNr", "900", "SheetNr", 9, "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH", "Anschrift_Ort", "Ort")
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Verweis_weiter_aus_nr = 9 WHERE AuftragsNr = '1000'")
        lc.ExecuteNonQuery("CREATE TRIGGER gesperrt BEFORE UPDATE ON FK_Auftrag BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
        Try
            page.chkeinEDIFile.Checked = True
            page.btnEDIAktualisieren.PerformClick()
            page.btnExport.PerformClick()
            Assert.True(Log(page).Contains("konnten nicht alle markiert werden"), Log(page))
            Assert.Single(Directory.GetFiles(folder, "RG-_*.edi"))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    <Fact>
    Public Sub InvoiceWithoutTheInvoiceRecipientsGlnIsNotWrittenNorMarkedAndTheLogSaysWhy()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3, glns:="B:" & Buyer & ";D:" & Delivery)
        Try
            page.btnExport.PerformClick()

            Assert.Contains("Rechnungsempfänger GLN Nummer wurde nicht angegeben", Log(page))
            Assert.Contains("RG-1000.edi konnte aufgrund falscher Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", Log(page))
            Assert.Empty(Directory.GetFiles(folder))
            Assert.Equal("", lc.GetValue("SELECT szUserdefined5 FROM FK_Auftrag"))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The settings page loads a saved profile, takes the own GLN and the customer free field with the
    ''' invoice recipient's GLN, saves the profile, and the next export writes these GLNs.
    ''' </summary>
    <Fact>
    Public Sub ASettingMadeOnTheSettingsPageIsSavedAndIsWhatTheNextExportWrites()
        Dim folder = TestProgram.NewFolder(), name = "Edi" & Guid.NewGuid.ToString("N")
        Dim page = StartExport(folder, 3, p:=New Profile With {.GLNFirma = "4000000000099"})
        Serializer.SerializeProfile(selectedProfile, Serializer.ProfilePath & "\" & name & ".xml", GetType(Profile))
        Try
            MyProject.Forms.frmMain.EinstellungenToolStripMenuItem.PerformClick()
            Dim settings = MyProject.Forms.frmSettingsEDI
            settings.TabControl1.SelectedTab = settings.TabPage1
            settings.lstProfile.SelectedItem = name
            settings.btnLaden.PerformClick()
            Assert.EndsWith(name & ".xml", selectedProfilePath)
            settings.txtGLN.Text = Own
            settings.chkFreifeldGLNRG.Checked = True
            settings.cmbFreifeldGLNRG.SelectedIndex = 1
            settings.btnSave.PerformClick()
            MyProject.Forms.frmMain.ExportToolStripMenuItem.PerformClick()
            page.btnExport.PerformClick()

            Dim s = Segments(Path.Combine(folder, "RG-1000.edi"))
            Assert.StartsWith("UNB+UNOC:3+" & Own & ":14+" & Invoicee & ":14+", s(1))
            Assert.Contains("NAD+IV+" & Invoicee & "::9", s)
            Dim saved As Profile = Serializer.DeserializeProfile(selectedProfilePath, GetType(Profile))
            Assert.Equal({Own, "1"}, {saved.GLNFirma, CStr(saved.OrderClientIdIdx)})
        Finally
            MyProject.Forms.frmMain.Close()
            File.Delete(Serializer.ProfilePath & "\" & name & ".xml") : File.Delete(Serializer.ProfilePath & "\" & CInt(Main.FileType.EDI)) : selectedProfilePath = Nothing
        End Try
    End Sub

    ''' <summary>Confirms the save dialog as it opens, with the file name the page proposes.</summary>
    Private Function AcceptDialogs() As Timer
        Dim t As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                   f.AcceptButton?.PerformClick()
                               Next
                           End Sub
        Return t
    End Function

    <Fact>
    Public Sub CatalogueExportWritesTheArticlesAsPricat()
        Dim folder = TestProgram.NewFolder()
        rw.Save("ExportItemFolder", folder, "") : rw.Save("lfNrItemEx", "0", "") ' the first catalogue
        Dim page = StartExport(folder, 3)
        TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "MengeNr", 1, "PreisgrpNr", 1, "Vk_preis_eur", 12.5)
        Dim t = AcceptDialogs()
        Try
            page.cmbExportartEDI.SelectedIndex = 1
            page.txtEmpfängerGLN.Text = Buyer
            page.btnExport.PerformClick()
            Dim s = Segments(Path.Combine(folder, "Katalog_" & Today.ToString("yyyy-MM-dd") & ".edi"))
            Assert.Equal("UNH+1+PRICAT:D:01B:UN:EAN009", s(2))
            Assert.Contains("NAD+BY+" & Buyer & "::9", s)
            Assert.Contains("LIN+1++" & Ean & ":SRV:9", s)
            Assert.Contains("PRI+AAA:12.5:LIU:1:PCE", s)
        Finally
            t.Dispose()
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>On a company without documents "Export starten" is greyed, and choosing the catalogue enables it.</summary>
    <Fact>
    Public Sub ChoosingTheCatalogueEnablesExportOnACompanyWithoutDocuments()
        rw.Save("cmbExportartEDI", "0", "")
        TestProgram.Start(Main.FileType.EDI).ExportToolStripMenuItem.PerformClick()
        Dim page = MyProject.Forms.frmTransferEDIExport
        Try
            Assert.False(page.btnExport.Enabled)
            page.cmbExportartEDI.SelectedIndex = 1
            Assert.True(page.btnExport.Enabled)
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>The catalogue does not depend on documents: without any, "Export starten" stays enabled after its export.</summary>
    <Fact>
    Public Sub CatalogueExportStaysEnabledWithoutDocuments()
        Dim folder = TestProgram.NewFolder()
        rw.Save("ExportItemFolder", folder, "")
        Dim page = StartExport(folder, 3)
        lc.ExecuteNonQuery("DELETE FROM FK_Auftrag")
        TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "MengeNr", 1, "PreisgrpNr", 1, "Vk_preis_eur", 12.5)
        Dim t = AcceptDialogs()
        Try
            page.cmbExportartEDI.SelectedIndex = 1
            page.txtEmpfängerGLN.Text = Buyer
            page.btnExport.PerformClick()
            Assert.True(File.Exists(Path.Combine(folder, "Katalog_" & Today.ToString("yyyy-MM-dd") & ".edi")))
            Assert.True(page.btnExport.Enabled)
        Finally
            t.Dispose()
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A small FTP server on 127.0.0.1 for the commands the class FTP sends (USER, PASS, CWD, TYPE, PASV, STOR,
    ''' NOOP, QUIT); it takes the password "geheim", or any for user anonymous; CWD takes a local
    ''' absolute folder, STOR stores the file there (550 if the folder is missing).
    ''' </summary>
    Friend Shared Function StartFtpServer() As TcpListener
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim t As New Threading.Thread(
            Sub()
                Try
                    Do
                        Using c = server.AcceptTcpClient(), r As New StreamReader(c.GetStream), w As New StreamWriter(c.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                            Dim cwd = "/", user = "", data As TcpListener = Nothing
                            w.WriteLine("220 bereit")
                            Do
                                Dim line = r.ReadLine()
                                If line Is Nothing Then Exit Do
                                Dim arg = If(line.Contains(" "), line.Substring(line.IndexOf(" ") + 1), "")
                                Select Case line.Split(" "c)(0)
                                    Case "USER" : user = arg : w.WriteLine("331 Passwort")
                                    Case "PASS" : w.WriteLine(If(arg = "geheim" OrElse user = "anonymous", "230 angemeldet", "530 falsch"))
                                    Case "CWD" : cwd = arg : w.WriteLine(If(Directory.Exists(cwd), "250 ok", "550 fehlt"))
                                    Case "PASV"
                                        data = New TcpListener(IPAddress.Loopback, 0) : data.Start()
                                        Dim port = CType(data.LocalEndpoint, IPEndPoint).Port
                                        w.WriteLine($"227 Entering Passive Mode (127,0,0,1,{port \ 256},{port Mod 256})")
                                    Case "STOR"
                                        If Not Directory.Exists(cwd) Then w.WriteLine("550 fehlt") : Continue Do
                                        w.WriteLine("150 ok")
                                        Using d = data.AcceptTcpClient(), f = File.Create(Path.Combine(cwd, arg))
                                            d.GetStream.CopyTo(f)
                                        End Using
                                        data.Stop() : w.WriteLine("226 gespeichert")
                                    Case "QUIT" : w.WriteLine("221 tschüss") : Exit Do
                                    Case Else : w.WriteLine("200 ok")
                                End Select
                            Loop
                        End Using
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        t.Start()
        Return server
    End Function

    <Fact>
    Public Sub ExportOfOneDocumentIsUploadedToTheFtpFolderOfTheProfile()
        Dim remote = TestProgram.NewFolder()
        Directory.CreateDirectory(Path.Combine(remote, "rg"))
        Dim server = StartFtpServer()
        Dim p As New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .EDIINVOICEPath = "rg",
            .ExportpathExportmodul = $"ftp://renri:geheim@127.0.0.1:{CType(server.LocalEndpoint, IPEndPoint).Port}{remote}"}
        Dim page = StartExport(TestProgram.NewFolder(), 3, p:=p, all:=False)
        Try
            page.btnExport.PerformClick()
            Assert.Contains("BGM+380+1000+9", Segments(Path.Combine(remote, "rg", "RG-1000.edi")))
            Assert.Contains(Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RG-1000.edi", SearchOption.AllDirectories), Function(f) f.Contains("EDI_ftp"))
        Finally
            MyProject.Forms.frmMain.Close()
            server.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Clicks the page's "ftp" button as the user does: notes the address its box shows, types the
    ''' new address (if given) and confirms each dialog. Returns the address shown.
    ''' </summary>
    Private Function FtpButton(page As frmTransferEDIExport, Optional typed As String = Nothing) As String
        Dim shown As String = Nothing
        Using t As New Timer With {.Interval = 50, .Enabled = True}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
                                       Dim box = f.Controls.OfType(Of TextBox).FirstOrDefault()
                                       If box IsNot Nothing Then shown = box.Text : box.Text = If(typed, box.Text)
                                       If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() Else f.Close()
                                   Next
                               End Sub
            page.btnftp.PerformClick()
        End Using
        Return shown
    End Function

    ''' <summary>
    ''' The "ftp" button shows the stored address without its password (an address with an empty
    ''' password as it is), and confirming it unchanged keeps the password for the next upload.
    ''' </summary>
    <Theory>
    <InlineData("renri:geheim", "renri")>
    <InlineData("anonymous:", "anonymous")>
    Public Sub TheFtpButtonShowsTheAddressWithoutItsPasswordAndConfirmedUnchangedKeepsIt(login As String, shown As String)
        Dim remote = TestProgram.NewFolder(), server = StartFtpServer()
        Dim address = $"127.0.0.1:{CType(server.LocalEndpoint, IPEndPoint).Port}{remote}"
        Dim page = StartExport($"ftp://{login}@{address}", 3, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .ExportpathExportmodul = $"ftp://{login}@{address}"}, all:=False)
        Try
            Assert.Equal($"ftp://{shown}@{address}", FtpButton(page))
            page.btnExport.PerformClick()
            Assert.True(File.Exists(Path.Combine(remote, "RG-1000.edi")), Log(page))
        Finally
            MyProject.Forms.frmMain.Close()
            server.Stop()
        End Try
    End Sub

    ''' <summary>After an upload, the "ftp" button sets a new address, and the next upload goes there, also after the profile is loaded again from its file (as at the next start).</summary>
    <Fact>
    Public Sub AfterTheFtpButtonSetANewAddressTheNextUploadGoesThere()
        Dim remote = TestProgram.NewFolder(), other = TestProgram.NewFolder(), server = StartFtpServer()
        Dim address = Function(folder As String) $"ftp://renri:geheim@127.0.0.1:{CType(server.LocalEndpoint, IPEndPoint).Port}{folder}"
        Dim page = StartExport(address(remote), 3, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .ExportpathExportmodul = address(remote)}, all:=False)
        selectedProfilePath = Path.Combine(TestProgram.NewFolder(), "edi.xml")
        Serializer.SerializeProfile(selectedProfile, selectedProfilePath, GetType(Profile))
        Try
            page.btnExport.PerformClick()
            Assert.True(File.Exists(Path.Combine(remote, "RG-1000.edi")), Log(page))
            FtpButton(page, address(other))
            MyProject.Forms.frmMain.LoadProfile(selectedProfilePath)
            page.btnExport.PerformClick()
            Assert.True(File.Exists(Path.Combine(other, "RG-1000.edi")), Log(page))
        Finally
            MyProject.Forms.frmMain.Close()
            server.Stop() : selectedProfilePath = Nothing
        End Try
    End Sub

    ''' <summary>With the server down, neither an FTP nor an SFTP upload marks the document (SFTP shows its error in a message box).</summary>
    <Theory>
    <InlineData("ftp")>
    <InlineData("sftp")>
    Public Sub ADocumentWhoseUploadFailedIsNotMarkedExported(scheme As String)
        Dim port = TestProgram.FreePort()
        Dim page = StartExport(TestProgram.NewFolder(), 3, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .ExportpathExportmodul = $"{scheme}://renri:geheim@127.0.0.1:{port}/"})
        Try
            TestProgram.Answer(Sub() page.btnExport.PerformClick())
            Assert.Contains("konnte nicht auf den ftp geladen werden", Log(page))
            Assert.Equal("", lc.GetValue("SELECT szUserdefined5 FROM FK_Auftrag"))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    Private Sub Bash(command As String)
        Using p = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.UseShellExecute = False})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Starts Debian's sshd on 127.0.0.1 with a temporary host key and password login of a temporary
    ''' local user renrisftp (the test runs as root), who may write to remote; port is its port.
    ''' </summary>
    Private Function StartSshd(remote As String, ByRef port As Integer) As Process
        Dim dir = TestProgram.NewFolder()
        port = TestProgram.FreePort()
        Bash($"id renrisftp >/dev/null 2>&1 || useradd -M -s /usr/sbin/nologin renrisftp; echo renrisftp:geheim | chpasswd; mkdir -p /run/sshd; chmod 777 {remote}; ssh-keygen -q -t ed25519 -N '' -f {dir}/key")
        File.WriteAllText(dir & "/sshd_config", $"ListenAddress 127.0.0.1{vbLf}UsePAM no{vbLf}PasswordAuthentication yes{vbLf}AllowUsers renrisftp{vbLf}Subsystem sftp internal-sftp{vbLf}PidFile none{vbLf}")
        Dim sshd = Process.Start("/usr/sbin/sshd", $"-D -p {port} -f {dir}/sshd_config -h {dir}/key")
        For i = 1 To 50
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Return sshd
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        StopSshd(sshd)
        Throw New Xunit.Sdk.XunitException("sshd läuft nicht") ' else the program's SFTP login would show a message box
    End Function

    Private Sub StopSshd(sshd As Process)
        sshd.Kill() : sshd.WaitForExit()
        Bash("userdel renrisftp")
    End Sub

    ''' <summary>
    ''' Exports all documents to the SFTP server, then, after the partner fetched the file, the
    ''' document by itself again from the same local copy.
    ''' </summary>
    <Fact>
    Public Sub ExportUploadsAllDocumentsToTheSftpServerAndOneAgainAfterThePartnerFetchedIt()
        Dim remote = TestProgram.NewFolder(), port As Integer, page As frmTransferEDIExport = Nothing
        Dim sshd = StartSshd(remote, port)
        Try
            page = StartExport(TestProgram.NewFolder(), 2, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .ExportpathExportmodul = $"sftp://renrisftp:geheim@127.0.0.1:{port}{remote}"})
            page.btnExport.PerformClick()
            Assert.Contains("BGM+351+1000+9", Segments(Path.Combine(remote, "LS-1000.edi")))

            ' The partner has fetched the file; the document is sent again by itself.
            File.Delete(Path.Combine(remote, "LS-1000.edi"))
            page.chkEDIExportAll.Checked = False
            page.btnExport.PerformClick()
            Assert.True(File.Exists(Path.Combine(remote, "LS-1000.edi")), Log(page))
        Finally
            If page IsNot Nothing Then MyProject.Forms.frmMain.Close()
            StopSshd(sshd)
        End Try
    End Sub

    ''' <summary>An upload into a folder the server lacks fails and leaves the document unmarked; the local file is closed again, so the document can be written once more.</summary>
    <Theory>
    <InlineData("ftp://renri")>
    <InlineData("sftp://renrisftp")>
    Public Sub AfterAFailedUploadTheDocumentCanBeExportedAgain(login As String)
        Dim remote = TestProgram.NewFolder(), port As Integer, page As frmTransferEDIExport = Nothing, sshd As Process = Nothing, server As TcpListener = Nothing
        If login.StartsWith("sftp") Then sshd = StartSshd(remote, port) Else server = StartFtpServer() : port = CType(server.LocalEndpoint, IPEndPoint).Port
        Try
            page = StartExport(TestProgram.NewFolder(), 3, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .EDIINVOICEPath = "fehlt", .ExportpathExportmodul = $"{login}:geheim@127.0.0.1:{port}{remote}"}, all:=False)
            page.btnExport.PerformClick()
            page.btnExport.PerformClick()
            Assert.DoesNotContain("konnte nicht zum Scheiben geöffnet werden", Log(page))
            Assert.Equal("", lc.GetValue("SELECT szUserdefined5 FROM FK_Auftrag"))
        Finally
            If page IsNot Nothing Then MyProject.Forms.frmMain.Close()
            If sshd IsNot Nothing Then StopSshd(sshd) Else server.Stop()
        End Try
    End Sub

    ''' <summary>While the partner has not fetched the file yet, the SFTP server keeps it, and the page logs that.</summary>
    <Fact>
    Public Sub AnUploadTheSftpServerRefusesIsLogged()
        Dim remote = TestProgram.NewFolder(), port As Integer, page As frmTransferEDIExport = Nothing
        Dim sshd = StartSshd(remote, port)
        Try
            File.WriteAllText(Path.Combine(remote, "LS-1000.edi"), "")
            page = StartExport(TestProgram.NewFolder(), 2, p:=New Profile With {.SpecialCode = "1006", .GLNFirma = Own, .ExportpathExportmodul = $"sftp://renrisftp:geheim@127.0.0.1:{port}{remote}"})
            page.btnExport.PerformClick()
            Assert.Contains("LS-1000.edi existiert bereits auf dem Server und kann nicht überschrieben werden", Log(page))
        Finally
            If page IsNot Nothing Then MyProject.Forms.frmMain.Close()
            StopSshd(sshd)
        End Try
    End Sub

    ''' <summary>Without the profile's invoice-recipient setting, the field chosen on the export page decides.</summary>
    <Fact>
    Public Sub TheInvoiceRecipientFieldChosenOnTheExportPageIsWrittenWhenTheProfileSetsNone()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3, p:=New Profile With {.GLNFirma = Own})
        Try
            page.cmbFreifeldGLNRG.SelectedIndex = 1
            page.btnExport.PerformClick()
            Assert.Contains("NAD+IV+" & Invoicee & "::9", Segments(Path.Combine(folder, "RG-1000.edi")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With special code 1057 the catalogue is ottopartner XML: a Style per web article in a product
    ''' group, with its image, the texts of the groups below the top as selling points, and its SKU.
    ''' </summary>
    <Fact>
    Public Sub OttoCatalogueExportWritesTheArticleWithItsProductGroupAsXml()
        Dim folder = TestProgram.NewFolder()
        rw.Save("ExportItemFolder", folder, "") : rw.Save("ImagePath", folder, "") : rw.Save("cmbPrice", "0", "")
        File.WriteAllText(Path.Combine(folder, "A1.jpg"), "")
        Dim page = StartExport(folder, 3, p:=New Profile With {.SpecialCode = "1057", .GLNFirma = Own})
        lc.ExecuteNonQuery("UPDATE FK_Artikel SET WarengrpNr = 5, bStatus_WebShop = 1, szUserdefined3 = '30x20x10'")
        TestProgram.Insert("FK_Artikel_WEB", "ArtikelID", 1, "ArtikelNr", "A1")
        TestProgram.Insert("FK_Warengruppe", "WarengrpNr", 5, "Bezeichnung", "Taschen")
        TestProgram.Insert("FK_Artikel_Produktgruppe", "ArtikelID", 1, "`Produktgruppe-ID`", 7)
        TestProgram.Insert("FK_Produktgruppe", "ID", 4, "`Parent-ID`", 1, "NameDt", "Taschen", "DescriptDt", "oben")
        TestProgram.Insert("FK_Produktgruppe", "ID", 7, "`Parent-ID`", 4, "NameDt", "Leder", "DescriptDt", "Rindleder<BR>Handgenäht")
        TestProgram.Insert("FK_Preismatrix", "ArtikelNr", "A1", "MengeNr", 1, "PreisgrpNr", 1, "Vk_preis_eur", 12.5)
        Dim t = AcceptDialogs()
        Try
            page.cmbExportartEDI.SelectedIndex = 1
            page.btnExport.PerformClick()
            Dim x As New Xml.XmlDocument
            x.Load(Path.Combine(folder, "products_" & Today.ToString("yyyy-MM-dd") & ".xml"))
            Dim v = Function(xpath As String) String.Join("|", x.SelectNodes("/ottopartner/Styles/Style/" & xpath).Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
            Assert.Equal({"A1", "Taschen", "A1", "A1.jpg", "Rindleder|Handgenäht"}, {v("StyleNo"), v("ClassOfGoods"), v("Item/ItemNo"), v("Item/Images/MasterImage/FileName"), v("Item/EditorialAttributeValue/EditorialAttributeValue/Value")})
            Assert.Equal({Ean, "12.5", "30", "20", "10"}, {v("Item/SKU/EAN"), v("Item/SKU/SellingPrice"), v("Item/SKU/Depth"), v("Item/SKU/Height"), v("Item/SKU/Width")})
        Finally
            t.Dispose()
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With createPDF a DESADV (special code 1026) gets a package with its NVE: the position text gets the NVE
    ''' in place of its package marker "@1", and FOP prints the labels to Etiketten-1000.pdf.
    ''' </summary>
    <Fact>
    Public Sub DesadvWithPdfWritesTheNveIntoThePositionAndPrintsTheLabels()
        Dim folder = TestProgram.NewFolder(), cwd = Environment.CurrentDirectory
        Dim p As New Profile With {.SpecialCode = "1006,1026", .GLNFirma = Own, .createPDF = True, .FOPEtikettenVorlage = AfterImportTests.FopFolder(), .AuftragsExPDFDir = TestProgram.NewFolder()}
        Dim page = StartExport(folder, 2, p:=p)
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = '@1'") : lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Texte_Fusstext = 'Track-ID 12345'")
        Try
            page.btnExport.PerformClick()
            Dim nve = Text.RegularExpressions.Regex.Match(CStr(lc.GetValue("SELECT PosText FROM FK_AuftragPos")), "^NVE (34251139001000001\d)$").Groups(1).Value
            Assert.Contains("GIN+BJ+" & nve, Segments(Path.Combine(folder, "LS-1000.edi")))
            Using doc = PdfReader.Open(Path.Combine(p.AuftragsExPDFDir, "Etiketten-1000.pdf"), PdfDocumentOpenMode.Import)
                Assert.Equal(1, doc.PageCount)
            End Using
        Finally
            Environment.CurrentDirectory = cwd
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The messages of a written interchange, each from UNH to UNT; every UNT must count its message's
    ''' segments and repeat its UNH reference, and UNZ must count the messages.
    ''' </summary>
    Private Function Messages(file As String) As List(Of String())
        Dim s = IO.File.ReadAllText(file).Split("'"c), list As New List(Of String())
        For unh = 0 To s.Length - 1
            If Not s(unh).StartsWith("UNH+") Then Continue For
            Dim unt = Array.FindIndex(s, unh, Function(x) x.StartsWith("UNT+"))
            Assert.Equal($"UNT+{unt - unh + 1}+{s(unh).Split("+"c)(1)}", s(unt))
            list.Add(s.Skip(unh).Take(unt - unh + 1).ToArray)
        Next
        Assert.StartsWith($"UNZ+{list.Count}+", s.Single(Function(x) x.StartsWith("UNZ+")))
        Return list
    End Function

    ''' <summary>
    ''' An order response for CYNEVIA (special code 1026) whose positions carry the customer's order
    ''' numbers ("order:line") answers each order number in a message of its own, all lines of it there.
    ''' </summary>
    <Fact>
    Public Sub ResponseToPositionsOfTwoOrderNumbersWritesOneMessagePerOrderNumber()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 1, p:=New Profile With {.SpecialCode = "1006,1026", .GLNFirma = Own, .OrderAbsenderEDIChk = True, .OrderAbsenderEDIFF = 4, .OrderRFFAFFChk = True, .OrderRFFAFFFreifeld = 3})
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined4 = '" & Buyer & "'")
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET szPosNr = '4711:1'")
        For Each line In {"4712:1", "4712:2"}
            TestProgram.Insert("FK_AuftragPos", "AuftragsKennung", 1, "AuftragsNr", "1000", "ArtikelNr", "A1", "Artikel_Bezeichnung", "Artikel eins", "Artikel_Menge", 1, "PosTyp", 0, "szPosNr", line, "LNr", 2, "PosText", "")
        Next
        Try
            page.btnExport.PerformClick()
            Dim m = Messages(Path.Combine(folder, "AB-1000.edi"))
            Assert.Equal({1, 2}, m.Select(Function(x) x.Count(Function(y) y.StartsWith("LIN+"))))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>An order (special code 1050 answers with it) ends its message with a UNT that repeats the UNH reference.</summary>
    <Fact>
    Public Sub OrderMessageEndsWithTheReferenceItBeganWith()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 1, p:=New Profile With {.SpecialCode = "1006,1050", .GLNFirma = Own})
        Try
            page.btnExport.PerformClick()
            Assert.Equal("UNH+7+ORDERS:D:96A:UN:EAN008", Messages(Path.Combine(folder, "AB-1000.edi")).Single()(0))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>A line with 10 % discount on 2 × 10.00 declares 2.00 as its discount amount (DEUBAD and 4cats invoices).</summary>
    <Theory>
    <InlineData("1006,1026")>
    <InlineData("1006,1045")>
    Public Sub InvoiceLineDiscountDeclaresTheDiscountAmount(code As String)
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 3, p:=New Profile With {.SpecialCode = code, .GLNFirma = Own})
        TestProgram.Insert("FK_Auftrag", "AuftragsKennung", 2, "AuftragsNr", "900", "SheetNr", 9, "KundenNr", "K1", "Anschrift_Firma", "Muster GmbH", "Anschrift_Ort", "Ort", "Datum_erfassung", Now)
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Verweis_weiter_aus_nr = 9, Konditionen_Skonto_Text_Rechng = '30 Tage netto' WHERE AuftragsNr = '1000'")
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_preis = 10, Summen_rabatt_proz = 10, Summen_netto = 18, Summen_netto_nach_Aufrab = 18")
        Try
            page.cmbLSNrAus.SelectedIndex = 0
            page.btnExport.PerformClick()
            Assert.Contains("MOA+8:2", Segments(Path.Combine(folder, "RG-1000.edi")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>A CYNEVIA delivery note sends the tracking number found after "Track-ID" in the footer.</summary>
    <Fact>
    Public Sub DeliveryNoteSendsTheTrackingNumberOfItsFooter()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 2, p:=New Profile With {.SpecialCode = "1006,1026", .GLNFirma = Own})
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Texte_Fusstext = 'Track-ID 12345'")
        Try
            page.btnExport.PerformClick()
            Assert.Contains("TDT+13+12345+30", Segments(Path.Combine(folder, "LS-1000.edi")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>Adds to document 1000 of the kennung a position of article A1 with the given position number and text.</summary>
    Private Sub AddPosition(kennung As Integer, posNr As String, lnr As Integer, Optional posText As String = "")
        TestProgram.Insert("FK_AuftragPos", "AuftragsKennung", kennung, "AuftragsNr", "1000", "ArtikelNr", "A1", "Artikel_Bezeichnung", "Artikel eins", "Artikel_Menge", 2, "PosTyp", 0, "szPosNr", posNr, "LNr", lnr, "PosText", posText,
               "dftArtikelpreisNetto", 10, "Summen_netto", 20, "Summen_netto_nach_Aufrab", 20, "Summen_ust_proz", 19, "Summen_rabatt", 0, "Summen_rabatt_proz", 0)
    End Sub

    ''' <summary>
    ''' A 4cats order response (special code 1045) whose positions carry two order references
    ''' ("reference:line") writes one message per reference with all its lines, each UNT counting its
    ''' own message, and UNZ counts both messages.
    ''' </summary>
    <Fact>
    Public Sub OrderResponseWithPositionsOfTwoOrderReferencesWritesOneMessagePerReference()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 1, p:=New Profile With {.SpecialCode = "1006,1045", .GLNFirma = Own, .OrderRFFAFFChk = True})
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET szPosNr = '4711:1'")
        AddPosition(1, "4711:2", 2) : AddPosition(1, "4712:1", 3) : AddPosition(1, "4712:2", 4)
        Try
            page.btnExport.PerformClick()

            Dim lines = Messages(Path.Combine(folder, "AB-1000.edi")).Select(Function(m) String.Join("|", m.Where(Function(x) x.StartsWith("RFF+ON:") AndAlso x.Contains("?:"))))
            Assert.Equal({"RFF+ON:4711?:1|RFF+ON:4711?:2", "RFF+ON:4712?:1|RFF+ON:4712?:2"}, lines)
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A 4cats delivery note (special code 1045) takes the NVE that the position text holds after
    ''' "NVE:" and the tracking number that follows "Track-ID" on the same line of the footer.
    ''' </summary>
    <Fact>
    Public Sub DeliveryNoteFor4catsWritesTheNveOfThePositionAndTheTrackingNumberOfTheFooter()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 2, p:=New Profile With {.SpecialCode = "1006,1045", .GLNFirma = Own})
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = 'NVE: 340000000000000017'") : lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Texte_Fusstext = 'Track-ID 12345'")
        Try
            page.btnExport.PerformClick()

            Dim s = Segments(Path.Combine(folder, "LS-1000.edi"))
            Assert.Contains("TDT+13+12345+30", s)
            Assert.Contains("GIN+BJ+340000000000000017", s)
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A Globus delivery note (special code 1099) with NVEs gives each package ("&&" and its number in
    ''' the position text) its own CPS level and its own NVE, and stores that NVE in the position.
    ''' </summary>
    <Fact>
    Public Sub GlobusDeliveryNoteGivesEveryPackageItsOwnLevelAndNve()
        Dim folder = TestProgram.NewFolder()
        Dim page = StartExport(folder, 2, p:=New Profile With {.SpecialCode = "1006,1099", .GLNFirma = Own, .EDINVE = True})
        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = '&&1'")
        AddPosition(2, "2", 2, "&&2")
        Try
            page.btnExport.PerformClick()

            Dim s = Segments(Path.Combine(folder, "LS-1000.edi"))
            Assert.Equal({"CPS+1", "CPS+2+1", "CPS+3+1"}, s.Where(Function(x) x.StartsWith("CPS+")))
            Dim nve = s.Where(Function(x) x.StartsWith("GIN+BJ+")).Select(Function(x) x.Substring(7)).ToArray
            Assert.Equal(2, nve.Distinct.Count)
            Assert.Equal(nve.Select(Function(n) "NVE " & n), lc.GetTable("SELECT PosText FROM FK_AuftragPos ORDER BY LNr").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)).Split({vbCrLf}, StringSplitOptions.None).Last))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub
End Class
