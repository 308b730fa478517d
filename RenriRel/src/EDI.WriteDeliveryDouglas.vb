' Writes an order's dispatch advice as an EANCOM DESADV interchange into the shared stream, one
' segment per write call, or passes the order to another writer chosen by EDI type. The Douglas
' writer first collects party GLNs through GetGLN and tax identifiers from the company tables. It
' then writes the header, date, reference and party segments, then one package hierarchy with a
' line item per package unit. LineCountUNT counts each segment from UNH onward so the closing UNT
' can state the message length. Missing mandatory GLNs or EAN codes end the method with False,
' leaving a partly written message in the stream.
Imports System.Data.SqlClient
Imports Renci.SshNet
Imports RenriRel.Main
Imports RestSharp
Imports Renci.SshNet.Common
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports Sap.Data.SQLAnywhere

Partial Public Class EDI

    ''' <summary>
    ''' Selects the writer by EDI type; D96B only logs a message and, like any unlisted type, ends
    ''' without a Return and so yields False.
    ''' </summary>
    Private Function WriteDelivery(order As DataRow, orderitems As DataTable, RG As DataRow, type As EDITyp) As Boolean
        Select Case type
            Case EDITyp.D96A
                Return WriteDeliveryD96A(order, orderitems, RG)
            Case EDITyp.D96B
                RaiseEvent Message("D96B Export nicht unterstützt", "", RenriRel.frmTransferImport.LogIcons.Exclamation)
            Case EDITyp.D01B
                Return WriteDeliveryD01B(order, orderitems, RG)
        End Select
    End Function

    Private Function WriteDeliveryDouglas(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean

        ' Nulls become empty and spaces are stripped in SQL, so the later empty check also covers
        ' a missing tax number.
        Dim Steuernr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim EUID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WarenEmpfaenger As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim Sender As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim SenderPartner As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The goods recipient GLN is passed as the last argument, so it is used here as the
        ' fallback.
        Dim Warenendempfänger As String = GetGLN(order, RG, GLNTyp.Warenendempf, WarenEmpfaenger)
        Dim Käufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")

        Dim ArtId As String

        Dim LineCountUNT = 0

        ' Without a 13-character own GLN the UNB is skipped but writing continues; the supplier
        ' check further down then returns False.
        If Not String.IsNullOrEmpty(Sender) And Sender.Length = 13 Then
            ' Profiles with special code 1003 also replace the buyer with the final recipient GLN.
            ' The interchange reference is SheetNr + 1, and UNZ repeats it.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & Sender & ":14+" & SenderPartner & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
                Käufer = Warenendempfänger
            Else
                stream.write("UNB+UNOC:3+" & Sender & ":14+" & SenderPartner & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order.Item("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
        End If
        ' Counting starts at UNH because UNT counts the segments of the message only, not UNB or
        ' UNZ.
        stream.write("UNH+" & order.Item("SheetNr") & "+DESADV:D:96A:UN:EAN008'")
        LineCountUNT += 1
        stream.write("BGM+351+" & order.Item("AuftragsNr") & "+9'")
        LineCountUNT += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        LineCountUNT += 1

        If selectedProfile.DeliveryDateChk = True Then
            ' The user-defined column is chosen by the profile's field number. A value that is not
            ' a date only logs an error and drops DTM+11.
            If IsDate(order.Item("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                Dim Lieferdatum As Date = order.Item("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                stream.write("DTM+11:" & Lieferdatum.ToString("yyyyMMdd") & ":102'")
                LineCountUNT += 1
            Else
                RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", RenriRel.frmTransferImport.LogIcons.Error)
            End If
        End If

        Dim DeliveryDate As Date = order.Item("tsLieferTermin")
        stream.write("DTM+17:" & DeliveryDate.ToString("yyyyMMdd") & ":102'")
        LineCountUNT += 1

        ' The order number is sent both as buyer order and as supplier order reference.
        If Not String.IsNullOrEmpty(order.Item("BestellNr")) Then
            stream.write("RFF+ON:" & order.Item("BestellNr") & "'")
            LineCountUNT += 1

            stream.write("RFF+VN:" & order.Item("BestellNr") & "'")
            LineCountUNT += 1
        End If

        stream.write("RFF+DQ:" & order.Item("AuftragsNr") & "'")
        LineCountUNT += 1

        ' Special code 1003 writes fixed party GLNs and a fixed delivery address instead of
        ' looking up parties.
        If selectedProfile.SpecialCode.Contains("1003") Then
            stream.write("NAD+BY+4325439007267::9'")
            LineCountUNT += 1

            stream.write("NAD+IV+4325439000008::9'")
            LineCountUNT += 1

            stream.write("NAD+DP+4325439007267::9++Arvato Supply Chain Solutions SE+Trianelstr. 3 - 9+Hamm+59071+DE'")
            LineCountUNT += 1

            stream.write("NAD+UC+4325439007267::9'")
            LineCountUNT += 1
        Else
            ' The buyer is optional, but a non-empty buyer GLN must have 13 characters or the
            ' message is abandoned.
            If Not String.IsNullOrEmpty(Käufer) Then
                If Käufer.Length = 13 Then
                    stream.write("NAD+BY+" & Käufer & "::9" & GetAdress(Käufer, "FK_Kunde", False) & "'")
                    LineCountUNT += 1
                Else
                    RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht im Freifeld angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
                    Return False
                End If
            End If

            ' The invoicee and delivery party GLNs are mandatory here, and any length other than
            ' 13 returns False.
            If SenderPartner.Length = 13 Then
                stream.write("NAD+IV+" & SenderPartner & "::9" & GetAdress(SenderPartner, "FK_Kunde", False) & "'")
                LineCountUNT += 1
            Else
                RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
                Return False
            End If


            If WarenEmpfaenger.Length = 13 Then
                stream.write("NAD+DP+" & WarenEmpfaenger & "::9" & GetAdress(WarenEmpfaenger, "FK_Kunde", False) & "'")
                LineCountUNT += 1
            Else
                RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
                Return False
            End If

            ' The final recipient is optional. A wrong length only logs an error and omits NAD+UC.
            If Not String.IsNullOrEmpty(Warenendempfänger) Then
                If Warenendempfänger.Length = 13 Then
                    stream.write("NAD+UC+" & Warenendempfänger & "::9" & GetAdress(Warenendempfänger, "FK_Kunde", False) & "'")
                    LineCountUNT += 1
                Else
                    RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch im Freifeld angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
                End If
            End If
        End If


        If Not String.IsNullOrEmpty(Sender) And Sender.Length = 13 Then
            stream.write("NAD+SU+" & Sender & "::9" & GetAdress(Sender, "FK_Kunde", False) & "'")
            LineCountUNT += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
            Return False
        End If

        ' A missing VAT ID or tax number only logs an error; the message is still completed
        ' without that RFF.
        If Not String.IsNullOrEmpty(EUID) Then
            stream.write("RFF+VA:" & EUID.Replace(" ", "") & "'")
            LineCountUNT += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
        End If

        If Not String.IsNullOrEmpty(Steuernr) Then
            stream.write("RFF+FC:" & Steuernr & "'")
            LineCountUNT += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
        End If


        ' CPS+1 is the top level of the package hierarchy, and its PAC carries the total package
        ' count of all items.
        stream.write("CPS+1'")
        LineCountUNT += 1

        stream.write("PAC+" & Getpackcount(orderitems, "@@", "@") & "++CT::9'")
        LineCountUNT += 1


        Dim PosNr As Integer = 1
        Dim Count As Integer = 1
        ' Starts at -1 so the first package unit always opens a new CPS level.
        Dim OldPackNr As Integer = -1
        Dim PackIndex As Integer = 1

        For Each OrderItem As DataRow In orderitems.Rows
            ' Each package unit of an item becomes its own LIN, so PosNr advances per package and
            ' not per order row.
            For i As Integer = 1 To GetItemPackcount(OrderItem, "@@", "@")
                ' A new package opens whenever the item's pack number differs from the previous
                ' one. Its CPS number is PackIndex + 1 because 1 is the top level.
                If GetPackNr(OrderItem) <> OldPackNr Then
                    stream.write("CPS+" & PackIndex + 1 & "+1'")
                    LineCountUNT += 1

                    stream.write("PAC+1++CT::9'")
                    LineCountUNT += 1

                    stream.write("PCI+33E'")
                    LineCountUNT += 1

                    stream.write("GIN+BJ+" & GenerateNVE(Sender, order.Item("AuftragsNr"), PackIndex) & "'")
                    LineCountUNT += 1

                    ' The SSCC from GenerateNVE is appended to the position text only if absent,
                    ' so re-exporting the same order does not add it twice.
                    If Not OrderItem.Item("PosText").ToString.Contains(GenerateNVE(Sender, order.Item("AuftragsNr"), PackIndex)) Then
                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & vbCrLf & "NVE " & GenerateNVE(Sender, order.Item("AuftragsNr"), PackIndex) & "'  WHERE LNr = '" & OrderItem.Item("LNr").ToString.Replace("'", "''") & "'")
                    End If

                    PackIndex += 1
                End If

                ' Pack numbers of 0 or less reset to -1, so such items open a new package on every
                ' unit. Positive shared numbers keep consecutive units in one package; for
                ' example, an item with pack number 3 and two units gives one CPS with two LIN
                ' segments.
                If GetPackNr(OrderItem) > 0 Then
                    OldPackNr = GetPackNr(OrderItem)
                Else
                    OldPackNr = -1
                End If

                ' The EAN source setting picks the main barcode or a numbered user-defined article
                ' field. Otherwise the trimmed article number without hyphens is used.
                Dim eanSource = rw.Read("EAN", 0, "")
                Select Case eanSource
                    Case EANTyp.Artikel
                        ArtId = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & OrderItem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                        ArtId = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & OrderItem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case Else
                        ArtId = Replace(OrderItem.Item("ArtikelNr").ToString.Trim, "-", "")
                End Select


                If selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & OrderItem.Item("szPosNr") & "++" & ArtId & ":EN'")
                Else
                    stream.write("LIN+" & PosNr & "++" & ArtId & ":EN'")
                End If

                LineCountUNT += 1

                ' This check runs after LIN is written, so an empty EAN leaves that segment in the
                ' stream before False is returned.
                If String.IsNullOrEmpty(ArtId) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & OrderItem.Item("ArtikelNr"), "", RenriRel.frmTransferImport.LogIcons.Error)
                    Return False
                End If

                stream.write("PIA+1+" & OrderItem.Item("ArtikelNr") & ":SA'")
                LineCountUNT += 1

                ' No increment follows this write; the counter is handed to MultiLineTrimText
                ' instead.
                stream.write(MultiLineTrimText("IMD+A++:::", OrderItem.Item("Artikel_Bezeichnung"), "'", LineCountUNT))

                If selectedProfile.SpecialCode.Contains("1003") Then
                    ' User field 5 of the article holds the maximum pieces per package. Full
                    ' packages get that amount and the last gets the rest. Example: quantity 25,
                    ' maximum 10, three units gives 10, 10, then 25 - 20 = 5; a fourth unit would
                    ' give -5 and abort.
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & OrderItem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")) > 0 Then
                        Dim pMenge As Integer = CInt(Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & OrderItem.Item("ArtikelNr").ToString.Replace("'", "''") & "'")))
                        If Val(OrderItem.Item("Artikel_Menge") - i * pMenge) >= 0 Then
                            Count = pMenge
                        Else
                            Count = Val(OrderItem.Item("Artikel_Menge")) - (i - 1) * pMenge
                            If Count >= 0 Then

                            Else
                                RaiseEvent Message("Artikel " & OrderItem.Item("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", RenriRel.frmTransferImport.LogIcons.Error)
                                Return False
                            End If
                        End If
                    Else
                        RaiseEvent Message("Artikel " & OrderItem.Item("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", RenriRel.frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                Else
                    If i = 1 Then
                        ' Without 1003 the quantity is split evenly and the first unit also takes
                        ' the remainder. Example: 25 pieces in 3 units gives 25 \ 3 + 25 Mod 3 =
                        ' 9, then 8 and 8.
                        Count = CInt(Val(OrderItem.Item("Artikel_Menge"))) \ GetItemPackcount(OrderItem, "@@", "@") + CInt(Val(OrderItem.Item("Artikel_Menge"))) Mod GetItemPackcount(OrderItem, "@@", "@")
                    Else
                        Count = CInt(Val(OrderItem.Item("Artikel_Menge"))) \ GetItemPackcount(OrderItem, "@@", "@")
                    End If
                End If

                stream.write("QTY+12:" & Count.ToString.Replace(",", ".") & ":PCE'")
                LineCountUNT += 1

                ' A "&&" marker in the position text adds a second quantity segment with the same
                ' count.
                If OrderItem.Item("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+192:" & Count.ToString.Replace(",", ".") & ":PCE'")
                    LineCountUNT += 1
                End If


                PosNr += 1
            Next
        Next

        ' The + 1 includes the UNT segment itself in its own count.
        stream.write("UNT+" & LineCountUNT + 1 & "+" & order.Item("SheetNr") & "'")
        stream.write("UNZ+1+" & order.Item("SheetNr") + 1 & "'")

        Return True
    End Function

End Class
