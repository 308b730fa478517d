' Closes a Lexware order in the SQL Anywhere database by turning the order's discount into
' per-position discounted amounts and writing the per-VAT-rate summary rows. It then recomputes
' the header totals in FK_Auftrag and fills the date and amount placeholders of the two
' cash-discount texts. Every step reads values written by earlier steps, so the order of the
' blocks in CloseOrder matters: the discount factor first, then the positions, then the summary
' tables, then the header, then the texts. All SQL goes through the shared lc connection object.
' SqlText quotes the string values that are spliced into SQL literals.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports RenriRel.IPlugin
Imports LexCom
Imports Sap.Data.SQLAnywhere

Partial Public Class Lexware


    '''<summary>
    ''' Sets the Discount, closes the order and inserts price summaries
    '''</summary>
    Public Sub CloseOrder(ByVal order As Order, ByVal appNo As String, ByVal appType As Type)
        ' The order number is quoted once and reused in every WHERE clause below; appNo itself is
        ' only used unquoted for log messages and the AuftragsNr parameter.
        Dim appNoSql As String = SqlText(appNo)
        ' An absolute discount amount is turned into a fraction of the order's net after-discount
        ' sum of non-PosTyp-3 lines, as stored before this method changes any position. For
        ' example, 50 off a 500 sum gives Discount 0.1 and a header percentage of 10.
        If order.DiscountAmount > 0 Then
            Try
                Dim value As Double = lc.GetValue("SELECT SUM(Summen_netto_nach_Aufrab) FROM FK_AuftragPos WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND PosTyp <> 3")
                ' A zero sum would divide by zero, so the error is logged and order.Discount keeps
                ' its incoming value.
                If value = 0 Then
                    RaiseEvent Message(appNo & ": keine Positionen mit Betrag gefunden, um den Rabatt von " & order.DiscountAmount & " zu berechnen", frmTransferImport.LogIcons.[Error])
                Else
                    order.Discount = order.DiscountAmount / value
                    ' The fraction is stored as a percentage, and a comma decimal separator is
                    ' swapped for the dot that SQL expects.
                    lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Konditionen_Rabatt_Proz = " & (order.Discount * 100).ToString.Replace(",", ".") & " WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
                End If
            Catch ex As Exception
                ' The numeric prefixes 1:, 2: and 3: tell which block failed, since all three log
                ' through the same Message event.
                RaiseEvent Message("1:" & ex.Message, frmTransferImport.LogIcons.[Error])
            End Try
        End If

        ' discountNumber is the price multiplier as an SQL-ready string, where "1" means no
        ' discount. An explicit order discount wins, then the customer's stored discount if the
        ' profile enables it. For example, Discount 0.1 gives "0.9".
        Dim discountNumber As String
        If order.Discount > 0 Then
            discountNumber = Val(1 - order.Discount).ToString.Replace(",", ".")
        ElseIf selectedProfile.Clientdiscount Then
            ' The customer percentage becomes a multiplier rounded to 4 places: 12.5 gives 0.875.
            ' Under a culture that writes 0,875 the Replace calls remove any dot and turn the
            ' comma into a dot.
            discountNumber = Math.Round(1 - Val(lc.GetValue("SELECT Konditionen_Rabatt_Proz FROM FK_Kunde WHERE KundenNr = '" & SqlText(order.CustomerID) & "'")) / 100, 4).ToString.Replace(".", "").Replace(",", ".")
        Else
            discountNumber = "1"
        End If

        'Discount
        If CDbl(discountNumber.Replace(".", ",")) < 1 Then
            Try
                ' ConfigUseNetto picks whether the absolute header discount is based on the net or
                ' the gross sum of the non-PosTyp-3 lines.
                If ConfigUseNetto Then
                    ' This reads the pre-discount net sum, unlike the nach_Aufrab sum used above.
                    Dim value As Double = lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND PosTyp <> 3")
                    ' With no amount to base it on, the header discount is not written and
                    ' order.Discount is left as it was.
                    If value = 0 Then
                        RaiseEvent Message(appNo & ": Auftragsrabatt von " & order.DiscountAmount & " kann nicht eingetragen werden", frmTransferImport.LogIcons.[Error])
                    Else
                        ' Konditionen_Rabatt receives the discount as an amount, not a percentage.
                        ' A multiplier of 0.9 on a net sum of 400 writes 40.
                        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Konditionen_Rabatt = '" & ((1 - CDbl(discountNumber.Replace(".", ","))) * value).ToString.Replace(",", ".") & "' WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
                        ' order.Discount is normalised to the fraction (0.1 for 0.9), whichever
                        ' way it was derived above.
                        order.Discount = Math.Round(1 - CDbl(discountNumber.Replace(".", ",")), 4)
                    End If
                Else
                    Dim value As Double = lc.GetValue("SELECT SUM(Summen_brutto) FROM FK_AuftragPos WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND PosTyp <> 3")
                    If value = 0 Then
                        RaiseEvent Message(appNo & ": Auftragsrabatt von " & order.DiscountAmount & " kann nicht eingetragen werden", frmTransferImport.LogIcons.[Error])
                    Else
                        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Konditionen_Rabatt = '" & ((1 - CDbl(discountNumber.Replace(".", ","))) * value).ToString.Replace(",", ".") & "' WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
                        order.Discount = Math.Round(1 - CDbl(discountNumber.Replace(".", ",")), 4)
                    End If
                End If
            Catch ex As Exception
                ' Errors in the header-discount block are only logged, and the position update
                ' below still runs with the same multiplier.
                RaiseEvent Message("2:" & ex.Message, frmTransferImport.LogIcons.[Error])
            End Try
        End If

        'Abschlag
        If order.Abschlag <> 0 And appType = Type.RG Then
            ' For RG documents the same down-payment value is written to the net, gross and
            ' received fields. The received value is later subtracted in
            ' Summen_abschlag_forderung.
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Summen_abschlag_netto = '" & order.Abschlag.ToString.Replace(",", ".") & "', Summen_abschlag_brutto = '" & order.Abschlag.ToString.Replace(",", ".") & "', Summen_abschlag_erhalten = '" & order.Abschlag.ToString.Replace(",", ".") & "' WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
        End If

        'Apply discount to all positions
        Try
            ' The multiplier is applied only to PosTyp 0, 1 and 9, rounding each amount to 2
            ' places: 119.00 × 0.9 gives 107.10. With "1" the stored after-discount columns are
            ' reset to the undiscounted amounts. These columns feed the summary rows built below.
            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_brutto_nach_Aufrab = ROUND(Summen_brutto  * '" & discountNumber & "',2) WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_netto_nach_Aufrab = ROUND(Summen_netto  * '" & discountNumber & "',2) WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_ust_nach_Aufrab = ROUND(Summen_ust_gesamt  * '" & discountNumber & "',2) WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
        Catch ex As Exception
            ' A failure here leaves the after-discount columns as they were, and the summaries
            ' below are built from them anyway.
            RaiseEvent Message("3:" & ex.Message, frmTransferImport.LogIcons.[Error])
        End Try

        If discountNumber <> 1 Then
            lc.ExecuteNonQuery("UPDATE FK_AuftragPos SET Summen_brutto_nach_Aufrab = ROUND(Summen_brutto  * '" & discountNumber & "',2) WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & appType & "'")
        End If

        'Summenpositionen Neben
        Dim taxTable As DataTable = lc.GetTable("SELECT DISTINCT(Summen_ust_proz) FROM FK_AuftragPos WHERE PosTyp=3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung=" & CInt(appType))
        ' These variables are shared by both summary loops, and builder and cmd are replaced on
        ' each pass.
        Dim taxID, restaxaccountID As Integer
        Dim taxaccount As String
        Dim builder As LexCommandBuilder
        Dim cmd As SACommand

        For Each rowtax As DataRow In taxTable.Rows
            ' The revenue account of the lines at this rate selects the tax rule, and the rate is
            ' written with a dot so it matches as a literal.
            taxaccount = lc.GetValue("SELECT DISTINCT(ErloesKonto) FROM  FK_AuftragPos WHERE PosTyp=3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            ' Only rules valid at the current moment qualify, and sorting newest first puts the
            ' rule currently in force at the top of the result.
            taxID = lc.GetValue("SELECT lSteuer FROM BH_STEUERAUTOMATIK WHERE lKonto = '" & SqlText(taxaccount) & "' AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC")
            ' The tax key from the rule yields the VAT account stored in UstKonto.
            restaxaccountID = lc.GetValue("SELECT lKonto FROM BH_STEUERSCHLUESSEL WHERE lNr = " & taxID)

            builder = New LexCommandBuilder

            builder.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
            ' The enum value goes in as its integer code, matching the CInt(appType) used in the
            ' SQL filters.
            builder.AddParameter("AuftragsKennung", appType, SADbType.Integer)
            builder.AddParameter("UstSatz", rowtax("Summen_ust_proz"), SADbType.Double)
            builder.AddParameter("UstKonto", restaxaccountID, SADbType.Integer)
            ' The three sums use the after-discount columns restricted to this VAT rate, so each
            ' row holds VAT, net and gross for one rate.
            builder.AddParameter("UstSumme", lc.GetValue("SELECT SUM(Summen_ust_nach_Aufrab) FROM FK_AuftragPOS WHERE PosTyp=3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("Summe_netto", lc.GetValue("SELECT SUM(Summen_netto_nach_Aufrab) FROM FK_AuftragPOS WHERE PosTyp=3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("Summe_brutto", lc.GetValue("SELECT SUM(Summen_brutto_nach_Aufrab) FROM FK_AuftragPOS WHERE PosTyp=3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            builder.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)

            ' Rows in FK_PosSumNeben are always inserted here, with no existence check as there is
            ' for FK_PosSum below.
            cmd = builder.InsertCommand("FK_PosSumNeben")

            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As LexCommException
                ' Only LexCommException is caught: the user sees a dialog and the loop goes on
                ' with the next rate. Other exceptions leave the method.
                MessageBox.Show(ex.Message, "Error 1201", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next

        'Summenpositionen Haupt
        taxTable = lc.GetTable("SELECT DISTINCT(Summen_ust_proz) FROM FK_AuftragPos WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung=" & CInt(appType))

        For Each rowtax As DataRow In taxTable.Rows
            taxaccount = lc.GetValue("SELECT DISTINCT(ErloesKonto) FROM  FK_AuftragPos WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            taxID = lc.GetValue("SELECT lSteuer FROM BH_STEUERAUTOMATIK WHERE lKonto = '" & SqlText(taxaccount) & "' AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC")
            restaxaccountID = lc.GetValue("SELECT lKonto FROM BH_STEUERSCHLUESSEL WHERE lNr = " & taxID)

            builder = New LexCommandBuilder

            builder.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
            builder.AddParameter("AuftragsKennung", appType, SADbType.Integer)
            builder.AddParameter("UstSatz", rowtax("Summen_ust_proz"), SADbType.Double)
            builder.AddParameter("UstKonto", restaxaccountID, SADbType.Integer)
            builder.AddParameter("UstSumme", lc.GetValue("SELECT SUM(Summen_ust_nach_Aufrab) FROM FK_AuftragPOS WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("Summe_netto", lc.GetValue("SELECT SUM(Summen_netto_nach_Aufrab) FROM FK_AuftragPOS WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("Summe_brutto", lc.GetValue("SELECT SUM(Summen_brutto_nach_Aufrab) FROM FK_AuftragPOS WHERE (PosTyp=0 OR PosTyp=1 OR PosTyp=9) AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND Summen_ust_proz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'"), SADbType.Double)
            builder.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            builder.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)

            ' An existing FK_PosSum row for the same order and rate is updated instead of being
            ' inserted again, so repeated runs keep one row per rate.
            If lc.CheckExistance("FK_PosSum", "AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND UstSatz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'") Then
                cmd = builder.UpdateCommand("FK_PosSum", "AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "' AND UstSatz = '" & rowtax("Summen_ust_proz").ToString.Replace(",", ".") & "'")
            Else
                cmd = builder.InsertCommand("FK_PosSum")
            End If

            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As LexCommException
                MessageBox.Show(ex.Message, "Error 1200", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next

        'Update values in FK_AUFTRAG
        builder = New LexCommandBuilder

        ' The header main and side totals come from the pre-discount position amounts, split by
        ' PosTyp 3 against all others.
        builder.AddParameter("Summen_netto_haupt", lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp <> 3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        builder.AddParameter("Summen_brutto_haupt", lc.GetValue("SELECT SUM(Summen_brutto) FROM FK_AuftragPos WHERE PosTyp <> 3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        builder.AddParameter("Summen_netto_neben", lc.GetValue("SELECT SUM(Summen_netto) FROM FK_AuftragPos WHERE PosTyp = 3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        builder.AddParameter("Summen_brutto_neben", lc.GetValue("SELECT SUM(Summen_brutto) FROM FK_AuftragPos WHERE PosTyp = 3 AND AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        ' VAT and gross totals are read back from both summary tables just written, so this block
        ' must run after the two loops.
        builder.AddParameter("Summen_ust_gesamt", lc.GetValue("SELECT SUM(UstSumme) FROM FK_PosSumNeben WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'") + lc.GetValue("SELECT SUM(UstSumme) FROM FK_PosSum WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        ' The open claim is the gross total minus the down payment received. For example, 1190
        ' gross with 300 received gives 890.
        builder.AddParameter("Summen_abschlag_forderung", lc.GetValue("SELECT SUM(Summe_brutto) FROM FK_PosSumNeben WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'") + lc.GetValue("SELECT SUM(Summe_brutto) FROM FK_PosSum WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'") - lc.GetValue("SELECT Summen_abschlag_erhalten FROM FK_Auftrag WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        builder.AddParameter("Summen_gesamt", lc.GetValue("SELECT SUM(Summe_brutto) FROM FK_PosSumNeben WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'") + lc.GetValue("SELECT SUM(Summe_brutto) FROM FK_PosSum WHERE AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'"), SADbType.Double)
        ' The gross-profit and cost fields are written as fixed values rather than being computed.
        builder.AddParameter("Summen_roherloes", 0, SADbType.Double)
        builder.AddParameter("Summen_roherloesEK", 0, SADbType.Double)
        builder.AddParameter("Summen_roherloesVK", 0, SADbType.Double)
        builder.AddParameter("dftSummen_Selbstkosten", 0, SADbType.Double)
        builder.AddParameter("bSelbstkostenkomplett", -1, SADbType.Integer)

        ' The header update targets the single FK_Auftrag row for this number and document type.
        Dim updateFAuftragCmd As SACommand = builder.UpdateCommand("FK_Auftrag", "AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'")

        Try
            lc.ExecuteNonQuery(updateFAuftragCmd)
        Catch ex As LexCommException
            MessageBox.Show(ex.Message, "Error 1202", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' For LG, ER and GT documents with a known gross total, the database total is compared
        ' against the order's own gross figure.
        If order.TotalBrutto > 0 And (appType = Type.LG Or appType = Type.ER Or appType = Type.GT) Then
            ' The gap is rounded to 4 places to drop floating-point noise. A total of 119.00
            ' against a stored 118.99 gives 0.01.
            Dim rounddifference As Double = Math.Round(order.TotalBrutto - lc.GetValue("FK_Auftrag", "AuftragsNr='" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'", "Summen_gesamt"), 4)
            If rounddifference <> 0 AndAlso taxTable.Rows.Count > 0 Then
                Dim roundingItem As Item = New Item
                roundingItem.Einzelpreis = rounddifference
                roundingItem.OrderPrice = rounddifference
                roundingItem.OrderQuantity = 1
                roundingItem.Desc = "Rundungsdifferenz"
                roundingItem.Tax = CDbl(taxTable.Rows(0).Item("Summen_ust_proz"))
            End If
        End If

        'Update effective values of Skontotext
        Dim rowFAuftrag As DataRow = lc.GetRow("SELECT * FROM FK_Auftrag WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'")
        ' The payment terms are looked up by the name stored on the order.
        Dim rowFZahlungsbed As DataRow = lc.GetRow("SELECT * FROM FK_Zahlungsbed WHERE Name = '" & SqlText(rowFAuftrag.Item("Konditionen_Zahlungsbedingung")) & "'")
        Dim skontoText As String = rowFAuftrag.Item("Konditionen_Skonto_Text")
        Dim skontoTextRec As String = rowFAuftrag.Item("Konditionen_Skonto_Text_Rechng")

        ' With bFixFaellig 0 all dates are today plus a day count from the payment terms. Numbered
        ' amount placeholders are replaced before the plain #Schlussbetrag, which would otherwise
        ' consume the prefix of #Schlussbetrag1 and leave a stray 1.
        If Not String.IsNullOrEmpty(skontoText) And rowFAuftrag.Item("bFixFaellig") = 0 Then
            skontoText = Replace(skontoText, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("ZahlungszielTage")).ToString("dd.MM.yyyy"))
            skontoText = Replace(skontoText, "#Datum/Skonto1", Now.Date.AddDays(rowFZahlungsbed.Item("Skonto_Tage")).ToString("dd.MM.yyyy"))
            ' Skonto amount and final amount for a total of 100 at 2 percent are "2 EUR" and "98
            ' EUR".
            skontoText = Replace(skontoText, "#Skontobetrag1", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoText = Replace(skontoText, "#Schlussbetrag1", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoText = Replace(skontoText, "#Datum/Skonto2", Now.Date.AddDays(rowFZahlungsbed.Item("lSkontoTage2")).ToString("dd.MM.yyyy"))
            skontoText = Replace(skontoText, "#Skontobetrag2", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("dftSkontoProz2") / 100), 2) & " EUR")
            skontoText = Replace(skontoText, "#Schlussbetrag2", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("dftSkontoProz2") / 100), 2) & " EUR")
            ' Only unnumbered #Schlussbetrag occurrences remain at this point, and each receives
            ' the full total.
            skontoText = Replace(skontoText, "#Schlussbetrag", rowFAuftrag.Item("Summen_gesamt") & " EUR")
        ElseIf Not String.IsNullOrEmpty(skontoText) And rowFAuftrag.Item("bFixFaellig") = 1 Then
            ' The day number is embedded as literal digits in the date format. If today plus
            ' lTageVorlauf is 20.03 and the day is 15, then 15.03 has already passed and the next
            ' month gives 15.04.
            If Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")) > CDate(Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy")) Then
                skontoText = Replace(skontoText, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).AddMonths(1).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy"))
            Else
                skontoText = Replace(skontoText, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy"))
            End If
            skontoText = Replace(skontoText, "#Skontobetrag1", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoText = Replace(skontoText, "#Schlussbetrag1", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            ' The lookahead replaces #Schlussbetrag while leaving any #Schlussbetrag2 untouched.
            ' #Schlussbetrag1 has already been replaced two lines above.
            skontoText = System.Text.RegularExpressions.Regex.Replace(skontoText, "#Schlussbetrag(?!2)", rowFAuftrag.Item("Summen_gesamt") & " EUR")
        End If

        ' The invoice variant of the text follows exactly the same rules as the order text above.
        If Not String.IsNullOrEmpty(skontoTextRec) And rowFAuftrag.Item("bFixFaellig") = 0 Then
            skontoTextRec = Replace(skontoTextRec, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("ZahlungszielTage")).ToString("dd.MM.yyyy"))
            skontoTextRec = Replace(skontoTextRec, "#Datum/Skonto1", Now.Date.AddDays(rowFZahlungsbed.Item("Skonto_Tage")).ToString("dd.MM.yyyy"))
            skontoTextRec = Replace(skontoTextRec, "#Skontobetrag1", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoTextRec = Replace(skontoTextRec, "#Schlussbetrag1", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoTextRec = Replace(skontoTextRec, "#Datum/Skonto2", Now.Date.AddDays(rowFZahlungsbed.Item("lSkontoTage2")).ToString("dd.MM.yyyy"))
            skontoTextRec = Replace(skontoTextRec, "#Skontobetrag2", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("dftSkontoProz2") / 100), 2) & " EUR")
            skontoTextRec = Replace(skontoTextRec, "#Schlussbetrag2", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("dftSkontoProz2") / 100), 2) & " EUR")
            skontoTextRec = Replace(skontoTextRec, "#Schlussbetrag", rowFAuftrag.Item("Summen_gesamt") & " EUR")
        ElseIf Not String.IsNullOrEmpty(skontoTextRec) And rowFAuftrag.Item("bFixFaellig") = 1 Then
            ' Same month rollover as for the order text: a fixed day already past in the target
            ' month moves to the next month.
            If Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")) > CDate(Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy")) Then
                skontoTextRec = Replace(skontoTextRec, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).AddMonths(1).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy"))
            Else
                skontoTextRec = Replace(skontoTextRec, "#Datum/Zahlungsziel", Now.Date.AddDays(rowFZahlungsbed.Item("lTageVorlauf")).ToString(rowFZahlungsbed.Item("lTagVonMonat") & ".MM.yyyy"))
            End If
            skontoTextRec = Replace(skontoTextRec, "#Skontobetrag1", Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoTextRec = Replace(skontoTextRec, "#Schlussbetrag1", rowFAuftrag.Item("Summen_gesamt") - Math.Round(rowFAuftrag.Item("Summen_gesamt") * (rowFZahlungsbed.Item("Skonto_Proz") / 100), 2) & " EUR")
            skontoTextRec = System.Text.RegularExpressions.Regex.Replace(skontoTextRec, "#Schlussbetrag(?!2)", rowFAuftrag.Item("Summen_gesamt") & " EUR")
        End If

        ' Both texts are written back in one statement, with single quotes doubled so they fit
        ' inside the SQL string literals.
        lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Konditionen_Skonto_Text = '" & Replace(skontoText, "'", "''") & "', Konditionen_Skonto_Text_Rechng = '" & Replace(skontoTextRec, "'", "''") & "' WHERE AuftragsNr = '" & appNoSql & "' AND AuftragsKennung = '" & CInt(appType) & "'")
    End Sub

    ''' <summary>
    ''' Converts any value to text and doubles single quotes so it can sit between '...' in SQL.
    ''' Convert.ToString yields an empty string for Nothing, and "a'b" becomes "a''b".
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
