' Builds one order item from an already split CSV record, driven by the flags and column indexes
' of Main.selectedProfile. Every column read is shifted by inc and happens only when its matching
' Chk flag is set, so the profile decides which columns a record must have. Special codes in the
' profile's SpecialCode string switch on extra branches. Some of these return early with a text or
' manual position, some return Nothing instead of an item, and 1035 carries values from one call
' to the next through the _tmp class fields. The order of the steps matters: quantity, price and
' discount are settled before the tax rate is worked back at the end.
Imports RenriRel.IPlugin
Imports RenriRel.Profile

Partial Public Class csvImport
    ''' <summary>
    ''' line is the split record. inc shifts every profile index, so index 3 with inc 1 reads
    ''' line(4). lineindex appears in log messages and is advanced during the begin/end search.
    ''' lineindex is ByVal, so advancing it never moves the caller's position. The result is typed
    ''' Object but is either an IPlugin.Item or Nothing. An index past the end of the record throws,
    ''' and only the reads wrapped in Try catch that; any other read lets the exception leave the
    ''' method.
    ''' </summary>
    Private Function GetOrderItem(line As String(), inc As Integer, lineindex As Integer) As Object
        ' eof is only handed to SplitCSVString in the begin/end search, and its value is never
        ' read here.
        Dim eof As Boolean
        Dim item As New IPlugin.Item
        ' No later step in this method sets IsDiscount to True.
        item.IsDiscount = False

        If Main.selectedProfile.OrderItemNoChk Then
            item.ItemNo = line(Main.selectedProfile.OrderItemNoIdx + inc)
        End If

        ' The standard item number is assigned second, so it replaces a number read from the
        ' record when both flags are set.
        If Main.selectedProfile.OrderItemNoStandardChk Then
            item.ItemNo = Main.selectedProfile.OrderItemNoStandard
        End If

        If Main.selectedProfile.ItemEANChk Then
            item.EAN = line(Main.selectedProfile.ItemEANIdx + inc)
        End If

        If Main.selectedProfile.ItemWrGrpkurzChk Then
            item.Warengruppe_kurz = line(Main.selectedProfile.ItemWrGrpkurzIdx + inc)
        End If

        If Main.selectedProfile.ItemWrGrpChk Then
            item.Warengruppe = line(Main.selectedProfile.ItemWrGrpIdx + inc)
        End If

        ' A failed read here leaves Charge empty instead of failing the whole record.
        If Main.selectedProfile.ItemChargeChk Then
            Try
                item.Charge = line(Main.selectedProfile.ItemChargeIdx + inc)
            Catch ex As Exception
                item.Charge = String.Empty
            End Try
        End If

        ' Appends the ItemChargeLagerIdx column after GetDelimiter(). With charge A1 and value L2
        ' this gives A1, the delimiter, then L2. If no charge was read, VB string concatenation
        ' treats Nothing as empty, so only the delimiter and the value remain. A failed read
        ' clears the whole charge, including any part read above.
        If Main.selectedProfile.ItemChargeLagerChk Then
            Try
                item.Charge += GetDelimiter() + line(Main.selectedProfile.ItemChargeLagerIdx + inc)
            Catch ex As Exception
                item.Charge = String.Empty
            End Try
        End If

        If Main.selectedProfile.ItemFF1Chk Then
            item.FF1 = line(Main.selectedProfile.ItemFF1Idx + inc)
        End If

        If Main.selectedProfile.ItemFF2Chk Then
            item.FF2 = line(Main.selectedProfile.ItemFF2Idx + inc)
        End If

        If Main.selectedProfile.ItemFF3Chk Then
            item.FF3 = line(Main.selectedProfile.ItemFF3Idx + inc)
        End If

        If Main.selectedProfile.ItemFF4Chk Then
            item.FF4 = line(Main.selectedProfile.ItemFF4Idx + inc)
        End If

        If Main.selectedProfile.ItemFF5Chk Then
            item.FF5 = line(Main.selectedProfile.ItemFF5Idx + inc)
        End If

        ' With special code 1035 the FF6 value is appended to the item number already read, so
        ' 4711 and B give 4711B.
        If Main.selectedProfile.ItemFF6Chk Then
            item.FF6 = line(Main.selectedProfile.ItemFF6Idx + inc)

            ' Special codes are found with String.Contains on SpecialCode, so a code matches
            ' anywhere in that string.
            If Main.selectedProfile.SpecialCode.Contains("1035") Then
                item.ItemNo += item.FF6
            End If
        End If

        ' And evaluates both flags. CDate throws on text that is not a date, and nothing here
        ' catches it.
        If Main.selectedProfile.ItemLagerdatenimport And Main.selectedProfile.OrderDateChk Then
            item.Lagerdatum = CDate(line(Main.selectedProfile.OrderDateIdx + inc))
        End If

        If Main.selectedProfile.ItemBestandMinChk Then
            item.StockQuantityMin = GetDbl(line(Main.selectedProfile.ItemBestandMinIdx + inc))
        End If

        If Main.selectedProfile.ItemNoLiefChk Then
            item.ItemNoLief = line(Main.selectedProfile.ItemNoLiefIdx + inc)
        End If




        If Main.selectedProfile.ItemEKpreisNettoChk Then

            item.EKpreisNetto = GetDbl(line(Main.selectedProfile.ItemEKpreisNettoIdx + inc))
        End If

        ' The supplier number is filled only when ItemNoLiefChk is set. The per-record client id
        ' is assigned after the default, so it wins when both flags are set.
        If Main.selectedProfile.ItemNoLiefChk Then

            If Main.selectedProfile.OrderClientIdDefaultChk Then
                item.Lieferantennummer = Main.selectedProfile.OrderClientIdDefault
            End If

            If Main.selectedProfile.OrderClientIdChk Then
                item.Lieferantennummer = line(Main.selectedProfile.OrderClientIdIdx + inc)
            End If
        End If

        ' Special code 1024 turns a record whose item number, or failing that whose EAN, equals TP
        ' in any case into a text position with quantity 1. It returns at once and skips the
        ' price, tax and matchcode steps below. Matchcode is set even when the value is not TP.
        If Main.selectedProfile.SpecialCode.Contains("1024") Then

            If Not String.IsNullOrEmpty(item.ItemNo) Then
                item.Matchcode = item.ItemNo

                If item.ItemNo.ToUpper = "TP" Then
                    item.PosTyp = PosTyp.Textposition
                    item.OrderQuantity = 1

                    If Main.selectedProfile.ItemBezeichnungChk Then
                        ' The name part comes from the fixed column 2 + inc, not from
                        ' ItemBezeichnungIdx. Replace turns the literal two-character sequence \n
                        ' into a CR LF line break.
                        item.Desc = Main.selectedProfile.ItemBeschreibungText & Replace(line(2 + inc), "\n", vbCrLf)
                    End If

                    If Main.selectedProfile.ItemBeschreibungChk Then

                        ' A line break separates the description part only when the name part
                        ' already produced text.
                        If Not String.IsNullOrEmpty(item.Desc) Then item.Desc &= vbCrLf
                        ' If the description column is empty, the text is taken from column 2 +
                        ' inc instead.
                        If Not String.IsNullOrEmpty(Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)) Then
                            item.Desc &= Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                        Else
                            item.Desc &= Main.selectedProfile.ItemBeschreibungText & Replace(line(2 + inc), "\n", vbCrLf)
                        End If
                    End If

                    ' Fallback chain while Desc is still empty. A two-field record uses line(1)
                    ' without inc. Any longer record tries the ItemBezeichnungIdx column first,
                    ' then the ItemBeschreibungIdx column.
                    If String.IsNullOrEmpty(item.Desc) Then
                        If String.IsNullOrEmpty(item.Desc) And line.Count = 2 Then
                            item.Desc = Replace(line(1), "\n", vbCrLf)
                        End If
                    End If

                    If String.IsNullOrEmpty(item.Desc) Then
                        If String.IsNullOrEmpty(item.Desc) And line.Count >= 2 Then
                            item.Desc = Replace(line(Main.selectedProfile.ItemBezeichnungIdx + inc), "\n", vbCrLf)
                        End If
                    End If

                    If String.IsNullOrEmpty(item.Desc) Then
                        If String.IsNullOrEmpty(item.Desc) And line.Count >= 2 Then
                            item.Desc = Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                        End If
                    End If

                    ' TP is removed from ItemNo before returning, while Matchcode still holds the
                    ' value as it was read.
                    item.ItemNo = ""
                    Return item
                End If
            End If

            ' Reached when ItemNo is empty or is not TP. The EAN branch works the same way, but
            ' the name comes from the ItemBezeichnungIdx column and there is only the two-field
            ' fallback.
            If Not String.IsNullOrEmpty(item.EAN) Then
                item.Matchcode = item.EAN

                If item.EAN.ToUpper = "TP" Then
                    item.PosTyp = PosTyp.Textposition
                    item.OrderQuantity = 1

                    If Main.selectedProfile.ItemBezeichnungChk Then
                        item.Desc = Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBezeichnungIdx + inc), "\n", vbCrLf)
                    End If

                    If Main.selectedProfile.ItemBeschreibungChk Then

                        If Not String.IsNullOrEmpty(item.Desc) Then item.Desc &= vbCrLf
                        item.Desc &= Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                    End If

                    If String.IsNullOrEmpty(item.Desc) Then
                        If String.IsNullOrEmpty(item.Desc) And line.Count = 2 Then
                            item.Desc = Replace(line(1), "\n", vbCrLf)
                        End If
                    End If

                    item.EAN = ""
                    Return item
                End If
            End If
        End If

        If Main.selectedProfile.ItemPreisfaktorChk Then
            item.PreisPro = GetDbl(line(Main.selectedProfile.ItemPreisfaktorIdx + inc))
        End If

        ' Special code 1025 treats a record marked MP in ItemNo or EAN as a manual position.
        ' Quantity, name, price and unit are read here, from fixed columns when the matching flags
        ' are off. The method then returns before the tax and matchcode steps.
        If Main.selectedProfile.SpecialCode.Contains("1025") Then
            If Not String.IsNullOrEmpty(item.ItemNo) Then
                item.Matchcode = item.ItemNo

                If item.ItemNo.ToUpper = "MP" Then
                    item.PosTyp = PosTyp.Manuelle_Position

                    If Main.selectedProfile.OrderItemQtyChk Then
                        item.OrderQuantity = GetDbl(line(Main.selectedProfile.OrderItemQtyIdx + inc))
                    Else
                        ' Without a quantity column, the quantity comes from the fixed column 2,
                        ' ignoring inc.
                        item.OrderQuantity = GetDbl(line(2))
                    End If

                    If Main.selectedProfile.ItemBeschreibungChk Then
                        item.Name = Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                    Else
                        item.Name = Main.selectedProfile.ItemBeschreibungText & Replace(line(1), "\n", vbCrLf)
                    End If

                    If Main.selectedProfile.ItemEinzelpreisChk Then

                        ' The Is Nothing test lets an empty string through. An empty field
                        ' therefore still reaches the conversion and sets EinzelpreisAusLexware to
                        ' False.
                        If Not line(Main.selectedProfile.ItemEinzelpreisIdx + inc) Is Nothing Then

                            ' The _ct variants divide by 100, _10tel_ct by 1000 and _100tel_ct by
                            ' 10000. The Gesamtpreis variants also divide by the quantity when a
                            ' quantity column is configured. Example for Gesamtpreis_ct with field
                            ' 1500 and quantity 3: 1500 / 3 = 500, then / 100 gives 5. Val reads
                            ' only a leading number with a dot decimal, so 12,50 becomes 12 before
                            ' the division.
                            Select Case Main.selectedProfile.ItemPreisePro
                                Case Profile.Artikelpreis.Stueckpreis
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))

                                Case Profile.Artikelpreis.Gesamtpreis

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        ' With a quantity of 0 or less the price stays unset, so
                                        ' there is no division by zero.
                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity))
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100

                                Case Profile.Artikelpreis.Gesamtpreis_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 100
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_10tel_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000

                                Case Profile.Artikelpreis.Gesamtpreis_10tel_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 1000
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_100tel_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000

                                Case Profile.Artikelpreis.Gesamtpreis_100tel_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 10000
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000
                                    End If
                            End Select

                            item.EinzelpreisAusLexware = False
                        Else
                            item.EinzelpreisAusLexware = True
                        End If
                    Else

                        ' Without a price column the price comes from the fixed column 4. If that
                        ' column is missing, the failure is only logged and the item is still
                        ' returned without a price.
                        Try
                            item.Einzelpreis = GetDbl(line(4))
                        Catch ex As Exception
                            RaiseEvent Message("für die man. Position wurde in Spalte 5 kein Preis angegeben", "", frmTransferImport.LogIcons.Exclamation)
                        End Try
                    End If

                    If Main.selectedProfile.ItemEinheitChk Then
                        item.Einheit = line(Main.selectedProfile.ItemEinheitIdx + inc)
                    End If

                    item.ItemNo = ""
                    Return item
                End If
            End If

            ' Differs from the ItemNo branch in two ways. The unit falls back to the fixed column
            ' 3. The fixed-column price read from column 4 has no Try, so its exception leaves the
            ' method.
            If Not String.IsNullOrEmpty(item.EAN) Then
                item.Matchcode = item.EAN

                If item.EAN.ToUpper = "MP" Then
                    item.PosTyp = PosTyp.Manuelle_Position

                    If Main.selectedProfile.OrderItemQtyChk Then
                        item.OrderQuantity = GetDbl(line(Main.selectedProfile.OrderItemQtyIdx + inc))
                    Else
                        item.OrderQuantity = GetDbl(line(2))
                    End If

                    If Main.selectedProfile.ItemBeschreibungChk Then
                        item.Name = Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                    Else
                        item.Name = Main.selectedProfile.ItemBeschreibungText & Replace(line(1), "\n", vbCrLf)
                    End If

                    If Main.selectedProfile.ItemEinheitChk Then
                        item.Einheit = line(Main.selectedProfile.ItemEinheitIdx + inc)
                    Else
                        item.Einheit = Replace(line(3), "\n", vbCrLf)
                    End If

                    If Main.selectedProfile.ItemEinzelpreisChk Then

                        If Not line(Main.selectedProfile.ItemEinzelpreisIdx + inc) Is Nothing Then

                            Select Case Main.selectedProfile.ItemPreisePro
                                Case Profile.Artikelpreis.Stueckpreis
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))

                                Case Profile.Artikelpreis.Gesamtpreis

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity))
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100

                                Case Profile.Artikelpreis.Gesamtpreis_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 100
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_10tel_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000

                                Case Profile.Artikelpreis.Gesamtpreis_10tel_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 1000
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000
                                    End If

                                Case Profile.Artikelpreis.Stueckpreis_100tel_ct
                                    item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000

                                Case Profile.Artikelpreis.Gesamtpreis_100tel_ct

                                    If Main.selectedProfile.OrderItemQtyChk Then

                                        If item.OrderQuantity > 0 Then
                                            item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 10000
                                        End If
                                    Else
                                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000
                                    End If
                            End Select

                            item.EinzelpreisAusLexware = False
                        Else
                            item.EinzelpreisAusLexware = True
                        End If

                    Else
                        item.Einzelpreis = GetDbl(line(4))
                    End If

                    item.EAN = ""
                    Return item
                End If
            End If
        End If

        ' A failed quantity read sets 1. Special code 1052 divides the quantity by 1000, so 2500
        ' becomes 2.5. Without a quantity column every item gets quantity 1.
        If Main.selectedProfile.OrderItemQtyChk Then

            Try
                item.OrderQuantity = GetDbl(line(Main.selectedProfile.OrderItemQtyIdx + inc))
            Catch ex As Exception
                item.OrderQuantity = 1
            End Try

            If Main.selectedProfile.SpecialCode.Contains("1052") Then
                item.OrderQuantity /= 1000
            End If
        Else
            item.OrderQuantity = 1
        End If

        ' Special code 1037 skips this step because its description is built further down from the
        ' same column.
        If Main.selectedProfile.ItemBeschreibungChk And Not Main.selectedProfile.SpecialCode.Contains("1037") Then

            If Main.selectedProfile.SpecialCode.Contains("1052") Then
                ' Special code 1052 adds four labelled values from the fixed columns 7, 8, 2 and
                ' 0, without inc.
                item.Desc = "Belegnr.: " & Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)

                item.Desc &= ", Datum: " & line(7)

                item.Desc &= ", Uhrzeit: " & line(8)

                item.Desc &= ", Kennzeichen: " & line(2)

                item.Desc &= ", Ausweisnr.: " & line(0)
            Else
                item.Desc = Main.selectedProfile.ItemBeschreibungText & Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
            End If
        End If

        ' Appended after CR LF even when Desc is still empty, in which case the text then starts
        ' with a line break.
        If Main.selectedProfile.ItemBeschreibungZusatz Then
            item.Desc &= vbCrLf & Main.selectedProfile.ItemBeschreibungZusatzText & Replace(line(Main.selectedProfile.ItemBeschreibungZusatzIdx + inc), "\n", vbCrLf)
        End If

        If Main.selectedProfile.ItemBeschreibungZusatz2 Then
            item.Desc &= vbCrLf & Main.selectedProfile.ItemBeschreibungZusatz2Text & Replace(line(Main.selectedProfile.ItemBeschreibungZusatz2Idx + inc), "\n", vbCrLf)
        End If

        ' Runs after both additional texts, so the prefix goes in front of the whole description.
        If Main.selectedProfile.SpecialCode.Contains("1020") And Not String.IsNullOrEmpty(item.Desc) Then
            item.Desc = "PIMS_ID: " & item.Desc
        End If

        ' Special code 1042 reads up to four consecutive columns starting at ItemBeschreibungIdx,
        ' each followed by CR LF, and skips empty ones. A non-empty first column replaces the
        ' description built above. If the first column is empty, the later ones are appended to
        ' that description instead. All four columns must exist in the record.
        If Main.selectedProfile.ItemBeschreibungChk And Main.selectedProfile.SpecialCode.Contains("1042") Then

            If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + inc)) Then
                item.Desc = Replace(line(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf) & vbCrLf
            End If

            If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + 1 + inc)) Then
                item.Desc &= Replace(line(Main.selectedProfile.ItemBeschreibungIdx + 1 + inc), "\n", vbCrLf) & vbCrLf
            End If

            If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + 2 + inc)) Then
                item.Desc &= Replace(line(Main.selectedProfile.ItemBeschreibungIdx + 2 + inc), "\n", vbCrLf) & vbCrLf
            End If

            If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + 3 + inc)) Then
                item.Desc &= Replace(line(Main.selectedProfile.ItemBeschreibungIdx + 3 + inc), "\n", vbCrLf) & vbCrLf
            End If
        End If

        ' The prefix depends on the quantity: exactly 1 uses the _Menge1 text, any other value
        ' uses the _Mengeab2 text. A line break is added only when Desc already has text. The
        ' second prefix needs more than three fields and a non-empty
        ' OrderPostextZusatzbezeichnung_1.
        If Main.selectedProfile.SpecialCode.Contains("1037") And line.Count > 2 Then
            If item.OrderQuantity = 1 Then
                item.Desc &= IIf(String.IsNullOrEmpty(item.Desc), "", vbCrLf) & Main.selectedProfile.OrderPostextZusatzbezeichnung_2_Menge1 & line(Main.selectedProfile.ItemBeschreibungIdx + inc)
            Else
                item.Desc &= IIf(String.IsNullOrEmpty(item.Desc), "", vbCrLf) & Main.selectedProfile.OrderPostextZusatzbezeichnung_2_Mengeab2 & line(Main.selectedProfile.ItemBeschreibungIdx + inc)
            End If

            If line.Count > 3 And Not String.IsNullOrEmpty(Main.selectedProfile.OrderPostextZusatzbezeichnung_1) Then
                If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + inc + 1)) Then
                    item.Desc &= IIf(String.IsNullOrEmpty(item.Desc), "", vbCrLf) & Main.selectedProfile.OrderPostextZusatzbezeichnung_1 & line(Main.selectedProfile.ItemBeschreibungIdx + inc + 1)
                End If
            End If
        End If

        ' Assigned after the description steps. The 1035 step further down can replace it with the
        ' name kept from an earlier record.
        If Main.selectedProfile.ItemBezeichnungChk Then
            item.Name = Replace(line(Main.selectedProfile.ItemBezeichnungIdx + inc), "\n", vbCrLf)
        End If

        If Main.selectedProfile.ItemKurzeschreibungChk Then
            item.ShortDesc = Replace(line(Main.selectedProfile.ItemKurzeschreibungIdx + inc), "\n", vbCrLf)
        End If

