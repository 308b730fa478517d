' Adds positions to an order or other document held in FK_AuftragPos, identified by document
' number and document kind. AddManualOrderItem first normalises the tax rate and then hands wage
' positions to AddLohnOrderItem and zero-quantity or text positions to AddTextOrderItem. For
' article positions it computes net and gross prices and picks a goods group and revenue account
' before inserting the row itself. Both insert paths number the row from the current maxima in the
' table and rebuild the whole command on each failed insert. After 1000 retries they log an error
' and set the shared er flag; the connection lc, selectedProfile and the Config settings are
' shared class state.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports Microsoft.SqlServer.Server
Imports Renci.SshNet
Imports RestSharp
Imports RenriRel.HelperW
Imports RenriRel.Utilities
Imports RenriRel.xml
Imports Sap.Data.SQLAnywhere
Imports RestSharp.Extensions

Partial Public Class Lexware

#Region "Position hinzufügen"


    ''' <summary>
    ''' Inserts a text-only position (PosTyp 2) with no prices and returns 0 whether or not the
    ''' insert succeeded. Callers learn of failure only through the er flag and the logged message.
    ''' </summary>
    Public Function AddTextOrderItem(ByVal appNo As String, ByVal orderItem As IPlugin.Item, ByVal serialNo As Integer, ByVal appType As Type) As Integer
        Dim retry As Integer = 0
        ' The loop ends only through Exit While. Each pass builds a fresh command, so LfdNr, PosNr
        ' and LNr are queried again after a failed insert, for example when another row has
        ' meanwhile taken the same number.
        While 1
            Dim DbCmd As LexCommandBuilder = New LexCommandBuilder
            DbCmd.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
            DbCmd.AddParameter("AuftragsKennung", appType, SADbType.Integer)
            DbCmd.AddParameter("PosTyp", 2, SADbType.Integer)
            ' LfdNr is one above the highest running number of this document, so the first
            ' position gets 1. PosNr starts from -1 and so begins at 0. For example, with existing
            ' LfdNr 1..3 and PosNr 0..2, the new row gets 4 and 3. Quotes in appNo are doubled
            ' before it is placed in the SQL text.
            DbCmd.AddParameter("LfdNr", lc.GetValue("SELECT ifnull(MAX(LfdNr),0,MAX(LfdNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
            DbCmd.AddParameter("PosNr", lc.GetValue("SELECT ifnull(MAX(PosNr),-1,MAX(PosNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
            ' A Name of Nothing compares equal to "" in Visual Basic, so a missing Name also falls
            ' back to Desc.
            If orderItem.Name <> "" Then
                DbCmd.AddParameter("PosText", orderItem.Name, SADbType.VarChar)
            Else
                DbCmd.AddParameter("PosText", orderItem.Desc, SADbType.VarChar)
            End If

            DbCmd.AddParameter("Artikel_Preisfaktor", 1, SADbType.Double)
            DbCmd.AddParameter("Version", "83886098", SADbType.Integer)
            ' LNr is the maximum across the whole table, not per document, so it is one above
            ' every row present at query time.
            DbCmd.AddParameter("LNr", lc.GetMax("FK_AuftragPos", "LNr") + 1, SADbType.Integer)
            Dim icmd As SACommand = DbCmd.InsertCommand("FK_AuftragPos")
            Try
                lc.ExecuteNonQuery(icmd)
                RaiseEvent Message("Textposition hinzugefügt", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                ' A failed insert is retried up to 1000 times, which makes 1001 attempts in all.
                ' There is no delay between attempts.
                If retry < 1000 Then
                    retry += 1
                Else
                    RaiseEvent Message("Error 1240, Hinzufügen Textposition " & ex.Message, frmTransferImport.LogIcons.Error)
                    ' er tells the rest of the import that something failed. The method still
                    ' leaves the loop normally and returns 0.
                    er = True
                    Exit While
                End If
                Continue While
            End Try
            Exit While
        End While

        Return 0
    End Function

    ''' <summary>
    ''' Adds one position of any kind. Wage and text positions are delegated and return their
    ''' delegate's result. Article positions are inserted here and always return 1, even when every
    ''' insert attempt failed. orderItem.Tax, orderItem.ItemNo, orderItem.TaxAmount and
    ''' ShippingAddress.Geozone may be changed on the caller's objects.
    ''' </summary>
    Public Function AddManualOrderItem(ByVal appNo As String, ByVal Order As IPlugin.Order, ByVal orderItem As IPlugin.Item, ByVal serialNo As Integer, ByVal appType As Type, ByVal ShippingAddress As IPlugin.Address) As Integer

        Dim EK As Double
        Dim EinzelpreisNet As Double
        Dim EinzelpreisGross As Double
        Dim RowTotalnetto As Double
        Dim RowTotalGross As Double
        Dim warengruppennummer As Integer

        Dim KontoNummer As String = "0"

        Dim RowUstBetrag As Double
        Dim icmd As SACommand
        ' The flag is read from the order header. Any value above 0 forces tax to zero. The values
        ' 1 and 2 later select special booking accounts, and 0 selects the account by geozone.
        Dim bKonterungUmkehr_13b As Integer = lc.GetValue("SELECT bKontierungUmkehr_13b FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'")
        Dim retry As Integer = 0

        ' A rate below 1 is taken as a fraction, so 0.19 becomes 19. All later formulas divide by
        ' 100 and expect percent.
        If orderItem.Tax < 1 Then
            orderItem.Tax = orderItem.Tax * 100
        End If
            ' Orders marked as free of VAT, or booked with reverse charge, get 0%. Otherwise,
            ' unless the profile takes the tax from the item, the profile's standard rate replaces
            ' the item's rate.
            If lc.GetValue("SELECT bKonditionen_keine_ust FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'") = 1 Or bKonterungUmkehr_13b > 0 Then
                orderItem.Tax = 0
            Else
                If Not (selectedProfile.ItemSteuerChk Or selectedProfile.ItemSteuerEURChk) Then
                    orderItem.Tax = selectedProfile.Standardsteuer
                End If
            End If

            ' The tax adjustments above happen before this dispatch, but only the article path
            ' below uses the rate.
            If orderItem.PosTyp = IPlugin.PosTyp.Lohnleistungen Then
                Return AddLohnOrderItem(appNo, Order, orderItem, serialNo, appType, ShippingAddress)
            ElseIf (orderItem.OrderQuantity = 0) Or (orderItem.PosTyp = IPlugin.PosTyp.Textposition) Then
                Return AddTextOrderItem(appNo, orderItem, serialNo, appType)
            Else

                ' An empty item number is looked up by matchcode in the article table, and the
                ' result is written back to orderItem.
                If String.IsNullOrEmpty(orderItem.ItemNo) Then
                    'We need to fetch the item no from DB
                    orderItem.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE Matchcode='" & Replace(orderItem.Matchcode, "'", "''") & "'")
                End If

                ' EK is the purchase price from the supplier source table, or 0 when the article
                ' has none. It is stored later as the position's cost price.
                If lc.CheckExistance("SELECT Ek_preis_eur FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'") Then
                    EK = lc.GetValue("SELECT Ek_preis_eur FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(orderItem.ItemNo, "'", "''") & "'")
                Else
                    EK = 0
                End If

                ' In gross mode, Einzelpreis already includes tax and Discount is a fraction.
                ' Example: price 119, tax 19, quantity 2, discount 0.1 gives a net unit price of
                ' 100, a gross total of 119·2·0.9 = 214.2 and a net total of 214.2/1.19 = 180.
                Select Case selectedProfile.Preisangaben

                    Case Profile.preise.brutto
                        EinzelpreisNet = Math.Round((orderItem.Einzelpreis / (1 + (orderItem.Tax / 100))), ConfigNachkommastellen_Preis)
                        EinzelpreisGross = orderItem.Einzelpreis
                        RowTotalGross = Math.Round((EinzelpreisGross * orderItem.OrderQuantity * (1 - orderItem.Discount)), 2)
                        RowTotalnetto = Math.Round((orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount)) / (1 + (orderItem.Tax / 100)), 2)
                End Select

                ' In net mode, the gross total is the net total rounded to 2 places and then
                ' multiplied by the tax factor; it is rounded only when stored. Example: 100 net,
                ' 19%, quantity 2 gives 200 net and 238 gross. If the profile uses neither mode,
                ' all price variables stay 0.
                If selectedProfile.Preisangaben = Profile.preise.netto Then
                    EinzelpreisNet = orderItem.Einzelpreis
                    EinzelpreisGross = Math.Round(orderItem.Einzelpreis * (1 + (orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
                    RowTotalnetto = Math.Round(orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount), ConfigNachkommastellen_Preis)
                    If ConfigUseNetto Then
                        RowTotalGross = Math.Round((orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount)), 2) * (1 + (orderItem.Tax / 100))
                    Else
                        RowTotalGross = Math.Round((orderItem.Einzelpreis * orderItem.OrderQuantity * (1 - orderItem.Discount)), 2) * (1 + (orderItem.Tax / 100))
                    End If

                End If
                ' A tax amount delivered with the item is kept. Only 0 is replaced by gross minus
                ' net, so 238 − 200 gives 38. RowUstBetrag, in contrast, is always derived from
                ' the computed totals.
                If orderItem.TaxAmount = 0 Then
                    orderItem.TaxAmount = Math.Round(RowTotalGross - RowTotalnetto, 2)
                End If
                RowUstBetrag = RowTotalGross - RowTotalnetto

                'add manual order item

                While 1
                    Dim DbCmd As LexCommandBuilder = New LexCommandBuilder
                    DbCmd.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
                    DbCmd.AddParameter("AuftragsKennung", appType, SADbType.Integer)
                    ' Only an alternative position in a document of kind AG gets PosTyp 11. Every
                    ' other article position gets 1.
                    If appType = Type.AG And orderItem.PosTyp = IPlugin.PosTyp.Alternativposition Then
                        DbCmd.AddParameter("PosTyp", 11, SADbType.Integer)
                    Else
                        DbCmd.AddParameter("PosTyp", 1, SADbType.Integer)
                    End If
                    DbCmd.AddParameter("LfdNr", lc.GetValue("SELECT ifnull(MAX(LfdNr),0,MAX(LfdNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
                    DbCmd.AddParameter("PosNr", lc.GetValue("SELECT ifnull(MAX(PosNr),-1,MAX(PosNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
                    DbCmd.AddParameter("ArtikelNr", orderItem.ItemNo, SADbType.VarChar)
                    ' The text lists the item number, description and name, one per
                    ' CRLF-terminated line. A part already contained in the text is skipped.
                    ' Example: ItemNo "A1", Desc "Chair", Name "Chair" gives "A1" and "Chair" on
                    ' two lines.
                    Dim posText As String = ""
                    If Not String.IsNullOrEmpty(orderItem.ItemNo) Then
                        posText &= orderItem.ItemNo & Chr(13) & Chr(10)
                    End If
                    If Not String.IsNullOrEmpty(orderItem.Desc) Then
                        If Not posText.Contains(orderItem.Desc) Then
                            posText &= orderItem.Desc & Chr(13) & Chr(10)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(orderItem.Name) Then
                        If Not posText.Contains(orderItem.Name) Then
                            posText &= orderItem.Name & Chr(13) & Chr(10)
                        End If
                    End If
                    DbCmd.AddParameter("PosText", posText, SADbType.VarChar)
                    DbCmd.AddParameter("Artikel_Matchcode", "", SADbType.VarChar)

                    ' For One-Stop-Shop deliveries, the tax group comes from the country code and
                    ' rate, and the goods group is 0. warengruppennummer then keeps its initial 0,
                    ' so the account lookups below query WarengrpNr 0.
                    If ConfigOSS And ShippingAddress.isOSS Then
                        DbCmd.AddParameter("OneStopShopSteuergruppeId", GetOSSSteuerID(ShippingAddress.CountryISOCode2, orderItem.Tax), SADbType.Integer)
                        DbCmd.AddParameter("OneStopShopKategorieId", 1, SADbType.Integer)
                        DbCmd.AddParameter("WarengrpNr", 0, SADbType.VarChar)
                    Else
                        ' There is one goods group per tax rate, labelled like "RenriRel 19%",
                        ' created on first use. If several groups share the label, the lowest
                        ' number is taken. The rate text follows the current culture, so 7.5 may
                        ' appear as "7,5".
                        If Not lc.CheckExistance("SELECT * FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & orderItem.Tax.ToString & "%'") Then
                            ' The group is created with the same label for both of its text fields
                            ' and with the item's rate. Its new number is used directly for the
                            ' account lookups below.
                            warengruppennummer = CreateClassOfGoods("RenriRel " & orderItem.Tax.ToString & "%", "RenriRel " & orderItem.Tax.ToString & "%", orderItem.Tax, 0, 0)
                        Else
                            warengruppennummer = lc.GetValue("SELECT MIN(WarengrpNr) FROM FK_Warengruppe WHERE Bezeichnung='RenriRel " & orderItem.Tax.ToString & "%'")
                        End If

                        DbCmd.AddParameter("WarengrpNr", warengruppennummer, SADbType.VarChar)
                    End If

                    ' For these purchase-side kinds, Order.CustomerID is treated as a supplier
                    ' number. The supplier's country and its taxable flag overwrite the caller's
                    ' ShippingAddress.Geozone. If no supplier row is found, the geozone stays as
                    ' delivered.
                    If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                        Dim supplier As DataRow = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(Order.CustomerID, "'", "''") & "'")
                        If Not supplier Is Nothing Then
                            If Main.isEU(supplier("Anschrift_Land")) Then
                                If supplier("bKontierung_Umsaetze_Steuerbar") = 1 Then
                                    ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                                Else
                                    ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                                End If
                            Else
                                ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                            End If
                        End If
                    End If

                    ' With 0, the account column depends on the geozone and on purchase versus
                    ' sales kind. 1 and 2 use fixed columns of the goods group. Any other flag
                    ' value or geozone leaves KontoNummer at its initial "0", or at the value from
                    ' an earlier pass of the loop.
                    Select Case bKonterungUmkehr_13b
                        Case 0
                            Select Case ShippingAddress.Geozone
                                Case IPlugin.GeoZoneType.Inland
                                    If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                                        KontoNummer = lc.GetValue("SELECT lKontierungWE_inland FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    Else
                                        KontoNummer = lc.GetValue("SELECT Kontierung_inland FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    End If
                                Case IPlugin.GeoZoneType.Ausland
                                    If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                                        KontoNummer = lc.GetValue("SELECT lKontierungWE_ausland FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    Else
                                        KontoNummer = lc.GetValue("SELECT Kontierung_ausland FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    End If
                                Case IPlugin.GeoZoneType.AuslandEGsteuerfrei
                                    If appType = Type.B Or appType = Type.BA Or appType = Type.ER Or appType = Type.WE Or appType = Type.LG Or appType = Type.GT Then
                                        KontoNummer = lc.GetValue("SELECT lKontierungWE_EG_steuerfrei FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    Else
                                        KontoNummer = lc.GetValue("SELECT Kontierung_EG_steuerfrei FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                                    End If
                            End Select
                        Case 1
                            KontoNummer = lc.GetValue("SELECT lKontierung_Bau FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)
                        Case 2
                            KontoNummer = lc.GetValue("SELECT lKontierung_EG13b FROM FK_Warengruppe WHERE WarengrpNr=" & warengruppennummer)


                    End Select
                    ' The account found above is passed through UpdErloesKonto together with the
                    ' shipping address before it is stored.
                    DbCmd.AddParameter("ErloesKonto", UpdErloesKonto(KontoNummer, ShippingAddress, False), SADbType.VarChar)
                    ' IIf evaluates both of its branches, so UpdateEinheit is called even when
                    ' Einheit is Nothing. The result is then discarded in favour of "Stück".
                    DbCmd.AddParameter("Artikel_Einheit", IIf(orderItem.Einheit Is Nothing, "Stück", UpdateEinheit(orderItem.Einheit)), SADbType.VarChar)
                    ' Zero quantities were routed to text positions, so this branch skips only
                    ' negative quantities, which get no weight parameter. An exception while
                    ' reading Weight stores 0 instead.
                    Try
                        If orderItem.OrderQuantity > 0 Then
                            DbCmd.AddParameter("Artikel_kg_Einheit", orderItem.Weight, SADbType.Double)
                        End If
                    Catch

                        DbCmd.AddParameter("Artikel_kg_Einheit", 0, SADbType.Double)
                    End Try
                    DbCmd.AddParameter("Artikel_Menge", orderItem.OrderQuantity, SADbType.Double)
                    ' For article positions the price factor is the quantity, whereas text
                    ' positions store 1.
                    DbCmd.AddParameter("Artikel_Preisfaktor", orderItem.OrderQuantity, SADbType.Double)
                    DbCmd.AddParameter("Version", "83886098", SADbType.Integer)
                    ' The stored unit price follows ConfigUseNetto, independently of whether the
                    ' profile delivers net or gross prices.
                    If ConfigUseNetto Then
                        DbCmd.AddParameter("Summen_preis", Math.Round(EinzelpreisNet, ConfigNachkommastellen_Preis), SADbType.Double)
                    Else
                        DbCmd.AddParameter("Summen_preis", Math.Round(EinzelpreisGross, ConfigNachkommastellen_Preis), SADbType.Double)
                    End If
                    ' A positive row total supplied by the source overrides the computed net total
                    ' here only. The values stored after order discount below still use the
                    ' computed figures.
                    If orderItem.RowTotal > 0 Then
                        DbCmd.AddParameter("Summen_netto", orderItem.RowTotal, SADbType.Double)
                    Else
                        DbCmd.AddParameter("Summen_netto", Math.Round(RowTotalnetto, 2), SADbType.Double)
                    End If
                    DbCmd.AddParameter("Summen_brutto", Math.Round(RowTotalGross, 2), SADbType.Double)
                    ' After the normalisation at the top, the rate is normally already in percent.
                    ' This check changes nothing unless the rate is still below 1, and a rate of 0
                    ' stays 0.
                    If orderItem.Tax < 1 Then
                        orderItem.Tax = orderItem.Tax * 100
                    End If
                    DbCmd.AddParameter("Summen_ust_proz", orderItem.Tax, SADbType.Double)

                    DbCmd.AddParameter("Summen_ust_gesamt", Math.Round(orderItem.TaxAmount, 2), SADbType.Double)
                    ' Timestamps are passed as text with milliseconds. Creation and update times
                    ' both come from Now at this point.
                    DbCmd.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
                    DbCmd.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
                    DbCmd.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
                    DbCmd.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
                    DbCmd.AddParameter("Summen_ust_nach_Aufrab", Math.Round(RowUstBetrag, 2), SADbType.Double)
                    DbCmd.AddParameter("Summen_netto_nach_Aufrab", Math.Round(RowTotalnetto, 2), SADbType.Double)
                    DbCmd.AddParameter("Summen_brutto_nach_Aufrab", Math.Round(RowTotalGross, 2), SADbType.Double)
                    DbCmd.AddParameter("Summen_rabatt", orderItem.DiscountAmount, SADbType.Double)
                    ' Discount is held as a fraction, so 0.1 is stored as 10 percent.
                    DbCmd.AddParameter("Summen_rabatt_proz", orderItem.Discount * 100, SADbType.Double)
                    DbCmd.AddParameter("bMitAuftragsrabatt", 1, SADbType.Double)
                    DbCmd.AddParameter("fPreisManuell", 0, SADbType.Integer)
                    DbCmd.AddParameter("lPreisArt", 1, SADbType.Integer)
                    DbCmd.AddParameter("lPreisID", 0, SADbType.Integer)
                    ' szPosNr is the display number chosen by the caller, separate from the PosNr
                    ' computed above.
                    DbCmd.AddParameter("szPosNr", serialNo, SADbType.VarChar)
                    DbCmd.AddParameter("fRabattWarnung", 1, SADbType.Integer)
                    DbCmd.AddParameter("szArtikel_Kurzbezeichnung", orderItem.Name, SADbType.VarChar)
                    DbCmd.AddParameter("dftArtikelpreisNetto", Math.Round(EinzelpreisNet, ConfigNachkommastellen_Preis), SADbType.Double)
                    DbCmd.AddParameter("dftArtikelpreisBrutto", Math.Round(EinzelpreisGross, ConfigNachkommastellen_Preis), SADbType.Double)
                    DbCmd.AddParameter("dftArtikel_Selbstkosten", EK, SADbType.Double) 'EK
                    DbCmd.AddParameter("lStdLeistungID", 0, SADbType.Integer)
                    DbCmd.AddParameter("lVerweis_LNrAB", 0, SADbType.Integer)
                    ' LNr is taken again as the table-wide maximum plus one on every pass, like in
                    ' the text-position path.
                    DbCmd.AddParameter("LNr", lc.GetMax("FK_AuftragPos", "LNr") + 1, SADbType.Integer)
                    'Auftragsnummer eintragen
                    'Auftragsposition eintragen

                    icmd = DbCmd.InsertCommand("FK_AuftragPos")
                    Try
                        lc.ExecuteNonQuery(icmd)
                        RaiseEvent Message("manuelle Position hinzugefügt", frmTransferImport.LogIcons.Success)
                    Catch ex As Exception
                        ' As for text positions, the insert is retried up to 1000 times. Each
                        ' retry recomputes the goods group, account and numbering, and with a
                        ' supplier document it re-reads the supplier row.
                        If retry < 1000 Then
                            retry += 1
                        Else
                            RaiseEvent Message("Error 1222, Hinzufügen manuelle Position " & ex.Message, frmTransferImport.LogIcons.Error)
                            ' Setting er is the only failure signal, since the method still
                            ' returns 1.
                            er = True
                            Exit While
                        End If
                        Continue While
                    End Try
                    Exit While
                End While
            End If


            Return 1
    End Function

#End Region


End Class
