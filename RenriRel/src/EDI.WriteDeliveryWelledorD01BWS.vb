' Writes one order as an EANCOM DESADV D.01B despatch advice to stream, one segment per write
' call. The party GLNs are resolved first, then the UNB and UNH headers are written. After them
' come the BGM document number, the dates, the NAD parties, a fixed contact block and a single CPS
' packing level, then LIN, PIA, QTY and RFF segments for each order item. A running segmentCount
' is kept from UNH onward so that UNT can report it. Each validation failure raises an error
' message and returns False, and segments already written are not undone here.
Imports RenriRel.Main

Partial Public Class EDI

#Region "Welledor"

    ''' <summary>
    ''' Returns True only when every segment through UNZ has been written, and False as soon as a
    ''' party GLN or an item EAN fails its check.
    ''' </summary>
    Private Function WriteDeliveryWelledorD01BWS(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim steuerNr As String, EUUSt_ID As String, GLN_Warenempf As String, GLN_Eigene As String, GLN_Rechnungsempf As String, GLN_Warenendempf As String, GLN_Käufer As String, EANCode As String

        Dim ean As String
        Dim segmentCount As Integer = 0, itempos As Integer, Menge As Integer

        steuerNr = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        EUUSt_ID = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' GLN_Warenendempf is resolved after GLN_Warenempf because the goods-recipient GLN is
        ' passed into its lookup.
        GLN_Warenempf = GetGLN(order, RG, GLNTyp.Warenempf)
        GLN_Eigene = GetGLN(order, RG, GLNTyp.Eigene)
        GLN_Rechnungsempf = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        GLN_Warenendempf = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        GLN_Käufer = GetGLN(order, RG, GLNTyp.Käufer)

        ' With an empty or wrong-length own GLN no UNB is written and processing continues, but
        ' the NAD+SU check further down returns False for the same condition.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' Both branches write the same UNB, with SheetNr + 1 as the interchange reference.
            ' Under special code 1003, the buyer and invoice-recipient GLNs are also replaced by
            ' the final-recipient GLN, which then feeds NAD+BY.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+4335347000007:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADVWS+++EANCOM'")
                GLN_Käufer = GLN_Warenendempf
                GLN_Rechnungsempf = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+4335347000007:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADVWS+++EANCOM'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:01B:UN:EAN007'") : segmentCount += 1
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'") : segmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") : segmentCount += 1

        ' The configured free field takes priority over tsLieferTermin. DTM+11 carries the chosen
        ' date and DTM+17 carries the result of GetDeliveryDate for it. If neither value is a
        ' date, both DTM segments are omitted.
        If selectedProfile.DeliveryDateChk Then  'Lieferdatum
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                stream.write("DTM+11:" & CDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
                stream.write("DTM+17:" & CDate(GetDeliveryDate(CDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)), 2, True)).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
            ElseIf IsDate(order("tsLieferTermin")) Then
                ' A tsLieferTermin in 2010 or earlier is not used, and today's date replaces it.
                If CDate(order("tsLieferTermin")).Year > 2010 Then
                    stream.write("DTM+11:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
                    stream.write("DTM+17:" & CDate(GetDeliveryDate(CDate(order("tsLieferTermin")), 2, True)).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
                Else
                    stream.write("DTM+11:" & Now.ToString("yyyyMMdd") & ":102'") : segmentCount += 1
                    stream.write("DTM+17:" & CDate(GetDeliveryDate(Now, 2, True)).ToString("yyyyMMdd") & ":102'") : segmentCount += 1
                    RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft, aktuelles Datum wird verwendet", "", frmTransferImport.LogIcons.Info)
                End If
            Else
                RaiseEvent Message("Lieferdatum nicht angegeben oder im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Info)
            End If
        End If

        stream.write("RFF+ZZZ:DE'") : segmentCount += 1


        ' A non-empty buyer GLN must be exactly 13 characters or the method fails. An empty one
        ' falls back to the invoice-recipient GLN, which gets no length check.
        If Not String.IsNullOrEmpty(GLN_Käufer) Then
            If GLN_Käufer.Length = 13 Then
                stream.write("NAD+BY+" & GLN_Käufer & "::9'") : segmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            stream.write("NAD+BY+" & GLN_Rechnungsempf & "::9'") : segmentCount += 1
        End If


        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9'") : segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' The delivery party is required, and any length other than 13 returns False.
        If GLN_Warenempf.Length = 13 Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9'") : segmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("CTA++:Erika Beispiel'") : segmentCount += 1
        stream.write("COM+03012345678:TE'") : segmentCount += 1
        stream.write("COM+erika.beispiel@partner.example:EM'") : segmentCount += 1
        stream.write("CPS+1'") : segmentCount += 1

        Dim posNr As Integer = 1
        Menge = 1
        ' posNr counts the written lines from 1 and is incremented after each QTY.
        For Each row As DataRow In orderitems.Rows
            ean = ""
            ' The first value read selects the EAN source: the article's main barcode, a
            ' user-defined article column whose suffix comes from the second value, or the trimmed
            ' article number with hyphens removed. For example, 12-345 becomes 12345.
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ean = Replace(row("ArtikelNr").ToString.Trim, "-", "") 'Artikelnummer wird ohne Bindestriche weitergegeben
            End Select
            If selectedProfile.ItemPosNrAusDatei Then
                ' When the file position equals the running counter it is scaled by ten. For
                ' example, szPosNr 3 at posNr 3 gives LIN+30. Otherwise szPosNr is used unchanged.
                If row("szPosNr") = posNr Then
                    stream.write("LIN+" & posNr * 10 & "++" & ean & ":SRV'")
                Else
                    stream.write("LIN+" & row("szPosNr") & "++" & ean & ":SRV'")
                End If
            Else
                stream.write("LIN+" & posNr & "++" & ean & ":SRV'")
            End If

            segmentCount += 1

            ' The LIN segment is already written when an empty EAN stops the method.
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, " & row("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                stream.write("PIA+1+" & row("ArtikelNr") & ":SA'") : segmentCount += 1
            End If

            ' Val returns a Double, and assigning it to the Integer rounds the quantity. For
            ' example, "12" gives QTY+12:12:PCE.
            Menge = Val(row("Artikel_Menge"))
            stream.write("QTY+12:" & Menge.ToString.Replace(",", ".") & ":PCE'") : segmentCount += 1

            posNr += 1
            ' The order number is repeated as RFF+ON under every line item, not written once per
            ' message.
            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                stream.write("RFF+ON:" & order("BestellNr") & "'") : segmentCount += 1
            End If
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("RFF+LI:" & row("szPosNr") & "'") : segmentCount += 1
            End If

            ' Text after the first "NVE?:" is split on commas, and each non-blank piece becomes a
            ' trimmed GIN+BJ segment. For example, "NVE?:111, 222" gives PCI+33E, GIN+BJ+111 and
            ' GIN+BJ+222. The PCI is written even when every piece is blank.
            If row("PosText").ToString.Contains("NVE?:") Then
                Dim splittedText As String() = Split(row("PosText").ToString.Substring(row("PosText").ToString.IndexOf("NVE?:") + 5), ",")
                stream.write("PCI+33E'") : segmentCount += 1
                For Each prtText As String In splittedText
                    If Not String.IsNullOrWhiteSpace(prtText) Then
                        stream.write("GIN+BJ+" & prtText.Trim & "'") : segmentCount += 1
                    End If
                Next
            End If

        Next

        ' The count covers every segment from UNH up to and including this UNT, which is why one
        ' is added. UNB and UNZ are not counted, so any new segment written between UNH and UNT
        ' must also increment segmentCount.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' The UNZ reference repeats SheetNr + 1 from UNB, and the count of 1 matches the single
        ' UNH message in the interchange.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        WriteDeliveryWelledorD01BWS = True
    End Function

#End Region

End Class
