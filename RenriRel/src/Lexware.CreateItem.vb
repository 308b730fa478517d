' Creates one article in the Lexware database from an imported item. It resolves a warehouse id,
' normalizes the tax rate, finds or creates a product group, and makes the Matchcode and article
' number unique. It then inserts the FK_Artikel row with retries and finally adds up to three
' supplier source rows. Both methods work through the shared connection lc, the profile in
' selectedProfile and the version number lexV. Failures are reported through the Message event,
' and most of them also set the shared er flag instead of throwing.
Imports Sap.Data.SQLAnywhere

Partial Public Class Lexware

    ''' <summary>
    ''' Changes the passed item as it goes (Tax, Warengruppe_kurz, Warengruppe, Matchcode and
    ''' ItemNo), so callers see the values that were actually stored. An early Exit Sub on a product
    ''' group failure leaves no article and no supplier rows.
    ''' </summary>
    Public Sub CreateItem(item As IPlugin.Item)
        Dim warengrpNr As Integer
        ' Counts failed insert attempts of the retry loop below.
        Dim counter As Integer = 0
        Dim command As SACommand

        ' A LagerID above 0 wins. Otherwise the warehouse is looked up by name, and if there is
        ' neither, warehouse 1 is used. An unknown name only logs a message and falls back to 1
        ' without setting er. The id is used only for the stock rows written when lexV is 2018 or
        ' later.
        Dim lagerId As Integer
        If item.LagerID > 0 Then
            lagerId = item.LagerID
        ElseIf Not String.IsNullOrEmpty(item.Lager) Then
            ' Single quotes are doubled so the name stays inside the SQL string literal; the same
            ' escaping is used for every literal built in this file.
            If Not lc.CheckExistance("SELECT lId FROM FK_Lager WHERE Name = '" & item.Lager.Replace("'", "''") & "'") Then
                RaiseEvent Message("Lager " & item.Lager & " ist unbekannt, Hauptlager wird verwendet", frmTransferImport.LogIcons.Error)
                lagerId = 1
            Else
                lagerId = CInt(lc.GetValue("SELECT lId FROM FK_Lager WHERE Name = '" & item.Lager.Replace("'", "''") & "'"))
            End If
        Else
            lagerId = 1
        End If

        ' When the item brings its own rate, a value below 1 is read as a fraction and turned into
        ' percent, for example 0.19 becomes 19. When it does not, the profile's standard rate
        ' replaces whatever the item had.
        If selectedProfile.ItemSteuerChk Then
            If item.Tax < 1 Then
                item.Tax = Math.Round(item.Tax * 100, 2)
            End If
        Else
            item.Tax = selectedProfile.Standardsteuer
        End If
        ' In this mode the product group comes from the first two characters of ItemNo.
        ' A shorter ItemNo uses the characters it has. The item is skipped when
        ' no group has that short name.
        If selectedProfile.SpecialCode.Contains("1016") Then
            If lc.CheckExistance("SELECT * FROM FK_Warengruppe WHERE Bezeichnung_kurz = '" & Microsoft.VisualBasic.Left(item.ItemNo, 2).Replace("'", "''") & "'") Then
                ' MIN picks the lowest group number when several groups share the same short name.
                warengrpNr = lc.GetValue("SELECT MIN(WarenGrpNr) FROM FK_Warengruppe WHERE Bezeichnung_kurz = '" & Microsoft.VisualBasic.Left(item.ItemNo, 2).Replace("'", "''") & "'")
            Else
                ' er marks the import as failed; neither the article nor its supplier rows are
                ' written for this item.
                er = True
                RaiseEvent Message("Warengruppe mit Kurzbezeichnung '" & Microsoft.VisualBasic.Left(item.ItemNo, 2) & "' nicht angelegt", frmTransferImport.LogIcons.Error)
                Exit Sub
            End If
        ElseIf selectedProfile.ItemWrGrpkurzChk Or selectedProfile.ItemWrGrpChk Then
            If String.IsNullOrEmpty(item.Warengruppe_kurz) Then
                If Not String.IsNullOrEmpty(item.Warengruppe) Then
                    ' The short name keeps at most the first 20 characters of the long name, for
                    ' example a 25-character name is cut to its first 20.
                    item.Warengruppe_kurz = item.Warengruppe.Substring(0, Math.Min(20, item.Warengruppe.Length))
                Else
                    ' With no names given, the group is named after the rate, for example
                    ' "RenriRel 19%" for Tax 19.
                    item.Warengruppe_kurz = "RenriRel " & CStr(item.Tax) & "%"
                End If
            End If
            ' The long name falls back to the short name, so both are always filled before a group
            ' is looked up or created.
            If String.IsNullOrEmpty(item.Warengruppe) Then
                item.Warengruppe = item.Warengruppe_kurz
            End If
            If lc.CheckExistance("SELECT * FROM FK_Warengruppe WHERE Bezeichnung_kurz = '" & item.Warengruppe_kurz.Replace("'", "''") & "'") Then
                warengrpNr = CInt(lc.GetValue("SELECT MIN(WarenGrpNr) FROM FK_Warengruppe WHERE Bezeichnung_kurz = '" & item.Warengruppe_kurz.Replace("'", "''") & "'"))
                ' This checks the group's current tax rate, taken from the newest tax key valid
                ' now for its domestic account. If it differs from the item's rate, the article
                ' moves to the "RenriRel <rate>%" group so the chosen group does not change the
                ' tax.
                If CDbl(lc.GetValue("SELECT dftProzent FROM BH_STEUERSCHLUESSEL s WHERE lNr = (SELECT FIRST(lSteuer) FROM BH_STEUERAUTOMATIK WHERE lKonto = (SELECT Kontierung_inland FROM FK_Warengruppe w WHERE WarengrpNr = '" & warengrpNr & "') AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC)")) <> item.Tax Then
                    ' The rate group is matched on its full Bezeichnung, not on the short name
                    ' used above.
                    If lc.CheckExistance("SELECT * FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & CStr(item.Tax) & "%'") Then
                        warengrpNr = CInt(lc.GetValue("SELECT MIN(WarenGrpNr) FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & CStr(item.Tax) & "%'"))
                    Else
                        ' CreateClassOfGoods returns -1 when no tax account exists for the rate,
                        ' which aborts the item as in the branches below.
                        warengrpNr = CreateClassOfGoods("RenriRel " & CStr(item.Tax) & "%", "RenriRel " & CStr(item.Tax) & "%", CDbl(CStr(item.Tax)), 0, 0)
                        If warengrpNr = -1 Then
                            er = True
                            RaiseEvent Message("Lexware: kein Steuerkonto für " & CStr(item.Tax) & "% Steuer hinterlegt", frmTransferImport.LogIcons.Error)
                            Exit Sub
                        End If
                    End If
                End If
            Else
                ' No group has this short name yet, so one is created with the item's own names
                ' and rate.
                warengrpNr = CreateClassOfGoods(item.Warengruppe, item.Warengruppe_kurz, CDbl(CStr(item.Tax)), 0, 0)
                If warengrpNr = -1 Then
                    er = True
                    RaiseEvent Message("Lexware: kein Steuerkonto für " & CStr(item.Tax) & "% Steuer hinterlegt", frmTransferImport.LogIcons.Error)
                    Exit Sub
                End If
            End If
        ElseIf lc.CheckExistance("SELECT * FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & CStr(item.Tax) & "%'") Then
            warengrpNr = CInt(lc.GetValue("SELECT MIN(WarenGrpNr) FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & CStr(item.Tax) & "%'"))
        Else
            warengrpNr = CreateClassOfGoods("RenriRel " & CStr(item.Tax) & "%", "RenriRel " & CStr(item.Tax) & "%", CDbl(CStr(item.Tax)), 0, 0)
            If warengrpNr = -1 Then
                er = True
                RaiseEvent Message("Lexware: kein Steuerkonto für " & CStr(item.Tax) & "% Steuer hinterlegt", frmTransferImport.LogIcons.Error)
                Exit Sub
            End If
        End If

        ' The Matchcode gets the suffix -1, -2 and so on until no article uses it. Each try starts
        ' again from the original value, so suffixes don't pile up. For example, with "ABC" and
        ' "ABC-1" taken, the result is "ABC-2".
        Dim matchc As String = item.Matchcode
        Dim linc As Integer = 1

        While lc.CheckExistance("SELECT Matchcode FROM FK_Artikel WHERE Matchcode='" & matchc.Replace("'", "''") & "'")
            matchc = item.Matchcode
            matchc = matchc & "-" & linc
            linc = linc + 1
        End While
        item.Matchcode = matchc

        ' Without an article number, the unique Matchcode becomes the number. linc keeps counting
        ' from the loop above. For example, with Matchcode "ABC-2" and linc 3, an existing
        ' ArtikelNr "ABC-2" leads to "ABC-2-3", so ItemNo and Matchcode can then differ.
        If String.IsNullOrEmpty(item.ItemNo) Then
            While lc.CheckExistance("SELECT ArtikelNr FROM FK_Artikel WHERE ArtikelNr='" & matchc.Replace("'", "''") & "'")
                matchc = item.Matchcode
                matchc = matchc & "-" & linc
                linc = linc + 1
            End While
            item.ItemNo = matchc
        End If
        ' Declared outside the loop so the stock calls after the insert use the SheetNr of the row
        ' that actually went in.
        Dim lSheetNr As Integer
        ' Each pass rebuilds the whole command and reads the highest SheetNr again, so a retry
        ' after a failed insert uses a newly computed number.
        While True
            Dim cb As New LexCommandBuilder
            cb.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
            cb.AddParameter("WarengrpNr", warengrpNr, SADbType.Integer)
            ' The name falls back to the article number when the item has none.
            cb.AddParameter("Bezeichnung", IIf(String.IsNullOrEmpty(item.Name), item.ItemNo, item.Name), SADbType.VarChar)
            cb.AddParameter("Beschreibung", item.Desc, SADbType.VarChar)
            cb.AddParameter("Matchcode", item.Matchcode, SADbType.VarChar)
            ' An empty unit is stored when none is given; otherwise the value returned by
            ' UpdateEinheit is stored.
            cb.AddParameter("Einheit", IIf(item.Einheit Is Nothing, "", UpdateEinheit(item.Einheit)), SADbType.VarChar)
            ' A price factor of 0 or below is replaced by 1.
            cb.AddParameter("Vk_Preisfaktor", IIf(item.PreisPro > 0, item.PreisPro, 1), SADbType.Double)
            cb.AddParameter("Gewicht", Math.Round(item.Weight, ConfigNachkommastellen_Menge), SADbType.Double)
            cb.AddParameter("bStatus_WebShop", 0, SADbType.Integer)
            cb.AddParameter("bPreise_Brutto", 0, SADbType.Integer)
            cb.AddParameter("bStatus_lager", selectedProfile.ItemLagerstatus, SADbType.Integer)
            cb.AddParameter("bMengenstaffel", IIf(item.Staffelpreis_aktiv, 1, 0), SADbType.Integer)
            cb.AddParameter("szUserdefined1", item.FF1, SADbType.VarChar)
            cb.AddParameter("szUserdefined2", item.FF2, SADbType.VarChar)
            cb.AddParameter("szUserdefined3", item.FF3, SADbType.VarChar)
            cb.AddParameter("szUserdefined4", item.FF4, SADbType.VarChar)
            cb.AddParameter("szUserdefined5", item.FF5, SADbType.VarChar)
            cb.AddParameter("szUserdefined6", item.FF6, SADbType.VarChar)
            cb.AddParameter("szKurzbezeichnung", item.ShortDesc, SADbType.VarChar)
            cb.AddParameter("Lagerort", item.Lagerort, SADbType.VarChar)
            cb.AddParameter("System_created", Now, SADbType.DateTime)
            cb.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cb.AddParameter("System_updated", Now, SADbType.DateTime)
            cb.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            cb.AddParameter("szHauptbarcode", item.EAN, SADbType.VarChar)
            ' SheetNr is one above the current maximum, for example 41 gives 42. It also keys the
            ' stock rows written after the insert.
            lSheetNr = lc.GetMax("FK_Artikel", "SheetNr") + 1
            cb.AddParameter("SheetNr", lSheetNr, SADbType.Integer)
            ' Before 2018 the stock and minimum stock live in the article row itself; from 2018 on
            ' they are written separately after the insert, for the chosen warehouse.
            If lexV < 2018 Then
                cb.AddParameter("Menge_bestand", item.StockQuantity, SADbType.Double)
                cb.AddParameter("Menge_minbestand", Math.Round(item.StockQuantityMin, ConfigNachkommastellen_Menge), SADbType.Double)
            End If
            command = cb.InsertCommand("FK_Artikel")
            ' Separates a failed insert, which is retried, from a failure in prices or stock after
            ' the row exists, which is not.
            Dim inserted As Boolean = False
            Try
                lc.ExecuteNonQuery(command)
                inserted = True
                RaiseEvent Message("Artikel " & item.ItemNo & " angelegt", frmTransferImport.LogIcons.Success)
                ' Exceptions from prices or stock also land in the Catch below; they are logged
                ' and not retried.
                UpdateItemPrice(item, False, False)
                RaiseEvent Message("Artikelpreise " & item.ItemNo & " angelegt", frmTransferImport.LogIcons.Success)

                If lexV >= 2018 Then
                    CreateLagerbestand(lSheetNr, item.StockQuantity, lagerId)
                    UpdateMinBestand(lSheetNr, Math.Round(item.StockQuantityMin, ConfigNachkommastellen_Menge))
                End If
                ' The loop is left here only after the insert, the prices and, where used, the
                ' stock have all succeeded.
                Exit While
            Catch ex As Exception
                ' Up to 1000 retries are made: counter runs from 0 to 999 before each retry, and
                ' the 1001st failed insert is logged. Only the last exception's message is
                ' reported; earlier ones are dropped silently.
                If counter < 1000 AndAlso Not inserted Then
                    counter = counter + 1
                Else
                    er = True
                    RaiseEvent Message("Error 1210, Art.-Nr.: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
                    Exit While
                End If
            End Try
        End While
        ' Supplier rows are attempted after the loop however it ended, including after a logged
        ' insert failure.
        CreateArtikelBezugsQ(item)
    End Sub

    ''' <summary>
    ''' Writes up to three supplier source rows, one for each slot where both the supplier number
    ''' and the supplier's article number are filled. A failing slot is logged as error 1221 without
    ''' setting er, and the next slots are still tried.
    ''' </summary>
    Private Sub CreateArtikelBezugsQ(item As IPlugin.Item)
        If Not String.IsNullOrEmpty(item.Lieferantennummer) And Not String.IsNullOrEmpty(item.ItemNoLief) Then
            Dim cbq As New LexCommandBuilder
            cbq.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
            cbq.AddParameter("LieferantenNr", item.Lieferantennummer, SADbType.VarChar)
            cbq.AddParameter("Bezeichnung", item.Name, SADbType.VarChar)
            ' LieferPrio is one above the current highest value for this article. A slot inserted
            ' later therefore ranks after earlier ones, and a skipped slot leaves no gap in the
            ' order.
            cbq.AddParameter("LieferPrio", lc.GetMax("FK_ArtikelBezugsQ", "LieferPrio", "ArtikelNr = '" & item.ItemNo.Replace("'", "''") & "'") + 1, SADbType.Integer)
            cbq.AddParameter("BestellNr", item.ItemNoLief, SADbType.VarChar)
            cbq.AddParameter("Ek_preis_eur", item.EKpreisNetto, SADbType.Double)
            cbq.AddParameter("System_created", Now, SADbType.TimeStamp)
            cbq.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cbq.AddParameter("System_updated", Now, SADbType.TimeStamp)
            cbq.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            ' All three Datanorm fields are set to the fixed value 1 for every row written here.
            cbq.AddParameter("bDatanormArtikel", 1, SADbType.Integer)
            cbq.AddParameter("lDatanormKatalog", 1, SADbType.Integer)
            cbq.AddParameter("lDatanormOptionen", 1, SADbType.Integer)
            Dim command As SACommand = cbq.InsertCommand("FK_ArtikelBezugsQ")
            Try
                lc.ExecuteNonQuery(command)
            Catch ex As Exception
                RaiseEvent Message("Error 1221, BezugsQ: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
            End Try
        End If

        ' Second slot, same rules as the first; its priority counts on from any row the first slot
        ' wrote.
        If Not String.IsNullOrEmpty(item.Lieferantennummer2) And Not String.IsNullOrEmpty(item.ItemNoLief2) Then
            Dim cbq2 As New LexCommandBuilder
            cbq2.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
            cbq2.AddParameter("LieferantenNr", item.Lieferantennummer2, SADbType.VarChar)
            cbq2.AddParameter("Bezeichnung", item.Name, SADbType.VarChar)
            cbq2.AddParameter("LieferPrio", lc.GetMax("FK_ArtikelBezugsQ", "LieferPrio", "ArtikelNr = '" & item.ItemNo.Replace("'", "''") & "'") + 1, SADbType.Integer)
            cbq2.AddParameter("BestellNr", item.ItemNoLief2, SADbType.VarChar)
            cbq2.AddParameter("Ek_preis_eur", item.EKpreisNetto2, SADbType.Double)
            cbq2.AddParameter("System_created", Now, SADbType.TimeStamp)
            cbq2.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cbq2.AddParameter("System_updated", Now, SADbType.TimeStamp)
            cbq2.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            cbq2.AddParameter("bDatanormArtikel", 1, SADbType.Integer)
            cbq2.AddParameter("lDatanormKatalog", 1, SADbType.Integer)
            cbq2.AddParameter("lDatanormOptionen", 1, SADbType.Integer)
            Dim command2 As SACommand = cbq2.InsertCommand("FK_ArtikelBezugsQ")
            Try
                lc.ExecuteNonQuery(command2)
            Catch ex As Exception
                RaiseEvent Message("Error 1221, BezugsQ: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
            End Try
        End If

        ' Third slot, same rules; its priority follows the rows written for the earlier slots.
        If Not String.IsNullOrEmpty(item.Lieferantennummer3) And Not String.IsNullOrEmpty(item.ItemNoLief3) Then
            Dim cbq3 As New LexCommandBuilder
            cbq3.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
            cbq3.AddParameter("LieferantenNr", item.Lieferantennummer3, SADbType.VarChar)
            cbq3.AddParameter("Bezeichnung", item.Name, SADbType.VarChar)
            cbq3.AddParameter("LieferPrio", lc.GetMax("FK_ArtikelBezugsQ", "LieferPrio", "ArtikelNr = '" & item.ItemNo.Replace("'", "''") & "'") + 1, SADbType.Integer)
            cbq3.AddParameter("BestellNr", item.ItemNoLief3, SADbType.VarChar)
            cbq3.AddParameter("Ek_preis_eur", item.EKpreisNetto3, SADbType.Double)
            cbq3.AddParameter("System_created", Now, SADbType.TimeStamp)
            cbq3.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cbq3.AddParameter("System_updated", Now, SADbType.TimeStamp)
            cbq3.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            cbq3.AddParameter("bDatanormArtikel", 1, SADbType.Integer)
            cbq3.AddParameter("lDatanormKatalog", 1, SADbType.Integer)
            cbq3.AddParameter("lDatanormOptionen", 1, SADbType.Integer)
            Dim command3 As SACommand = cbq3.InsertCommand("FK_ArtikelBezugsQ")
            Try
                lc.ExecuteNonQuery(command3)
            Catch ex As Exception
                RaiseEvent Message("Error 1221, BezugsQ: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
            End Try
        End If
    End Sub
End Class
