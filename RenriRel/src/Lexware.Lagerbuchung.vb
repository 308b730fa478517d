' Books stock movements into the Lexware database and reports every outcome through the Message
' event; on failure it also sets the shared er flag instead of throwing. Lagerbuchung is the entry
' point for a manual stock entry: it may skip a duplicate, changes the stock, then writes an
' FK_Lagerjournal row that records the stock level after the change. From version 2018 on, stock
' is kept per warehouse, and that path goes through UpdateLagerbestand2018. Chargenbuchung spreads
' a quantity over an article's batches, DurchschnittEkNetto averages supplier purchase prices, and
' AddStockItemEntry records a reservation for an order. Each new row ID is read as the table
' maximum plus one just before its insert.
Imports Renci.SshNet, System.IO, System.Text, System.Xml, LexCom, Sap.Data.SQLAnywhere, System.Globalization
Imports System.Data.SQLite
Imports RestSharp
Imports PdfSharp.Pdf
Imports LexLicUpd
Imports System.Web

Partial Public Class Lexware

#Region "Verbuchungen"

    ''' <summary>
    ''' Makes sure a FK_Lagerbestand row exists for this article and warehouse, creating it with
    ''' zero stock and zero ordered. It then applies Menge by appType: WE, GS and ER add to Bestand,
    ''' B adds to Menge_Bestellt, and every other type subtracts from Bestand. Example: Menge 5 with
    ''' Type.B raises Menge_Bestellt by 5 and leaves Bestand unchanged.
    ''' </summary>
    Private Sub UpdateLagerbestand2018(ArtikelNr As String, ByVal Menge As Double, appType As Type, ByVal LagerID As Integer)
        If Not lc.CheckExistance("SELECT * FROM FK_Lagerbestand WHERE lLagerId = " & LagerID & " AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "')") Then
            Dim cmdl As New LexCommandBuilder
            cmdl.AddParameter("lId", (lc.GetMax("FK_LagerBestand", "lId") + 1), SADbType.Integer)
            ' The article is keyed by FK_Artikel.SheetNr, looked up from its number, and every
            ' query in this method joins on it the same way.
            cmdl.AddParameter("lArtikelId", lc.GetValue("SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "'"), SADbType.Integer)
            cmdl.AddParameter("lLagerId", LagerID, SADbType.Integer)
            cmdl.AddParameter("Bestand", 0, SADbType.Double)
            cmdl.AddParameter("System_created", Now, SADbType.TimeStamp)
            cmdl.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cmdl.AddParameter("System_updated", Now, SADbType.TimeStamp)
            cmdl.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
            cmdl.AddParameter("Menge_Bestellt", 0, SADbType.Double)

            Dim SqlCmd As SACommand = cmdl.InsertCommand("FK_LagerBestand")
            Try
                ' If this insert fails, er is set but the UPDATE below still runs; with no
                ' matching row it changes nothing.
                lc.ExecuteNonQuery(SqlCmd)
                RaiseEvent Message("Lagerbestand für Artikelnummer " & ArtikelNr & " durchgeführt ", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                RaiseEvent Message("Error 1223, Lagerbestand Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try
        End If

        Select Case appType
            Case Type.WE, Type.GS, Type.ER
                ' Menge.ToString follows the current culture, so a decimal comma is turned into a
                ' dot for the SQL literal, e.g. 2,5 becomes 2.5.
                lc.ExecuteNonQuery("UPDATE FK_Lagerbestand SET System_updated_user = 'RenriRel', Bestand = Bestand + " & Replace(Menge.ToString, ",", ".") & " WHERE lLagerId = '" & LagerID & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "')")
            Case Type.B
                lc.ExecuteNonQuery("UPDATE FK_Lagerbestand SET System_updated_user = 'RenriRel', Menge_Bestellt = Menge_Bestellt + " & Replace(Menge.ToString, ",", ".") & " WHERE lLagerId = '" & LagerID & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "')")
            Case Else
                ' Any type not listed above, a delivery for example, lowers the stock by Menge.
                lc.ExecuteNonQuery("UPDATE FK_Lagerbestand SET System_updated_user = 'RenriRel', Bestand = Bestand - " & Replace(Menge.ToString, ",", ".") & " WHERE lLagerId = '" & LagerID & "' AND lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "')")
        End Select


    End Sub

    ''' <summary>
    ''' Books a manual stock entry for one article, where a positive Menge is an intake and a
    ''' negative one a withdrawal. Articles not flagged for stock keeping are skipped without
    ''' changing anything.
    ''' </summary>
    Public Sub Lagerbuchung(ByVal ArtikelNr As String, ByVal Menge As Double, datum As Date, LagerID As Integer, Optional Beschreibung As String = "")
        If selectedProfile.ItemAuftragsdatumalsLagerdatum And selectedProfile.Lagereintrag_nach_Datum_pruefen Then
            ' The duplicate test matches article, AuftragsKennung 0, quantity and the exact
            ' timestamp. These are the same values written below, because tsAktion takes the order
            ' date when ItemAuftragsdatumalsLagerdatum is set.
            If lc.CheckExistance("SELECT lNr FROM FK_Lagerjournal WHERE szArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "' AND lAuftragsKennung = 0  AND dftMenge = '" & Menge.ToString.Replace(",", ".") & "' AND tsAktion = '" & datum.ToString("yyyy-MM-dd HH:mm:ss.000") & "'") Then
                RaiseEvent Message("Lagerbuchung Artikel " & ArtikelNr & " Zeit " & datum.ToString & " bereits durchgeführt", frmTransferImport.LogIcons.Exclamation) : Return
            End If
        End If

        Dim CurrentItem As DataRow = lc.GetRow("SELECT * FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "'")
        ' When bStatus_lager is not 1, the method returns silently: no stock change, no journal
        ' row, no message.
        If CurrentItem("bStatus_lager") <> 1 Then Exit Sub


        Dim cmdl As New LexCommandBuilder
        ' The journal number is taken before the stock update, so it is fixed even if the update
        ' takes a while.
        Dim lID As Integer = lc.GetMax("FK_Lagerjournal", "lNr") + 1
        Dim bestand As Double
        ' Before 2018 stock is a single column on the article and LagerID is not used; no lLagerId
        ' parameter is added. The stock is read back after the update so the journal shows the
        ' level after this booking.
        If lexV < 2018 Then
            lc.ExecuteNonQuery("UPDATE FK_Artikel SET Menge_bestand = Menge_bestand + " & Replace(Menge.ToString, ",", ".") & " WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "'")
            bestand = CDbl(lc.GetValue("SELECT Menge_bestand FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "'"))
        Else
            ' The per-warehouse row of LagerID is changed here, as in the journal row. Type.WE
            ' adds Menge as given, so a negative Menge lowers the stock.
            UpdateLagerbestand2018(ArtikelNr, Menge, Type.WE, LagerID)
            cmdl.AddParameter("lLagerId", LagerID, SADbType.VarChar)
            ' Sums Bestand over all warehouses, so dftBestand holds the article's total stock and
            ' not just the stock of LagerID.
            bestand = CDbl(lc.GetValue("SELECT SUM(Bestand) FROM FK_Lagerbestand WHERE lArtikelId = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & Replace(ArtikelNr, "'", "''") & "')"))
        End If

        cmdl.AddParameter("lNr", lID, SADbType.Integer)
        cmdl.AddParameter("szArtikelNr", ArtikelNr, SADbType.VarChar)
        ' Every entry from this method is written with the fixed journal type 3.
        cmdl.AddParameter("lType", 3, SADbType.VarChar)
        If selectedProfile.ItemAuftragsdatumalsLagerdatum = True Then
            cmdl.AddParameter("tsAktion", datum.ToString("yyyy-MM-dd HH:mm:ss.000"), SADbType.TimeStamp)
        Else
            cmdl.AddParameter("tsAktion", Now, SADbType.TimeStamp)
        End If

        ' Zero or negative quantities get the withdrawal text. A non-empty Beschreibung replaces
        ' either default text.
        If Menge > 0 Then
            cmdl.AddParameter("szBeschreibung", IIf(String.IsNullOrEmpty(Beschreibung), "Manueller Zugang", Beschreibung), SADbType.VarChar)
        Else
            cmdl.AddParameter("szBeschreibung", IIf(String.IsNullOrEmpty(Beschreibung), "Manueller Abgang", Beschreibung), SADbType.VarChar)
        End If

        cmdl.AddParameter("lAuftragsKennung", 0, SADbType.Integer)
        cmdl.AddParameter("lPos", 0, SADbType.VarChar)
        cmdl.AddParameter("dftMenge", Menge, SADbType.Double)
        cmdl.AddParameter("szUser", "RenriRel", SADbType.VarChar)
        cmdl.AddParameter("fSerienChargenNr", CurrentItem("fSerienChargenNr"), SADbType.VarChar)

        cmdl.AddParameter("dftBestand", bestand, SADbType.Double)
        ' The ordered quantity comes from the article row read before the booking.
        cmdl.AddParameter("dftBestellt", CurrentItem("Menge_bestellt"), SADbType.Double)
        Dim journalCmd As SACommand = cmdl.InsertCommand("FK_Lagerjournal")
        ' If the journal insert fails, the stock change made above remains in place.
        Try
            lc.ExecuteNonQuery(journalCmd)
            RaiseEvent Message("Lagerbuchung für Artikelnummer " & ArtikelNr & " durchgeführt ", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Error 1219, Lagerbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try
    End Sub

    ''' <summary>
    ''' Spreads Menge over the article's FK_SerienNr batches that still have free quantity, oldest
    ''' lID first. For each batch it writes a journal link and an order-position link, then lowers
    ''' that batch's free quantity. It returns True once Menge is covered and False if the batches
    ''' run out or none exist. Example: Menge 7 with batches free 4 and 10 books 4 (batch set to 0,
    ''' Menge becomes 3), then 3 (batch left with 7), and returns True.
    ''' </summary>
    Private Function Chargenbuchung(ByVal AuftragsNr As String, ByVal AuftragsKennung As IPlugin.Ordertype, ByVal PosID As Integer, ByVal ArtikelNr As String, ByVal SheetNr As Integer,
                                    ByVal Menge As Double, ByVal LagerjounalID As Integer) As Boolean

        Dim dtChargen As DataTable = lc.GetTable("SELECT lID, dftMengeFrei FROM FK_SerienNr WHERE dftMengeFrei > 0 AND lArtikelID = " & SheetNr & " ORDER BY lID")
        For Each charge As DataRow In dtChargen.Rows
            Dim LagerjournalSerienCmd As New LexCommandBuilder
            LagerjournalSerienCmd.AddParameter("lID", (lc.GetMax("FK_LagerjournalSerienNr", "lID") + 1), SADbType.Integer)
            LagerjournalSerienCmd.AddParameter("lSerienNrID", charge("lID"), SADbType.Integer)
            LagerjournalSerienCmd.AddParameter("lLagerjournalID", LagerjounalID, SADbType.Integer)
            ' lMenge is always 1; the quantity actually taken from the batch goes into dftMenge.
            LagerjournalSerienCmd.AddParameter("lMenge", 1, SADbType.Integer)

            ' If the batch covers what is still needed, the remaining Menge is booked; otherwise
            ' the batch's whole free quantity is booked.
            If charge("dftMengeFrei") - Menge >= 0 Then
                LagerjournalSerienCmd.AddParameter("dftMenge", Menge, SADbType.Double)
            Else
                LagerjournalSerienCmd.AddParameter("dftMenge", charge("dftMengeFrei"), SADbType.Double)
            End If

            Dim LagerjournalSerienSqlCmd As SACommand = LagerjournalSerienCmd.InsertCommand("FK_LagerjournalSerienNr")
            Try
                lc.ExecuteNonQuery(LagerjournalSerienSqlCmd)
            Catch ex As Exception
                RaiseEvent Message("Error 1300, Lagerbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try


            Dim PosSerienCmd As New LexCommandBuilder
            PosSerienCmd.AddParameter("lID", (lc.GetMax("FK_SerNrAuftPos", "lID") + 1), SADbType.Integer)
            PosSerienCmd.AddParameter("lAuftragsPosID", PosID, SADbType.Integer)
            PosSerienCmd.AddParameter("szAuftragsNr", AuftragsNr, SADbType.VarChar)
            PosSerienCmd.AddParameter("lAuftragsKennung", AuftragsKennung, SADbType.Integer)
            PosSerienCmd.AddParameter("lSerienNrID", charge("lID"), SADbType.Integer)
            PosSerienCmd.AddParameter("lArtikelID", SheetNr, SADbType.Integer)

            If charge("dftMengeFrei") - Menge >= 0 Then
                PosSerienCmd.AddParameter("dftMenge", Menge, SADbType.Double)
            Else
                PosSerienCmd.AddParameter("dftMenge", charge("dftMengeFrei"), SADbType.Double)
            End If

            Dim SerienPosSqlCmd As SACommand = PosSerienCmd.InsertCommand("FK_SerNrAuftPos")

            Try
                lc.ExecuteNonQuery(SerienPosSqlCmd)
            Catch ex As Exception
                RaiseEvent Message("Error 1301, Lagerbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try
            ' The same test decides whether allocation ends here. Only the full-coverage branch
            ' returns, leaving the rest of the free quantity in the batch.
            If charge("dftMengeFrei") - Menge >= 0 Then
                lc.ExecuteNonQuery("UPDATE FK_SerienNr SET dftMengeFrei = dftMengeFrei - " & Menge.ToString.Replace(",", ".") & " WHERE lID = " & charge("lID"))
                Return True
            Else
                lc.ExecuteNonQuery("UPDATE FK_SerienNr SET dftMengeFrei = 0 WHERE lID = " & charge("lID"))
                ' charge still holds the free quantity read at the start, not the 0 just written,
                ' so Menge drops by exactly the amount booked for this batch.
                Menge -= charge("dftMengeFrei")
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Errechnet den durchschnittlichen Netto-EK pro Artikel (Gesamter Preis / Anzahl der Lieferanten)
    ''' </summary>
    ''' <param name="ArtNr">Artikelnummer</param>
    Private Shared Function DurchschnittEkNetto(ByVal ArtNr As String, ByVal steuer_dezimal As Double) As Double
        'Wenn Artikel existiert
        If lc.CheckExistance("SELECT * FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(ArtNr, "'", "''") & "'") Then
            ' One row per supplier source of the article; each row adds one net unit price to the
            ' sum.
            Dim dt As DataTable = lc.GetTable("SELECT * FROM FK_ArtikelBezugsQ WHERE ArtikelNr = '" & Replace(ArtNr, "'", "''") & "'")
            ' The tax rate may be given as a percentage or as a fraction: values above 1 are
            ' divided by 100, e.g. 19 becomes 0.19.
            If steuer_dezimal > 1 Then steuer_dezimal = Math.Round(steuer_dezimal / 100, 4)
            Dim ekNettoSumme As Double
            For Each dr As DataRow In dt.Rows
                ' Suppliers whose conditions are gross have the tax removed, e.g. 119 / 1.19 =
                ' 100. A price factor of 0 counts as 1, and a factor of 10 would turn 100 into 10
                ' per unit.
                If lc.GetValue("SELECT bKonditionen_EK_brutto FROM FK_Lieferant WHERE LieferantenNr ='" & Replace(dr("LieferantenNr").ToString, "'", "''") & "'") = 1 Then
                    ekNettoSumme += (dr("EK_preis_eur") / (1 + steuer_dezimal)) / IIf(dr("dftEK_Preisfaktor") = 0, 1, dr("dftEK_Preisfaktor"))
                Else
                    ekNettoSumme += (dr("EK_preis_eur")) / IIf(dr("dftEK_Preisfaktor") = 0, 1, dr("dftEK_Preisfaktor"))
                End If
            Next
            ' The zero-row guard prevents division by zero if the table returns no rows.
            Return ekNettoSumme / IIf(dt.Rows.Count = 0, 1, dt.Rows.Count)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Inserts an FK_Artikelreservierung row for the order quantity, then links the order
    ''' confirmation positions to it. A failed insert is retried with a fresh maximum ID and
    ''' timestamp, up to 1001 attempts in total, before ReservID is set to 0.
    ''' </summary>
    Public Sub AddStockItemEntry(ByVal itemID As Integer, ByVal appNo As String, ByVal orderItem As IPlugin.Item, LagerID As Integer)
        Dim LoopCounter As Integer = 0

        Dim ReservID As Integer
        While 1
            Dim LexCmdResBuilder = New LexCommandBuilder

            LexCmdResBuilder.AddParameter("lArtikelID", itemID, SADbType.Integer)
            ' tsAktion is the current time to microseconds, while tsResBis is today at midnight.
            LexCmdResBuilder.AddParameter("tsAktion", Now.ToString("yyyy-MM-dd HH:mm:ss.000000"), SADbType.DateTime)
            LexCmdResBuilder.AddParameter("lType", 0, SADbType.Integer)
            LexCmdResBuilder.AddParameter("szVorgang", "Auftrag < AB " & appNo & " >", SADbType.VarChar)
            LexCmdResBuilder.AddParameter("dftResMenge", orderItem.OrderQuantity, SADbType.Double)
            LexCmdResBuilder.AddParameter("tsResBis", Now.ToString("yyyy-MM-dd 00:00:00.000000"), SADbType.DateTime)
            LexCmdResBuilder.AddParameter("dftGeliefertMenge", 0, SADbType.Integer)
            LexCmdResBuilder.AddParameter("fAbgeschlossen", 0, SADbType.Integer)
            LexCmdResBuilder.AddParameter("szUser", "RenriRel", SADbType.VarChar)
            ' Only the 2018+ schema has a warehouse column for reservations.
            If lexV >= 2018 Then LexCmdResBuilder.AddParameter("lLagerId", LagerID, SADbType.Integer)

            ReservID = (lc.GetMax("FK_Artikelreservierung", "lID") + 1)
            LexCmdResBuilder.AddParameter("lID", ReservID, SADbType.Integer)

            Dim LexSqlComRes As SACommand = LexCmdResBuilder.InsertCommand("FK_Artikelreservierung")

            Try
                lc.ExecuteNonQuery(LexSqlComRes)
                RaiseEvent Message("Artikelreservierung durchgeführt", frmTransferImport.LogIcons.Success)
                Exit While
            Catch ex As Exception
                If LoopCounter < 1000 Then
                    LoopCounter += 1
                Else
                    RaiseEvent Message("Error 1220, Artikelreservierung " & ex.Message, frmTransferImport.LogIcons.Error)
                    er = True
                    ReservID = 0
                    Exit While
                End If
            End Try
        End While

        Dim UpdateCmd As New LexCommandBuilder
        ' After the insert gives up, ReservID is 0, so the positions are written with fReserviert
        ' 0 and reservation ID 0.
        UpdateCmd.AddParameter("fReserviert", If(ReservID > 0, 1, 0), SADbType.Integer)
        UpdateCmd.AddParameter("lArtikelReservierungID", ReservID, SADbType.Integer)

        ' Marks every position of this article in the order confirmation (AuftragsKennung 1) as
        ' reserved under the new reservation ID, or as not reserved when the insert gave up.
        Dim UpdateSqlCmd As SACommand = UpdateCmd.UpdateCommand("FK_AuftragPos", "AuftragsNr='" & Replace(appNo, "'", "''") & "' AND AuftragsKennung=1 AND lArtikelID='" & itemID & "'")

        Try
            ' A failure here is only logged; any reservation row already inserted stays in place.
            lc.ExecuteNonQuery(UpdateSqlCmd)
        Catch ex As Exception
            RaiseEvent Message("Error 1221, Artikelreservierung Update Order " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try

    End Sub
#End Region

End Class