#Region "Sonderfunktionen"

        ' Special code 1036 makes any non-empty item number or EAN a Lohnleistungen position, with
        ' or without the prefix. A leading LL in any case is removed, so LL100 becomes 100. The
        ' EAN check runs second, so its value ends up in Matchcode when both are set.
        If Main.selectedProfile.SpecialCode.Contains("1036") Then
            'Lohnleistungen
            If Not String.IsNullOrEmpty(item.ItemNo) Then
                If item.ItemNo.ToUpper.StartsWith("LL") Then
                    item.ItemNo = item.ItemNo.Substring(2, item.ItemNo.Length - 2)
                End If

                item.Matchcode = item.ItemNo
                item.PosTyp = PosTyp.Lohnleistungen
            End If

            If Not String.IsNullOrEmpty(item.EAN) Then
                If item.EAN.ToUpper.StartsWith("LL") Then
                    item.EAN = item.EAN.Substring(2, item.EAN.Length - 2)
                End If

                item.Matchcode = item.EAN
                item.PosTyp = PosTyp.Lohnleistungen
            End If
        End If

        ' With special code 1065, only values starting with LL become Lohnleistungen positions.
        ' The item number keeps its prefix, while an EAN has it removed.
        If Main.selectedProfile.SpecialCode.Contains("1065") Then
            'Lohnleistungen
            If Not String.IsNullOrEmpty(item.ItemNo) Then
                If item.ItemNo.ToUpper.StartsWith("LL") Then
                    item.ItemNo = item.ItemNo
                    item.Matchcode = item.ItemNo
                    item.PosTyp = PosTyp.Lohnleistungen
                End If
            End If

            If Not String.IsNullOrEmpty(item.EAN) Then
                If item.EAN.ToUpper.StartsWith("LL") Then
                    item.EAN = item.EAN.Substring(2, item.EAN.Length - 2)
                    item.Matchcode = item.EAN
                    item.PosTyp = PosTyp.Lohnleistungen
                End If
            End If
        End If

        ' Stores the begin value in Zeit1 and sets issetZeit1 when it parses as a date. With the
        ' date flag set, the date column and the time column are joined by a space, and there is
        ' no fallback to the time column alone.
        If Main.selectedProfile.OrderLLZeitaus2PositionenChk Then

            If Main.selectedProfile.OrderLLZeitaus2PositionenDatumChk Then

                If IsDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginDatumIdx + inc) + " " + line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)) Then
                    item.Zeit1 = line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginDatumIdx + inc) + " " + line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)
                    item.issetZeit1 = True
                End If
            ElseIf IsDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)) Then
                item.Zeit1 = line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)
                item.issetZeit1 = True
            End If
        ElseIf Main.selectedProfile.OrderLLQtyBerechnenChk Then
            Try
                If IsDate(line(Main.selectedProfile.OrderLLQtyBerechnenEndeIdx + inc)) Then
                    RaiseEvent Message("Lohnleistung Zeitende " & line(Main.selectedProfile.OrderLLQtyBerechnenEndeIdx + inc) & " erkannt", lineindex, frmTransferImport.LogIcons.Success)
                    Return Nothing
                End If

                If IsDate(line(Main.selectedProfile.OrderLLQtyBerechnenBeginIdx + inc)) Then
                    RaiseEvent Message("Lohnleistung Zeitanfang " & line(Main.selectedProfile.OrderLLQtyBerechnenBeginIdx + inc) & " erkannt", lineindex, frmTransferImport.LogIcons.Success)

                    ' SplitCSVString is called once in the loop condition and again for nextline.
                    ' lineindex advances only after a record that does not match.
                    While SplitCSVString(txt, lineindex, eof) IsNot Nothing
                        Dim nextline = SplitCSVString(txt, lineindex, eof)

                        If IsDate(nextline(Main.selectedProfile.OrderLLQtyBerechnenEndeIdx + inc)) And item.ItemNo = nextline(Main.selectedProfile.OrderItemNoIdx + inc) Then
                            RaiseEvent Message("passendes Lohnleistungsende gefunden", lineindex, frmTransferImport.LogIcons.Success)
                            item.PosTyp = PosTyp.Lohnleistungen
                            ' Minutes between begin and end, divided by 60 and rounded to 4
                            ' places. 08:00 to 09:45 gives 105 / 60 = 1.75.
                            item.OrderQuantity = Math.Round(DateDiff(DateInterval.Minute, CDate(line(Main.selectedProfile.OrderLLQtyBerechnenBeginIdx + inc)), CDate(nextline(Main.selectedProfile.OrderLLQtyBerechnenEndeIdx + inc))) / 60, 4)

                            If Main.selectedProfile.ItemBezeichnungChk Then
                                If Not String.IsNullOrEmpty(nextline(Main.selectedProfile.ItemBezeichnungIdx + inc)) Then
                                    ' The end record's name is appended after a comma, so Setup
                                    ' and Finish give Setup, Finish.
                                    item.Name = IIf(String.IsNullOrEmpty(item.Name), "", item.Name & ", ") & Replace(nextline(Main.selectedProfile.ItemBezeichnungIdx + inc), "\n", vbCrLf)
                                End If
                            End If

                            If Main.selectedProfile.ItemBeschreibungChk Then
                                If Not String.IsNullOrEmpty(nextline(Main.selectedProfile.ItemBeschreibungIdx + inc)) Then
                                    item.Desc = IIf(String.IsNullOrEmpty(item.Desc), "", item.Desc & vbCrLf) & Replace(nextline(Main.selectedProfile.ItemBeschreibungIdx + inc), "\n", vbCrLf)
                                End If
                            End If
                            Exit While
                        End If

                        lineindex += 1
                    End While
                End If
            Catch ex As Exception
                ' Any failure in the search is logged, and the record then carries on as an
                ' ordinary item.
                RaiseEvent Message("Fehler Lohnleitung " & ex.Message, lineindex, frmTransferImport.LogIcons.Success)
            End Try

        End If
        ' Special code 1088 makes an item number starting with Z, in any case, a text position.
        If Main.selectedProfile.SpecialCode.Contains("1088") Then
            If Not String.IsNullOrEmpty(item.ItemNo) Then
                If item.ItemNo.ToUpper.StartsWith("Z") Then
                    item.PosTyp = PosTyp.Textposition
                End If
            End If
        End If

