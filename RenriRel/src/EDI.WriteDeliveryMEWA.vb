' Builds an EANCOM DESADV despatch advice for one order and writes it segment by segment to the
' shared stream. It opens with UNB/UNH, then adds header references and the party NAD segments.
' Each order item adds an LIN/PIA/IMD/QTY group with optional delivery-date and order references,
' and the message closes with UNS/CNT/UNT/UNZ. A running segment counter feeds the UNT count.
' Missing mandatory party GLNs or an empty item code end the method with False, which can leave a
' partly written message in the stream.
Partial Public Class EDI

    Private Function WriteDeliveryMEWA(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean

        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EU_UST_IDNr As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLN_Warenempfänger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLN_Warenendempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempfänger)
        Dim GLN_Käufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim counter As Integer = 0

        ' An empty own GLN is only logged here and UNB is skipped; the NAD+SU check below is what
        ' returns False.
        If String.IsNullOrEmpty(GLN_Eigene) = False Then
            ' The interchange reference is SheetNr+1, and UNZ repeats it, so the two must stay in
            ' step.
            stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempfänger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' UNH is the first segment counted toward the UNT total.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:96A:UN:EAN008'")
        counter += 1

        stream.write("BGM+351+" & order("AuftragsNr") & "+9'")
        counter += 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        counter += 1

        If String.IsNullOrEmpty(GLN_Eigene) = False Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
            counter += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If String.IsNullOrEmpty(EU_UST_IDNr) = False Then
            stream.write("RFF+VA:" & EU_UST_IDNr.Replace(" ", "") & "'")
            counter += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If String.IsNullOrEmpty(steuerNr) = False Then
            stream.write("RFF+FC:" & steuerNr & "'")
            counter += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("RFF+DQ:" & order("AuftragsNr") & "'")    ' Delivery Note Number
        counter += 1

        ' Thirteen characters is the GLN length; any other length stops the message.
        If GLN_Rechnungsempfänger.Length = 13 Then
            stream.write("NAD+BY+" & GLN_Rechnungsempfänger & "::9" & GetAdress(GLN_Rechnungsempfänger, "FK_Kunde", False) & "'")
            counter += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If GLN_Warenempfänger.Length = 13 Then
            stream.write("NAD+DP+" & GLN_Warenempfänger & "::9" & GetAdress(GLN_Warenempfänger, "FK_Kunde", False) & "'")
            counter += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' The end-consignee lookup already defaults to the consignee GLN. If it still comes back
        ' empty, the consignee is used here. A wrong-length value is only logged, and no NAD+UC is
        ' written.
        If String.IsNullOrEmpty(GLN_Warenendempfänger) = False Then
            If GLN_Warenendempfänger.Length = 13 Then
                stream.write("NAD+UC+" & GLN_Warenendempfänger & "::9" & GetAdress(GLN_Warenendempfänger, "FK_Kunde", False) & "'")
                counter += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        Else
            If GLN_Warenempfänger.Length = 13 Then
                stream.write("NAD+UC+" & GLN_Warenempfänger & "::9" & GetAdress(GLN_Warenempfänger, "FK_Kunde", False) & "'")
                counter += 1
            End If
        End If

        stream.write("CPS+1'") ' Paketnummer
        counter += 1

        Dim ArtNr As String
        Dim PosNr As Integer = 1

        For Each Item As DataRow In orderitems.Rows

            ' The value from rw.Read picks the item-code source. For AS1–AS6, the second value it
            ' reads is appended to the column name szUserdefined.
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ' Quotes in the article number are doubled so the SQL literal stays intact.
                    ArtNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ArtNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ' With no EAN source, the article number is trimmed and its dashes are
                    ' removed, so "12-345" becomes "12345".
                    ArtNr = Replace(Item("ArtikelNr").ToString.Trim, "-", "")
            End Select

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & Item("szPosNr") & "++" & ArtNr & ":EN'")
            Else
                stream.write("LIN+" & PosNr & "++" & ArtNr & ":EN'")
            End If

            counter += 1

            ' The LIN segment has already been written when an empty code returns False.
            If String.IsNullOrEmpty(ArtNr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, " & Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & Item("ArtikelNr").ToString.Replace("-", "") & ":SA'")
            counter += 1

            ' counter is handed to the helper and is not incremented on this line.
            stream.write(MultiLineTrimText("IMD+A++:::", Item("Artikel_Bezeichnung"), "'", counter))

            ' A comma decimal becomes a dot, so "2,5" is written as "2.5".
            stream.write("QTY+21:" & Item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            counter += 1

            ' Liefertermin
            Try
                ' The variant with a trailing space is tested first. Offsets 15 and 14 are the
                ' marker lengths, and the ten characters after the last marker are parsed as the
                ' date.
                If Item("PosText").ToString.Contains("Liefertermin?: ") Then
                    Dim liefertermin As String = Item("PosText").ToString.Substring(Item("PosTExt").ToString.LastIndexOf("Liefertermin?: ") + 15, 10)
                    stream.write("DTM+2:" & CDate(liefertermin).ToString("yyyyMMdd") & ":102'")
                    counter += 1
                ElseIf Item("PosText").ToString.Contains("Liefertermin?:") Then
                    Dim liefertermin As String = Item("PosText").ToString.Substring(Item("PosTExt").ToString.LastIndexOf("Liefertermin?:") + 14, 10)
                    stream.write("DTM+2:" & CDate(liefertermin).ToString("yyyyMMdd") & ":102'")
                    counter += 1
                End If
            Catch ex As Exception
                RaiseEvent Message(ex.Message & ", Artikel: " & Item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
            End Try

            If String.IsNullOrEmpty(order("BestellNr")) = False Then
                stream.write("RFF+ON:" & order("BestellNr") & ":" & Item("szPosNr") & "'") ' Kaufmännische Bestellnummer
                counter += 1
            End If

            stream.write("RFF+CN:Spedition'")  ' Konsolidierte Sendung
            counter += 1

            PosNr += 1
        Next

        stream.write("UNS+S'")
        counter += 1

        ' PosNr starts at 1 and rises once per item, so PosNr−1 is the item count; an empty table
        ' gives CNT+2:0.
        stream.write("CNT+2:" & PosNr - 1 & "'")
        counter += 1

        ' UNT counts itself, so counter+1 is written; for example, counter 18 gives UNT+19. The
        ' message reference must match the one in UNH.
        stream.write("UNT+" & counter + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
