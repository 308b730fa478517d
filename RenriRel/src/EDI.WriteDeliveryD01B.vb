' Writes one order to `stream` as an EDIFACT DESADV D01B despatch advice (EAN007), from the UNB
' interchange header through the UNZ trailer. Party GLNs come from `GetGLN`, item identifiers come
' from `lc` queries or the article number, and the `segments` counter from UNH onward feeds the
' UNT count. The method returns False at the first missing or malformed GLN or EAN, and it does so
' after the segments before that point have been written.
Partial Public Class EDI

#Region "Events"
#End Region


#Region "Senden"
#Region "D01B"
    Private Function WriteDeliveryD01B(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean

        Dim MwstNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim euId As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        ' The delivery-point GLN is passed as the last argument when fetching the final recipient
        ' GLN.
        Dim GLNEmpfänger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNEigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLNRechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLNWarenendempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLNEmpfänger)
        Dim GLNKäufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EAN As String
        Dim segments As Integer = 0
        Dim itemNr As Integer
        Dim Menge As Integer
        ' The own GLN must be exactly 13 characters, the GTIN length. The same check later decides
        ' whether NAD+SU is written or the method fails.
        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then

            ' Under special code 1003, buyer and invoicee are replaced by the final recipient. UNB
            ' has already taken the invoicee GLN read before this replacement.
            If Main.selectedProfile.SpecialCode.Contains("1003") Then
                ' `+` binds tighter than `&`, so the interchange reference is SheetNr + 1. For
                ' SheetNr 41, UNB and UNZ carry 42 and UNH and UNT carry 41.
                stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsempfänger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                GLNKäufer = GLNWarenendempfänger
                GLNRechnungsempfänger = GLNWarenendempfänger
            Else
                stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsempfänger & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If

        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' Counting starts at UNH because UNT counts the segments from UNH to UNT inclusive. UNB
        ' and UNZ are not counted.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:01B:UN:EAN007'")
        segments += 1

        stream.write("BGM+351+" & order("AuftragsNr") & "+9'")
        segments += 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segments += 1

        ' The despatch date (DTM+11) comes from the free field selected in the profile, e.g.
        ' number 3 reads column szuserdefined3. If that is not a date, tsLieferTermin is used, but
        ' only when its year is after 2010. Otherwise only an info message is raised and no DTM+11
        ' is written.
        If Main.selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & Main.selectedProfile.DeliveryDateFreifeld)) Then
                Dim deliveryDate As Date = order("szuserdefined" & Main.selectedProfile.DeliveryDateFreifeld)
                stream.write("DTM+11:" & deliveryDate.ToString("yyyyMMdd") & ":102'")
                segments += 1
            Else
                If Not IsDate(order("tsLieferTermin")) Then
                    RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Info)
                Else
                    Dim deliveryDate As Date = order("tsLieferTermin")
                    If deliveryDate.Year > 2010 Then
                        stream.write("DTM+11:" & deliveryDate.ToString("yyyyMMdd") & ":102'")
                        segments += 1
                    Else
                        RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Info)
                    End If
                End If
            End If
        End If

        ' The order reference and its date (the capture date, DTM+171) are written together, and
        ' only when an order number exists.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segments += 1

            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segments += 1
        End If


        ' With a buyer GLN, only NAD+BY is written. Without one, the delivery-point GLN serves as
        ' both buyer and invoicee.
        If Not String.IsNullOrEmpty(GLNKäufer) Then
            If GLNKäufer.Length = 13 Then
                stream.write("NAD+BY+" & GLNKäufer & "::9" & GetAdress(GLNKäufer, "FK_Kunde", False) & "'")
                segments += 1
            Else

                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            stream.write("NAD+BY+" & GLNEmpfänger & "::9" & GetAdress(GLNEmpfänger, "FK_Kunde", False) & "'")
            segments += 1

            stream.write("NAD+IV+" & GLNEmpfänger & "::9" & GetAdress(GLNEmpfänger, "FK_Kunde", False) & "'")
            segments += 1
        End If

        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            stream.write("NAD+SU+" & GLNEigene & "::9" & GetAdress(GLNEigene, "FK_Kunde", False) & "'")
            segments += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If


        ' The delivery party must have a 13-character GLN, or the message is abandoned.
        If GLNEmpfänger.Length = 13 Then
            stream.write("NAD+DP+" & GLNEmpfänger & "::9" & GetAdress(GLNEmpfänger, "FK_Kunde", False) & "'")
            segments += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("CPS+1'")
        segments += 1
        ' Positions count from 1 and advance only after an item is fully written.
        itemNr = 1
        Menge = 1

        '-----------------------------------------------------------------------
        'ITEMS
        '-----------------------------------------------------------------------
        For Each orderitem As DataRow In orderitems.Rows
            ' EAN source setting: "0" gives the article's main barcode and "1" to "6" give the
            ' user-defined article column named by the second setting. Any other value gives the
            ' article number without hyphens, e.g. "12-345" becomes "12345". Single quotes are
            ' doubled for the SQL literal.
            Dim eanSource As String = rw.Read("EAN", 0, "")

            If eanSource = "0" Then
                EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
            ElseIf eanSource = "1" OrElse eanSource = "2" OrElse eanSource = "3" OrElse eanSource = "4" OrElse eanSource = "5" OrElse eanSource = "6" Then
                EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")

            Else
                EAN = Replace(orderitem("ArtikelNr").ToString.Trim, "-", "")
            End If
            If Main.selectedProfile.ItemPosNrAusDatei = True Then
                stream.write("LIN+" & orderitem("szPosNr") & "++" & EAN & ":SRV'")
            Else
                stream.write("LIN+" & itemNr & "++" & EAN & ":SRV'")
            End If
            segments += 1

            ' The LIN segment is already on the stream when an empty EAN aborts.
            If String.IsNullOrEmpty(EAN) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, " & orderitem("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                stream.write("PIA+1+" & orderitem("ArtikelNr") & ":SA'")
                segments += 1

                ' `Val` reads the leading number, e.g. "3 Stk" gives 3. Storing the result in an
                ' Integer drops any fraction by rounding.
                Menge = Val(orderitem("Artikel_Menge"))
                stream.write("QTY+12:" & Menge.ToString.Replace(",", ".") & ":PCE'")
                segments += 1

                itemNr += 1
            End If
        Next

        ' The +1 counts UNT itself. A minimal run of UNH, BGM, DTM, NAD+BY, NAD+IV, NAD+SU,
        ' NAD+DP, CPS and one LIN/PIA/QTY gives segments 11 and so UNT+12.
        stream.write("UNT+" & segments + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function
#End Region
#End Region

End Class