#End Region

        ' Lets Windows Forms process pending messages during the import, so event handlers may run
        ' at this point.
        Application.DoEvents()

        If Main.selectedProfile.OrderItemQtyGiftChk Then
            item.OrderQuantityGift = GetDbl(line(Main.selectedProfile.OrderItemQtyGiftIdx + inc))
        End If

#Region "Steuern"

        ' A rate below 1 is taken as a fraction and scaled to percent, so 0.19 becomes 19. Special
        ' code 1052 first divides by 100: 1900 becomes 19, while 19 becomes 0.19 and is then
        ' scaled back to 19.
        If Main.selectedProfile.ItemSteuerChk Then
            item.Tax = GetDbl(line(Main.selectedProfile.ItemSteuerIdx + inc))

            If Main.selectedProfile.SpecialCode.Contains("1052") Then
                item.Tax /= 100
            End If

            If item.Tax < 1 Then
                item.Tax = Math.Round(item.Tax * 100, 2)
            End If
        ElseIf Main.selectedProfile.ItemSteuerEURChk Then
            ' The same ItemSteuerIdx column is read as an amount, and the rate is derived from it
            ' at the end of the method.
            item.TaxAmount = GetDbl(line(Main.selectedProfile.ItemSteuerIdx + inc))
        Else
            item.Tax = Main.selectedProfile.Standardsteuer
        End If

