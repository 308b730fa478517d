' Writes one order as an EANCOM ORDRSP order response in EDIFACT syntax, sending each segment as a
' separate write call to the shared stream object. WriteResponseMEWA first looks up the GLNs and
' the tax identifiers. It then writes the UNB header, the UNH message with party, reference and
' currency segments, one LIN group per order item, the summary segments, and finally the UNT and
' UNZ trailers. A running segment counter feeds the UNT count. Problems are reported through the
' Message event, and some of them end the method early with False.
Imports RenriRel.Main

Partial Public Class EDI


#Region "Write Response"

    ''' <summary>
    ''' Late-bound target of every write call, so it must be assigned before WriteResponseMEWA runs.
    ''' </summary>
    Private stream As Object

    ''' <summary>
    ''' Returns False when a mandatory value is missing, and anything already written stays in the
    ''' stream.
    ''' </summary>
    Private Function WriteResponseMEWA(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        ' Reads the tax number of the tax office whose type is 'Umsatzsteuer', with spaces
        ' removed, and the EU ID of company 1.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim euID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WarenempfängerGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim EigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim RchnungsempfängerGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim WarenendempfängerGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenempfängerGLN)
        Dim KäuferLGN As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim itmnr As String
        Dim segmentCount As Integer = 0
        ' When this profile option is on and the order's profile-selected user-defined field holds
        ' a value, that value replaces the invoice recipient GLN as the UNB recipient.
        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            stream.write("UNB+UNOC:3+" & EigeneGLN & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
        Else
            ' A missing own GLN only logs here and writes no UNB. The NAD+SU check further down
            ' then returns False.
            If Not String.IsNullOrEmpty(EigeneGLN) Then
                If selectedProfile.SpecialCode.Contains("1003") Then
                    stream.write("UNB+UNOC:3+" & EigeneGLN & ":14+" & RchnungsempfängerGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
                    ' With special code 1003, the buyer NAD uses the final goods recipient GLN
                    ' instead.
                    KäuferLGN = WarenendempfängerGLN
                    RchnungsempfängerGLN = WarenendempfängerGLN
                Else
                    stream.write("UNB+UNOC:3+" & EigeneGLN & ":14+" & RchnungsempfängerGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDRSP+++EANCOM+1'")
                End If
            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        ' segmentCount starts here because UNT counts from UNH, and UNB is outside that range.
        stream.write("UNH+" & order("SheetNr") & "+ORDRSP:D:96A:UN:EAN008'")
        segmentCount += 1
        stream.write("BGM+231+" & order("SheetNr") & "+9'")
        segmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentCount += 1

        If Not String.IsNullOrEmpty(KäuferLGN) Then
            ' A non-empty buyer GLN must be exactly 13 characters long. An empty one just skips
            ' NAD+BY.
            If KäuferLGN.Length = 13 Then
                stream.write("NAD+BY+" & KäuferLGN & "::9" & GetAdress(KäuferLGN, "FK_Kunde", False) & "'")
                segmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(EigeneGLN) Then
            stream.write("NAD+SU+" & EigeneGLN & "::9" & GetAdress(EigeneGLN, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' A missing VAT ID or tax number only logs, and the message carries on without that RFF.
        If Not String.IsNullOrEmpty(euID) Then
            stream.write("RFF+VA:" & euID.Replace(" ", "") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(steuerNr) Then
            stream.write("RFF+FC:" & steuerNr & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("CUX+1:EUR:9'")
        segmentCount += 1

        Dim itempos As Integer = 1
        For Each itm As DataRow In orderitems.Rows
            ' The stored setting picks the EAN source. Artikel uses the main barcode, AS1 to AS6
            ' use the user-defined column whose number is the setting's second value, and anything
            ' else uses the article number without hyphens, so "12-345" becomes "12345".
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    itmnr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & itm("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    itmnr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & itm("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    itmnr = Replace(itm("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' The LIN position comes either from the file's szPosNr or from the running counter.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & itm("szPosNr") & "++" & itmnr & ":EN'")
            Else
                stream.write("LIN+" & itempos & "++" & itmnr & ":EN'")
            End If
            segmentCount += 1
            ' This check runs after LIN is written, so a LIN with an empty code is already in the
            ' stream on return.
            If String.IsNullOrEmpty(itmnr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & Replace(itm("ArtikelNr").ToString.Trim, "-", "") & ":SA'")
            segmentCount += 1
            ' Unlike the other writes, no increment follows this call, because segmentCount is
            ' passed into it.
            stream.write(MultiLineTrimText("IMD+A++:::", itm("Artikel_Bezeichnung"), "'", segmentCount))
            ' A decimal comma becomes a point, so "2,5" is written as "2.5".
            stream.write("QTY+21:" & itm("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentCount += 1
            Try
                'Lieferdatum --> PosText ?
                If itm("PosText").ToString.Contains("Liefertermin?: ") Then
                    ' The offset 15 is the length of "Liefertermin?: ", and the next 10 characters
                    ' must parse as a date. A short text or a non-date throws before the write, so
                    ' no DTM is written and segmentCount stays correct.
                    Dim lf As String = itm("PosText").ToString.Substring(itm("PosTExt").ToString.LastIndexOf("Liefertermin?: ") + 15, 10)
                    stream.write("DTM+2:" & CDate(lf).ToString("yyyyMMdd") & ":102'")
                    segmentCount += 1
                ElseIf itm("PosText").ToString.Contains("Liefertermin?:") Then
                    ' Same as above for text without the trailing space, so the offset is 14.
                    Dim lf As String = itm("PosText").ToString.Substring(itm("PosTExt").ToString.LastIndexOf("Liefertermin?:") + 14, 10)
                    stream.write("DTM+2:" & CDate(lf).ToString("yyyyMMdd") & ":102'")
                    segmentCount += 1
                End If
                'Ende
            Catch ex As Exception
            End Try

            ' Unit price is the net amount after discount divided by quantity, rounded to 2
            ' places: 25 / 3 gives 8.33.
            stream.write("PRI+AAA:" & Math.Round(itm("Summen_netto_nach_Aufrab") / itm("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            segmentCount += 1
            stream.write("RFF+ON:" & order("BestellNr") & ":" & itm("szPosNr") & "'")
            segmentCount += 1
            ' Counts every item whichever LIN numbering was used, because CNT relies on it.
            itempos = itempos + 1
        Next

        ' UNS+S separates the item section from the summary.
        stream.write("UNS+S'")
        segmentCount += 1
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        segmentCount += 1
        ' Three items leave itempos at 4, so the CNT value is 3.
        stream.write("CNT+2:" & CStr(itempos - 1) & "'")
        segmentCount += 1
        ' UNT must count every segment from UNH through UNT. segmentCount counts the segments written
        ' since UNH, and the +1 adds UNT itself. Any new segment in between needs its own segmentCount
        ' increment.
        stream.write("UNT+" & (segmentCount + 1) & "+" & order("SheetNr") & "'")
        ' Repeats the UNB interchange reference, SheetNr plus one, with a count of one message.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function

#End Region

End Class
