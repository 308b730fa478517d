Imports System.IO
Imports Renci.SshNet
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Xml.Serialization
Imports System.Web
Partial Public Class EDI


    Private Function WriteResponseCYNEVIA(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean

        'ORDRSP : Orders response messag
        '/////////////// Variable declaration ///////////////
        Dim UmsatzSteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UmsatzsteuerId As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLNWarenempfänger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLNEndempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNWarenempfänger)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EANNR As String
        Dim counter As Integer = 0
        Dim currentBestellnummer As String = ""
        Dim ChangeOrder As Boolean
        Dim doneBestellnummern As New List(Of String)
        Dim messageCount As Integer = 0
        Dim LieferKW As String = ""

        'Sender senden wird in Daten der Lieferoptionen unter "Userdefined" angegeben
        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            stream.write("UNB+UNOC:3+" & GLNEigene & ":65+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":65+" & Now.ToString("yyMMdd:HHmm") + "+" & order("SheetNr") + 1 & "'")
            'fehler 1006 fehlt im Katalog
        Else
            If Not String.IsNullOrEmpty(GLNEigene) Then
                RaiseEvent Message("Absendernummer in Freifeld " & selectedProfile.OrderAbsenderEDIFF & " fehlt", "", frmTransferImport.LogIcons.Error)
                If selectedProfile.SpecialCode.Contains("1003") Then
                End If

            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
            Return False
        End If
        Dim currentRow As DataRow


        If selectedProfile.OrderRFFAFFChk = True Then
            Dim FF As String
            ' Takes the text after "B?:" up to the next ";". For example, "B?:4711;AAS?:99;" gives
            ' "4711".
            If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                FF = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                FF = FF.Substring(FF.IndexOf("B?:") + 3)
                If FF.Contains(";") Then
                    currentBestellnummer = FF.Substring(0, FF.IndexOf(";"))

                Else
                    currentBestellnummer = FF
                End If
                'Bestellnummer in Positionen splittet sie hier in einer Spalte
            ElseIf Not orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                ' Takes the part of the first position number before its first colon. For example,
                ' "4711:10" gives "4711".
                currentBestellnummer = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))

            End If
        Else
            currentBestellnummer = order("BestellNr")
        End If

        'beginn der Funktion Haupt- und Positions- ebene
        Do While 1 = 1
            'Abfrage des Checkbox der sagt ob Bestellnummer bei jede Position IDOC erstellt werden soll oder als ein Order mit allen 

            If frmTransferEDIExport.chkLieferKWExport.Checked Then
                LieferKW = GetLFKW(order("Texte_Kopftext"), "LiefertermincaKW")

            Else
                LieferKW = ""
            End If

            doneBestellnummern.Add(currentBestellnummer)
            messageCount += 1
            Dim messageRef As String = order("SheetNr").ToString
            If messageCount > 1 Then messageRef &= "-" & messageCount
            ' UNT repeats this message reference, so the two must stay equal.
            stream.write("UNH+" & messageRef & "+ORDRSP:D:96B:UN:ITEK35'")
            ' counter counts every segment from UNH onward. UNB and UNZ are never counted.
            counter = 0
            counter += 1

            stream.write("BGM+231+" & order("AuftragsNr") & "'")
            counter += 1
            stream.write("DTM+4:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            counter += 1

            If Not String.IsNullOrEmpty(LieferKW) Then
                stream.write("DTM+2:" & LieferKW & ":616'")
                counter += 1
            End If

            'Bestellnummer des Kunden wird in Header benötigt, wird hier in Freifeld angegeben
            'dabei gibt es auch ne Position nämlich die die beim auspacken auch ohne Bestellnummer gepackt wurde, es wird hier die Bestellnummer aus die erste Bestellnummer vergeben
            If selectedProfile.OrderRFFAFFChk = True AndAlso Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld)) Then
                If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                    stream.write("RFF+VN:" & currentBestellnummer & "'")
                    counter += 1
                ElseIf orderitems.Rows(0)("szPosNr").ToString.Contains(":") Then
                    stream.write("RFF+VN:" & currentBestellnummer & "'")
                    counter += 1
                Else
                    RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
                'OptionLine für die Bestellnummer bei CYNEVIA angewechselt

                If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("AAS?:") Then
                    Dim RFFAAS As String = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                    ' The AAS reference is written only when a ";" follows it. For example,
                    ' "AAS?:99;" gives "99", while "AAS?:99" at the end of the field writes
                    ' nothing.
                    RFFAAS = RFFAAS.Substring(RFFAAS.IndexOf("AAS?:") + 5)
                    If RFFAAS.Contains(";") Then
                        RFFAAS = RFFAAS.Substring(0, RFFAAS.IndexOf(";"))
                        stream.write("RFF+AAS:" & RFFAAS & "'")
                        counter += 1
                    End If
                End If
            End If
            ' Missing tax data is only logged and does not stop the export.
            If String.IsNullOrEmpty(UmsatzsteuerId) = True Then
                RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)

            End If
            If String.IsNullOrEmpty(UmsatzSteuerNr) = True Then
                RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)

            End If

            If Not String.IsNullOrEmpty(GLNEigene) Then
                stream.write("NAD+SU+" & GLNEigene & "::ZZZ" + GetAdress(GLNEigene, "FK_Kunde", True) + "'")
                counter += 1
            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
                ' By this point UNH, BGM and DTM have already gone into the stream.
                Return False
            End If


            'end point, GLN ist bei Code 1002
            If Not String.IsNullOrEmpty(GLNWarenempfänger) Then
                ' Only a 13-character value goes out with code list "9". Any other length falls
                ' back to the customer number with qualifier ZZZ.
                If GLNWarenempfänger.Length = 13 Then
                    'NAD+WS+GLN+adressnummer+qualifizierende code+EAN code++tel+fax+mailadresse
                    stream.write("NAD+WS+" & GLNWarenempfänger & "::9" + GetAdress(GLNWarenempfänger, "FK_Kunde", True) + "'")
                    counter += 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                    stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" + GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                    counter += 1
                End If

            Else
                stream.write("NAD+WS+" & order("KundenNr") & "::ZZZ" + GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                counter += 1
            End If

            'Lieferadresse die sich nicht im Kopftext befindet als ein adresse unter Userdefined6 end point.
            If order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Then
                If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), False, "")) Then
                    ' NAD+ST from the header text is skipped when it already carries the goods recipient
                    ' GLN, and also when GLNWarenempfänger is empty.
                    If GetAdressFromKopftext(order("Texte_Kopftext"), True, "").Contains("+" & GLNWarenempfänger & ":") = False And Not String.IsNullOrEmpty(GLNWarenempfänger) Then
                        stream.write("NAD+ST+" & GetAdressFromKopftext(order("Texte_Kopftext"), True, "") & "'")
                        counter += 1

                    End If
                Else
                    RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", frmTransferImport.LogIcons.[Error])
                End If
            ElseIf Not String.IsNullOrEmpty(GLNEndempfänger) Then
                If GLNEndempfänger.Length = 13 Then
                    'NAD+WS+GLN+adressnummer+qualifizierende code+EAN code++tel+fax+mailadresse
                    stream.write("NAD+ST+" & GLNEndempfänger & "::9" + GetAdress(GLNEndempfänger, "FK_Kunde", True) + "'")
                    counter += 1
                Else
                    RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", frmTransferImport.LogIcons.Info)
                    stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" + GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                    counter += 1
                End If

            Else
                stream.write("NAD+ST+" & order("KundenNr") & "::ZZZ" + GetAdressFromKundenNr(order("KundenNr"), True) & "'")
                counter += 1
            End If

            ' positionNr starts again at 1 on every pass.
            Dim positionNr As Integer = 1
            Dim positionSplitt As String
            Dim ChangeOrderTwo As Boolean = False
            Dim nextBestellnummer As String = ""
            ChangeOrder = True
            'MERGE POSITION LOOP BECAUSE BESTELLLINIE = TRUE 
            For Each currentRow In orderitems.Rows
                ' Rows without a colon are always written and set ChangeOrder to True.
                If currentRow("szPosNr").contains(":") Then


                    positionSplitt = Split(currentRow("szPosNr"), ":", 2)(1)
                    ' After a row of the current order number has been written, the first row with
                    ' another number not yet sent becomes the number of the next pass and is not
                    ' written in this one. Rows of other numbers seen before any current-number row
                    ' are skipped.
                    If ChangeOrderTwo = True And Not currentBestellnummer = Split(currentRow("szPosNr"), ":", 2)(0) And Not doneBestellnummern.Contains(Split(currentRow("szPosNr"), ":", 2)(0)) Then
                        If String.IsNullOrEmpty(nextBestellnummer) Then nextBestellnummer = Split(currentRow("szPosNr"), ":", 2)(0)
                        ChangeOrderTwo = False
                        ChangeOrder = False
                        'dadurch wird der Spalte Änderung erlaubt der Rest kann nun geschrieben werden,
                        'allerdings wird er ausgeschlossen wenn immer im zukunft einen neuen Bestellnummer kommen
                        '     
                        Continue For
                    ElseIf currentBestellnummer = Split(currentRow("szPosNr"), ":", 2)(0) Then
                        ' ChangeOrderTwo records that at least one row of the current number has
                        ' been written in this pass.
                        ChangeOrderTwo = True
                        ChangeOrder = True
                    Else
                        Continue For
                    End If
                Else

                    positionSplitt = currentRow("szPosNr")
                    ChangeOrder = True

                End If

                'EAN-Code entweder von FK_ARTIKEL
                'End-Point
                'EPG Code wird als Hochlegung der Artikelnummer nötig, später wird es durch der Einstellung "Userdefined") umgerechnet
                Dim eanSource As String = rw.Read("EAN", 0, "")

                ' The "EAN" setting picks the code source. "0" uses the main barcode, and "1" to
                ' "6" use the szUserdefined column named by the second setting. Anything else uses
                ' the article number trimmed with hyphens removed, so " 12-345" becomes "12345".
                ' Quotes are doubled to keep the SQL literal intact.
                If eanSource = "0" Then
                    EANNR = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & currentRow("ArtikelNr").ToString.Replace("'", "''") & "'")
                ElseIf eanSource = "1" Or eanSource = "2" Or eanSource = "3" Or eanSource = "4" Or eanSource = "5" Or eanSource = "6" Then
                    EANNR = lc.GetValue("SELECT szUserdefined" + rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & currentRow("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    EANNR = Replace(currentRow("ArtikelNr").ToString.Trim, "-", "")
                End If


                ' With this option the LIN number is the part of szPosNr after the colon, not the
                ' running counter.
                If selectedProfile.ItemPosNrAusDatei Then
                    'es gibt keine positions-nr im katalog daher muss sie hier als postion nr. und aus der katalog als artikel code verwendet werden als Point[1]
                    stream.write("LIN+" & positionSplitt & "++" & EANNR & ":MF'")
                Else
                    stream.write("LIN+" & positionNr & "++" & EANNR & ":MF'")
                End If


                counter += 1

                ' The LIN segment has already been written when this check runs. An empty code
                ' therefore leaves a partial message in the stream before returning False.
                If String.IsNullOrEmpty(EANNR) Then
                    RaiseEvent Message("Artikel Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If

                ' The decimal comma becomes a point, so "2,5" is written as "2.5".
                stream.write("QTY+12:" & currentRow("Artikel_Menge").ToString.Replace(",", ".") + ":PCE'")
                counter += 1

                ' A line with quantity 0 gets no delivery-week DTM, even when LieferKW is set.
                If String.IsNullOrEmpty(LieferKW) Or currentRow("Artikel_Menge") = 0 Then

                Else
                    stream.write("DTM+2:" & LieferKW & ":616'")
                    counter += 1

                End If


                'pos Bestellnummer des Kunden, jede position hat eine eigene Bestellnummer. s. Katalog, in den Kundendaten auf Userdefined1
                stream.write("RFF+VN:" & currentBestellnummer & "'")
                counter += 1
                stream.write("RFF+LI:" & positionSplitt & "'")
                counter += 1

                positionNr += 1


            Next
            stream.write("UNS+S'")
            counter += 1

            ' The +1 counts the UNT segment itself. Example: UNH, BGM, DTM, NAD+SU, NAD+WS,
            ' NAD+ST, one line of LIN, QTY, RFF, RFF, then UNS gives counter 11 and UNT+12.
            stream.write("UNT+" & counter + 1 & "+" & messageRef & "'")
            ChangeOrder = String.IsNullOrEmpty(nextBestellnummer)
            If ChangeOrder = True Then Exit Do
            currentBestellnummer = nextBestellnummer

        Loop

        ' SheetNr + 1 is the same control reference that UNB used.
        stream.write("UNZ+" & messageCount & "+" & order("SheetNr") + 1 & "'")

        Return True
    End Function
End Class
