Partial Public Class frmTransferImport
    Inherits Form

    ''' <summary>
    ''' Validates a batch of imported orders and returns the collection to import. A first pass
    ''' resolves article numbers from barcodes or a freefield. A second pass checks customers,
    ''' projects, debtor numbers, pack verification, articles, batches and serial numbers, and
    ''' gathers the needed quantities into a DataTable. Stock is then compared with those
    ''' quantities. Any check that sets er ends in Nothing. Without errors, orders may still be
    ''' retyped or split into smaller orders.
    ''' </summary>
    Public Function CheckOrder(col As Collection) As Collection

        ' This lets pending window messages run before the long series of database queries starts.
        Application.DoEvents()

        ' er is only ever set to True below, never back to False. Resetting it here keeps one
        ' call's result independent of the last one.
        er = False

        ' Bestellbestand
        Dim Bestellbestand As New DataTable()
        ' Columns added by name only are of type String, so Qty is stored as text.
        Bestellbestand.Columns.Add("Nr")
        Bestellbestand.Columns.Add("Qty")
        ' The stock loops below read Charge to look up the free quantity of the batch named on a
        ' row.
        Bestellbestand.Columns.Add("Charge")
        Bestellbestand.Columns.Add("LagerID")
        '--------------

        If (oType = frmTransferImport.Type.Lieferschein Or oType = frmTransferImport.Type.Rechnung Or oType = frmTransferImport.Type.Wareneingang) AndAlso selectedProfile.ItemChargeChk = False AndAlso lc.CheckExistance("SELECT * FROM FK_Artikel WHERE fSerienChargenNr = 1") Then
            ' This check reads the form's own oType, because the local oType declared further down
            ' is scoped to the Else block. Batch-tracked articles in the company abort
            ' Lieferschein, Rechnung and Wareneingang imports when the profile does not enable
            ' charge handling. In that case no Return statement is reached, so the function ends
            ' with its default result, Nothing, and no message box is shown.
            AddLog("Lexware enthält Chargen/Seriennummern, diese sind aber in RenriRel nicht aktiviert, Vorgang wird abgebrochen", "", LogIcons.Error)
            er = True
        Else

            ' check if at least held on items are in LF
            If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE fSerienChargenNr = 1") Then
                ' The profile flag is switched on whenever any article is batch-tracked, even if
                ' the profile had stock checking off. This method never sets it back, so the stock
                ' collection and stock loops below run with stock checking, and so does anything
                ' else that later reads this profile object.
                selectedProfile.CheckArtikelLagerbestand = True
            End If

            '----
            Dim tcol, sCol As Collection

            ' _order is reused by both passes and by the splitting loop at the end; each For Each
            ' rebinds it to the current element of col.
            Dim _order As IPlugin.Order
            ' _itemPass1 walks the items in the first pass and _itemPass2 in the second; the
            ' second pass reads the ItemNo values that the first pass may have filled in.
            Dim _itemPass1, _itemPass2 As IPlugin.Item
            ' This local oType shadows the form's oType used in the first If above. Inside this
            ' block it holds the per-order type set below, and Me.oType is the form's own
            ' selection.
            Dim oType As frmTransferImport.Type

            ' tcol collects the orders of the first pass, and col is swapped for it once the pass
            ' is done.
            tcol = New Collection
            ' First pass: the company is switched if needed and the article number is resolved
            ' from the barcode. Every item is kept, whether or not it matched.
            For Each _order In col
                ' When the connection to the order's company fails, er is set but the loop goes
                ' on, so every order is still processed and all errors are gathered before the
                ' final message.
                If _order.GetMandant <> lc.Company Then
                    lc.Company = FindWorkingMandant(_order.GetMandant)
                    If lc.ConnectToCompany = False Then
                        ' The message names lc.Company as set by FindWorkingMandant, which may
                        ' differ from the order's own GetMandant value.
                        MessageBox.Show("Verbindung zu Mandant " & lc.Company & " nicht möglich", "Verbingungsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        er = True
                    Else
                        AddLog("in Mandant " & _order.GetMandant & " gewechselt", "", LogIcons.Success)
                    End If
                End If
                sCol = New Collection
                For Each _itemPass1 In _order.Items
                    ' The freefield lookup below sits inside this condition, so it runs only when
                    ' ItemEANChk is on and the line carries an EAN; with EAN matching off, ItemNo
                    ' stays as delivered. If neither lookup finds a row, ItemNo also keeps its
                    ' incoming value.
                    If selectedProfile.ItemEANChk AndAlso Not String.IsNullOrEmpty(_itemPass1.EAN) Then
                        ' SqlLiteral doubles quotes in the EAN before it goes into the literal;
                        ' the same value is queried twice, once to test for a row and once to read
                        ' ArtikelNr.
                        If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szHauptbarcode = '" & SqlLiteral(_itemPass1.EAN) & "'") Then
                            _itemPass1.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode = '" & SqlLiteral(_itemPass1.EAN) & "'")
                        End If

                        ' This lookup runs after the main-barcode lookup, so a hit in the
                        ' freefield overwrites the ItemNo found there.
                        If selectedProfile.ItemNrFreifeldChk Then
                            AddLog("EAN " & _itemPass1.EAN & " Suche über Freifeld", "", LogIcons.Info)
                            ' The column name is built from ItemNrFreifeldIdx, so an index of 3
                            ' queries szUserdefined3; the index is joined in as text, not quoted.
                            If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE szUserdefined" & CStr(selectedProfile.ItemNrFreifeldIdx) & " = '" & SqlLiteral(_itemPass1.EAN) & "'") Then
                                _itemPass1.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szUserdefined" & CStr(selectedProfile.ItemNrFreifeldIdx) & " = '" & SqlLiteral(_itemPass1.EAN) & "'")
                                AddLog("EAN " & _itemPass1.EAN & " Artikel " & _itemPass1.ItemNo & " zugewiesen", "", LogIcons.Info)
                            End If
                        End If
                    End If

                    sCol.Add(_itemPass1)
                Next
                ' The order's Items are replaced by the rebuilt collection, which holds the items
                ' in their original order.
                _order.Items = sCol
                tcol.Add(_order)
            Next

            col = tcol

            tcol = New Collection
            ' The company switch is repeated because the first pass leaves lc connected to the
            ' last order's Mandant.
            For Each _order In col
                If _order.GetMandant <> lc.Company Then
                    lc.Company = FindWorkingMandant(_order.GetMandant)
                    If lc.ConnectToCompany = False Then
                        MessageBox.Show("Verbindung zu Mandant " & lc.Company & " nicht möglich", "Verbingungsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        er = True
                    Else
                        AddLog("in Mandant " & _order.GetMandant & " gewechselt", "", LogIcons.Success)
                    End If
                End If

                ' This is called before cmbImportType.SelectedItem("Kennung") is read below, so
                ' that check sees the state left by this call.
                ChangecmbImportType_Autoimport(_order.CustomerID)

                ' Orders whose Ordertype is AuswahlCombobox take the form's selected type. All
                ' others use their own type.
                oType = IIf(_order.Ordertype = IPlugin.Ordertype.AuswahlCombobox, Me.oType, _order.Ordertype)

                ' The project check runs only when customer-number checking is on, neither
                ' client-ID option is on, and project numbers are taken from the order. Because
                ' the inner And does not short-circuit, the FK_Projekt query is sent even when
                ' OrderProjektNr is empty; the empty value still prevents the error.
                If selectedProfile.CheckKundennummer And selectedProfile.OrderClientIdChk = False And selectedProfile.OrderClientIDStaticChk = False And selectedProfile.OrderProjektNrChk = True AndAlso (Not String.IsNullOrEmpty(_order.OrderProjektNr) And Not lc.CheckExistance("SELECT * FROM FK_Projekt WHERE ProjektNr = '" & SqlLiteral(_order.OrderProjektNr) & "'")) Then
                    AddLog("Lexware: Projekt " & _order.OrderProjektNr & " nicht angelegt", "", LogIcons.Error)
                    er = True
                End If

                ' With customer-number checking and a client-ID option, the customer number must
                ' exist. Which table is searched depends on the Kennung of the import type
                ' currently selected in cmbImportType, which the Autoimport call above may have
                ' changed for this order.
                If selectedProfile.CheckKundennummer = True And (selectedProfile.OrderClientIdChk = True Or selectedProfile.OrderClientIDStaticChk = True) Then
                    ' For these Kennung values, CustomerID is checked against FK_Lieferant. For
                    ' all other values it is checked against FK_Kunde.
                    If cmbImportType.SelectedItem("Kennung").ToString = Type.Bestellung Or cmbImportType.SelectedItem("Kennung").ToString = Type.Bestellanfrage Or cmbImportType.SelectedItem("Kennung").ToString = Type.Wareneingang Or cmbImportType.SelectedItem("Kennung").ToString = Type.Eingangsrechnung Then
                        If Not lc.CheckExistance("FK_Lieferant", "LieferantenNr = '" & SqlLiteral(_order.CustomerID) & "'") Then
                            AddLog("Lexware: Lieferant " & _order.CustomerID & " nicht vorhanden", "", LogIcons.Error)
                            er = True
                        End If
                    Else
                        If Not lc.CheckExistance("FK_Kunde", "KundenNr = '" & SqlLiteral(_order.CustomerID) & "'") Then
                            AddLog("Lexware: Kundennummer " & _order.CustomerID & " nicht vorhanden", "", LogIcons.Error)
                            er = True
                        End If
                    End If
                ElseIf selectedProfile.CreateClient = True And (selectedProfile.OrderClientIdChk = True Or selectedProfile.OrderClientIDStaticChk = True) Then
                    If String.IsNullOrEmpty(_order.CustomerID) Then
                        ' A missing customer number is only logged as info here, because the
                        ' profile may create the client later.
                        AddLog("Auftrag '" & _order.ID & "' enthält keine Kundennummer ", "", LogIcons.Info)
                    End If
                End If


                ' EXCEPTION : kein Abgleich der Lieferant/Debitorenn
                If selectedProfile.SpecialCode.Contains("1067") Then
                    ' Together with the next condition, this logs an error when CustomerID is set,
                    ' or DebitID is empty, or DebitID matches neither
                    ' FK_Kunde.Kontierung_DebitorenNr nor FK_Lieferant.Kontierung_KreditorenNr. An
                    ' order is accepted only when it has no CustomerID and its DebitID hits at
                    ' least one of the two tables.
                    If Not String.IsNullOrEmpty(_order.CustomerID) OrElse String.IsNullOrEmpty(_order.DebitID) OrElse Not lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & SqlLiteral(_order.DebitID) & "'") Then
                        If Not String.IsNullOrEmpty(_order.CustomerID) OrElse String.IsNullOrEmpty(_order.DebitID) OrElse Not lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE Kontierung_KreditorenNr = '" & SqlLiteral(_order.DebitID) & "'") Then
                            AddLog("ein Kunde/Lieferant kann anhand der Debitorennummer " & _order.DebitID & " nicht ermittelt werden", "", LogIcons.Error)
                            er = True
                        End If
                    End If
                End If

                ' The checks below run in a fixed order: pack verification, then the description
                ' path, then the freefield path, then the article-number, matchcode and EAN chain,
                ' and stock collection last. A line can pass through the description path and one
                ' other path, since they are separate If blocks.
                For Each _itemPass2 In _order.Items

                    ' Labour, text and manual positions have no article, so they skip every
                    ' article, batch and stock check.
                    If _itemPass2.PosTyp <> IPlugin.PosTyp.Lohnleistungen AndAlso _itemPass2.PosTyp <> IPlugin.PosTyp.Textposition AndAlso _itemPass2.PosTyp <> IPlugin.PosTyp.Manuelle_Position Then

                        ' Pharmaceutical pack verification runs only under license type 22.
                        If lic.License.LicenseType = 22 Then
                            ' A line is verified only when Charge has exactly three "|"-separated
                            ' parts (for example "a|b|c" splits into 3, while "a|b" does not) and
                            ' the article's szUserdefined field number CheckArtikelIDFreifeldNr is
                            ' non-empty. That field decides whether an article takes part in this
                            ' check.
                            If Not String.IsNullOrEmpty(_itemPass2.Charge) AndAlso _itemPass2.Charge.Contains("|") AndAlso Split(_itemPass2.Charge, "|").Count = 3 AndAlso Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined" & selectedProfile.CheckArtikelIDFreifeldNr & " FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'")) Then
                                ' A new verifier is made for each line; msgerror starts empty, and
                                ' whatever it holds after Verify is written to the log as the
                                ' reason.
                                Dim pch As New securpharm
                                Dim msgerror As String = String.Empty
                                If Not pch.Verify(_itemPass2, msgerror) Then
                                    er = True
                                    AddLog("Prüfung PC: " & _itemPass2.ItemNo & ", Ch./SN: " & _itemPass2.Charge & " Fehler. Grund: " & msgerror, "", LogIcons.[Error])
                                    ' Continue For skips every later check for this line,
                                    ' including stock collection. Each failing check below uses
                                    ' the same exit, so a line reports at most one error.
                                    Continue For
                                Else
                                    ' A verified line is not finished here: it still runs through
                                    ' the article, batch and stock steps below.
                                    AddLog("Prüfung PC: " & _itemPass2.ItemNo & ", Ch./SN " & _itemPass2.Charge & " erfolgreich", "", LogIcons.Success)
                                End If
                            Else
                                ' The charge is not in the three-part form. If the article's check
                                ' field is set, this is an error; if the field is empty, the line
                                ' is only logged as not checked.
                                If Not String.IsNullOrEmpty(lc.GetValue("SELECT szUserdefined" & selectedProfile.CheckArtikelIDFreifeldNr & " FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'")) Then
                                    er = True
                                    AddLog("Prüfung PC: " & _itemPass2.ItemNo & ", Ch./SN: " & _itemPass2.Charge & " Fehler. Grund: fehlende Chargenangaben (MHD|Lot|SN)", "", LogIcons.[Error])
                                    Continue For
                                Else
                                    ' Lines of articles without the check field carry on to the
                                    ' checks below unverified.
                                    AddLog("Artikel " & _itemPass2.ItemNo & ", Ch./SN " & _itemPass2.Charge & " wird nicht geprüft", "", LogIcons.Info)
                                End If
                            End If
                        End If

                        ' Chargenprüfung-------------------------------------------------------
                        If ((selectedProfile.CheckArtikelnummer Or selectedProfile.CheckArtikelLagerbestand) Or lc.GetValue("FK_Artikel", "Bezeichnung = '" & SqlLiteral(_itemPass2.Name) & "'", "fSerienChargenNr") = 1) And selectedProfile.SpecialCode.Contains("1004") And selectedProfile.ItemBezeichnungChk Then
                            If Not lc.CheckExistance("FK_Artikel", "Bezeichnung = '" & SqlLiteral(_itemPass2.Name) & "'") Then
                                AddLog("Lexware: Artikel mit Artikelbezeichnung '" & _itemPass2.Name & "' nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                er = True
                                Continue For
                            End If

                            ' Batch checks apply only when the profile enables charges and the
                            ' article found by description is batch-tracked; other articles pass
                            ' with just the existence check above.
                            If selectedProfile.ItemChargeChk AndAlso lc.GetValue("FK_Artikel", "Bezeichnung = '" & SqlLiteral(_itemPass2.Name) & "'", "fSerienChargenNr") = 1 Then
                                If String.IsNullOrEmpty(_itemPass2.Charge) Then
                                    AddLog("Import: Charge für Artikel mit Bezeichnung '" & _itemPass2.Name & "' nicht angegeben", _itemPass2.InternalInfo.line, LogIcons.Error)
                                    er = True
                                    Continue For
                                End If
                                ' Mussbestellung
                                If Not lc.CheckExistance("SELECT s.szSerienNr FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "' AND a.Bezeichnung = '" & SqlLiteral(_itemPass2.Name) & "'") Then
                                    AddLog("Lexware: Charge '" & _itemPass2.Charge & "' für Artikel mit Bezeichnung '" & _itemPass2.Name & "' existiert nicht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                    er = True
                                    Continue For
                                End If
                            End If
                        End If

                        ' The freefield path uses ItemNrFreifeldIdx to choose the szUserdefined
                        ' column. As above, the batch-flag query runs for every line because Or
                        ' does not short-circuit. It looks up ItemNo only, while the existence
                        ' check below also accepts the EAN.
                        If ((selectedProfile.CheckArtikelnummer Or selectedProfile.CheckArtikelLagerbestand) Or lc.GetValue("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.ItemNo) & "'", "fSerienChargenNr") = 1) And selectedProfile.ItemNrFreifeldChk Then
                            ' A line is accepted when either its ItemNo or its EAN is found in the
                            ' freefield.
                            If Not lc.CheckExistance("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.ItemNo) & "' OR szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.EAN) & "'") Then
                                ' The error message names the EAN when one was delivered,
                                ' otherwise the ItemNo.
                                If String.IsNullOrEmpty(_itemPass2.EAN) Then
                                    AddLog("Lexware: Artikel mit Artikelkennung " & _itemPass2.ItemNo & " im Freifeld " & selectedProfile.ItemNrFreifeldIdx & " nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                Else
                                    AddLog("Lexware: Artikel mit Artikelkennung " & _itemPass2.EAN & " im Freifeld " & selectedProfile.ItemNrFreifeldIdx & " nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                End If
                                er = True
                                Continue For
                            End If

                            ' Charges are required for batch-tracked freefield articles; an empty
                            ' Charge is an error for every document type, before the
                            ' type-dependent existence check runs.
                            If selectedProfile.ItemChargeChk AndAlso lc.GetValue("FK_Artikel", "szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.ItemNo) & "'", "fSerienChargenNr") = 1 Then
                                If String.IsNullOrEmpty(_itemPass2.Charge) Then
                                    AddLog("Import: Charge für Artikel (Freifeld " & selectedProfile.ItemNrFreifeldIdx & ") '" & _itemPass2.ItemNo & "' nicht angegeben", _itemPass2.InternalInfo.line, LogIcons.Error)
                                    er = True
                                    Continue For
                                End If
                                ' Mussbestellung
                                If (oType <> frmTransferImport.Type.Wareneingang And
                                    oType <> frmTransferImport.Type.Bestellung And
                                    oType <> frmTransferImport.Type.Lieferantengutschrift And
                                    oType <> frmTransferImport.Type.Eingangsrechnung And
                                    oType <> frmTransferImport.Type.Bestellanfrage) AndAlso Not lc.CheckExistance("SELECT s.szSerienNr FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "' AND a.szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.ItemNo) & "'") Then
                                    ' Reached only for types other than the five incoming ones
                                    ' (Wareneingang, Bestellung, Lieferantengutschrift,
                                    ' Eingangsrechnung, Bestellanfrage), where the charge must
                                    ' already exist for the freefield article. For those five
                                    ' types, a charge not yet in FK_SerienNr is accepted. oType
                                    ' here is the per-order type.
                                    AddLog("Lexware: Charge '" & _itemPass2.Charge & "' für Artikel (Freifeld " & selectedProfile.ItemNrFreifeldIdx & ") '" & _itemPass2.ItemNo & "' existiert nicht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                    er = True
                                    Continue For
                                End If
                                ' Wareneingang
                                If oType = frmTransferImport.Type.Wareneingang Then
                                    ' fChargenNr = 0 marks a row that is reported as a serial
                                    ' number. Booking the same serial number in again with a
                                    ' Wareneingang is an error.
                                    If lc.CheckExistance("SELECT * FROM FK_SerienNr s, FK_Artikel a WHERE a.SheetNr = s.lArtikelID AND a.szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_itemPass2.ItemNo) & "' AND s.fChargenNr = 0 AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "'") Then
                                        AddLog("Lexware: Seriennummer '" & _itemPass2.Charge & "' für Artikel '" & _itemPass2.ItemNo & "' wurde schon einmal eingebucht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                End If
                            End If
                        End If

                        ' The article-number, matchcode and EAN paths form one ElseIf chain and
                        ' run only when the freefield lookup is off. At most one of them checks a
                        ' given line.
                        If ((selectedProfile.CheckArtikelnummer Or selectedProfile.CheckArtikelLagerbestand) Or lc.GetValue("FK_Artikel", "ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'", "fSerienChargenNr") = 1) And (selectedProfile.OrderItemNoChk Or selectedProfile.OrderItemNoStandardChk) And selectedProfile.ItemNrFreifeldChk = False Then
                            ' The article-number branch takes priority in the chain: with both
                            ' article-number and matchcode matching on, for example, only the
                            ' article number is checked. Matchcode in turn comes before EAN.
                            If Not lc.CheckExistance("FK_Artikel", "ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'") Then
                                ' With this profile setting, an unknown article number is not an
                                ' error. The line is skipped here without a log entry.
                                If selectedProfile.CreateOrderPosAs = Profile.OrderPosFormat.unbekannte_als_manuelle_Position Then
                                    Continue For
                                Else
                                    ' Without the manual-position setting, an unknown article
                                    ' number is an error and the line stops here.
                                    AddLog("Lexware: Artikel mit Artikelkennung " & _itemPass2.ItemNo & " nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                    er = True
                                    Continue For
                                End If
                            Else
                                If selectedProfile.ItemChargeChk AndAlso lc.GetValue("FK_Artikel", "ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'", "fSerienChargenNr") = 1 Then
                                    If String.IsNullOrEmpty(_itemPass2.Charge) Then
                                        AddLog("Import: Charge für Artikel '" & _itemPass2.ItemNo & "' nicht angegeben", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Mussbestellung
                                    If (oType <> frmTransferImport.Type.Wareneingang And
                                        oType <> frmTransferImport.Type.Bestellung And
                                        oType <> frmTransferImport.Type.Lieferantengutschrift And
                                        oType <> frmTransferImport.Type.Eingangsrechnung And
                                        oType <> frmTransferImport.Type.Bestellanfrage) And Not lc.CheckExistance("SELECT s.szSerienNr FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "' AND a.ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "'") Then

                                        ' This path joins the type test and the existence test
                                        ' with And rather than AndAlso, so the FK_SerienNr query
                                        ' is sent even for the five incoming types. The outcome is
                                        ' the same as with AndAlso.
                                        AddLog("Lexware: Charge '" & _itemPass2.Charge & "' für Artikel '" & _itemPass2.ItemNo & "' existiert nicht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Wareneingang
                                    If oType = frmTransferImport.Type.Wareneingang AndAlso lc.CheckExistance("SELECT * FROM FK_SerienNr s, FK_Artikel a WHERE a.SheetNr = s.lArtikelID AND a.ArtikelNr = '" & SqlLiteral(_itemPass2.ItemNo) & "' AND s.fChargenNr = 0 AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "'") Then
                                        ' Only Wareneingang refuses a serial number that was
                                        ' already booked in; a batch row with fChargenNr other
                                        ' than 0 and the same number does not block it.
                                        AddLog("Lexware: Seriennummer '" & _itemPass2.Charge & "' für Artikel '" & _itemPass2.ItemNo & "' wurde schon einmal eingebucht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                End If
                            End If
                        ElseIf ((selectedProfile.CheckArtikelnummer Or selectedProfile.CheckArtikelLagerbestand) Or lc.GetValue("FK_Artikel", "Matchcode = '" & SqlLiteral(_itemPass2.Matchcode) & "'", "fSerienChargenNr") = 1) And selectedProfile.ItemMatchcodeChk And selectedProfile.ItemNrFreifeldChk = False Then
                            ' Unlike the article-number branch, an unknown matchcode is an error
                            ' regardless of CreateOrderPosAs.
                            If Not lc.CheckExistance("FK_Artikel", "Matchcode = '" & SqlLiteral(_itemPass2.Matchcode) & "'") Then
                                AddLog("Lexware: Artikel mit Matchcode " & _itemPass2.Matchcode & " nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                er = True
                                Continue For
                            Else
                                If selectedProfile.ItemChargeChk AndAlso lc.GetValue("FK_Artikel", "Matchcode = '" & SqlLiteral(_itemPass2.Matchcode) & "'", "fSerienChargenNr") = 1 Then
                                    If String.IsNullOrEmpty(_itemPass2.Charge) Then
                                        AddLog("Import: Charge für Artikel mit Matchcode '" & _itemPass2.Matchcode & "' nicht angegeben", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Mussbestellung
                                    If (oType <> frmTransferImport.Type.Wareneingang And
                                        oType <> frmTransferImport.Type.Bestellung And
                                        oType <> frmTransferImport.Type.Lieferantengutschrift And
                                        oType <> frmTransferImport.Type.Eingangsrechnung And
                                        oType <> frmTransferImport.Type.Bestellanfrage) AndAlso Not lc.CheckExistance("SELECT s.szSerienNr FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "' AND a.Matchcode = '" & SqlLiteral(_itemPass2.Matchcode) & "'") Then
                                        AddLog("Lexware: Charge '" & _itemPass2.Charge & "' für Artikel mit Matchcode '" & _itemPass2.Matchcode & "' existiert nicht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Wareneingang
                                    If oType = frmTransferImport.Type.Wareneingang AndAlso lc.CheckExistance("SELECT * FROM FK_SerienNr s, FK_Artikel a WHERE a.SheetNr = s.lArtikelID AND a.Matchcode = '" & SqlLiteral(_itemPass2.Matchcode) & "' AND s.fChargenNr = 0 AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "'") Then
                                        AddLog("Lexware: Seriennummer '" & _itemPass2.Charge & "' für Artikel '" & _itemPass2.ItemNo & "' wurde schon einmal eingebucht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                End If
                            End If
                        ElseIf ((selectedProfile.CheckArtikelnummer Or selectedProfile.CheckArtikelLagerbestand) Or lc.GetValue("FK_Artikel", "szHauptbarcode = '" & SqlLiteral(_itemPass2.EAN) & "'", "fSerienChargenNr") = 1) And selectedProfile.ItemEANChk And selectedProfile.ItemNrFreifeldChk = False Then   'szHauptbarcode
                            ' This branch looks up szHauptbarcode by the EAN as imported, even if
                            ' the first pass already replaced ItemNo from that EAN.
                            If Not lc.CheckExistance("FK_Artikel", "szHauptbarcode = '" & SqlLiteral(_itemPass2.EAN) & "'") Then
                                AddLog("Lexware: Artikel mit EAN Code " & _itemPass2.EAN & " nicht vorhanden", _itemPass2.InternalInfo.line, LogIcons.Error)
                                er = True
                                Continue For
                            Else
                                If selectedProfile.ItemChargeChk AndAlso lc.GetValue("FK_Artikel", "szHauptbarcode = '" & SqlLiteral(_itemPass2.EAN) & "'", "fSerienChargenNr") = 1 Then
                                    If String.IsNullOrEmpty(_itemPass2.Charge) Then
                                        AddLog("Import: Charge für Artikel mit EAN '" & _itemPass2.EAN & "' nicht angegeben", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Mussbestellung
                                    If (oType <> frmTransferImport.Type.Wareneingang And
                                        oType <> frmTransferImport.Type.Bestellung And
                                        oType <> frmTransferImport.Type.Lieferantengutschrift And
                                        oType <> frmTransferImport.Type.Eingangsrechnung And
                                        oType <> frmTransferImport.Type.Bestellanfrage) AndAlso Not lc.CheckExistance("SELECT s.szSerienNr FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "' AND a.szHauptbarcode = '" & SqlLiteral(_itemPass2.EAN) & "'") Then
                                        AddLog("Lexware: Charge '" & _itemPass2.Charge & "' für Artikel mit EAN '" & _itemPass2.EAN & "' existiert nicht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                    ' Wareneingang
                                    If oType = frmTransferImport.Type.Wareneingang AndAlso lc.CheckExistance("SELECT * FROM FK_SerienNr s, FK_Artikel a WHERE a.SheetNr = s.lArtikelID AND a.szHauptbarcode = '" & SqlLiteral(_itemPass2.EAN) & "' AND s.fChargenNr = 0 AND s.szSerienNr = '" & SqlLiteral(_itemPass2.Charge) & "'") Then
                                        AddLog("Lexware: Seriennummer '" & _itemPass2.Charge & "' für Artikel '" & _itemPass2.EAN & "' wurde schon einmal eingebucht", _itemPass2.InternalInfo.line, LogIcons.Error)
                                        er = True
                                        Continue For
                                    End If
                                End If
                            End If
                        End If
                        '----------------------------------------------------------------------
                        If oType = frmTransferImport.Type.Lieferschein Or oType = frmTransferImport.Type.Rechnung Then
                            ' Quantities are gathered only for Lieferschein and Rechnung, using
                            ' this order's resolved type. The key option picks which helper adds
                            ' the line: article number first, then matchcode, EAN and description.
                            ' Each helper receives the table built so far and returns the table to
                            ' continue with.
                            If selectedProfile.CheckArtikelLagerbestand = True AndAlso (selectedProfile.OrderItemNoChk Or selectedProfile.OrderItemNoStandardChk) Then
                                ' The local DataTable named Bestellbestand hides the member of the
                                ' same name, so Me. is needed to call the function. The returned
                                ' table replaces the local one and is the table the stock loops
                                ' below read.
                                Bestellbestand = Me.Bestellbestand(Bestellbestand, _itemPass2)
                            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.ItemMatchcodeChk Then
                                Bestellbestand = BestellbestandMatchcode(Bestellbestand, _itemPass2)
                            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.ItemEANChk Then
                                Bestellbestand = BestellbestandEAN(Bestellbestand, _itemPass2)
                            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.SpecialCode.Contains("1004") And selectedProfile.ItemBezeichnungChk Then
                                Bestellbestand = BestellbestandBezeichnung(Bestellbestand, _itemPass2)
                            End If
                        End If
                    End If
                Next

                ' Only under this condition are orders collected into tcol. An order that
                ' CheckBestellungAuslieferbar rejects stays in the result with its type changed to
                ' Auftragsbestätigung instead of failing.
                If selectedProfile.CheckArtikelLagerbestand = True And selectedProfile.SpecialCode.Contains("1004") And selectedProfile.ItemBezeichnungChk Then
                    ' Bestellbestand is never cleared between orders, so the table handed to
                    ' CheckBestellungAuslieferbar also holds the lines of every earlier order in
                    ' col.
                    If Not CheckBestellungAuslieferbar(_order, Bestellbestand) Then
                        _order.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
                    End If
                    tcol.Add(_order)
                End If
            Next

            ' col is replaced only when tcol was filled under the same condition. Otherwise the
            ' orders from the first pass are kept unchanged.
            If tcol.Count > 0 And selectedProfile.CheckArtikelLagerbestand = True And selectedProfile.SpecialCode.Contains("1004") And selectedProfile.ItemBezeichnungChk Then col = tcol

            'Bestandsprüfung für Abverkauf
            If selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.SpecialCode.Contains("1004") Then

                ' Shortfalls in this loop are logged but never set er, so they do not stop the
                ' import. With special code 1004 and description matching, orders that cannot be
                ' delivered have already been turned into Auftragsbestätigung above.
                For Each _r As DataRow In Bestellbestand.Rows

                    ' In this loop Nr is matched against Bezeichnung. ItemChargeChk is joined with
                    ' And, so the fSerienChargenNr query runs even when charges are off.
                    If selectedProfile.ItemChargeChk And lc.GetValue("SELECT fSerienChargenNr FROM FK_Artikel WHERE Bezeichnung = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                        ' For batch-tracked articles, the needed Qty is compared with the batch's
                        ' free quantity dftMengeFrei rather than with total stock.
                        If lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.Bezeichnung = '" & SqlLiteral(_r("Nr")) & "'") < _r("Qty") Then
                            AddLog("Artikelbezeichnung '" & _r("Nr") & "' Charge '" & _r("Charge") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.Bezeichnung = '" & SqlLiteral(_r("Nr")) & "'"), "", LogIcons.Error)
                        End If
                    Else
                        ' Non-batch articles are compared only when bStatus_lager is 1;
                        ' GetLagerbestand receives the value and the column to match it against.
                        If lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE Bezeichnung = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                            If GetLagerbestand(_r("Nr"), "Bezeichnung") < _r("Qty") Then
                                AddLog("Artikelbezeichnung '" & _r("Nr") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & GetLagerbestand(_r("Nr"), "Bezeichnung"), "", LogIcons.Error)
                            End If
                        End If
                    End If

                Next
            End If


            ' Bestandsprüfung   
            If selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.ItemNrFreifeldChk Then
                ' The final stock check runs for one key option only, taken in the order
                ' freefield, article number, matchcode, EAN. For example, with freefield and
                ' article-number matching both on, rows are looked up by the freefield column.
                ' Unlike the description loop above, shortfalls here set er and stop the import.
                For Each _r As DataRow In Bestellbestand.Rows
                    If selectedProfile.ItemChargeChk And lc.GetValue("SELECT fSerienChargenNr FROM FK_Artikel WHERE szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                        ' For a batch row with Qty 5 and dftMengeFrei 3, 3 < 5 holds, so the
                        ' shortfall is logged with both amounts and er is set; a free quantity
                        ' equal to Qty passes.
                        If lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_r("Nr")) & "'") < _r("Qty") Then
                            AddLog("Lexware: Freifeldartikelnummer '" & _r("Nr") & "' Charge '" & _r("Charge") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_r("Nr")) & "'"), "", LogIcons.Error)
                            er = True
                        End If
                    Else
                        ' Articles with bStatus_lager other than 1 are not stock-checked.
                        If lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE szUserdefined" & selectedProfile.ItemNrFreifeldIdx & " = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                            ' GetLagerbestand is called again to print the amount in the message,
                            ' so the stock is read twice for each shortfall.
                            If GetLagerbestand(_r("Nr"), "szUserdefined" & selectedProfile.ItemNrFreifeldIdx) < _r("Qty") Then
                                AddLog("Lexware: Freifeldartikelnummer " & _r("Nr") & " Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & GetLagerbestand(_r("Nr"), "szUserdefined" & selectedProfile.ItemNrFreifeldIdx), "", LogIcons.Error)
                                er = True
                            End If
                        End If
                    End If
                Next
            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso (selectedProfile.OrderItemNoChk Or selectedProfile.OrderItemNoStandardChk) Then
                For Each _r As DataRow In Bestellbestand.Rows
                    If selectedProfile.ItemChargeChk And lc.GetValue("SELECT fSerienChargenNr FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                        If lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.ArtikelNr = '" & SqlLiteral(_r("Nr")) & "'") < _r("Qty") Then
                            AddLog("Lexware: Artikelnummer '" & _r("Nr") & "' Charge '" & _r("Charge") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.ArtikelNr = '" & SqlLiteral(_r("Nr")) & "'"), "", LogIcons.Error)
                            er = True
                        End If
                    Else
                        If lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                            If GetLagerbestand(_r("Nr"), "ArtikelNr") < _r("Qty") Then
                                AddLog("Lexware: Artikelnummer " & _r("Nr") & " Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & GetLagerbestand(_r("Nr"), "ArtikelNr"), "", LogIcons.Error)
                                er = True
                            End If
                        End If
                    End If
                Next
            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.ItemMatchcodeChk Then
                For Each _r As DataRow In Bestellbestand.Rows
                    If selectedProfile.ItemChargeChk And lc.GetValue("SELECT fSerienChargenNr FROM FK_Artikel WHERE Matchcode = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                        If lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.Matchcode = '" & SqlLiteral(_r("Nr")) & "'") < _r("Qty") Then
                            AddLog("Lexware: Matchcode '" & _r("Nr") & "' Charge '" & _r("Charge") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.Matchcode = '" & SqlLiteral(_r("Nr")) & "'"), "", LogIcons.Error)
                            er = True
                        End If
                    Else
                        If lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE Matchcode = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                            If GetLagerbestand(_r("Nr"), "Matchcode") < _r("Qty") Then
                                AddLog("Lexware: Matchcode " & _r("Nr") & " Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & GetLagerbestand(_r("Nr"), "Matchcode"), "", LogIcons.Error)
                                er = True
                            End If
                        End If
                    End If
                Next
            ElseIf selectedProfile.CheckArtikelLagerbestand = True AndAlso selectedProfile.ItemEANChk Then
                For Each _r As DataRow In Bestellbestand.Rows
                    ' Here Nr is compared with szHauptbarcode, both for the batch flag and for the
                    ' free batch quantity.
                    If selectedProfile.ItemChargeChk And lc.GetValue("SELECT fSerienChargenNr FROM FK_Artikel WHERE szHauptbarcode = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                        If lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.szHauptbarcode = '" & SqlLiteral(_r("Nr")) & "'") < _r("Qty") Then
                            AddLog("Lexware: EAN Code '" & _r("Nr") & "' Charge '" & _r("Charge") & "' Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & lc.GetValue("SELECT s.dftMengeFrei FROM FK_Artikel a, FK_SerienNr s WHERE s.lArtikelID = a.SheetNr AND s.szSerienNr = '" & SqlLiteral(_r("Charge")) & "' AND a.szHauptbarcode = '" & SqlLiteral(_r("Nr")) & "'"), "", LogIcons.Error)
                            er = True
                        End If
                    Else
                        If lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE szHauptbarcode = '" & SqlLiteral(_r("Nr")) & "'") = 1 Then
                            If GetLagerbestand(_r("Nr"), "szHauptbarcode") < _r("Qty") Then
                                AddLog("Lexware: EAN Code " & _r("Nr") & " Bestand zu gering, benötigt: " & _r("Qty") & ", vorhanden: " & GetLagerbestand(_r("Nr"), "szHauptbarcode"), "", LogIcons.Error)
                                er = True
                            End If
                        End If
                    End If
                Next
            End If

            ' When er is set, Nothing is returned instead of a collection, so the caller must
            ' treat Nothing as an aborted import. The message text depends on the license type.
            If er = True And lic.License.LicenseType = 22 Then
                ' Both error branches hide the two progress bars of frmMain, and the Return
                ' Nothing depends on the dialog result being OK.
                If MessageBox.Show("die Prüfung wurde mit Fehlern abgeschlossen, Import wird abgebrochen", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error) = DialogResult.OK Then
                    frmMain.barFiles.Visible = False
                    frmMain.barLines.Visible = False
                    Return Nothing
                End If
            ElseIf er = True Then
                ' Outside license type 22, the same abort is shown with a message saying that data
                ' from the import file is missing.
                If MessageBox.Show("Einige Daten der Importdatei sind nicht im Lexware hinterlegt, Import wird abgebrochen", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error) = DialogResult.OK Then
                    frmMain.barFiles.Visible = False
                    frmMain.barLines.Visible = False
                    Return Nothing
                End If
            ElseIf selectedProfile.OrderPosMengeMax > 0 Then
                Dim splitOrders As Collection
                splitOrders = New Collection
                For Each _order In col
                    Dim _lo As New IPlugin.Order
                    ' VB Collection indexes are 1-based, so the loop runs from 1 to Count.
                    For _line As Integer = 1 To _order.Items.Count
                        If (_line - 1) Mod selectedProfile.OrderPosMengeMax = 0 Then
                            ' The finished chunk is added only when a new one starts after the
                            ' first; the order's last chunk is added after the loop.
                            If _line > 1 Then splitOrders.Add(_lo)
                            _lo = _order
                            _lo.Items = New Collection
                            _lo.Items.Add(_order.Items(_line))
                        Else
                            _lo.Items.Add(_order.Items(_line))
                        End If
                    Next
                    ' For an order with no items the inner loop does not run, so the empty order
                    ' created before the loop is added.
                    splitOrders.Add(_lo)
                Next
                ' col now holds the chunks in place of the original orders.
                col = splitOrders
            End If

            ' Without errors or splitting, the result is the first pass's orders, or the orders
            ' from the description stock check with some retyped to Auftragsbestätigung.
            Return col

        End If

    End Function

    ''' <summary>
    ''' Single quotes are doubled so the value can sit inside a '...' SQL literal; for example, a'b
    ''' becomes a''b. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
