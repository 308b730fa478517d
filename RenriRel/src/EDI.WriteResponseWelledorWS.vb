' Builds an EANCOM ORDRSP order response for one order by writing EDIFACT segments to the shared
' stream: the interchange and message header, then LIN/PIA/IMD/QTY/DTM/PRI segments for each item,
' then the summary and trailers. A running counter records the segments written from UNH onward,
' so that UNT can report the message's segment count. GetGLN supplies the party GLNs, and
' selectedProfile settings choose the interchange recipient, the item position numbering and the
' EAN source. A validation failure raises the Message event and returns False, and segments
' already written stay in the stream.
Imports System.IO
Imports RenriRel.frmTransferImport
Imports Renci.SshNet
Imports RestSharp
Imports SytatiaCom.ModCom
Imports SytatiaLic
Imports SytatiaPM
Imports System.Web

Partial Public Class EDI

#Region "EDI WRITE BRAIN"

    ''' <summary>
    ''' Returns True only after UNZ is written, and returns False when the buyer GLN is not 13
    ''' characters long, the own GLN is empty, or an item has no EAN.
    ''' </summary>
    Private Function WriteResponseWelledorWS(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean


        Dim szSteuernr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim szEuID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLNWarenempfänger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' If no end recipient GLN is found, the goods recipient GLN passed as the fallback is used
        ' instead.
        Dim GLNWarenendempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNWarenempfänger)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim counter As Integer = 0

        ' The buyer NAD segment is built from the invoice recipient's GLN, and special code 1101
        ' below replaces it with the end recipient's GLN.
        GLNKäufer = GLNRechnungsempfänger

        'SEITEN KOPF ------------------------

        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            ' The interchange reference is SheetNr + 1, and UNZ repeats it. UNB is not added to
            ' counter because UNT counts only the segments from UNH to UNT.
            stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSPWS+++EANCOM+1'")
        ElseIf Not String.IsNullOrEmpty(GLNEigene) Then
            If selectedProfile.SpecialCode.Contains("1101") Then
                stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsempfänger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSPWS+++EANCOM+1'")
                GLNKäufer = GLNWarenendempfänger
                GLNRechnungsempfänger = GLNWarenendempfänger
            Else
                stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsempfänger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSPWS+++EANCOM+1'")
            End If
        Else
            ' No UNB is written here but execution goes on; the own-GLN check before NAD+SU then
            ' returns False.
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If

        stream.write("UNH+" & order("SheetNr") & "+ORDRSP:D:01B:UN:EAN009'")
        counter += 1

        stream.write("BGM+231+" & order("AuftragsNr") & "+9'")
        counter += 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMddHHmmss") & ":204'")
        counter += 1

        stream.write("RFF+ON:" & order("BestellNr") & "'")
        counter += 1

        stream.write("RFF+ZZZ:DE'")
        counter += 1

        'Warenendempfänger
        If Not String.IsNullOrEmpty(GLNKäufer) Then
            ' An empty buyer GLN skips NAD+BY without an error, but a GLN that is present must
            ' have exactly 13 characters.
            If GLNKäufer.Length = 13 Then
                stream.write("NAD+BY+" & GLNKäufer & "::9'")
                counter += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", LogIcons.Error)
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(GLNEigene) Then
            stream.write("NAD+SU+" & GLNEigene & "::9'")
            counter += 1
            stream.write("RFF+YC1:822122'")
            counter += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", LogIcons.Error)
            Return False
        End If

        stream.write("CUX+2:EUR'")
        counter += 1

        'SEITEN FÜSZE  ------------------

        Dim posnr As Integer = 1
        Dim EanCustomNr As String

        For Each itemRow As DataRow In orderitems.Rows

            Dim eanSource As String
            ' EAN source setting "0" reads the article's main barcode, "1" to "6" read the
            ' user-defined article field named by EAN setting index 1, and any other value uses
            ' the article number with its hyphens removed.
            eanSource = Main.rw.Read("EAN", 0, "")

            'feste Ean Nr durch Feldauswahl
            If eanSource = CStr(0) Then
                EanCustomNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Replace(itemRow("ArtikelNr").ToString, "'", "''") & "'")
            ElseIf eanSource = CStr(1) OrElse eanSource = CStr(2) OrElse eanSource = CStr(3) OrElse eanSource = CStr(4) OrElse eanSource = CStr(5) OrElse eanSource = CStr(6) Then
                EanCustomNr = lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Replace(itemRow("ArtikelNr").ToString, "'", "''") & "'")
            Else
                EanCustomNr = Replace(itemRow("ArtikelNr").ToString.Trim, "-", "")
            End If

            If selectedProfile.ItemPosNrAusDatei Then
                ' When the file position equals the running position it is multiplied by ten, so
                ' item 2 with szPosNr 2 gives LIN+20; any other szPosNr is written unchanged.
                If itemRow("szPosNr") = posnr Then
                    stream.write("LIN+" & posnr * 10 & "++" & EanCustomNr & ":SRV'")
                Else
                    stream.write("LIN+" & itemRow("szPosNr") & "++" & EanCustomNr & ":SRV'")
                End If
            Else
                stream.write("LIN+" & posnr & "++" & EanCustomNr & ":SRV'")
            End If
            counter += 1

            ' This check runs after LIN has been written, so an empty EAN leaves a LIN segment
            ' without a code in the stream.
            If String.IsNullOrEmpty(EanCustomNr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & itemRow("ArtikelNr") & ":SA'")
            counter += 1

            ' counter is passed to MultiLineTrimText instead of being incremented here.
            stream.write(MultiLineTrimText("IMD+A++:::", itemRow("Artikel_Bezeichnung"), "'", counter))

            stream.write("QTY+83:" & itemRow("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            counter += 1

            stream.write("DTM+17:20990101:102'")
            counter += 1

            ' Unit price equals the net sum after discount divided by the quantity, rounded to two
            ' places, with a dot as the decimal separator; for example, 25.50 / 3 gives 8.5.
            stream.write("PRI+AAA:" & Math.Round(itemRow("Summen_netto_nach_Aufrab") / itemRow("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            counter += 1

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("RFF+LI:" & itemRow("szPosNr") & "'")
                counter += 1
            End If

            posnr += 1
        Next

        stream.write("UNS+S'")
        counter += 1

        ' The total is the main net sum minus the condition discount.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        counter += 1

        ' posnr starts at 1 and is incremented once per item, so posnr - 1 equals the number of
        ' item rows.
        stream.write("CNT+2:" & posnr - 1 & "'")
        counter += 1

        ' counter + 1 includes UNT itself in the segment count.
        stream.write("UNT+" & counter + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True

    End Function

#End Region

End Class
