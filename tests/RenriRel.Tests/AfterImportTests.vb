Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports PdfSharp.Pdf.IO
Imports RenriRel.My

''' <summary>
''' What an import does after the rows are written: the document's PDF (PDFsharp, Apache FOP), the
''' mail with it, and the runs that start by themselves from a watched folder or an FTP server.
''' </summary>
Public Class AfterImportTests
    ''' <summary>An openTRANS order of customer K1, whose address has a mail address.</summary>
    Const Xml = "<ORDER><ORDER_HEADER><ORDER_INFO><ORDER_ID>B-1</ORDER_ID><ORDER_DATE>2026-12-01</ORDER_DATE><ORDER_PARTIES><INVOICE_PARTY><PARTY><PARTY_ID>K1</PARTY_ID><ADDRESS>" &
        "<NAME>Muster GmbH</NAME><NAME2>Muster</NAME2><STREET>Weg 1</STREET><ZIP>12345</ZIP><CITY>Ort</CITY><COUNTRY>DE</COUNTRY><EMAIL>kunde@example.test</EMAIL></ADDRESS></PARTY></INVOICE_PARTY></ORDER_PARTIES></ORDER_INFO></ORDER_HEADER>" &
        "<ORDER_ITEM_LIST><ORDER_ITEM><ARTICLE_ID><SUPPLIER_AID>A1</SUPPLIER_AID><DESCRIPTION_SHORT>Artikel</DESCRIPTION_SHORT></ARTICLE_ID><QUANTITY>2</QUANTITY>" &
        "<ARTICLE_PRICE><PRICE_AMOUNT>10</PRICE_AMOUNT><PRICE_LINE_AMOUNT>20</PRICE_LINE_AMOUNT><TAX>0.19</TAX></ARTICLE_PRICE></ORDER_ITEM></ORDER_ITEM_LIST><ORDER_SUMMARY><TOTAL_AMOUNT>23.8</TOTAL_AMOUNT></ORDER_SUMMARY></ORDER>"

    Private Shared Function NewProfile() As Profile
        Dim p = TestProgram.ImportProfile()
        p.CreateClient = True
        p.ItemSteuerChk = True
        p.AuftragsExPDFDir = TestProgram.NewFolder()
        Return p
    End Function

    ''' <summary>
    ''' PrintWithFOP runs "java -jar fop.jar -c fop.xconf" in the working directory: the test makes
    ''' one whose fop.jar starts Debian's FOP (package fop) with its libraries, and a delivery note
    ''' template. Returns the template.
    ''' </summary>
    Friend Shared Function FopFolder() As String
        Dim dir = TestProgram.NewFolder()
        ' A jar is a zip file. ZipArchive is reached late-bound: the test project has no reference
        ' to System.IO.Compression.
        Dim zipType = Type.GetType("System.IO.Compression.ZipArchive, System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
        Dim create = [Enum].ToObject(zipType.Assembly.GetType("System.IO.Compression.ZipArchiveMode"), 1)
        Using zip As IDisposable = Activator.CreateInstance(zipType, File.Create(Path.Combine(dir, "fop.jar")), create),
              w As New StreamWriter(CType(CObj(zip).CreateEntry("META-INF/MANIFEST.MF").Open(), Stream))
            w.Write("Manifest-Version: 1.0" & vbCrLf & "Main-Class: org.apache.fop.cli.Main" & vbCrLf & "Class-Path:" &
                    String.Concat("fop commons-io serializer xalan2 xml-apis batik-all commons-logging xercesImpl xmlgraphics-commons xml-apis-ext fontbox2".Split(" "c).Select(Function(j) " /usr/share/java/" & j & ".jar")) & vbCrLf)
        End Using
        File.WriteAllText(Path.Combine(dir, "fop.xconf"), "<fop version=""1.0""/>")
        File.WriteAllText(Path.Combine(dir, "lieferschein.xsl"), "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" xmlns:fo=""http://www.w3.org/1999/XSL/Format""><xsl:template match=""/"">" &
            "<fo:root><fo:layout-master-set><fo:simple-page-master master-name=""A4"" page-width=""210mm"" page-height=""297mm""><fo:region-body margin=""20mm""/></fo:simple-page-master></fo:layout-master-set>" &
            "<fo:page-sequence master-reference=""A4""><fo:flow flow-name=""xsl-region-body""><fo:block><xsl:value-of select=""//Betreff_NR""/></fo:block></fo:flow></fo:page-sequence></fo:root></xsl:template></xsl:stylesheet>")
        Environment.CurrentDirectory = dir
        Return Path.Combine(dir, "lieferschein.xsl")
    End Function

    ''' <summary>A profile whose delivery notes FOP renders and Sendmail mails through the sink.</summary>
    Private Shared Function MailProfile(smtp As SmtpSink, mailfrom As String) As Profile
        Dim p = NewProfile()
        p.createPDF = True
        p.FOPLieferscheinVorlage = FopFolder()
        p.chkSendPDFMail = True
        p.smtpserver = "127.0.0.1"
        p.smtpport = CStr(smtp.Port)
        p.Mailfrom = mailfrom
        p.MailBetreff = "Ihr Lieferschein"
        Return p
    End Function

    ''' <summary>
    ''' Starts the program on an openTRANS licence. The company gets the goods group of manual
    ''' positions at once, since creating it shows a message box (Lexware.CreateClassOfGoods) that stops a test.
    ''' </summary>
    Private Shared Function Start(p As Profile) As frmTransferImport
        TestProgram.Start(Main.FileType.OpentransXMLImport, p)
        GoodsGroup()
        Return MyProject.Forms.frmTransferImport
    End Function

    Private Shared Sub GoodsGroup()
        lc.ExecuteNonQuery("INSERT INTO FK_Warengruppe (WarengrpNr, Bezeichnung) VALUES (2, 'RenriRel 19%')")
    End Sub

    ''' <summary>Imports the order as that document type with the import page's button.</summary>
    Private Shared Function Import(p As Profile, importType As Integer) As frmTransferImport
        Return TestProgram.Import(Main.FileType.OpentransXMLImport, p, "b.xml", Xml, importType, AddressOf GoodsGroup)
    End Function

    Private Shared Function Nr(kennung As Integer) As String
        Return CStr(lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = " & kennung))
    End Function

    ''' <summary>A document row's null flag becomes False before printing, as its other nulls become 0 or "".</summary>
    <Fact>
    Public Sub ANullFlagOfADocumentRowBecomesFalse()
        Dim t As New DataTable
        t.Columns.Add("bStatus_gedruckt", GetType(Boolean))
        t.Columns.Add("Anschrift_Name", GetType(String))
        Dim row = frmTransferImport.FixRow(t.Rows.Add(DBNull.Value, DBNull.Value))
        Assert.False(CBool(row(0)))
        Assert.Equal("", row(1))
    End Sub

    <Fact>
    Public Sub AnImportedInvoiceWithoutFopTemplateIsDrawnByPdfSharpAndMarkedPrinted()
        Dim p = NewProfile()
        p.createPDFRG = True
        p.FOPRechnungVorlage = ""
        Dim page = Import(p, 3)
        Try
            Dim pdf = Path.Combine(p.AuftragsExPDFDir, "RG" & Nr(3) & ".pdf")
            Assert.True(File.Exists(pdf), TestProgram.Log(page))
            Using doc = PdfReader.Open(pdf, PdfDocumentOpenMode.Import)
                Assert.Equal(1, doc.PageCount)
                Assert.Equal("Rechnung RG" & Nr(3), doc.Info.Title)
            End Using
            Assert.Equal(1, CInt(lc.GetValue("SELECT bStatus_gedruckt FROM FK_Auftrag WHERE AuftragsKennung = 3")))
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnImportedDeliveryNoteIsRenderedByFopAndMailedToTheCustomer()
        Dim cwd = Environment.CurrentDirectory
        Using smtp As New SmtpSink
            Dim p = MailProfile(smtp, "renrirel@example.test")
            Dim page = Import(p, 2)
            Try
                Dim pdf = Path.Combine(p.AuftragsExPDFDir, Nr(2) & ".pdf")
                Assert.True(File.Exists(pdf), TestProgram.Log(page))
                Using doc = PdfReader.Open(pdf, PdfDocumentOpenMode.Import)
                    Assert.Equal(1, doc.PageCount)
                End Using
                Dim mail = Assert.Single(smtp.Mails)
                Assert.Contains("To: kunde@example.test", mail)
                Assert.Contains("Subject: Ihr Lieferschein", mail)
                Assert.Contains("name=" & Nr(2) & ".pdf", mail)
                Assert.Equal(1, CInt(lc.GetValue("SELECT bStatus_gemailt FROM FK_Auftrag WHERE AuftragsKennung = 2")))
                Assert.NotEmpty(Directory.GetFiles(Path.Combine(p.Exportpath, "xml4pdf"), "*.xml"))
            Finally
                Environment.CurrentDirectory = cwd
                MyProject.Forms.frmMain.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithTheSenderLeftEmptyTheMailFailureIsLoggedAndTheDocumentNotMarkedMailed()
        Dim cwd = Environment.CurrentDirectory
        Using smtp As New SmtpSink
            Dim p = MailProfile(smtp, "")
            Dim page = Import(p, 2)
            Try
                Dim log = TestProgram.Log(page)
                Assert.True(File.Exists(Path.Combine(p.AuftragsExPDFDir, Nr(2) & ".pdf")), log)
                Assert.Contains("Sendmail ", log)
                Assert.Contains(Nr(2) & ", Mailversand fehlgeschlagen", log)
                Assert.Empty(smtp.Mails)
                Assert.Equal(0, CInt(lc.GetValue("SELECT bStatus_gemailt FROM FK_Auftrag WHERE AuftragsKennung = 2")))
            Finally
                Environment.CurrentDirectory = cwd
                MyProject.Forms.frmMain.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnderChkMailAFileWithReadErrorsIsMailedNotWrittenAndTheNextFileIsImported()
        Using smtp As New SmtpSink
            Dim p = NewProfile()
            p.chkMail = True : p.smtpserver = "127.0.0.1" : p.smtpport = CStr(smtp.Port) : p.Mailfrom = "renrirel@example.test" : p.Mailto = "admin@example.test"
            ' a.xml, listed before b.xml, has an order date the reader refuses.
            Dim page = TestProgram.Import(Main.FileType.OpentransXMLImport, p, "b.xml", Xml, 2,
                Sub()
                    GoodsGroup()
                    File.WriteAllText(Path.Combine(p.Importpath, "a.xml"), Xml.Replace("K1", "K0").Replace("2026-12-01", "1980-12-01"))
                End Sub)
            Try
                Dim log = TestProgram.Log(page)
                Assert.False(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE KundenNr = 'K0'"), log)
                Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE KundenNr = 'K1'"), log)
                Assert.Contains("name=a.xml", Assert.Single(smtp.Mails))
                Assert.Empty(Directory.GetFiles(p.Importpath))
            Finally
                MyProject.Forms.frmMain.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AFileDroppedIntoTheWatchedFolderIsImportedWithoutAClick()
        Dim p = NewProfile()
        rw.Save("Automatik", False, "")
        Dim page = Start(p)
        Try
            page.chkImportautomatik.Checked = True
            Dim file = Path.Combine(p.Importpath, "b.xml")
            IO.File.WriteAllText(file, Xml)
            Dim until = Now.AddSeconds(40)
            Do While IO.File.Exists(file) AndAlso Now < until
                Application.DoEvents()
                Thread.Sleep(50)
            Loop
            Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE KundenNr = 'K1'"), TestProgram.Log(page))
            Assert.NotEmpty(Directory.GetFiles(p.Exportpath, "b.xml", SearchOption.AllDirectories))
        Finally
            page.chkImportautomatik.Checked = False
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnOrderOnTheFtpImportPathIsFetchedImportedAndDeletedOnTheServer()
        Using ftp As New FtpServer
            IO.File.WriteAllText(Path.Combine(ftp.Folder, "b.xml"), Xml)
            Dim p = NewProfile()
            p.Importpath = "ftp://renri:geheim@127.0.0.1:" & ftp.Port & "/"
            Dim page = Start(p)
            Try
                Assert.Equal("b.xml", page.lstFiles.CheckedItems(0))
                page.btnImport.PerformClick()
                Assert.True(lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE KundenNr = 'K1'"), TestProgram.Log(page))
                Assert.NotEmpty(Directory.GetFiles(p.Exportpath, "b.xml", SearchOption.AllDirectories))
                Assert.Empty(Directory.GetFiles(ftp.Folder))
            Finally
                MyProject.Forms.frmMain.Close()
            End Try
        End Using
    End Sub

    ''' <summary>A server on 127.0.0.1 (free port) that talks line by line with each client.</summary>
    Private MustInherit Class LocalServer
        Implements IDisposable
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property
        Public Sub New()
            listener.Start()
            Dim accept As New Thread(Sub()
                                         Try
                                             Do
                                                 Dim c = listener.AcceptTcpClient()
                                                 Dim t As New Thread(Sub()
                                                                         Try
                                                                             Using r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                                                 Serve(r, w)
                                                                             End Using
                                                                         Catch
                                                                         End Try
                                                                     End Sub) With {.IsBackground = True}
                                                 t.Start()
                                             Loop
                                         Catch
                                         End Try
                                     End Sub) With {.IsBackground = True}
            accept.Start()
        End Sub
        Protected MustOverride Sub Serve(r As StreamReader, w As StreamWriter)
        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class

    ''' <summary>Keeps every mail it receives.</summary>
    Private Class SmtpSink
        Inherits LocalServer
        Public ReadOnly Mails As New Concurrent.ConcurrentQueue(Of String)
        Protected Overrides Sub Serve(r As StreamReader, w As StreamWriter)
            w.WriteLine("220 bereit")
            Dim mail As New StringBuilder, inData = False
            Do
                Dim line = r.ReadLine()
                If line Is Nothing Then Exit Do
                If inData AndAlso line = "." Then
                    inData = False
                    Mails.Enqueue(mail.ToString)
                    w.WriteLine("250 angenommen")
                ElseIf inData Then
                    mail.AppendLine(line)
                ElseIf line.StartsWith("QUIT") Then
                    w.WriteLine("221 tschuess")
                    Exit Do
                Else
                    inData = line.StartsWith("DATA")
                    w.WriteLine(If(inData, "354 weiter", "250 ok"))
                End If
            Loop
        End Sub
    End Class

    ''' <summary>Serves one folder with the commands the class FTP sends, in passive mode.</summary>
    Private Class FtpServer
        Inherits LocalServer
        Public ReadOnly Folder As String = TestProgram.NewFolder()
        Protected Overrides Sub Serve(r As StreamReader, w As StreamWriter)
            Dim data As TcpListener = Nothing
            w.WriteLine("220 bereit")
            Do
                Dim line = r.ReadLine()
                If line Is Nothing Then Exit Do
                Dim cmd = line.Split(" "c)(0), arg = line.Substring(cmd.Length).Trim
                Select Case cmd
                    Case "USER" : w.WriteLine("331 Passwort")
                    Case "PASS" : w.WriteLine("230 angemeldet")
                    Case "CWD", "DELE"
                        If cmd = "DELE" Then File.Delete(Path.Combine(Folder, arg))
                        w.WriteLine("250 ok")
                    Case "PASV"
                        data = New TcpListener(IPAddress.Loopback, 0)
                        data.Start()
                        Dim p = CType(data.LocalEndpoint, IPEndPoint).Port
                        w.WriteLine("227 Entering Passive Mode (127,0,0,1," & p \ 256 & "," & p Mod 256 & ")")
                    Case "NLST", "RETR"
                        w.WriteLine("150 Daten")
                        Using d = data.AcceptTcpClient()
                            Dim bytes = If(cmd = "NLST", Encoding.ASCII.GetBytes(String.Concat(Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f) & vbCrLf))), File.ReadAllBytes(Path.Combine(Folder, arg)))
                            d.GetStream().Write(bytes, 0, bytes.Length)
                        End Using
                        data.Stop()
                        Thread.Sleep(300)
                        w.WriteLine("226 fertig")
                    Case "QUIT" : w.WriteLine("221 tschuess") : Exit Do
                    Case Else : w.WriteLine("200 ok")
                End Select
            Loop
        End Sub
    End Class

    ''' <summary>With receipt and A4 invoice both on, each is saved under its own prefix.</summary>
    <Fact>
    Public Sub AnInvoiceWithReceiptAndA4InvoiceOnSavesBothUnderTheirOwnNames()
        Dim p = NewProfile()
        p.createPDFRG = True
        p.createPDFRGBon = True
        p.FOPRechnungVorlage = ""
        Dim page = Import(p, 3)
        Try
            Assert.True(File.Exists(Path.Combine(p.AuftragsExPDFDir, "Bon" & Nr(3) & ".pdf")), TestProgram.Log(page))
            Using doc = PdfReader.Open(Path.Combine(p.AuftragsExPDFDir, "RG" & Nr(3) & ".pdf"), PdfDocumentOpenMode.Import)
                Assert.Equal("Rechnung RG" & Nr(3), doc.Info.Title)
            End Using
        Finally
            MyProject.Forms.frmMain.Close()
        End Try
    End Sub
End Class