#End Region

        Application.DoEvents()

#Region "Matchcode"

        ' Overwrites any Matchcode set by the special-code steps. With the flag off, it becomes
        ' the item number even where 1036 had set it from the EAN.
        If Main.selectedProfile.ItemMatchcodeChk Then
            item.Matchcode = line(Main.selectedProfile.ItemMatchcodeIdx + inc)
        Else
            item.Matchcode = item.ItemNo
        End If

#End Region

#Region "Lagerbestand, Lagereinheit, Preis per"

        If Main.selectedProfile.ItemBestandChk Then
            item.StockQuantity = GetDbl(line(Main.selectedProfile.ItemBestandIdx + inc))
        End If

        If Main.selectedProfile.ItemEinheitChk Then
            item.Einheit = line(Main.selectedProfile.ItemEinheitIdx + inc)
        End If

        ' The Gramm case divides by 1000 and the Tonnen case multiplies by 1000, both rounded to 5
        ' places, so 250 in the Gramm case gives 0.25. Any other setting keeps the value as read.
        If Main.selectedProfile.ItemGewichtChk Then
            item.Weight = GetDbl(line(Main.selectedProfile.ItemGewichtIdx + inc))

            Select Case Main.selectedProfile.ItemGewichtsangaben
                Case Profile.Gewichtsangaben.Gramm
                    item.Weight = Math.Round(item.Weight / 1000, 5)
                Case Profile.Gewichtsangaben.Kilogramm
                    item.Weight = item.Weight
                Case Profile.Gewichtsangaben.Tonnen
                    item.Weight = Math.Round(item.Weight * 1000, 5)
                Case Else
            End Select
        End If

