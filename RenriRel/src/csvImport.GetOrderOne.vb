' Builds one order object from delimited text. It starts at the line held in linecounter and moves
' that counter past everything it consumes, so repeated calls walk through the text one order at a
' time. Header fields come first, taken either from successive current lines or from fixed line
' positions in selectedProfile; several are completed through SQL lookups on FK_Auftrag,
' FK_Projekt and FK_Kunde. Item lines are then read until a line identifies as the head of another
' order, the data ends, or eof is raised. Afterwards the order type, perks and tax zone are
' settled, and Nothing is returned whenever the order has to be dropped.
Partial Public Class csvImport
    Private Function GetOrderOne(ByVal txt As String, ByRef linecounter As Integer, ByRef orders As Object) As Object

        Dim order As New IPlugin.Order
        ' Items needs a fresh Collection before anything else runs, because copied source
        ' positions, merged items, gifts and the trailing hasalist rows are all added into it. The
        ' variable item is reused for each parsed line.
        order.Items = New Collection
        Dim item As IPlugin.Item

        ' Only the license-name branch in the item loop fills this table, through
        ' CollectHasaPositionen. After the loop, its id and value columns become extra items; the
        ' tag column is not read in this method.
        Dim hasalist As New DataTable
        hasalist.Columns.Add("id")
        hasalist.Columns.Add("value")
        hasalist.Columns.Add("tag")
        ' eof starts False and goes ByRef into every SplitCSVString call. Every read in the method
        ' can therefore set it, not only the reads in the item loop.
        Dim eof As Boolean

        ' CustomerID has three alternative sources. It is read from the text when OrderClientIdChk
        ' is set and the number is not taken from the file name. It is set to an empty string when
        ' ClientNoAusDateiname is set. Otherwise the profile default is used when
        ' OrderClientIdDefaultChk is set.
        If selectedProfile.OrderClientIdChk And selectedProfile.ClientNoAusDateiname = False Then
            'Bestellungen können keine richtige Kundennummer haben, frühestens, wenn die 
            'IDs angeglichen werden -> messy
            'deswegen Option Auftragszeilen anhängen
            'Oder wir wählen imer einen Kunde mit der Option
            'selectedProfile.CheckKundenIDFreifeld auch, wenn es keiner wäre, passiert imer.
            'Das Problem bei type Auftrag ist, dass immer eine zweite Zeile von oben nach unten gelesen wird
            'Es muss aber die ganze Zeile gelesen werden, bis einschließlich OrderNumber, um zu wissen, wie es weitergeht
            '... was ist wenn es keine Positionen gibt, die hinzugefügt werden können?
            'Zumindestens eine Position, um zu sehen, dass es nicht passt
            'Bei eScript leider, dass es von unten nach oben gelesen wird...

            Try
                ' Any failure here, such as a missing line or column, is logged and leaves
                ' CustomerID unset.
                If orders IsNot Nothing Then
                    ' In the orders mode, customer number, Mandant and delivery date are all taken
                    ' from the same current line before the single increment below. All three
                    ' columns must therefore sit on one header line.
                    order.CustomerID = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx)
                    If selectedProfile.OrderMandantChk Then
                        order.SetMandant = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderMandantZIdx)
                    End If
                    If selectedProfile.OrderDeliveryDateChk Then
                        ' IsDate decides whether the field is used. An unparseable value, for
                        ' example "31.13.2020", sets the delivery date to Now and logs an error
                        ' without dropping the order.
                        If IsDate(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderDeliveryDateIdx)) Then
                            order.OrderDeliveryDate = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderDeliveryDateIdx)
                        Else
                            order.OrderDeliveryDate = Now
                            RaiseEvent Message("Lieferdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
                        End If
                    End If
                    ' This one increment consumes the customer header line. The order-ID step
                    ' below reads linecounter - 1 to look back at that same line.
                    linecounter += 1
                Else
                    ' In the fixed mode, the customer number comes from line OrderClientIdZIdx +
                    ' 1. The delivery date, however, still reads the line at linecounter, which
                    ' this mode does not advance.
                    order.CustomerID = SplitCSVString(txt, selectedProfile.OrderClientIdZIdx + 1, eof)(selectedProfile.OrderClientIdIdx)
                    If selectedProfile.OrderDeliveryDateChk Then
                        If IsDate(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderDeliveryDateIdx)) Then
                            order.OrderDeliveryDate = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderDeliveryDateIdx)
                        Else
                            order.OrderDeliveryDate = Now
                            RaiseEvent Message("Lieferdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The failure is logged and CustomerID stays as it was. In the orders mode the
                ' counter still advances, so the header line is not picked up again as the first
                ' item line.
                RaiseEvent Message("Kundennummer nicht erfolgreich gelesen: " & ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                If orders IsNot Nothing Then linecounter += 1
            End Try
        ElseIf selectedProfile.ClientNoAusDateiname Then
            ' Leaving CustomerID empty lets the later order-number and project steps, which test
            ' String.IsNullOrEmpty(order.CustomerID), fill it through their lookups.
            order.CustomerID = String.Empty
        ElseIf selectedProfile.OrderClientIdDefaultChk Then
            Try
                ' Any exception while taking the profile default is swallowed, and CustomerID
                ' stays unset.
                order.CustomerID = selectedProfile.OrderClientIdDefault
            Catch ex As Exception

            End Try
        End If

        ' The order ID is read only in the orders mode, from linecounter - 1. This relies on the
        ' customer step having just advanced past the header line that holds the ID column.
        If selectedProfile.OrderIDChk AndAlso orders IsNot Nothing Then
            If selectedProfile.OrderIDChk Then
                If orders IsNot Nothing Then
                    order.ID = SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderIDIdx)
                Else
                    order.ID = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderIDIdx)
                    linecounter += 1
                End If
                RaiseEvent Message("Bestellnummer " & order.ID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
            End If
            ' Only for license type 22, the order ID is searched as an AuftragsNr with
            ' AuftragsKennung 5. When CheckExistance reports it, LieferantenNr becomes CustomerID,
            ' and project, the six user fields and Bearbeiter are copied. Cost centre and cost
            ' unit are stored as their szBezeichnung text, looked up by ID. Replace doubles any
            ' single quote in the number before it goes into the SQL literal, so O'1 becomes O''1.
            If lic.License.LicenseType = 22 Then
                'Sonderlocke Bestellnummer ist Auftragsnummer der vorhergehenden Auftragsbestätigung, Lieferantennummer steht da auch drin
                If lc.CheckExistance("SELECT LieferantenNr FROM FK_Auftrag WHERE AuftragsKennung = 5 AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderIDIdx), "'", "''") & "'") Then
                    Dim OriginalAB As DataRow = lc.GetRow("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 5 AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderIDIdx), "'", "''") & "'")
                    order.CustomerID = OriginalAB!LieferantenNr
                    order.OrderProjektNr = OriginalAB!ProjektNr
                    order.OrderInfo = OriginalAB!szUserdefined1
                    order.OrderInfo2 = OriginalAB!szUserdefined2
                    order.OrderInfo3 = OriginalAB!szUserdefined3
                    order.OrderInfo4 = OriginalAB!szUserdefined4
                    order.OrderInfo5 = OriginalAB!szUserdefined5
                    order.OrderInfo6 = OriginalAB!szUserdefined6
                    order.Bearbeiter = OriginalAB!Bearbeiter
                    order.OrderKostenstelle = lc.GetValue("SELECT szBezeichnung FROM LX_KOSTENSTELLE WHERE lID_Kostenstelle = '" & OriginalAB!Kostenstelle & "'")
                    order.OrderKostenträger = lc.GetValue("SELECT szBezeichnung FROM LX_KOSTENTRAEGER WHERE lID_Kostentraeger = '" & OriginalAB!Kostentraeger & "'")
                    RaiseEvent Message("Lieferantennummer " & order.CustomerID & " aus Bestellung " & SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderIDIdx) & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                Else
                    ' When no matching row exists, only an error is logged. CustomerID and the
                    ' other fields keep the values they had before this step.
                    RaiseEvent Message("Lieferantennummer aus Bestellung " & SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderIDIdx) & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                End If

            End If

        End If
        If selectedProfile.OrderNumberChk Then

            Try
                If orders IsNot Nothing Then
                    ' The special codes are tested in this order. With either code present,
                    ' OrderNumber stays unset, and the value stored in the reference field comes
                    ' from the OrderIDIdx column, not from OrderNumberIdx.
                    If selectedProfile.SpecialCode.Contains("1074") Then
                        'Quellauftrag für Verweis Scnr
                        order.VerweisVonAuftragsNr = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderIDIdx)
                        RaiseEvent Message("Quellauftragsnummer " & order.VerweisVonAuftragsNr & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
                    ElseIf selectedProfile.SpecialCode.Contains("1075") Then
                        'Verweis auf Ziel für Rückverweis
                        order.VerweisZuAuftragsNr = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderIDIdx)
                        RaiseEvent Message("Zielauftragsnummer " & order.VerweisZuAuftragsNr & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
                    Else
                        ' The number is built as OrderNumberSuffix, then the field, then
                        ' OrderNumberPräfix, each text part treated as empty when unset. With
                        ' OrderNumberSuffix "A-", field "1001" and OrderNumberPräfix "/1",
                        ' OrderNumber becomes "A-1001/1".
                        order.OrderNumber = IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix), "", selectedProfile.OrderNumberSuffix) & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx) & IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix), "", selectedProfile.OrderNumberPräfix)
                        ' This branch needs three things: a prefix or suffix is configured, no
                        ' customer number has been read yet, and OrderPosAnhängen is on. The
                        ' customer is then taken from the source order whose number is the raw
                        ' field, without prefix or suffix.
                        If (String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix) = False Or String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix) = False) And String.IsNullOrEmpty(order.CustomerID) And selectedProfile.OrderPosAnhängen Then
                            'z.B. Versandauftrag als Orderlist-Datei gegen Auftragsbestätigung link Kundennummer
                            RaiseEvent Message("Präfix/Suffix " & selectedProfile.OrderNumberPräfix & " und Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Auftragsnummer aus der AB genommen", linecounter, frmTransferImport.LogIcons.Info)
                            ' Positions are copied only when OrderPosAnhängen_inkl_QuellauftragPos
                            ' is set and the composed number does not yet exist under the Kennung
                            ' of the import type selected in cmbImportType. The rows come from
                            ' FK_AuftragPos for the raw number with AuftragsKennung 1, sorted by
                            ' PosNr.
                            If selectedProfile.OrderPosAnhängen_inkl_QuellauftragPos AndAlso Not lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(order.OrderNumber, "'", "''") & "' AND AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung") & "'") Then
                                Dim positions As DataTable = lc.GetTable("SELECT * FROM FK_AuftragPos WHERE AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "' AND AuftragsKennung = '1' ORDER BY PosNr")
                                For Each Row As DataRow In positions.Rows

                                    Dim item1 As New IPlugin.Item
                                    ' Each position row passes through FixRow before its fields
                                    ' are read. The price used is Summen_brutto_nach_Aufrab, taken
                                    ' as Einzelpreis.
                                    Row = frmTransferImport.FixRow(Row)
                                    item1.ItemNo = Row!ArtikelNr
                                    item1.OrderQuantity = Row!Artikel_Menge
                                    item1.Einzelpreis = Row!Summen_brutto_nach_Aufrab
                                    item1.PosText = Row!PosText
                                    item1.Name = Row!Artikel_Bezeichnung
                                    order.Items.Add(item1)
                                    RaiseEvent Message("Artikel aus Originalauftrag hinzugefügt", "", frmTransferImport.LogIcons.Success)
                                Next
                            End If
                            ' The header lookup uses AuftragsKennung 1 and the raw field, not the
                            ' composed OrderNumber. It copies customer, project, head and foot
                            ' text, user fields, Bearbeiter, and the cost centre and cost unit
                            ' names. Info fields enabled in the profile later overwrite these
                            ' copied values.
                            If lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'") Then
                                Dim OriginalAB As DataRow = lc.GetRow("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'")
                                order.CustomerID = OriginalAB!KundenNr
                                order.OrderProjektNr = OriginalAB!ProjektNr
                                order.OrderInfoVor = OriginalAB!Texte_Kopftext
                                order.OrderInfoNach = OriginalAB!Texte_Fusstext
                                order.OrderInfo = OriginalAB!szUserdefined1
                                order.OrderInfo2 = OriginalAB!szUserdefined2
                                order.OrderInfo3 = OriginalAB!szUserdefined3
                                order.OrderInfo4 = OriginalAB!szUserdefined4
                                order.OrderInfo5 = OriginalAB!szUserdefined5
                                order.OrderInfo6 = OriginalAB!szUserdefined6
                                order.Bearbeiter = OriginalAB!Bearbeiter
                                order.OrderKostenstelle = lc.GetValue("SELECT szBezeichnung FROM LX_KOSTENSTELLE WHERE lID_Kostenstelle = '" & OriginalAB!Kostenstelle & "'")
                                order.OrderKostenträger = lc.GetValue("SELECT szBezeichnung FROM LX_KOSTENTRAEGER WHERE lID_Kostentraeger = '" & OriginalAB!Kostentraeger & "'")
                                RaiseEvent Message("Kundennummer " & order.CustomerID & " aus Auftragsbestätigung " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx) & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                            Else
                                RaiseEvent Message("Kundennummer aus Auftragsbestätigung " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx) & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                            End If

                        ElseIf String.IsNullOrEmpty(order.CustomerID) And selectedProfile.OrderPosAnhängen Then
                            'Kundennummer aus Original holen
                            RaiseEvent Message("Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Auftragsnummer genommen", linecounter, frmTransferImport.LogIcons.Info)
                            ' Without prefix or suffix, the raw number is searched under the
                            ' import type's Kennung, and only KundenNr is copied. When nothing is
                            ' found, CustomerID stays empty and no message is logged.
                            If lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'") Then
                                order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung") & "' AND AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'")
                                RaiseEvent Message("Kundennummer " & order.CustomerID & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                            End If
                        End If
                    End If
                    ' Every branch of the orders mode, including both special codes, consumes
                    ' exactly one line here. The order-number columns therefore need their own
                    ' header line after the customer line.
                    linecounter += 1
                Else
                    ' In the fixed mode, this block sets CustomerID from the client-ID position,
                    ' and OrderNumber is not assigned here.
                    order.CustomerID = SplitCSVString(txt, selectedProfile.OrderClientIdZIdx + 1, eof)(selectedProfile.OrderClientIdIdx)
                End If

            Catch ex As Exception
                RaiseEvent Message("Auftragsnummer nicht erfolgreich gelesen: " & ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                ' After a failure the counter advances just as on success, so the following steps
                ' and the item loop stay aligned with the line layout.
                If orders IsNot Nothing Then linecounter += 1
            End Try

        ElseIf selectedProfile.OrderClientIdChk And selectedProfile.OrderPosAnhängen Then
            'Suchen, ob man den Auftrag hat, Projekte reagiert die aktuelle Verkaufsmaske
            order.OrderNumber = lc.GetValue("SELECT FIRST(AuftragsNr) FROM FK_Auftrag WHERE AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung") & "' AND KundenNr = '" & Replace(order.CustomerID, "'", "''") & "' AND bStatus_gebucht = 0 AND bStatus_weitergefuehrt = 0 AND bStatus_obsolet = 0 AND bStatus_storniert = 0 AND isnull(BestellNr,'',BestellNr) LIKE ('" & selectedProfile.OrderPosAnhängenKennungBestellNr & "') ORDER BY Datum_erfassung DESC")
        End If

        ' Text already in OrderInfoVor, for example copied from a source order, is kept and gets a
        ' CR LF appended. The text is cleared instead when OrderNumber matches an existing order
        ' with AuftragsKennung 8.
        If selectedProfile.OrderInfoVorChk Then
            If Not String.IsNullOrEmpty(order.OrderInfoVor) AndAlso lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 8 AND AuftragsNr = '" & Replace(order.OrderNumber, "'", "''") & "'") = False Then
                'Sammelrechnung, zumindestens später
                order.OrderInfoVor &= vbCrLf
            Else
                order.OrderInfoVor = String.Empty
            End If
            ' The header line at linecounter - 1 is appended only when its field starts with "-".
            ' For example, "Kopftext" plus "-Lieferung Mo" gives "Kopftext", a line break, then
            ' "-Lieferung Mo". Otherwise the fixed line is used, but only while linecounter equals
            ' 2.
            If selectedProfile.OrderNumberChk AndAlso SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderInfoVorIdx).StartsWith("-") Then
                order.OrderInfoVor &= SplitCSVString(txt, linecounter - 1, eof)(selectedProfile.OrderInfoVorIdx)
            ElseIf linecounter = 2 Then
                order.OrderInfoVor &= SplitCSVString(txt, selectedProfile.OrderInfoVorLIdx + 1, eof)(selectedProfile.OrderInfoVorIdx)
            End If
        End If
        If selectedProfile.OrderInfoNachChk Then
            ' The foot text and the six info fields always come from fixed lines, whatever the
            ' mode, so they never move linecounter. Each enabled field overwrites any value copied
            ' from a source order above.
            order.OrderInfoNach = SplitCSVString(txt, selectedProfile.OrderInfoNachLIdx + 1, eof)(selectedProfile.OrderInfoNachIdx)
        End If

        If selectedProfile.OrderInfoChk Then
            order.OrderInfo = SplitCSVString(txt, selectedProfile.OrderInfoLIdx + 1, eof)(selectedProfile.OrderInfoIdx)
        End If

        If selectedProfile.OrderInfo2Chk Then
            order.OrderInfo2 = SplitCSVString(txt, selectedProfile.OrderInfo2LIdx + 1, eof)(selectedProfile.OrderInfo2Idx)
        End If

        If selectedProfile.OrderInfo3Chk Then
            order.OrderInfo3 = SplitCSVString(txt, selectedProfile.OrderInfo3LIdx + 1, eof)(selectedProfile.OrderInfo3Idx)
        End If
        If selectedProfile.OrderInfo4Chk Then
            order.OrderInfo4 = SplitCSVString(txt, selectedProfile.OrderInfo4LIdx + 1, eof)(selectedProfile.OrderInfo4Idx)
        End If
        If selectedProfile.OrderInfo5Chk Then
            order.OrderInfo5 = SplitCSVString(txt, selectedProfile.OrderInfo5LIdx + 1, eof)(selectedProfile.OrderInfo5Idx)
        End If
        If selectedProfile.OrderInfo6Chk Then
            order.OrderInfo6 = SplitCSVString(txt, selectedProfile.OrderInfo6LIdx + 1, eof)(selectedProfile.OrderInfo6Idx)
        End If

        ' In the orders mode, the shipping method occupies the next current line and consumes it.
        ' If the read throws, the exception is swallowed before the increment runs, and the line
        ' stays current.
        If selectedProfile.OrderVersandartChk Then
            Try
                If orders IsNot Nothing Then
                    order.OrderLieferart = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderVersandartIdx)
                    linecounter += 1
                Else
                    order.OrderLieferart = SplitCSVString(txt, selectedProfile.OrderVersandartLIdx + 1, eof)(selectedProfile.OrderVersandartIdx)
                End If

            Catch ex As Exception

            End Try

        End If

        ' Kundengruppe follows the same pattern and is written into order.ClientInfos. In the
        ' orders mode it consumes one more line.
        If selectedProfile.OrderKundengruppeChk Then
            Try
                If orders IsNot Nothing Then
                    order.ClientInfos.Kundengruppe = SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderKundengruppeIdx)
                    linecounter += 1
                Else
                    order.ClientInfos.Kundengruppe = SplitCSVString(txt, selectedProfile.OrderKundengruppeZIdx + 1, eof)(selectedProfile.OrderKundengruppeIdx)
                End If

            Catch ex As Exception

            End Try
        End If

        ' A configured matchcode replaces whatever CustomerID holds at this point, including a
        ' number found through the source-order or license-type lookups above.
        If selectedProfile.KundenMatchcode Then
            Try
                If orders IsNot Nothing Then
                    order.CustomerID = SplitCSVString(txt, linecounter, eof)(selectedProfile.KundenMatchcodeIdx)
                    linecounter += 1
                Else
                    order.CustomerID = SplitCSVString(txt, selectedProfile.KundenMatchcodeZIdx + 1, eof)(selectedProfile.KundenMatchcodeIdx)
                End If

            Catch ex As Exception

            End Try
        End If

        ' The project number is read from its fixed line in both modes. Only in the orders mode,
        ' and only while CustomerID is still empty, is the customer taken from FK_Projekt. Any
        ' exception in this block is swallowed silently.
        If selectedProfile.OrderProjektNrChk Then
            Try
                If orders IsNot Nothing Then
                    order.OrderProjektNr = SplitCSVString(txt, selectedProfile.OrderProjektNrZIdx + 1, eof)(selectedProfile.OrderProjektNrIdx)
                    If String.IsNullOrEmpty(order.CustomerID) Then
                        'z.B. Kunden, die "AB" als Auftragsart haben, meinen das aber nicht als ID
                        RaiseEvent Message("Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Projektnummer aus dem Projekt genommen", linecounter, frmTransferImport.LogIcons.Info)
                        If lc.CheckExistance("SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "'") Then
                            order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "'")
                            ' With OrderProjektBeschreibungVerwenden set, the project's
                            ' Beschreibung replaces OrderInfoVor completely, including any text
                            ' appended before.
                            If selectedProfile.OrderProjektBeschreibungVerwenden Then
                                order.OrderInfoVor = lc.GetValue("SELECT Beschreibung FROM FK_Projekt WHERE ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "'")
                            End If
                            RaiseEvent Message("Kundennummer " & order.CustomerID & " aus Projekt " & order.OrderProjektNr & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                            'Hier wurde der ProjektAuftrag entfernt, deswegen der Versuch, den neusten Auftrag zu finden zur Projektnummer nach Lexware 19
                            'Wenn die Kundennummer bekannt ist, kann über die Projektnummer ein Auftrag gefunden werden.
                            'am Ende der Kopfzeile Auftrag anhand der Kdnummer suchen und zuweisen
                            If lc.GetValue("SELECT COUNT(*) FROM FK_Auftrag WHERE bStatus_weitergefuehrt = 0 AND KundenNr = '" & Replace(order.CustomerID, "'", "''") & "' AND AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung").ToString & "' AND ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "' AND isnull(BestellNr,'',BestellNr) LIKE ('" & selectedProfile.OrderPosAnhängenKennungBestellNr & "')") = 1 Then
                                'Aber nur, wenn es nur einen gibt, ansonsten neanlage
                                order.OrderNumber = lc.GetValue("SELECT AuftragsNr FROM FK_Auftrag WHERE bStatus_weitergefuehrt = 0 AND KundenNr = '" & Replace(order.CustomerID, "'", "''") & "' AND AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung").ToString & "' AND ProjektNr = '" & Replace(order.OrderProjektNr, "'", "''") & "' AND isnull(BestellNr,'',BestellNr) LIKE ('" & selectedProfile.OrderPosAnhängenKennungBestellNr & "')")
                                ' An order number is assigned only when the COUNT query returns
                                ' exactly 1. With 0 or 2 or more matches, the order-number message
                                ' is not logged, the message about creating a new order is logged
                                ' instead, and OrderNumber keeps its previous value.
                                RaiseEvent Message("Auftrag " & order.OrderNumber & " zugewiesen", linecounter, frmTransferImport.LogIcons.Success)
                            Else
                                RaiseEvent Message("kein passender Auftrag gefunden, neuer wird angelegt", linecounter, frmTransferImport.LogIcons.Success)
                            End If
                        Else
                            RaiseEvent Message("Kundennummer aus Projekt " & order.OrderProjektNr & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                        End If
                    End If
                Else
                    order.OrderProjektNr = SplitCSVString(txt, selectedProfile.OrderProjektNrZIdx + 1, eof)(selectedProfile.OrderProjektNrIdx)
                End If

            Catch ex As Exception

            End Try

        End If

        If selectedProfile.Bank Then
            ' Bank data is only reported as unsupported. The order is still built and returned.
            RaiseEvent Message("Das Auslesen der Bankdaten wird in dieser Tabellenform nicht unterstützt", linecounter, frmTransferImport.LogIcons.[Error])
        End If
        If selectedProfile.OrderBearbeiterChk Then
            ' Bearbeiter from the text overrides a value copied from a source order.
            order.Bearbeiter = SplitCSVString(txt, selectedProfile.OrderBearbeiterLIdx + 1, eof)(selectedProfile.OrderBearbeiterIdx)
        End If

        ' Every shipping field comes from its own fixed line and column. A field whose flag is off
        ' keeps whatever ShippingAddress already holds.
        If selectedProfile.LieferAnschrift Then

            If selectedProfile.LieferAnrede Then
                order.ShippingAddress.Title = SplitCSVString(txt, selectedProfile.LieferAnredeZIdx + 1, eof)(selectedProfile.LieferAnredeIdx)
            End If

            If selectedProfile.LieferAnsprech Then
                order.ShippingAddress.Ansprech = SplitCSVString(txt, selectedProfile.LieferAnsprechZIdx + 1, eof)(selectedProfile.LieferAnsprechIdx)
            End If

            If selectedProfile.LieferEmail Then
                order.ShippingAddress.eMail = SplitCSVString(txt, selectedProfile.LieferEmailZIdx + 1, eof)(selectedProfile.LieferEmailIdx)
            End If
            If selectedProfile.LieferEmail2 Then
                order.ShippingAddress.eMail2 = SplitCSVString(txt, selectedProfile.LieferEmail2ZIdx + 1, eof)(selectedProfile.LieferEmail2Idx)
            End If

            If selectedProfile.LieferFax Then
                order.ShippingAddress.Telefax = SplitCSVString(txt, selectedProfile.LieferFaxZIdx + 1, eof)(selectedProfile.LieferFaxIdx)
            End If

            If selectedProfile.LieferFirma Then
                order.ShippingAddress.Company = SplitCSVString(txt, selectedProfile.LieferFirmaZIdx + 1, eof)(selectedProfile.LieferFirmaIdx)
            End If

            If selectedProfile.LieferLand Then
                'wird bei der CSV so schon übergeben
                order.ShippingAddress.Country = SplitCSVString(txt, selectedProfile.LieferLandZIdx + 1, eof)(selectedProfile.LieferLandIdx)
            End If

            If selectedProfile.LieferMobil Then
                order.ShippingAddress.Mobil = SplitCSVString(txt, selectedProfile.LieferMobilZIdx + 1, eof)(selectedProfile.LieferMobilIdx)
            End If

            If selectedProfile.LieferName Then
                order.ShippingAddress.LastName = SplitCSVString(txt, selectedProfile.LieferNameZIdx + 1, eof)(selectedProfile.LieferNameIdx)
            End If

            If selectedProfile.LieferOrt Then
                order.ShippingAddress.City = SplitCSVString(txt, selectedProfile.LieferOrtZIdx + 1, eof)(selectedProfile.LieferOrtIdx)
            End If

            If selectedProfile.LieferPLZ Then
                order.ShippingAddress.PostCode = SplitCSVString(txt, selectedProfile.LieferPLZZIdx + 1, eof)(selectedProfile.LieferPLZIdx)
            End If

            If selectedProfile.LieferStrasse Then

                order.ShippingAddress.Street = SplitCSVString(txt, selectedProfile.LieferStrasseZIdx + 1, eof)(selectedProfile.LieferStrasseIdx)

            End If
            If selectedProfile.LieferHausnummer Then
                ' The house number is appended after a space to Street. For example, "Hauptstr."
                ' and "12" become "Hauptstr. 12". It is appended even when LieferStrasse is off.
                order.ShippingAddress.Street &= " " & SplitCSVString(txt, selectedProfile.LieferHausnummerZIdx + 1, eof)(selectedProfile.LieferHausnummerIdx)
            End If

            If selectedProfile.LieferTel1 Then
                order.ShippingAddress.Telephone = SplitCSVString(txt, selectedProfile.LieferTel1ZIdx + 1, eof)(selectedProfile.LieferTel1Idx)
            End If

            If selectedProfile.LieferTel2 Then
                order.ShippingAddress.Telephone2 = SplitCSVString(txt, selectedProfile.LieferTel2ZIdx + 1, eof)(selectedProfile.LieferTel2Idx)
            End If

            If selectedProfile.LieferTel3 Then
                order.ShippingAddress.Telephone3 = SplitCSVString(txt, selectedProfile.LieferTel3ZIdx + 1, eof)(selectedProfile.LieferTel3Idx)
            End If

            If selectedProfile.LieferVorname Then
                order.ShippingAddress.FirstName = SplitCSVString(txt, selectedProfile.LieferVornameZIdx + 1, eof)(selectedProfile.LieferVornameIdx)
            End If

            If selectedProfile.LieferWeb Then
                order.ShippingAddress.Web = SplitCSVString(txt, selectedProfile.LieferWebZIdx + 1, eof)(selectedProfile.LieferWebIdx)
            End If

            If selectedProfile.LieferZusatz Then
                ' The address addition goes into ShippingAddress.MiddleName.
                order.ShippingAddress.MiddleName = SplitCSVString(txt, selectedProfile.LieferZusatzZIdx + 1, eof)(selectedProfile.LieferZusatzIdx)
                'manche Kunden machen da Rabatte rein
            End If
        End If

        ' The loop ends in three ways. SplitCSVString returns Nothing at the end of the data. A
        ' line is recognised below as the head of the next order, and Exit Do leaves it unconsumed
        ' so the next call starts there. Or eof is true after one item line.
        Do While SplitCSVString(txt, linecounter, eof) IsNot Nothing

            ' DoEvents processes pending window messages on each line, so the import form stays
            ' responsive. It also means UI event handlers can run in the middle of this loop.
            Application.DoEvents()

            Try

                ' The split fields of the current line are kept here and passed to item parsing,
                ' to GetTPText, to the order-date check and to CollectHasaPositionen.
                Dim lineFields() As String = SplitCSVString(txt, linecounter, eof)

                'Kundennummer kann doch schon aus der ersten Zeile gelesen werden, wenn diese als Maske verwendet würde und Tabelle nur aus Perks o.ä. besteht
                'und doch kann, aber nur über die zweite Version des Auftrages, in xls kann man wohl rückwärts suchen und kommt so zu EndeofFile
                '
                'Es gab eine Chance, die Tabellenbreite bis zum Ende zu bekommen, in Excel kann das aber problematisch sein, wenn viele Daten nach unten geführt werden
                'Dann wird zb. Aufrab_10_Form erreicht
                'na toll: Aufrab_10_Form kann noch FK_Kunden als Kundenmaske nutzen, wenn schon mal nach unten geschaut wird
                'also Abfrage na Aufrab_11_Form ergänzt
                If selectedProfile.OrderClientIdChk And (selectedProfile.csvType = Profile.csvTypelist.direktimport_komma_kunde Or
                                                         selectedProfile.csvType = Profile.csvTypelist.direktimport_semikolon_kunde Or
                                                         selectedProfile.csvType = Profile.csvTypelist.pipegetrennt_kunde Or
                                 selectedProfile.csvType = Profile.csvTypelist.kommagetrennt_kunde Or
                                 selectedProfile.csvType = Profile.csvTypelist.semikolongetrennt_kunde Or
                                 selectedProfile.csvType = Profile.csvTypelist.tabgetrennt_kunde) Then
                    ' For the customer-list CSV types, the client-ID column is matched against
                    ' FK_Kunde: on szUserdefined plus CheckKundenIDFreifeldNr when
                    ' CheckKundenIDFreifeld is set, otherwise on KundenNr. A value that is also an
                    ' ArtikelNr cannot be classified. The line is skipped and the whole order is
                    ' dropped. An exception in these checks is swallowed, and the line is parsed
                    ' as an item.
                    Try
                        If selectedProfile.CheckKundenIDFreifeld Then
                            'Damit der Name nicht im Artikeltext landet muss hier zwischen Kunden- oder Artikelnummer unterschieden werden
                            'Das bringt zwar Probleme bei einer Sonderkunden/Artikel rein nach Nummer kaputt, aber die kennen wir
                            If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE szUserdefined" & selectedProfile.CheckKundenIDFreifeldNr & " = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") = True Then

                                'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") Then
                                    'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                    er = True
                                    RaiseEvent Message("Kundennummer " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx) & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                    linecounter += 1
                                    ' Returning Nothing discards every item collected so far.
                                    ' Because linecounter already points past the unclassifiable
                                    ' line, the next call resumes after it.
                                    Return Nothing
                                Else
                                    Exit Do
                                End If
                            End If
                        Else
                            'Daran wird wohl nichts leichter
                            If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") = True Then
                                'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") Then
                                    'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                    er = True
                                    RaiseEvent Message("Kundennummer " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx) & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                    'Hier bin ich nicht mehr sicher, warum das auf Kopfdaten lesen anzuwenden ist und nicht auf Auftragsart.... Auftragsnummer kommt doch auch aus Kopf
                                    linecounter += 1
                                    Return Nothing
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                'Gleiches kann auch für Lieferanten gelten
                If selectedProfile.OrderClientIdChk And (selectedProfile.csvType = Profile.csvTypelist.direktimport_komma_lieferant Or
                                                 selectedProfile.csvType = Profile.csvTypelist.direktimport_semikolon_lieferant) Then
                    ' The supplier check applies only to the two direktimport supplier types. It
                    ' follows the customer pattern against FK_Lieferant.LieferantenNr, with the
                    ' same FK_Artikel ambiguity test.
                    Try
                        'Woher weiß der Computer was ein Lieferant sein soll bei einer Bestellung, was eine Kunde bei einer Auftragsbestätigung?
                        'Ist das Erkennungssystem eindeutig, könnte z.B. bei frmDirektimport in der einen und anderen Richtung geschaut werden,
                        'wenn dann beides vorhanden ist, Fehlermeldung
                        'Erstmal Priorität auf Kunde
                        If lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") = True Then
                            If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx), "'", "''") & "'") Then
                                'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                er = True
                                RaiseEvent Message("Lieferantennummer " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderClientIdIdx) & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                linecounter += 1
                                Return Nothing
                            Else
                                Exit Do
                            End If

                        End If
                    Catch ex As Exception

                    End Try
                End If
                'Reihenfolge nach Wahrscheinlichkeit!
                If selectedProfile.OrderProjektNrChk And (selectedProfile.csvType = Profile.csvTypelist.direktimport_komma_projekt Or
                                                 selectedProfile.csvType = Profile.csvTypelist.direktimport_semikolon_projekt) Then
                    Try
                        ' For the project types, the OrderProjektNrIdx column is tested against
                        ' FK_Projekt. An existing project that is not also an article number marks
                        ' the head of the next order.
                        If lc.CheckExistance("SELECT * FROM FK_Projekt WHERE ProjektNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderProjektNrIdx), "'", "''") & "'") = True Then
                            'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                            If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderProjektNrIdx), "'", "''") & "'") Then
                                'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                er = True
                                RaiseEvent Message("Projektnummer " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderProjektNrIdx) & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                linecounter += 1
                                Return Nothing
                            Else
                                Exit Do
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                'Aufträge sind nicht eindeutig abschaltbar, beide werden in der ComboBox werden immer angezeigt
                ' aber die AB sind nur anzuzeigen, wenn es noch kein Drauf gibt....gerade ein Lieferant liefert AB aus dem Verkaufsauftrag "AB" formuliert und als Erstauftrag
                If selectedProfile.OrderNumberChk And (selectedProfile.csvType = Profile.csvTypelist.kommagetrennt_Auftrag Or
                                                 selectedProfile.csvType = Profile.csvTypelist.semikolongetrennt_Auftrag) Then
                    'Wenn vorhandenen dann abbruch ohne Meldung
                    'Auftragsnummer abgeschnitten, wenn 9999 ansonsten
                    Try
                        ' AfrNr is composed exactly like OrderNumber above, suffix value first and
                        ' prefix value last, so both checks compare the same form of the number.
                        Dim AfrNr As String = IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix), "", selectedProfile.OrderNumberSuffix) & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx) & IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix), "", selectedProfile.OrderNumberPräfix)
                        'Hier wird die Signatur des Lieferanten gebraucht, AfrNr gibt es ja doch noch nicht im Koppeltext, bei den Kopftexten muss es aber so sein
                        If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '" & frmTransferImport.cmbImportType.SelectedItem("Kennung") & "' AND  AuftragsNr = '" & Replace(AfrNr, "'", "''") & "'") Then

                            ' An existing order number that is also an article number makes the
                            ' line ambiguous, which drops the order. Otherwise the line is the
                            ' next order's head.
                            If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(AfrNr, "'", "''") & "'") Then
                                'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                er = True
                                RaiseEvent Message("Auftragsnummer " & AfrNr & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                linecounter += 1
                                Return Nothing
                            Else
                                Exit Do
                            End If


                        ElseIf String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix) = False Then
                            'Präfix, der Auftrag besteht schon, Datei wird aber anders interpretiert als eScript, weil AB Quellauftrag ist
                            'muss also anders interpretiert werden
                            'eScript kann das nicht, die interpretieren Kopftexte immer auf das Ziel
                            If lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsKennung = '1' AND  AuftragsNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'") Then

                                ' This second check runs only when OrderNumberPräfix is set; a
                                ' suffix alone does not trigger it. It then tests the raw number
                                ' as an order with AuftragsKennung 1.
                                If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx), "'", "''") & "'") Then
                                    'Kunde gefunden, passt, aber nicht eindeutig, könnte auch Artikel sein?
                                    er = True
                                    RaiseEvent Message("wegen Präfix: Auftragsnummer AB " & SplitCSVString(txt, linecounter, eof)(selectedProfile.OrderNumberIdx) & " nicht eindeutig, kann auch Artikelnummer sein", linecounter, frmTransferImport.LogIcons.Error)
                                    linecounter += 1
                                    Return Nothing
                                Else
                                    Exit Do
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                End If

                ' Each item line is parsed by GetOrderItem1083 when SpecialCode contains "1083",
                ' otherwise by GetOrderItem. Both receive lineFields, 0 and the current
                ' linecounter.
                If selectedProfile.SpecialCode.Contains("1083") Then
                    item = GetOrderItem1083(lineFields, 0, linecounter)
                Else
                    item = GetOrderItem(lineFields, 0, linecounter)
                End If
                ' Under SpecialCode "1027", an item whose ItemNo is "tp" in any letter case puts
                ' GetTPText into the first enabled info field, checked from OrderInfo through
                ' OrderInfo6. The item itself still goes through the quantity and merge steps
                ' below.
                If selectedProfile.SpecialCode.Contains("1027") AndAlso item.ItemNo.ToLower = "tp" Then
                    If selectedProfile.OrderInfoChk Then
                        order.OrderInfo = GetTPText(lineFields, 0)
                    ElseIf selectedProfile.OrderInfo2Chk Then
                        order.OrderInfo2 = GetTPText(lineFields, 0)
                    ElseIf selectedProfile.OrderInfo3Chk Then
                        order.OrderInfo3 = GetTPText(lineFields, 0)
                    ElseIf selectedProfile.OrderInfo4Chk Then
                        order.OrderInfo4 = GetTPText(lineFields, 0)
                    ElseIf selectedProfile.OrderInfo5Chk Then
                        order.OrderInfo5 = GetTPText(lineFields, 0)
                    ElseIf selectedProfile.OrderInfo6Chk Then
                        order.OrderInfo6 = GetTPText(lineFields, 0)
                    End If
                End If
                If selectedProfile.ItemBeschreibungZusatzMischen Then
                    ' The mixed text is built from the field at one fixed line and column,
                    ' followed by a space and PosText. Every item therefore gets the same leading
                    ' text.
                    item.PosTextMischen = SplitCSVString(txt, selectedProfile.ItemBeschreibungZusatzMischenZIdx + 1, eof)(selectedProfile.ItemBeschreibungZusatzMischenIdx) & " " & item.PosText
                End If

                ' Each item records the line it came from before it is merged or added.
                item.InternalInfo.line = linecounter
                ' A zero quantity is accepted only with OrderPosMenge0Chk. Without it, the item is
                ' not added, but the line is still logged as read and consumed, except under the
                ' license-name check below, which drops the order.
                If item.OrderQuantity <> 0 Or selectedProfile.OrderPosMenge0Chk Then
                    Dim ZusammenfassenItem As Boolean = False
                    Dim BestehendeMenge As Collection = New Collection
                    If selectedProfile.ItemsZusammenfassen Then
                        Try
                            ' When OrderLLZeitaus2PositionenChk is set and the number exists in
                            ' FK_Lohnleistung, Exit Try leaves the merge with ZusammenfassenItem
                            ' False. The labour item is then always added as its own position.
                            If selectedProfile.OrderLLZeitaus2PositionenChk _
                            AndAlso (lc.CheckExistance("SELECT * FROM FK_Lohnleistung WHERE szNr = '" & Replace(item.ItemNo, "'", "''") & "'")) Then
                                Exit Try
                            End If
                            Select Case selectedProfile.ItemsZusammenfassenUeber
                                Case Profile.ZusammenfassenArtikel.Artikelnummer
                                    For Each i As IPlugin.Item In order.Items
                                        If selectedProfile.ItemChargeChk Then
                                            ' With ItemChargeChk, a merge also needs an equal
                                            ' Charge. For example, existing "A1"/"C7" with
                                            ' quantity 2 and a new "A1"/"C7" with quantity 3 give
                                            ' 5 on the existing entry. A new "A1"/"C8" is not
                                            ' merged. An empty ItemNo never merges.
                                            If i.ItemNo = item.ItemNo And Not String.IsNullOrEmpty(item.ItemNo) And
                                                i.Charge = item.Charge Then
                                                i.OrderQuantity += item.OrderQuantity
                                                ZusammenfassenItem = True
                                            End If
                                            ' BestehendeMenge receives every existing item,
                                            ' matched or not, after the increment. Swapping it in
                                            ' later keeps the raised quantities and leaves out the
                                            ' new line's item.
                                            BestehendeMenge.Add(i)
                                        Else
                                            If i.ItemNo = item.ItemNo And Not String.IsNullOrEmpty(item.ItemNo) Then
                                                i.OrderQuantity += item.OrderQuantity
                                                ZusammenfassenItem = True
                                            End If
                                            BestehendeMenge.Add(i)
                                        End If
                                    Next
                                ' EAN matching works the same way, with EAN in place of ItemNo and
                                ' the same charge rule. An empty EAN never merges.
                                Case Profile.ZusammenfassenArtikel.EAN
                                    For Each i As IPlugin.Item In order.Items
                                        If selectedProfile.ItemChargeChk Then
                                            If i.EAN = item.EAN And Not String.IsNullOrEmpty(item.EAN) And i.Charge = item.Charge Then
                                                i.OrderQuantity += item.OrderQuantity
                                                ZusammenfassenItem = True
                                            End If
                                            BestehendeMenge.Add(i)
                                        Else
                                            If i.EAN = item.EAN And Not String.IsNullOrEmpty(item.EAN) Then
                                                i.OrderQuantity += item.OrderQuantity
                                                ZusammenfassenItem = True
                                            End If
                                            BestehendeMenge.Add(i)
                                        End If
                                    Next
                            End Select
                        Catch ex As Exception

                        End Try
                    End If
                    ' An unmerged item is appended as a new position. After a merge, Items is
                    ' replaced by the rebuilt collection.
                    If Not ZusammenfassenItem Then
                        order.Items.Add(item)
                    Else
                        order.Items = BestehendeMenge
                    End If
                    ' Under this license name, the order date is taken from each accepted item
                    ' line, so the last valid line decides. hasalist is also updated per line.
                    If lic.License.Name = "LFHASA" Then

                        If selectedProfile.OrderDateChk Then
                            If IsDate(lineFields(selectedProfile.OrderDateIdx)) Then
                                order.OrderDate = lineFields(selectedProfile.OrderDateIdx)
                                ' Only years from 1990 up to the current year plus 100 are
                                ' accepted. For "01.01.1985", the year 1985 is below 1990, so the
                                ' date becomes Now and an error is logged.
                                If order.OrderDate.Year < 1990 Or order.OrderDate.Year > Now.Year + 100 Then
                                    er = True
                                    order.OrderDate = Now
                                    RaiseEvent Message("Auftragsdatum  ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
                                End If
                            Else
                                er = True
                                order.OrderDate = Now
                                RaiseEvent Message("Auftragsdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
                            End If
                        End If

                        ' Columns 7 and 45 are read directly from lineFields. A shorter line
                        ' throws, and the outer Catch then drops the order. The returned table
                        ' replaces hasalist.
                        hasalist = CollectHasaPositionen(hasalist, lineFields(7), lineFields(45))
                    End If

                Else
                    If lic.License.Name = "LFHASA" Then
                        er = True
                        RaiseEvent Message("Stückzahl entspricht nicht der Vorgabe", linecounter, frmTransferImport.LogIcons.Error)
                        ' Under this license name, a rejected quantity drops the whole order
                        ' instead of skipping the line.
                        Return Nothing
                    End If
                End If
                ' A gift quantity above 0 adds a separate entry built by ItemAsGift. This happens
                ' even when the item was merged or skipped for a zero quantity.
                If item.OrderQuantityGift > 0 Then
                    order.Items.Add(ItemAsGift(item))
                End If
                ' The line is logged and consumed only after the whole item has been handled, so
                ' the success message and the increment run together.
                RaiseEvent Message("Zeile " & linecounter & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                linecounter += 1

            Catch ex As Exception
                ' Any exception while handling an item line moves past that line and returns
                ' Nothing. Items read earlier for this order are discarded with it.
                er = True
                linecounter += 1
                RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Artikeldaten nicht erfolgreich gelesen, Zeile wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                Return Nothing
            End Try

            ' Only SplitCSVString sets eof (ByRef). When it does, the loop
            ' ends after one item line.
            If eof = True Then Exit Do
        Loop

        ' Each hasalist row becomes an extra item after the loop. For example, id "17" and value 4
        ' give Matchcode "#17" with quantity 4, and EinzelpreisAusLexware is set to True.
        If lic.License.Name = "LFHASA" Then
            For Each Row As DataRow In hasalist.Rows
                item = New IPlugin.Item
                item.OrderQuantity = Row("value")
                item.Matchcode = "#" & Row("id")
                item.EinzelpreisAusLexware = True
                order.Items.Add(item)
            Next
        End If

        If selectedProfile.OrderNLChk And selectedProfile.OrderNLBetrag_fest Then
            ' GetNL(Nothing, 0) is called once for the test and again for the value stored. Perks
            ' is replaced by a new Collection holding that single entry.
            If GetNL(Nothing, 0) IsNot Nothing Then
                order.Perks = New Collection
                order.Perks.Add(GetNL(Nothing, 0))
            End If
        End If

        If selectedProfile.OrderAuftragsartChk Then
            ' The field is lower-cased, so "AB" and "ab" both match. "wareneingang" and "we" also
            ' map to Bestellung, and any other text leaves the choice to the combo box. This read
            ' is not inside a Try, so an exception here reaches the caller.
            Select Case SplitCSVString(txt, selectedProfile.OrderAuftragsartZIdx + 1, eof)(selectedProfile.OrderAuftragsartIdx).ToLower
                Case "internetauftrag", "ia"
                    order.Ordertype = IPlugin.Ordertype.Internetauftrag
                Case "angebot", "ag"
                    order.Ordertype = IPlugin.Ordertype.Angebot
                Case "auftragsbestätigung", "ab"
                    order.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
                Case "lieferschein", "ls"
                    order.Ordertype = IPlugin.Ordertype.Lieferschein
                Case "rechnung", "rg"
                    order.Ordertype = IPlugin.Ordertype.Rechnung
                Case "rechnungskorrektur", "gs"
                    order.Ordertype = IPlugin.Ordertype.Rechnungskorrektur
                Case "bestellanfrage", "ba"
                    order.Ordertype = IPlugin.Ordertype.Bestellanfrage
                Case "bestellung", "b"
                    order.Ordertype = IPlugin.Ordertype.Bestellung
                Case "wareneingang", "we"
                    order.Ordertype = IPlugin.Ordertype.Bestellung
                Case Else
                    order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
            End Select
        Else
            order.Ordertype = IPlugin.Ordertype.AuswahlCombobox
        End If

        ' The tax zone is set only when CustomerID matches an FK_Kunde row. The zone and the
        ' SteuerbareUmsaetze flag are written to the order and to both addresses together.
        If lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'") Then
            Dim origKunde As DataRow = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(order.CustomerID, "'", "''") & "'")
            'Hier wird die Geozone anhand des Kunden gesetzt, wenn dieser steuerfrei ist, ist er ausländisch oder privat
            'bKontierung_Umsaetze_Steuerbar = 0 -> deaktiviert wenn der Kunde im Ausland ist
            If origKunde!bKontierung_Umsaetze_Steuerbar = 0 Then
                ' A customer without taxable turnover and without Kontierung_EG_ID_Nr gets
                ' Ausland. With an EU VAT ID, the customer gets AuslandEGsteuerfrei. In both cases
                ' both addresses are marked as not taxable.
                If String.IsNullOrEmpty(origKunde!Kontierung_EG_ID_Nr) Then
                    'privater Endverbraucher
                    order.Geozone = IPlugin.GeoZoneType.Ausland
                    order.ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                    order.BillingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                Else
                    order.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    order.ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    order.BillingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                End If

                'Erstmal direkt an der Rechung festmachen, weitere Auswertung könnte sein, dass der Artikel steuerbar ist
                'Auch Daten aus der AB müssten vorhanden sein
                'Aber dann siehe unten, wenn Versandkosten angewendet werden basteln wir die MWST immer neu, weil auch für fremde Länder 
                order.BillingAddress.SteuerbareUmsaetze = False
                order.ShippingAddress.SteuerbareUmsaetze = False
            Else

                ' Customers with taxable turnover are treated as domestic, and both addresses are
                ' marked taxable.
                order.Geozone = IPlugin.GeoZoneType.Inland
                order.ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                order.BillingAddress.Geozone = IPlugin.GeoZoneType.Inland
                order.BillingAddress.SteuerbareUmsaetze = True
                order.ShippingAddress.SteuerbareUmsaetze = True
            End If


        Else
            'Geozone default lassen
            'Wenn der Kunde noch nicht existiert, entscheidet forciertMitUST_Berechnen im Profile, aber der ist nicht angelegt
            'Fall ist gegeben, werden halt sogar mit USt angelegt
            'Vorgabe bei WebOrders USt enthalten oder nicht
            If selectedProfile.WebOrdersUmsatzsteuerbar Then
                'privater Endverbraucher
                order.BillingAddress.SteuerbareUmsaetze = True
                ' For an unknown customer, Geozone keeps its default. Both addresses are marked
                ' taxable only when WebOrdersUmsatzsteuerbar is set; otherwise SteuerbareUmsaetze
                ' is left untouched.
                order.ShippingAddress.SteuerbareUmsaetze = True
            End If

        End If

        ' The order is returned with linecounter at the next order's head line, past the end of
        ' the data, or just after the last line read when eof ended the loop.
        Return order
    End Function

End Class
