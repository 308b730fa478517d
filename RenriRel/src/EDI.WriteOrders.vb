' Writes EDIFACT interchanges into the shared stream: a price catalogue built from an item table,
' and order-type documents (orders, invoices, credit notes, delivery notes, responses) handed to
' per-profile writers. The writer is chosen by the order row's AuftragsKennung and by which
' numeric codes the selected profile's SpecialCode string contains. The first matching branch
' wins, so the ElseIf order sets priority when a profile carries several codes. WriteOrder writes
' its own UNA before delegating a single document. The batch path expects WriteOrdersHead once,
' then WriteOrders per document, then WriteOrdersEnd with the message count; head and end share
' orderhead_written and orderhead_id so that the UNZ reference matches the UNB.
Imports System.IO
Imports Renci.SshNet
Imports RestSharp
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Web

Partial Public Class EDI

#Disable Warning BC42105 ' Function does not return a value on all code paths
#Disable Warning BC42106 ' Function does not return a value on all code paths. Are you missing a 'Return' statement?
    ''' <summary>
    ''' Builds a PRICAT catalogue from dt with one line item per row, and advances the persisted
    ''' interchange counter only when the whole message was written without an exception.
    ''' </summary>
    Function WriteItems(dt As DataTable) As Boolean

        ' The next reference is the last saved value plus one; a stored 41 gives 42, used in UNB
        ' and UNZ as interchange reference and in UNH, BGM and UNT as message reference.
        Dim lfNrItemEx As Integer = Main.rw.Read("lfNrItemEx", 0, "") + 1
        ' segmentCount tallies segments from UNH onward for UNT; UNA and UNB are written before
        ' any increment and are never counted.
        Dim segmentCount As Integer = 0
        ' Numbers the LIN segments 1, 2, 3… in row order.
        Dim ZählerPositionen As Integer = 0

        Dim receiver_GLN As String = Main.rw.Read("txtEmpfängerGLN", "", "")
        ' A missing receiver GLN stops the export before anything is written, sets Main.er and
        ' logs the error.
        If String.IsNullOrEmpty(receiver_GLN) Then
            Main.er = True
            RaiseEvent Message("es wurde keine Empfänger GLN angegeben", "", frmTransferImport.LogIcons.Error)
            Return False
        End If

        Try
            ' Service string advice: ':' separates components, '+' separates elements, '.' is the
            ' decimal mark, '?' is the release character and the apostrophe ends a segment; every
            ' segment below uses these characters.
            stream.Write("UNA:+.? '")
            stream.write("UNB+UNOC:3+" & Main.selectedProfile.GLNFirma & ":14+" & receiver_GLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & lfNrItemEx & "'")
            stream.write("UNH+" & lfNrItemEx & "+PRICAT:D:01B:UN:EAN009'")
            segmentCount += 1
            stream.write("BGM+9+" & lfNrItemEx & "+9'")
            segmentCount += 1
            ' All three dates are today's date in format 102 (CCYYMMDD).
            stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
            stream.write("DTM+157:" & Now.ToString("yyyyMMdd") & ":102'")
            segmentCount += 1
            stream.write("DTM+21E:" & Now.ToString("yyyyMMdd") & ":102'")
            segmentCount += 1

            ' Supplier and buyer are identified by GLN with code list 9; the remaining address
            ' components come from GetAdress, looked up by that GLN in FK_Kunde.
            stream.write("NAD+SU+" & Main.selectedProfile.GLNFirma & "::9" & GetAdress(Main.selectedProfile.GLNFirma, "FK_Kunde", False) & "'")
            segmentCount += 1
            stream.write("NAD+BY+" & receiver_GLN & "::9" & GetAdress(receiver_GLN, "FK_Kunde", False) & "'")
            segmentCount += 1
            ' VAT rate 19 and currency EUR are fixed header values, so every item in the catalogue
            ' shares them.
            stream.write("TAX+7+VAT+++:::19+S'")
            segmentCount += 1
            stream.write("CUX+2:EUR:8'")
            segmentCount += 1
            stream.write("PGI+3'")
            segmentCount += 1

            For Each dr As DataRow In dt.Rows
                ZählerPositionen += 1

                ' A row without a main barcode still gets a LIN, without an item number, and the
                ' error is only logged; the loop continues and the method can still return True.
                If Not String.IsNullOrEmpty(dr("szHauptbarcode")) Then
                    stream.write("LIN+" & ZählerPositionen & "++" & dr("szHauptbarcode") & ":SRV:9'")
                    segmentCount += 1
                Else
                    stream.write("LIN+" & ZählerPositionen & "'")
                    segmentCount += 1
                    RaiseEvent Message("Artikel " & dr("ArtikelNr") & " enthält keine EAN Nummer", "", frmTransferImport.LogIcons.Error)
                End If

                stream.write("PIA+1+" & EdiEscape(dr("ArtikelNr")) & ":SA'")
                segmentCount += 1

                ' segmentCount is handed to MultiLineTrimTextExpert and no increment follows here,
                ' so any IMD segments it emits are counted only through that call.
                stream.write(MultiLineTrimTextExpert("IMD+F++:::", dr("Bezeichnung"), 5, "'", segmentCount, 2))

                ' A zero weight omits MEA, so each item has five fixed segments (LIN, PIA, QTY,
                ' ALI, PRI) plus the IMD lines plus MEA when a weight exists.
                If dr("Gewicht") <> 0 Then
                    ' ToString follows the current culture, which may use a comma; the replace
                    ' keeps the '.' declared in UNA, e.g. 1,25 becomes 1.25.
                    stream.write("MEA+PD+AAA+KGM:" & dr("Gewicht").ToString.Replace(",", ".") & "'")
                    segmentCount += 1
                End If
                stream.write("QTY+53:1:PCE'")
                segmentCount += 1
                stream.write("ALI+DE'")
                segmentCount += 1

                ' Takes the price of quantity tier 1 in price group 1; single quotes in the
                ' article number are doubled so the SQL literal stays closed, e.g. A'1 becomes
                ' A''1.
                Dim vk_preis_eur As Double = Main.lc.GetValue("SELECT Vk_preis_eur FROM FK_Preismatrix WHERE ArtikelNr = '" & dr("ArtikelNr").ToString.Replace("'", "''") & "' AND MengeNr = 1 AND PreisgrpNr = 1")

                ' Same comma-to-dot conversion as the weight; the price is given per one piece.
                stream.write("PRI+AAA:" & vk_preis_eur.ToString.Replace(",", ".") & ":LIU:1:PCE'")
                segmentCount += 1
            Next

            ' UNT counts every segment from UNH onward plus UNT itself, hence the +1. For example,
            ' the ten header segments from UNH to PGI plus one item with barcode, weight and a
            ' one-line description (LIN, PIA, IMD, MEA, QTY, ALI, PRI) give segmentCount 17, so
            ' UNT reports 18.
            stream.write("UNT+" & segmentCount + 1 & "+" & lfNrItemEx & "'")
            ' UNZ declares exactly one message and repeats the reference from UNB.
            stream.write("UNZ+1+" & lfNrItemEx & "'")

        Catch ex As Exception
            ' The counter is not saved on failure, so the next run reuses the same reference.
            Return False
        End Try

        ' Saving only after a successful write keeps references consecutive across runs.
        Main.rw.Save("lfNrItemEx", lfNrItemEx, "")

        Return True

    End Function

    ''' <summary>
    ''' Writes UNA and UNB once for a batch; while orderhead_written is True, later calls write
    ''' nothing and only set the flag again.
    ''' </summary>
    Public Function WriteOrdersHead(order As DataRow, RG As DataRow) As Boolean
        If orderhead_written = False Then
            stream.Write("UNA:+.? '")
            ' The default recipient is the invoice-recipient GLN; the order branch replaces it
            ' with the supplier GLN.
            Dim AdressGLN = GetGLN(order, RG, EDI.GLNTyp.Renchnungsempf, "")
            Dim FirmenGLN = GetGLN(order, RG, EDI.GLNTyp.Eigene, "")
            If String.IsNullOrEmpty(FirmenGLN) Then RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)

            ' Stored for WriteOrdersEnd; SheetNr 41 gives 42, and the UNB below computes the same
            ' 42, so UNZ and UNB carry one reference.
            orderhead_id = order("SheetNr") + 1
            ' Only kinds 5 and 3 have a batch header; any other kind logs an error and returns
            ' before orderhead_written is set, so a later call tries again.
            Select Case order("AuftragsKennung")
                Case "5"
                    AdressGLN = GetGLN(order, RG, EDI.GLNTyp.Lieferant, "")
                    ' In Visual Basic + binds tighter than &, so SheetNr + 1 is added numerically
                    ' before the concatenation.
                    stream.write("UNB+UNOC:3+" & FirmenGLN & ":14+" & AdressGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++ORDERS+++EANCOM'")
                Case "3"
                    ' Profiles containing 1048 send to a fixed recipient GLN and need a non-empty
                    ' own GLN of exactly 13 characters; otherwise only an error is logged and no
                    ' UNB is written.
                    If Main.selectedProfile.SpecialCode.Contains("1048") Then
                        If Not String.IsNullOrEmpty(FirmenGLN) And FirmenGLN.Length = 13 Then
                            stream.write("UNB+UNOC:3+" & FirmenGLN & ":14+4399902061186:14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++108000+++EANCOM'")
                        Else
                            RaiseEvent Message("eigene GLN Nummer wurde nicht angegeben", "", frmTransferImport.LogIcons.Error)
                        End If
                    Else
                        stream.write("UNB+UNOC:3+" & FirmenGLN & ":14+" & AdressGLN & ":14+" & Now.ToString("yyMMdd:HHmm") & "+" & order("SheetNr") + 1 & "++INVOIC+++EANCOM+1'")
                    End If
                Case Else
                    RaiseEvent Message("Falsche Auftragskennung für den Export", "", frmTransferImport.LogIcons.Error)
                    Return False
            End Select
        End If

        ' Reached for kinds 5 and 3, including the 1048 case that logged an error instead of
        ' writing UNB.
        orderhead_written = True
    End Function
    ''' <summary>
    ''' Closes the batch: count is the message count supplied by the caller and orderhead_id comes
    ''' from WriteOrdersHead, which must have run first on this instance.
    ''' </summary>
    Public Function WriteOrdersEnd(count As Integer) As Boolean
        stream.write("UNZ+" & count & "+" & orderhead_id & "'")
    End Function


    ''' <summary>
    ''' Per-document step of the batch path; it writes no UNA, since WriteOrdersHead already did,
    ''' and accepts only the kinds 5 and 3 that the head accepts.
    ''' </summary>
    Public Function WriteOrders(order As DataRow, orderitems As DataTable, RG As DataRow, PosSum As DataTable) As Boolean

        Select Case order("AuftragsKennung")
            Case "5" ' Bestellung
                Return WriteListORDR(order, orderitems, RG, PosSum)

            Case "3" ' Inrechnung
                ' 1048 is tested before 1076, so a profile containing both uses the 1048 list
                ' writer.
                If Main.selectedProfile.SpecialCode.Contains("1048") Then
                    Return WriteListInvoicesLanmelin(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1076") Then
                    Return WriteListInvoiceVMI(order, orderitems, RG, PosSum)
                Else
                    Return WriteListInvoices(order, orderitems, RG, PosSum)
                End If

            Case Else
                RaiseEvent Message("Falsche Auftragskennung für den Export", "", frmTransferImport.LogIcons.Error)
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Single-document path: rows and tables pass through FixRow and FixTable, UNA is written, then
    ''' one writer is chosen by kind and profile code; isStorno only matters in the 1076 invoice
    ''' branch.
    ''' </summary>
    Public Function WriteOrder(order As DataRow, orderitems As DataTable, RG As DataRow, PosSum As DataTable, Optional isStorno As Boolean = False) As Boolean

        order = FixRow(order)
        RG = FixRow(RG)
        orderitems = FixTable(orderitems)
        PosSum = FixTable(PosSum)
        ' UNA is written before the kind is checked, so an unknown kind still leaves it in the
        ' stream.
        stream.Write("UNA:+.? '")

        Select Case order("AuftragsKennung")
            Case "5" ' Bestellung
                Return WriteORDR(order, orderitems, RG)

            Case "4" ' Gutschrift
                ' The first code found wins; 1017 and 1089 reach the same credit-note writer,
                ' while for invoices 1089 is tested before 1017 and selects a different writer.
                If Main.selectedProfile.SpecialCode.Contains("1003") Then
                    Return WriteGSPritator(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1017") Or Main.selectedProfile.SpecialCode.Contains("1089") Then
                    Return WriteGSEdekaD01B(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1018") Then
                    Return WriteGSPOCO(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1094") Then
                    ' 1094 and 1099 share one credit-note writer but get different invoice
                    ' writers.
                    Return WriteGSMarkant(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1099") Then
                    Return WriteGSMarkant(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1022") Then
                    Return WriteGSMEWA(order, orderitems, RG, PosSum)
                Else
                    Return WriteGSMüller(order, orderitems, RG, PosSum)
                End If

            Case "3" ' Inrechnung
                If Main.selectedProfile.SpecialCode.Contains("1003") Then
                    Return WriteInvoicePritator(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1089") Then
                    Return WriteInvoiceEdekaD01B(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1017") Then
                    Return WriteInvoiceEdeka(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1018") Then
                    Return WriteInvoicePOCO(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1026") Then
                    ' For 1026 the invoice is refused when FK_AuftragPos holds any position of
                    ' type 1 or 3 for this order number; only otherwise is it written.
                    If Not Main.lc.CheckExistance("SELECT * FROM FK_AuftragPos WHERE AuftragsKennung = 3 AND AuftragsNr = '" & order("AuftragsNr").ToString.Replace("'", "''") & "' AND PosTyp IN ('1','3')") Then
                        Return WriteInvoiceDEUBAD(order, orderitems, RG, PosSum)
                    Else
                        RaiseEvent Message("Auftrag " & order("AuftragsNr") & " enthält ungültige Positionen", "", frmTransferImport.LogIcons.Error)
                        Return False
                    End If
                ElseIf Main.selectedProfile.SpecialCode.Contains("1033") Then
                    Return WriteInvoiceTedox(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1045") Then
                    Return WriteInvoice4cats(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1048") Then
                    Return WriteInvoiceLanmelin(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1076") Then
                    ' Only profile 1076 writes cancellations with a separate writer.
                    If isStorno Then
                        Return WriteInvoiceStornoVMI(order, orderitems, RG, PosSum)
                    Else
                        Return WriteInvoiceVMI(order, orderitems, RG, PosSum)
                    End If
                ElseIf Main.selectedProfile.SpecialCode.Contains("1085") Then
                    Return WriteInvoiceWelledor(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1101") Then
                    Return WriteInvoiceWelledorWS(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1094") Then
                    Return WriteInvoiceMarkant(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1099") Then
                    Return WriteInvoiceJalnotec(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1106") Then
                    Return WriteInvoiceHagebau(order, orderitems, RG, PosSum)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1022") Then
                    Return WriteInvoiceMEWA(order, orderitems, RG, PosSum)
                Else
                    Return WriteInvoiceMüller(order, orderitems, RG, PosSum)
                End If

            Case "2"
                ' As with invoices, 1089 is tested before 1017, so a profile containing both gets
                ' the 1089 delivery writer.
                If Main.selectedProfile.SpecialCode.Contains("1089") Then
                    Return WriteDeliveryEdekaD01B(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1003") Then
                    Return WriteDeliveryDouglas(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1017") Then
                    Return WriteDeliveryEdeka(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1022") Then
                    Return WriteDeliveryMEWA(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1026") Then
                    Return WriteDeliveryCYNEVIA(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1045") Then
                    Return WriteDelivery4cats(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1085") Then
                    Return WriteDeliveryWelledorD01B(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1106") Then
                    Return WriteDeliveryHagebau(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1101") Then
                    Return WriteDeliveryWelledorD01BWS(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1093") Then
                    Return WriteDeliveryGarvavex(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1099") Then
                    Return WriteDeliveryGlobus(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1049") Then
                    ' Profiles with none of the codes above use the generic delivery writer, in
                    ' D01B only for 1049 and otherwise in D96A.
                    Return WriteDelivery(order, orderitems, RG, EDITyp.D01B)
                Else
                    Return WriteDelivery(order, orderitems, RG, EDITyp.D96A)
                End If

            Case "1" ' Response
                If Main.selectedProfile.SpecialCode.Contains("1022") Then
                    Return WriteResponseMEWA(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1106") Then
                    Return WriteResponseHagebau(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1026") Then
                    Return WriteResponseCYNEVIA(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1045") Then
                    Return WriteResponse4cats(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1085") Then
                    Return WriteResponseWelledor(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1101") Then
                    Return WriteResponseWelledorWS(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1047") Then
                    Return WriteORDR(order, orderitems, RG)
                ElseIf Main.selectedProfile.SpecialCode.Contains("1050") Then
                    Return WriteORDR(order, orderitems, RG)
                Else
                    Return WriteResponse(order, orderitems, RG)
                End If

            Case Else
                ' An unknown kind logs an error and returns False, after UNA was already written.
                RaiseEvent Message("Falsche Auftragskennung für den Export", "", frmTransferImport.LogIcons.Error)
                Return False
        End Select

    End Function
#Enable Warning BC42106 ' Function does not return a value on all code paths. Are you missing a 'Return' statement?
#Enable Warning BC42105 ' Function does not return a value on all code paths

End Class