#End Region

        If Main.selectedProfile.ItemLagerortChk Then
            item.Lagerort = line(Main.selectedProfile.ItemLagerortIdx + inc)
        End If


        If Main.selectedProfile.ItemLagernameChk Then
            item.Lager = line(Main.selectedProfile.ItemLagernameIdx + inc)
        End If

        Application.DoEvents()

        ' Unlike the MP branches, an empty field leaves the price unset and sets
        ' EinzelpreisAusLexware to True. Gesamtpreis and Gesamtpreis_ct divide the converted value
        ' directly, so 30 with quantity 4 gives 7.5. The other total variants go through Val.
        If Main.selectedProfile.ItemEinzelpreisChk Then

            If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) Then
                Select Case Main.selectedProfile.ItemPreisePro
                    Case Profile.Artikelpreis.Stueckpreis
                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))
                    Case Profile.Artikelpreis.Gesamtpreis

                        If Main.selectedProfile.OrderItemQtyChk Then

                            If item.OrderQuantity > 0 Then
                                item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity
                            End If
                        Else
                            item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc))
                        End If

                    Case Profile.Artikelpreis.Stueckpreis_ct
                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100
                    Case Profile.Artikelpreis.Gesamtpreis_ct

                        If Main.selectedProfile.OrderItemQtyChk Then

                            If item.OrderQuantity > 0 Then
                                item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity / 100
                            End If
                        Else
                            item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 100
                        End If

                    Case Profile.Artikelpreis.Stueckpreis_10tel_ct
                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000
                    Case Profile.Artikelpreis.Gesamtpreis_10tel_ct

                        If Main.selectedProfile.OrderItemQtyChk Then

                            If item.OrderQuantity > 0 Then
                                item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 1000
                            End If
                        Else
                            item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 1000
                        End If

                    Case Profile.Artikelpreis.Stueckpreis_100tel_ct
                        item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000
                    Case Profile.Artikelpreis.Gesamtpreis_100tel_ct

                        If Main.selectedProfile.OrderItemQtyChk Then

                            If item.OrderQuantity > 0 Then
                                item.Einzelpreis = GetDbl(CStr(Val(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / item.OrderQuantity)) / 10000
                            End If
                        Else
                            item.Einzelpreis = GetDbl(line(Main.selectedProfile.ItemEinzelpreisIdx + inc)) / 10000
                        End If

                End Select

                item.EinzelpreisAusLexware = False
            Else
                If Main.selectedProfile.SpecialCode.Contains("1038") Then
                    item.EinzelpreisAusLexware = True
                Else
                    item.EinzelpreisAusLexware = True
                End If
            End If
        Else
            item.EinzelpreisAusLexware = True
        End If

        Application.DoEvents()

        ' An x in any case gives DiscValue(100). Only the Prozent case goes through DiscValue. All
        ' four amount cases store the value as read in DiscountAmount.
        If Main.selectedProfile.ItemRabattProzChk Then

            If Not line(Main.selectedProfile.ItemRabattProzIdx + inc) Is Nothing Then

                If line(Main.selectedProfile.ItemRabattProzIdx + inc).ToLower = "x" Then
                    item.Discount = DiscValue(100)
                Else

                    Select Case Main.selectedProfile.ItemRabattangabeIn
                        Case Profile.DiscountInput.BetragGesamt
                            item.DiscountAmount = GetDbl(line(Main.selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.BetragProStück
                            item.DiscountAmount = GetDbl(line(Main.selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.ctBetragGesamt
                            item.DiscountAmount = GetDbl(line(Main.selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.ctBetragProStück
                            item.DiscountAmount = GetDbl(line(Main.selectedProfile.ItemRabattProzIdx + inc))
                        Case Profile.DiscountInput.Prozent
                            item.Discount = DiscValue(GetDbl(line(Main.selectedProfile.ItemRabattProzIdx + inc)))
                        Case Else
                    End Select
                End If
            End If
        End If

        ' Special code 1035 appends the tax rate to an item number of exactly RABATT, so rate 19
        ' gives RABATT19. This has to run after the tax step.
        If Main.selectedProfile.SpecialCode.Contains("1035") Then
            If item.ItemNo = "RABATT" Then
                item.ItemNo &= item.Tax
            End If
        End If

#Region "Reinigungstextilien"

        ' Records come in pairs. A record with every FF field empty only stores its name, group
        ' and prices in the class fields and returns Nothing. Each following record that has an FF
        ' value takes that name and group. It also takes the stored prices when _tmpEVKStamm is
        ' True. The state lasts across calls, so the first record of each pair must come first.
        If Main.selectedProfile.SpecialCode.Contains("1035") And Main.selectedProfile.ImportItems Then

            If String.IsNullOrEmpty(item.FF1 & item.FF2 & item.FF3 & item.FF4 & item.FF5 & item.FF6) Then
                _tmpArtikelBezeichnung = item.Name
                _tmpArtikelWarengruppe = item.Warengruppe_kurz
                _tmpEK = item.EKpreisNetto
                _tmpVK = item.Einzelpreis

                If Main.selectedProfile.ItemEKpreisNettoChk Then
                    ' Reads the column just before the EK price column. A value of 1 keeps the
                    ' following records' own prices; any other number copies the stored ones. CDbl
                    ' throws on text that is not numeric.
                    If CDbl(line(Main.selectedProfile.ItemEKpreisNettoIdx + inc - 1)) = 1 Then
                        _tmpEVKStamm = False
                    Else
                        _tmpEVKStamm = True
                    End If
                End If

                Return Nothing
            Else
                item.Name = _tmpArtikelBezeichnung
                item.Warengruppe_kurz = _tmpArtikelWarengruppe

                If _tmpEVKStamm Then
                    item.EKpreisNetto = _tmpEK
                    item.Einzelpreis = _tmpVK
                End If

                If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + inc)) Then
                    ' Appends Gr: and the ItemBeschreibungIdx column straight onto the name. The
                    ' next column follows after / or, when the first column was empty, after a
                    ' comma. Shirt with M and blue gives ShirtGr:M/blue.
                    item.Name &= "Gr:" & line(Main.selectedProfile.ItemBeschreibungIdx + inc)
                End If

                If Not String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + 1 + inc)) Then
                    If String.IsNullOrEmpty(line(Main.selectedProfile.ItemBeschreibungIdx + inc)) Then
                        item.Name &= ", " & line(Main.selectedProfile.ItemBeschreibungIdx + 1 + inc)
                    Else
                        item.Name &= "/" & line(Main.selectedProfile.ItemBeschreibungIdx + 1 + inc)
                    End If
                End If
            End If
        End If

#End Region

        ' With both 1068 and 1065, Stammartikel positions get the begin value added to Desc in
        ' dd.MM.yyyy HH:mm:ss format. Because of AndAlso, a joined date and time that does not
        ' parse falls back to the time column alone.
        If Main.selectedProfile.SpecialCode.Contains("1068") And Main.selectedProfile.SpecialCode.Contains("1065") Then
            If item.PosTyp = PosTyp.Stammartikel Then
                If Main.selectedProfile.OrderLLZeitaus2PositionenChk Then
                    If Main.selectedProfile.OrderLLZeitaus2PositionenDatumChk AndAlso IsDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginDatumIdx + inc) + " " + line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)) Then
                        If Not String.IsNullOrEmpty(item.Desc) Then
                            item.Desc &= vbCrLf
                        End If
                        item.Desc &= CDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginDatumIdx + inc) + " " + line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)).ToString("dd.MM.yyyy HH:mm:ss")
                    ElseIf IsDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)) Then
                        If Not String.IsNullOrEmpty(item.Desc) Then
                            item.Desc &= vbCrLf
                        End If
                        item.Desc &= CDate(line(Main.selectedProfile.OrderLLQtyaus2PositionenBerechnenBeginIdx + inc)).ToString("dd.MM.yyyy HH:mm:ss")
                    End If
                End If
            End If
        End If


        Application.DoEvents()

