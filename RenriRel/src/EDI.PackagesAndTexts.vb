' Helpers for a partial EDI class that assemble EDIFACT output from order data. Position texts
' from DataTable rows are parsed for pack markers ("@", "@@", "&&", "NVE?:") to get pack counts,
' pack numbers and per-pack quantities. Free text is escaped with the "?" release character and
' cut into 35-character pieces for segments. Other steps compute an NVE number with a mod-10 check
' digit, turn a delivery week from header text into year plus week, and divide EAN quantities by a
' stored factor. Some steps report problems through the Message event.
Imports System.Data.Odbc
Imports Renci.SshNet
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Web

Partial Public Class EDI

    ''' <summary>
    ''' Finds the order whose VorgangNr matches and AuftragsKennung is 1, then reads the text of its
    ''' contact marked 'EDIFACT' with lKennung 2. Returns the first line starting with SegmentKey.
    ''' Any exception, such as a failed query or a ReturnPos past the last element, leaves the empty
    ''' string.
    ''' </summary>
    Private ReadOnly Property GetEDIfromSource(Vorgang As Integer, SegmentKey As String, Optional ReturnPos As Integer = -1)
        Get
            Dim res = String.Empty
            Try
                Dim txt As String = Main.lc.GetValue("SELECT t.szText FROM FK_Text t WHERE t.lID IN (SELECT k.lTextID FROM FK_Kontakt k WHERE k.szBemerkung = 'EDIFACT' AND k.lKennung = 2 AND lID IN (SELECT nk.lKontaktID FROM FK_AuftragNotizKontakt nk WHERE nk.lAuftragID IN (SELECT a.SheetNr FROM FK_Auftrag a WHERE a.AuftragsKennung = 1 AND a.VorgangNr = " & Vorgang & ")))")
                Dim lines As String() = Split(txt, vbNewLine)
                For Each line As String In lines
                    If line.StartsWith(SegmentKey) Then
                        Select Case ReturnPos
                            Case -1
                                ' ReturnPos -1 returns the whole segment with its "'" terminator
                                ' added back.
                                res = line & "'"
                            Case Else
                                ' Otherwise returns one "+"-separated element, counted from zero;
                                ' for "NAD+BY+123", ReturnPos 2 gives "123".
                                res = Split(line, "+")(ReturnPos)
                        End Select
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
            Return res
        End Get
    End Property

    Private Function UmlauteTauschen(src As String, Optional tauschen As Boolean = False) As String

        ' Nothing changes unless tauschen is True. The "+" and ":" escaping is skipped for the
        ' whole string as soon as one already escaped occurrence is present.
        If tauschen And Not String.IsNullOrEmpty(src) Then
            src = Replace(src, "ß", "ss")
            src = Replace(src, "Ä", "Ae")
            src = Replace(src, "Ö", "Oe")
            src = Replace(src, "Ü", "Ue")
            src = Replace(src, "ä", "ae")
            src = Replace(src, "ö", "oe")
            src = Replace(src, "ü", "ue")
            If src.Contains("+") AndAlso Not src.Contains("?+") Then src = Replace(src, "+", "?+")
            If src.Contains(":") AndAlso Not src.Contains("?:") Then src = Replace(src, ":", "?:")
        End If

        Return src
    End Function

    Private Function Calculate1045(item As IPlugin.Item) As IPlugin.Item

        ' The "EAN" setting holds the number of the szUserdefined column that stores EANs; only
        ' values above EANTyp.Artikel switch on the quantity adjustment.
        If Main.rw.Read("EAN", 0, "") > EANTyp.Artikel Then
            If Not String.IsNullOrEmpty(item.EAN) Then
                ' The EAN is matched as a prefix, because the column value can carry ";factor"
                ' after the EAN. More than one match is an error and sets Main.er.
                If Main.lc.GetValue("SELECT COUNT(*) FROM FK_Artikel WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND szUserdefined" & Main.rw.Read("EAN", 0, "") & " LIKE '" & Replace(item.EAN, "'", "''") & "%'") > 1 Then
                    RaiseEvent Message("die EAN Nummer " & item.EAN & " ist in mehreren Artikeln angegeben", "", frmTransferImport.LogIcons.[Error])
                    Main.er = True
                Else
                    Dim s As String = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 0, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND szUserdefined" & Main.rw.Read("EAN", 0, "") & " LIKE '" & Replace(item.EAN, "'", "''") & "%'")
                    ' With a stored value such as "EAN;6" and an OrderQuantity of 12, the quantity
                    ' becomes 2; values without ";" or with a non-numeric factor leave it
                    ' unchanged.
                    If Not String.IsNullOrEmpty(s) AndAlso s.Contains(";") Then
                        Dim s1 As String() = Split(s, ";")
                        If IsNumeric(s1(1)) Then
                            ' The dot is turned into a comma before the string is converted
                            ' implicitly for the division.
                            item.OrderQuantity = item.OrderQuantity / s1(1).ToString.Replace(".", ",")
                            RaiseEvent Message("Menge EAN " & item.EAN & " angepasst", "", frmTransferImport.LogIcons.Success)
                        End If
                    End If
                End If
            Else
                RaiseEvent Message("eine EAN Nummer kann nicht gelesen werden, Positionsmenge bleibt unverändert", "", frmTransferImport.LogIcons.[Error])
            End If

        End If

        Return item
    End Function

    ''' <summary>
    ''' Returns "" when no line contains the keyword or when the value found is not valid. An empty
    ''' keyword matches the first non-empty line.
    ''' </summary>
    Private Function GetLFKW(Kopftext As String, LiefertermincaKW As String) As String
        Dim liztxt As String = ""

        For Each line As String In Split(Kopftext, vbNewLine)
            If Not String.IsNullOrEmpty(line) Then
                ' Spaces, dots, escaped colons and semicolons are stripped first, so "KW 07." and
                ' "KW?:07" both reduce to "KW07".
                line = Replace(line, " ", "")
                line = Replace(line, ".", "")
                line = Replace(line, "?:", "")
                line = Replace(line, ";", "")
                If line.ToLower.Contains(LiefertermincaKW.ToLower) Then
                    If Not String.IsNullOrEmpty(LiefertermincaKW) Then
                        liztxt = line.ToLower.Replace(LiefertermincaKW.ToLower, "")
                    Else
                        liztxt = line
                    End If
                    ' The rest must be exactly two digits below 54, so "7" fails and "07" passes.
                    If IsNumeric(liztxt) And liztxt.Length = 2 And Val(liztxt) < 54 Then
                        ' A week not yet passed belongs to this year. In week 10, "07" gets next
                        ' year's four digits in front, giving year followed by 07.
                        If GetKW(Now) <= CDbl(liztxt) Then
                            liztxt = Now.Year.ToString & liztxt
                        Else
                            liztxt = (Now.Year + 1).ToString & liztxt
                        End If
                    Else
                        RaiseEvent Message("Liefertermin in Vorbemerkungen hat das falsche Format. Liefertermin als unbekannt exportiert", "", frmTransferImport.LogIcons.[Error])
                        liztxt = ""
                    End If
                    Exit For
                End If
            End If
        Next

        Return liztxt
    End Function
    Private Function GetKW(d As Date) As Integer
        ' Weeks start on Monday, and week 1 is the first week with at least four days in the new
        ' year.
        Return DatePart(DateInterval.WeekOfYear, d, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
    End Function

    ''' <summary>
    ''' Builds a 17-digit body of "3", 7 digits of the location number, 6 of the delivery note
    ''' number and 3 of a counter, then adds one check digit.
    ''' </summary>
    Private Function GenerateNVE(GLNSub_7stellig As String, LSNr_6stellig As String, counter_3stellig As String) As String
        Dim res As String

        ' The location part keeps its first 7 characters and is padded with zeros on the right.
        ' The other two parts keep their last characters and are padded with zeros on the left.
        If GLNSub_7stellig.Length >= 7 Then GLNSub_7stellig = GLNSub_7stellig.Substring(0, 7)
        If GLNSub_7stellig.Length < 7 Then
            Do Until GLNSub_7stellig.Length = 7
                GLNSub_7stellig = GLNSub_7stellig & "0"
            Loop
        End If

        If LSNr_6stellig.Length >= 6 Then LSNr_6stellig = LSNr_6stellig.Substring(LSNr_6stellig.Length - 6, 6)
        If LSNr_6stellig.Length < 6 Then
            Do Until LSNr_6stellig.Length = 6
                LSNr_6stellig = "0" & LSNr_6stellig
            Loop
        End If

        If counter_3stellig.Length >= 3 Then counter_3stellig = counter_3stellig.Substring(counter_3stellig.Length - 3, 3)
        If counter_3stellig.Length < 3 Then
            Do Until counter_3stellig.Length = 3
                counter_3stellig = "0" & counter_3stellig
            Loop
        End If

        ' Example: "4012345", "1234" and "5" give 3 4012345 001234 005.
        res = "3" & GLNSub_7stellig & LSNr_6stellig & counter_3stellig
        Dim gewichtung As Integer = 3
        Dim qsum As Integer = 0
        ' Weights run 3, 1, 3 and so on from the rightmost digit. A non-digit is reported but adds
        ' nothing to the sum.
        For Each c As Char In StrReverse(res).ToCharArray
            If IsNumeric(c) Then
                qsum += (Val(c) * gewichtung)
            Else
                RaiseEvent Message("Für NVE Nummer könne nur Ziffern verwendet werden, " & res, "", frmTransferImport.LogIcons.[Error])
            End If
            Select Case gewichtung
                Case 3
                    gewichtung = 1
                Case Else
                    gewichtung = 3
            End Select
        Next
        ' Distance to the next multiple of ten. For a sum of 47, 4.7+0.5 rounds to 5, so the
        ' result is 50-47=3. For 50, 5.5 rounds to even 6, so it is 10, and taking the last
        ' character turns that into "0".
        qsum = (Math.Round(qsum / 10 + 0.5) * 10) - qsum
        res = res & qsum.ToString.Last

        Return res
    End Function

    Private Function Gesamtgewicht(orderitems As DataTable) As Double
        Dim out As Double = 0

        For Each itemrow As DataRow In orderitems.Rows
            ' Each row's weight is rounded to two decimals before it is added, so the total is a
            ' sum of rounded values.
            out += Math.Round(itemrow("Artikel_kg_Einheit") * itemrow("Artikel_Menge"), 2)
        Next

        Return out
    End Function

    ''' <summary>
    ''' Takes the text after occurrence number packstück of the marker and drops leading characters
    ''' until the rest is numeric. For example, "P7" gives "7". Texts with "info" before the marker
    ''' are ignored, and an empty result falls back to the row's Artikel_Menge.
    ''' </summary>
    Private Function GetQTYPackNr(item As DataRow, packstück As Integer, Optional Kennung As String = "@") As String
        Dim out As String = String.Empty

        If item("PosText").ToString.Contains(Kennung) And Not item("PosText").ToString.Contains("info" & Kennung) Then
            out = Split(item("PosText"), Kennung)(packstück).Trim
            Do
                Try
                    out = out.Substring(1)
                Catch ex As Exception
                    Exit Do
                End Try
            Loop While Not String.IsNullOrEmpty(out) AndAlso Not IsNumeric(out)

        End If

        If String.IsNullOrEmpty(out) Then out = item("Artikel_Menge")
        Return out
    End Function

    ''' <summary>
    ''' Reads only the leading digits of the chosen marker segment, so "12 Stück" gives "12"; with
    ''' no digits the pack number is 1.
    ''' </summary>
    Private Function GetPackNr(item As DataRow, packstück As Integer, Optional Kennung As String = "@") As String
        Dim out As String = String.Empty

        If item("PosText").ToString.Contains(Kennung) Then
            Dim s = Split(item("PosText"), Kennung)(packstück).Trim
            Do While Not String.IsNullOrEmpty(s) AndAlso IsNumeric(s.First)
                out &= s.First
                Try
                    s = s.Substring(1)
                Catch ex As Exception
                    Exit Do
                End Try
                If String.IsNullOrEmpty(s) Then Exit Do
            Loop

        End If

        If String.IsNullOrEmpty(out) Then out = 1
        Return out
    End Function

    Private Function GetpackcountCYNEVIA(orderitems As DataTable, Optional PackMarker As String = "@") As Integer
        Dim out As Integer = 0
        For Each itemrow As DataRow In orderitems.Rows
            If itemrow("PosText").ToString.Contains(PackMarker) Then
                Dim p = Split(itemrow("PosText"), PackMarker)
                For i = 1 To p.Count - 1
                    Dim s As String = "0"
                    For i1 = 1 To p(i).Count
                        If IsNumeric(p(i).Substring(0, i1)) Then s = p(i).Substring(0, i1)
                    Next
                    out = Math.Max(out, CInt(s))
                Next
            End If
        Next

        Return out
    End Function

    ''' <summary>
    ''' i is one-based. The text after the first marker has later markers removed, is cut at
    ''' LastPakmarkerLetter when one is given, and is split on delimiter, so "NVE?:111,222" with i 2
    ''' gives "222".
    ''' </summary>
    Private Function GetItemPosNVENr(row As DataRow, i As Integer, Optional PackMarker As String = "NVE?:", Optional delimiter As String = ",", Optional LastPakmarkerLetter As String = "") As String
        Dim out As String
        Dim postext As String = String.Empty

        If row("PosText").ToString.Contains(PackMarker) Then
            postext = Split(row("PosText"), PackMarker, 2)(1)
            postext = Replace(postext, "NVE?:", "")
            If Not String.IsNullOrEmpty(LastPakmarkerLetter) Then postext = Split(postext, LastPakmarkerLetter)(0)
            out = Split(postext, delimiter)(i - 1).Trim
        End If

        Return out
    End Function

    ''' <summary>
    ''' Counts the delimiter-separated entries after the first marker in one row; a row without the
    ''' marker still counts as 1.
    ''' </summary>
    Private Function GetItemPackPosCountNVE(row As DataRow, Optional PackMarker As String = "NVE?:", Optional delimiter As String = ",", Optional LastPakmarkerLetter As String = "") As Integer
        Dim out As Integer
        Dim postext As String = String.Empty

        If row("PosText").ToString.Contains(PackMarker) Then
            postext = Split(row("PosText").ToString, PackMarker, 2)(1)
            If Not String.IsNullOrEmpty(LastPakmarkerLetter) Then postext = postext.Split(LastPakmarkerLetter)(0)
            out += postext.Split(delimiter).Count
        End If

        If out < 1 Then out = 1

        Return out
    End Function

    ''' <summary>
    ''' Adds up the entries of all rows. Without a split limit, only the text between the first and
    ''' second marker is counted. A table without markers gives 0.
    ''' </summary>
    Private Function GetpackcountNVE(order As DataTable, Optional PackMarker As String = "NVE?:", Optional delimiter As String = ",", Optional LastPakmarkerLetter As String = "") As Integer
        Dim out As Integer
        Dim postext As String = String.Empty

        For Each row As DataRow In order.Rows
            If row("PosText").ToString.Contains(PackMarker) Then
                postext = Split(row("PosText").ToString, PackMarker)(1)
                If Not String.IsNullOrEmpty(LastPakmarkerLetter) Then postext = postext.Split(LastPakmarkerLetter)(0)
                out += postext.Split(delimiter).Count
            End If
        Next

        Return out
    End Function
    Private Function Getpackcount(order As DataTable, Optional PackMarker As String = "@@", Optional LastPakmarkerLetter As String = "@") As Integer

        Dim out As Integer
        For Each row As DataRow In order.Rows
            If row("PosText").ToString.Contains(PackMarker) Then
                If row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1).Length > 2 Then
                    out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1, 2).Trim)
                Else
                    out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1).Trim)
                End If
            End If
        Next

        Return out
    End Function

    Private Function GetItemPackPosCount(row As DataRow, Optional PackMarker As String = "@@", Optional LastPakmarkerLetter As String = "@") As Integer
        Dim out As Integer = 0

        Try
            ' Splitting on the marker yields one more piece than markers found, hence the minus
            ' one. Failures and counts below one become 1.
            out += row("PosText").ToString.Split(PackMarker).Count - 1
        Catch ex As Exception

        End Try

        If out < 1 Then out = 1

        Return out
    End Function

    ''' <summary>
    ''' Works like Getpackcount for a single row, but a missing or zero count becomes 1.
    ''' </summary>
    Private Function GetItemPackcount(row As DataRow, Optional PackMarker As String = "@@", Optional LastPakmarkerLetter As String = "@") As Integer
        Dim out As Integer = 0

        If row("PosText").ToString.Contains(PackMarker) Then
            If row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1).Length > 2 Then
                out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1, 2).Trim)
            Else
                out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf(LastPakmarkerLetter) + 1).Trim)
            End If
        End If

        If out = 0 Then out = 1

        Return out
    End Function

    ''' <summary>
    ''' Reads the number after the last "&amp;" in rows containing "&amp;&amp;" in the same
    ''' two-character way; without the marker the result is 0.
    ''' </summary>
    Private Function GetPackNr(row As DataRow) As Integer
        Dim out As Integer = 0

        If row("PosText").ToString.Contains("&&") Then
            If row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf("&") + 1).Length > 2 Then
                out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf("&") + 1, 2).Trim)
            Else
                out += Val(row("PosText").ToString.Substring(row("PosText").ToString.LastIndexOf("&") + 1).Trim)
            End If
        End If

        Return out
    End Function

    Private Function MultiLineTrimText(pre As String, txt As String, post As String, ByRef lNr As Integer) As String
        Dim out As String = ""

        'Sonderzeichen Filter
        txt = Replace(txt, "?+", "+")
        txt = Replace(txt, "?:", ":")
        txt = Replace(txt, "?'", "'")
        txt = Replace(txt, "??", "?")
        txt = Replace(txt, "?", "??")
        txt = Replace(txt, "'", "?'")
        ' vbNewLine is replaced before vbCr and vbLf so a CRLF pair becomes one space, not two.
        txt = Replace(txt, vbNewLine, " ")
        txt = Replace(txt, vbCr, " ")
        txt = Replace(txt, vbLf, " ")
        txt = Replace(txt, vbCrLf, " ")
        txt = Replace(txt, vbTab, " ")
        txt = Replace(txt, "+", "?+")
        txt = Replace(txt, ":", "?:")

        ' Each piece of up to 35 characters is wrapped in pre and post and counts one line in lNr.
        ' Empty text gives "" and leaves lNr unchanged.
        For i As Integer = 0 To txt.Length - 1 Step 35
            If txt.Substring(i).Length < 35 Then
                out &= pre & txt.Substring(i) & post
            ElseIf (35 - txt.Substring(i, 35).TrimEnd("?"c).Length) Mod 2 = 1 Then
                ' A release "?" left at the end of a piece goes to the next piece, so it cannot
                ' escape the segment terminator.
                out &= pre & txt.Substring(i, 34) & post
                ' Together with the loop step, this starts the next piece one character earlier,
                ' at the moved "?".
                i -= 1
            Else
                out &= pre & txt.Substring(i, 35) & post
            End If
            lNr += 1
        Next

        Return out
    End Function

    ''' <summary>
    ''' Each output line carries up to 35 characters, a ":", then up to zweitlänge more.
    ''' </summary>
    Private Function MultiLineTrimTextExpert(pre As String, txt As String, zweitlänge As Integer, post As String, ByRef lNr As Integer, maxlines As Integer) As String
        If String.IsNullOrEmpty(txt) Then Return ""
        Dim out As String = ""

        'Sonderzeichen Filter
        txt = Replace(txt, "?+", "+")
        txt = Replace(txt, "?:", ":")
        txt = Replace(txt, "?'", "'")
        txt = Replace(txt, "??", "?")
        txt = Replace(txt, "?", "??")
        txt = Replace(txt, "'", "?'")
        txt = Replace(txt, vbNewLine, " ")
        txt = Replace(txt, vbCr, " ")
        txt = Replace(txt, vbLf, " ")
        txt = Replace(txt, vbCrLf, " ")
        txt = Replace(txt, vbTab, " ")
        txt = Replace(txt, "+", "?+")
        txt = Replace(txt, ":", "?:")

        ' Example: 80 characters with zweitlänge 35 give one line of 35:35 and one of 10
        ' characters plus ":".
        For i As Integer = 0 To txt.Length - 1 Step 35 + zweitlänge
            If txt.Substring(i).Length < 35 Then
                out &= pre & txt.Substring(i) & ":" & post
            Else
                If txt.Substring(i).Length < 35 + zweitlänge Then
                    out &= pre & txt.Substring(i, 35) & ":" & txt.Substring(i + 35) & post
                Else
                    out &= pre & txt.Substring(i, 35) & ":" & txt.Substring(i + 35, zweitlänge) & post
                End If
            End If
            lNr += 1
            maxlines -= 1
            ' The counter is checked only for exactly zero, so a maxlines of zero or less does not
            ' limit the number of lines.
            If maxlines = 0 Then
                Exit For
            End If
        Next

        Return out
    End Function

    Private Function TrimTextlength(txt As String, length As Integer, Optional Parts As Integer = 1, Optional Quelle As String = "") As String
        Dim out As String = ""
        Dim P = 1

        If String.IsNullOrEmpty(txt) Then Return ""
        out = ""

        'Sonderzeichen Filter
        txt = Replace(txt, vbNewLine, " ")
        txt = Replace(txt, vbCr, " ")
        txt = Replace(txt, vbLf, " ")
        txt = Replace(txt, vbCrLf, " ")
        txt = Replace(txt, vbTab, " ")
        ' Each escape is first undone, then applied again, so "?'" and "'" both end up as "?'".
        txt = Replace(txt, "?'", "'")
        txt = Replace(txt, "'", "?'")
        txt = Replace(txt, "?+", "+")
        txt = Replace(txt, "+", "?+")
        txt = Replace(txt, "?:", ":")
        txt = Replace(txt, ":", "?:")
        txt = Replace(txt, "€", "EUR")

        ' A length of 0 means no cutting; text no longer than length is returned whole and
        ' produces no message.
        If length = 0 Then
            out = txt
        ElseIf txt.Length > length Then
            For i As Integer = 0 To txt.Length - 1 Step length
                ' Pieces are joined with ":", and a release "?" left at the end of a piece is moved to
                ' the next piece so it cannot escape the separator. Example: 80 characters, length
                ' 35, Parts 2 gives 35 ":" 35, and the last 10 are lost.
                If Not String.IsNullOrEmpty(out) Then out &= ":"
                Dim teil As String = txt.Substring(i, Math.Min(length, txt.Substring(i).Length))
                If teil.Length > 1 AndAlso (teil.Length - teil.TrimEnd("?"c).Length) Mod 2 = 1 AndAlso i + teil.Length < txt.Length Then
                    teil = teil.Substring(0, teil.Length - 1)
                    i -= 1
                End If
                out &= teil
                P += 1
                If P > Parts Then Exit For
            Next
            RaiseEvent Message(Quelle & " Textlänge wurde angepasst", "", frmTransferImport.LogIcons.Info)
        Else
            out = txt
        End If

        Return out
    End Function

    ''' <summary>
    ''' Joins the GetF values for indexes start to start+count-1, each after spacer and a space.
    ''' With spacer "," and values a and b, ", a, b" is trimmed to "a, b". If start is not below the
    ''' field count, the result is "".
    ''' </summary>
    Private Function GetCList(fields As String(), start As Integer, count As Integer, Optional spacer As String = "") As String
        Dim out As String
        If fields.Count > start Then
            out = ""
            For i As Integer = 0 To fields.Count - 1
                If i >= start And i < start + count Then
                    out &= spacer & " " & GetF(fields, i)
                End If
            Next
            out = out.TrimStart(spacer).Trim
        Else
            out = ""
        End If
        Return out
    End Function

End Class
