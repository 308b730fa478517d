' Builds an EDIFACT ORDERS message (D.96A, EAN008) for one order and writes it segment by segment
' to the shared stream, and provides two helpers that pull a delivery address out of an order's
' free header text. WriteListORDR reads company tax data and GLNs through lc and GetGLN, then
' writes the header, party, reference and currency segments, then one LIN group per item row, and
' closes with UNS and UNT. The local seg counter is raised once per segment written here so that
' UNT carries the total. GetAdressFromKopftext turns the lines below a 'Lieferadresse:' marker
' into the part of a NAD segment that follows the qualifier. GetAdressFromKopftext1084 matches
' words of a text against stored city names to return a full address record. Behaviour switches on
' selectedProfile.SpecialCode (1048, 1050) and ItemPosNrAusDatei.
Imports Renci.SshNet
Imports System.Web
Imports System.Net.Mail
Imports RenriRel.Types
Imports System.Data.SqlClient
Imports System.Net.WebRequestMethods
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports System.Security.Cryptography

Partial Public Class EDI

    ''' <summary>
    ''' Returns False only when FilialGLN is empty. A missing VAT ID or tax number is only logged,
    ''' and the message is still written. Segments written before the False return stay in stream.
    ''' </summary>
    Private Function WriteListORDR(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Tax number of the finance office whose type is 'Umsatzsteuer', with all spaces removed;
        ' it is written as RFF+FC below.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim LieferantenGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim KundenGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim FilialGLN As String
        ' Profile code 1050 takes the supplier party's GLN from the invoice-recipient lookup
        ' instead of the supplier lookup.
        If selectedProfile.SpecialCode.Contains("1050") Then
            FilialGLN = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Else
            FilialGLN = GetGLN(order, RG, GLNTyp.Lieferant, "")
        End If
        Dim KostenträgerGLN As String = GetGLN(order, RG, GLNTyp.Eigene, KundenGLN)
        Dim KündigungsGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")

        Dim EAN As String
        Dim seg As Integer = 0
        ' The UNH reference is the order's SheetNr, and UNT at the end repeats the same value.
        stream.write("UNH+" & order("SheetNr") & "+ORDERS:D:96A:UN:EAN008'")
        seg += 1

        stream.write("BGM+220+" & order("AuftragsNr") & "+9'")
        seg += 1
        ' The message date is the current local date in format 102 (CCYYMMDD), not a date taken
        ' from the order.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        seg += 1

        ' Only one FTX is written: if the header text contains both keywords, Express wins.
        If order("Texte_Kopftext").ToString.Contains("Express") Then
            stream.write("FTX+DIN+++Express'")
            seg += 1
        ElseIf order("Texte_Kopftext").ToString.Contains("KEIN PALETTENVERSAND") Then
            stream.write("FTX+DIN+++KEIN PALETTENVERSAND'")
            seg += 1
        End If

        ' With profile code 1048 the UC party is built from the header text with qualifier ZZZ
        ' instead of from the customer GLN.
        If selectedProfile.SpecialCode.Contains("1048") Then
            stream.write("NAD+UC+::ZZZ" & GetAdressausVorbem(order("Texte_Kopftext")) & "'")
        Else
            stream.write("NAD+UC+" & KundenGLN & "::9" & GetAdress(KundenGLN, "FK_Kunde", False) & "'")
        End If

        ' And does not short-circuit, so szUserdefined3 is read even when the profile lacks code
        ' 1048.
        If selectedProfile.SpecialCode.Contains("1048") And String.IsNullOrEmpty(order("szUserdefined3")) = False Then
            stream.write("RFF+CR:" & order("szUserdefined3") & "'")
            seg += 1
        End If
        ' This increment counts the NAD+UC segment written above, whichever branch produced it.
        seg += 1

        stream.write("NAD+BY+" & KundenGLN & "::9" & GetAdress(KundenGLN, "FK_Kunde", False) & "'")
        seg += 1

        If String.IsNullOrEmpty(order("Anschrift_Ansprech")) = False Then
            stream.write(MultiLineTrimText("CTA+OC+:", order("Anschrift_Ansprech"), "'", seg))
        End If

        stream.write("NAD+IV+" & KundenGLN & "::9" & GetAdress(KundenGLN, "FK_Kunde", False) & "'")
        seg += 1

        ' The supplier party is mandatory: without it the message is abandoned and False is
        ' returned.
        If String.IsNullOrEmpty(FilialGLN) = False Then
            stream.write("NAD+SU+" & FilialGLN & "::9" & GetAdress(FilialGLN, "FK_Lieferant", False) & "'")
            seg += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("NAD+DP+" & KundenGLN & "::9" & GetAdress(KundenGLN, "FK_Kunde", False) & "'")
        seg += 1

        If String.IsNullOrEmpty(EUID) = False Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'")
            seg += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If String.IsNullOrEmpty(steuerNr) = False Then
            stream.write("RFF+FC:" & steuerNr & "'")
            seg += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("CUX+2:EUR:9'")
        seg += 1

        Dim i As Integer = 1
        For Each article As DataRow In orderitems.Rows
            ' The EAN source comes from the rw setting: the main barcode, one of six user-defined
            ' article fields (the field number is the second setting value), the article number
            ' itself, or none.
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & article("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & article("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case 7
                    ' Example: ' 12-345 ' becomes '12345'.
                    EAN = Replace(article("ArtikelNr").ToString.Trim, "-", "")
                Case Else
                    EAN = ""
            End Select

            ' The position comes either from the order file (szPosNr) or from the counter i, which
            ' starts at 1 and counts every item row. The RFF+ON below makes the same choice. With
            ' an EAN the segment reads LIN+3++<EAN>:EN', without one just LIN+3'.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & article("szPosNr") & IIf(String.IsNullOrEmpty(EAN), "'", "++" & EAN & ":EN'"))
            Else
                stream.write("LIN+" & i & IIf(String.IsNullOrEmpty(EAN), "'", "++" & EAN & ":EN'"))
            End If

            seg += 1

            If String.IsNullOrEmpty(EAN) AndAlso Not String.IsNullOrEmpty(article("ArtikelNr")) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & article("ArtikelNr"), "", frmTransferImport.LogIcons.Info)
            End If

            ' The supplier article number (PIA+5) comes from FK_ArtikelBezugsQ for this article
            ' and the order's supplier, with quotes doubled for the SQL literal. Without a match
            ' only an info message is logged.
            If lc.CheckExistance("SELECT * FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & article("ArtikelNr").ToString.Replace("'", "''") & "' AND LieferantenNr = '" & order("LieferantenNr").ToString.Replace("'", "''") & "'") = True Then
                stream.write("PIA+5+" & lc.GetValue("SELECT BestellNr FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & article("ArtikelNr").ToString.Replace("'", "''") & "' AND LieferantenNr = '" & order("LieferantenNr").ToString.Replace("'", "''") & "'") & ":SA'")
                seg += 1
            Else
                RaiseEvent Message("Artikel " & article("ArtikelNr") & ", keine Lieferantenartikelnummer angegeben", "", frmTransferImport.LogIcons.Info)
            End If

            stream.write("PIA+1+" & article("ArtikelNr") & ":BP'")
            seg += 1

            stream.write(MultiLineTrimText("IMD+A++:::", article("Artikel_Bezeichnung"), "'", seg))

            ' ToString follows the current culture, so a decimal comma is turned into a dot, e.g.
            ' 2,5 becomes 2.5.
            stream.write("QTY+21:" & article("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            seg += 1
            ' Unit price is the net line sum after discount divided by the quantity, rounded to 2
            ' places with Math.Round's default midpoint-to-even rule: 25 / 4 gives 6.25, and 0.125
            ' becomes 0.12.
            stream.write("PRI+AAA:" & Math.Round(article("Summen_netto_nach_Aufrab") / article("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            seg += 1

            ' The order reference is repeated per line as BestellNr:position and is left out
            ' entirely when BestellNr is empty.
            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("RFF+ON:" & order("BestellNr") & ":" & article("szPosNr") & "'")
                Else
                    stream.write("RFF+ON:" & order("BestellNr") & ":" & i & "'")
                End If
                seg += 1
            End If
            i += 1
        Next

        stream.write("UNS+S'")
        seg += 1

        ' seg + 1 is computed before the concatenation, so UNT counts UNH through UNS plus itself;
        ' for example, 20 counted segments give UNT+21.
        stream.write("UNT+" & seg + 1 & "+" & order("SheetNr") & "'")
        Return True
    End Function
    ''' <summary>
    ''' Scans upwards from the last line until a 'Lieferadresse:' or 'Lieferadresse?:' line. From
    ''' the bottom it expects a line that is exactly DE, then a 'PLZ Ort' line, a name line and a
    ''' company line. Further lines above are appended to Firma without a separator, and a line
    ''' containing 'GLN ' supplies the GLN. Returns "" if Firma, Name, PLZ or Ort stays empty.
    ''' </summary>
    Private Function GetAdressFromKopftext(src As String, Optional Umlautetausch As Boolean = False, Optional AlternativGLN As String = "") As String
        Dim Firma As String = "", Name As String = "", PLZ As String = "", Ort As String = "", Land As String = "", GLN As String = ""
        ' Split uses CRLF, so text with LF-only line breaks stays a single line.
        Dim lines() As String = Split(src, vbNewLine)
        For i As Integer = lines.Count - 1 To 0 Step -1
            lines(i) = lines(i).ToString.Trim
            If lines(i) = "Lieferadresse?:" Or lines(i) = "Lieferadresse:" Then
                Exit For
            End If
            ' Only a line equal to DE (in any case) sets the country. Any other country leaves
            ' Land empty, so PLZ and Ort are never filled and the result is "".
            If lines(i).ToUpper = "DE" And String.IsNullOrEmpty(Land) Then
                Land = UmlauteTauschen(lines(i).ToUpper, Umlautetausch)
            ElseIf String.IsNullOrEmpty(PLZ) And String.IsNullOrEmpty(Ort) And String.IsNullOrEmpty(Land) = False Then
                Dim words() As String = Split(lines(i), " ", 2)
                If IsNumeric(words(0)) Then
                    PLZ = UmlauteTauschen(words(0), Umlautetausch)
                    If words.Length > 1 Then Ort = UmlauteTauschen(words(1), Umlautetausch)
                Else
                    Return ""
                End If
            ElseIf String.IsNullOrEmpty(Name) And String.IsNullOrEmpty(PLZ) = False And String.IsNullOrEmpty(Ort) = False Then
                Name = UmlauteTauschen(lines(i), Umlautetausch)
            ElseIf String.IsNullOrEmpty(Firma) And String.IsNullOrEmpty(Name) = False Then
                Firma = UmlauteTauschen(lines(i), Umlautetausch)
            ElseIf String.IsNullOrEmpty(Firma) = False And lines(i).Contains("GLN") = False Then
                Firma &= UmlauteTauschen(lines(i), Umlautetausch)
            ElseIf String.IsNullOrEmpty(GLN) And lines(i).Contains("GLN ") Then
                GLN = lines(i).Replace("GLN ", "").Trim
            End If
        Next
        ' Example: the lines 'Lieferadresse:', 'Muster GmbH', 'Lager 2', '12345 Musterstadt', 'DE'
        ' with no GLN and no AlternativGLN yield ++Muster GmbH+Lager 2+Musterstadt++12345+DE,
        ' apart from whatever TrimTextlength does to each value.
        If String.IsNullOrEmpty(Firma) Or String.IsNullOrEmpty(Name) Or String.IsNullOrEmpty(Ort) Or String.IsNullOrEmpty(PLZ) Then
            Return ""
        End If
        If String.IsNullOrEmpty(GLN) Then GLN = AlternativGLN
        ' The party id qualifier follows the GLN length: an empty GLN gives '++...', 13 characters
        ' give 'GLN::9++...', and any other length gives 'GLN::ZZZ++...'. Name fills the street
        ' element, and the country is always DE.
        If String.IsNullOrEmpty(GLN) Then
            Return GLN & "++" & TrimTextlength(Firma, 35, 3, "") & "+" & TrimTextlength(Name, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(PLZ, 17, 1, "") & "+DE"
        ElseIf GLN.Length = 13 Then
            Return GLN & "::9++" & TrimTextlength(Firma, 35, 3, "") & "+" & TrimTextlength(Name, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(PLZ, 17, 1, "") & "+DE"
        Else
            Return GLN & "::ZZZ++" & TrimTextlength(Firma, 35, 3, "") & "+" & TrimTextlength(Name, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(PLZ, 17, 1, "") & "+DE"
        End If
    End Function
    ''' <summary>
    ''' Tries the words of src from last to first. For each word, an address of customer KundenNr
    ''' whose city equals the word wins; otherwise any customer whose delivery city equals it is
    ''' used. The first hit is returned. If no word matches, the function returns the default of
    ''' IPlugin.Address. Each lookup runs the same query twice, once to test and once to fetch.
    ''' </summary>
    Private Function GetAdressFromKopftext1084(KundenNr As String, src As String) As IPlugin.Address
        ' Splitting on single spaces means multi-word city names cannot match. A double space
        ' yields an empty word, which is compared against ''.
        Dim words() As String = Split(src, " ")
        For i As Integer = words.Count - 1 To 0 Step -1
            If lc.CheckExistance("SELECT * FROM FK_Kunde k, FK_Anschrift a WHERE k.SheetNr = a.lID AND k.KundenNr = '" & Replace(KundenNr, "'", "''") & "' AND a.Anschrift_Ort = '" & words(i).Trim.Replace("'", "''") & "'") Then
                Dim nReturn As DataRow = FixRow(lc.GetRow("SELECT * FROM FK_Kunde k, FK_Anschrift a WHERE k.SheetNr = a.lID AND k.KundenNr = '" & Replace(KundenNr, "'", "''") & "' AND a.Anschrift_Ort = '" & words(i).Trim.Replace("'", "''") & "'"))
                Return New IPlugin.Address() With {.Ansprech = nReturn("Anschrift_Ansprech"),
                           .City = nReturn("Anschrift_Ort"),
                           .Company = nReturn("Anschrift_Firma"),
                           .Country = nReturn("Anschrift_Land"),
                           .eMail = nReturn("Anschrift_Email"),
                           .eMail2 = nReturn("Anschrift_Email2"),
                           .FirstName = nReturn("Anschrift_Vorname"),
                           .LastName = nReturn("Anschrift_Name"),
                           .MiddleName = nReturn("Anschrift_Zusatz"),
                           .Mobil = nReturn("Anschrift_MobilTel"),
                           .PostCode = nReturn("Anschrift_Plz"),
                           .Street = nReturn("Anschrift_Strasse") & " " & nReturn("Anschrift_HausNr"),
                           .Telefax = nReturn("Anschrift_Fax"),
                           .Telephone = nReturn("Anschrift_Tel1"),
                           .Telephone2 = nReturn("Anschrift_Tel2"),
                           .Telephone3 = nReturn("Anschrift_Tel3"),
                           .Title = nReturn("Anschrift_Anrede"),
                           .Web = nReturn("Anschrift_Web")}
            ElseIf lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Liefer_Ort = '" & words(i).Trim.Replace("'", "''") & "'") Then
                Dim nReturn As DataRow = FixRow(lc.GetRow("SELECT * FROM FK_Kunde WHERE Liefer_Ort = '" & words(i).Trim.Replace("'", "''") & "'"))
                Return New IPlugin.Address() With {.Ansprech = nReturn("Liefer_Ansprech"),
                            .City = nReturn("Liefer_Ort"),
                            .Company = nReturn("Liefer_Firma"),
                            .Country = nReturn("Liefer_Land"),
                            .eMail = nReturn("Liefer_Email"),
                            .FirstName = nReturn("Liefer_Vorname"),
                            .LastName = nReturn("Liefer_Name"),
                            .MiddleName = nReturn("Liefer_Zusatz"),
                            .PostCode = nReturn("Liefer_Plz"),
                            .Street = nReturn("Liefer_Strasse") & " " & nReturn("Liefer_HausNr"),
                            .Telefax = nReturn("Liefer_Fax"),
                            .Telephone = nReturn("Liefer_Tel1"),
                            .Telephone2 = nReturn("Liefer_Tel2"),
                            .Telephone3 = nReturn("Liefer_Tel3"),
                            .Title = nReturn("Liefer_Anrede"),
                            .Web = nReturn("Liefer_Web")}
            End If
        Next
    End Function

End Class
