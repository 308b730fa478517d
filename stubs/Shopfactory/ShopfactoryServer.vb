' Stand-in for the order export of a Shopfactory shop (sale_manager_xml.cgi), which can't be had here.
' It answers RenriRel's XMLShopfactory.OpenURL on http://127.0.0.1:port/webshop/sale_manager_xml.cgi:
'   GET ?username=…&password=…&start_orderno=N -> <orders> with every order it holds whose number is
'       above N (an empty N counts as 0), in the layout XMLShopfactory reads (that of a Shopfactory file).
' A wrong user name or password answers 401, a start_orderno that is not a number 400. The program's
' setting ShopfactoryURL (.config) names this address; a test starts the server on its port and adds
' the shop's orders with AddOrder.
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class ShopfactoryServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Private ReadOnly username, password As String
    ''' <summary>order number -> its order element</summary>
    Private ReadOnly orders As New SortedDictionary(Of Integer, XElement)

    Public Sub New(port As Integer, username As String, password As String)
        Me.username = username
        Me.password = password
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>A new order of a customer in Germany: one article at a net price plus 19 % tax, sent by post, paid in advance.</summary>
    Public Sub AddOrder(orderNo As Integer, lastName As String, email As String, city As String, itemNo As String, quantity As Integer, price As Decimal)
        Dim total = quantity * price
        Dim tax = Math.Round(total * 0.19D, 2)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        SyncLock orders
            orders(orderNo) =
                <order order_id=<%= orderNo %>>
                    <customer>
                        <address type="billing"><last_name><%= lastName %></last_name><locality><%= city %></locality><countrycode>DE</countrycode><email><%= email %></email></address>
                    </customer>
                    <details><order_date><%= Date.Today.ToString("yyyy-MM-dd") %></order_date><subtotals><%= total.ToString(inv) %></subtotals><total_price_inc_tax><%= (total + tax).ToString(inv) %></total_price_inc_tax></details>
                    <product><name><%= itemNo %></name><catelog_num><%= itemNo %></catelog_num><quantity><%= quantity %></quantity><price><%= price.ToString(inv) %></price><subtotal><%= total.ToString(inv) %></subtotal><taxes><rate>19</rate><value><%= tax.ToString(inv) %></value></taxes></product>
                    <shipping><method>Post</method><total_costs>0</total_costs></shipping>
                    <payment><payment_method>Vorkasse</payment_method><payment_data><surcharge>0</surcharge></payment_data></payment>
                </order>
        End SyncLock
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch
                Return
            End Try
            Dim code As Integer = 200
            Dim answer As String
            SyncLock orders
                answer = Answer4(ctx.Request, code)
            End SyncLock
            Dim b() As Byte = New UTF8Encoding(False).GetBytes(answer)
            ctx.Response.StatusCode = code
            ctx.Response.ContentType = If(code = 200, "text/xml; charset=utf-8", "text/plain; charset=utf-8")
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer4(request As HttpListenerRequest, ByRef code As Integer) As String
        If request.Url.AbsolutePath <> "/webshop/sale_manager_xml.cgi" Then code = 404 : Return "unbekannte Anfrage " & request.Url.AbsolutePath
        Dim q = request.QueryString
        If q("username") <> username OrElse q("password") <> password Then code = 401 : Return "Benutzername oder Passwort falsch"
        Dim start As Integer = 0
        If Not String.IsNullOrEmpty(q("start_orderno")) AndAlso Not Integer.TryParse(q("start_orderno"), start) Then code = 400 : Return "start_orderno ist keine Zahl"
        Dim doc = <?xml version="1.0" encoding="utf-8"?><orders><%= From o In orders Where o.Key > start Select o.Value %></orders>
        Return doc.Declaration.ToString() & vbLf & doc.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
