' Writes one purchase order as an EDIFACT ORDERS message (EANCOM D96A) into the shared stream,
' segment by segment. Party codes are resolved through GetGLN, address detail comes from
' GetAdress, and master data is read with SQL through Main.lc. segmentCount counts the segments
' after the interchange header so that the UNT trailer can report the message length. The active
' profile's SpecialCode values and flags pick between alternative header, party and position
' variants.
Imports System.Data.SqlClient
Imports Sap.Data.SQLAnywhere
Imports LexCom
Imports System.IO
Imports Renci.SshNet

Partial Public Class EDI

#Region "Variables"
#End Region

#Region "Order (ORDR)"
    ''' <summary>
    ''' Returns False only when no supplier code can be resolved. Every other missing value raises a
    ''' Message event and skips the affected segment, so the message is still produced.
    ''' </summary>
    Private Function WriteORDR(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim steuerNr As String = Main.lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim eigeneUstID As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        ' The own code fills the sender slot in UNB and also the UC, BY, IV and DP parties below.
        Dim Empfängercode As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim Lieferantencode As String
        ' With special code 1050 the supplier slot takes the invoice-recipient code instead of the
        ' supplier code.
        If Main.selectedProfile.SpecialCode.Contains("1050") Then
            Lieferantencode = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Else
            Lieferantencode = GetGLN(order, RG, GLNTyp.Lieferant, "")
        End If

        ' Unlike the other own-code lookups, this one passes Empfängercode as the fourth argument.
        Dim Orderendcode As String = GetGLN(order, RG, GLNTyp.Eigene, Empfängercode)
        Dim eigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")

        Dim EANCode As String
        Dim segmentCount As Integer = 0

        ' When the profile flag is set and the chosen user-defined order field is filled, that
        ' field becomes the UNB recipient in place of Lieferantencode.
        If Main.selectedProfile.OrderAbsenderEDIChk = True And Not String.IsNullOrEmpty(order("szUserdefined" & Main.selectedProfile.OrderAbsenderEDIFF)) Then
            ' The interchange reference is SheetNr + 1, and UNZ repeats it. For example, SheetNr 5
            ' gives UNH reference 5 but UNB/UNZ reference 6.
            stream.write("UNB+UNOC:3+" & Empfängercode & ":14+" & order("szUserdefined" & Main.selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDERS+++EANCOM'")
        Else

            If String.IsNullOrEmpty(Empfängercode) = False Then
                If Main.selectedProfile.SpecialCode.Contains("1003") = True Then
                    stream.write("UNB+UNOC:3+" & Empfängercode & ":14+" & Lieferantencode & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDERS+++EANCOM'")
                    ' Under special code 1003, the code written to UNB stays the supplier code,
                    ' but NAD+SU further down uses Orderendcode.
                    Lieferantencode = Orderendcode
                Else
                    stream.write("UNB+UNOC:3+" & Empfängercode & ":14+" & Lieferantencode & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDERS+++EANCOM'")
                End If
            Else
                ' Only an event is raised here, so the message body is still written without a UNB
                ' header.
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        ' UNH is the first counted segment. UNB is never added to segmentCount.
        stream.write("UNH+" & order("SheetNr") & "+ORDERS:D:96A:UN:EAN008'") : segmentCount += 1
        stream.write("BGM+220+" & order("AuftragsNr") & "+9'") : segmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") : segmentCount += 1


        ' A delivery date before the year 2020 leaves out DTM+2 and only logs an error.
        If order("tsLieferTermin") IsNot Nothing AndAlso CDate(order("tsLieferTermin")).Year >= 2020 Then
            stream.write("DTM+2:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
        Else
            RaiseEvent Message("Auftrag " & order("AuftragsNr") & " Liefertermin Fehler. kann nicht mit exportiert werden", "", frmTransferImport.LogIcons.Error)
        End If


        ' Express is tested first, so a header text that contains both phrases yields only the
        ' Express FTX.
        If order("Texte_Kopftext").ToString.Contains("Express") = True Then
            stream.write("FTX+DIN+++Express'") : segmentCount += 1
        ElseIf order("Texte_Kopftext").ToString.Contains("KEIN PALETTENVERSAND") = True Then
            stream.write("FTX+DIN+++KEIN PALETTENVERSAND'") : segmentCount += 1
        End If

        ' Special code 1048 takes the UC address from the header text instead of the own code.
        If Main.selectedProfile.SpecialCode.Contains("1048") Then
            stream.write("NAD+UC+::ZZZ" & GetAdressausVorbem(CStr(order("Texte_Kopftext"))) & "'") : segmentCount += 1
        Else
            stream.write("NAD+UC+" & Empfängercode & "::9" & GetAdress(Empfängercode, "FK_Kunde", False) & "'") : segmentCount += 1
        End If
        If Main.selectedProfile.SpecialCode.Contains("1048") And Not String.IsNullOrEmpty(order("szUserdefined3")) Then
            stream.write("RFF+CR:" & order("szUserdefined3") & "'") : segmentCount += 1
        End If

        stream.write("NAD+BY+" & Empfängercode & "::9" & GetAdress(Empfängercode, "FK_Kunde", False) & "'") : segmentCount += 1
        If Not String.IsNullOrEmpty(order("Anschrift_Ansprech")) Then
            stream.write(MultiLineTrimText("CTA+OC+:", order("Anschrift_Ansprech"), "'", segmentCount))
        End If

        stream.write("NAD+IV+" & Empfängercode & "::9" & GetAdress(Empfängercode, "FK_Kunde", False) & "'") : segmentCount += 1
        If String.IsNullOrEmpty(Lieferantencode) = False Then
            ' The supplier's address is looked up in the supplier table, while every other NAD
            ' uses the customer table.
            stream.write("NAD+SU+" & Lieferantencode & "::9" & GetAdress(Lieferantencode, "FK_Lieferant", False) & "'") : segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            ' Leaving here ends the method before the UNS, UNT and UNZ segments are written.
            Return False
        End If


        stream.write("NAD+DP+" & Empfängercode & "::9" & GetAdress(Empfängercode, "FK_Kunde", False) & "'") : segmentCount += 1

        If String.IsNullOrEmpty(eigeneUstID) = False Then
            stream.write("RFF+VA:" & eigeneUstID.Replace(" ", "") & "'") : segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        If String.IsNullOrEmpty(steuerNr) = False Then
            stream.write("RFF+FC:" & steuerNr & "'") : segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("CUX+2:EUR:9'") : segmentCount += 1

        Dim rowCount As Integer = 1
        For Each row As DataRow In orderitems.Rows

            ' Setting 0 of "EAN" selects where the barcode comes from. For the AS1–AS6 cases,
            ' setting 1 gives the number of the user-defined article column to read.
            Select Case Main.rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    EANCode = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    EANCode = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case 7
                    ' Case 7 strips hyphens from the article number, so "400-123-45" becomes
                    ' "40012345".
                    EANCode = Replace(row("ArtikelNr").ToString.Trim, "-", "")
                Case Else
                    EANCode = ""
            End Select

            If Main.selectedProfile.ItemPosNrAusDatei = True Then
                ' An empty EAN gives a bare "LIN+n'". Otherwise the segment reads
                ' "LIN+n++<EAN>:EN'".
                stream.write("LIN+" & row("szPosNr") & IIf(String.IsNullOrEmpty(EANCode), "'", "++" & EANCode & ":EN'"))
            Else
                stream.write("LIN+" & rowCount & IIf(String.IsNullOrEmpty(EANCode), "'", "++" & EANCode & ":EN'"))
            End If
            segmentCount += 1

            If String.IsNullOrEmpty(EANCode) Then
                If Not String.IsNullOrEmpty(row("ArtikelNr")) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & row("ArtikelNr"), "", frmTransferImport.LogIcons.Info)
                End If
            End If

            ' The supplier's own article number comes from the source row that matches both the
            ' article and the order's LieferantenNr. Single quotes are doubled for the SQL
            ' literal.
            If Main.lc.CheckExistance("SELECT * FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "' AND LieferantenNr = '" & order("LieferantenNr").ToString.Replace("'", "''") & "'") = True Then
                stream.write("PIA+5+" & Main.lc.GetValue("SELECT BestellNr FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "' AND LieferantenNr = '" & order("LieferantenNr").ToString.Replace("'", "''") & "'") & ":SA'") : segmentCount += 1
            Else
                RaiseEvent Message("Artikel " & row("ArtikelNr") & ", keine Lieferantenartikelnummer angegeben", "", frmTransferImport.LogIcons.Info)
            End If

            stream.write("PIA+1+" & row("ArtikelNr") & ":BP'") : segmentCount += 1
            stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", segmentCount))
            ' The decimal comma is replaced with a dot because EDIFACT expects a point as the
            ' decimal mark.
            stream.write("QTY+21:" & row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'") : segmentCount += 1
            ' Unit price is the net line total after discount divided by the quantity, rounded to
            ' 2 places. For example, 25.00 / 3 gives 8.33.
            stream.write("PRI+AAA:" & Math.Round((row("Summen_netto_nach_Aufrab") / row("Artikel_Menge")), 2).ToString.Replace(",", ".") & ":::1:PCE'") : segmentCount += 1
            ' Each line refers back to the order number together with the same position number
            ' used in its LIN.
            If String.IsNullOrEmpty(order("BestellNr")) = False Then
                If Main.selectedProfile.ItemPosNrAusDatei = True Then
                    stream.write("RFF+ON:" & order("BestellNr") & ":" & row("szPosNr") & "'") : segmentCount += 1
                Else
                    stream.write("RFF+ON:" & order("BestellNr") & ":" & rowCount & "'") : segmentCount += 1
                End If
            End If

            ' rowCount counts every item row, so positions run 1, 2, 3 even when no EAN was found.
            rowCount += 1
        Next

        stream.write("UNS+S'") : segmentCount += 1
        ' The +1 counts the UNT segment itself, as EDIFACT requires.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' The 1 states that the interchange holds one message.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True
    End Function
#End Region

End Class
