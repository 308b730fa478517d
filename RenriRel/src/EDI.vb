' Writes an EDIFACT ORDRSP order response for one order and opens or closes the text stream it is
' written to. Open must run first because it sets the shared stream from the profile's encoding,
' and close releases it afterwards. WriteResponseHagebau builds the message from the order row,
' its item rows and the invoice row. It looks up GLNs through GetGLN and article barcodes through
' lc, then writes every segment in order, from the UNB interchange header to the UNZ trailer. It
' returns False and logs a Message event as soon as a required GLN or GTIN is missing.
Imports System.IO
Imports System.Text
Imports LexCom

Partial Public Class EDI
    Public Event Message As MessageEventHandler
    Public Event ProgressBar As ProgressBarEventHandler

    ''' <summary>
    ''' Reset to False each time Open is called, so every opened file starts without a written order
    ''' head.
    ''' </summary>
    Dim orderhead_written As Boolean
    Dim orderhead_id As String

    ''' <summary>
    ''' Encoding 0 gives UTF-8 and 1 gives ISO-8859-1. Writing overwrites the file, since the append
    ''' flag is False, while reading may still switch encoding if a byte order mark is found. Any
    ''' other encoding value leaves stream unassigned yet returns True, and only an exception while
    ''' opening returns False.
    ''' </summary>
    Public Function Open(ByVal path As String, Optional writedata As Boolean = False) As Boolean
        orderhead_written = False
        Try
            If writedata Then
                Select Case selectedProfile.Dateicodierung
                    Case 0
                        stream = New System.IO.StreamWriter(path, False, Encoding.UTF8)
                        RaiseEvent Message("UTF8 gewählt", "", frmTransferImport.LogIcons.Info)
                    Case 1
                        stream = New System.IO.StreamWriter(path, False, Encoding.GetEncoding("ISO-8859-1"))
                        RaiseEvent Message("ISO-8859 gewählt", "", frmTransferImport.LogIcons.Info)
                End Select
            Else
                Select Case selectedProfile.Dateicodierung
                    Case 0
                        stream = New System.IO.StreamReader(path, Encoding.UTF8, True)
                        RaiseEvent Message("UTF8 gewählt", "", frmTransferImport.LogIcons.Info)
                    Case 1
                        stream = New System.IO.StreamReader(path, Encoding.GetEncoding("ISO-8859-1"), True)
                        RaiseEvent Message("ISO-8859 gewählt", "", frmTransferImport.LogIcons.Info)
                End Select
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Closing a StreamWriter flushes its buffer, so written segments reach the file only once this
    ''' runs.
    ''' </summary>
    Sub close()
        stream.Close()
    End Sub

    ''' <summary>
    ''' Any segments already written stay in the stream when the function returns False part-way
    ''' through.
    ''' </summary>
    Private Function WriteResponseHagebau(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim steuerNr As String = CStr(lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')"))
        Dim euId As String = CStr(lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1"))

        Dim gln_nr_warenEG As String = GetGLN(order, RG, GLNTyp.Warenempf, "")

        Dim gln_nr_eigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")

        'Faktura-GLN
        Dim gln_nr_rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")

        Dim gln_warenE As String = GetGLN(order, RG, GLNTyp.Warenendempf, gln_nr_warenEG)


        ' Single quotes in the customer number are doubled so the value stays inside the SQL
        ' string literal.
        Dim rgGruppe As String = (lc.GetValue("SELECT Kontierung_EG_ID_Nr FROM FK_Kunde WHERE KundenNr = '" & order("KundenNr").ToString.Replace("'", "''") & "'"))

        Dim gln_nr_kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Counts segments from UNH onwards for the UNT trailer; UNB and UNZ are not counted.
        Dim cnt As Integer = 0

        Dim GTINs As String = ""

        If selectedProfile.OrderAbsenderEDIChk And Not String.IsNullOrEmpty(order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF)) Then
            ' When the profile enables it and the order's user field holds a value, that field is
            ' the UNB recipient instead of the invoice GLN. The interchange reference is SheetNr +
            ' 1, and UNZ below repeats the same value.
            stream.write("UNB+UNOC:3+" & gln_nr_eigene & ":14+" & order("szUserdefined" & selectedProfile.OrderAbsenderEDIFF) & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
        Else
            If Not String.IsNullOrEmpty(gln_nr_eigene) Then
                If selectedProfile.SpecialCode.Contains("1101") Then
                    stream.write("UNB+UNOC:3+" & gln_nr_eigene & ":14+" & gln_nr_rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                    ' After the UNB header is written, special code 1101 makes the NAD+IV segment
                    ' below use the end-recipient GLN instead of the invoice GLN.
                    gln_nr_rechnungsempf = gln_warenE
                Else
                    stream.write("UNB+UNOC:3+" & gln_nr_eigene & ":14+" & gln_nr_rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                End If

            Else
                ' Writing continues without a UNB header; the missing own GLN only aborts the
                ' function at the NAD+SU check below.
                RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        stream.write("UNH+" & order("SheetNr") & "+ORDRSP:D:01B:UN:EAN009'")
        cnt += 1

        stream.write("BGM+231+" & order("AuftragsNr") & "+29'")
        cnt += 1

        ' Qualifier 203 marks the date as CCYYMMDDHHMM, matching the twelve-digit format string.
        stream.write("DTM+137:" & Now().ToString("yyyyMMddHHmm") & ":203'")
        cnt += 1

        stream.write("RFF+ON:" & order("BestellNr") & "'")
        cnt += 1

        ' GetEDIfromSource returns complete segments, which are written verbatim and counted.
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+BY", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+BY", -1))
            cnt += 1
        End If
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+PO", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+PO", -1))
            cnt += 1
        End If

        'Faktura an
        If Not String.IsNullOrEmpty(gln_nr_rechnungsempf) Then
            ' GLNs are 13 digits; a non-empty value of any other length stops the message with
            ' False.
            If gln_nr_rechnungsempf.Length = 13 Then
                stream.write("NAD+IV+" & gln_nr_rechnungsempf & "::9'")
                cnt += 1
            Else
                RaiseEvent Message("RG GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        'Warenempfänger 
        If Not String.IsNullOrEmpty(gln_nr_warenEG) Then
            If gln_nr_warenEG.Length = 13 Then
                stream.write("NAD+DP+" & gln_nr_warenEG & "::9'")
                cnt += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        'Lieferant
        If Not String.IsNullOrEmpty(gln_nr_eigene) Then
            stream.write("NAD+SU+" & gln_nr_eigene & "::9'")
            cnt += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("CUX+2:EUR'")
        cnt += 1

        Dim lnrcnt As Integer = 1
        Dim itemvorgabe As String = ""

        For Each row As DataRow In orderitems.Rows
            ' The value read here picks the GTIN source. It is either the article's main barcode
            ' or a user-defined article field whose number is the second value read. Otherwise the
            ' article number is used with hyphens removed, so "12-345-6" becomes "123456".
            itemvorgabe = rw.Read("EAN", 0, "")
            Select Case itemvorgabe
                'EAN Code aus Standard-Artikeltabellenfeld
                Case EANTyp.Artikel
                    GTINs = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    GTINs = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & row("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    GTINs = Replace(row("ArtikelNr").ToString.Trim, "-", "")
            End Select

            If selectedProfile.ItemPosNrAusDatei Then
                ' If the file's position number equals the running counter, the position is scaled
                ' by ten, so szPosNr 3 on the third row gives LIN+30. Otherwise the file value is
                ' used as is, so szPosNr 7 on the third row gives LIN+7.
                If row("szPosNr") = lnrcnt Then
                    stream.write("LIN+" & lnrcnt * 10 & "+5+" & GTINs & ":SRV'")
                Else
                    stream.write("LIN+" & row("szPosNr") & "+5+" & GTINs & ":SRV'")
                End If
            Else
                stream.write("LIN+" & lnrcnt & "+5+" & GTINs & ":SRV'")
            End If
            cnt += 1

            ' The check follows the LIN write, so an empty GTIN aborts after its LIN segment is
            ' already in the stream.
            If String.IsNullOrEmpty(GTINs) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
            stream.write("PIA+1+" & row("ArtikelNr") & ":SA'")
            cnt += 1

            ' cnt is handed to MultiLineTrimText, and no increment follows here for the IMD text.
            stream.write(MultiLineTrimText("IMD+A++:::", row("Artikel_Bezeichnung"), "'", cnt))

            stream.write("QTY+21:" & row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            cnt += 1

            stream.write("QTY+12:" & row("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            cnt += 1

            stream.write("DTM+17:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
            cnt += 1

            ' Unit price is the discounted net line sum divided by quantity and rounded to two
            ' places, so 25 / 3 gives 8.33. The decimal comma is turned into a dot for EDIFACT.
            stream.write("PRI+AAA:" & Math.Round(row("Summen_netto_nach_Aufrab") / row("Artikel_Menge"), 2).ToString.Replace(",", ".") & ":::1:PCE'")
            cnt += 1

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("RFF+LI:" & row("szPosNr") & "'")
                cnt += 1
            End If

            lnrcnt += 1
        Next
        stream.write("UNS+S'")
        cnt += 1

        ' Total is the net amount minus the condition discount, for example 100 - 5 gives
        ' MOA+79:95.
        stream.write("MOA+79:" & (order("Summen_netto_haupt") - order("Konditionen_Rabatt")).ToString.Replace(",", ".") & "'")
        cnt += 1

        ' lnrcnt starts at 1 and rises once per item, so this is the item count, and 0 for an
        ' empty item table.
        stream.write("CNT+2:" & lnrcnt - 1 & "'")
        cnt += 1

        ' The +1 counts the UNT segment itself, so with cnt at 20 the trailer reads UNT+21.
        stream.write("UNT+" & cnt + 1 & "+" & order("SheetNr") & "'")

        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True

    End Function

End Class
