' Resolves party identification numbers for EDI messages and writes one EDIFACT INVOIC or DESADV
' interchange for an order. GetGLN picks each party's number from the selected profile's flags,
' special codes and values read through rw. It takes the number from the order row, the recipient
' row, a semicolon-separated key:value list parsed by GetClientIDFromUserdefined, or SQL lookups
' through lc. WriteOrder_alt writes segments in a fixed order to the shared stream. It takes every
' party number from the order's szuserdefined6 and passes address and text fields through
' EdiEscape.
Imports System.IO
Partial Public Class EDI

    Private Function GetGLN(ByVal order As DataRow, ByVal RG As DataRow, ByVal type As GLNTyp, Optional WE As String = "") As String
        ' The result starts empty, so a GLNTyp value that no Case handles, or a branch that
        ' assigns nothing, returns "".
        GetGLN = ""
        Select Case type
            Case GLNTyp.Eigene
                If String.IsNullOrEmpty(selectedProfile.GLNFirma) Then
                    ' Without a company number in the profile, the value stored under key "glnE"
                    ' is used.
                    GetGLN = rw.Read("glnE", "", "")
                Else
                    GetGLN = selectedProfile.GLNFirma
                End If
            Case GLNTyp.Käufer
                ' Under special code 1006 every party number comes from the key:value list in
                ' szuserdefined6; the letter "B" selects the buyer entry.
                If selectedProfile.SpecialCode.Contains(1006) Then
                    GetGLN = GetClientIDFromUserdefined(order!szuserdefined6, "B")
                Else
                    If selectedProfile.SpecialCode.Contains(1026) Then
                        GetGLN = order!szuserdefined3
                    Else
                        GetGLN = ""
                    End If

                End If
            Case GLNTyp.LiefNrbeiKd
                ' Single quotes in the customer number are doubled so that the value stays one SQL
                ' string literal.
                GetGLN = lc.GetValue("SELECT RA_LieferantenNr_beim_Kunden FROM FK_Kunde WHERE KundenNr = '" & RG("KundenNr").ToString.Replace("'", "''") & "'")
            Case GLNTyp.Renchnungsempf

                If selectedProfile.SpecialCode.Contains(1006) Then
                    GetGLN = GetClientIDFromUserdefined(order!szuserdefined6, "I")
                Else
                    If selectedProfile.OrderClientIdChk = False Then
                        ' The stored "glnR" setting picks the source. "0" takes the customer
                        ' number, values below 7 read szUserdefined with that number (4 reads
                        ' szUserdefined4), and 7 or higher queries the customer's
                        ' Anschrift_Zusatz.
                        Select Case rw.Read("glnR", "0", "")
                            Case "0"
                                GetGLN = RG!KundenNr
                            Case Is < 7
                                GetGLN = RG("szUserdefined" & rw.Read("glnR", "1", ""))
                            Case Else
                                GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Kunde WHERE KundenNr = '" & RG("KundenNr").ToString.Replace("'", "''") & "'")
                        End Select
                    Else
                        ' This uses the same mapping as the branch above, but the profile's index
                        ' drives it instead of the stored setting.
                        Select Case selectedProfile.OrderClientIdIdx
                            Case 0
                                GetGLN = RG!KundenNr
                            Case Is < 7
                                GetGLN = RG("szUserdefined" & selectedProfile.OrderClientIdIdx)
                            Case Else
                                ' For orders of type Bestellung the result stays empty and no
                                ' query runs.
                                If order!AuftragsKennung = IPlugin.Ordertype.Bestellung Then
                                Else
                                    GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Kunde WHERE KundenNr = '" & RG("KundenNr").ToString.Replace("'", "''") & "'")
                                End If
                        End Select
                    End If
                End If

            Case GLNTyp.Warenempf
                If selectedProfile.SpecialCode.Contains(1006) Then
                    GetGLN = GetClientIDFromUserdefined(order!szuserdefined6, "D")
                Else
                    If selectedProfile.OrderGLNWarenempfängerfreifeldChk = False Then
                        ' A stored "glnL" of 0 uses the caller's WE. Otherwise the field number is
                        ' shifted by one because + binds tighter than &, so glnL 2 reads
                        ' szUserdefined3.
                        If CDbl(rw.Read("glnL", "0", "")) = 0 Then
                            GetGLN = WE
                        Else
                            GetGLN = order("szUserdefined" & CDbl(rw.Read("glnL", "0", "")) + 1)
                        End If
                    Else
                        ' Values below 7 name an order free field directly. 7 looks up
                        ' Anschrift_Zusatz on the delivery note behind the document, 8 takes the
                        ' customer's Liefer_Zusatz, and anything else gives "".
                        Select Case selectedProfile.OrderGLNWarenempfängerfreifeld
                            Case Is < 7
                                GetGLN = order("szUserdefined" & selectedProfile.OrderGLNWarenempfängerfreifeld)
                            Case 7
                                If order!AuftragsKennung = IPlugin.Ordertype.Lieferschein Then
                                    GetGLN = order!Anschrift_Zusatz
                                ElseIf order!AuftragsKennung = IPlugin.Ordertype.Rechnung Then
                                    ' An invoice follows its Verweis_weiter_aus_nr reference one
                                    ' step back and uses the address suffix only when that
                                    ' predecessor is a delivery note.
                                    If lc.GetValue("SELECT AuftragsKennung FROM FK_Auftrag WHERE SheetNr = '" & order!Verweis_weiter_aus_nr.ToString.Replace("'", "''") & "'") = IPlugin.Ordertype.Lieferschein Then
                                        GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Auftrag WHERE SheetNr = '" & order!Verweis_weiter_aus_nr.ToString.Replace("'", "''") & "'")
                                    Else
                                        GetGLN = ""
                                    End If
                                ElseIf order!AuftragsKennung = IPlugin.Ordertype.Rechnungskorrektur Then
                                    ' A correction walks two steps: from the correction to its
                                    ' invoice, then from the invoice to a delivery note through
                                    ' the invoice's own reference, kept in tnr.
                                    If lc.GetValue("SELECT AuftragsKennung FROM FK_Auftrag WHERE SheetNr = '" & order!Verweis_weiter_aus_nr.ToString.Replace("'", "''") & "'") = IPlugin.Ordertype.Rechnung Then
                                        Dim tnr As Integer = lc.GetValue("SELECT Verweis_weiter_aus_nr FROM FK_Auftrag WHERE SheetNr = '" & order!Verweis_weiter_aus_nr.ToString.Replace("'", "''") & "'")
                                        ' tnr is an Integer, so it is concatenated without quote
                                        ' doubling.
                                        If lc.GetValue("SELECT AuftragsKennung FROM FK_Auftrag WHERE SheetNr = '" & tnr & "'") = IPlugin.Ordertype.Lieferschein Then
                                            GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Auftrag WHERE SheetNr = '" & tnr & "'")
                                        Else
                                            GetGLN = ""
                                        End If
                                    Else
                                        ' When the correction's predecessor is not an invoice,
                                        ' special code 1089 falls back to the customer's
                                        ' Liefer_Zusatz.
                                        If selectedProfile.SpecialCode.Contains(1089) = True Then
                                            GetGLN = lc.GetValue("SELECT Liefer_Zusatz FROM FK_Kunde WHERE KundenNr = '" & order!KundenNr.ToString.Replace("'", "''") & "'")
                                        Else
                                            GetGLN = ""
                                        End If

                                    End If
                                Else
                                    GetGLN = ""
                                End If
                            Case 8
                                GetGLN = lc.GetValue("SELECT Liefer_Zusatz FROM FK_Kunde WHERE KundenNr = '" & RG("KundenNr").ToString.Replace("'", "''") & "'")
                            Case Else
                                GetGLN = ""
                        End Select

                    End If
                End If


            Case GLNTyp.Warenendempf
                If selectedProfile.SpecialCode.Contains(1006) Then
                    GetGLN = GetClientIDFromUserdefined(order!szuserdefined6, "U")
                Else
                    ' Only an enabled end-recipient setting yields a value: numbers below 7 read
                    ' that order free field, and larger ones fall back to WE.
                    If selectedProfile.OrderGLNWarenendempfängerfreifeldChk = True Then
                        If selectedProfile.OrderGLNWarenendempfängerfreifeld < 7 Then
                            GetGLN = order("szUserdefined" & selectedProfile.OrderGLNWarenendempfängerfreifeld)
                        Else
                            GetGLN = WE
                        End If
                    Else
                        GetGLN = ""
                    End If
                End If


            Case GLNTyp.Lieferant
                ' This mirrors the invoice-recipient mapping and shares its "glnR" setting. It
                ' reads LieferantenNr and the FK_Lieferant table instead, with no exception for
                ' Bestellung.
                If selectedProfile.OrderClientIdChk = False Then
                    Select Case rw.Read("glnR", "0", "")
                        Case "0"
                            GetGLN = RG!LieferantenNr
                        Case Is < 7
                            GetGLN = RG("szUserdefined" & rw.Read("glnR", "1", ""))
                        Case Else
                            GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Lieferant WHERE LieferantenNr = '" & RG("LieferantenNr").ToString.Replace("'", "''") & "'")
                    End Select
                Else
                    Select Case selectedProfile.OrderClientIdIdx
                        Case 0
                            GetGLN = RG!LieferantenNr
                        Case Is < 7
                            GetGLN = RG("szUserdefined" & selectedProfile.OrderClientIdIdx)
                        Case Else
                            GetGLN = lc.GetValue("SELECT Anschrift_Zusatz FROM FK_Lieferant WHERE LieferantenNr = '" & RG("LieferantenNr").ToString.Replace("'", "''") & "'")
                    End Select
                End If

        End Select
    End Function

    Private Function GetClientIDFromUserdefined(source As String, key As String) As String
        ' The first ";"-separated part that contains both the key and a colon wins, and its text
        ' between the first and any second colon is returned. "B:x1;I:y2" with key "I" gives "y2";
        ' no match gives "".
        For Each part In Split(source, ";")
            If part.Contains(key) And part.Contains(":") Then
                Return Split(part, ":")(1)
            End If
        Next
        Return ""
    End Function

    Private Function EdiEscape(ByVal value As Object) As String
        ' Convert.ToString turns Nothing and DBNull into "", so empty database fields escape to an
        ' empty string.
        Dim text As String = Convert.ToString(value)
        ' The release character declared in UNA marks each special character. "?" is doubled
        ' first, so the release marks added afterwards are not doubled again; "A+B" becomes
        ' "A?+B".
        Return text.Replace("?", "??").Replace("'", "?'").Replace("+", "?+").Replace(":", "?:")
    End Function

    Function WriteOrder_alt(order As DataRow, orderitems As DataTable, Rechnungsempfaenger As DataRow) As Boolean
        Dim index As Integer = 10
        Dim def As String = ""
        Dim address As String = ""
        Dim fileName As String
        Dim orderStr As String

        Dim rgDate As Date

        ' Every NAD party number is parsed from this field, so an order without it is rejected
        ' before anything is written.
        If IsDBNull(order!szuserdefined6) OrElse String.IsNullOrEmpty(order!szuserdefined6) Then
            RaiseEvent Message("zu exportierender Auftrag enthält keine GLN im Freifeld 6", "", frmTransferImport.LogIcons.Error)
            Return False
        End If


        ' AuftragsKennung "3" produces an invoice with document code 380 and "2" a despatch advice
        ' with 351. Any other kind writes nothing and returns False.
        Select Case order!AuftragsKennung
            Case "3"
                fileName = "INVOIC"
                orderStr = "380"
            Case "2"
                fileName = "DESADV"
                orderStr = "351"
            Case Else
                RaiseEvent Message("Falsche Auftragskennung für den Export", "", frmTransferImport.LogIcons.Error)
                Return False
        End Select

        ' UNA declares the separators the rest of the message relies on: ":" for components, "+"
        ' for elements, "." as decimal mark, "?" for release and "'" to end a segment.
        stream.Write("UNA:+.? '")

        ' The interchange reference 78 must match the one repeated in UNZ.
        stream.write("UNB+UNOC:3+4000000000001:14+4000000000002:14+" & Now.ToString("yyMMdd:HHmm") & "+78++" & fileName & "+++EANCOM+1'")

        ' SheetNr serves as the message reference and is repeated in UNT.
        stream.write("UNH+" & order!SheetNr & "+" & fileName & ":D:96A:UN:EAN008'")

        stream.write("BGM+" & orderStr & "+" & order!AuftragsNr & "+9'")

        stream.write("DTM+137:" & Now.ToString("yyyyMMdd") & ":102'")

        ' DTM+137 carries the creation date and DTM+2 the order's delivery date, both in format
        ' 102 (CCYYMMDD).
        rgDate = order.Item("tsLieferTermin")
        stream.write("DTM+2:" & rgDate.ToString("yyyyMMdd") & ":102'")

        ' The name falls back to surname plus first name when the company field is empty. The
        ' street gets the house number appended when one is present.
        address = Rechnungsempfaenger!Anschrift_Firma
        If String.IsNullOrEmpty(address) Then address = Rechnungsempfaenger!Anschrift_Name & " " & Rechnungsempfaenger!Anschrift_Vorname
        def = Rechnungsempfaenger!Anschrift_Strasse
        If Not String.IsNullOrEmpty(Rechnungsempfaenger!Anschrift_HausNr) Then
            def = def & " " & Rechnungsempfaenger!Anschrift_HausNr
        End If
        ' Name and street come from the invoice-recipient row, while place and postcode come from
        ' the order.
        stream.write("NAD+UC+" & GetClientIDFromUserdefined(order!szuserdefined6, "U") & "::9++" & EdiEscape(address) & "+" & EdiEscape(def) & "+" & EdiEscape(order!Anschrift_Ort) & "++" & EdiEscape(order!Anschrift_Plz) & "+DE'")
        stream.write("NAD+BY+" & GetClientIDFromUserdefined(order!szuserdefined6, "B") & "::9'")
        stream.write("NAD+IV+" & GetClientIDFromUserdefined(order!szuserdefined6, "I") & "::9'")
        stream.write("NAD+SU+" & GetClientIDFromUserdefined(order!szuserdefined6, "S") & "::9'")

        address = order!Anschrift_Firma
        If String.IsNullOrEmpty(address) Then address = order!Anschrift_Name & " " & order!Anschrift_Vorname
        def = order!Anschrift_Strasse
        If Not String.IsNullOrEmpty(order!Anschrift_HausNr) Then
            def = def & " " & order!Anschrift_HausNr
        End If
        stream.write("NAD+DP+" & GetClientIDFromUserdefined(order!szuserdefined6, "D") & "::9++" & EdiEscape(address) & "+" & EdiEscape(def) & "+" & EdiEscape(order!Anschrift_Ort) & "++" & EdiEscape(order!Anschrift_Plz) & "+DE'")

        stream.write("CUX+2:EUR:9'")

        For Each row As DataRow In orderitems.Rows

            ' Line numbers run 10, 20, 30, following index's start value and step.
            stream.write("LIN+" & index & "++" & row!szArtikel_Barcode & ":EN'")
            stream.write("PIA+1+" & row!ArtikelNr & ":SA::91+" & row!ArtikelNr & ":BP::92'")
            stream.write("IMD+A++:::" & EdiEscape(row!Artikel_Bezeichnung) & ":" & EdiEscape(row!PosText) & "'")
            ' Decimal commas from the current culture are swapped for "." because UNA declares the
            ' point as the decimal mark.
            stream.write("QTY+21:" & row!Artikel_Menge.ToString.Replace(",", ".") & ":PCE'")
            ' The unit price is the discounted net total divided by the quantity and rounded to
            ' two places: 25 over 3 gives 8.33.
            stream.write("PRI+AAA:" & Math.Round(row!Summen_netto_nach_Aufrab / row!Artikel_Menge, 2).ToString.Replace(",", ".") & "::LIU'")
            index = index + 10
        Next

        stream.write("UNS+S'")
        ' UNT counts the segments from UNH to UNT inclusive. That is 12 fixed (UNH, BGM, two DTM,
        ' five NAD, CUX, UNS, UNT) plus five per item (LIN, PIA, IMD, QTY, PRI), so three items
        ' give 27. Adding or removing a segment means changing this formula.
        stream.write("UNT+" & (12 + 5 * orderitems.Rows.Count) & "+" & order!SheetNr & "'")

        ' UNZ closes the interchange with one message and repeats the reference from UNB.
        stream.write("UNZ+1+78'")

        Return True
    End Function
End Class
