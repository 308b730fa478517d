' Builds an EANCOM ORDRSP order response for one order and writes it, segment by segment, to the
' shared stream. It first looks up the tax identifiers and party GLNs. It then writes, in this
' order, the interchange and message headers, the party and reference segments, one block of
' segments per order item, and the summary and trailer segments. A running segment count feeds the
' UNT trailer, so each segment written between UNH and UNT has to be counted. A missing required
' GLN or article code makes the function return False before any trailer is written.
Imports Renci.SshNet
Imports System.IO
Imports Sap.Data.SQLAnywhere
Imports System.Net.Mail
Imports System.Math
Imports System.Drawing.Printing
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports LexCom

Partial Public Class EDI

    Private Function WriteResponse(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean

        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim gln As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNSender As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnung As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Unlike the other lookups, this one passes the goods-recipient GLN as its last argument.
        Dim GLNEnd As String = GetGLN(order, RG, GLNTyp.Warenendempf, gln)
        Dim glnkäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Counts segments from UNH onward; UNB and UNZ are never counted.
        Dim count As Integer = 0
        Dim pos As Integer
        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            ' When the profile enables it and the configured user-defined field is filled, that
            ' field's value replaces the invoice GLN as the interchange recipient. SheetNr + 1 is
            ' the interchange reference and must match the one written in UNZ.
            stream.write("UNB+UNOC:3+" & GLNSender & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
        Else
            If Not String.IsNullOrEmpty(GLNSender) Then
                ' With special code 1003 the UNB is written first, and only then is the buyer GLN
                ' switched to the end recipient, so NAD+BY carries the end-recipient GLN.
                If selectedProfile.SpecialCode.Contains("1003") Then
                    stream.write("UNB+UNOC:3+" & GLNSender & ":14+" & GLNRechnung & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
                    glnkäufer = GLNEnd
                    GLNRechnung = GLNEnd
                Else
                    stream.write("UNB+UNOC:3+" & GLNSender & ":14+" & GLNRechnung & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
                End If

            Else
                ' No UNB is written here, but processing continues until the sender check further
                ' down returns False.
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        stream.write("UNH+" & order("SheetNr") & "+ORDRSP:D:96A:UN:EAN008'")
        count += 1
        stream.write("BGM+231+" & order("SheetNr") & "+9'")
        count += 1
        stream.write("DTM+137:" + Now.ToString("yyyyMMdd") + ":102'")
        count += 1

        If Not String.IsNullOrEmpty(glnkäufer) Then
            ' An empty buyer GLN just skips NAD+BY; any length other than 13 characters aborts.
            If glnkäufer.Length = 13 Then
                stream.write("NAD+BY+" & glnkäufer & "::9" & GetAdress(glnkäufer, "FK_Kunde", False) & "'")
                count += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(GLNSender) Then
            stream.write("NAD+SU+" & GLNSender & "::9" & GetAdress(GLNSender, "FK_Kunde", False) & "'")
            count += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' A missing VAT ID or tax number only logs an error, and the segment is left out.
        If Not String.IsNullOrEmpty(EUID) Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'")
            count += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            count += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("CUX+1:EUR:9'")
        count += 1

        pos = 1
        Dim artnr As String

        For Each item As DataRow In orderitems.Rows
            ' The setting chooses the article code. "0" uses the main barcode, "1" to "6" use the
            ' user-defined field named by the second setting, and anything else uses the article
            ' number without hyphens, so "AB-12-3" becomes "AB123".
            Dim eanSource As String = rw.Read("EAN", 0, "")

            If eanSource = "0" Then
                artnr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                artnr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                artnr = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End If

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & item("szPosNr") & "++" & artnr & ":EN'")
            Else
                stream.write("LIN+" & pos & "++" & artnr & ":EN'")
            End If


            count += 1
            If String.IsNullOrEmpty(artnr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & item("ArtikelNr") & ":SA'")

            count += 1

            ' The current count is handed to MultiLineTrimText, and no increment follows here,
            ' unlike every other segment.
            stream.write(MultiLineTrimText("IMD+A++:::", item("Artikel_Bezeichnung"), "'", count))

            ' Decimal commas are turned into points, so "2,5" becomes "2.5".
            stream.write("QTY+21:" & item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")

            count += 1


            ' Every line gets the order-level delivery date.
            stream.write("DTM+2:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
            count += 1

            ' Unit price is the discounted net line total divided by quantity, rounded to two
            ' places: 100 / 3 gives 33.33.
            stream.write("PRI+AAA:" & Round(item("Summen_netto_nach_Aufrab") / item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")

            count += 1


            ' Always uses the running pos, even when LIN took its number from szPosNr.
            stream.write("RFF+ON:" & order("AuftragsNr") & ":" & pos & "'")

            count += 1


            pos += 1
        Next

        stream.write("UNS+S'")
        count += 1

        ' Order total is the net main sum minus the condition discount: 500 - 25 gives 475.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")

        count += 1

        ' pos starts at 1 and rises after each item, so pos - 1 is the number of line items.
        stream.write("CNT+2:" & pos - 1 & "'")

        count += 1

        ' The +1 counts UNT itself, and SheetNr repeats the UNH reference.
        stream.write("UNT+" & count + 1 & "+" & order("SheetNr") & "'")

        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function
End Class
