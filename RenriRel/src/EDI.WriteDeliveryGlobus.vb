' Builds an EANCOM DESADV despatch advice for one order and writes it segment by segment through
' the shared stream writer. The GLNs for supplier, invoice recipient, delivery party, final
' recipient and buyer are resolved first with GetGLN, then the interchange and message headers,
' dates, party NAD segments and tax references are written. With EDINVE the shipment is split into
' CPS/PAC/GIN packages whose NVE is also added to the position text in the database. Each order
' row then yields one LIN group per package. The counter nr tracks every segment from UNH onward
' so that UNT can report the count, and the function returns False without writing UNT/UNZ as soon
' as mandatory data is missing.
Imports System.Linq
Imports System.IO
Imports System.Net.Mail
Imports LexCom
Imports Renci.SshNet
Imports System.IO.Compression

Partial Public Class EDI

#Region "Lieferschein"

    Private Function WriteDeliveryGlobus(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        ' The tax number is the one stored for the finance office whose type is 'Umsatzsteuer',
        ' with all spaces removed.
        Dim szSTNNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WEGLN = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim Supplier = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim Rechnungsempf = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim Warenendempf = GetGLN(order, RG, GLNTyp.Warenendempf, WEGLN)
        Dim Käufer = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim artnr As String
        Dim nr As Integer = 0

        ' Without a 13-digit own GLN no UNB is written and only a message is raised, but
        ' processing goes on until the supplier check before NAD+SU returns False.
        If Not String.IsNullOrEmpty(Supplier) And Supplier.Length = 13 Then
            ' The interchange reference is SheetNr + 1, the same value the closing UNZ repeats.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & Supplier & ":14+" & Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
                ' In special code 1003 mode the UNB is still addressed to the invoice recipient,
                ' but from here on NAD+BY carries the final recipient's GLN instead.
                Rechnungsempf = Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & Supplier & ":14+" & Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' UNB is not counted in nr because the UNT segment count runs from UNH to UNT.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:96A:UN:EAN008'") : nr += 1
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'") : nr += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") : nr += 1

        ' The delivery date comes from the order's user field chosen in the profile; an invalid
        ' value is only logged and DTM+11 is left out.
        If selectedProfile.DeliveryDateChk Then
            If IsDate(order.Item("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                Dim DeliveryDate As Date = order.Item("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                stream.write("DTM+11:" & DeliveryDate.ToString("yyyyMMdd") & ":102'") : nr += 1
            Else
                RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        Dim DeliveryTerm As Date = order.Item("tsLieferTermin")
        stream.write("DTM+2:" & DeliveryTerm.ToString("yyyyMMdd") & ":102'") : nr += 1

        ' A buyer GLN that is not exactly 13 characters long aborts the message.
        If Rechnungsempf.Length = 13 Then
            stream.write("NAD+BY+" & Rechnungsempf & "::9" & GetAdress(Rechnungsempf, "FK_Kunde", False) & "'") : nr += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If WEGLN.Length = 13 Then
            stream.write("NAD+DP+" & WEGLN & "::9" & GetAdress(WEGLN, "FK_Kunde", False) & "'") : nr += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' The final recipient is optional: an empty value writes nothing, and a wrong length is
        ' only logged.
        If Not String.IsNullOrEmpty(Warenendempf) Then
            If Warenendempf.Length = 13 Then
                stream.write("NAD+UD+" & Warenendempf & "::9" & GetAdress(Warenendempf, "FK_Kunde", False) & "'") : nr += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        ' A free-text NAD+UC is added only when the header text does not already contain the
        ' delivery GLN. Text after the first "Lieferanschrift?:" is split on CRLF, and up to five
        ' lines are joined with ':' until the first empty line. For example, "Lieferanschrift?:
        ' Markt 5", CRLF, "Hauptstr 1", CRLF, CRLF gives "Markt 5:Hauptstr 1". Any exception is
        ' swallowed, so no UC segment is written.
        If Not order.Item("Texte_Kopftext").ToString.Contains(WEGLN) And order.Item("Texte_Kopftext").ToString.Contains("Lieferanschrift?:") Then
            Try
                Dim ship2 As String() = Split(Split(order("Texte_Kopftext"), "Lieferanschrift?:")(1).Trim, vbCrLf)
                Dim shipToText As String = String.Empty
                For i As Integer = 0 To Math.Min(ship2.Count - 1, 4)
                    If String.IsNullOrEmpty(ship2(i)) Then Exit For
                    If Not String.IsNullOrEmpty(shipToText) Then shipToText += ":"
                    shipToText += ship2(i)
                Next
                stream.write("NAD+UC+++" & shipToText & "'") : nr += 1
            Catch ex As Exception

            End Try
        ElseIf order.Item("Texte_Kopftext").ToString.Contains("Warenempfänger?:") Then
            Try
                Dim ship2 As String = Split(Split(order("Texte_Kopftext"), "Warenempfänger?:")(1).Trim, vbCrLf)(0)
                stream.write("NAD+UC+++" & ship2 & "'") : nr += 1
            Catch ex As Exception

            End Try

        End If

        If Not String.IsNullOrEmpty(Supplier) And Supplier.Length = 13 Then
            stream.write("NAD+SU+" & Supplier & "::9" & GetAdress(Supplier, "FK_Kunde", False) & "'") : nr += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' A missing VAT ID or tax number is only logged, and the reference segment is skipped.
        If Not String.IsNullOrEmpty(EUID) Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'")
            nr += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(szSTNNr) Then
            stream.write("RFF+FC:" & szSTNNr & "'")
            nr += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' CPS+1 is the top level for the whole shipment; each package then gets CPS number NVEnr +
        ' 1.
        If selectedProfile.EDINVE Then
            stream.write("CPS+1'") : nr += 1
            stream.write("PAC+1++201::9'") : nr += 1
        End If

        ' Lfdnr numbers LIN groups per package rather than per row. PackNr holds the last package
        ' number, with -1 meaning none. NVEnr is the NVE sequence passed to GenerateNVE.
        Dim Lfdnr As Integer = 1
        Dim Artikelmenge As Integer = 1
        Dim PackNr As Integer = -1
        Dim NVEnr As Integer = 1

        For Each row As DataRow In orderitems.Rows
            ' Every package of a row repeats the full LIN/PIA/IMD/QTY/RFF group; a count of 0
            ' writes nothing for the row.
            Dim packungen As Integer = GetItemPackcount(row, "@@", "@")
            For x As Integer = 1 To packungen
                If selectedProfile.EDINVE Then
                    ' A new CPS/GIN is opened only when the row's package number differs from the
                    ' previous one. A non-positive number resets PackNr to -1, so a package number
                    ' of 0 opens a new package every time.
                    If GetPackNr(row) <> PackNr Then
                        stream.write("CPS+" & NVEnr + 1 & "+1'") : nr += 1
                        stream.write("PAC+1++201::9'") : nr += 1
                        stream.write("PCI+33E'") : nr += 1
                        stream.write("GIN+BJ+" & GenerateNVE(Supplier, order("AuftragsNr"), NVEnr) & "'") : nr += 1
                        ' The NVE is appended to the position text only if it is not already
                        ' there, so repeated runs do not add it twice.
                        If Not row("PosText").ToString.Contains(GenerateNVE(Supplier, order("AuftragsNr"), NVEnr)) Then
                            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & vbCrLf & "NVE " & Replace(GenerateNVE(Supplier, order("AuftragsNr"), NVEnr), "'", "''") & "'  WHERE LNr = '" & Replace(row("LNr").ToString, "'", "''") & "'")
                        End If
                        NVEnr += 1
                    End If

                    If GetPackNr(row) > 0 Then PackNr = GetPackNr(row) Else PackNr = -1
                End If

                ' The first EAN setting selects the article code: "0" uses the main barcode, "1"
                ' to "6" use the article user field named by the second setting, and anything else
                ' uses the article number with hyphens removed.
                Dim eanSource As String = rw.Read("EAN", 0, "")
                If eanSource = "0" Then
                    artnr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Replace(row("ArtikelNr").ToString, "'", "''") & "'")
                ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                    artnr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Replace(row("ArtikelNr").ToString, "'", "''") & "'")
                Else
                    artnr = Replace(row("ArtikelNr").ToString.Trim, "-", "")
                End If

                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & row("szPosNr") & "++" & artnr & ":EN'") : nr += 1
                Else
                    stream.write("LIN+" & Lfdnr & "++" & artnr & ":EN'") : nr += 1
                End If

                ' The check runs after LIN has already been written, so an empty code aborts a
                ' message that is already partly written.
                If String.IsNullOrEmpty(artnr) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    Return False
                End If

                stream.write("PIA+1+" & row("ArtikelNr") & ":SA'") : nr += 1

                stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", nr))

                ' In 1003 mode each package carries the article's user field 5 as its maximum, and
                ' the last one carries the remainder. For quantity 25 and maximum 10, x = 1 and x
                ' = 2 give 10 each, and x = 3 gives 25 − 20 = 5. A fourth package would give −5
                ' and abort.
                If selectedProfile.SpecialCode.Contains("1003") Then
                    Dim j As Integer
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & Replace(row("ArtikelNr").ToString, "'", "''") & "'")) > 0 Then
                        j = Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & Replace(row("ArtikelNr").ToString, "'", "''") & "'"))
                        If Val(row("Artikel_Menge") - (x * j)) >= 0 Then
                            Artikelmenge = j
                        Else
                            Artikelmenge = Val(row("Artikel_Menge")) - (x - 1) * j
                            If Artikelmenge < 0 Then
                                RaiseEvent Message("Artikel " & row("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", frmTransferImport.LogIcons.Error)
                                Return False
                            End If
                        End If
                    Else
                        RaiseEvent Message("Artikel " & row("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                Else
                    ' Otherwise the quantity is divided evenly and the remainder goes to the first
                    ' package. For 25 over 3 packages this gives 9, 8 and 8.
                    If x = 1 Then
                        Artikelmenge = CInt(Val(row("Artikel_Menge"))) \ GetItemPackcount(row, "@@", "@") + (CInt(Val(row("Artikel_Menge"))) Mod GetItemPackcount(row, "@@", "@"))
                    Else
                        Artikelmenge = CInt(Val(row("Artikel_Menge"))) \ GetItemPackcount(row, "@@", "@")
                    End If
                End If

                stream.write("QTY+12:" & Artikelmenge.ToString.Replace(",", ".") & ":PCE'") : nr += 1
                ' "&&" in the position text adds a second QTY with qualifier 192 and the same
                ' quantity.
                If row("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+192:" & Artikelmenge.ToString.Replace(",", ".") & ":PCE'") : nr += 1
                End If

                ' Order and delivery note references are repeated inside every LIN group.
                If Not String.IsNullOrEmpty(order("BestellNr")) Then
                    stream.write("RFF+ON:" & order("BestellNr") & "'") : nr += 1
                End If
                stream.write("RFF+DQ:" & order("AuftragsNr") & "'") : nr += 1

                Lfdnr += 1
            Next
        Next

        ' The added 1 counts UNT itself; for example, nr = 20 reports 21 segments.
        stream.write("UNT+" & nr + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

#End Region

End Class
