' Builds an EDIFACT DESADV dispatch advice for one delivery note and writes it segment by segment
' to the shared stream. It first settles the partner GLNs and the purchase order number, then
' writes the interchange and message headers, dates, order reference, parties, transport reference
' and consignment packaging, followed by one CPS/PAC/GIN/LIN block per item. The counter x tracks
' the segments from UNH onward so that UNT can carry the message's segment count. Returning False
' stops the message where it stands; afterwards labels may be printed through FOP.
Imports System.Data.OleDb
Imports Sap.Data.SQLAnywhere
Imports RenriRel.frmTransferImport
Imports System.IO
Imports System.Security.Cryptography
Imports RestSharp

Partial Public Class EDI
    ''' <summary>
    ''' order supplies header fields, orderitems one row per line item, and RG is only handed on to
    ''' GetGLN. True means UNT and UNZ were written.
    ''' </summary>
    Private Function WriteDelivery4cats(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean
        Dim steuerNr As String = Main.lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim eigeneEU As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim Empfaenger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim EigeneNummer As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim Rechnungsempfaenger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim Warenempfaenger As String = GetGLN(order, RG, GLNTyp.Warenendempf, Empfaenger)
        Dim Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Segment counter for UNT. UNB and UNZ lie outside the message and are not counted.
        Dim x As Integer = 0
        Dim ean As String
        Dim PO As String = ""
        Dim EtikettinKopftexttest As String = ""
        If Main.selectedProfile.OrderRFFAFFChk Then
            ' In the free field, "?" is the EDIFACT release character, so "B?:" marks a literal
            ' "B:". For example, "X B?:4711;Y" leaves "4711;Y" after the marker and yields PO
            ' "4711".
            If order("szUserdefined" & Main.selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                Dim Bestellnummer As String = order("szUserdefined" & Main.selectedProfile.OrderRFFAFFFreifeld).ToString
                Bestellnummer = Bestellnummer.Substring(Bestellnummer.IndexOf("B?:") + 3)
                If Bestellnummer.Contains(";") Then
                    PO = Bestellnummer.Substring(0, Bestellnummer.IndexOf(";"))
                Else
                    PO = Bestellnummer
                End If
            ElseIf Not String.IsNullOrEmpty(order("szUserdefined" & Main.selectedProfile.OrderRFFAFFFreifeld).ToString) Then
                PO = order("szUserdefined" & Main.selectedProfile.OrderRFFAFFFreifeld).ToString.Trim
            ElseIf orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                PO = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))
            Else
                RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", LogIcons.Error)
                ' Cancelling or leaving the prompt empty returns False before anything is written
                ' to the stream.
                PO = InputBox("Bestellnummer von Lieferschein " & order("AuftragsNr") & ": ", "Eingabe Bestellnummer")
                If String.IsNullOrEmpty(PO) Then
                    Return False
                End If
            End If
        Else
            PO = order("BestellNr")
        End If

        ' Also catches an empty BestellNr. If this second prompt is left empty, RFF+ON and its
        ' DTM+171 are skipped rather than aborting.
        If String.IsNullOrEmpty(PO) Then
            RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position/Auftrag", "", LogIcons.Error)
            PO = InputBox("Bestellnummer des Auftrags " & order("AuftragsNr") & " angeben: ")
        End If

        If Not String.IsNullOrEmpty(EigeneNummer) Then


            ' Both branches write the same UNB. With special code 1003, the ultimate consignee GLN
            ' then replaces the invoice recipient, so NAD+BY carries the Warenendempf number.
            ' Because & binds looser than +, SheetNr + 1 is evaluated first: SheetNr 41 gives
            ' interchange reference 42, which UNZ repeats.
            If Main.selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & EigeneNummer & ":14+" & Rechnungsempfaenger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                Rechnungsempfaenger = Warenempfaenger
            Else
                stream.write("UNB+UNOC:3+" & EigeneNummer & ":14+" & Rechnungsempfaenger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If
        Else
            ' A missing own GLN is only logged here. The function returns False later at NAD+SU,
            ' after the header segments are already written.
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If

        ' The message reference is SheetNr itself, and UNT repeats it.
        stream.write("UNH+" & order("SheetNr") & "+" & "DESADV:D:96A:UN:EAN008" & "'")
        x += 1

        stream.write("BGM+351+" & order("AuftragsNr") & "'")
        x += 1

        Dim tmpDateStr As DateTime = order("Datum_erfassung")
        ' Qualifier 137 is the document date; format 102 is CCYYMMDD.
        stream.write("DTM+137:" & tmpDateStr.ToString("yyyyMMdd") & ":102'") 'LE-Datum
        x += 1

        ' The delivery date comes either from a configured free field or from tsLieferTermin. An
        ' unparsable free field sets Main.er but lets the message continue without DTM+2.
        If Main.selectedProfile.DeliveryDateChk Then
            If IsDate(order("szUserdefined" & Main.selectedProfile.DeliveryDateFreifeld)) Then
                stream.write("DTM+2:" & CDate(order("szUserdefined" & Main.selectedProfile.DeliveryDateFreifeld)).ToString("yyyyMMdd") & ":102'") '+Lieferdatum+102:DESADV-D96A:UN:EAN008:EDIFACT:102
                x += 1
            Else
                RaiseEvent Message("Liefertermin fehlt im Freifeld", "", LogIcons.Error)
                Main.er = True
            End If
        Else
            tmpDateStr = order("tsLieferTermin")
            stream.write("DTM+2:" & tmpDateStr.ToString("yyyyMMdd") & ":102'") '+Lieferdatum+102:DESADV-D96A:UN:EAN008:EDIFACT:102
            x += 1
        End If

        If Not String.IsNullOrEmpty(PO) Then
            stream.write("RFF+ON:" + PO + "'")
            x += 1
            ' The order date is read from the FK_Auftrag record with AuftragsKennung 1 in the same
            ' VorgangNr. Single quotes are doubled to keep the SQL literal intact.
            stream.write("DTM+171:" & CDate(Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 1 AND VorgangNr = '" & order("VorgangNr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
            x += 1
        End If

        If Not String.IsNullOrEmpty(EigeneNummer) Then
            stream.write("NAD+SU+" & EigeneNummer & "::9'")
            x += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(Rechnungsempfaenger) Then
            stream.write("NAD+BY+" & Rechnungsempfaenger & "::9'")
            x += 1
        Else
            RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)
        End If

        ' The delivery-party address from the header text is used only when no Warenempf GLN
        ' exists. A GLN, when present, takes precedence.
        If String.IsNullOrEmpty(Empfaenger) AndAlso order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Then
            If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), False, "")) Then
                stream.write("NAD+DP+" & GetAdressFromKopftext(order("Texte_Kopftext"), False, "") & "'")
                x += 1
            Else
                RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", LogIcons.Error)
            End If
        ElseIf Not String.IsNullOrEmpty(Empfaenger) Then
            stream.write("NAD+DP+" & Empfaenger & "::9'")
            x += 1
        Else
            RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)
        End If

        ' The tracking number is the rest of the line after the marker. With "Track-ID" followed
        ' by a line break, the split on marker plus newline puts the number at the start of
        ' tmp(1). Otherwise the plain split leaves " 123" for "Track-ID 123", which Trim cleans.
        If order("Texte_Fusstext").ToString.Contains("Track-ID") Then
            Dim tmp() As String = Split(order("Texte_Fusstext"), "Track-ID" & vbNewLine)
            If tmp.Length < 2 Then
                tmp = Split(order("Texte_Fusstext"), "Track-ID")
            End If
            Dim track As String = Split(tmp(1), vbNewLine)(0)
            track = track.Trim
            stream.write("TDT+13+" & track & "+30'")
            x += 1
            track = String.Empty
            For i = 1 To Split(tmp(1), vbNewLine).Count - 1
                track &= Split(tmp(1), vbNewLine)(i).Trim & "; "
            Next
        ElseIf order("Texte_Fusstext").ToString.Contains("Sendenummer") Then
            Dim tmp() As String = Split(order("Texte_Fusstext"), "Sendenummer")
            Dim track As String = Split(tmp(1), vbNewLine)(0).Trim
            ' Strips the escaped colon, so "Sendenummer?: 555" gives "555".
            track = Replace(track, "?:", "").Trim
            stream.write("TDT+13+" & track & "+30'")
            x += 1
            track = String.Empty
            For i = 1 To Split(tmp(1), vbNewLine).Count - 1
                track &= Split(tmp(1), vbNewLine)(i).Trim & "; "
            Next
        ElseIf order("Texte_Fusstext").ToString.Contains("Sendungsnummer") Then
            Dim tmp() As String = Split(order("Texte_Fusstext"), "Sendungsnummer")
            Dim track As String = Split(tmp(1), vbNewLine)(0).Trim
            track = Replace(track, "?:", "").Trim
            stream.write("TDT+13+" & track & "+30'")
            x += 1
            track = String.Empty
            For i = 1 To Split(tmp(1), vbNewLine).Count - 1
                track &= Split(tmp(1), vbNewLine)(i).Trim & "; "
            Next
        End If

        stream.write("TOD+6++DDP:::Krefeld'")
        x += 1

        ' CPS+1 is the whole consignment. Each item's CPS below uses PackPosNummer + 1 with parent
        ' 1, so the first item is CPS+2+1.
        stream.write("CPS+1'")
        x += 1

        ' Total package count across all items' NVE entries. A count of 0 still declares one
        ' package.
        If GetpackcountNVE(orderitems, "NVE?:", ",", "") = 0 Then
            stream.write("PAC+1++201'")
        Else
            stream.write("PAC+" & GetpackcountNVE(orderitems, "NVE?:", ",", "") & "++201'")
        End If
        x += 1

        Dim PosNummer As Integer = 1
        Dim PackPosNummer As Integer = 1
        For Each orderitem As DataRow In orderitems.Rows
            ' Every item must carry an NVE in its position text. The first item without one sets
            ' Main.er and aborts the whole message.
            If Not (orderitem("PosText").ToString.Contains("NVE:") OrElse orderitem("PosText").ToString.Contains("NVE?:")) Then
                RaiseEvent Message("in Auftrag " & order("AuftragsNr") & " Artikel " & orderitem("ArtikelNr") & " fehlt die NVE Angabe", "", LogIcons.Exclamation)
                Main.er = True
                Return False
            End If
            stream.write("CPS+" & PackPosNummer + 1 & "+1'")
            PackPosNummer += 1
            x += 1
            stream.write("PAC+" & GetItemPackPosCountNVE(orderitem, "NVE?:", ",", "") & "++201'")
            x += 1
            stream.write("PCI+33E'")
            x += 1
            ' One GIN+BJ per NVE of this item, indexed from 1 up to the item's package count.
            For i = 1 To GetItemPackPosCountNVE(orderitem, "NVE?:", ",", "")
                stream.write("GIN+BJ+" & GetItemPosNVENr(orderitem, i, "NVE?:", ",", "") & "'")
                x += 1
            Next

            Dim ItemPosNr As String = orderitem("szPosNr")
            ' EAN setting 0 uses the main barcode. Settings 1 to 6 read the article user field
            ' whose number is stored at index 1 of the same setting. Any other value falls back to
            ' the article number without hyphens, so "12-345" becomes "12345".
            Dim eanSource As String = Main.rw.Read("EAN", 0, "")
            If eanSource = CStr(0) Then
                ean = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = CStr(1) OrElse eanSource = CStr(2) OrElse eanSource = CStr(3) _
                OrElse eanSource = CStr(4) OrElse eanSource = CStr(5) OrElse eanSource = CStr(6) Then
                ean = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
            Else
                ean = Replace(orderitem("ArtikelNr").ToString.Trim, "-", "")
            End If
            ' The line number is either the item's own szPosNr or the running counter. RFF+LI
            ' below makes the same choice so both stay consistent.
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & ItemPosNr & "++" & ean & ":EN'")
            Else
                stream.write("LIN+" & PosNummer & "++" & ean & ":EN'")
            End If
            x += 1
            If String.IsNullOrEmpty(ean) Then
                RaiseEvent Message("Artikel Code wurde nicht angegeben", "", LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & orderitem("ArtikelNr") & ":SA'")
            x += 1

            stream.write(MultiLineTrimText("IMD+F++:::", orderitem("Artikel_Bezeichnung"), "'", x))

            ' The decimal comma becomes a point, so "2,5" is written as "2.5".
            stream.write("QTY+12:" & orderitem("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            x += 1

            stream.write("RFF+ON:" + PO + "'")
            x += 1
            If Main.selectedProfile.ItemPosNrAusDatei Then
                stream.write("RFF+LI:" & ItemPosNr & "'")
            Else
                stream.write("RFF+LI:" & PosNummer & "'")
            End If
            x += 1

            stream.write("RFF+AAJ:" & order("AuftragsNr") & "'")
            x += 1

            stream.write("RFF+FI:" & orderitem("szPosNr") & "'") 'HAndelslt GlobalPosNr
            x += 1

            PosNummer += 1
        Next
        ' x + 1 counts UNT itself. UNZ declares one message and repeats the UNB reference SheetNr
        ' + 1.
        stream.write("UNT+" & x + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        ' Label printing errors are swallowed, so a completed message still returns True.
        Try
            If Main.selectedProfile.createPDF Then
                PrintWithFOP(order("AuftragsNr"), IPlugin.Ordertype.Lieferschein, Main.selectedProfile.FOPEtikettenVorlage, "Etiketten", Split(EtikettinKopftexttest, ","))
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function


End Class
