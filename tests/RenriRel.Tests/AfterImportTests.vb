Imports System.IO
Imports RenriRel.My

Public Class AfterImportTests
    Const Order = "<?xml version=""1.0"" encoding=""UTF-8""?><ORDER><ORDER_HEADER><ORDER_INFO><ORDER_ID>B-1</ORDER_ID><ORDER_DATE>2026-12-01</ORDER_DATE><ORDER_PARTIES><INVOICE_PARTY><PARTY><PARTY_ID>K1</PARTY_ID><ADDRESS><NAME>Muster GmbH</NAME><NAME2>Muster</NAME2><STREET>Weg 1</STREET><ZIP>12345</ZIP><CITY>Ort</CITY><COUNTRY>DE</COUNTRY><EMAIL>kunde@example.test</EMAIL></ADDRESS></PARTY></INVOICE_PARTY></ORDER_PARTIES></ORDER_INFO></ORDER_HEADER><ORDER_ITEM_LIST><ORDER_ITEM><ARTICLE_ID><SUPPLIER_AID>A1</SUPPLIER_AID><DESCRIPTION_SHORT>Artikel</DESCRIPTION_SHORT></ARTICLE_ID><QUANTITY>2</QUANTITY><ARTICLE_PRICE><PRICE_AMOUNT>10</PRICE_AMOUNT><PRICE_LINE_AMOUNT>20</PRICE_LINE_AMOUNT><TAX>0.19</TAX></ARTICLE_PRICE></ORDER_ITEM></ORDER_ITEM_LIST><ORDER_SUMMARY><TOTAL_AMOUNT>23.8</TOTAL_AMOUNT></ORDER_SUMMARY></ORDER>"

    Private Function Log(page As frmTransferImport) As String
        Return String.Concat(page.lstLog.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
    End Function

    <Fact>
    Public Sub Probe()
        Dim p As New Profile With {.LexwareDatabase = "After" & Guid.NewGuid.ToString("N"), .Importpath = TestProgram.NewFolder(), .Exportpath = TestProgram.NewFolder(), .AuftragsExPDFDir = TestProgram.NewFolder(), .createPDFRG = True, .FOPRechnungVorlage = "", .CreateClient = True}
        rw.Save("Automatik", False, "")
        rw.Save("SelectedImportType", 3, "")
        File.WriteAllText(Path.Combine(p.Importpath, "b1.xml"), Order)
        Dim frm = TestProgram.Start(Main.FileType.OpentransXMLImport, p)
        Dim page = MyProject.Forms.frmTransferImport
        Try
            Dim t As New Timer With {.Interval = 500}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                       If f.Modal Then Console.WriteLine("DIALOG: " & CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f))) : f.Close()
                                   Next
                               End Sub
            t.Start()
            AddHandler AppDomain.CurrentDomain.FirstChanceException, Sub(o, e) If e.Exception.Message.Contains("DBNull") Then Console.WriteLine("FCE: " & e.Exception.Message & vbLf & New Diagnostics.StackTrace(True).ToString)
            Dim x As New XMLOpentrans : x.Open(Path.Combine(p.Importpath, "b1.xml"))
            Dim col = page.CheckOrder(x.ImportOrders())
            Dim lxf = GetType(frmTransferImport).GetField("lx", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Try
                Console.WriteLine("NR " & CType(lxf.GetValue(page), Lexware).CreateOrder(col(1), col(1).BillingAddress, col(1).ShippingAddress, Lexware.Type.RG, ""))
            Catch ex As Exception
                Console.WriteLine("EX " & ex.ToString)
            End Try
            Console.WriteLine(Log(page).Replace("  ", vbLf))
            Console.WriteLine(String.Join(",", Directory.GetFiles(p.AuftragsExPDFDir)))
        Finally
            frm.Close()
        End Try
    End Sub
End Class
