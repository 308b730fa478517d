' Builds an EANCOM D.96A DESADV despatch advice for one order and writes it, segment by segment,
' to the shared stream, returning False when a required GLN, EAN or per-pack quantity is missing
' or wrong. Party GLNs come from GetGLN and company tax identifiers from lc queries. The
' interchange header, message header, dates, references and parties come first, then a
' consignment-level CPS/PAC, then a package block and LIN/QTY group for each counted unit of every
' item. ZeileCount tracks the segments from UNH on so the UNT trailer can report the count. Each
' NVE is also appended to the item's PosText in FK_AuftragPos.
Imports RenriRel.Main
Imports System.IO
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports PdfSharp.Pdf
Imports RestSharp
Imports PdfSharp.Pdf.IO
Imports System.Data.Odbc

Partial Public Class EDI


    Private Function WriteDeliveryD96A(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean
        ' Counts segments from UNH onward; UNB and UNZ lie outside the message and are not
        ' counted, and UNT adds one for itself at the end.
        Dim ZeileCount As Integer = 0
        Dim packQuantity As Integer = 1
        Dim position As Integer = 1
        Dim positionPackage As Integer = 1
        ' Starts at -1 and is reset to -1 for unpackaged units, so a unit whose package number
        ' differs from it opens a new package block.
        Dim currentpackage As Integer = -1
        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim eUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim recEmpfänger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim eigenGLN As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim idRechnungsempfänger As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' Unlike the other lookups, the delivery recipient's GLN is passed as the fourth argument
        ' here.
        Dim idWarenEndempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, recEmpfänger)
        Dim Kunde As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim EAN As String

        ' The UNB interchange header is written only for a 13-character own GLN; otherwise only an
        ' error is raised here and the method returns False later at the supplier NAD. The
        ' interchange reference is SheetNr + 1, matching UNZ.
        If Not String.IsNullOrEmpty(eigenGLN) And eigenGLN.Length = 13 Then
            If selectedProfile.SpecialCode.Contains("1003") Then

                stream.write("UNB+UNOC:3+" & eigenGLN & ":14+" & idRechnungsempfänger & ":14+" & Now().ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")

                Kunde = idWarenEndempfänger
                idRechnungsempfänger = idWarenEndempfänger
            Else
                stream.write("UNB+UNOC:3+" & eigenGLN & ":14+" & idRechnungsempfänger & ":14+" & Now().ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")

            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)

        End If

        ' The message reference is SheetNr itself, repeated in the UNT trailer.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:96A:UN:EAN008'")
        ZeileCount += 1
        ' 351 is the despatch advice document code, the order number is the document number and 9
        ' marks an original message.
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'") 'uns 351
        ZeileCount += 1
        ' DTM 137 is the document date (today); format 102 is CCYYMMDD.
        stream.write("DTM+137:" & Now().ToString("yyyyMMdd") & ":102'")
        ZeileCount += 1

        If selectedProfile.DeliveryDateChk Then
            ' The delivery date is read from a user-defined order column chosen by the profile,
            ' e.g. DeliveryDateFreifeld 3 reads szuserdefined3; a non-date value is only logged
            ' and the segment skipped.
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                Dim lt As Date = CDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld))
                stream.write("DTM+11:" & lt.ToString("yyyyMMdd") & ":102'")
                ZeileCount += 1
            Else
                RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Error)

            End If
        End If

        ' CDate throws if tsLieferTermin is DBNull or not a date, so this field must be filled.
        Dim ldat As Date = CDate(order("tsLieferTermin"))
        stream.write("DTM+17:" & ldat.ToString("yyyyMMdd") & ":102'")
        ZeileCount += 1

        ' The customer order number is sent twice, as order reference (ON) and as supplier order
        ' reference (VN).
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")

            ZeileCount += 1
            stream.write("RFF+VN:" & order("BestellNr") & "'")

            ZeileCount += 1
        End If

        stream.write("RFF+DQ:" & order("AuftragsNr") & "'")

        ZeileCount += 1

        ' Profile code 1003 writes buyer, invoicee, delivery party and ultimate consignee with one
        ' fixed GLN and a fixed delivery address instead of looked-up parties.
        If selectedProfile.SpecialCode.Contains("1003") Then

            stream.write("NAD+BY+4325439007267::9'")


            ZeileCount += 1

            stream.write("NAD+IV+4325439007267::9'")


            ZeileCount += 1

            stream.write("NAD+DP+4325439007267::9++Beispiel Logistik GmbH+Musterstr. 1+Musterstadt+12345+DE'")

            ZeileCount += 1

            stream.write("NAD+UC+4325439007267::9'")

            ZeileCount += 1

        Else

            ' The buyer is optional: an empty GLN skips NAD+BY, but a non-empty GLN of the wrong
            ' length aborts with False.
            If Not String.IsNullOrEmpty(Kunde) Then
                If Kunde.Length = 13 Then

                    stream.write("NAD+BY+" & Kunde & "::9" & GetAdress(Kunde, "FK_Kunde", False) & "'")


                    ZeileCount += 1
                Else
                    RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
            End If

            ' Invoicee and delivery party are mandatory and abort on a wrong length; the ultimate
            ' consignee below only logs.
            If idRechnungsempfänger.Length = 13 Then
                stream.write("NAD+IV+" & idRechnungsempfänger & "::9" & GetAdress(idRechnungsempfänger, "FK_Kunde", False) & "'")


                ZeileCount += 1
            Else
                RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If

            If recEmpfänger.Length = 13 Then

                stream.write("NAD+DP+" & recEmpfänger & "::9" & GetAdress(recEmpfänger, "FK_Kunde", False) & "'")

                ZeileCount += 1
            Else
                RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If


            If Not String.IsNullOrEmpty(idWarenEndempfänger) Then
                If idWarenEndempfänger.Length = 13 Then

                    stream.write("NAD+UC+" & idWarenEndempfänger & "::9" & GetAdress(idWarenEndempfänger, "FK_Kunde", False) & "'")

                    ZeileCount += 1
                Else
                    RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", frmTransferImport.LogIcons.Error)
                End If
            End If
        End If

        ' The supplier NAD is where a missing or wrong own GLN finally aborts the message.
        If Not String.IsNullOrEmpty(eigenGLN) And eigenGLN.Length = 13 Then

            stream.write("NAD+SU+" & eigenGLN & "::9" & GetAdress(eigenGLN, "FK_Kunde", False) & "'")

            ZeileCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' VAT ID and tax number are optional and only logged when missing; spaces are stripped
        ' from both, for the tax number already in the SQL.
        If Not String.IsNullOrEmpty(eUID) Then

            stream.write("RFF+VA:" & eUID.Replace(" ", "") & "'")

            ZeileCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(steuerNr) Then

            stream.write("RFF+FC:" & steuerNr & "'")

            ZeileCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' CPS 1 is the top hierarchy level for the whole shipment; the PAC below carries the total
        ' carton count from Getpackcount.
        stream.write("CPS+1'")

        ZeileCount += 1


        stream.write("PAC+" & Getpackcount(orderitems, "@@", "@") & "++CT::9'")

        ZeileCount += 1

        For Each OItem As DataRow In orderitems.Rows
            ' itemC is the number of packages for this item; each pass writes one LIN group, so an
            ' item spread over three packages yields three LIN segments.
            Dim itemC = GetItemPackcount(OItem, "@@", "@")

            For i As Integer = 1 To itemC

                ' A new package block opens when the package number changes; CPS numbers start at
                ' 2 because 1 is the shipment level, and every package's parent is 1.
                If GetPackNr(OItem) <> currentpackage Then


                    stream.write("CPS+" & positionPackage + 1 & "+1'")
                    ZeileCount += 1


                    stream.write("PAC+1++CT::9'")
                    ZeileCount += 1

                    stream.write("PCI+33E'")
                    ZeileCount += 1

                    ' The NVE goes into GIN+BJ and is built from own GLN, order number and package
                    ' sequence; the PosText update is skipped if the NVE is already there, so
                    ' repeated runs add no duplicate line.
                    stream.write("GIN+BJ+" & GenerateNVE(eigenGLN, order("AuftragsNr"), positionPackage) & "'")
                    ZeileCount += 1


                    If Not OItem("PosText").ToString.Contains(GenerateNVE(eigenGLN, order("AuftragsNr"), positionPackage)) Then

                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & vbNewLine & "NVE " & GenerateNVE(eigenGLN, order("AuftragsNr"), positionPackage) & "'  WHERE LNr = '" & OItem("LNr").ToString.Replace("'", "''") & "'")

                    End If


                    positionPackage += 1

                End If

                ' A package number of 0 or below maps to -1, so a following unit with package
                ' number 0 differs again and gets its own package block.
                If GetPackNr(OItem) > 0 Then
                    currentpackage = GetPackNr(OItem)
                Else
                    currentpackage = -1
                End If

                ' The EAN source comes from the rw setting: 0 takes the main barcode; 1 to 6 take
                ' a user-defined article column whose number comes from a second rw.Read; anything
                ' else takes the article number without hyphens, e.g. 12-345-6 gives 123456.
                Dim bartyp As String = rw.Read("EAN", 0, "")

                If bartyp = "0" Then
                    EAN = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & OItem("ArtikelNr").ToString.Replace("'", "''") & "'")
                ElseIf bartyp = "1" OrElse bartyp = "2" OrElse bartyp = "3" OrElse bartyp = "4" OrElse bartyp = "5" OrElse bartyp = "6" Then
                    EAN = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", "1", "") & " FROM FK_Artikel WHERE ArtikelNr = '" & OItem("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    EAN = Replace(OItem("ArtikelNr").ToString.Trim, "-", "")
                End If

                ' position counts LIN segments across all items and units, so it is used unless
                ' the profile takes szPosNr from the order file.
                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & OItem("szPosNr") & "++" & EAN & ":EN'")
                Else

                    stream.write("LIN+" & position & "++" & EAN & ":EN'")
                End If

                ZeileCount += 1


                ' An empty EAN aborts with False.
                If String.IsNullOrEmpty(EAN) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & OItem("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    Return False
                End If

                stream.write("PIA+1+" & OItem("ArtikelNr") & ":SA'")
                ZeileCount += 1

                ' ZeileCount is handed to MultiLineTrimText and no increment follows here, so the
                ' count for the IMD lines depends on that call.
                stream.write(MultiLineTrimText("IMD+A++:::", OItem("Artikel_Bezeichnung"), "'", ZeileCount))

                If selectedProfile.SpecialCode.Contains("1003") Then

                    Dim maxPerPack As Integer

                    ' In 1003 mode szUserdefined5 holds the maximum per pack. Example: quantity
                    ' 25, maximum 10 gives 10, 10, then 25 - 20 = 5 on the third pass; a fourth
                    ' pass would give -5 and abort.
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & OItem("ArtikelNr").ToString.Replace("'", "''") & "'")) > 0 Then

                        maxPerPack = Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & OItem("ArtikelNr").ToString.Replace("'", "''") & "'"))

                        If Val(OItem("Artikel_Menge") - (i * maxPerPack)) >= 0 Then
                            packQuantity = maxPerPack
                        Else
                            packQuantity = Val(OItem("Artikel_Menge")) - ((i - 1) * maxPerPack)
                            If packQuantity >= 0 Then

                            Else
                                RaiseEvent Message("Artikel " & OItem("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", frmTransferImport.LogIcons.Error)
                                Return False
                            End If
                        End If



                    Else
                        RaiseEvent Message("Artikel " & OItem("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", frmTransferImport.LogIcons.Error)
                        Return False

                    End If


                Else
                    If i = 1 Then
                        ' Otherwise the quantity is split evenly and the remainder goes to the
                        ' first unit. Example: 10 over 3 packages gives 3 + 1 = 4, then 3 and 3.
                        packQuantity = (CInt(Val(OItem("Artikel_Menge"))) \ GetItemPackcount(OItem, "@@", "@")) + (CInt(Val(OItem("Artikel_Menge"))) Mod GetItemPackcount(OItem, "@@", "@"))

                    Else

                        packQuantity = (CInt(Val(OItem("Artikel_Menge"))) \ GetItemPackcount(OItem, "@@", "@"))
                    End If

                End If


                ' QTY 12 is the despatched quantity for this unit.
                stream.write("QTY+" & "12:" & packQuantity.ToString.Replace(",", ".") & ":PCE'")

                ZeileCount += 1

                ' A "&&" marker in PosText adds a second QTY with qualifier 192 and the same
                ' amount.
                If OItem("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+" & "192:" & packQuantity.ToString.Replace(",", ".") & ":PCE'")

                    ZeileCount += 1

                End If

                position += 1
            Next

        Next

        ' The count adds one so that UNT includes itself.
        stream.write("UNT+" & (ZeileCount + 1) & "+" & order("SheetNr") & "'")

        ' UNZ reports one message and repeats the SheetNr + 1 reference from UNB.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True
    End Function
End Class
