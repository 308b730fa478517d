' Creates product groups and books batch quantities against order positions in a SQL Anywhere
' database, all through the shared lc helper. CreateClassOfGoods reads the chart-of-accounts name
' from LX_Firma, picks eight posting accounts by tax rate and chart, and inserts an FK_Warengruppe
' row. Chargenabbuchung and Chargenzubuchung first resolve the batch row through GetCharge, which
' creates the batch when it is missing. They then insert a stock-journal link and an
' order-position link, and finally adjust the quantities in FK_SerienNr. New keys come from GetMax
' plus one, failures are reported through the Message event, and the er flag is set on the
' failures that do not end the method early.
Imports RenriRel.Main
Imports Sap.Data.SQLAnywhere
Imports LexCom

Partial Public Class Lexware

    Private Function CreateClassOfGoods(ByVal descr As String, ByVal shortdesc As String, ByVal tax As Double, ByVal parentID As Integer, Optional ByVal id As Integer = 0) As Integer
        ' Eight zero accounts are the default, so when the chart name matches no case below, the
        ' row is inserted with every account set to 0.
        Dim konten As String() = Split("0 0 0 0 0 0 0 0", " ")
        Dim SKR As String
        SKR = lc.GetValue("SELECT szKtoRahmen FROM LX_Firma WHERE lID_Firma=1")
        ' The rate is rounded to two decimals before matching, so 7.004 counts as 7 while a rate
        ' such as 10.7 falls through to Case Else.
        Select Case Math.Round(tax, 2)
            Case 0
                Select Case SKR
                    Case "SKR-01", "DATEV SKR 01", "DATEV SKR-01"
                        konten = Split("8000 8000 8125 8337 3300 3200 3420 3110", " ")
                    Case "SKR-03", "DATEV SKR 03", "DATEV SKR-03"
                        konten = Split("8200 8200 8125 8337 3200 3200 3420 0", " ")
                    Case "SKR-04", "DATEV SKR 04", "DATEV SKR-04"
                        konten = Split("4200 4200 4125 4337 5200 5200 5425 0", " ")
                    Case "SKR-30 (Einzelhandel)"
                        konten = Split("8000 8000 8460 0 3540 3599 3580 0", " ")
                End Select
            Case 7, 5
                Select Case SKR
                    Case "SKR-01", "DATEV SKR 01", "DATEV SKR-01"
                        konten = Split("8540 8000 8405 8529 3540 3000 3580 3620", " ")
                    Case "SKR-03", "DATEV SKR 03", "DATEV SKR-03"
                        konten = Split("8300 8200 8125 8337 3300 3200 3420 3110", " ")
                    Case "SKR-04", "DATEV SKR 04", "DATEV SKR-04"
                        konten = Split("4300 4200 4125 4337 5400 5200 5425 5910", " ")
                    Case "SKR-30 (Einzelhandel)"
                        konten = Split("8540 8000 8460 0 3540 3599 3580 0", " ")
                End Select
            Case 19, 16
                Select Case SKR
                    Case "SKR-01", "DATEV SKR 01", "DATEV SKR-01"
                        konten = Split("8550 8000 8505 8529 3550 3000 3585 3630", " ")
                    Case "SKR-03", "DATEV SKR 03", "DATEV SKR-03"
                        konten = Split("8400 8200 8125 8337 3400 3200 3425 3120", " ")
                    Case "SKR-04", "DATEV SKR 04", "DATEV SKR-04"
                        konten = Split("4400 4200 4125 4337 5400 5200 5425 5920", " ")
                    Case "SKR-30 (Einzelhandel)"
                        konten = Split("8550 8470 8380 0 3550 3599 3585 0", " ")
                End Select
            Case Else
                Select Case SKR
                    Case "SKR-01", "DATEV SKR 01", "DATEV SKR-01"
                        konten = Split("8550 8000 8505 8529 3550 3000 3585 3630", " ")
                    Case "SKR-03", "DATEV SKR 03", "DATEV SKR-03"
                        konten = Split("8400 8200 8125 8337 3400 3200 3425 3120", " ")
                    Case "SKR-04", "DATEV SKR 04", "DATEV SKR-04"
                        konten = Split("4400 4200 4125 4337 5400 5200 5425 5920", " ")
                    Case "SKR-30 (Einzelhandel)"
                        konten = Split("8550 8470 8380 0 3550 3599 3585 0", " ")
                End Select
                ' For other rates the tax tables are searched, and the matched chart accounts are
                ' partly overwritten by what they return.
                Dim lSteuer As Integer
                ' The Replace turns a decimal comma from the current culture into a point, so 10,7
                ' is compared as '10.7'.
                lSteuer = lc.GetValue("SELECT lNr FROM BH_STEUERSCHLUESSEL WHERE  szKurz LIKE 'UST%' AND dftProzent= '" & CStr(tax).Replace(",", ".") & "'")
                Dim lKTOUst As Integer
                ' Only entries already valid now are considered, sorted newest first, so the most
                ' recent validity start that is not in the future leads the result.
                lKTOUst = lc.GetValue("SELECT lKonto FROM BH_STEUERAUTOMATIK WHERE lSteuer = '" & lSteuer & "' AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC")
                ' The same percentage is looked up again under the VST key, and its account
                ' replaces index 4, the domestic goods-receipt account.
                lSteuer = lc.GetValue("SELECT lNr FROM BH_STEUERSCHLUESSEL WHERE  szKurz LIKE 'VST%' AND dftProzent= '" & CStr(tax).Replace(",", ".") & "'")
                konten(4) = lc.GetValue("SELECT lKonto FROM BH_STEUERAUTOMATIK WHERE lSteuer = '" & lSteuer & "' AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC")
                ' Without an output-tax account the method returns -1 and inserts nothing, so
                ' callers must treat -1 as a failure rather than a group number.
                If lKTOUst = 0 Then Return -1
                konten(0) = lKTOUst
        End Select

        Dim cb As New LexCommandBuilder
        cb.AddParameter("Parent", parentID, SADbType.Integer)
        cb.AddParameter("Bezeichnung", descr)
        ' Mid keeps at most the first 20 characters, and a shorter text is kept whole. The result
        ' is then lowercased.
        cb.AddParameter("Bezeichnung_kurz", LCase(Mid(shortdesc, 1, 20)))
        cb.AddParameter("ArtikelRabattgrp", "")
        ' Indexes 0 to 3 fill the sales accounts and indexes 4 to 7 the goods-receipt accounts, in
        ' the same order as the split strings above.
        cb.AddParameter("Kontierung_inland", konten(0), SADbType.Integer)
        cb.AddParameter("Kontierung_ausland", konten(1), SADbType.Integer)
        cb.AddParameter("Kontierung_EG_steuerfrei", konten(2), SADbType.Integer)
        cb.AddParameter("lKontierung_Bau", konten(3), SADbType.Integer)
        cb.AddParameter("lKontierungWE_inland", konten(4), SADbType.Integer)
        cb.AddParameter("lKontierungWE_ausland", konten(5), SADbType.Integer)
        cb.AddParameter("lKontierungWE_EG_steuerfrei", konten(6), SADbType.Integer)
        cb.AddParameter("lKontierungWE_Bau", konten(7), SADbType.Integer)
        cb.AddParameter("fKalkAutoUpdate", 1, SADbType.Integer)

        cb.AddParameter("System_created", Now, SADbType.Date)
        cb.AddParameter("System_created_user", "RenriRel")
        cb.AddParameter("System_updated", Now, SADbType.Date)
        cb.AddParameter("System_updated_user", "RenriRel")
        ' An id of 0 asks for the next free number: with a current maximum of 12 the group gets
        ' 13.
        If id = 0 Then id = lc.GetMax("FK_Warengruppe", "WarenGrpNr") + 1
        cb.AddParameter("WarenGrpNr", id, SADbType.Integer)
        Dim SQL As SACommand = cb.InsertCommand("FK_Warengruppe")
        ' An insert failure only logs and sets er, so execution still reaches the message box and
        ' returns the id even though no row was written.
        Try
            lc.ExecuteNonQuery(SQL)
            RaiseEvent Message("neue Warengruppe hinzugefügt", frmTransferImport.LogIcons.Success)
        Catch ex As Exception

            RaiseEvent Message("Error 1215, Anlegen der Warengruppe " & descr & " fehlgeschlagen", frmTransferImport.LogIcons.Error)
            er = True
        End Try
        ' This modal box appears after every attempt, including failed inserts, and blocks until
        ' the user confirms.
        MessageBox.Show("Bitte überprüfen Sie die Konten der Warengruppe: " & descr, "Info", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return id
    End Function

    ''' <summary>
    ''' Removes a batch quantity from stock for one order position and returns False only when the
    ''' order-link step fails.
    ''' </summary>
    Private Function Chargenabbuchung(ByVal ArtikelID As Integer, ByVal Charge As String, ByVal Menge As Double, ByVal Pos_lNr As Integer, ByVal AuftragsNr As String, ByVal AuftragsKennung As Integer, ByVal LagerID As Integer, ByVal LagerjounalID As Integer) As Boolean
        ' If the batch does not exist yet, GetCharge creates it with Menge before any link rows
        ' reference its id.
        Dim SerienNrID As Integer = GetCharge(ArtikelID, Charge, Menge, LagerID)

        Dim cb As New LexCommandBuilder
        cb.AddParameter("lID", lc.GetMax("FK_LagerjournalSerienNr", "lID") + 1, SADbType.Integer)
        cb.AddParameter("lSerienNrID", SerienNrID, SADbType.Integer)
        cb.AddParameter("lLagerjournalID", LagerjounalID, SADbType.Integer)
        ' The count field is always 1. The actual, possibly fractional, quantity travels in
        ' dftMenge.
        cb.AddParameter("lMenge", 1, SADbType.Integer)
        cb.AddParameter("dftMenge", Menge, SADbType.Double)

        Dim SQL As SACommand = cb.InsertCommand("FK_LagerjournalSerienNr")
        ' A failure here sets er but does not stop the method, so the order link and the quantity
        ' update are still attempted.
        Try
            lc.ExecuteNonQuery(SQL)
        Catch ex As Exception
            RaiseEvent Message("Error 1300, Lagerbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try

        cb = New LexCommandBuilder
        cb.AddParameter("lID", lc.GetMax("FK_SerNrAuftPos", "lID") + 1, SADbType.Integer)
        cb.AddParameter("lAuftragsPosID", Pos_lNr, SADbType.Integer)
        cb.AddParameter("szAuftragsNr", AuftragsNr)
        cb.AddParameter("lAuftragsKennung", AuftragsKennung, SADbType.Integer)
        cb.AddParameter("lSerienNrID", SerienNrID, SADbType.Integer)
        cb.AddParameter("lArtikelID", ArtikelID, SADbType.Integer)
        cb.AddParameter("dftMenge", Menge, SADbType.Double)
        SQL = cb.InsertCommand("FK_SerNrAuftPos")
        Try
            lc.ExecuteNonQuery(SQL)
            ' Only the free quantity drops and the total stays unchanged: free 10 minus Menge 2.5
            ' leaves 7.5. Single quotes in the batch number are doubled so it fits inside the
            ' literal.
            lc.ExecuteNonQuery("UPDATE FK_SerienNr SET dftMengeFrei = dftMengeFrei - '" & Menge.ToString.Replace(",", ".") & "' WHERE lLagerId = '" & LagerID & "' AND szSerienNr = '" & Charge.Replace("'", "''") & "' AND lArtikelID = '" & ArtikelID & "'")
            RaiseEvent Message("Charge '" & Charge & "' wurde gebucht", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Chargenbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
            ' Returning here leaves any journal row written above in place.
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Mirrors Chargenabbuchung step for step, except that the final update increases the stock
    ''' instead of reducing it.
    ''' </summary>
    Private Function Chargenzubuchung(ByVal ArtikelID As Integer, ByVal Charge As String, ByVal Menge As Double, ByVal Pos_lNr As Integer, ByVal AuftragsNr As String, ByVal AuftragsKennung As Integer, ByVal LagerID As Integer, ByVal LagerjounalID As Integer) As Boolean
        Dim SerienNrID As Integer = GetCharge(ArtikelID, Charge, Menge, LagerID)

        Dim cb As New LexCommandBuilder
        cb.AddParameter("lID", lc.GetMax("FK_LagerjournalSerienNr", "lID") + 1, SADbType.Integer)
        cb.AddParameter("lSerienNrID", SerienNrID, SADbType.Integer)
        cb.AddParameter("lLagerjournalID", LagerjounalID, SADbType.Integer)
        cb.AddParameter("lMenge", 1, SADbType.Integer)
        cb.AddParameter("dftMenge", Menge, SADbType.Double)

        Dim SQL As SACommand = cb.InsertCommand("FK_LagerjournalSerienNr")
        Try
            lc.ExecuteNonQuery(SQL)
        Catch ex As Exception
            RaiseEvent Message("Error 1300, Lagerbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try

        cb = New LexCommandBuilder
        cb.AddParameter("lID", lc.GetMax("FK_SerNrAuftPos", "lID") + 1, SADbType.Integer)
        cb.AddParameter("lAuftragsPosID", Pos_lNr, SADbType.Integer)
        cb.AddParameter("szAuftragsNr", AuftragsNr)
        cb.AddParameter("lAuftragsKennung", AuftragsKennung, SADbType.Integer)
        cb.AddParameter("lSerienNrID", SerienNrID, SADbType.Integer)
        cb.AddParameter("lArtikelID", ArtikelID, SADbType.Integer)
        cb.AddParameter("dftMenge", Menge, SADbType.Double)
        SQL = cb.InsertCommand("FK_SerNrAuftPos")
        Try
            lc.ExecuteNonQuery(SQL)
            ' Both free and total quantities grow: with free 3, total 5 and Menge 2 they become 5
            ' and 7.
            lc.ExecuteNonQuery("UPDATE FK_SerienNr SET dftMengeFrei = dftMengeFrei + '" & Menge.ToString.Replace(",", ".") & "', dftMengeGesamt = dftMengeGesamt + '" & Menge.ToString.Replace(",", ".") & "' WHERE lLagerId = '" & LagerID & "' AND szSerienNr = '" & Charge.Replace("'", "''") & "' AND lArtikelID = '" & ArtikelID & "'")
            RaiseEvent Message("Charge '" & Charge & "' wurde gebucht", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Chargenbuchung Fehler " & ex.Message, frmTransferImport.LogIcons.Error)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the lID of the batch identified by warehouse, article and batch number, creating it
    ''' through CreateCharge when no row matches.
    ''' </summary>
    Private Function GetCharge(ByVal ArtikelID As Integer, ByVal Charge As String, ByVal Menge As Double, ByVal LagerID As Integer) As Integer
        Dim SerienNrID As Integer

        ' The existence check and the fetch use the same filter, so the value read below belongs
        ' to the row whose existence was just confirmed.
        If lc.CheckExistance("SELECT lID FROM FK_SerienNr WHERE lLagerId = '" & LagerID & "' AND lArtikelID = '" & ArtikelID & "' AND szSerienNr = '" & Charge.Replace("'", "''") & "'") Then
            SerienNrID = lc.GetValue("SELECT lID FROM FK_SerienNr WHERE lLagerId = '" & LagerID & "' AND lArtikelID = '" & ArtikelID & "' AND szSerienNr = '" & Charge.Replace("'", "''") & "'")
        Else
            ' Menge is passed on so the new batch can start with the quantity being booked.
            SerienNrID = CreateCharge(ArtikelID, Charge, Menge, LagerID)
        End If

        Return SerienNrID
    End Function


End Class
