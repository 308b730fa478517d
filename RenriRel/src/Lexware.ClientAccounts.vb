' Creates or updates customer-related master rows in the accounting database through SQL Anywhere
' commands. These rows are SEPA mandates, debtor accounts in the chart of accounts, payment terms,
' industries, sales representatives and customer groups. Each method first looks for a matching
' row by text or key, and builds an insert with a LexCommandBuilder only when none is found. New
' keys are the current column maximum plus one. For that reason, the payment-terms, industry,
' representative and group helpers retry a failed insert by jumping back to rebuild the command
' with a freshly read maximum, up to 1000 times. Outcomes are reported through the Message event
' or through the return value rather than by exceptions.
Imports Lexware
Imports Sap.Data.SQLAnywhere
Imports System.Data
Imports System.Math
Imports System.Data.SqlClient
Imports System.Web
Imports RenriRel.SharedClass


Partial Public Class Lexware

    ''' <summary>
    ''' Returns True when the final insert or update runs without an exception; exceptions from the
    ''' lookups before it are not caught here. If the payment has no mandate number, the customer
    ''' gets one mandate matched by customer id, numbered with the customer number and filled with
    ''' fixed defaults. If it has one, the row is matched by that number and filled from
    ''' payment.SEPA.
    ''' </summary>
    Private Function UpdateSEPAMandat(ByVal KundenNr As String, ByVal payment As IPlugin.PaymentMethod, ByVal OrderDate As DateTime) As Boolean
        Dim sc As New LexCommandBuilder
        Dim cmd As SACommand
        Dim mandatID As Integer
        ' The customer's SheetNr serves as lCustomerId both for finding the mandate and for the
        ' stored row.
        Dim lCustomerId As Integer = lc.GetValue("SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & Replace(KundenNr, "'", "''") & "'")
        If String.IsNullOrEmpty(payment.SEPA.MandateNr) Then
            If lc.CheckExistance("FK_SEPAMandat", "lCustomerId = " & lCustomerId) Then
                mandatID = lc.GetValue("SELECT lID FROM FK_SEPAMandat WHERE lCustomerId = " & lCustomerId)
            Else
                ' A new mandate id is the column maximum plus one.
                mandatID = lc.GetMax("FK_SEPAMandat", "lID") + 1
            End If
            sc.AddParameter("lID", mandatID, SADbType.Integer)
            sc.AddParameter("szMandateNr", KundenNr, SADbType.VarChar)
            sc.AddParameter("lType", 0, SADbType.Integer)
            sc.AddParameter("lRecurrent", 1, SADbType.Integer)
            sc.AddParameter("lStatus", 1, SADbType.Integer)
            ' Only the date part of the order is kept, and validity, last use and expiration are
            ' all set exactly two years after that day.
            sc.AddParameter("datCreated", OrderDate.Date, SADbType.TimeStamp)
            sc.AddParameter("datValidTo", OrderDate.Date.AddYears(2), SADbType.TimeStamp)
            sc.AddParameter("datFirstUse", OrderDate.Date, SADbType.TimeStamp)
            sc.AddParameter("datLastUse", OrderDate.Date.AddYears(2), SADbType.TimeStamp)
            sc.AddParameter("datReception", OrderDate.Date, SADbType.TimeStamp)
            sc.AddParameter("datExpiration", OrderDate.Date.AddYears(2), SADbType.TimeStamp)
            sc.AddParameter("lCustomerId", lCustomerId, SADbType.Integer)
            ' An existing mandate for this customer is updated in place under its own lID;
            ' otherwise a new row is inserted.
            If lc.CheckExistance("FK_SEPAMandat", "lCustomerId = " & lCustomerId) Then
                cmd = sc.UpdateCommand("FK_SEPAMandat", "lID='" & mandatID & "'")
            Else
                cmd = sc.InsertCommand("FK_SEPAMandat")
            End If
        Else
            mandatID = lc.GetValue("SELECT lID FROM FK_SEPAMandat WHERE szMandateNr = '" & Replace(payment.SEPA.MandateNr, "'", "''") & "'")
            ' A result of 0 is treated as no mandate with this number, so a new id is allocated
            ' and the row is inserted below.
            If mandatID = 0 Then mandatID = lc.GetMax("FK_SEPAMandat", "lID") + 1
            sc.AddParameter("lID", mandatID, SADbType.Integer)
            sc.AddParameter("szMandateNr", payment.SEPA.MandateNr, SADbType.VarChar)
            sc.AddParameter("lType", payment.SEPA.lType, SADbType.Integer)
            sc.AddParameter("lRecurrent", payment.SEPA.lRecurrent, SADbType.Integer)
            sc.AddParameter("lStatus", payment.SEPA.lStatus, SADbType.Integer)
            sc.AddParameter("datCreated", payment.SEPA.datCreated, SADbType.TimeStamp)
            sc.AddParameter("datValidTo", payment.SEPA.datValidTo, SADbType.TimeStamp)
            sc.AddParameter("datFirstUse", payment.SEPA.datFirstUse, SADbType.TimeStamp)
            sc.AddParameter("datLastUse", payment.SEPA.datLastUse, SADbType.TimeStamp)
            ' Only this branch writes datRevokedAt.
            sc.AddParameter("datRevokedAt", payment.SEPA.datRevokedAt, SADbType.TimeStamp)
            sc.AddParameter("datReception", payment.SEPA.datReception, SADbType.TimeStamp)
            sc.AddParameter("datExpiration", payment.SEPA.datExpiration, SADbType.TimeStamp)
            sc.AddParameter("lCustomerId", lCustomerId, SADbType.Integer)
            ' Here the choice depends on the mandate id, not the customer, so the update also
            ' assigns an existing mandate number to this customer's lCustomerId.
            If lc.CheckExistance("FK_SEPAMandat", "lID = " & mandatID) Then
                cmd = sc.UpdateCommand("FK_SEPAMandat", "lID='" & mandatID & "'")
            Else
                cmd = sc.InsertCommand("FK_SEPAMandat")
            End If
        End If
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Ensures a debtor account exists in BH_Kontenplan and returns the number actually used, which
    ''' can differ from accNo. An existing account is returned untouched. A failed insert is logged,
    ''' and the number is still returned.
    ''' </summary>
    Private Function CreateDebtorsAccount(ByVal accNo As Integer, ByVal name As String, Optional ByVal contractor As Boolean = False) As Integer
        Dim sc As New LexCommandBuilder
        sc.AddParameter("szBezeichnung", name, SADbType.VarChar)
        ' Category 256 is used when contractor is set, 128 otherwise.
        sc.AddParameter("ulKategorie", IIf(contractor, 256, 128), SADbType.Integer)
        sc.AddParameter("ulKontoart", 0, SADbType.Integer)
        sc.AddParameter("bBebucht", 0, SADbType.Integer)
        sc.AddParameter("bAnzeigen", 1, SADbType.Integer)
        sc.AddParameter("lEU", 0, SADbType.Integer)
        sc.AddParameter("lAktiva", 0, SADbType.Integer)
        sc.AddParameter("lPassiva", 0, SADbType.Integer)
        sc.AddParameter("lGuV", 0, SADbType.Integer)
        sc.AddParameter("lBwa1", 0, SADbType.Integer)
        sc.AddParameter("lBwa2", 0, SADbType.Integer)
        sc.AddParameter("lBwa3", 0, SADbType.Integer)
        sc.AddParameter("lBwa4", 0, SADbType.Integer)
        sc.AddParameter("lBwa5", 0, SADbType.Integer)
        sc.AddParameter("bDatevAutomatik", 0, SADbType.Integer)
        sc.AddParameter("lParam", 0, SADbType.Integer)
        sc.AddParameter("dftParamDM", 0, SADbType.Double)
        sc.AddParameter("dftParamEUR", 0, SADbType.Double)
        sc.AddParameter("bNegativ", 0, SADbType.Integer)
        sc.AddParameter("lBankverbindung", 0, SADbType.Integer)
        sc.AddParameter("lDebitorKreditor", 0, SADbType.Integer)
        ' Both timestamps are passed as formatted text with milliseconds.
        sc.AddParameter("datErstellt", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        sc.AddParameter("szUserErstellt", "RenriRel", SADbType.VarChar)
        sc.AddParameter("datGeaendert", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        sc.AddParameter("szUserGeaendert", "RenriRel", SADbType.VarChar)
        Dim cmd As SACommand

        ' Numbers shorter than five characters are replaced by the highest free number at or below
        ' 69999. For example, accNo 1234 with 69999 and 69998 already taken yields 69997.
        If accNo.ToString.Length < 5 Then
            accNo = 69999
            Do Until Not lc.CheckExistance("BH_Kontenplan", "lNr='" & accNo & "'")
                accNo = accNo - 1
            Loop
            RaiseEvent Message("mit dieser Kundennummer kann im Lexware kein Debitorenkonto erstellt werden, es wird ein Debitorenkonto mit einer Nummer aus dem Nummernkreis erstellt.", frmTransferImport.LogIcons.Info)
        End If
        ' After the fallback this check is false, because the loop stopped on a free number, so
        ' the insert path is taken.
        If lc.CheckExistance("BH_Kontenplan", "lNr='" & accNo & "'") Then
            Return accNo
        Else
            sc.AddParameter("lNr", accNo, SADbType.Integer)
            cmd = sc.InsertCommand("BH_KONTENPLAN")
            Try
                lc.ExecuteNonQuery(cmd)
                RaiseEvent Message("Debitorenkonto erstellt", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                RaiseEvent Message("Error 1208 " & accNo & ": CreateDebit, " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try
        End If
        Return accNo
    End Function

    ''' <summary>
    ''' Returns the Name of a payment-terms row that matches the payment method text, creating one
    ''' when neither its name nor its invoice discount text matches. Names are cut to 20 characters;
    ''' for example, a 25-character text is stored and matched by its first 20.
    ''' </summary>
    Public Function CreatePaymentTerms(ByVal p As IPlugin.PaymentMethod) As String
        Dim Counter As Integer = 0
        ' Nothing becomes an empty string, so the Length check and the comparisons below always
        ' get a string.
        If String.IsNullOrEmpty(p.MethodText) Then p.MethodText = ""
        Dim NameText As String
        If p.MethodText.Length > 20 Then
            NameText = p.MethodText.Substring(0, 20)
        Else
            NameText = p.MethodText
        End If
        ' VB And evaluates both sides, so the existence query runs even for empty text. Empty text
        ' skips creation and goes straight to the lookups at the end.
        If p.MethodText <> "" And Not lc.CheckExistance("FK_Zahlungsbed", "Name = '" & Replace(NameText, "'", "''") & "' OR Skonto_Text_Rechnung = '" & Replace(p.MethodText, "'", "''") & "'") Then
            ' Numeric text that names an existing LNr is taken as a reference to that row, and its
            ' Name is returned without inserting.
            If IsNumeric(p.MethodText) And lc.CheckExistance("FK_Zahlungsbed", "LNr = '" & Replace(p.MethodText, "'", "''") & "'") Then
                Return lc.GetValue("FK_Zahlungsbed", "LNr = '" & Replace(p.MethodText, "'", "''") & "'", "Name")
            End If
            Dim cmd As SACommand
15:         Dim sc As New LexCommandBuilder
            sc.AddParameter("Name", NameText, SADbType.VarChar)
            sc.AddParameter("Skonto_Tage", 0, SADbType.Integer)
            sc.AddParameter("Skonto_Proz", 0, SADbType.Integer)
            sc.AddParameter("ZahlungszielTage", 0, SADbType.Integer)
            sc.AddParameter("dftSkontoProz2", 0, SADbType.Integer)
            sc.AddParameter("lSkontoTage2", 0, SADbType.Integer)
            ' LNr is read again on each pass, so a retry after a failed insert tries the next
            ' maximum.
            sc.AddParameter("LNr", lc.GetMax("FK_Zahlungsbed", "LNr") + 1, SADbType.Integer)
            cmd = sc.InsertCommand("FK_Zahlungsbed")
            Try
                lc.ExecuteNonQuery(cmd)
                RaiseEvent Message("Zahlungsbedingung erstellt", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                ' On failure, control jumps back to label 15, which rebuilds the builder and the
                ' command. After 1000 retries the error is logged, and the final lookup still
                ' runs.
                If Counter < 1000 Then
                    Counter += 1
                    GoTo 15
                Else
                    RaiseEvent Message("Error 1209" & p.MethodText & ": Create, " & ex.Message, frmTransferImport.LogIcons.Error)
                    er = True
                End If
            End Try
        End If
        ' The truncated name is checked first. Otherwise the method returns the Name of the row
        ' whose discount text equals the full method text, which covers rows stored under a
        ' different name.
        If lc.CheckExistance("FK_Zahlungsbed", "Name = '" & Replace(NameText, "'", "''") & "'") Then
            Return NameText
        Else
            Return lc.GetValue("FK_Zahlungsbed", "Skonto_Text_Rechnung = '" & Replace(p.MethodText, "'", "''") & "'", "Name")
        End If

    End Function

    ''' <summary>
    ''' Returns the lID of the industry named Branche, converted to a String, and inserts a row with
    ''' the maximum lID plus one when the name is new. Existing or empty names are only looked up.
    ''' After 1000 failed inserts it returns 0, which becomes "0".
    ''' </summary>
    Private Function CreateBranche(ByVal Branche As String) As String
        Dim lID As Integer
        Dim Counter As Integer = 0
        If Not lc.CheckExistance("FK_Branchen", "szBezeichnung = '" & Replace(Branche, "'", "''") & "'") And Branche <> "" Then
            Dim cmd As SACommand


18:         Dim sc As New LexCommandBuilder
            sc.AddParameter("szBezeichnung", Branche, SADbType.VarChar)
            ' This is read on each pass through label 18, so every retry uses the current maximum.
            lID = lc.GetMax("FK_Branchen", "lID") + 1
            sc.AddParameter("lID", lID, SADbType.Integer)
            cmd = sc.InsertCommand("FK_Branchen")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                If Counter < 1000 Then
                    Counter += 1
                    ' Jumps back to label 18 to rebuild the command for another attempt.
                    GoTo 18
                Else
                    RaiseEvent Message("Branche " & Branche & " nicht erstellt" & ex.Message, frmTransferImport.LogIcons.Error)
                    Return 0
                End If
            End Try
        Else
            lID = lc.GetValue("SELECT lID FROM FK_Branchen WHERE szBezeichnung = '" & Replace(Branche, "'", "''") & "'")
        End If
        Return lID
    End Function

    ''' <summary>
    ''' Follows the same lookup-or-insert pattern for sales representatives and returns the lID as a
    ''' String, or "" after 1000 failed inserts. An existing name is first reactivated by clearing
    ''' bInaktiv.
    ''' </summary>
    Private Function CreateVertreter(ByVal Vertreter As String) As String
        Dim lID As Integer
        Dim Counter As Integer = 0
        If Not lc.CheckExistance("FK_Vertreter", "szBezeichnung = '" & Replace(Vertreter, "'", "''") & "'") And Vertreter <> "" Then
            Dim cmd As SACommand


20:         Dim sc As New LexCommandBuilder
            lID = lc.GetMax("FK_Vertreter", "lID") + 1
            sc.AddParameter("lID", lID, SADbType.Integer)
            sc.AddParameter("szBezeichnung", Vertreter, SADbType.VarChar)
            sc.AddParameter("bInaktiv", 0, SADbType.Integer)
            cmd = sc.InsertCommand("FK_Vertreter")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                ' Each retry goes back to label 20 and recomputes the maximum lID before inserting
                ' again.
                If Counter < 1000 Then
                    Counter += 1
                    GoTo 20
                Else
                    RaiseEvent Message("Vertreter " & Vertreter & " nicht erstellt" & ex.Message, frmTransferImport.LogIcons.Error)
                    Return ""
                End If
            End Try
        Else
            ' Runs for any name that already exists, so a representative marked inactive becomes
            ' active again once it is referenced here.
            lc.ExecuteNonQuery("UPDATE FK_Vertreter SET bInaktiv = 0 WHERE szBezeichnung = '" & Replace(Vertreter, "'", "''") & "'")
            lID = lc.GetValue("SELECT lID FROM FK_Vertreter WHERE szBezeichnung = '" & Replace(Vertreter, "'", "''") & "'")
        End If
        Return lID
    End Function

    ''' <summary>
    ''' Returns the customer group's lID as a String, inserting a group with the maximum lID plus
    ''' one when the name is unknown and not empty. After 1000 failed inserts it returns "".
    ''' </summary>
    Private Function CreateKundengruppe(ByVal Gruppe As String) As String
        Dim lID As Integer
        Dim Counter As Integer = 0
        If Not lc.CheckExistance("FK_Kundengruppen", "szBezeichnung = '" & Replace(Gruppe, "'", "''") & "'") And Gruppe <> "" Then
            Dim cmd As SACommand


19:         Dim sc As New LexCommandBuilder
            sc.AddParameter("szBezeichnung", Gruppe, SADbType.VarChar)
            lID = lc.GetMax("FK_Kundengruppen", "lID") + 1
            sc.AddParameter("lID", lID, SADbType.Integer)
            cmd = sc.InsertCommand("FK_Kundengruppen")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                If Counter < 1000 Then
                    Counter += 1
                    ' Jumps back to label 19, recreating the builder and reading a fresh maximum
                    ' lID for the next attempt.
                    GoTo 19
                Else
                    RaiseEvent Message("Kundenruppe " & Gruppe & " nicht erstellt" & ex.Message, frmTransferImport.LogIcons.Error)
                    Return ""
                End If
            End Try
        Else
            ' Covers both existing names and an empty name, returning whatever lID the lookup
            ' finds for that text.
            lID = lc.GetValue("SELECT lID FROM FK_Kundengruppen WHERE szBezeichnung = '" & Replace(Gruppe, "'", "''") & "'")
        End If
        Return lID
    End Function


End Class
