' Writes item prices and extra-charge order positions into tables reached through the
' Sap.Data.SQLAnywhere client. UpdateItemPrice first sets purchase prices on up to three supplier
' rows. It then clears and rebuilds the sales price matrix for three price groups by four quantity
' tiers, and creates missing quantity tier rows along the way. UpdateEinheit makes sure a unit
' text exists, adding it under the next free number. AddPerk finds or creates an extra-charge
' record, picks its revenue account from the order's reverse-charge flag, the geozone and the
' document type, and inserts it as an order position, retrying with fresh sequence numbers when
' the insert fails.
Imports Sap.Data.SQLAnywhere
Imports LexCom
Imports EasyAuftrag.Util
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports LexCom.JsonObjects
Imports LexLicUpd
Imports System.Type

Partial Public Class Lexware

    ''' <summary>
    ''' When update_complete is set, every price matrix row of the item is deleted, including rows
    ''' of groups that are not imported and so never rewritten. update_EK_only stops the method
    ''' after the purchase-price step, but only in the ItemUpdateItemEKPrice branch and only when no
    ''' exception was raised before the Exit Sub.
    ''' </summary>
    Public Sub UpdateItemPrice(item As IPlugin.Item, Optional update_complete As Boolean = False, Optional update_EK_only As Boolean = False)
        Dim cmd As SACommand
        Dim lCmd As LexCommandBuilder

        Dim price As Double
        Dim allegruppen As String

        ' Preisgruppen mit Alle Preisgruppen 1,2,3 Import
        allegruppen = ""
        If selectedProfile.Preisgruppe1Import Then
            If Not String.IsNullOrEmpty(allegruppen) Then
                allegruppen = allegruppen + ","
            End If
            allegruppen = allegruppen + "'1'"
        End If
        If selectedProfile.Preisgruppe2Import Then
            If Not String.IsNullOrEmpty(allegruppen) Then
                allegruppen = allegruppen + ","
            End If
            allegruppen = allegruppen + "'2'"
        End If
        If selectedProfile.Preisgruppe3Import Then
            If Not String.IsNullOrEmpty(allegruppen) Then
                allegruppen = allegruppen + ","
            End If
            allegruppen = allegruppen + "'3'"
        End If

        ReadConfig()

        Try
            ' In this branch the row is matched on article and order number without the supplier
            ' number, and update_EK_only has no effect, so the matrix is always rebuilt
            ' afterwards. The comma replacement turns a culture-formatted 12,5 into 12.5 for the
            ' SQL text.
            If selectedProfile.SpecialCode.Contains("1035") Then
                lc.ExecuteNonQuery("UPDATE FK_ArtikelBezugsQ SET Ek_preis_eur = '" & item.EKpreisNetto.ToString.Replace(",", ".") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND BestellNr = '" & Replace(item.ItemNoLief, "'", "''") & "'")
            Else
                ' Each of the three supplier slots is written only when its order number is
                ' non-empty, using that slot's own price and supplier number.
                If selectedProfile.ItemUpdateItemEKPrice Then
                    If Not String.IsNullOrEmpty(item.ItemNoLief) Then
                        lc.ExecuteNonQuery("UPDATE FK_ArtikelBezugsQ SET Ek_preis_eur = '" & item.EKpreisNetto.ToString.Replace(",", ".") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer, "'", "''") & "' AND BestellNr = '" & Replace(item.ItemNoLief, "'", "''") & "'")
                    End If
                    If Not String.IsNullOrEmpty(item.ItemNoLief2) Then
                        lc.ExecuteNonQuery("UPDATE FK_ArtikelBezugsQ SET Ek_preis_eur = '" & item.EKpreisNetto2.ToString.Replace(",", ".") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer2, "'", "''") & "' AND BestellNr = '" & Replace(item.ItemNoLief2, "'", "''") & "'")
                    End If
                    If Not String.IsNullOrEmpty(item.ItemNoLief3) Then
                        lc.ExecuteNonQuery("UPDATE FK_ArtikelBezugsQ SET Ek_preis_eur = '" & item.EKpreisNetto3.ToString.Replace(",", ".") & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "' AND LieferantenNr = '" & Replace(item.Lieferantennummer3, "'", "''") & "' AND BestellNr = '" & Replace(item.ItemNoLief3, "'", "''") & "'")
                    End If
                    ' Skips the whole price matrix rebuild; if one of the updates above throws,
                    ' this line is not reached and the matrix is still rebuilt.
                    If update_EK_only Then
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent Message("Error BezQ Preise, Art.-Nr.: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
        End Try

        ' The inserts below do not check for existing rows, so the matching rows are deleted here
        ' first.
        If update_complete Then
            lc.ExecuteNonQuery("DELETE FROM FK_Preismatrix WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") & "'")
        ElseIf Not String.IsNullOrEmpty(allegruppen) Then
            lc.ExecuteNonQuery("DELETE FROM FK_Preismatrix WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") & "' AND PreisgrpNr IN (" & allegruppen & ")")
        End If

        ' Outer loop over price groups 1 to 3. Groups 2 and 3 fall back to Einzelpreis when their
        ' own price is zero or negative, for example Einzelpreis 10 and Einzelpreis2 0 give group
        ' 2 the price 10.
        For k As Integer = 1 To 3
            price = item.Einzelpreis
            Select Case k
                Case 2
                    price = IIf(item.Einzelpreis2 > 0, item.Einzelpreis2, item.Einzelpreis)
                Case 3
                    price = IIf(item.Einzelpreis3 > 0, item.Einzelpreis3, item.Einzelpreis)
            End Select
            ' For a group that is not imported, only the local price is zeroed; nothing for that
            ' group is written, because all writes sit in the Else branch.
            If Not selectedProfile.Preisgruppe1Import And k = 1 Then
                price = 0
            ElseIf Not selectedProfile.Preisgruppe2Import And k = 2 Then
                price = 0
            ElseIf Not selectedProfile.Preisgruppe3Import And k = 3 Then
                price = 0
            Else

                ' Inner loop over quantity tiers 1 to 4, giving up to twelve matrix rows per item.
                For i As Integer = 1 To 4
                    ' Missing quantity rows are inserted only during the pass for group 1, so if
                    ' group 1 is not imported, missing rows are never created here. Tier 1 always
                    ' gets quantity 0 and tiers 2 to 4 take their quantities from Staffelpreise.
                    If k = 1 And (Not (lc.CheckExistance("SELECT * FROM FK_Menge WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") &
                       "' AND MengenNr='" & i & "'"))) Then

                        lCmd = New LexCommandBuilder
                        lCmd.AddParameter("MengenNr", i, SADbType.Integer)
                        lCmd.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
                        Select Case i
                            Case 1
                                lCmd.AddParameter("Menge", 0, SADbType.Integer)
                            Case 2
                                lCmd.AddParameter("Menge", item.Staffelpreise.Menge2, SADbType.Double)
                            Case 3
                                lCmd.AddParameter("Menge", item.Staffelpreise.Menge3, SADbType.Double)
                            Case 4
                                lCmd.AddParameter("Menge", item.Staffelpreise.Menge4, SADbType.Double)
                        End Select

                        lCmd.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
                        lCmd.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)

                        cmd = lCmd.InsertCommand("FK_Menge")
                        lc.ExecuteNonQuery(cmd)

                    Else
                        Try

                            ' Existing rows and every pass for groups 2 and 3 land here. The
                            ' quantity is rewritten only when graduated prices are active, and
                            ' never for tier 1, because the Select has no case for it.
                            If item.Staffelpreis_aktiv = True Then
                                Select Case i
                                    Case 2
                                        lc.ExecuteNonQuery("UPDATE FK_Menge SET Menge = '" & item.Staffelpreise.Menge2.ToString.Replace(",", ".") & "' WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") & "' AND MengenNr='" & i & "'")
                                    Case 3
                                        lc.ExecuteNonQuery("UPDATE FK_Menge SET Menge = '" & item.Staffelpreise.Menge3.ToString.Replace(",", ".") & "' WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") & "' AND MengenNr='" & i & "'")
                                    Case 4
                                        lc.ExecuteNonQuery("UPDATE FK_Menge SET Menge = '" & item.Staffelpreise.Menge4.ToString.Replace(",", ".") & "' WHERE ArtikelNr='" & Replace(item.ItemNo, "'", "''") & "' AND MengenNr='" & i & "'")
                                End Select

                            End If

                        Catch ex As Exception
                            RaiseEvent Message("Error Mengen, Art.-Nr.: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
                        End Try

                    End If

                    ' Now create a record in Preismatrix -table
                    lCmd = New LexCommandBuilder
                    lCmd.AddParameter("ArtikelNr", item.ItemNo, SADbType.VarChar)
                    lCmd.AddParameter("MengeNr", i, SADbType.Integer)
                    lCmd.AddParameter("PreisgrpNr", k, SADbType.Integer)

                    ' With graduated prices active, tiers 2 to 4 take the same tier price in every
                    ' group, and only tier 1 keeps the group price. Otherwise all four tiers share
                    ' the group price. The price is reset at the top of each group pass, so a tier
                    ' price does not carry into the next group.
                    If item.Staffelpreis_aktiv = True Then
                        Select Case i
                            Case 2
                                price = item.Staffelpreise.Preis2
                            Case 3
                                price = item.Staffelpreise.Preis3
                            Case 4
                                price = item.Staffelpreise.Preis4
                        End Select
                    End If

                    ' Converts between the profile's price basis and the stored basis. For
                    ' example, a gross 119 at Tax 19 with ConfigUseNetto is stored as 100, and a
                    ' net 100 without ConfigUseNetto is stored as 119. If Preisangaben matches
                    ' neither case, no VK_preis_eur parameter is added.
                    If ConfigUseNetto Then
                        Select Case selectedProfile.Preisangaben
                            Case profile.preise.Brutto
                                lCmd.AddParameter("VK_preis_eur", Math.Round(price / (1 + (item.Tax / 100)), ConfigNachkommastellen_Preis), SADbType.Double)
                            Case profile.preise.netto
                                lCmd.AddParameter("VK_preis_eur", Math.Round(price, ConfigNachkommastellen_Preis), SADbType.Double)
                        End Select
                    Else
                        Select Case selectedProfile.Preisangaben
                            Case profile.preise.Brutto
                                lCmd.AddParameter("VK_preis_eur", Math.Round(price, ConfigNachkommastellen_Preis), SADbType.Double)
                            Case profile.preise.netto
                                lCmd.AddParameter("VK_preis_eur", Math.Round(price * (1 + (item.Tax / 100)), ConfigNachkommastellen_Preis), SADbType.Double)
                        End Select
                    End If
                    cmd = lCmd.InsertCommand("FK_Preismatrix")
                    ' A failed insert is logged and the loop moves on to the next tier, which also
                    ' skips the date mark below for that tier.
                    Try
                        lc.ExecuteNonQuery(cmd)
                    Catch ex As Exception
                        RaiseEvent Message("Error 1211, Preise Art.-Nr.: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
                        Continue For
                    End Try

                    ' Letzter Preisimport-Termin aktualisieren
                    If lic.License.LicenseType = 21 Then
                        Try
                            lc.ExecuteNonQuery("UPDATE FK_Artikel SET szUserdefined3 = '" & Now.Date & "' WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'")
                        Catch ex As Exception
                            RaiseEvent Message("Error 21 Mark, Art.-Nr.: " & item.ItemNo & " " & ex.Message, frmTransferImport.LogIcons.Error)
                        End Try
                    End If

                Next

            End If

        Next


    End Sub


    ''' <summary>
    ''' Returns the unit text unchanged, or an empty string for Nothing, after making sure a row
    ''' with exactly that text exists. A new row gets the current maximum EinheitenNr plus one, for
    ''' example 7 becomes 8. If the insert fails, er is set but the text is still returned.
    ''' </summary>
    Private Function UpdateEinheit(Einheit As String) As String

        Dim cmd As SACommand
        Dim lCmd As New LexCommandBuilder

        If Einheit Is Nothing Then
            Return ""
        End If

        If Not lc.CheckExistance("FK_Einheiten", "Text = '" & Replace(Einheit, "'", "''") & "'") Then
            lCmd.AddParameter("EinheitenNr", lc.GetMax("FK_Einheiten", "EinheitenNr") + 1, SADbType.Integer)
            lCmd.AddParameter("Text", Einheit, SADbType.VarChar)
            lCmd.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            lCmd.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            lCmd.AddParameter("System_created", Now, SADbType.TimeStamp)
            lCmd.AddParameter("System_updated", Now, SADbType.TimeStamp)
            cmd = lCmd.InsertCommand("FK_Einheiten")
            Try
                lc.ExecuteNonQuery(cmd)
                RaiseEvent Message("neue Einheit hinzugefügt", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                RaiseEvent Message("Error 1212, Einheit hinzufügen " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try
        End If
        Return Einheit
    End Function
    ''' <summary>
    ''' Adds one extra-charge position to the order identified by appNo and appType. The order of
    ''' steps matters: the tax can be zeroed by the reverse-charge and no-VAT flags before the
    ''' gross-to-net conversion and the amount columns use it.
    ''' </summary>
    Public Sub AddPerk(appNo As String, Order As IPlugin.Order,
                                ShippingAddress As IPlugin.Address, Perk As IPlugin.Perk, serialNo As Integer,
                                appType As frmTransferImport.Type)


        Dim nebenleNr As Integer
        Dim cmd As SACommand
        Dim kontierung As String = ""
        Dim KeyKurz As String
        Dim counter As Integer = 0
        Dim kontierung_Umkehr_13b As Integer


        ' The reverse-charge flag chooses the account lookup below: 0 goes by geozone, 1 and 2 use
        ' fixed account columns and force tax 0, and any other value leaves kontierung empty.
        kontierung_Umkehr_13b = lc.GetValue("SELECT bKontierungUmkehr_13b FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'")

        ' Neue Nebenleistung anlegen
        If Perk.Key.Length < 13 Then
            KeyKurz = Perk.Key & Perk.Tax.ToString
        Else
            KeyKurz = Perk.Key.Substring(Perk.Key.Length - 13, 13) & Perk.Tax.ToString
        End If
        ' A record matching either the short key or the plain title is reused. Otherwise a new one
        ' is created, titled with the tax percentage.
        If lc.CheckExistance("SELECT * FROM FK_Nebenleistung WHERE Bezeichnung_kurz='" & Replace(KeyKurz, "'", "''") & "' OR Bezeichnung = '" & Replace(Perk.Title, "'", "''") & "'") Then
            nebenleNr = lc.GetValue("SELECT NebenlNr FROM FK_Nebenleistung WHERE Bezeichnung_kurz='" & Replace(KeyKurz, "'", "''") & "' OR Bezeichnung = '" & Replace(Perk.Title, "'", "''") & "'")
        Else
            nebenleNr = CreatePerk(Perk.Title & " " & Perk.Tax.ToString & "% Steuer", KeyKurz, Perk.Tax)
        End If


        ' For purchase-side document types, the geozone is overridden from the supplier record
        ' found via Order.CustomerID. An EU country with the taxable flag counts as Inland, any
        ' other EU country as AuslandEGsteuerfrei, and a non-EU country as Ausland. Without a
        ' supplier row the incoming geozone is kept.
        If appType = frmTransferImport.Type.Bestellung Or appType = frmTransferImport.Type.Bestellanfrage Or
            appType = frmTransferImport.Type.Eingangsrechnung Or appType = frmTransferImport.Type.Wareneingang Or
            appType = frmTransferImport.Type.Lieferantengutschrift Or appType = frmTransferImport.Type.Gutschrift Then
            Dim lieferantRules As DataRow
            lieferantRules = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & Replace(Order.CustomerID, "'", "''") & "'")
            If Not IsNothing(lieferantRules) Then
                If isEU(lieferantRules("Anschrift_Land")) Then
                    If lieferantRules("bKontierung_Umsaetze_Steuerbar") = 1 Then
                        ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                    Else
                        ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    End If
                Else
                    ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                End If
            End If
        End If
        Select Case kontierung_Umkehr_13b

            Case 0 'Aus

                ' Purchase-side types read the lKontierungWE_ columns and all other types read the
                ' Kontierung_ columns. A geozone outside these three cases leaves kontierung
                ' empty.
                Select Case ShippingAddress.Geozone

                    Case IPlugin.GeoZoneType.Inland

                        If appType = frmTransferImport.Type.Bestellung Or appType = frmTransferImport.Type.Bestellanfrage Or
                            appType = frmTransferImport.Type.Eingangsrechnung Or appType = frmTransferImport.Type.Wareneingang Or
                            appType = frmTransferImport.Type.Lieferantengutschrift Or appType = frmTransferImport.Type.Gutschrift Then
                            kontierung = lc.GetValue("SELECT lKontierungWE_inland FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)
                        Else
                            kontierung = lc.GetValue("SELECT Kontierung_inland FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)

                        End If


                    Case IPlugin.GeoZoneType.Ausland

                        If appType = frmTransferImport.Type.Bestellung Or appType = frmTransferImport.Type.Bestellanfrage Or
                            appType = frmTransferImport.Type.Eingangsrechnung Or appType = frmTransferImport.Type.Wareneingang Or
                            appType = frmTransferImport.Type.Lieferantengutschrift Or appType = frmTransferImport.Type.Gutschrift Then
                            kontierung = lc.GetValue("SELECT lKontierungWE_ausland FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)
                        Else
                            kontierung = lc.GetValue("SELECT Kontierung_ausland FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)

                        End If


                    Case IPlugin.GeoZoneType.AuslandEGsteuerfrei

                        If appType = frmTransferImport.Type.Bestellung Or appType = frmTransferImport.Type.Bestellanfrage Or
                            appType = frmTransferImport.Type.Eingangsrechnung Or appType = frmTransferImport.Type.Wareneingang Or
                            appType = frmTransferImport.Type.Lieferantengutschrift Or appType = frmTransferImport.Type.Gutschrift Then
                            kontierung = lc.GetValue("SELECT lKontierungWE_EG_steuerfrei FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)
                        Else
                            kontierung = lc.GetValue("SELECT Kontierung_EG_steuerfrei FROM FK_Nebenleistung WHERE NebenlNr=" & nebenleNr)

                        End If

                End Select
            Case 1
                kontierung = lc.GetValue("SELECT lKontierung_Bau FROM FK_Nebenleistung WHERE NebenlNr='" & nebenleNr & "'")
                Perk.Tax = 0

            Case 2
                kontierung = lc.GetValue("SELECT lKontierung_EG13b FROM FK_Nebenleistung WHERE NebenlNr='" & nebenleNr & "'")
                Perk.Tax = 0

        End Select

        ' The order-level no-VAT flag forces tax 0 whatever the account branch decided.
        If lc.GetValue("SELECT bKonditionen_keine_ust FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(appNo, "'", "''") & "' AND AuftragsKennung = '" & appType & "'") = 1 Then Perk.Tax = 0

        ' Bei Bruttoangaben unbedingt die Steuer vom Preis abziehen
        Select Case selectedProfile.Preisangaben
            Case profile.preise.Brutto
                Perk.Amount = Math.Round(Perk.Amount / (1 + (Perk.Tax / 100)), 4)
            Case profile.preise.netto
                ' nothing
        End Select

        ' Each attempt rebuilds the command, so LfdNr, PosNr and LNr are recomputed from the
        ' current maxima after any failed insert. Failures are not logged until the counter
        ' reaches 1000, and the method gives up on the 1001st failed attempt, setting er.
        Do
            Dim lCmd = New LexCommandBuilder
            lCmd.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
            lCmd.AddParameter("AuftragsKennung", appType, SADbType.Integer)
            lCmd.AddParameter("PosTyp", 3, SADbType.Integer)
            ' LfdNr starts at 1 and PosNr at 0 for an order without positions; with existing
            ' maxima of 4 and 3, the new position gets 5 and 4. Both are counted only within this
            ' order and document type.
            lCmd.AddParameter("LfdNr", lc.GetValue("SELECT ifnull(MAX(LfdNr),0,MAX(LfdNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
            lCmd.AddParameter("PosNr", lc.GetValue("SELECT ifnull(MAX(PosNr),-1,MAX(PosNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & Replace(appNo, "'", "''") & "'") + 1, SADbType.Integer)
            lCmd.AddParameter("PosText", lc.GetValue("SELECT Bezeichnung FROM FK_Nebenleistung WHERE NebenlNr= '" & nebenleNr & "'"), SADbType.VarChar)
            lCmd.AddParameter("ErloesKonto", UpdErloesKonto(kontierung, ShippingAddress, True), SADbType.VarChar)
            ' The one-stop-shop fields are added only when both the configuration flag and the
            ' address flag are set.
            If ConfigOSS And ShippingAddress.isOSS Then
                lCmd.AddParameter("OneStopShopSteuergruppeId", GetOSSSteuerID(ShippingAddress.CountryISOCode2, Perk.Tax), SADbType.Integer)
                lCmd.AddParameter("OneStopShopKategorieId", 1, SADbType.Integer)
            End If

            lCmd.AddParameter("WarengrpNr", 0, SADbType.Integer)
            lCmd.AddParameter("Artikel_Bezeichnung", nebenleNr, SADbType.VarChar)
            lCmd.AddParameter("Artikel_kg_Einheit", 0, SADbType.Double)
            lCmd.AddParameter("Artikel_Menge", 1, SADbType.Double)
            lCmd.AddParameter("Artikel_Preisfaktor", 1, SADbType.Double)
            lCmd.AddParameter("Version", "83886098", SADbType.Integer)

            ' Summen_preis follows the stored basis. For example, amount 10 at 19% gives 10 with
            ' ConfigUseNetto and 11.9 without it.
            If ConfigUseNetto Then
                lCmd.AddParameter("Summen_preis", Math.Round(Perk.Amount, ConfigNachkommastellen_Preis), SADbType.Double)
            Else
                lCmd.AddParameter("Summen_preis", Math.Round(Perk.Amount * (1 + (Perk.Tax / 100)), ConfigNachkommastellen_Preis), SADbType.Double)
            End If

            ' The net, gross and tax sums are always stored at four decimals and the
            ' after-discount variants at two. With amount 10 at 19%, netto is 10, brutto 11.9 and
            ' tax 1.9.
            lCmd.AddParameter("Summen_netto", Math.Round(Perk.Amount, 4), SADbType.Double)
            lCmd.AddParameter("Summen_brutto", Math.Round(Perk.Amount * (1 + (Perk.Tax / 100)), 4), SADbType.Double)

            lCmd.AddParameter("Summen_ust_proz", Perk.Tax, SADbType.Double)
            lCmd.AddParameter("Summen_ust_gesamt", Math.Round(Perk.Amount * Perk.Tax / 100, 4), SADbType.Double)
            lCmd.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
            lCmd.AddParameter("System_created_user", "U0", SADbType.VarChar)
            lCmd.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
            lCmd.AddParameter("System_updated_user", "U0", SADbType.VarChar)
            lCmd.AddParameter("Summen_ust_nach_Aufrab", Math.Round(Perk.Amount * Perk.Tax / 100, 2), SADbType.Double)
            lCmd.AddParameter("Summen_netto_nach_Aufrab", Math.Round(Perk.Amount, 2), SADbType.Double)
            lCmd.AddParameter("Summen_brutto_nach_Aufrab", Math.Round(Perk.Amount * (1 + (Perk.Tax / 100)), 2), SADbType.Double)
            lCmd.AddParameter("bMitAuftragsrabatt", 0, SADbType.Double)
            lCmd.AddParameter("fPreisManuell", 0, SADbType.Integer)
            lCmd.AddParameter("lArtikelID", nebenleNr, SADbType.Integer)
            lCmd.AddParameter("lPreisID", 0, SADbType.Integer)
            lCmd.AddParameter("lPreisArt", 1, SADbType.Integer)
            lCmd.AddParameter("szPosNr", serialNo, SADbType.VarChar)
            lCmd.AddParameter("fRabattWarnung", 0, SADbType.Integer)
            lCmd.AddParameter("dftArtikelpreisNetto", Math.Round(Perk.Amount, ConfigNachkommastellen_Preis), SADbType.Double)
            lCmd.AddParameter("dftArtikelpreisBrutto", Math.Round(Perk.Amount * (1 + (Perk.Tax / 100)), ConfigNachkommastellen_Preis), SADbType.Double)
            lCmd.AddParameter("dftArtikel_Selbstkosten", 0, SADbType.Double)
            lCmd.AddParameter("lStdLeistungID", 0, SADbType.Integer)
            lCmd.AddParameter("lVerweis_LNrAB", 0, SADbType.Integer)
            ' Unlike LfdNr and PosNr, LNr is the maximum over all order positions in the table
            ' plus one.
            lCmd.AddParameter("LNr", lc.GetMax("FK_AuftragPos", "LNr") + 1, SADbType.Integer)
            cmd = lCmd.InsertCommand("FK_AuftragPos")
            Try
                lc.ExecuteNonQuery(cmd)
                RaiseEvent Message("Nebenleistung hinzugefügt", frmTransferImport.LogIcons.Success)
                Exit Do
            Catch ex As Exception
                If counter < 1000 Then
                    counter += 1
                Else
                    RaiseEvent Message("Error 1212, Nebenleistung nicht hinzugefügt", frmTransferImport.LogIcons.Error)
                    er = True
                    Exit Sub
                End If
            End Try
        Loop

    End Sub

End Class
