' Builds one EDIFACT INVOIC D.01B interchange for an order and writes it segment by segment to the
' class's stream. It writes a UNB header, then a first message with the invoice header,
' references, parties, one LIN group per item and a summary. A second message repeats the order
' totals under document code 393, and a UNZ closes the interchange. Order and item values come
' from the passed rows, other values from SQL lookups, and the profile's SpecialCode flags 1023,
' 1089 and 1095 switch optional segments. segmentcount restarts with each message so that its UNT
' can report the segment total.
Option Strict Off
Imports System.IO
Imports RenriRel.EDI.EDICode
Imports RenriRel.Main
Imports Renci.SshNet
Imports RestSharp

Partial Public Class EDI

    ''' <summary>
    ''' Needs at least one row in orderitems, because both TAX header segments read the VAT rate
    ''' from Rows(0). Returns False only when the own GLN, the buyer GLN or an item code is missing,
    ''' and by then the segments before that point are already in the stream.
    ''' </summary>
    Private Function WriteInvoiceEdekaD01B(order As DataRow, orderitems As DataTable, RG As DataRow, possum As DataTable) As Boolean
        Dim segmentcount As Integer
        Dim GLNEigene, GLNWarenEmpf, GLNRechnungsEmpf, GLNWarenEndempf, GLNKäufer, Artikel_EAN As String
        Dim Lieferdatum As Date
        Dim FirmaUmsatzID As String

        ' Rabatt is only shown in the log message; the PCD segment for SpecialCode 1089 writes
        ' 1.926 as a literal, so changing this value changes the log text alone.
        Dim Rabatt As Double = 1.926

        RaiseEvent Message("Rabatt von " & Rabatt & " wird verwendet", "", frmTransferImport.LogIcons.Info)


        Dim FirmaSteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        FirmaUmsatzID = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        GLNWarenEmpf = GetGLN(order, RG, GLNTyp.Warenempf, "")
        GLNEigene = GetGLN(order, RG, GLNTyp.Eigene, "")
        GLNRechnungsEmpf = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Unlike the other calls, this one passes the goods recipient GLN as the last argument
        ' instead of an empty string.
        GLNWarenEndempf = GetGLN(order, RG, GLNTyp.Warenendempf, GLNWarenEmpf)
        GLNKäufer = GetGLN(order, RG, GLNTyp.Käufer, "")

        segmentcount = 0

        'Segment UNB
        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            ' The + binds before &, so SheetNr 500 gives interchange reference 501, which UNZ
            ' repeats at the end. UNB is never counted in segmentcount because it sits outside the
            ' messages.
            stream.write("UNB+UNOC:3+" & GLNEigene & ":14+" & GLNRechnungsEmpf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        'Segment UNH
        stream.write("UNH+" & order("SheetNr") & "+INVOIC:D:01B:UN:EAN010'")
        ' Counting starts with UNH, so the UNT totals include the message header.
        segmentcount += 1

        'Segment BGM
        stream.write("BGM+380+" & order("AuftragsNr") & "+9'")
        segmentcount += 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        Lieferdatum = CDate(order("tsLieferTermin"))

        stream.write("DTM+35:" & Lieferdatum.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        stream.write("FTX+AAK+++Es bestehen Vereinbarungen, aus denen sich nachträgliche Minderungen des Entgeldes ergeben können'")
        segmentcount += 1

        stream.write("FTX+ABN+1+BA:LEI:246'")
        segmentcount += 1

        ' Index 0 takes the delivery note from the order linked by Verweis_weiter_aus_nr; indexes
        ' 1 to 6 read a user-defined column of this order; any higher index writes no DQ
        ' reference.
        If frmTransferEDIExport.cmbLSNrAus.SelectedIndex = 0 Then
            ' Single quotes are doubled in every value placed into these SQL literals.
            If lc.CheckExistance("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") Then
                stream.write("RFF+DQ:" & lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'") & "'")
                segmentcount += 1

                stream.write("DTM+171:" & CDate(lc.GetValue("SELECT Datum_erfassung FROM FK_Auftrag WHERE SheetNr = '" & order("Verweis_weiter_aus_nr").ToString.Replace("'", "''") & "'")).ToString("yyyyMMdd") & ":102'")
                segmentcount += 1
            Else
                RaiseEvent Message("kein Lieferschein zur Rechnung vorhanden", "", frmTransferImport.LogIcons.Error)
            End If
        ElseIf frmTransferEDIExport.cmbLSNrAus.SelectedIndex < 7 Then
            ' The column name is built from the index, so index 2 reads szuserdefined2.
            If Not String.IsNullOrEmpty(order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex)) Then
                stream.write("RFF+DQ:" & order("szuserdefined" & frmTransferEDIExport.cmbLSNrAus.SelectedIndex) & "'")
                segmentcount += 1
                ' With SpecialCode 1023 the reference date is the delivery date instead of the
                ' entry date.
                If selectedProfile.SpecialCode.Contains("1023") Then
                    stream.write("DTM+171:" & CDate(order("tsLieferTermin")).ToString("yyyyMMdd") & ":102'")
                Else
                    stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
                End If
                segmentcount += 1
            Else
                RaiseEvent Message("keine Lieferscheinnummer im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If

        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segmentcount += 1

            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentcount += 1
        End If

        ' szuserdefined3 also becomes the document number in the BGM of the second message.
        If Not String.IsNullOrEmpty(order("szuserdefined3")) Then
            stream.write("RFF+ABO:" & order("szuserdefined3") & "'")
            segmentcount += 1

            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segmentcount += 1
        End If

        stream.write("RFF+CT:20'")
        segmentcount += 1

        ' The own GLN was already tested for UNB, but only this check aborts the export.
        If Not String.IsNullOrEmpty(GLNEigene) And GLNEigene.Length = 13 Then
            stream.write("NAD+SU+" & GLNEigene & "::9'")
            segmentcount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        If Not String.IsNullOrEmpty(FirmaUmsatzID) Then
            stream.write("RFF+VA:" & FirmaUmsatzID.Replace(" ", "") & "'")
            segmentcount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' The delivery party is optional and is skipped without a message, whereas a missing buyer
        ' GLN below aborts the export.
        If GLNWarenEmpf.Length = 13 Then
            stream.write("NAD+DP+" & GLNWarenEmpf & "::9'")
            segmentcount += 1
        End If

        If GLNRechnungsEmpf.Length = 13 Then
            stream.write("NAD+BY+" & GLNRechnungsEmpf & "::9'")
            segmentcount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger(Käufer) GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "'")
        segmentcount += 1

        stream.write("CUX+2:EUR:4'")
        segmentcount += 1

        stream.write("ALC+A+++1+TD'")
        segmentcount += 1

        If selectedProfile.SpecialCode.Contains("1089") Then
            stream.write("PCD+3:1.926'")
            segmentcount += 1
        End If
        ' Amounts are written with a decimal point, so a discount of 12,50 becomes MOA+8:12.50.
        stream.write("MOA+8:" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        Dim lineitem As Integer = 1
        Dim ArtNr As String
        Dim allitemsnetto As Double = 0.0 'um zu schauen wie hoch der Gesamptreis ist

        For Each item As DataRow In orderitems.Rows
            ' The item code comes from the main barcode, from a user-defined article column chosen
            ' by the second EAN setting, or from the article number itself.
            Select Case rw.Read("EAN", 0, "")
                Case EANTyp.Artikel
                    ArtNr = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    ArtNr = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Case Else
                    ' For example, an article number of "12-345 " becomes 12345.
                    ArtNr = Replace(item("ArtikelNr").ToString.Trim, "-", "")
            End Select

            stream.write("LIN+" & lineitem & "++" & ArtNr & ":SRV'")
            segmentcount += 1

            ' With SpecialCode 1095, the XC1 reference is added only when the article's product
            ' group name equals the profile's ItemWarengruppe.
            If selectedProfile.SpecialCode.Contains("1095") AndAlso lc.CheckExistance("SELECT * FROM FK_Artikel a, FK_Warengruppe w WHERE a.ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "' AND a.WarengrpNr = w.WarengrpNr AND w.Bezeichnung = '" & Replace(selectedProfile.ItemWarengruppe, "'", "''") & "'") Then
                stream.write("RFF+XC1:DE-ÖKO-003'")
                segmentcount += 1
            End If

            ' This check runs after LIN is written, so on failure the LIN already sits in the
            ' stream.
            If String.IsNullOrEmpty(ArtNr) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, Artikelnummer " & item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            stream.write("PIA+1+" & item("ArtikelNr") & ":SA'")
            segmentcount += 1

            stream.write("IMD+C++IN::9'")
            segmentcount += 1


            ' Under SpecialCode 1095, an article that has a packaging code in szUserdefined1 gets
            ' its CU line on the packaging sub-line instead of here.
            If selectedProfile.SpecialCode.Contains("1095") Then
                If String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                    stream.write("IMD+C++CU::9'")
                    segmentcount += 1
                End If
            Else
                stream.write("IMD+C++CU::9'")
                segmentcount += 1
            End If


            ' Article numbers 318 and 3180, and any number containing Pfand, get the extra RC
            ' description line.
            If item("ArtikelNr") = "318" Or item("ArtikelNr") = "3180" Or item("ArtikelNr").ToString.Contains("Pfand") Then
                stream.write("IMD+C++RC::9'")
                segmentcount += 1
            End If


            ' segmentcount is handed to MultiLineTrimText and is not raised here, so any
            ' description segments are counted only by that call.
            stream.write(MultiLineTrimText("IMD+A++:::", item("Artikel_Bezeichnung"), "'", segmentcount))


            stream.write("QTY+47:" & item("Artikel_Menge").ToString.Replace(",", ".") & ":PCE'")
            segmentcount += 1

            stream.write("MOA+203:" & item("Summen_netto").ToString.Replace(",", ".") & "'")
            ' The running net sum feeds MOA+79 in the summary; the addition is late-bound under
            ' Option Strict Off.
            allitemsnetto += item("Summen_netto")
            segmentcount += 1

            stream.write("PRI+AAB:" & item("Summen_preis").ToString.Replace(",", ".") & ":::1:PCE'")
            segmentcount += 1

            stream.write("TAX+7+VAT+++:::" & item("Summen_ust_proz") & "'")
            segmentcount += 1

            ' lineitem now holds the next free line number, which a packaging sub-line takes
            ' before the next article.
            lineitem += 1


            'hier die Verpackungsummschließungen
            If selectedProfile.SpecialCode.Contains("1095") AndAlso Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                ' The sub-line points back to its parent: an article written as LIN 3 produces
                ' LIN+4++code:SRV+1:3, and lineitem then moves on to 5.
                stream.write("LIN+" & lineitem & "++" & lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":SRV+1:" & lineitem - 1 & "'")
                segmentcount += 1

                stream.write("IMD+C++CU::9'")
                segmentcount += 1

                If Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) Then
                    stream.write("QTY+59:" & lc.GetValue("SELECT szUserdefined2 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'") & ":PCE'")
                    segmentcount += 1
                Else
                    ' Without a quantity in szUserdefined2 the sub-line still gets quantity 1, and
                    ' the gap is only logged.
                    stream.write("QTY+59:1:PCE'")
                    segmentcount += 1
                    RaiseEvent Message("Mengenangabe im Freifeldd 2 fehlt, Artikel " & item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                End If

                lineitem += 1
            End If


        Next

        'ENDSUMME MIT PFAND ETC.
        'Segment UNS
        stream.write("UNS+S'")
        segmentcount += 1

        stream.write("MOA+77:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+79:" & allitemsnetto.ToString.Replace(",", ".") & "'")
        segmentcount += 1

        ' The net total is the gross total minus the VAT, for example 119.00 minus 19.00 gives
        ' MOA+125:100.00.
        stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+131:-" & order("Konditionen_Rabatt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'") 'Steuerbetrag
        segmentcount += 1

        ' The + 1 counts the UNT segment itself.
        stream.write("UNT+" & segmentcount + 1 & "+" & order("SheetNr") & "'")

        ' The second message keeps its own count, starting again from its UNH.
        segmentcount = 0 'neuer offset, da anderer Nachrichtenrumpf

        'RECHNUNG MIT PFAND ETC
        'Segment UNH
        stream.write("UNH+" & order("SheetNr") + 1 & "+INVOIC:D:01B:UN:EAN010'")
        segmentcount += 1

        stream.write("BGM+393+" & order("szuserdefined3") & "+9'")
        segmentcount += 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segmentcount += 1

        stream.write("RFF+CT:20'")
        segmentcount += 1

        ' In this message, missing GLNs only drop their NAD segments, with no message and no early
        ' return.
        If GLNEigene.Length = 13 Then
            stream.write("NAD+SU+" & GLNEigene & "::9'")
            segmentcount += 1
        End If

        If GLNRechnungsEmpf.Length = 13 Then
            stream.write("NAD+CPE+" & GLNRechnungsEmpf & "::9'")
            segmentcount += 1
        End If

        If GLNRechnungsEmpf.Length = 13 Then
            stream.write("NAD+PR+" & GLNRechnungsEmpf & "::9'")
            segmentcount += 1
        End If

        If GLNEigene.Length = 13 Then
            stream.write("NAD+PE+" & GLNEigene & "::9'")
            segmentcount += 1
        End If

        stream.write("TAX+7+VAT+++:::" & orderitems.Rows(0).Item("Summen_ust_proz") & "'")
        segmentcount += 1

        stream.write("CUX+2:EUR:4'")
        segmentcount += 1

        stream.write("UNS+S'")
        segmentcount += 1

        stream.write("MOA+86:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+125:" & (order("Summen_gesamt") - order("Summen_ust_gesamt")).ToString.Replace(",", ".") & "'")
        segmentcount += 1

        stream.write("MOA+124:" & order("Summen_ust_gesamt").ToString.Replace(",", ".") & "'") 'Umsatzsteuer
        segmentcount += 1

        stream.write("MOA+9:" & order("Summen_gesamt").ToString.Replace(",", ".") & "'")
        segmentcount += 1

        ' With all four NAD segments present, the count reaches 15 here, so UNT reports 16.
        stream.write("UNT+" & segmentcount + 1 & "+" & order("SheetNr") + 1 & "'") 'Teil 2 Ende mit der SheetNr + 1

        ' The message count is fixed at 2, matching the two UNH segments written above.
        stream.write("UNZ+2+" & order("SheetNr") + 1 & "'")

        Return True

    End Function

End Class
