' Builds an EDIFACT DESADV despatch advice for one order and writes it segment by segment to the
' shared stream. It returns False as soon as the own GLN or an item EAN is missing, and True once
' the trailers are written. Header dates and references come from database lookups and GetGLN. The
' party NAD segments are copied from the stored source message for the order's VorgangNr.
' SegmentCount is raised after every segment from UNH on, so the UNT trailer can report the
' message length.
Imports Renci.SshNet
Imports System.IO

Partial Public Class EDI
#Region "EDI"

    Private Function WriteDeliveryHagebau(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim SteuerNummer As String = Main.lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UstID As String = Main.lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLN_Warenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_RechnungsEmpf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The end consignee GLN falls back to the goods recipient GLN when GetGLN finds none.
        Dim GLN_WarenEmpfEnd As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim linNr As Integer
        Dim i As Integer
        Dim EAN As String
        Dim SegmentCount As Integer = 0
        Dim stück As Integer
        Dim m As Integer
        Dim PosNr As Integer

        ' A GLN must have exactly 13 digits; with a missing or short own GLN no UNB is written,
        ' and only the NAD+SU check further down stops the method.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' With special code 1003 the UNB still names the invoice recipient as receiver, and
            ' only afterwards is GLN_RechnungsEmpf replaced by the end consignee GLN. The control
            ' reference is SheetNr + 1, so SheetNr 41 gives 42, matching UNZ at the end.
            If Main.selectedProfile.SpecialCode.Contains("1003") Then  'hagebau liefert direkt an Absender auslesen endempfänger
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_RechnungsEmpf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                GLN_RechnungsEmpf = GLN_WarenEmpfEnd
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_RechnungsEmpf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The message reference is SheetNr itself and is repeated in UNT; UNH is the first segment
        ' counted.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:01B:UN:EAN007'")
        SegmentCount += 1
        stream.write("BGM+351::9+" & order("AuftragsNr") & "+9'")       '9 = Ursprung oder 35 = Kopie
        SegmentCount += 1
        ' Format 102 is CCYYMMDD. The document and despatch dates are today and the delivery date
        ' is three days later, so on 2 March 17 reads the 5th.
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        SegmentCount += 1
        stream.write("DTM+11:" & Now.ToString("yyyyMMdd") & ":102'")
        SegmentCount += 1
        stream.write("DTM+17:" & Now.AddDays(3).ToString("yyyyMMdd") & ":102'")
        SegmentCount += 1
        ' The order number goes into RFF+ON. DTM+171 takes the entry date of the FK_Auftrag row
        ' with AuftragsKennung 1 and the same BestellNr; single quotes are doubled to keep the SQL
        ' literal intact.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            SegmentCount += 1

            Dim BestellNrDatum As Date = Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 1 AND BestellNr = '" & order("BestellNr").ToString.Replace("'", "''") & "'")
            stream.write("DTM+171:" & BestellNrDatum.ToString("yyyyMMdd") & ":102'")
            SegmentCount += 1
        End If
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            ' RFF+VN carries the AuftragsNr of that same matching FK_Auftrag row.
            stream.write("RFF+VN:" & Main.lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND BestellNr = '" & order("BestellNr").ToString.Replace("'", "''") & "'") & "'")
            SegmentCount += 1

            Dim BestellNrDatum As Date = Main.lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE AuftragsKennung = 1 AND BestellNr = '" & order("BestellNr").ToString.Replace("'", "''") & "'")
            stream.write("DTM+171:" & BestellNrDatum.ToString("yyyyMMdd") & ":102'")
            SegmentCount += 1
        End If
        'lieferscheinNR (Delivery number) in RFF zusatz code DQ bei hagebau
        stream.write("RFF+DQ:" & order("AuftragsNr") & "'") 'bei Hagebau: Lieferscheinnummer ist nicht vorhanden
        SegmentCount += 1
        ' This DTM+171 uses the entry date of the delivered order itself, not the looked-up row.
        stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'") 'bei Hagebau: Receiptdate muss auch rein (ChangeData 25.1b)
        SegmentCount += 1

        ' Each NAD segment is written verbatim as stored for this VorgangNr; when the lookup
        ' returns empty, the segment is skipped and not counted.
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+BY", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+BY", -1))			'bestellungEMPFÄNGER Buying Party
            SegmentCount += 1
        End If

        'Deliver to Address
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+DP", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+DP", -1))			'Warenempfänger
            SegmentCount += 1
        End If

        'dies wird nicht in Hagebau EDI verwendet
        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+UC", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+UC", -1))
            SegmentCount += 1
        End If

        'Absender hagebau
        If Not String.IsNullOrEmpty(GLN_Eigene) AndAlso GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9'")  '::9 (hinzugefügt) als Pflichtfeld geändert
            SegmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+PW", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+PW", -1))
            SegmentCount += 1
        End If

        If Not String.IsNullOrEmpty(Me.GetEDIfromSource(order("VorgangNr"), "NAD+UD", -1)) Then
            stream.write(Me.GetEDIfromSource(order("VorgangNr"), "NAD+UD", -1))
            SegmentCount += 1
        End If

        'CPS Struktur Palette
        stream.write("CPS+1'")
        SegmentCount += 1


        ' The weight is rounded to whole kilograms with Math.Round's default banker's rounding, so
        ' 12.6 gives 13 and 12.5 gives 12.
        If order("dftSummen_Gewicht") > 0 Then
            stream.write("MEA+PD+AAD+KGM:" & Math.Round(order("dftSummen_Gewicht")) & "'")
            SegmentCount += 1
        End If

        ' PackageCount is fixed at 1, so the inner item loop runs once per row with i always 1.
        Dim PackageCount As Integer = 1
        stream.write("PAC+" & PackageCount & "+:50+201::9'")         '50	Implies Pallet No euro Pal	9	Stackable EU pallet
        SegmentCount += 1

        ' CPS+2+1 opens level 2 under parent level 1, and every LIN group below belongs to it.
        stream.write("CPS+2+1'")
        SegmentCount += 1
        stream.write("PAC+" & PackageCount & "+:50:1+201::9'")   '201	Europalette 800mm x 1200mm	9	Stackable EU pallet
        SegmentCount += 1

        linNr = 1
        m = 1

        For Each orderitem As DataRow In orderitems.Rows

            For i = 1 To PackageCount

                ' The configured EAN source decides the code: the main barcode, an szUserdefined
                ' column whose suffix comes from setting field 1, or else the item number with
                ' hyphens removed, so "AB-12-3" becomes "AB123".
                Select Case Main.rw.Read("EAN", 0, "")
                    Case EANTyp.Artikel
                        EAN = Main.lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                        EAN = Main.lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & orderitem("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case Else
                        EAN = Replace(orderitem("ArtikelNr").ToString.Trim, "-", "")
                End Select

                ' Line numbers come either from the file's szPosNr or from linNr, which starts at
                ' 1 and rises by one per written line.
                If Main.selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & orderitem("szPosNr") & "++" & EAN & ":SRV'")
                Else
                    stream.write("LIN+" & linNr & "++" & EAN & ":SRV'")
                End If
                SegmentCount += 1

                ' The LIN segment with the empty EAN has already been written when this returns
                ' False.
                If String.IsNullOrEmpty(EAN) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & orderitem("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    Return False
                End If

                stream.write("PIA+1+" & orderitem("ArtikelNr") & ":SA'")
                SegmentCount += 1
                stream.write(Me.MultiLineTrimText("IMD+A++:::", orderitem("Artikel_Bezeichnung"), "'", SegmentCount))
                If i = 1 Then   'GIVES OUT REMEINDER (ARTICELS NOT IN THE PACK SIZE)
                    ' Worked example: Artikel_Menge 25 with a pack count of 10 gives Fix(2.5) = 2
                    ' (Fix truncates the fraction) plus 25 Mod 10 = 5, so 7 is
                    ' written.
                    m = CInt(Fix(Val(orderitem("Artikel_Menge")) / GetItemPackcount(orderitem, "@@", "@"))) + CInt(Val(orderitem("Artikel_Menge"))) Mod GetItemPackcount(orderitem, "@@", "@")
                Else
                    m = CInt(Val(orderitem("Artikel_Menge")) / GetItemPackcount(orderitem, "@@", "@"))
                End If
                ' QTY+12 carries the despatched quantity m computed above.
                stream.write("QTY+12:" & m.ToString.Replace(",", ".") & ":PCE'")
                SegmentCount += 1

                ' Items whose PosText contains "&&" get a second QTY segment, qualifier 192, with
                ' the same m.
                If orderitem("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+192:" & m.ToString.Replace(",", ".") & ":PCE'")
                    SegmentCount += 1
                End If

                ' Each line repeats the order number and the delivery reference written in the
                ' header.
                If Not String.IsNullOrEmpty(order("BestellNr")) Then
                    stream.write("RFF+ON:" & order("BestellNr") & "'")
                    SegmentCount += 1
                End If

                stream.write("RFF+DQ:" & order("AuftragsNr") & "'") 'bei Hagebau: Lieferscheinnummer ist nicht vorhanden

                SegmentCount += 1

                linNr = linNr + 1
            Next

        Next

        ' SegmentCount already includes UNH, and the +1 adds UNT itself; 20 counted segments give
        ' UNT+21.
        stream.write("UNT+" & SegmentCount + 1 & "+" & order("SheetNr") & "'") '+1 da anfang + ende gezehlt wird
        ' UNZ reports one message and repeats the SheetNr + 1 control reference from UNB.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function
#End Region

End Class
