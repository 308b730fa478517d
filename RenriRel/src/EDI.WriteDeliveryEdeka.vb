' Writes one EANCOM DESADV despatch advice for an order into the shared stream. The order of
' output is the interchange and message headers, then dates, references and party NAD segments,
' then a packaging and line block for each package unit of each order item, and finally the
' trailers. segmentCount is raised after every segment from UNH onward so that UNT can carry the
' message total. GLNs come from GetGLN, and package counts and numbers from Getpackcount,
' GetItemPackcount and GetPackNr. Missing mandatory data raises a Message event and returns False,
' and segments already written stay in the stream.
Imports System.IO
Imports System.Data.SqlClient
Imports RenriRel.Main
Imports System.Xml.Serialization
Imports Sap.Data.SQLAnywhere
Imports RenriRel.EDI.Transfer1.Interchange1.Item1

Partial Public Class EDI

    ''' <summary>
    ''' The order row supplies SheetNr, AuftragsNr, BestellNr and tsLieferTermin, each row of
    ''' orderitems is one order position, and RG is only passed on to GetGLN.
    ''' </summary>
    Private Function WriteDeliveryEdeka(order As DataRow, orderitems As DataTable, RG As DataRow) As Boolean

        ' Takes the number stored for the tax office type named 'Umsatzsteuer' with its spaces
        ' removed, and the empty result for a missing value makes the RFF+FC segment further down
        ' be skipped.
        Dim SteuerNr As String = lc.GetValue("SELECT REPLACE(ISNULL(f.szSteuerNr,'',f.szSteuerNr),' ','') FROM LX_FINAMT f WHERE f.lID_FinAmtTyp = (SELECT lID_FinAmtTyp FROM LX_FINAMTTYP WHERE szBezeichnung = 'Umsatzsteuer')")
        Dim UStID As String = lc.GetValue("SELECT ISNULL(szEUID,'',szEUID) FROM LX_FIRMA WHERE lID_Firma = 1")
        Dim GLN_Warenempf As String = GetGLN(order, RG, GLNTyp.Warenempf, "")
        Dim GLN_Eigene As String = GetGLN(order, RG, GLNTyp.Eigene, "")
        Dim GLN_Rechnungsempf As String = GetGLN(order, RG, GLNTyp.Renchnungsempf, "")
        ' The final recipient falls back to the goods recipient GLN, which is passed as the
        ' default.
        Dim GLN_Warenendempf As String = GetGLN(order, RG, GLNTyp.Warenendempf, GLN_Warenempf)
        Dim GLN_Kaeufer As String = GetGLN(order, RG, GLNTyp.Käufer, "")
        Dim Ean As String
        Dim segmentCount As Integer = 0
        '*************SCHREIBEN***********
        Dim strecke_lager_text As String
        ' The UNB header is written only for a 13-character own GLN, and otherwise just a message
        ' is raised and writing goes on until the NAD+SU check returns False. The control
        ' reference SheetNr + 1 is repeated in UNZ.
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            ' With special code 1003, UNB is addressed to the original invoice recipient, and only
            ' afterwards are buyer and invoice recipient both replaced by the final recipient for
            ' the NAD segments.
            If selectedProfile.SpecialCode.Contains("1003") Then
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
                GLN_Kaeufer = GLN_Warenendempf
                GLN_Rechnungsempf = GLN_Warenendempf
            Else
                stream.write("UNB+UNOC:3+" & GLN_Eigene & ":14+" & GLN_Rechnungsempf & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++DESADV+++EANCOM+1'")
            End If
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' SheetNr is the message reference that UNT repeats, and counting starts here, so UNH
        ' itself is segment 1.
        stream.write("UNH+" & order("SheetNr") & "+DESADV:D:96A:UN:EAN008'")
        segmentCount += 1
        stream.write("BGM+351+" & order("AuftragsNr") & "+9'")
        segmentCount += 1
        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'") ' Now.ToString("yyyyMMdd hh:mm") sollte so richtig sein, aber so wirds funktionieren
        segmentCount += 1
        ' The column name is built from the profile's field number, so a DeliveryDateFreifeld of 3
        ' reads szuserdefined3. A value that is not a date only raises a message and leaves out
        ' DTM+11.
        If selectedProfile.DeliveryDateChk Then
            If IsDate(order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)) Then
                Dim Termin As Date = order("szuserdefined" & selectedProfile.DeliveryDateFreifeld)
                stream.write("DTM+11:" & Termin.ToString("yyyyMMdd") & ":102'") 'ggf. wie oben erläutert mit UTC-Offset angeben
                segmentCount += 1
            Else
                RaiseEvent Message("Lieferdatum im Freifeld fehlerhaft", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        ' tsLieferTermin must convert to a Date, because a DBNull here throws at the assignment.
        Dim LfTermin As Date = order("tsLieferTermin")
        stream.write("DTM+17:" & LfTermin.ToString("yyyyMMdd") & ":102'") 'ggf. wie oben erläutert mit UTC-Offset angeben
        segmentCount += 1
        ' The customer order number is written twice, once qualified ON and once VN.
        If Not String.IsNullOrEmpty(order("BestellNr")) Then
            stream.write("RFF+ON:" & order("BestellNr") & "'") 'ON (Bestellnummer beim Kunden); dem o. Beispiel folgend sollten hier noch kunden-/lieferantenspezifische Angaben folgen
            segmentCount += 1
            stream.write("RFF+VN:" & order("BestellNr") & "'") 'VN (Bestellnummer beim Verkäufer(beim Lieferanten) myEvs)
            segmentCount += 1
        End If
        stream.write("RFF+DQ:" & order("AuftragsNr") & "'") 'ggf. Lieferavis- oder Lieferscheinnummer
        segmentCount += 1
        ' The buyer NAD is optional: an empty GLN skips it, but a GLN that is not 13 characters
        ' aborts.
        If Not String.IsNullOrEmpty(GLN_Kaeufer) Then
            If GLN_Kaeufer.Length = 13 Then
                stream.write("NAD+BY+" & GLN_Kaeufer & "::9" & GetAdress(GLN_Kaeufer, "FK_Kunde", False) & "'") '(9 = jetzt EAN Lokationsnummer (ehemals "flexible EAN"));  (merkpunkt von kunde) CO =vom System vergeben (Betriebsstätten Gemeindeschlüssel)
                segmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
                Return False
            End If
        End If
        ' The invoice recipient is mandatory but, unlike the buyer, its length is not checked.
        If Not String.IsNullOrEmpty(GLN_Rechnungsempf) Then
            stream.write("NAD+IV+" & GLN_Rechnungsempf & "::9" & GetAdress(GLN_Rechnungsempf, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Rechnungsempfänger GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(GLN_Warenempf) Then
            stream.write("NAD+DP+" & GLN_Warenempf & "::9" & GetAdress(GLN_Warenempf, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Warenempfänger GLN Nummer wurde nicht/falsch im Freifeld/Zusatz angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        ' A final recipient GLN of the wrong length only raises a message and the segment is left
        ' out, while writing continues.
        If Not String.IsNullOrEmpty(GLN_Warenendempf) Then
            If GLN_Warenendempf.Length = 13 Then
                stream.write("NAD+UC+" & GLN_Warenendempf & "::9" & GetAdress(GLN_Warenendempf, "FK_Kunde", False) & "'")
                segmentCount += 1
            Else
                RaiseEvent Message("Warenendempfänger GLN Nummer wurde nicht/falsch im Freifeld/Zusatz angegeben", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        If Not String.IsNullOrEmpty(GLN_Eigene) And GLN_Eigene.Length = 13 Then
            stream.write("NAD+SU+" & GLN_Eigene & "::9" & GetAdress(GLN_Eigene, "FK_Kunde", False) & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("eigene GLN Nummer wurde nicht/falsch angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(UStID) Then
            stream.write("RFF+VA:" & UStID.Replace(" ", "") & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("Die Umsatzsteuer ID wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' The goods recipient must be marked "10" or "20" for storage or drop shipment, and
        ' anything else aborts with a message naming that GLN.
        strecke_lager_text = GetStreckeLager(GLN_Warenempf)
        If Not String.IsNullOrEmpty(strecke_lager_text) AndAlso strecke_lager_text = "10" Or strecke_lager_text = "20" Then
            stream.write("RFF+AP:" & strecke_lager_text & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("GLN " & GLN_Warenempf & " Warenempfänger fehlt die Kennung Lager (10) oder Strecke (20)", "", frmTransferImport.LogIcons.Error)
            Return False
        End If
        If Not String.IsNullOrEmpty(SteuerNr) Then
            stream.write("RFF+FC:" & SteuerNr & "'")
            segmentCount += 1
        Else
            RaiseEvent Message("die Steuernummer für Umsatzsteuer wurde in den Firmendaten nicht angegeben", "", frmTransferImport.LogIcons.Error)
        End If
        ' CPS+1 is the top hierarchy level, and its PAC carries the total package count of all
        ' items.
        stream.write("CPS+1'")
        segmentCount += 1
        stream.write("PAC+" & Getpackcount(orderitems, "@@", "@") & "++CT::9'")
        segmentCount += 1
        ' PosNr advances once per package iteration and not per item. Packnr numbers the packages
        ' from 1 and gives their CPS ids from 2 on, and a LastPacknr of -1 means no package block
        ' is open.
        Dim PosNr As Integer = 1
        Dim AnzahlKollo As Integer = 1
        Dim LastPacknr As Integer = -1
        Dim Packnr As Integer = 1
        For Each item As DataRow In orderitems.Rows
            For j = 1 To GetItemPackcount(item, "@@", "@")
                ' A new CPS/PAC/PCI/GIN block starts whenever the item's pack number differs from
                ' the last one. Iterations with the same positive pack number, within one item or
                ' across following items, share one block, while a pack number of 0 or less opens
                ' a new block on every iteration. For example, three units with pack number 0 give
                ' three blocks.
                If GetPackNr(item) <> LastPacknr Then
                    stream.write("CPS+" & Packnr + 1 & "+1'")
                    segmentCount += 1
                    stream.write("PAC+1++CT::9'")
                    segmentCount += 1
                    stream.write("PCI+33E'")
                    segmentCount += 1
                    stream.write("GIN+BJ+" & GenerateNVE(GLN_Eigene, order("AuftragsNr"), Packnr) & "'") 'mit package.n (Kolli-Nummer) 
                    segmentCount += 1
                    ' The package number line is appended to the position text only if the loaded
                    ' text does not already contain it, so writing the same order again adds no
                    ' duplicate line. Apostrophes in LNr are doubled for the SQL literal.
                    If Not item("PosText").ToString.Contains(GenerateNVE(GLN_Eigene, order("AuftragsNr"), Packnr)) Then
                        lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET PosText = ISNULL(PosText,'') + '" & vbCrLf & "NVE " & GenerateNVE(GLN_Eigene, order("AuftragsNr"), Packnr) & "'  WHERE LNr = '" & item("LNr").ToString.Replace("'", "''") & "'")
                    End If
                    Packnr += 1 'Anzahl kollo erhöhen
                End If
                If GetPackNr(item) > 0 Then
                    LastPacknr = GetPackNr(item)
                Else
                    LastPacknr = -1
                End If
                '**************************
                Dim Ean_Code_Art As String = rw.Read("EAN", 0, "")
                If Ean_Code_Art = CStr(0) Then
                    Ean = lc.GetValue("SELECT szHauptbarcode FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                ElseIf Ean_Code_Art = CStr(1) OrElse Ean_Code_Art = CStr(2) OrElse Ean_Code_Art = CStr(3) OrElse Ean_Code_Art = CStr(4) OrElse Ean_Code_Art = CStr(5) OrElse Ean_Code_Art = CStr(6) Then
                    Ean = lc.GetValue("SELECT szUserdefined" & rw.Read("EAN", 1, "") & " FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")
                Else
                    Ean = Replace(item("ArtikelNr").ToString.Trim, "-", "")
                End If
                '**************************
                If selectedProfile.ItemPosNrAusDatei Then
                    ' The line number either comes from the imported szPosNr or from the running
                    ' PosNr counter.
                    stream.write("LIN+" & item("szPosNr") & "++" & Ean & ":EN'") '1              ' Nummer des Artikels in der Auftragsbestätigung (kann direkt übernommen werden) (zeilennummer)
                Else
                    stream.write("LIN+" & PosNr & "++" & Ean & ":EN'") '1              ' Nummer des Artikels in der Auftragsbestätigung (kann direkt übernommen werden) (zeilennummer)
                End If
                segmentCount += 1
                '**************************
                If String.IsNullOrEmpty(Ean) Then
                    ' The LIN segment has already been written when an empty EAN aborts here.
                    RaiseEvent Message("EAN Code wurde nicht angegeben, " & item("ArtikelNr"), "", frmTransferImport.LogIcons.Error)
                    Return False
                End If
                stream.write("PIA+1+" & item("ArtikelNr") & ":SA'") '2
                segmentCount += 1
                '**************************
                stream.write(MultiLineTrimText("IMD+A++:::", CStr(item("Artikel_Bezeichnung")), "'", segmentCount)) '4              
                '**************************
                If selectedProfile.SpecialCode.Contains("1003") Then 'Extra für LIDL
                    ' For special code 1003 each package holds szUserdefined5 pieces, and any
                    ' other package takes the remainder. With a quantity of 25 and 10 per package,
                    ' j = 1 and j = 2 give 10 and j = 3 gives 25 - 20 = 5. A missing or
                    ' non-numeric value gives 0 and aborts.
                    If Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) > 0 Then
                        Dim StkProKollo As Integer = Val(lc.GetValue("SELECT szUserdefined5 FROM FK_Artikel WHERE ArtikelNr = '" & item("ArtikelNr").ToString.Replace("'", "''") & "'")) 'anzahl stk. pro Kolli (Packung)
                        If Val(item("Artikel_Menge") - (j * StkProKollo)) >= 0 Then 'restmenge - menge vom restlichen kollo
                            AnzahlKollo = StkProKollo
                        Else
                            AnzahlKollo = Val(item("Artikel_Menge")) - (j - 1) * StkProKollo
                            If AnzahlKollo < 0 Then 'Wenn Restmenge negativ wird
                                RaiseEvent Message("Artikel " & item("ArtikelNr") & ": Restmenge wird negativ, Anzahl Kolli prüfen", "", frmTransferImport.LogIcons.Error)
                                Return False
                            End If
                        End If
                    Else
                        RaiseEvent Message("Artikel " & item("ArtikelNr") & ": keine maximale Stückzahl pro Kolli angegeben", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                Else
                    ' Otherwise the quantity is split evenly over the packages and the division
                    ' remainder goes to the first one. A quantity of 25 over 3 packages gives 8 +
                    ' 1 = 9 for j = 1 and 8 for each later package, which adds up to 25. A package
                    ' count of 0 never enters the loop, so it never reaches the division.
                    If j = 1 Then
                        AnzahlKollo = CInt(Val(item("Artikel_Menge"))) \ GetItemPackcount(item, "@@", "@") + CInt(Val(item("Artikel_Menge"))) Mod GetItemPackcount(item, "@@", "@") 'aufgerundete Kolli
                    Else
                        AnzahlKollo = CInt(Val(item("Artikel_Menge"))) \ GetItemPackcount(item, "@@", "@")
                    End If
                End If
                '**************************
                stream.write("QTY+12:" & AnzahlKollo.ToString.Replace(",", ".") & ":PCE'")
                ' QTY+12 carries the quantity computed for this package iteration.
                segmentCount += 1
                ' A "&&" marker in the position text adds a QTY+192 segment with the same
                ' quantity.
                If item("PosText").ToString.Contains("&&") Then
                    stream.write("QTY+192:" & AnzahlKollo.ToString.Replace(",", ".") & ":PCE'")
                    segmentCount += 1
                End If
                ' The counter moves on per package iteration, so an item split over three packages
                ' uses three consecutive line numbers.
                PosNr = PosNr + 1
            Next
        Next
        ' The +1 adds UNT itself to the count, and segmentCount already includes UNH. Example:
        ' UNH, BGM and one DTM give 3, so UNT is written with 4.
        stream.write("UNT+" & segmentCount + 1 & "+" & order("SheetNr") & "'")
        ' One message is reported, and the control reference SheetNr + 1 matches the UNB header.
        stream.write("UNZ+1+" & order("SheetNr") + 1 & "'")
        ' True is returned only after every item and package has been written without an abort.
        Return True
    End Function

End Class
