' Creates and maintains stock-related rows in a Lexware database. It handles batch/serial entries
' in FK_SerienNr and warehouse stock rows in FK_LagerBestand. It finds or creates LX_KOSTENSTELLE
' and LX_KOSTENTRAEGER entries by name, and sets minimum stock and storage location in
' FK_ArtikelBestandOptionen. Each method checks for an existing row with a string-built query,
' then updates or reuses that row, or fills a LexCommandBuilder with column/value pairs and runs
' the INSERT it generates. New keys are the value lc.GetMax returns for the key column plus one. A
' failed insert is reported through the Message event or a message box and signalled by a return
' value of 0, Nothing or False.
Imports LexCom
Imports LexCom.Base
Imports LexCom.XSD
Imports RenriRel.frmTransferImport
Imports RestSharp
Imports RestSharp.Authenticators
Imports Sap.Data.SQLAnywhere

Partial Public Class Lexware

    ''' <summary>
    ''' Inserts one FK_SerienNr row for the article and returns its new lID, or 0 if the insert
    ''' fails. The row's quantities start at 0.
    ''' </summary>
    Private Function CreateCharge(ByVal ArtikelID As Integer, ByVal [Charge] As String, ByVal Menge As Double, ByVal LagerID As Integer) As Integer
        Dim cb As New LexCommandBuilder
        ' The function's own name holds the new key from here on, so it is both inserted as lID
        ' and returned.
        CreateCharge = lc.GetMax("FK_SerienNr", "lID") + 1
        cb.AddParameter("lID", CreateCharge, SADbType.Integer)
        cb.AddParameter("lArtikelID", ArtikelID, SADbType.Integer)
        cb.AddParameter("szSerienNr", [Charge])
        ' If the article already has FK_SerienNr rows, the new row takes its fChargenNr flag from
        ' the query's result. Only the article's first entry triggers the marking and profile
        ' choice below.
        If lc.CheckExistance("SELECT fChargenNr FROM FK_SerienNr WHERE lArtikelID = '" & ArtikelID & "'") Then
            cb.AddParameter("fChargenNr", lc.GetValue("SELECT fChargenNr FROM FK_SerienNr WHERE lArtikelID = '" & ArtikelID & "'"), SADbType.Integer)
        Else
            ' The first entry for an article also sets fSerienChargenNr = 1 on the article itself.
            lc.ExecuteNonQuery("UPDATE FK_Artikel SET fSerienChargenNr = 1 WHERE SheetNr = '" & ArtikelID & "'")
            ' The profile setting picks fChargenNr. Chargenartikel always gives 1. CHSN gives 0
            ' only when Menge is exactly 1.0, so 1.0 gives 0 and 2.5 gives 1. Frage asks the user
            ' only for Menge 1.0.
            Select Case selectedProfile.ChargeNeu_0CH_1CHSN_2Frage
                Case ChargenNeu.Chargenartikel
                    cb.AddParameter("fChargenNr", 1, SADbType.Integer)
                    Exit Select
                Case ChargenNeu.CHSN
                    If Menge = 1.0 Then
                        cb.AddParameter("fChargenNr", 0, SADbType.Integer)
                    Else
                        cb.AddParameter("fChargenNr", 1, SADbType.Integer)
                    End If
                    Exit Select
                Case ChargenNeu.Frage
                    If Menge = 1.0 Then
                        ' The dialog text is built from the article's number and description, read
                        ' from FK_Artikel, plus the charge name. Answering Yes stores 0, and No
                        ' stores 1.
                        If MessageBox.Show(lc.GetValue("SELECT 'Artikel: ' + ArtikelNr + '" & vbCrLf & "Bezeichnung: ' + Bezeichnung FROM FK_Artikel WHERE SheetNr = '" & ArtikelID & "'") & _
                                           vbCrLf & "Charge: " & [Charge] & vbCrLf & _
                                           vbCrLf & "als Seriennummernartikel markieren?", "Anlage als Seriennummer?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                            cb.AddParameter("fChargenNr", 0, SADbType.Integer)
                        Else
                            cb.AddParameter("fChargenNr", 1, SADbType.Integer)
                        End If
                    Else
                        cb.AddParameter("fChargenNr", 1, SADbType.Integer)
                    End If
                    Exit Select
            End Select
        End If

        cb.AddParameter("dftMengeGesamt", 0, SADbType.Double)
        cb.AddParameter("dftMengeFrei", 0, SADbType.Double)
        ' The lLagerId column is only filled when lexV is 2018 or higher. For 2017, the INSERT
        ' omits the column and LagerID is ignored.
        If lexV >= 2018 Then
            cb.AddParameter("lLagerId", LagerID, SADbType.Integer)
        End If

        Dim SQLCmnd As SACommand = cb.InsertCommand("FK_SerienNr")

        Try
            lc.ExecuteNonQuery(SQLCmnd)
            RaiseEvent Message("Charge '" & [Charge] & "' wurde erstellt", LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Chargenerstellung Fehler " & ex.Message, LogIcons.Error)
            ' Assigning Nothing to an Integer function result makes it return 0, so callers see 0
            ' on failure.
            CreateCharge = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when no row existed for this article and warehouse and the insert
    ''' succeeded. An existing row is left untouched and gives False, as does a failed insert, which
    ''' also shows a message box.
    ''' </summary>
    Public Shared Function CreateLagerbestand(ByVal itemId As Integer, ByVal qty As Double, lLagerId As Integer) As Boolean
        Dim cb As New LexCommandBuilder

        If Not lc.CheckExistance("SELECT * FROM FK_LagerBestand WHERE lArtikelId = '" & itemId & "' AND lLagerId = '" & lLagerId & "'") Then
            cb.AddParameter("lArtikelId", itemId, SADbType.Integer)
            cb.AddParameter("lLagerId", lLagerId, SADbType.Integer)
            cb.AddParameter("Bestand", qty, SADbType.Double)
            cb.AddParameter("System_created", Now, SADbType.Timestamp)
            cb.AddParameter("System_created_user", "LexShop", SADbType.VarChar)
            cb.AddParameter("System_updated", Now, SADbType.Timestamp)
            cb.AddParameter("System_updated_user", "LexShop", SADbType.VarChar)

            Dim SQLCmnd As SACommand = cb.InsertCommand("FK_LagerBestand")

            Try
                lc.ExecuteNonQuery(SQLCmnd)
            Catch ex As Exception
                MessageBox.Show("Art.ID.: " & itemId & vbCr & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return False
            End Try
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the ID of the LX_KOSTENSTELLE entry whose szBezeichnung equals the given text,
    ''' inserting it first if missing. It returns 0 for a null or empty name or a failed insert.
    ''' </summary>
    Private Function UpdateKostenstelle(ByVal Kostenstelle As String) As Integer
        Dim cb As New LexCommandBuilder
        If String.IsNullOrEmpty(Kostenstelle) Then Return 0
        ' Single quotes are doubled only for the string-built queries, so A'B becomes A''B there.
        ' The raw text goes into the builder's parameters.
        Dim sqlKostenstelle As String = Kostenstelle.Replace("'", "''")

        ' The name serves as both szBezeichnung and szKurz of a new entry, created as not shut
        ' down (bStillgelegt = 0).
        If Not lc.CheckExistance("SELECT * FROM LX_KOSTENSTELLE WHERE szBezeichnung = '" & sqlKostenstelle & "'") Then
            cb.AddParameter("lID_Kostenstelle", lc.GetMax("LX_KOSTENSTELLE", "lID_Kostenstelle") + 1, SADbType.Integer)
            cb.AddParameter("szBezeichnung", Kostenstelle)
            cb.AddParameter("szKurz", Kostenstelle)
            cb.AddParameter("bStillgelegt", 0, SADbType.Integer)
            cb.AddParameter("datErstelltAm", Now, SADbType.Timestamp)
            cb.AddParameter("szUserErstellt", "RenriRel")
            cb.AddParameter("datGeaendertAm", Now, SADbType.Timestamp)
            cb.AddParameter("szUserGeaendert", "RenriRel")
            Dim SQLCmnd As SACommand = cb.InsertCommand("LX_KOSTENSTELLE")
            Try
                lc.ExecuteNonQuery(SQLCmnd)
            Catch ex As Exception
                MessageBox.Show("Kostenstelle " & Kostenstelle & vbCr & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return 0
            End Try
        End If
        ' After a successful insert, the same lookup by name reads back the key just created.
        Return CInt(lc.GetValue("SELECT lID_Kostenstelle FROM LX_KOSTENSTELLE WHERE szBezeichnung = '" & sqlKostenstelle & "'"))
    End Function

    ''' <summary>
    ''' Returns the ID of the LX_KOSTENTRAEGER entry matching the given text, inserting it first if
    ''' missing. It returns 0 for a null or empty name or a failed insert.
    ''' </summary>
    Private Function UpdateKostenträger(ByVal Kostenträger As String) As Integer
        Dim cb As New LexCommandBuilder
        If String.IsNullOrEmpty(Kostenträger) Then Return 0
        Dim sqlKostenträger As String = Kostenträger.Replace("'", "''")

        If Not lc.CheckExistance("SELECT * FROM LX_KOSTENTRAEGER WHERE szBezeichnung = '" & sqlKostenträger & "'") Then
            cb.AddParameter("lID_Kostentraeger", lc.GetMax("LX_KOSTENTRAEGER", "lID_Kostentraeger") + 1, SADbType.Integer)
            cb.AddParameter("szBezeichnung", Kostenträger)
            cb.AddParameter("szKurz", Kostenträger)
            cb.AddParameter("bStillgelegt", 0, SADbType.Integer)
            cb.AddParameter("datErstelltAm", Now, SADbType.Timestamp)
            cb.AddParameter("szUserErstellt", "RenriRel")
            cb.AddParameter("datGeaendertAm", Now, SADbType.Timestamp)
            cb.AddParameter("szUserGeaendert", "RenriRel")
            Dim SQLCmnd As SACommand = cb.InsertCommand("LX_KOSTENTRAEGER")
            Try
                lc.ExecuteNonQuery(SQLCmnd)
            Catch ex As Exception
                MessageBox.Show("Kostenträger " & Kostenträger & vbCr & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return 0
            End Try
        End If
        ' The lookup runs again after an insert, so a freshly created entry's ID is returned.
        Return CInt(lc.GetValue("SELECT lID_Kostentraeger FROM LX_KOSTENTRAEGER WHERE szBezeichnung = '" & sqlKostenträger & "'"))
    End Function

    ''' <summary>
    ''' Only updates an existing option row for warehouse 1 and inserts nothing when none exists.
    ''' </summary>
    Private Sub UpdateMinBestand(ByVal itemID As Integer, ByVal StockQuantityMin As Double)
        ' ToString uses the current culture, so the comma is swapped for a dot. Under a German
        ' culture, 2,5 becomes 2.5 in the SQL text.
        lc.ExecuteNonQuery("UPDATE FK_ArtikelBestandOptionen SET Mindestbestand = '" & StockQuantityMin.ToString.Replace(",", ".") & "' WHERE lArtikelId = '" & itemID & "' AND lLagerId = 1")
    End Sub

    ''' <summary>
    ''' Does nothing unless the profile's ItemLagerortChk is set and Lagerort is non-empty. LagerID
    ''' defaults to warehouse 1.
    ''' </summary>
    Private Sub UpdateLagerort(ByVal itemid As Integer, ByVal Lagerort As String, Optional ByVal LagerID As Integer = 1)
        If Not selectedProfile.ItemLagerortChk Then Exit Sub

        If String.IsNullOrEmpty(Lagerort) Then Exit Sub
        ' An existing option row for this article and warehouse gets only its Lagerort replaced,
        ' and its Mindestbestand is kept.
        If lc.CheckExistance("FK_ArtikelBestandOptionen", "lArtikelId = '" & itemid & "' AND lLagerId = " & LagerID) Then
            lc.ExecuteNonQuery("UPDATE FK_ArtikelBestandOptionen SET Lagerort = '" & Lagerort.Replace("'", "''") & "' WHERE lArtikelId = '" & itemid & "' AND lLagerId = " & LagerID)
        Else
            ' Without an existing row, a new one is inserted with Mindestbestand 0.
            ' UpdateMinBestand can then find it if the warehouse is 1.
            Dim cb As New LexCommandBuilder
            cb.AddParameter("lId", lc.GetMax("FK_ArtikelBestandOptionen", "lId") + 1, SADbType.Integer)
            cb.AddParameter("lArtikelId", itemid, SADbType.Integer)
            cb.AddParameter("lLagerId", LagerID, SADbType.Integer)
            cb.AddParameter("Lagerort", Lagerort)
            cb.AddParameter("Mindestbestand", 0, SADbType.Integer)
            cb.AddParameter("System_created", Now, SADbType.Timestamp)
            cb.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
            cb.AddParameter("System_updated", Now, SADbType.Timestamp)
            cb.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)

            Dim SQLCmnd As SACommand = cb.InsertCommand("FK_ArtikelBestandOptionen")
            Try
                lc.ExecuteNonQuery(SQLCmnd)
            Catch ex As Exception
                ' The failure is only shown to the user, and the caller gets no indication, since
                ' the Sub returns nothing.
                MessageBox.Show("Lagerorteintragung " & Lagerort & vbCr & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            End Try
        End If
    End Sub

End Class
