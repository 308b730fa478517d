' Writes one EDIFACT DESADV delivery notice for an order to the shared stream, from the order
' header row, its item rows and the RG row used for GLN lookup. Header, party and item segments
' are written in a fixed order, and segmentsum counts every segment from UNH onward so the closing
' UNT can carry the total. The order's SheetNr is the message reference in UNH and UNT, and
' SheetNr + 1 is the interchange reference in UNB and UNZ. Missing data is reported through the
' Message event; only a missing or wrong-length own GLN makes the function return False.
Imports LexCom.CBase

Imports System.Data.SqlClient
Imports System.IO
Partial Public Class EDI

#Region "Write Nachrichten"

#Region "Lieferavis"


#Region "Garvavex"
    Private Function WriteDeliveryGarvavex(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' ISNULL turns a missing EU VAT ID of company 1 into an empty string, which the RFF+VA
        ' step below treats as not set.
        Dim UstIDFirma As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN_Warenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLNeigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        Dim GLN_Warenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        ' Counts the segments written after UNB. UNB itself is not counted, because the UNT count
        ' covers only UNH through UNT.
        Dim segmentsum As Integer = 0

        ' Without a 13-character own GLN only an error is raised here and no UNB is written. The
        ' same check before NAD+SU then returns False.
        If Not String.IsNullOrEmpty(GLNeigene) And GLNeigene.Length = 13 Then
            stream.write("UNB+UNOC:3+" & GLNeigene & ":14+4250547400009:14+" & Now.ToString("yyMMdd:HHmm") & "+" & (order.Item("SheetNr") + 1) & "'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        stream.write("UNH+" & order.Item("SheetNr") & "+DESADV:D:01B:UN:EAN007'")
        segmentsum += 1
        stream.write("BGM+351+" & order.Item("AuftragsNr") & "+9'")
        segmentsum += 1

        stream.write("DTM+137:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
        segmentsum += 1

        ' The delivery date is used only if it parses as a date and its year is after 2020. For
        ' example, a tsLieferTermin in 1900 or a non-date value falls back to the capture date.
        If IsDate(order("tsLieferTermin")) Then
            If CDate(order("tsLieferTermin")).Year > 2020 Then
                stream.write("DTM+35:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                segmentsum += 1
            Else
                stream.write("DTM+35:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentsum += 1
            End If
        Else
            stream.write("DTM+35:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentsum += 1
        End If

        ' When an order number exists, it and the capture date as DTM+171 are written as a pair.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentsum += 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentsum += 1
        End If

        If Not String.IsNullOrEmpty(GLNeigene) And GLNeigene.Length = 13 Then   'wird vom Agenten übernommen 
            stream.write("NAD+SU+" & GLNeigene & "::9" & GetAdress(GLNeigene, "FK_Kunde", False) & "'")
            segmentsum += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(UstIDFirma) Then    'wird vom Agenten übernommen 
            stream.write("RFF+VA:" & UstIDFirma.Replace(" ", "") & "'")
            segmentsum += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' An invoice recipient GLN that is set but not 13 characters long writes nothing. Only
        ' when it is empty does the goods recipient GLN serve as both BY and IV.
        If Not String.IsNullOrEmpty(GLN_Rechnungsempf) Then
            If GLN_Rechnungsempf.Length = 13 Then
                stream.write("NAD+BY+" & GLN_Rechnungsempf & "::9'")
                segmentsum += 1
            End If
        Else
            If Not String.IsNullOrEmpty(GLN_Warenempf) Then
                stream.write("NAD+BY+" & GLN_Warenempf & "::9'")
                segmentsum += 1
                stream.write("NAD+IV+" & GLN_Warenempf & "::9'")
                segmentsum += 1
            End If
        End If

        ' This NAD+BY with the customer number is written in every case, in addition to any
        ' GLN-based BY above.
        stream.write("NAD+BY+" & order.Item("KundenNr") & "::91'")
        segmentsum += 1

        If Not String.IsNullOrEmpty(GLN_Warenempf) Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9'")
            segmentsum += 1
        End If

        stream.write("CPS+1'")
        segmentsum += 1

        ' LinSum numbers the LIN segments from 1 upward per item row, unless the profile takes
        ' szPosNr from the file.
        Dim LinSum As Integer = 1
        Dim Anzahl As Double = 1
        For Each item As DataRow In orderitems.Rows
            '####Barcode
            Dim setting As String = rw.Read("EAN", 0, "")
            Dim Ean As String = ""

            If setting = CStr(0) Then
                Ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString().Replace("'", "''") & "'")
            ElseIf setting = CStr(1) OrElse setting = CStr(2) OrElse setting = CStr(3) OrElse setting = CStr(4) OrElse setting = CStr(5) OrElse setting = CStr(6) Then
                Ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString().Replace("'", "''") & "'")
            Else
                Ean = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End If

            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & item("szPosNr") & "'")
            Else
                stream.write("LIN+" & LinSum & "'")
            End If
            segmentsum += 1
            stream.write("PIA+5+" & item("ArtikelNr") & ":SA'")
            segmentsum += 1
            ' segmentsum is passed into this call, while the other writes are each followed by
            ' their own increment.
            stream.write(MultiLineTrimTextExpert("IMD+F++:::", item("Artikel_Bezeichnung"), 5, "'", segmentsum, 2))
            ' Val parses with "." as the decimal sign. ToString may print a comma under the
            ' current culture, so commas are replaced: 2.5 printed as "2,5" is written as "2.5".
            Anzahl = Val(item("Artikel_Menge"))
            stream.write("QTY+12:" & Anzahl.ToString.Replace(",", ".") & ":PCE'")
            segmentsum += 1
            stream.write("QTY+59:" & Anzahl.ToString.Replace(",", ".") & ":PCE'")
            segmentsum += 1

            stream.write("FTX+ZZZ+1++MwSt:" & Math.Round(item("Summen_ust_proz"), 2).ToString.Replace(",", ".") & "'")
            segmentsum += 1
            stream.write("MOA+146:" & Math.Round(item("Summen_preis"), 4).ToString.Replace(",", ".") & ":EUR'")
            segmentsum += 1

            ' The deposit list is matched with semicolons on both sides, so it must start and end
            ' with ";". With ";100;200;", item 100 matches but item 10 does not. Matching items
            ' get MOA+227 with the plain net sum, and all others get MOA+203 with the net sum
            ' after discount.
            If Not String.IsNullOrEmpty(item("ArtikelNr")) AndAlso selectedProfile.ItemPfandArtikelNr.Contains(";" & item("ArtikelNr") & ";") Then
                stream.write("MOA+227:" & Math.Round(item("Summen_netto"), 4).ToString().Replace(",", ".") & ":EUR'")
                segmentsum += 1
            Else
                stream.write("MOA+203:" & Math.Round(item("Summen_netto_nach_Aufrab"), 4).ToString().Replace(",", ".") & ":EUR'")
                segmentsum += 1
            End If

            ' The order reference and its date are repeated inside every item group, here as
            ' DTM+4.
            If Not String.IsNullOrEmpty(order("BestellNr")) Then
                stream.write("RFF+ON:" & order("BestellNr") & "'")
                segmentsum += 1

                stream.write("DTM+4:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                segmentsum += 1
            End If

            LinSum += 1
        Next

        ' Adds 1 for UNT itself. For example, a header of UNH, BGM and two DTMs (4) plus one NAD
        ' (5) gives UNT+6.
        stream.write("UNT+" & segmentsum + 1 & "+" & order.Item("SheetNr") & "'")
        ' The interchange holds a single message, and its reference must equal the SheetNr + 1
        ' written in UNB.
        stream.write("UNZ+1+" & (order.Item("SheetNr") + 1) & "'")
        Return True

    End Function
#End Region
#End Region


#End Region

End Class
