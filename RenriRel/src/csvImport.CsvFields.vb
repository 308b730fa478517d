' Turns import input into IPlugin.Order objects and parsed CSV fields. Tagged lines with Table and
' rowid attributes are folded into a Collection of orders: GetiClientData reads the row id,
' CheckiCollection finds or creates orders tagged with it in Bearbeiter, and GetiData and
' GetComData copy element values into those orders. Each step hands back either the same
' Collection or a new one, so callers must keep using the returned collection. CSV lines are split
' according to selectedProfile, whose csvType, special codes and column indices drive the
' delimiter and post-processing. CollectHasaPositionen keeps a per-key count in a DataTable.
Imports System.IO
Imports System.Text

Partial Public Class csvImport

    ''' <summary>
    ''' Applies one input line to the order collection and returns the collection to use afterwards.
    ''' An address row first makes sure some order is tagged with its rowid, by matching
    ''' companyRefNo against CustomerID or else by adding a blank order, so the following GetiData
    ''' calls have a target. A company row passes no customer number, so it gets a new blank order
    ''' unless the rowid is already tagged. An unknown Table value changes nothing here.
    ''' </summary>
    Private Function GetiClientData(ByVal col As Collection, ByVal line As String) As Collection
        Dim iid = GetiKey("rowid", line)
        Dim KdNr As String = ""
        Select Case GetiKey("Table", line)
            Case "address"
                KdNr = GetString("companyRefNo", line)
                col = CheckiCollection(col, iid, KdNr)
                col = GetiData(iid, "street", line, col)
                col = GetiData(iid, "companyRefNo", line, col)
                col = GetiData(iid, "addressNo", line, col)
                col = GetiData(iid, "postalCode", line, col)
                col = GetiData(iid, "city", line, col)
                col = GetiData(iid, "country", line, col)
            ' data runs before type, so a data value only reaches an order whose field an earlier
            ' line already set to this rowid.
            Case "communication"
                col = GetComData(iid, "data", line, col)
                col = GetComData(iid, "type", line, col)
            Case "company"
                col = CheckiCollection(col, iid)
                col = GetiData(iid, "companyNo", line, col)
                col = GetiData(iid, "companyName", line, col)
                col = GetiData(iid, "vatIDValue", line, col)
        End Select

        ' DoEvents lets the UI process pending messages during long imports.
        Application.DoEvents()
        ' A line carrying a closing DELETE tag removes every order tagged with this rowid from the
        ' result, after the fields above were written.
        If line.Contains("</DELETE>") Then
            Dim col2 As Collection = New Collection
            For Each o As IPlugin.Order In col
                Dim o2 As IPlugin.Order = o
                If Not o2.Bearbeiter.Contains("," & iid & ",") Then
                    col2.Add(o2)
                End If
            Next
            Return col2
        Else
            Return col
        End If
    End Function

    ''' <summary>
    ''' Fills phone, mobile or e-mail in two stages keyed by row id. With val "type", each order
    ''' whose CustomerID equals the line's companyRefNo gets the row id stored as a placeholder in
    ''' the field named by the type element (mobile, tel or email). With val "data", the first of
    ''' Mobil, Telephone and eMail whose current value equals the id is overwritten with the data
    ''' text. Every order is copied into the returned collection, changed or not.
    ''' </summary>
    Private Function GetComData(ByVal id As Object, ByVal val As String, ByVal line As String, ByVal col As Collection) As Collection
        Dim col2 As New Collection
        For Each o As IPlugin.Order In col
            Dim o2 As IPlugin.Order = o
            Select Case val
                Case "type"
                    If o2.CustomerID = GetString("companyRefNo", line) Then
                        Select Case GetString(val, line)
                            Case "mobile"
                                o2.BillingAddress.Mobil = id
                            Case "tel"
                                o2.BillingAddress.Telephone = id
                            Case "email"
                                o2.BillingAddress.eMail = id
                        End Select
                    End If
                Case "data"
                    ' Select Case takes the first matching case, so if several fields hold the
                    ' same id only Mobil, then Telephone, is replaced.
                    Select Case id
                        Case o2.BillingAddress.Mobil
                            o2.BillingAddress.Mobil = GetString(val, line)
                        Case o2.BillingAddress.Telephone
                            o2.BillingAddress.Telephone = GetString(val, line)
                        Case o2.BillingAddress.eMail
                            o2.BillingAddress.eMail = GetString(val, line)
                    End Select
            End Select
            col2.Add(o2)
        Next
        Return col2
    End Function

    ''' <summary>
    ''' Returns the text between the first opening and first closing tag named val, or Nothing when
    ''' either tag is missing. Example: val "city", line "&lt;city&gt;Bonn&lt;/city&gt;": start
    ''' 0+4+2 = 6, length 10-0-4-2 = 4, giving "Bonn".
    ''' </summary>
    Private Function GetString(ByVal val As String, ByVal line As String) As String
        If line.Contains("<" & val & ">") And line.Contains("</" & val & ">") Then
            Return line.Substring(line.IndexOf("<" & val & ">") + val.Length + 2, line.IndexOf("</" & val & ">") - line.IndexOf("<" & val & ">") - val.Length - 2)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the element value into each order whose Bearbeiter contains ",id,". When the element
    ''' is absent, the original collection comes back untouched; otherwise a new collection holding
    ''' all orders is returned. addressNo is read but stored nowhere.
    ''' </summary>
    Private Function GetiData(ByVal id As Object, ByVal val As String, ByVal line As String, ByVal col As Collection) As Collection
        line = GetString(val, line)
        If line IsNot Nothing Then
            Dim col2 As New Collection
            For Each o As IPlugin.Order In col
                Dim o2 As IPlugin.Order = o
                If o2.Bearbeiter.Contains("," & id & ",") Then
                    Select Case val
                        Case "street"
                            o2.BillingAddress.Street = line
                        Case "companyRefNo"
                            o2.CustomerID = line
                        Case "companyNo"
                            o2.CustomerID = line
                        Case "addressNo"
                        Case "postalCode"
                            o2.BillingAddress.PostCode = line
                        Case "city"
                            o2.BillingAddress.City = line
                        Case "companyName"
                            o2.BillingAddress.Company = line
                        Case "vatIDValue"
                            ' An empty VAT id leaves both VAT fields as they were; a non-empty one
                            ' marks the address as not taxable.
                            If String.IsNullOrEmpty(line) Then
                            Else
                                o2.BillingAddress.Umsatzsteuerident = line
                                o2.BillingAddress.SteuerbareUmsaetze = False
                            End If

                        ' Taxability depends on the VAT id the order holds at this moment, so only
                        ' vatIDValue lines applied earlier count. Example: Country "AT" with an
                        ' empty Umsatzsteuerident gives True; the same with a VAT id, or a code
                        ' not in the list, gives False. The check is a substring test on the list
                        ' string.
                        Case "country"
                            o2.BillingAddress.Country = line
                            If "DE,AT,NL,PT,SK,SI,ES,SE,GB,PL,CY,CZ,DK,EE,GR,HU,IT,LV,LT,LU,MT,FR,IE,BE".Contains(o2.BillingAddress.Country) Then
                                If String.IsNullOrEmpty(o2.BillingAddress.Umsatzsteuerident) Then
                                    o2.BillingAddress.SteuerbareUmsaetze = True
                                Else
                                    o2.BillingAddress.SteuerbareUmsaetze = False
                                End If
                            Else
                                o2.BillingAddress.SteuerbareUmsaetze = False
                            End If
                    End Select
                End If
                Application.DoEvents()
                col2.Add(o2)
            Next
            Return col2
        End If
        Return col
    End Function

    ''' <summary>
    ''' Reads the quoted value of attribute val. It drops everything up to the first occurrence of
    ''' val plus val.Length + 3 characters, then returns the rest up to the next double quote. It
    ''' returns Nothing when val followed by =" does not occur.
    ''' </summary>
    Private Function GetiKey(ByVal val As String, ByVal line As String) As Object
        If line.Contains(val & "=""") Then
            line = line.Remove(0, line.IndexOf(val) + val.Length + 3)
            Return line.Substring(0, line.IndexOf(""""))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Formats "First Last, Street, PostCode City"; empty parts still leave their separators.
    ''' </summary>
    Private Function GetAdressString(ByVal adr As IPlugin.Address) As String
        Dim s As String = adr.FirstName & " " & adr.LastName & ", " & adr.Street & ", " & adr.PostCode & " " & adr.City
        Application.DoEvents()
        Return s
    End Function

    ''' <summary>
    ''' Ensures some order is tagged with the row id, using Bearbeiter as a list of ids each wrapped
    ''' in commas. If id is Nothing or already tagged, the collection is returned unchanged.
    ''' Otherwise every order whose CustomerID equals a non-empty KdNr gets ",id," appended; for
    ''' example ",3," becomes ",3,,7,", and both ",3," and ",7," still match. If none matched, a
    ''' blank Order tagged ",id," is added to the passed collection itself, so the caller's
    ''' collection changes too.
    ''' </summary>
    Private Function CheckiCollection(ByVal col As Collection, ByVal id As Object, Optional ByVal KdNr As String = "") As Collection
        Dim col2 As New Collection
        Dim ok As Boolean = False

        If id Is Nothing Then Return col

        For Each o As IPlugin.Order In col
            Dim o2 As IPlugin.Order = o
            If o2.Bearbeiter.Contains("," & id & ",") Then
                Return col
            End If
        Next
        For Each o As IPlugin.Order In col
            Dim o2 As IPlugin.Order = o
            If o2.CustomerID = KdNr And Not String.IsNullOrEmpty(KdNr) Then
                Dim o3 As New IPlugin.Order
                o3 = o2
                o3.Bearbeiter &= "," & id & ","
                col2.Add(o3)
                ok = True
            Else
                col2.Add(o2)
            End If
        Next

        If ok = True Then
            Return col2
        Else
            Dim o4 As New IPlugin.Order
            o4.Bearbeiter = "," & id & ","
            col.Add(o4)
            Return col
        End If


    End Function

    ''' <summary>
    ''' Parses the text with TextFieldParser using the given delimiter and trimmed fields, and
    ''' returns the fields of record number row; earlier records are read and discarded. With row
    ''' below 1, no record is read and Nothing is returned.
    ''' </summary>
    Private Function SplitCSVString(ByVal line As String, ByVal row As Integer, ByVal Trennzeichen As String) As String()
        Dim pars As Object = Nothing
        Dim linebytes As Byte() = System.Text.Encoding.UTF8.GetBytes(line)
        Dim stream As New MemoryStream(linebytes)

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(stream)
            With MyReader
                .TextFieldType = FileIO.FieldType.Delimited
                .Delimiters = New String() {Trennzeichen}
                .TrimWhiteSpace = True
            End With
            For i = 1 To row
                pars = MyReader.ReadFields()
            Next
        End Using
        stream.Dispose()
        Return pars
    End Function

    ''' <summary>
    ''' Maps the profile's csvType to comma, semicolon, tab (also for xls) or pipe. Types not listed
    ''' return Nothing.
    ''' </summary>
    Private Function GetDelimiter() As String
        Dim d As String
        Select Case selectedProfile.csvType
            Case Profile.csvTypelist.kommagetrennt, Profile.csvTypelist.kommagetrennt_kunde, Profile.csvTypelist.kommagetrennt_Auftrag
                d = ","
            Case Profile.csvTypelist.semikolongetrennt, Profile.csvTypelist.semikolongetrennt_kunde, Profile.csvTypelist.semikolongetrennt_Auftrag
                d = ";"
            Case Profile.csvTypelist.tabgetrennt, Profile.csvTypelist.tabgetrennt_kunde, Profile.csvTypelist.xls
                d = vbTab
            Case Profile.csvTypelist.direktimport_komma
                d = ","
            Case Profile.csvTypelist.direktimport_komma_kunde, Profile.csvTypelist.direktimport_komma_projekt
                d = ","
            Case Profile.csvTypelist.direktimport_komma_lieferant
                d = ","
            Case Profile.csvTypelist.direktimport_semikolon
                d = ";"
            Case Profile.csvTypelist.direktimport_semikolon_kunde, Profile.csvTypelist.direktimport_semikolon_projekt
                d = ";"
            Case Profile.csvTypelist.direktimport_semikolon_lieferant
                d = ";"
            Case Profile.csvTypelist.pipegetrennt, Profile.csvTypelist.pipegetrennt_kunde
                d = "|"
        End Select
        Return d
    End Function

    ''' <summary>
    ''' Parses like the other overload, but the delimiter comes from selectedProfile.csvType with
    ''' the same mapping as GetDelimiter. eof reports whether the parser had reached the end of data
    ''' after the last read, and the fields are then post-processed.
    ''' </summary>
    Private Function SplitCSVString(ByVal line As String, ByVal row As Integer, ByRef eof As Boolean) As String()
        Dim pars As Object = Nothing
        Dim linebytes As Byte() = System.Text.Encoding.UTF8.GetBytes(line)
        Dim stream As New MemoryStream(linebytes)

        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(stream)
            With MyReader
                .TextFieldType = FileIO.FieldType.Delimited
                Select Case selectedProfile.csvType
                    Case Profile.csvTypelist.kommagetrennt, Profile.csvTypelist.kommagetrennt_kunde, Profile.csvTypelist.kommagetrennt_Auftrag
                        .Delimiters = New String() {","}
                    Case Profile.csvTypelist.semikolongetrennt, Profile.csvTypelist.semikolongetrennt_kunde, Profile.csvTypelist.semikolongetrennt_Auftrag
                        .Delimiters = New String() {";"}
                    Case Profile.csvTypelist.tabgetrennt, Profile.csvTypelist.tabgetrennt_kunde, Profile.csvTypelist.xls
                        .Delimiters = New String() {vbTab}
                    Case Profile.csvTypelist.direktimport_komma
                        .Delimiters = New String() {","}
                    Case Profile.csvTypelist.direktimport_komma_kunde, Profile.csvTypelist.direktimport_komma_projekt
                        .Delimiters = New String() {","}
                    Case Profile.csvTypelist.direktimport_komma_lieferant
                        .Delimiters = New String() {","}
                    Case Profile.csvTypelist.direktimport_semikolon
                        .Delimiters = New String() {";"}
                    Case Profile.csvTypelist.direktimport_semikolon_kunde, Profile.csvTypelist.direktimport_semikolon_projekt
                        .Delimiters = New String() {";"}
                    Case Profile.csvTypelist.direktimport_semikolon_lieferant
                        .Delimiters = New String() {";"}
                    Case Profile.csvTypelist.pipegetrennt, Profile.csvTypelist.pipegetrennt_kunde
                        .Delimiters = New String() {"|"}
                End Select

                .TrimWhiteSpace = True
            End With
            ' eof keeps the caller's value when row is below 1.
            For i = 1 To row
                pars = MyReader.ReadFields()
                eof = MyReader.EndOfData
            Next
        End Using
        stream.Dispose()

        ' Special code 1052 strips leading zeros from every field, so "0042" becomes "42" and
        ' "000" becomes an empty string. Any error, such as no record having been read, is
        ' swallowed.
        If selectedProfile.SpecialCode.Contains("1052") = True Then

            Try
                For i As Integer = 0 To pars.length - 1
                    pars(i) = pars(i).TrimStart("0")
                Next
            Catch ex As Exception
            End Try
        End If
        ' BR markers in fields become line breaks; an exception ends this pass silently and leaves
        ' the later fields unchanged.
        Try
            If pars IsNot Nothing Then
                For i As Integer = 0 To pars.Length - 1
                    If pars(i).ToString.Length > 0 Then
                        pars(i) = Replace(pars(i), "<BR>", vbNewLine)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Return pars
    End Function

    ''' <summary>
    ''' Returns description text for a "TP" position, only under special code 1024 when the item
    ''' number or EAN column reads "TP" in any case; otherwise it returns "". A configured standard
    ''' item number overrides the column value, and inc shifts every column index. The literal
    ''' characters \n become line breaks, since VB strings have no escapes. The item number branch
    ''' reads fixed column 2 + inc; the EAN branch reads ItemBeschreibungIdx + inc.
    ''' </summary>
    Private Function GetTPText(ByVal line As String(), Optional ByVal inc As Integer = 0) As String
        Dim OrderItemNo As String = ""
        Dim ItemEAN As String = ""
        GetTPText = ""
        If selectedProfile.OrderItemNoChk = True Then
            OrderItemNo = line(selectedProfile.OrderItemNoIdx + inc)
        End If
        If selectedProfile.OrderItemNoStandardChk = True Then
            OrderItemNo = selectedProfile.OrderItemNoStandard
        End If
        If selectedProfile.ItemEANChk = True Then
            ItemEAN = line(selectedProfile.ItemEANIdx + inc)
        End If
        If selectedProfile.SpecialCode.Contains("1024") Then
            If Not String.IsNullOrEmpty(OrderItemNo) AndAlso OrderItemNo.ToUpper = "TP" Then
                If selectedProfile.ItemBeschreibungChk = True Then
                    GetTPText = selectedProfile.ItemBeschreibungText & Replace(line(2 + inc), "\n", vbNewLine)
                End If
                ' If no description was built and the row has exactly two fields, the second field
                ' alone is used.
                If String.IsNullOrEmpty(GetTPText) And line.Count = 2 Then
                    GetTPText = Replace(line(1), "\n", vbNewLine)
                End If
                Return GetTPText
            ElseIf Not String.IsNullOrEmpty(ItemEAN) AndAlso ItemEAN.ToUpper = "TP" Then
                If selectedProfile.ItemBeschreibungChk = True Then
                    GetTPText = selectedProfile.ItemBeschreibungText & Replace(line(selectedProfile.ItemBeschreibungIdx + inc), "\n", vbNewLine)
                End If
                If String.IsNullOrEmpty(GetTPText) And line.Count = 2 Then
                    GetTPText = Replace(line(1), "\n", vbNewLine)
                End If
                Return GetTPText
            End If
        End If

    End Function


    ''' <summary>
    ''' Encodes the text with the default code page, decodes those bytes as UTF-8, re-encodes the
    ''' result to the default code page and reads it back with that code page.
    ''' </summary>
    Private Function decode(ByVal txt As String) As String
        Dim prevEncoding As Encoding = Encoding.UTF8
        Dim newEncoding As Encoding = Encoding.Default
        Dim bytes As Byte() = Encoding.Convert(prevEncoding, newEncoding, Encoding.Default.GetBytes(txt))
        Return newEncoding.GetString(bytes)
    End Function

    ''' <summary>
    ''' Counts occurrences per key in a table with columns id, value and tag; the key is the part of
    ''' txt after its last '#', and tag marks each contribution. A tag already recorded in any row
    ''' is ignored, and wrapping tags in # keeps "5" from matching "#15#". Example: txt "A#X12" with
    ''' tag "5" adds ("X12", 1, "#5#"); tag "6" then gives value 2 and tag "#5##6#"; tag "5" again
    ''' changes nothing. The table is changed in place and also returned.
    ''' </summary>
    Private Function CollectHasaPositionen(ByVal dt As DataTable, ByVal txt As String, ByVal tag As String) As DataTable
        If dt.Select("tag LIKE '%#" & tag & "#%'").Count > 0 Then
            Return dt
        End If
        Dim utxt As String() = Split(txt, "#")

        If dt.Select("id = '" & utxt(utxt.Count - 1) & "'").Count = 0 Then
            dt.Rows.Add({utxt(utxt.Count - 1), 1, "#" & tag & "#"})

        Else
            For Each r As DataRow In dt.Rows
                If r("id") = utxt(utxt.Count - 1) Then
                    r("value") += 1
                    r("tag") &= "#" & tag & "#"
                End If
            Next
        End If
        Return dt
    End Function


End Class
