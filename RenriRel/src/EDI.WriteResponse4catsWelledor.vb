' Builds an EDIFACT ORDRSP order response for one order and writes it segment by segment through
' stream. A second entry point hands off to WriteResponseWelledorWS for one buyer GLN.
' WriteResponse4cats first reads tax data and the party GLNs, writes the UNB interchange header,
' and finds the first order reference in a free field, in the first position number or in
' BestellNr. It then writes one message per order reference found in the positions'
' "reference:line" numbers, counting segments in SatzNr for each UNT and messages in msgCount for
' the closing UNZ. Problems are reported through the Message event: some only log or set er, while
' others stop with False after part of the interchange is already written.
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports LexCom
Imports RenriRel.frmTransferImport
Imports LexLicUpd

Partial Public Class EDI

#Region "private Events"

    'Protokollierungs Event


#End Region

#Region "private Variables"


#End Region
    ''' <summary>
    ''' Returns True after writing UNB, one or more UNH…UNT messages and UNZ. Returns False when the
    ''' order reference cannot be found, when the own GLN is empty at the NAD+SU step, or when an
    ''' item has no article code.
    ''' </summary>
    Private Function WriteResponse4cats(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        ' Both tax values are only checked for emptiness inside the loop, where a missing value
        ' logs an error in every pass but does not stop the output.
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UIDNR As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim WarenempfGLN As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim eigeneGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim PaySenderGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The final receiver GLN falls back to the delivery GLN, which matters for special code
        ' 1003 below.
        Dim finalReceiverGLN As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenempfGLN)
        Dim Kaufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim varArtikelNr As String
        Dim SatzNr As Integer = 0
        Dim bestellref As String = ""
        Dim bFinishLoops As Boolean
        ' Collects each reference already written as a message, so a later pass never picks it
        ' again as nextref.
        Dim doneRefs As New List(Of String)
        Dim msgCount As Integer = 0

        ' The sender is the own GLN in every branch. With the profile option set and the order
        ' free field filled, the recipient comes from that field and both identifiers are
        ' qualified 65. Otherwise the recipient is PaySenderGLN with qualifier 14. The control
        ' reference SheetNr + 1 is repeated in UNZ.
        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            stream.write("UNB+UNOC:3+" & eigeneGLN & ":65+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":65+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
        ElseIf Not String.IsNullOrEmpty(eigeneGLN) Then
            If selectedProfile.SpecialCode.Contains("1003") Then '1003 = PaySenderGLN wird nach dem UNB durch finalReceiverGLN ersetzt
                stream.write("UNB+UNOC:3+" & eigeneGLN & ":14+" & PaySenderGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                PaySenderGLN = finalReceiverGLN
            Else
                stream.write("UNB+UNOC:3+" & eigeneGLN & ":14+" & PaySenderGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If
        Else
            ' Without an own GLN no UNB is written, but processing goes on until the NAD+SU step
            ' returns False for the same empty value.
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If

        If selectedProfile.OrderRFFAFFChk Then
            ' Example: free field "X B?:4711;Y" gives bestellref "4711". The text after "B?:" is
            ' taken up to the first semicolon, or to the end when no semicolon follows.
            If order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString.Contains("B?:") Then
                bestellref = order("szUserdefined" & selectedProfile.OrderRFFAFFFreifeld).ToString
                bestellref = bestellref.Substring(bestellref.IndexOf("B?:") + 3)
                If bestellref.Contains(";") Then
                    bestellref = bestellref.Substring(0, bestellref.IndexOf(";"))
                End If
            ElseIf orderitems.Rows(0)("szPosNr").ToString.Contains(":") = True Then
                ' Otherwise the prefix of the first item's position number is used, so "4711:10"
                ' gives "4711". This branch reads Rows(0), so the item table must hold at least
                ' one row here.
                bestellref = orderitems.Rows(0)("szPosNr").ToString.Substring(0, orderitems.Rows(0)("szPosNr").ToString.IndexOf(":"))
            Else
                RaiseEvent Message("die Bestellnummer wird nicht erkannt, weder im Freifeld noch in der Position", "", LogIcons.Error)
                Return False
            End If
        Else
            ' Item rows with a "prefix:line" number are written only when their prefix equals this
            ' value.
            bestellref = order("BestellNr")
        End If
        ' Each pass writes one UNH…UNT message. The loop repeats while a further order
        ' reference was found in the positions.
        Do 'jump through every pos
            If frmTransferEDIExport.chkLieferKWExport.Checked Then
                Dim KW As String = GetLFKW(order("Texte_Kopftext"), "LiefertermincaKW")
            End If
            ' SatzNr restarts for each message and counts every segment from UNH on. With all
            ' optional segments, UNH through TOD make 10.
            SatzNr = 0
            msgCount += 1
            ' The first message uses SheetNr as its reference, and later ones use SheetNr-2,
            ' SheetNr-3 and so on. UNT repeats the same reference.
            Dim msgRef As String = If(msgCount = 1, order("SheetNr").ToString, order("SheetNr").ToString & "-" & msgCount)
            stream.write("UNH+" & msgRef & "+ORDRSP:D:96A:UN:EAN005'")
            SatzNr += 1
            stream.write("BGM+231+" & order("AuftragsNr") & "'")
            SatzNr += 1
            ' Dates are written as CCYYMMDD, with format qualifier 102.
            stream.write("DTM+137:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            SatzNr += 1

            ' The delivery date comes either from the configured free field, which must parse as a
            ' date, or from tsLieferTermin. A bad free field only logs, sets er and leaves the
            ' segment out.
            If selectedProfile.DeliveryDateChk = True Then
                If IsDate(order("szUserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                    stream.write("DTM+2:" & CDate(order("szUserdefined" & selectedProfile.DeliveryDateFreifeld)).ToString("yyyyMMdd") & ":102'")
                    SatzNr += 1
                Else
                    RaiseEvent Message("Liefertermin fehlt im Freifeld", "", LogIcons.Error)
                    er = True
                End If
            Else
                Dim del As DateTime = CDate(order("tsLieferTermin"))
                stream.write("DTM+2:" & del.ToString("yyyyMMdd") & ":102'")
                SatzNr += 1
            End If

            If Not String.IsNullOrEmpty(bestellref) Then
                stream.write("RFF+ON:" & bestellref & "'")
                SatzNr += 1
            Else
                RaiseEvent Message("die Bestellnummer wird nicht erkannt", "", LogIcons.Error)
            End If

            If String.IsNullOrEmpty(UIDNR) Then RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)
            If String.IsNullOrEmpty(steuerNr) Then RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", LogIcons.Error)



            ' The supplier NAD is required. Returning here leaves UNB and the segments of this
            ' message already written to the stream.
            If Not String.IsNullOrEmpty(eigeneGLN) Then
                stream.write("NAD+SU+" & eigeneGLN & "::9'")
                SatzNr += 1
                'GLN eigene Kreditorennr*********************************************
            Else
                RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", LogIcons.Error)
                Return False
            End If

            ' An empty buyer GLN only logs an info message, and no NAD+BY is written.
            If Not String.IsNullOrEmpty(PaySenderGLN) Then
                stream.write("NAD+BY+" & PaySenderGLN & "::9'")
                SatzNr += 1
            Else
                RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)
            End If

            ' The delivery party is taken from the "Lieferadresse?:" part of the header text only
            ' when there is no delivery GLN. GetAdressFromKopftext is called once to test the
            ' result and once to write it, and its text is inserted without the "::9" suffix used
            ' for GLNs.
            If String.IsNullOrEmpty(WarenempfGLN) AndAlso order("Texte_Kopftext").ToString.Contains("Lieferadresse?:") Then 'lieferadresse finden
                If Not String.IsNullOrEmpty(GetAdressFromKopftext(order("Texte_Kopftext"), False, "")) Then
                    stream.write("NAD+DP+" & GetAdressFromKopftext(order("Texte_Kopftext"), False, "") & "'")
                    SatzNr += 1
                Else
                    RaiseEvent Message("Lieferadresse in den Vorbemerkungen kann nicht erkannt werden", "", LogIcons.Error)
                End If
            ElseIf Not String.IsNullOrEmpty(WarenempfGLN) Then
                stream.write("NAD+DP+" & WarenempfGLN & "::9'")
                SatzNr += 1
            Else
                RaiseEvent Message("GLN Nummer wurde nicht angegeben, Kundennummer " & order("KundenNr") & " wird verwendet", "", LogIcons.Info)

            End If
            ' Currency and delivery terms are fixed values written into every message.
            stream.write("CUX+2:EUR:9'")
            SatzNr += 1
            stream.write("TOD+6++DDP:::Krefeld'")
            SatzNr += 1

            Dim k As Integer = 1 'positionsnummer der Unterposition
            Dim bDoPosRefList As Boolean = False 'if po number was appended to next line
            Dim nextref As String = Nothing
            ' Overwritten after the item loop from nextref, so only nextref decides whether
            ' another pass follows.
            bFinishLoops = True


            ' Example: positions A:1, A:2, B:1, C:1 with bestellref A write A:1 and A:2, remember
            ' B at B:1 and skip C:1. The next pass writes B:1 and remembers C, and the third pass
            ' writes C:1 and ends.
            For Each drow As DataRow In orderitems.Rows
                Dim positionLineNo As String
                ' Positions without a colon have no reference prefix and are written with their
                ' full number in every pass.
                If drow("szPosNr").contains(":") Then
                    positionLineNo = Split(drow("szPosNr"), ":", 2)(1)
                    ' After a run of rows for the current reference, the first row with a prefix
                    ' not yet written is remembered for the next pass and skipped here.
                    If bDoPosRefList = True And bestellref <> Split(drow("szPosNr"), ":", 2)(0) AndAlso nextref Is Nothing AndAlso Not doneRefs.Contains(Split(drow("szPosNr"), ":", 2)(0)) Then
                        nextref = Split(drow("szPosNr"), ":", 2)(0)
                        Continue For
                    ElseIf bestellref = Split(drow("szPosNr"), ":", 2)(0) Then
                        bDoPosRefList = True
                        bFinishLoops = True
                    Else
                        Continue For
                    End If
                Else
                    positionLineNo = drow("szPosNr")
                    bFinishLoops = True
                End If

                ' The LIN article code depends on the EAN setting read via rw. Artikel takes the
                ' main barcode, and AS1 to AS6 all read the free-field column whose number is the
                ' second EAN setting. Any other value uses the article number, trimmed and with
                ' hyphens removed.
                Dim packSize As String

                'Auswahlregel Artikel Artikelnummer ändern
                Select Case rw.Read("EAN", 0, "")
                    Case = EANTyp.Artikel 'is 0
                        ' Quotes in the article number are doubled before it is placed in the SQL
                        ' literal.
                        varArtikelNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS1 'is 1
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS2 'is 2
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS3 'is 3
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS4 'is 4
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS5 'is 5
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case = EANTyp.AS6 'is 6
                        varArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case Else '----------------------------------------------------------------------------------------------entfernen der trennzeichen sonderzeichen falls negative nummer
                        varArtikelNr = Replace(drow("ArtikelNr").ToString.Trim, "-", "")
                End Select


                ' LIN takes either the line part of the position number or the running counter k,
                ' and the article code is qualified EN.
                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & positionLineNo & "++" & varArtikelNr & ":EN'")
                Else
                    stream.write("LIN+" & k & "++" & varArtikelNr & ":EN'")
                End If
                SatzNr += 1

                ' The LIN segment is already written when an empty code stops the function with
                ' False.
                If String.IsNullOrEmpty(varArtikelNr) Then
                    RaiseEvent Message("Artikel Code wurde nicht angegeben", "", LogIcons.Error)
                    Return False
                Else
                    stream.write("PIA+1+" & drow("ArtikelNr") & ":SA'")
                    SatzNr += 1
                End If

                stream.write(MultiLineTrimText("IMD+F++:::", drow("Artikel_Bezeichnung"), "'", SatzNr))
                ' Ordered quantity in packages. A decimal comma becomes a point, so "2,5" is
                ' written as "2.5".
                stream.write("QTY+21:" & drow("Artikel_Menge").ToString.Replace(",", ".") & ":PAC'")
                SatzNr += 1


                ' Pack contents come from free field 6 of the article, expected as "x;n" with the
                ' piece count after the first semicolon.
                packSize = lc.GetValue("SELECT szUserdefined6 FROM FK_Artikel WHERE ArtikelNr = '" & drow("ArtikelNr").ToString.Replace("'", "''") & "'")


                ' Example: szUserdefined6 "K;12" and Artikel_Menge 3 give QTY+1:36:PCE. A missing
                ' or non-numeric count falls back to the ordered quantity and logs an info
                ' message.
                If Not String.IsNullOrEmpty(packSize) AndAlso packSize.Contains(";") Then
                    packSize = Split(packSize, ";")(1)
                    If IsNumeric(packSize) Then
                        stream.write("QTY+1:" & (drow("Artikel_Menge") * packSize).ToString.Replace(",", ".") & ":PCE'")
                        SatzNr += 1
                    Else
                        stream.write("QTY+1:" & drow("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                        SatzNr += 1
                        RaiseEvent Message("Einzelmenge des Artikels " & drow("ArtikelNr") & " = betellte Menge von " & drow("Artikel_Menge").ToString.Replace(",", "."), "", LogIcons.Info)
                    End If
                Else
                    stream.write("QTY+1:" & drow("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
                    SatzNr += 1
                    RaiseEvent Message("Einzelmenge des Artikels " & drow("ArtikelNr") & " = betellte Menge von " & drow("Artikel_Menge").ToString.Replace(",", "."), "", LogIcons.Info)
                End If


                ' Each item repeats the message-level delivery date, with the same source and the
                ' same error handling.
                If selectedProfile.DeliveryDateChk = True Then
                    If IsDate(order("szUserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                        stream.write("DTM+2:" & CDate(order("szUserdefined" & selectedProfile.DeliveryDateFreifeld)).ToString("yyyyMMdd") & ":102'")
                        SatzNr += 1
                    Else
                        RaiseEvent Message("Liefertermin fehlt im Freifeld " & selectedProfile.DeliveryDateFreifeld, "", LogIcons.Error)
                        er = True
                    End If
                Else
                    Dim del As DateTime = CDate(order("tsLieferTermin"))
                    stream.write("DTM+2:" & del.ToString("yyyyMMdd") & ":102'")
                    SatzNr += 1
                End If


                ' The line reference joins the current order reference and the position's line
                ' number, as in RFF+ON:4711:10.
                stream.write("RFF+ON:" & bestellref & ":" & positionLineNo & "'")
                SatzNr += 1


                k += 1

            Next
            ' Once all rows are scanned, the current reference is marked done. If a further
            ' reference was found, it becomes the reference of the next pass.
            doneRefs.Add(bestellref)
            If nextref IsNot Nothing Then bestellref = nextref
            bFinishLoops = nextref Is Nothing

            stream.write("UNS+S'")
            SatzNr += 1
            ' The count is SatzNr + 1 so that the UNT segment counts itself.
            stream.write("UNT+" & SatzNr + 1 & "+" & msgRef & "'")
        Loop Until bFinishLoops

        ' UNZ gives the number of messages written and repeats SheetNr + 1 from UNB.
        stream.write("UNZ+" & msgCount & "+" & order("SheetNr") + 1 & "'")
        Return True

    End Function

    ''' <summary>
    ''' Only the one buyer GLN compared below is handled, by delegating to WriteResponseWelledorWS.
    ''' For any other GLN the function reaches End Function without a Return and yields False, the
    ''' Boolean default.
    ''' </summary>
    Private Function WriteResponseWelledor(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean

        Dim PaySenderGLN As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")

        If PaySenderGLN = "4335347799154" Then
            Return WriteResponseWelledorWS(order, orderitems, RG)
        End If

    End Function

End Class
