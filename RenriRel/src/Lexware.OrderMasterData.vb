' Writes order data and the records an order depends on into the FK_ tables of a SQL Anywhere
' database, through the shared connection helper lc. UpdateOrderfreifelder copies the non-empty
' free-text fields of an order onto an existing FK_Auftrag row. CreateProjekt inserts a project
' row and two project address rows, using CreateBearbeiter to add the editor's name to
' FK_Bearbeiter if it is missing. New keys are taken as the current maximum plus one. Failed
' inserts are retried with freshly read keys, and the final failures are reported through the
' Message event and, where the code sets it, the shared er flag.
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Security.Cryptography
Imports System.Xml
Imports RenriRel.Main
Imports Sap.Data.SQLAnywhere

Partial Public Class Lexware

    ''' <summary>
    ''' Fills the user-defined columns and the header text of the one FK_Auftrag row matched by
    ''' order number and AuftragsKennung; each field is a separate UPDATE, so fields already written
    ''' stay written if a later statement throws.
    ''' </summary>
    Public Sub UpdateOrderfreifelder(order As IPlugin.Order, AuftragsNr As String, AuftragsKennung As Integer)
        ' An empty or null field is skipped, so the stored value is kept rather than cleared.
        If Not String.IsNullOrEmpty(order.OrderInfo) Then
            ' Doubling single quotes keeps the value inside the SQL string literal; the integer
            ' AuftragsKennung is compared as a quoted string.
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined1='" & Replace(order.OrderInfo, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfo2) Then
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined2='" & Replace(order.OrderInfo2, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfo3) Then
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined3='" & Replace(order.OrderInfo3, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfo4) Then
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined4='" & Replace(order.OrderInfo4, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfo5) Then
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined5='" & Replace(order.OrderInfo5, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfo6) Then
            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined6='" & Replace(order.OrderInfo6, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
        End If
        If Not String.IsNullOrEmpty(order.OrderInfoVor) Then
            ' OrderInfoVor is added to the existing header text instead of replacing it, so the
            ' current text is read first.
            Dim openinfo = lc.GetValue("SELECT Texte_Kopftext FROM FK_Auftrag WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
            If String.IsNullOrEmpty(openinfo) Then
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Texte_Kopftext = '" & Replace(order.OrderInfoVor, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
            Else
                ' The stored text is escaped again because it is placed back into a literal;
                ' existing "A" with new "B" becomes "A", a line break, then "B".
                lc.ExecuteNonQuery("UPDATE FK_Auftrag SET Texte_Kopftext = '" & Replace(openinfo, "'", "''") & vbNewLine & Replace(order.OrderInfoVor, "'", "''") & "' WHERE AuftragsNr = '" & Replace(AuftragsNr, "'", "''") & "' AND AuftragsKennung = '" & AuftragsKennung & "'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts one FK_KalkStammdaten row of type 2 with a fixed calculation XML whose six items are
    ''' all zero, and returns its new lID as a string, or an empty string after repeated failure.
    ''' </summary>
    Private Function CreateKalkStammdaten() As String
        Dim errors As Integer = 0
        Dim KalkID As Integer
' Any failed insert jumps back here, which builds a new parameter set and reads the maximum lID
' again, so an id taken in the meantime is not reused. The counter allows 1000 retries; the 1001st
' failure gives up.
Inserttry:
        Dim p As New LexCommandBuilder
10:     p.AddParameter("lCalcType", 2, SADbType.Integer)
20:     p.AddParameter("szCalcXML", "<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?><Calculation><ID></ID><Type></Type><Name></Name><CalcItem><Name>Kalkulationsgrundlage</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>1</AbsoluteValue><ItemType>2</ItemType></CalcItem><CalcItem><Name>Lohnnebenkosten</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>0</AbsoluteValue><ItemType>0</ItemType></CalcItem><CalcItem><Name>Gemeinkosten</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>0</AbsoluteValue><ItemType>0</ItemType></CalcItem><CalcItem><Name>Gewinn</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>0</AbsoluteValue><ItemType>3</ItemType></CalcItem><CalcItem><Name>Kundenrabatt</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>0</AbsoluteValue><ItemType>4</ItemType></CalcItem><CalcItem><Name>Kundenskonto</Name><Value>0.0000</Value><NegativeValue>0</NegativeValue><AbsoluteValue>0</AbsoluteValue><ItemType>5</ItemType></CalcItem></Calculation>", SADbType.VarChar)
40:     KalkID = lc.GetMax("FK_KalkStammdaten", "lID") + 1
50:     p.AddParameter("lID", KalkID, SADbType.Integer)
60:     Dim cmd = p.InsertCommand("FK_KalkStammdaten")
65:     Try
70:         lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
80:         If errors < 1000 Then
85:             errors = errors + 1
            Else
90:             RaiseEvent Message("Kalk.Stammdaten konnte nicht erstellt werden" & ex.Message, frmTransferImport.LogIcons.Error)
                ' No id is returned on giving up, and er is not set here.
                Return ""
            End If
95:         GoTo Inserttry
        End Try
110:    Return KalkID
    End Function


    ''' <summary>
    ''' Makes sure a non-empty editor name exists in FK_Bearbeiter and returns that name itself, not
    ''' its BearbeiterNr, so callers store the text.
    ''' </summary>
    Private Function CreateBearbeiter(bearbeiter As String) As String
10:     If (Not lc.CheckExistance("FK_Bearbeiter", "Text = '" & Replace(bearbeiter, "'", "''") & "'")) And Not String.IsNullOrEmpty(bearbeiter) Then
            ' BearbeiterNr is the highest existing number plus one, for example 7 when the largest
            ' is 6.
            Dim BearbeiterNr As Object
20:         BearbeiterNr = lc.GetMax("FK_Bearbeiter", "BearbeiterNr") + 1
30:         Dim p As New LexCommandBuilder
40:         p.AddParameter("BearbeiterNr", BearbeiterNr, SADbType.Integer)
50:         p.AddParameter("Text", bearbeiter, SADbType.VarChar)
60:         Dim cmd As SACommand = p.InsertCommand("FK_Bearbeiter")
65:         Try
70:             lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                ' Unlike the other inserts in this file, a failed editor insert is not retried.
                er = True
80:             RaiseEvent Message("Bearbeiter " & bearbeiter & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                ' Returning an empty string on failure makes the caller store no editor.
                Return ""
            End Try
        End If

110:    If String.IsNullOrEmpty(bearbeiter) Then
            ' Null or empty input gives an empty string, and nothing is inserted for it.
            Return ""
        End If
        ' Reached both when the name already existed and after a successful insert.
        Return bearbeiter

    End Function

    ''' <summary>
    ''' Returns the project number to store on the order: the given number when the project exists
    ''' or was created, or an empty string when it cannot be created or may not be.
    ''' </summary>
    Public Function CreateProjekt(ProjektNr As String, Matchcode As String, KundenNr As Object, Order As IPlugin.Order) As String
        If (selectedProfile.OrderProjektCreateChk AndAlso Not lc.CheckExistance("SELECT ProjektNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(ProjektNr, "'", "''") & "'")) And ProjektNr <> "" AndAlso Not String.IsNullOrEmpty(KundenNr) Then
            'conditions met: project creation is enabled, the project does not exist yet, the order has a project-number and a client-number.
            Dim ProjectID As Integer
            Dim p As LexCommandBuilder
            Dim cmd As SACommand
            ' One counter serves all three inserts below, so 1000 retries is the total across the
            ' project row and both address rows, not per insert.
            Dim errors As Integer = 0
000:        If String.IsNullOrEmpty(Matchcode) And String.IsNullOrEmpty(KundenNr) Then
                RaiseEvent Message("Projekt " & ProjektNr & " hat keine Kundenzuweisung, wird nicht angelegt", frmTransferImport.LogIcons.Error)
                Return ""
            End If
010:        If String.IsNullOrEmpty(Matchcode) Then
                ' Without a matchcode, the customer's own matchcode is read from FK_Kunde.
                Matchcode = lc.GetValue("SELECT Matchcode FROM FK_Kunde WHERE KundenNr = '" & Replace(KundenNr, "'", "''") & "'")
            End If
            If String.IsNullOrEmpty(KundenNr) Then
                Matchcode = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Matchcode = '" & Replace(Matchcode, "'", "''") & "'")
            End If
020:        If Not lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & Replace(KundenNr, "'", "''") & "'") Then
                ' The check stops before any row is written, so an unknown customer leaves no
                ' partial project.
                RaiseEvent Message("im Projekt " & ProjektNr & " wurde ein falscher Matchcode oder falsche Kundennummer zugewiesen, Kunde nicht vorhanden", frmTransferImport.LogIcons.Error)
                Return ""
            End If

            ''Create Projekt file
            '00
030:        p = New LexCommandBuilder
            ' This block runs again at every retry of the project insert, so CreateBearbeiter and
            ' the SheetNr lookup are repeated each time.
            p.AddParameter("ProjektNr", ProjektNr, SADbType.VarChar)
            ' Without a project name, the project number is also used as the description.
            If String.IsNullOrEmpty(Order.OrderProjektName) Then
                p.AddParameter("Bezeichnung", ProjektNr, SADbType.VarChar)
            Else
                p.AddParameter("Bezeichnung", Order.OrderProjektName, SADbType.VarChar)
            End If
            p.AddParameter("KundenNr", KundenNr, SADbType.VarChar)
            p.AddParameter("KundenMatchcode", Matchcode, SADbType.VarChar)
            ' The editor is created on demand; an empty result stores no editor.
            p.AddParameter("Bearbeiter", CreateBearbeiter(Order.Bearbeiter), SADbType.VarChar)
            p.AddParameter("PreisgrpNr", Order.ClientInfos.Preisgruppe, SADbType.Integer)
            p.AddParameter("Waehrung", 978, SADbType.Integer)
            p.AddParameter("Rabatt", Order.ClientInfos.Rabatt, SADbType.Double)
            p.AddParameter("Datum_StartIst", Order.OrderDate, SADbType.TimeStamp)
            p.AddParameter("Datum_StartSoll", Order.OrderDate, SADbType.TimeStamp)
            ' With this special code, the order date as dd.MM.yyyy and the project number are also
            ' copied into user-defined fields and the order reference.
            If selectedProfile.SpecialCode.Contains("1020") Then
                p.AddParameter("szUserdefined1", Order.OrderDate.ToString("dd.MM.yyyy"), SADbType.VarChar)
                p.AddParameter("szUserdefined2", ProjektNr, SADbType.VarChar)
                p.AddParameter("BestellNr", ProjektNr, SADbType.VarChar)
            End If
            ' SheetNr is the highest existing value plus one; it becomes the key that the two
            ' address rows point to.
            ProjectID = lc.GetMax("FK_Projekt", "SheetNr") + 1
            p.AddParameter("SheetNr", ProjectID, SADbType.VarChar)
            cmd = p.InsertCommand("FK_Projekt")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                If errors < 1000 Then
                    errors = errors + 1
                Else
                    ''fail
                    er = True
                    RaiseEvent Message("Projekt " & ProjektNr & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                    Return ""
                End If
                ' A failed project insert restarts at label 030 with a fresh builder and a freshly
                ' read SheetNr.
                GoTo 030
            End Try
            '01
040:        p = New LexCommandBuilder
            ' lProjektID takes the SheetNr of the row just inserted, linking the address row to
            ' the project.
            p.AddParameter("lProjektID", ProjectID, SADbType.VarChar)
            p.AddParameter("lKennung", 651, SADbType.Integer)
            ' The id returned by CreateAnschrift becomes the address reference; a retry calls it
            ' again.
            p.AddParameter("lAnschriftID", CreateAnschrift(1, KundenNr, False), SADbType.Integer)
            ' lID is read again on every attempt, the same maximum-plus-one rule as SheetNr.
            p.AddParameter("lID", lc.GetMax("FK_ProjektAdresse", "lID") + 1, SADbType.Integer)
            cmd = p.InsertCommand("FK_ProjektAdresse")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                If errors < 1000 Then
                    errors = errors + 1
                Else
                    ''fail
                    er = True
                    RaiseEvent Message("Projekt " & ProjektNr & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                    ' By this point the FK_Projekt row is already in the table and is left there,
                    ' while the caller gets an empty string.
                    Return ""
                End If
                GoTo 040
            End Try
            '02
050:        p = New LexCommandBuilder
            p.AddParameter("lProjektID", ProjectID, SADbType.VarChar)
            p.AddParameter("lKennung", 652, SADbType.Integer)
            ' The second address row uses kind 652 and address type 2, mirroring the first with
            ' 651 and 1.
            p.AddParameter("lAnschriftID", CreateAnschrift(2, KundenNr, False), SADbType.Integer)
            p.AddParameter("lID", lc.GetMax("FK_ProjektAdresse", "lID") + 1, SADbType.Integer)
            cmd = p.InsertCommand("FK_ProjektAdresse")
            Try
                lc.ExecuteNonQuery(cmd)
            Catch ex As Exception
                If errors < 1000 Then
                    errors = errors + 1
                Else
                    ''fail
                    er = True
                    RaiseEvent Message("Projekt " & ProjektNr & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                    Return ""
                End If
                GoTo 050
            End Try
            ' The success message is raised only after the project row and both address rows are
            ' written.
            RaiseEvent Message("Projekt " & ProjektNr & " wurde angelegt, Kunde " & KundenNr & " zugewiesen", frmTransferImport.LogIcons.Success)

        ElseIf Not lc.CheckExistance("SELECT ProjektNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(ProjektNr, "'", "''") & "'") And ProjektNr <> "" AndAlso Not String.IsNullOrEmpty(KundenNr) Then
            'Project creation is switched off and the project does not exist,
            'so the order is not assigned to a project. => return empty string
            ProjektNr = String.Empty
        End If
        ' When the project already exists, or the number or customer is empty, the number given by
        ' the caller comes back unchanged.
        Return ProjektNr
    End Function
End Class
