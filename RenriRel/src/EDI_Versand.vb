' Writes one EDIFACT DESADV D.01B despatch advice for an order to the shared stream, wrapped in an
' interchange envelope. It resolves the party GLNs first, then writes the header, dates,
' references and party segments. Next it writes one consignment-level CPS and a CPS/PAC/GIN
' package block whenever the pack number changes, with LIN, PIA, IMD and QTY segments for every
' packing unit of every item row. The counter SN tracks the segments between UNH and UNT. Any
' failed check raises Message and returns False, leaving the segments written so far on the
' stream.
Partial Public Class EDI

    Private Function WriteDeliveryEdekaD01B(ByVal order As DataRow, ByVal orderitems As DataTable, ByVal RG As DataRow) As Boolean

        Dim steuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        ' Reads the VAT ID of company 1. If it is empty, only a message is raised and the RFF+VA
        ' segment is left out.
        Dim ustIdNr As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim WarenempfGLN As String
        Dim OwnGLN As String
        Dim ReGLN As String
        Dim WENGLN As String
        Dim KundenGLN As String
        Dim SpacePos As Integer
        Dim packingsteps As Integer
        Dim SN As Integer
        Dim RowCount As Integer
        Dim Schl As String

        WarenempfGLN = GetGLN(order, RG, EDI.GLNTyp.Warenempf, "")
        OwnGLN = GetGLN(order, RG, EDI.GLNTyp.Eigene, "")
        ReGLN = GetGLN(order, RG, EDI.GLNTyp.Renchnungsempf, "")
        WENGLN = GetGLN(order, RG, EDI.GLNTyp.Warenendempf, WarenempfGLN)
        KundenGLN = GetGLN(order, RG, EDI.GLNTyp.Käufer, "")

        ' If the own GLN is not 13 characters long, the UNB is skipped and writing goes on, but
        ' the supplier check further down then returns False.
        If Not String.IsNullOrEmpty(OwnGLN) And OwnGLN.Length = 13 Then
            ' Under special code 1003, the UNB still uses the original invoice GLN. Only the later
            ' segments see the buyer and invoice GLN replaced by the final consignee GLN.
            If selectedProfile.SpecialCode.Contains("1003") Then
                ' The interchange reference is SheetNr + 1 and must match the UNZ reference
                ' written at the end.
                stream.write("UNB+UNOC:3+" & OwnGLN & ":14+" & ReGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
                KundenGLN = WENGLN
                ReGLN = WENGLN
            Else
                stream.write("UNB+UNOC:3+" & OwnGLN & ":14+" & ReGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' SN counts only segments from UNH onward, so UNB is never counted.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:01B:UN:EAN007'")
        SN = SN + 1
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'")
        SN = SN + 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
        SN = SN + 1
        Dim Liefertermin As Date = order("tsLieferTermin")
        stream.write("DTM+35:" & CDate(GetDeliveryDate(Liefertermin, 2, True)).ToString("yyyyMMdd") & ":102'")
        SN = SN + 1

        ' The order reference and its date are written only when the order carries a BestellNr.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'")
            SN = SN + 1
            stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
            SN = SN + 1
        End If

        stream.write("RFF+DQ:" & order("AuftragsNr") & "'")
        SN = SN + 1
        stream.write("DTM+171:" & CDate(order("Datum_erfassung")).ToString("yyyyMMdd") & ":102'")
        SN = SN + 1
        ' The buyer NAD is optional. It is only checked for 13 characters when a GLN is present.
        If Not String.IsNullOrEmpty(KundenGLN) Then
            If KundenGLN.Length = 13 Then
                stream.write("NAD+BY+" & KundenGLN & "::9'")
                SN = SN + 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        If Not String.IsNullOrEmpty(WarenempfGLN) Then
            stream.write("NAD+DP+" & WarenempfGLN & "::9'")
            SN = SN + 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld/Zusatz angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(OwnGLN) And OwnGLN.Length = 13 Then
            stream.write("NAD+SU+" & OwnGLN & "::9'")
            SN = SN + 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(ustIdNr) Then
            stream.write("RFF+VA:" & ustIdNr.Replace(" ", "") & "'")
            SN = SN + 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If

        ' CPS+1 is the consignment level. Its PAC gives the total number of cartons as computed by
        ' Getpackcount.
        stream.write("CPS+1'")
        SN = SN + 1
        stream.write("PAC+" & Getpackcount(orderitems, "@@", "@") & "++CT::9'")
        SN = SN + 1
        Dim PosCount As Integer = 1
        Dim ItemPackcount As Integer = 1
        Dim Packisch As Integer = 1
        Dim ItemQty As Integer
        ' Starting at -1 makes the first packing unit open a package. A non-positive pack number
        ' resets this to -1, so it never equals itself again and each such unit gets its own
        ' carton. Units sharing a positive pack number share one carton.
        Dim PackNrAct As Integer = -1
        Dim PackCountAct As Integer = 1
        For Each Itemrow As DataRow In orderitems.Rows
            For ipc As Integer = 1 To GetItemPackcount(Itemrow, "@@", "@")
                If GetPackNr(Itemrow) <> PackNrAct Then
                    ' Package CPS numbers start at 2 because 1 is the consignment. Each package is
                    ' a child of 1.
                    stream.write("CPS+" & PackCountAct + 1 & "+1'")
                    SN = SN + 1
                    stream.write("PAC+1++CT::9'")
                    SN = SN + 1
                    stream.write("PCI+33E'")
                    SN = SN + 1
                    stream.write("GIN+BJ+" + GenerateNVE(OwnGLN, order("AuftragsNr"), PackCountAct) + "'")
                    SN = SN + 1
                    ' The NVE is appended to the position text in FK_AuftragPos only if it is not
                    ' already there, so writing the same order again adds no duplicate.
                    If Not Itemrow("PosText").ToString.Contains(GenerateNVE(OwnGLN, order("AuftragsNr"), PackCountAct)) Then
                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" + vbNewLine + "NVE " + GenerateNVE(OwnGLN, order("AuftragsNr"), PackCountAct) + "' " + " WHERE LNr = '" & Itemrow("LNr").ToString.Replace("'", "''") & "'")
                    End If
                    PackCountAct = PackCountAct + 1
                End If

                If GetPackNr(Itemrow) > 0 Then
                    PackNrAct = GetPackNr(Itemrow)
                Else
                    PackNrAct = -1
                End If

                ' The stored EAN setting decides where the article code comes from: the main
                ' barcode, a numbered user-defined article field, or the article number with
                ' hyphens removed.
                Select Case Main.rw.Read("EAN", 0, "")
                    Case EANTyp.Artikel
                        Schl = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & Itemrow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case EANTyp.AS1, EANTyp.AS2, EANTyp.AS3, EANTyp.AS4, EANTyp.AS5, EANTyp.AS6
                        Schl = lc.GetValue("SELECT szUserdefined" & Main.rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & Itemrow("ArtikelNr").ToString.Replace("'", "''") & "'")
                    Case Else
                        Schl = Replace(Itemrow("ArtikelNr").ToString.Trim, "-", "")
                End Select

                If Main.selectedProfile.ItemPosNrAusDatei Then
                    stream.write("LIN+" & Itemrow("szPosNr") & "++" & Schl & ":EN'")
                Else
                    stream.write("LIN+" & PosCount & "++" & Schl & ":EN'")
                End If

                SN = SN + 1

                ' The LIN has already been written when an empty code aborts the method.
                If String.IsNullOrEmpty(Schl) Then
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & Itemrow("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    Return False
                End If

                stream.write("PIA+1+" & Itemrow("ArtikelNr") & ":SA'")
                SN = SN + 1

                stream.write(MultiLineTrimText("IMD+A++:::", Itemrow("Artikel_Bezeichnung"), "'", SN))

                If selectedProfile.SpecialCode.Contains("1003") Then
                    ' Under 1003, szUserdefined5 holds the maximum pieces per carton. For 25
                    ' pieces at 10 per carton, units 1 and 2 get 10 each, because 25 - 10 and 25 -
                    ' 20 stay non-negative. Unit 3 gets 25 - 20 = 5.
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & Itemrow("ArtikelNr").ToString.Replace("'", "''") & "'")) > 0 Then
                        Dim Anzahl As Integer = Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & Itemrow("ArtikelNr").ToString.Replace("'", "''") & "'"))
                        If (Val(Itemrow("Artikel_Menge") - (ipc * Anzahl))) >= 0 Then
                            ItemQty = Anzahl
                        Else
                            ItemQty = Val(Itemrow("Artikel_Menge")) - ((ipc - 1) * Anzahl)
                            If ItemQty < 0 Then
                                RaiseEvent Message("Artikel " & Itemrow("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", frmTransferImport.LogIcons.Error)
                                Return False
                            End If
                        End If
                        GoTo receiveqty
                    Else
                        RaiseEvent Message("Artikel " & Itemrow("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                Else ' selectedProfile.SpecialCode.Contains("1003")
                    ' Otherwise the quantity is split evenly and the remainder goes to the first
                    ' unit. For 10 pieces over 3 units, the first unit gets 3 + 1 = 4 and the
                    ' others get 3 each.
                    If ipc = 1 Then
                        ItemQty = CInt(Val(Itemrow("Artikel_Menge"))) \ GetItemPackcount(Itemrow, "@@", "@") + CInt(Val(Itemrow("Artikel_Menge"))) Mod GetItemPackcount(Itemrow, "@@", "@")
                    Else
                        ItemQty = CInt(Val(Itemrow("Artikel_Menge"))) \ GetItemPackcount(Itemrow, "@@", "@")
                    End If
                End If
receiveqty:
                stream.write("QTY+12:" & ItemQty.ToString.Replace(",", ".") & ":PCE'")
                SN = SN + 1

                ' A "&&" marker in the position text adds a second QTY with qualifier 192 carrying
                ' the same quantity.
                If Itemrow("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+192:" & ItemQty.ToString.Replace(",", ".") & ":PCE'")
                    SN = SN + 1
                End If

                ' PosCount advances per packing unit, not per item row. An item spread over three
                ' cartons therefore takes three LIN numbers.
                PosCount = PosCount + 1
            Next
        Next

        ' The UNT count is SN + 1 so that UNT counts itself. UNH was already counted when it was
        ' written.
        stream.write("UNT+" & SN + 1 & "+" & order("SheetNr") & "'")

        ' The interchange always holds exactly one message.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")

        Return True

    End Function

End Class
