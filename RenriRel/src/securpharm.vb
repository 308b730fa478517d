Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' securPharm pack check (LicenseType 22). A pack is its article, batch, expiry (YYMMDD) and serial
''' number; the import carries the last three as the charge "MHD|Lot|SN", the same form as
''' FK_SerienNr.szSerienNr. Requests are JSON posts to selectedProfile.securPharmAPIServer
''' (/verify, /status) with a token from securPharmauthServer; securPharmcertfile/pass, when set,
''' is the client certificate.
''' </summary>
Public Class securpharm

    Public Event Message(ByVal text As String, ByVal zeile As String, ByVal icon As frmTransferImport.LogIcons)

    ''' <summary>
    ''' The gallatec combos list these names and pass the index as the status, so the order is
    ''' fixed. Index 8 and above undo an earlier change and need its reference (reftx).
    ''' </summary>
    Public Enum Packagestatus
        DISPENSE
        DESTROY
        EXPORT
        SAMPLE
        FREE_SAMPLE
        LOCK
        STOLEN
        CHECK_OUT
        UNDO_DISPENSE
    End Enum

    ''' <summary>
    ''' The charge column holds the scanned DataMatrix of a pack. Its GTIN (01) or national number
    ''' (710-714, e.g. the PZN) becomes the EAN, the expiry (17) the MHD, and expiry, batch (10) and
    ''' serial (21) become the charge "MHD|Lot|SN", e.g. "251231|L1|S2". A charge that is no
    ''' complete DataMatrix is left as it is.
    ''' </summary>
    Public Shared Function ExtractDMC(item As IPlugin.Item) As IPlugin.Item
        Dim ai = ParseDMC(item.Charge)
        If Not (ai.ContainsKey("17") AndAlso ai.ContainsKey("10") AndAlso ai.ContainsKey("21")) Then Return item
        item = SetDMCFields(item, ai)
        item.Charge = ai("17") & "|" & ai("10") & "|" & ai("21")
        Return item
    End Function

    ''' <summary>
    ''' Special code 1087: as ExtractDMC, but the charge becomes the batch (10) alone, and is empty
    ''' when the charge column holds no batch; the caller then reads another column.
    ''' </summary>
    Public Shared Function ExtractDMC1087(item As IPlugin.Item) As IPlugin.Item
        Dim ai = ParseDMC(item.Charge)
        item = SetDMCFields(item, ai)
        item.Charge = If(ai.ContainsKey("10"), ai("10"), String.Empty)
        Return item
    End Function

    ''' <summary>
    ''' True when the server knows the pack of item (ItemNo and charge "MHD|Lot|SN") and it is
    ''' still active; otherwise msgerror tells why.
    ''' </summary>
    Public Function Verify(item As IPlugin.Item, ByRef msgerror As String) As Boolean
        Dim c() As String = Split(item.Charge, "|")
        Dim res As String = Request("verify", Pack(item.ItemNo, c(1), c(2), c(0)), msgerror)
        If res Is Nothing Then Return False
        If JsonValue(res, "state") <> "ACTIVE" Then
            msgerror = "Packung ist nicht aktiv, Status " & JsonValue(res, "state")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets the status (a Packagestatus index) of one pack. On success reftxt holds
    ''' "STATUS successful", the pack and the server's answer with its reference "stx"; on failure
    ''' ntxt holds the reason.
    ''' </summary>
    Public Function SetStatus(artikelNr As String, charge As String, sn As String, datum As String, status As Integer, ByRef ntxt As String, ByRef reftxt As String, reftx As String) As Boolean
        Dim name As String = CType(status, Packagestatus).ToString
        Dim res As String = Request("status", Pack(artikelNr, charge, sn, datum) & ",""status"":" & Q(name) & ",""reftx"":" & Q(reftx), ntxt)
        If res Is Nothing Then Return False
        reftxt = name & " successful " & artikelNr & " | " & charge & " | " & sn & " | " & datum & " " & res
        Return True
    End Function

    Private Shared Function Pack(artikelNr As String, batch As String, sn As String, expiry As String) As String
        Return """product"":" & Q(artikelNr) & ",""batch"":" & Q(batch) & ",""expiry"":" & Q(expiry) & ",""serial"":" & Q(sn)
    End Function

    ''' <summary>
    ''' Posts {fields} to APIServer/path. Returns the answer, or Nothing with the reason in err.
    ''' </summary>
    Private Function Request(path As String, fields As String, ByRef err As String) As String
        Try
            Dim token As String = JsonValue(Post(selectedProfile.securPharmauthServer, "{}", ""), "access_token")
            Return Post(selectedProfile.securPharmAPIServer.TrimEnd("/"c) & "/" & path, "{" & fields & "}", token)
        Catch ex As WebException When ex.Response IsNot Nothing
            Using r As New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8)
                err = JsonValue(r.ReadToEnd(), "error")
            End Using
        Catch ex As Exception
            err = ex.Message
        End Try
        RaiseEvent Message("securPharm: " & err, "", frmTransferImport.LogIcons.Error)
        Return Nothing
    End Function

    Private Function Post(url As String, body As String, token As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/json"
        If token <> "" Then req.Headers.Add("Authorization", "Bearer " & token)
        If Not String.IsNullOrEmpty(selectedProfile.securPharmcertfile) Then req.ClientCertificates.Add(New X509Certificate2(selectedProfile.securPharmcertfile, selectedProfile.securPharmpass))
        Dim b() As Byte = Encoding.UTF8.GetBytes(body)
        Using s As Stream = req.GetRequestStream()
            s.Write(b, 0, b.Length)
        End Using
        Using resp As WebResponse = req.GetResponse(), r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The text value of "key":"…" in a flat JSON answer, "" when missing.
    ''' </summary>
    Private Shared Function JsonValue(json As String, key As String) As String
        Dim i As Integer = If(json, "").IndexOf("""" & key & """:""")
        If i < 0 Then Return ""
        i += key.Length + 4
        Return json.Substring(i, json.IndexOf(""""c, i) - i)
    End Function

    Private Shared Function Q(s As String) As String
        Return """" & If(s, "").Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' The GS1 fields 01, 17, 10, 21 and 710-714 of a DataMatrix; variable fields end at GS
    ''' (Chr 29). Empty when the text is no such code.
    ''' </summary>
    Private Shared Function ParseDMC(code As String) As Dictionary(Of String, String)
        Dim ai As New Dictionary(Of String, String)
        If String.IsNullOrEmpty(code) Then Return ai
        If code.StartsWith("]d2") Then code = code.Substring(3)
        Dim p As Integer = 0
        Do While p < code.Length
            If code(p) = ChrW(29) Then
                p += 1
                Continue Do
            End If
            Dim id As String = If(Mid(code, p + 1, 3) Like "71[0-4]", Mid(code, p + 1, 3), Mid(code, p + 1, 2))
            Dim len As Integer
            Select Case id
                Case "01"
                    len = 14
                Case "17"
                    len = 6
                Case "10", "21", "710", "711", "712", "713", "714"
                    Dim e As Integer = code.IndexOf(ChrW(29), p + id.Length)
                    len = If(e < 0, code.Length, e) - p - id.Length
                Case Else
                    Return New Dictionary(Of String, String)
            End Select
            If p + id.Length + len > code.Length Then Return New Dictionary(Of String, String)
            ai(id) = code.Substring(p + id.Length, len)
            p += id.Length + len
        Loop
        Return ai
    End Function

    Private Shared Function SetDMCFields(item As IPlugin.Item, ai As Dictionary(Of String, String)) As IPlugin.Item
        For Each id As String In {"01", "710", "711", "712", "713", "714"}
            If ai.ContainsKey(id) Then
                item.EAN = ai(id)
                Exit For
            End If
        Next
        If ai.ContainsKey("17") AndAlso IsNumeric(ai("17")) Then
            ' YYMMDD; day 00 means the last day of the month.
            Dim d As New Date(2000 + CInt(ai("17").Substring(0, 2)), CInt(ai("17").Substring(2, 2)), 1)
            item.MHD = If(ai("17").EndsWith("00"), d.AddMonths(1).AddDays(-1), d.AddDays(CInt(ai("17").Substring(4)) - 1))
        End If
        Return item
    End Function

End Class
