' Turns split CSV rows into Order and Item objects for the csvImport class, guided by the selected
' profile's column switches (…Chk) and column positions (…Idx). GetOrderiDeal builds one order
' from one row: it reads the header fields, may look up the customer in FK_Auftrag through lc, and
' then calls GetOrderItem at offsets that step by OrderItemAbstand. ImportItems reads the shared
' stream, skips the rows before ImportStartZeile, splits each remaining line with SplitCSVString
' and collects the items it gets back. Both methods log through the Message event and share
' selectedProfile and stream; GetOrderiDeal also sets the shared er flag on errors.
Imports System.IO
Imports RenriRel.IPlugin
Imports RenriRel.Profile
Partial Public Class csvImport


#Region "Orders"
    ''' <summary>
    ''' Returns Nothing for a null row or when any item block throws. Otherwise it returns the order
    ''' even after er was set for a bad date, so callers must also check er. Lookups outside the Try
    ''' (for example at an index past the row's end) throw to the caller.
    ''' </summary>
    Private Function GetOrderiDeal(ByVal line() As String, ByVal linecounter As Integer)
        Dim order As New Order
        Dim itereationpos As Integer = 0
        If line Is Nothing Then Return Nothing
        'Kundennr
        If selectedProfile.OrderClientIdChk Then
            order.CustomerID = line(selectedProfile.OrderClientIdIdx)
            RaiseEvent Message("Kundennummer " & order.CustomerID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If
        'static Debitorennr
        If selectedProfile.OrderClientIDStaticChk Then
            ' A debit ID taken from a column at the OrderDebitChk step below overwrites this
            ' static value, because that step runs later.
            order.DebitID = selectedProfile.OrderClientIDStatic
            order.ClientInfos.CustomerDebitID = selectedProfile.OrderClientIDStatic

        End If

        ' Runs after the column read above, so a profile default customer replaces any customer
        ' number taken from the row.
        If selectedProfile.OrderClientIdDefaultChk Then
            order.CustomerID = selectedProfile.OrderClientIdDefault
        End If

        'OrderProjektNr
        If selectedProfile.OrderProjektNrChk Then order.OrderProjektNr = line(selectedProfile.OrderProjektNrIdx)

        'OrderProjektName
        If selectedProfile.OrderProjektNameChk Then order.OrderProjektName = line(selectedProfile.OrderProjektNameIdx)

        'DebitorenNr
        If selectedProfile.OrderDebitChk Then
            order.DebitID = line(selectedProfile.OrderDebitIdx)
            ' CInt throws on a non-numeric column, and this is outside the Try, so the exception
            ' reaches the caller.
            order.ClientInfos.CustomerDebitID = CInt(line(selectedProfile.OrderDebitIdx))
        End If

        If selectedProfile.OrderInfoVorChk Then order.OrderInfoVor = line(selectedProfile.OrderInfoVorIdx)
        If selectedProfile.OrderInfoNachChk Then order.OrderInfoNach = line(selectedProfile.OrderInfoNachIdx)

        'Orderinfos
        If selectedProfile.OrderInfoChk Then order.OrderInfo = line(selectedProfile.OrderInfoIdx)
        If selectedProfile.OrderInfo2Chk Then order.OrderInfo2 = line(selectedProfile.OrderInfo2Idx)
        If selectedProfile.OrderInfo3Chk Then order.OrderInfo3 = line(selectedProfile.OrderInfo3Idx)
        If selectedProfile.OrderInfo4Chk Then order.OrderInfo4 = line(selectedProfile.OrderInfo4Idx)
        If selectedProfile.OrderInfo5Chk Then order.OrderInfo5 = line(selectedProfile.OrderInfo5Idx)
        If selectedProfile.OrderInfo6Chk Then order.OrderInfo6 = line(selectedProfile.OrderInfo6Idx)
        ' One log line covers all six info columns, so it does not tell which of them were filled.
        If selectedProfile.OrderInfoChk Or selectedProfile.OrderInfo2Chk Or selectedProfile.OrderInfo3Chk Or selectedProfile.OrderInfo4Chk Or selectedProfile.OrderInfo5Chk Or selectedProfile.OrderInfo6Chk Then
            RaiseEvent Message("Auftragsinformation erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If

        ' Lets the UI process pending messages during a long import.
        Application.DoEvents()

        'OrderID
        If selectedProfile.OrderIDChk = True Then
            order.ID = line(selectedProfile.OrderIDIdx)
            RaiseEvent Message("Bestellnummer " & order.ID & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)
        End If

        If selectedProfile.OrderNumberChk = True Then
            ' The OrderNumberSuffix value is put in front and OrderNumberPräfix at the end. For
            ' example, suffix "A-", column "123" and präfix "-X" give "A-123-X".
            order.OrderNumber = IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix), "", selectedProfile.OrderNumberSuffix) & line(selectedProfile.OrderNumberIdx) & IIf(String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix), "", selectedProfile.OrderNumberPräfix)
            RaiseEvent Message("Auftragsnummer " & order.OrderNumber & " erfolgreich gelesen", linecounter, frmTransferImport.LogIcons.Success)

            ' The customer is derived only when a prefix or suffix is set, no customer number was
            ' read and positions are to be appended. The lookup uses the raw column value, not the
            ' decorated order number.
            If (Not String.IsNullOrEmpty(selectedProfile.OrderNumberPräfix) Or Not String.IsNullOrEmpty(selectedProfile.OrderNumberSuffix)) And String.IsNullOrEmpty(order.CustomerID) And selectedProfile.OrderPosAnhängen Then
                RaiseEvent Message("Präfix/Suffix " & selectedProfile.OrderNumberPräfix & " und Option Positionen anhängen gesetzt, keine Kundennummer gelesen -> Kundennummer wird anhand der Auftragsnummer aus der AB genommen", linecounter, frmTransferImport.LogIcons.Info)
                ' Doubling single quotes keeps the value inside the SQL string literal of the
                ' queries below.
                Dim orderNrSql As String = Replace(line(selectedProfile.OrderNumberIdx), "'", "''")
                ' Checking first means GetValue runs only when a matching confirmation exists.
                ' Both reads then use the same WHERE clause.
                If lc.CheckExistance("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & orderNrSql & "'") Then
                    order.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & orderNrSql & "'")
                    order.OrderProjektNr = lc.GetValue("SELECT ProjektNr FROM FK_Auftrag WHERE AuftragsKennung = 1 AND AuftragsNr = '" & orderNrSql & "'")
                    RaiseEvent Message("Kundennummer " & order.CustomerID & " aus Auftragsbestätigung " & line(selectedProfile.OrderNumberIdx) & " gelesen", linecounter, frmTransferImport.LogIcons.Success)
                Else
                    RaiseEvent Message("Kundennummer aus Auftragsbestätigung " & line(selectedProfile.OrderNumberIdx) & " nicht erkannt", linecounter, frmTransferImport.LogIcons.Error)
                End If

            End If
        End If

        'Rechnungsadresse einlesen
        order.BillingAddress = GetAdressiDeal(line(selectedProfile.OrderClientIdIdx))

        order.PaymentMethod = GetPayment(line) 'hol Zahlungsreferenz
        order.Ordertype = IPlugin.Ordertype.AuswahlCombobox

        Application.DoEvents()

        'Bestelldatum bestimmen
        If selectedProfile.OrderDateChk Then
            If IsDate(line(selectedProfile.OrderDateIdx)) Then
                order.OrderDate = CDate(line(selectedProfile.OrderDateIdx))
                ' The delivery date defaults to the order date. It is overridden below only when
                ' OrderDeliveryDateChk is set.
                order.OrderDeliveryDate = order.OrderDate
            Else
                ' The order date is not assigned here. The range check below replaces any year
                ' before 1990 with Now.
                er = True
                RaiseEvent Message("Auftragsdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Error)
            End If
        Else
            order.OrderDate = Now
            order.OrderDeliveryDate = order.OrderDate
        End If

        'Lieferdatum bestimmen
        If selectedProfile.OrderDeliveryDateChk Then
            If IsDate(line(selectedProfile.OrderDeliveryDateIdx)) Then
                order.OrderDeliveryDate = CDate(line(selectedProfile.OrderDeliveryDateIdx))
            Else
                ' A bad delivery date falls back to the current time. It is only logged as Info
                ' and does not set er.
                order.OrderDeliveryDate = Now
                RaiseEvent Message("Lieferdatum hat ein falsches Format", linecounter, frmTransferImport.LogIcons.Info)
            End If
        End If

        'Checken ob Datum drüber liegt
        If selectedProfile.OrderDeliveryDateChk Then
            ' Accepts years from 1990 up to 100 years after the current year. A parsed year of
            ' 1985, for example, is replaced by Now and marks the import as failed.
            If order.OrderDeliveryDate.Year < 1990 Or order.OrderDeliveryDate.Year > Now.Year + 100 Then
                order.OrderDeliveryDate = Now
                er = True
                RaiseEvent Message("Lieferdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If

        If selectedProfile.OrderDateChk Then
            If order.OrderDate.Year < 1990 Or order.OrderDate.Year > Now.Year + 100 Then
                order.OrderDate = Now
                er = True
                RaiseEvent Message("Auftragsdatum ist kein gültiges Datum", linecounter, frmTransferImport.LogIcons.Error)
            End If
        End If

        'Bearbeiternummern einlesen, falls vorhanden
        If selectedProfile.OrderBearbeiterChk Then
            order.Bearbeiter = line(selectedProfile.OrderBearbeiterIdx)
        End If

        ' A fresh VB Collection, indexed from 1, that receives the item and gift entries below.
        order.Items = New Collection


        Dim art As Item


        ' Loops while any enabled item column, moved by the current offset, still lies inside the
        ' row. Example: OrderItemNoIdx 10, OrderItemAbstand 5 and a 22-column row read blocks at
        ' columns 10, 15 and 20, then stop at 25.
        While (selectedProfile.OrderItemNoChk And selectedProfile.OrderItemNoIdx + itereationpos < line.Count) Or (selectedProfile.OrderItemQtyChk And selectedProfile.OrderItemQtyIdx + itereationpos < line.Length) Or (selectedProfile.ItemEinzelpreisChk And selectedProfile.ItemEinzelpreisIdx + itereationpos < line.Length)
            Try
                art = GetOrderItem(line, itereationpos, linecounter)

                ' Zero-quantity positions are dropped unless OrderPosMenge0Chk is set. A gift
                ' quantity is still added as a separate ItemAsGift entry even when the main item
                ' was dropped.
                If art.OrderQuantity <> 0 Or selectedProfile.OrderPosMenge0Chk Then
                    order.Items.Add(art)
                End If

                If art.OrderQuantityGift > 0 Then
                    order.Items.Add(ItemAsGift(art))
                End If

                'Hier ist die Nebenleistung immer gleich formatiert
                If selectedProfile.OrderNLChk AndAlso (GetNL(line, 0) IsNot Nothing) Then
                    ' Perks is recreated on every loop pass, so only the last one found is kept.
                    ' The mixed-offset branch below replaces it again when it finds a value.
                    order.Perks = New Collection
                    order.Perks.Add(GetNL(line, 0))
                End If

                'Hier wird die Nebenleistung aus SAP ausgelesen. Es ist eine Option eingefügt über die Preise als Freitexte in die Rechnungen geschrieben werden können
                If selectedProfile.OrderNLMischOffset > 0 Then
                    If GetNL(line, selectedProfile.OrderNLMischOffset) IsNot Nothing Then
                        order.Perks = New Collection
                        order.Perks.Add(GetNL(line, selectedProfile.OrderNLMischOffset))
                    End If
                End If

            Catch ex As Exception
                ' One failing item block discards the whole order. The logged column is the start
                ' of the block that failed.
                er = True
                RaiseEvent Message(ex.Message, linecounter, frmTransferImport.LogIcons.Error)
                RaiseEvent Message("Spalte: " & selectedProfile.OrderItemNoIdx + itereationpos & " (ff.) Artikeldaten nicht erfolgreich gelesen, Zeile wird übersprungen", linecounter, frmTransferImport.LogIcons.Error)
                Return Nothing
            End Try
            ' A gap of zero or less means the row holds exactly one item block.
            If selectedProfile.OrderItemAbstand > 0 Then
                itereationpos += selectedProfile.OrderItemAbstand
            Else
                Exit While
            End If
        End While


        Application.DoEvents()

        Return order
    End Function


#End Region

#Region "Items"
    ''' <summary>
    ''' Returns the collected items, or Nothing if a line throws. The collection is empty when the
    ''' table format is not one order per row or when OrderItemNoChk is off.
    ''' </summary>
    Public Function ImportItems() As Collection
        Dim items As New Collection


        Dim line
        Dim eof As Boolean
        Dim activeRow As Integer = selectedProfile.ImportStartZeile
        For i As Integer = 1 To selectedProfile.ImportStartZeile - 1
            line = stream.ReadLine()
        Next
        Select Case selectedProfile.TableFormat
            Case tblFormat.AuftragProExcelDatei
                ' Only logs the message; the method then returns an empty collection.
                RaiseEvent Message("Ein Artikel pro Datei wir momentan nicht unterstützt", "", frmTransferImport.LogIcons.Error)
            Case tblFormat.AuftragProExcelZeile
                Dim itm As Object = Nothing
                'Positionen obligatorische werte
                If selectedProfile.OrderItemNoChk Then
                    itm = Nothing
                    While Not stream.EndOfStream
                        Try
                            line = SplitCSVString(stream.ReadLine(), 1, eof)
                            ' A progress message every 250 rows keeps the log short on large
                            ' files.
                            If activeRow Mod 250 = 0 Then RaiseEvent Message("Artikel bis Zeile " & activeRow & " wurden gelesen", activeRow, frmTransferImport.LogIcons.Info)
                            If line IsNot Nothing Then
                                ' With special code 1035, a row is skipped when its column 8
                                ' value, wrapped in single quotes, appears in
                                ' SpecialCodeInfoString.
                                If selectedProfile.SpecialCode.Contains("1035") AndAlso selectedProfile.SpecialCodeInfoString.Contains("'" & line(8) & "'") Then Continue While
                                itm = GetOrderItem(line, 0, activeRow)
                                If itm IsNot Nothing Then
                                    If selectedProfile.ItemSteuerChk Then
                                        ' A tax below 1 is read as a fraction and turned into a
                                        ' percent, so 0.19 becomes 19. Values of 1 or more are
                                        ' kept as they are.
                                        If itm.Tax < 1 Then
                                            itm.Tax = Math.Round(itm.Tax * 100, 2)
                                        End If
                                    Else
                                        ' When no tax column is used, every item gets the
                                        ' profile's standard tax.
                                        itm.Tax = selectedProfile.Standardsteuer
                                    End If
                                    items.Add(itm)
                                End If
                            End If
                            activeRow += 1
                        Catch ex As Exception
                            RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                            ' Any exception ends the whole import, and the items already collected
                            ' are discarded.
                            Return Nothing
                        End Try
                    End While
                End If

        End Select
        Return items
    End Function


#End Region

End Class
