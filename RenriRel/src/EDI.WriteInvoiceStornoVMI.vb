' Writes one EDIFACT interchange to the shared stream for a cancellation credit note (BGM 230) for
' a single order. Party GLNs come from GetGLN, and the item lines from orderitems. Segments go out
' in a fixed order: interchange header, message header, document data, NAD parties, one line group
' per item, then the trailers. The counter i tallies the segments from UNH onward so that UNT can
' carry the count. When a required GLN or EAN is missing, the function raises Message and returns
' False, and any segments already written stay in the stream.
Imports System.IO
Imports RenriRel.frmTransferImport
Imports System.Data.OleDb

Imports SytatiaCom.cConfig
Imports SytatiaCom.cWinReg

Partial Public Class EDI


    Private Function WriteInvoiceStornoVMI(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        ' Counts segments from UNH through UNS; UNB and UNZ are excluded.
        Dim i As Integer = 0
        Dim steuerNr As String
        Dim UstIdentEigene As String
        Dim szGLNNr_Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf)
        Dim szGLNNr_Warenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, szGLNNr_Rechnungsempf)
        Dim szGLNNr_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene)
        Dim szGLNNr_EndWarenempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, szGLNNr_Warenempf)
        Dim szGLNNr_Käufer As String = GetGLN(order, RG, GLNTyp.Käufer)
        Dim ArtikelNr As String
        steuerNr = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        UstIdentEigene = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        ' Header
        If String.IsNullOrEmpty(szGLNNr_Eigene) = False And szGLNNr_Eigene.Length = 13 Then
            ' The interchange reference is SheetNr + 1, and UNZ repeats it. An own GLN that is not
            ' 13 characters only raises a message here; the NAD+SU check further down then returns
            ' False.
            stream.write("UNB+UNOC:3+" & szGLNNr_Eigene & ":14+" & szGLNNr_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
        End If
        ' UNH is the first counted segment, so i becomes 1 here.
        stream.write("UNH+" & order("SheetNr") & "+ORDCHG:D:01B:UN:EAN008'") : i += 1                           ' Nachrichtenkopfkennung,          R   1
        stream.write("BGM+230+" & order("AuftragsNr") & "+9'") : i += 1                                         ' Belegart: Stornogutschrift  , Nummer (DK), Original/Abschrift 
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") : i += 1                                  ' Belegdatum R   6

        ' Writes FTX+REG IGL unless the address text for the invoice recipient ends with "+DE".
        If GetAdress(szGLNNr_Rechnungsempf, "FK_Kunde").EndsWith("+DE") = False Then
            stream.write("FTX+REG+1+IGL'") : i += 1
        End If

        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'") : i += 1
        End If

        ' NAD Segmente
        If szGLNNr_Rechnungsempf.Length > 0 Then

            stream.write("NAD+BY+" & szGLNNr_Rechnungsempf & "::9'") : i += 1
            ' The RFF+VA directly follows NAD+BY, so the VAT number belongs to the buyer party.
            If Not String.IsNullOrEmpty(RG("Kontierung_EG_ID_Nr")) Then
                stream.write("RFF+VA:" & RG("Kontierung_EG_ID_Nr") & "'") : i += 1
            End If

            stream.write("NAD+IV+" & szGLNNr_Rechnungsempf & "::9'") : i += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If

        ' Warenempfänger
        If szGLNNr_Warenempf.Length > 0 Then
            stream.write("NAD+DP+" & szGLNNr_Warenempf & "::9'") : i += 1

            ' Lieferadresse 
        ElseIf lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "' AND AuftragsKennung = 2") Then
            RaiseEvent Message("Adresse aus Lieferschein wird verwendet", "", LogIcons.Info)
            stream.write("NAD+DP+::ZZZ" & GetAdressFromLieferschein(order("Verweis_weiter_aus_nr")) & "'") : i += 1
            RaiseEvent Message("Lieferadresse exportiert", "", LogIcons.Success)

        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht im Freifeld angegeben oder Lieferschein existiert nicht", "", LogIcons.Error)
            Return False
        End If

        ' EDI 
        If String.IsNullOrEmpty(szGLNNr_Eigene) = False And szGLNNr_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & szGLNNr_Eigene & "::9'") : i += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", LogIcons.Error)
            Return False
        End If

        Dim z As Integer = 1
        For Each item As DataRow In orderitems.Rows

            ' Setting EAN index 0 picks the article code source. For AS1 to AS6, index 1 gives the
            ' szUserdefined column suffix. Otherwise the article number is trimmed and its hyphens
            ' removed, so "12-345 " becomes "12345".
            Select Case rw.Read("EAN", 0)
                Case EANTyp.Artikel
                    ArtikelNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ArtikelNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1) & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ArtikelNr = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End Select

            ' Positions come either from szPosNr or from the running counter z, which starts at 1.
            If selectedProfile.ItemPosNrAusDatei = True Then
                stream.write("LIN+" & item("szPosNr") & "++" & ArtikelNr & ":SRV'") : i += 1
            Else
                stream.write("LIN+" & z & "++" & ArtikelNr & ":SRV'") : i += 1
            End If

            ' This check runs after LIN is written, so on failure an incomplete line group stays
            ' in the stream.
            If String.IsNullOrEmpty(ArtikelNr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & item("ArtikelNr"), "", LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & item("ArtikelNr") & ":SA'") : i += 1
            ' There is no i += 1 here; the counter is handed to MultiLineTrimText along with the
            ' text.
            stream.write(MultiLineTrimText("IMD+A++:::", item("Artikel_Bezeichnung"), "'", i))
            ' Every line reports quantity 0.
            stream.write("QTY+47:0:PCE'") : i += 1
            stream.write("MOA+203:" & item("Summen_netto_nach_Aufrab").ToString.Replace(",", ".") & "'") : i += 1
            ' Unit price is net line sum divided by quantity, rounded to 2 places, with comma
            ' replaced by dot, so 10,00 / 3 gives "3.33".
            stream.write("PRI+AAA:" & Math.Round(item("Summen_netto_nach_Aufrab") / item("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'") : i += 1

            z = z + 1
        Next

        stream.write("UNS+S'") : i += 1
        ' The count adds 1 so that UNT includes itself. For example, if i is 9 after UNS, UNT
        ' carries 10.
        stream.write("UNT+" & i + 1 & "+" & order("SheetNr") & "'")
        ' UNZ reports one message and repeats the UNB reference SheetNr + 1.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function


End Class
