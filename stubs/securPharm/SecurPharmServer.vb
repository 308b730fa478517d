' Stand-in for the securPharm server, which can't be had here. It answers the requests of
' RenriRel's securpharm class on http://127.0.0.1:port/ and keeps the packs in memory:
'   POST /auth        -> {"access_token":"…"}
'   POST /api/verify  {"product","batch","expiry","serial"} -> {"state":"ACTIVE"|status}
'   POST /api/status  {…pack…,"status","reftx"} -> {"state":…,"stx":"…"}; UNDO_X needs state X and
'                     the stx of that change as reftx, and makes the pack ACTIVE again.
' Errors answer 401/404/409 with {"error":"…"}. A test sets the profile's securPharmauthServer and
' securPharmAPIServer to AuthServer and APIServer and adds its packs with AddPack.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class SecurPharmServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    ''' <summary>product|serial -> {batch, expiry, state, stx of the last change}</summary>
    Private ReadOnly packs As New Dictionary(Of String, String())
    Private ReadOnly tokens As New List(Of String)

    Public ReadOnly Property AuthServer As String
    Public ReadOnly Property APIServer As String

    Public Sub New(port As Integer)
        AuthServer = "http://127.0.0.1:" & port & "/auth"
        APIServer = "http://127.0.0.1:" & port & "/api"
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub AddPack(product As String, batch As String, expiry As String, serial As String)
        SyncLock packs
            packs(product & "|" & serial) = {batch, expiry, "ACTIVE", ""}
        End SyncLock
    End Sub

    ''' <summary>The pack's state, Nothing for an unknown pack.</summary>
    Public Function State(product As String, serial As String) As String
        SyncLock packs
            Return If(packs.ContainsKey(product & "|" & serial), packs(product & "|" & serial)(2), Nothing)
        End SyncLock
    End Function

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch
                Return
            End Try
            Dim body As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim code As Integer = 200
            Dim answer As String
            SyncLock packs
                answer = Answer4(ctx.Request.Url.AbsolutePath, ctx.Request.Headers("Authorization"), body, code)
            End SyncLock
            Dim b() As Byte = Encoding.UTF8.GetBytes(answer)
            ctx.Response.StatusCode = code
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = b.Length
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer4(path As String, auth As String, body As String, ByRef code As Integer) As String
        If path = "/auth" Then
            tokens.Add(Guid.NewGuid().ToString("N"))
            Return "{""access_token"":""" & tokens(tokens.Count - 1) & """}"
        End If
        If auth Is Nothing OrElse Not tokens.Contains(auth.Replace("Bearer ", "")) Then Return Fail(code, 401, "nicht angemeldet")
        Dim key As String = Value(body, "product") & "|" & Value(body, "serial")
        If Not packs.ContainsKey(key) Then Return Fail(code, 404, "Packung " & key & " unbekannt")
        Dim p() As String = packs(key)
        If p(0) <> Value(body, "batch") OrElse p(1) <> Value(body, "expiry") Then Return Fail(code, 409, "Charge oder Verfalldatum passen nicht zur Packung " & key)
        Select Case path
            Case "/api/verify"
                Return "{""state"":""" & p(2) & """}"
            Case "/api/status"
                Dim status As String = Value(body, "status")
                If status.StartsWith("UNDO_") Then
                    If p(2) <> status.Substring(5) OrElse p(3) <> Value(body, "reftx") Then Return Fail(code, 409, "Packung " & key & " hat den Status " & p(2) & ", Referenz passt nicht")
                    p(2) = "ACTIVE"
                Else
                    If p(2) <> "ACTIVE" Then Return Fail(code, 409, "Packung " & key & " hat den Status " & p(2))
                    p(2) = status
                End If
                p(3) = Guid.NewGuid().ToString("N")
                Return "{""state"":""" & p(2) & """,""stx"":""" & p(3) & """}"
        End Select
        Return Fail(code, 404, "unbekannte Anfrage " & path)
    End Function

    Private Shared Function Fail(ByRef code As Integer, status As Integer, text As String) As String
        code = status
        Return "{""error"":""" & text.Replace("""", "'") & """}"
    End Function

    ''' <summary>The text value of "key":"…" in the client's flat JSON (its \ escapes undone).</summary>
    Private Shared Function Value(json As String, key As String) As String
        Dim i As Integer = json.IndexOf("""" & key & """:""")
        If i < 0 Then Return ""
        i += key.Length + 4
        Dim sb As New StringBuilder
        Do While i < json.Length AndAlso json(i) <> """"c
            If json(i) = "\"c Then i += 1
            sb.Append(json(i))
            i += 1
        Loop
        Return sb.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
