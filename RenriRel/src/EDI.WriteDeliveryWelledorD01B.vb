' Writes one EDIFACT DESADV D.01B despatch advice for an order, segment by segment, to the shared
' stream. The party GLNs are resolved first, and orders billed to one fixed GLN are handed to
' WriteDeliveryWelledorD01BWS before anything is written. The rest goes out in a set order:
' interchange and message headers, dates, order reference, parties, contact, packaging, then one
' line group per item and the trailers. segcount counts every segment from UNH onward so the UNT
' total matches. A missing or wrong-length GLN or an empty item code logs an error and returns
' False, with the segments written so far left in the stream.
Imports System.IO
Imports RenriRel.ApplicationStartup
Imports RenriRel.DBAccess
Imports RestSharp
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports PdfSharp.Pdf

Partial Public Class EDI

    Private Function WriteDeliveryWelledorD01B(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        Dim EUSteuernr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")

        Dim GLN_Warenempf = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempf = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The final-recipient lookup gets GLN_Warenempf where the other lookups get an empty
        ' string.
        Dim GLN_Warenendempf = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Kaeufer = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim segcount As Integer = 0
        ' Orders billed to this number go to WriteDeliveryWelledorD01BWS before anything is
        ' written here.
        If GLN_Rechnungsempf = "4335347799154" Then
            Return WriteDeliveryWelledorD01BWS(order, orderitems, RG)
        End If
        ' When the own GLN is unusable, no UNB is written and only a message is raised here; the
        ' party check below then stops the method with False.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' Both branches write the same UNB. Profiles with special code 1003 also make the
            ' final recipient the buyer used in NAD+BY.
            If selectedProfile.SpecialCode.Contains("1003") Then
                ' The interchange reference is SheetNr + 1, and the message reference is SheetNr.
                ' UNZ repeats SheetNr + 1, so for SheetNr 41 this gives UNB …+42, UNH+41 and
                ' UNZ+1+42.
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+4335347000007:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM'")
                GLN_Kaeufer = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+4335347000007:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:01B:UN:EAN007'")
        ' UNB is not counted; counting starts with UNH.
        segcount = segcount + 1
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'")
        segcount = segcount + 1

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        segcount = segcount + 1
        ' A date from the profile's user-defined order field wins over tsLieferTermin. Each date
        ' found gives DTM+11 and a DTM+17 derived by GetDeliveryDate with arguments 2 and True.
        If selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                Dim ddate As Date = order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                stream.write("DTM+11:" & ddate.ToString("yyyyMMdd") & ":102'")
                segcount = segcount + 1
                stream.write("DTM+17:" & CDate(GetDeliveryDate(ddate, 2, True)).ToString("yyyyMMdd") & ":102'")
                segcount = segcount + 1
            ElseIf IsDate(order("tsLieferTermin")) Then
                Dim lieftem As Date = order("tsLieferTermin")
                ' Delivery dates in 2010 or earlier count as unset and are replaced by the current
                ' date.
                If lieftem.Year > 2010 Then

                    stream.write("DTM+11:" & lieftem.ToString("yyyyMMdd") & ":102'")
                    segcount = segcount + 1
                    stream.write("DTM+17:" & CDate(GetDeliveryDate(lieftem, 2, True)).ToString("yyyyMMdd") & ":102'")
                    segcount = segcount + 1

                Else
                    lieftem = Now
                    stream.write("DTM+11:" & lieftem.ToString("yyyyMMdd") & ":102'")
                    segcount = segcount + 1
                    stream.write("DTM+17:" & CDate(GetDeliveryDate(lieftem, 2, True)).ToString("yyyyMMdd") & ":102'")
                    segcount = segcount + 1
                    RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft, aktuelles Datum wird verwendet", "", frmTransferImport.LogIcons.Info)
                End If

            Else
                ' If neither field holds a date, no delivery DTM segments are written and the
                ' message still goes out.
                RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Info)
            End If
        End If
        ' The order reference and its capture date (DTM+171) are written only when a BestellNr is
        ' present.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            segcount = segcount + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            segcount = segcount + 1
        End If
        ' An empty buyer GLN falls back to the delivery-party GLN. A non-empty one that is not 13
        ' characters stops the message.
        If Not String.IsNullOrEmpty(GLN_Kaeufer) Then
            If GLN_Kaeufer.Length = 13 Then
                stream.write("NAD+BY+" & GLN_Kaeufer & "::9'")
                segcount = segcount + 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        Else
            stream.write("NAD+BY+" & GLN_Warenempf & "::9'")
            segcount = segcount + 1
        End If

        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9'")
            segcount = segcount + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If GLN_Warenempf.Length = 13 Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9'")
            segcount = segcount + 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' Fixed contact, phone and e-mail segments, identical in every message.
        stream.write("CTA++:Erika Muster'")
        segcount = segcount + 1
        stream.write("COM+089123456789:TE'")
        segcount = segcount + 1
        stream.write("COM+erika.muster@haendler.example:EM'")
        segcount = segcount + 1
        stream.write("CPS+1'")
        segcount = segcount + 1
        Dim posnr As Integer = 1
        Dim menge As Integer = 1
        Dim art As String
        For Each orderitem As DataRow In orderitems.Rows

            ' The first EAN setting selects the item code: the article's main barcode, the
            ' user-defined article column numbered by the second setting, or the article number
            ' with dashes removed ("AB-12 " gives "AB12").
            Dim eanSource = rw.Read("EAN", 0, "")
            Select Case eanSource
                Case EANTyp.Artikel
                    art = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & EscapeSqlStringLiteral(orderitem("ArtikelNr")) & "'")
                Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                    art = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & EscapeSqlStringLiteral(orderitem("ArtikelNr")) & "'")
                Case Else
                    art = Replace(orderitem("ArtikelNr").ToString.Trim, "-", "")
            End Select
            ' The line number comes either from the item's szPosNr or from the running counter
            ' that starts at 1.
            If selectedProfile.ItemPosNrAusDatei Then
                stream.write("LIN+" & orderitem("szPosNr") & "++" & art & ":SRV'")
            Else
                stream.write("LIN+" & posnr & "++" & art & ":SRV'")
            End If

            segcount = segcount + 1
            ' The LIN segment is already written before an empty code is detected.
            If String.IsNullOrEmpty(art) Then
                RaiseEvent Message("EAN Code wurde nicht angegeben, " & orderitem("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                Return False
            Else
                stream.write("PIA+1+" & orderitem("ArtikelNr") & ":SA'")
                segcount = segcount + 1
            End If
            ' Val reads the leading number and storing it in an Integer rounds it, so "3.5 Stk"
            ' gives 4 and "2.5" gives 2.
            menge = Val(orderitem("Artikel_Menge"))
            stream.write("QTY+12:" & menge.ToString.Replace(",", ".") & ":PCE'")
            segcount = segcount + 1
            posnr = posnr + 1
        Next
        ' The +1 counts UNT itself. A message with only UNH, BGM, DTM+137, three NADs, CTA, two
        ' COMs, CPS and one item (LIN, PIA, QTY) has 13 counted segments and writes UNT+14.
        stream.write("UNT+" & segcount + 1 & "+" & order("SheetNr") & "'")
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        Return True
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a T-SQL string literal ("O'Neil"
    ''' becomes "O''Neil"). Convert.ToString turns Nothing or DBNull into an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlStringLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