#Region "HerstellerID für electronische Signatur"

        ' When the license type is 22, the item returned by securpharm.ExtractDMC replaces the
        ' current one.
        If Main.lic.License.LicenseType = 22 Then
            item = securpharm.ExtractDMC(item)
        End If

#End Region

#Region "Pharmapakete"
        If Main.selectedProfile.SpecialCode.Contains("1087") Then
            item = securpharm.ExtractDMC1087(item)
            ' If ExtractDMC1087 leaves Charge empty, the charge is read from column ItemChargeIdx
            ' + 2, without inc.
            If Main.selectedProfile.ItemChargeChk Then
                If String.IsNullOrEmpty(item.Charge) Then
                    Try
                        item.Charge = line(Main.selectedProfile.ItemChargeIdx + 2)
                    Catch ex As Exception
                        item.Charge = String.Empty
                    End Try
                End If
            End If
        End If

#End Region

        If Main.selectedProfile.ItemSteuerEURChk Then
            If Main.selectedProfile.Preisangaben = Profile.preise.Brutto Then
                ' The rate is worked back from the tax amount. With Preisangaben 0 the line total
                ' (price minus discount, times quantity) is taken to include the tax, so the tax
                ' is subtracted to get the base. Multiplying by 20, rounding to one decimal and
                ' multiplying by 5 gives the percent in steps of 0.5. Example: amount 19, price
                ' 119, no discount, quantity 1 gives 19 / 100 = 0.19, then 3.8, then 19. This must
                ' run after price, discount and quantity are final. A tax amount of 0 gives rate 0,
                ' also on a line whose total is 0.
                item.Tax = If(item.TaxAmount = 0, 0, Math.Round(item.TaxAmount / ((item.Einzelpreis - item.DiscountAmount) * item.OrderQuantity - item.TaxAmount) * 20, 1) * 5)
                ' Snaps derived rates near 7 and 19 to exactly those values. With the 0.5 steps
                ' above, this covers 6.5 to 7.5 and 18.5 to 19.5.
                If item.Tax >= 6.5 And item.Tax <= 7.5 Then
                    item.Tax = 7
                End If
                If item.Tax >= 18.5 And item.Tax <= 19.5 Then
                    item.Tax = 19
                End If
                ' The discount amount is taken as gross and converted with the final rate, so
                ' 11.90 at 19 gives 10.
                item.DiscountAmount = item.DiscountAmount / (1 + (item.Tax / 100))
            Else
                ' For net prices the tax amount is divided by the line total as it stands. Amount
                ' 7, price 100, no discount, quantity 1 gives 0.07, times 20 is 1.4, and times 5
                ' is 7.
                item.Tax = If(item.TaxAmount = 0, 0, Math.Round(item.TaxAmount / ((item.Einzelpreis - item.DiscountAmount) * item.OrderQuantity) * 20, 1) * 5)
            End If
        End If
        Return item
    End Function

End Class
