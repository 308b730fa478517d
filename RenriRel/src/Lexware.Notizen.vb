' Writes order positions and attached notes into the FK_ tables, with SQL text built by string
' concatenation and inserts built with LexCommandBuilder. AddLohnOrderItem resolves the master row
' of a wage service item, picks the posting account from the order's reverse-charge flag and the
' address zone, computes net, gross and tax amounts, and inserts one FK_AuftragPos row. The note
' methods form a chain: order link, then contact, then text or document, then file record. Each
' new ID is one more than the GetMax result for its table, and each failed step returns 0 to its
' caller.
Imports Fakturierung
Imports LexCom.Base
Imports Sap.Data.SQLAnywhere
Imports System.IO
Imports RenriRel.Vorlagenoption

Partial Public Class Lexware

#Region " Shipped "

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. a'b
    ''' becomes a''b; Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Function AddLohnOrderItem(appNo As String, Order As IPlugin.Order, orderItem As IPlugin.Item, serialNo As Integer, appType As Type, ShippingAddress As IPlugin.Address) As Integer
        Dim cmd As SACommand
        Dim lCom As LexCommandBuilder

        Dim Artikel_Ne As Double
        Dim Artikel_Br As Double
        Dim Artikel_Br_gesamt As Double
        Dim Artikel_ne_gesamt As Double
        Dim Artikel_ust_ab As Double

        ' The order header's flag selects the posting column in the Select Case below: 0 decides
        ' by geozone, 1 and 2 use fixed columns and zero the tax, and any other value leaves the
        ' account at "0".
        Dim kontierungUmkehr13b As Integer = CInt(lc.GetValue("SELECT bKontierungUmkehr_13b FROM FK_Auftrag WHERE AuftragsNr = '" & SqlText(appNo) & "' AND AuftragsKennung = '" & appType & "'"))
        Dim kontierungsnummer As String
        Dim retryCount As Integer = 0

        kontierungsnummer = "0"

        ' When only a matchcode is given, the item number is looked up from it, so the master row
        ' lookup below can find the record.
        If (String.IsNullOrEmpty(orderItem.ItemNo)) And (Not String.IsNullOrEmpty(orderItem.Matchcode)) Then
            orderItem.ItemNo = lc.GetValue("SELECT szNr FROM FK_Lohnleistung WHERE szMatchcode='" & SqlText(orderItem.Matchcode) & "'")
        End If

        ' This is Nothing when no master record matches; then the price is not replaced and the
        ' description fallback further down is skipped.
        Dim tabartikel As DataRow = lc.GetRow("SELECT * FROM FK_Lohnleistung WHERE szNr='" & SqlText(orderItem.ItemNo) & "'")


        If tabartikel IsNot Nothing Then
            ' Unless the profile keeps incoming prices, the master price dftPreis overrides the
            ' price sent with the item.
            If Not selectedProfile.ItemEinzelpreisChk Then
                orderItem.Einzelpreis = tabartikel.Item("dftPreis")
            End If
        End If

        ' For these purchase-side types the address zone is overwritten from the supplier record,
        ' so the caller's Geozone only counts for other types or when no supplier row is found. An
        ' EU supplier counts as Inland if its bKontierung_Umsaetze_Steuerbar flag is 1 and as
        ' tax-free EG otherwise; any other country counts as Ausland.
        If (appType = Type.B) Or (appType = Type.BA) Or (appType = Type.ER) Or (appType = Type.WE) Or (appType = Type.LG) Or (appType = Type.GT) Then
            Dim tabLief As DataRow = lc.GetRow("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & SqlText(Order.CustomerID) & "'")
            If tabLief IsNot Nothing Then
                If isEU(tabLief.Item("Anschrift_Land")) Then
                    If tabLief.Item("bKontierung_Umsaetze_Steuerbar") = 1 Then
                        ShippingAddress.Geozone = IPlugin.GeoZoneType.Inland
                    Else
                        ShippingAddress.Geozone = IPlugin.GeoZoneType.AuslandEGsteuerfrei
                    End If
                Else
                    ShippingAddress.Geozone = IPlugin.GeoZoneType.Ausland
                End If
            End If
        End If

        Select Case kontierungUmkehr13b
            Case 0
                ' A geozone outside these three cases leaves the account at "0".
                Select Case ShippingAddress.Geozone
                    Case IPlugin.GeoZoneType.Inland
                        'Inland
                        If (appType = Type.B) Or (appType = Type.BA) Or (appType = Type.ER) Or (appType = Type.WE) Or (appType = Type.LG) Or (appType = Type.GT) Then
                            kontierungsnummer = lc.GetValue("SELECT lKontierungWE_inland FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        Else
                            kontierungsnummer = lc.GetValue("SELECT Kontierung_inland FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        End If
                    Case IPlugin.GeoZoneType.Ausland
                        'Ausland
                        If (appType = Type.B) Or (appType = Type.BA) Or (appType = Type.ER) Or (appType = Type.WE) Or (appType = Type.LG) Or (appType = Type.GT) Then
                            kontierungsnummer = lc.GetValue("SELECT lKontierungWE_ausland FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        Else
                            kontierungsnummer = lc.GetValue("SELECT Kontierung_ausland FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        End If
                    Case IPlugin.GeoZoneType.AuslandEGsteuerfrei
                        'Ausland EG steuerfrei
                        If (appType = Type.B) Or (appType = Type.BA) Or (appType = Type.ER) Or (appType = Type.WE) Or (appType = Type.LG) Or (appType = Type.GT) Then
                            kontierungsnummer = lc.GetValue("SELECT lKontierungWE_EG_steuerfrei FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        Else
                            kontierungsnummer = lc.GetValue("SELECT Kontierung_EG_steuerfrei FROM FK_Lohnleistung WHERE szNr='" & SqlText(CreateLL(orderItem)) & "'")
                        End If
                End Select
            ' Both reverse-charge cases zero the tax, so the amounts below come out with net equal
            ' to gross and a tax amount of 0.
            Case 1
                kontierungsnummer = lc.GetValue("SELECT lKontierung_Bau FROM FK_Lohnleistung WHERE szNr = '" & SqlText(CreateLL(orderItem)) & "'")
                orderItem.Tax = 0
            Case 2
                kontierungsnummer = lc.GetValue("SELECT lKontierung_EG13b FROM FK_Lohnleistung WHERE szNr = '" & SqlText(CreateLL(orderItem)) & "'")
                orderItem.Tax = 0
        End Select

        ' Fractional rates become percentages, e.g. 0.19 becomes 19; 0 stays 0, and values of 1 or
        ' more are taken as percentages already.
        If orderItem.Tax < 1 Then
            orderItem.Tax = orderItem.Tax * 100
        End If

        If selectedProfile.Preisangaben = Profile.preise.Brutto Then
            Artikel_Ne = Math.Round((orderItem.Einzelpreis / (1 + orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
            Artikel_Br = orderItem.Einzelpreis
            Artikel_Br_gesamt = Math.Round((Artikel_Br * orderItem.OrderQuantity * (1 - orderItem.Discount)), 2)
            Artikel_ne_gesamt = Math.Round(((orderItem.Einzelpreis * orderItem.OrderQuantity) * (1 - orderItem.Discount) / (1 + orderItem.Tax / 100)), 2)
        End If

        ' Net prices are taken as given and gross is derived. Example: price 100, tax 19, quantity
        ' 2, discount 0.1 gives Br 119, ne_gesamt 180 and Br_gesamt 180*1.19 = 214.2, which is
        ' left unrounded here and rounded to 2 places when written.
        If selectedProfile.Preisangaben = Profile.preise.netto Then
            Artikel_Ne = orderItem.Einzelpreis
            Artikel_Br = Math.Round((orderItem.Einzelpreis * (1 + orderItem.Tax / 100)), ConfigNachkommastellen_Preis)
            Artikel_ne_gesamt = Math.Round((Artikel_Ne * orderItem.OrderQuantity) * (1 - orderItem.Discount), 2)
            If ConfigUseNetto Then
                Artikel_Br_gesamt = (Math.Round((Artikel_Ne * orderItem.OrderQuantity) * (1 - orderItem.Discount), 2)) * (1 + orderItem.Tax / 100)
            Else
                Artikel_Br_gesamt = (Math.Round((Artikel_Ne * orderItem.OrderQuantity) * (1 - orderItem.Discount), 2)) * (1 + orderItem.Tax / 100)
            End If
        End If

        ' A tax amount sent by the caller is kept; only 0 triggers the derived value, e.g. 214.2 -
        ' 180 = 34.2.
        If orderItem.TaxAmount = 0 Then
            orderItem.TaxAmount = Math.Round(Artikel_Br_gesamt - Artikel_ne_gesamt, 4)
        End If
        Artikel_ust_ab = Artikel_Br_gesamt - Artikel_ne_gesamt

' Retries jump back here, so every computed number below (LfdNr, PosNr, LNr) is recalculated
' against the current table contents on each attempt.
Jump:
        lCom = New LexCommandBuilder
        lCom.AddParameter("AuftragsNr", appNo, SADbType.VarChar)
        lCom.AddParameter("AuftragsKennung", appType, SADbType.Integer)
        lCom.AddParameter("PosTyp", 9, SADbType.Integer)
        ' The running number starts at 1 for an order's first position because ifnull yields 0
        ' when there are no rows. The PosNr on the next line starts at 0 because its default is
        ' -1.
        lCom.AddParameter("LfdNr", lc.GetValue("SELECT ifnull(MAX(LfdNr),0,MAX(LfdNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & SqlText(appNo) & "'") + 1, SADbType.Integer)
        lCom.AddParameter("PosNr", lc.GetValue("SELECT ifnull(MAX(PosNr),-1,MAX(PosNr)) FROM FK_AuftragPos WHERE AuftragsKennung = '" & appType & "' AND AuftragsNr = '" & SqlText(appNo) & "'") + 1, SADbType.Integer)
        ' The description comes from the incoming name if the profile allows it and the name is
        ' non-empty, otherwise from the master szBezeichnung; if neither applies, the column is
        ' left out of the insert.
        If (selectedProfile.ItemBezeichnungChk And (orderItem.Name <> "")) Then
            lCom.AddParameter("Artikel_Bezeichnung", orderItem.Name, SADbType.VarChar)
        ElseIf (tabartikel IsNot Nothing) Then
            If tabartikel.Item("szBezeichnung") <> "" Then
                lCom.AddParameter("Artikel_Bezeichnung", tabartikel.Item("szBezeichnung"), SADbType.VarChar)
            End If
        End If
        lCom.AddParameter("PosText", orderItem.Desc, SADbType.VarChar)
        lCom.AddParameter("ArtikelNr", CreateLL(orderItem), SADbType.VarChar)
        lCom.AddParameter("Artikel_Matchcode", lc.GetValue("SELECT szMatchcode FROM FK_Lohnleistung WHERE szNr = '" & SqlText(CreateLL(orderItem)) & "'"), SADbType.VarChar)
        lCom.AddParameter("Artikel_Einheit", lc.GetValue("SELECT szEinheit FROM FK_Lohnleistung WHERE szNr = '" & SqlText(CreateLL(orderItem)) & "'"), SADbType.VarChar)
        lCom.AddParameter("Artikel_Menge", orderItem.OrderQuantity, SADbType.Double)
        lCom.AddParameter("WarengrpNr", 0, SADbType.VarChar)
        ' Receives the account chosen above, which is still "0" when no case matched.
        lCom.AddParameter("ErloesKonto", UpdErloesKonto(kontierungsnummer, ShippingAddress, False), SADbType.VarChar)
        lCom.AddParameter("Artikel_Preisfaktor", 1, SADbType.Double)
        lCom.AddParameter("Version", "83886098", SADbType.Integer)
        ' The unit price stored in Summen_preis is net or gross depending on ConfigUseNetto,
        ' rounded to the configured number of price decimals.
        If ConfigUseNetto = True Then
            lCom.AddParameter("Summen_preis", Math.Round(Artikel_Ne, ConfigNachkommastellen_Preis), SADbType.Double)
        Else
            lCom.AddParameter("Summen_preis", Math.Round(Artikel_Br, ConfigNachkommastellen_Preis), SADbType.Double)
        End If
        ' A positive row total from the source overrides the computed net total; 0 or a negative
        ' value falls back to the computed one.
        If orderItem.RowTotal > 0 Then
            lCom.AddParameter("Summen_netto", orderItem.RowTotal, SADbType.Double)
        Else
            lCom.AddParameter("Summen_netto", Math.Round(Artikel_ne_gesamt, 2), SADbType.Double)
        End If
        lCom.AddParameter("Summen_brutto", Math.Round(Artikel_Br_gesamt, 2), SADbType.Double)
        ' After the earlier conversion this only affects rates that are still below 1.
        If orderItem.Tax < 1 Then
            orderItem.Tax = orderItem.Tax * 100
        End If
        lCom.AddParameter("Summen_ust_proz", orderItem.Tax, SADbType.Double)
        lCom.AddParameter("Summen_ust_gesamt", Math.Round(orderItem.TaxAmount, 2), SADbType.Double)
        ' Timestamps are passed as formatted strings with millisecond precision, and both the
        ' created and updated fields get the current time.
        lCom.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("Summen_ust_nach_Aufrab", Math.Round(Artikel_ust_ab, 2), SADbType.Double)
        lCom.AddParameter("Summen_netto_nach_Aufrab", Math.Round(Artikel_ne_gesamt, 2), SADbType.Double)
        lCom.AddParameter("Summen_brutto_nach_Aufrab", Math.Round(Artikel_Br_gesamt, 2), SADbType.Double)
        lCom.AddParameter("Summen_rabatt", orderItem.DiscountAmount, SADbType.Double)
        lCom.AddParameter("Summen_rabatt_proz", orderItem.Discount * 100, SADbType.Double)
        lCom.AddParameter("bMitAuftragsrabatt", 1, SADbType.Double)
        lCom.AddParameter("fPreisManuell", 0, SADbType.Integer)
        lCom.AddParameter("lPreisArt", 1, SADbType.Integer)
        lCom.AddParameter("lPreisID", 0, SADbType.Integer)
        lCom.AddParameter("szPosNr", serialNo, SADbType.VarChar)
        lCom.AddParameter("fRabattWarnung", 1, SADbType.Integer)

        lCom.AddParameter("szArtikel_Kurzbezeichnung", orderItem.Name, SADbType.VarChar)
        lCom.AddParameter("dftArtikelpreisNetto", Math.Round(Artikel_Ne, ConfigNachkommastellen_Preis), SADbType.Double)
        lCom.AddParameter("dftArtikelpreisBrutto", Math.Round(Artikel_Br, ConfigNachkommastellen_Preis), SADbType.Double)
        lCom.AddParameter("lStdLeistungID", 0, SADbType.Integer)
        lCom.AddParameter("lVerweis_LNrAB", 0, SADbType.Integer)

        ' LNr is one more than the GetMax result over the whole table, not per order.
        lCom.AddParameter("LNr", lc.GetMax("FK_AuftragPos", "LNr") + 1, SADbType.Integer)

        cmd = lCom.InsertCommand("FK_AuftragPos")
        Try
            lc.ExecuteNonQuery(cmd)
            RaiseEvent Message("Lohnleistung hinzugefügt", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            ' A failed insert is retried up to 1000 times with fresh numbers. After that the error
            ' is logged, er is set, and the method still returns 1, so callers must check er to
            ' detect the failure.
            If retryCount < 1000 Then
                retryCount = retryCount + 1

            Else
                RaiseEvent Message("Error 1240, Hinzufügen Textposition " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
                Return 1 'E_1240
            End If
            GoTo Jump
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Links a new contact entry to the order. It returns the link ID, or 0 if the contact or link
    ''' insert fails. The contact is inserted first and remains even when linking fails.
    ''' </summary>
    Public Function AuftragNotizKontakt(typ As Type, AuftragsNr As String, Notiz As IPlugin.Notiz) As Integer
        Dim LfdNr As Integer
        Dim lCom As New LexCommandBuilder()
        Dim cmd As SACommand
        ' The link ID is fixed before the contact is created. If contact creation returns 0,
        ' nothing is linked and 0 is returned.
        LfdNr = lc.GetMax("FK_AuftragNotizKontakt", "lID") + 1
        lCom.AddParameter("lID", LfdNr, SADbType.Integer)
        ' lAuftragID is the order's SheetNr found by type and order number. If no order matches,
        ' GetValue's result for a missing row is passed on unchanged.
        lCom.AddParameter("lAuftragID", lc.GetValue("SELECT SheetNr FROM FK_Auftrag WHERE AuftragsKennung = " & typ & " AND AuftragsNr = '" & SqlText(AuftragsNr) & "'"), SADbType.Integer)
        Dim kontaktID As Integer = AddNotiz(Notiz)
        If kontaktID = 0 Then Return 0
        lCom.AddParameter("lKontaktID", kontaktID, SADbType.Integer)
        cmd = lCom.InsertCommand("FK_AuftragNotizKontakt")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            LfdNr = 0
        End Try
        Return LfdNr
    End Function

    Public Function AuftragNotizKontakt(typ As Type, AuftragsNr As String, text As String, Text_is_File As Boolean, Optional bezeichnung As String = "") As Integer
        Dim LfdNr As Integer
        Dim lCom As New LexCommandBuilder()
        Dim cmd As SACommand
        ' The ID handling and the failure rules are the same as in the Notiz overload above.
        LfdNr = lc.GetMax("FK_AuftragNotizKontakt", "lID") + 1
        lCom.AddParameter("lID", LfdNr, SADbType.Integer)
        lCom.AddParameter("lAuftragID", lc.GetValue("SELECT SheetNr FROM FK_Auftrag WHERE AuftragsKennung = " & typ & " AND AuftragsNr = '" & SqlText(AuftragsNr) & "'"), SADbType.Integer)

        Dim kontaktID As Integer
        ' For a file without a label, the label becomes "Datei " plus the file name. If the path
        ' has no file name part, e.g. it ends in a separator, the label becomes the type name and
        ' the order number.
        If Text_is_File And String.IsNullOrEmpty(bezeichnung) Then
            If Not String.IsNullOrEmpty(Path.GetFileName(text)) Then
                kontaktID = AddNotizFile(text, "Datei " & Path.GetFileName(text))
            Else
                kontaktID = AddNotizFile(text, typ.ToString & " " & AuftragsNr)
            End If
        ElseIf Text_is_File And Not String.IsNullOrEmpty(bezeichnung) Then
            If Not String.IsNullOrEmpty(Path.GetFileName(text)) Then
                kontaktID = AddNotizFile(text, bezeichnung)
            Else
                kontaktID = AddNotizFile(text, bezeichnung)
            End If
        Else
            ' Plain text goes into a text note, and the label may be empty here.
            kontaktID = AddNotiz(bezeichnung, text)
        End If
        If kontaktID = 0 Then Return 0
        lCom.AddParameter("lKontaktID", kontaktID, SADbType.Integer)
        cmd = lCom.InsertCommand("FK_AuftragNotizKontakt")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            LfdNr = 0
        End Try
        Return LfdNr
    End Function

    Private Function AddNotiz(notiz As IPlugin.Notiz) As Integer
        Dim lCom As New LexCommandBuilder()
        Dim lfdnr As Integer = lc.GetMax("FK_Kontakt", "lID") + 1
        Dim cmd As SACommand
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        lCom.AddParameter("tsKontakt", Now, SADbType.TimeStamp)
        ' An Art of 0 is replaced by 2, the same lKennung the other contact methods use.
        lCom.AddParameter("lKennung", IIf(notiz.Art = 0, 2, notiz.Art), SADbType.Integer)
        lCom.AddParameter("lArt", 0, SADbType.Integer)
        lCom.AddParameter("szBemerkung", notiz.Bezeichnung, SADbType.VarChar)
        ' A text record is created and referenced only for non-empty text; otherwise lTextID is
        ' left out of the insert.
        If Not String.IsNullOrEmpty(notiz.Text) Then
            lCom.AddParameter("lTextID", AddNotizText(notiz.Text), SADbType.Integer)
        End If
        lCom.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        cmd = lCom.InsertCommand("FK_Kontakt")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
        ' The document is attached only after the contact insert succeeded. The result of
        ' KontaktDokument is ignored, so a failed attachment still returns the contact ID.
        If Not String.IsNullOrEmpty(notiz.Dokument) Then
            KontaktDokument(notiz.Dokument, lfdnr)
        End If
fnc:
        Return lfdnr
    End Function

    Private Function AddNotiz(bezeichnung As String, text As String) As Integer
        Dim lfdnr As Integer
        Dim lCom As New LexCommandBuilder()
        Dim cmd As SACommand
        lfdnr = lc.GetMax("FK_Kontakt", "lID") + 1
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        lCom.AddParameter("tsKontakt", Now, SADbType.TimeStamp)
        lCom.AddParameter("lKennung", 2, SADbType.Integer)
        lCom.AddParameter("lArt", 0, SADbType.Integer)
        lCom.AddParameter("szBemerkung", bezeichnung, SADbType.VarChar)
        ' The text record is always created here, even for empty text, before the contact is
        ' inserted.
        lCom.AddParameter("lTextID", AddNotizText(text), SADbType.Integer)
        lCom.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        cmd = lCom.InsertCommand("FK_Kontakt")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
fnc:
        Return lfdnr
    End Function

    ''' <summary>
    ''' Stores the text as its own FK_Text row and returns its ID, or 0 when the insert fails.
    ''' </summary>
    Private Function AddNotizText(Text As String) As Integer
        Dim lfdnr As Integer
        Dim lCom As New LexCommandBuilder
        Dim cmd As SACommand
        lfdnr = lc.GetMax("FK_Text", "lID") + 1
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        lCom.AddParameter("szText", Text, SADbType.VarChar)
        cmd = lCom.InsertCommand("FK_Text")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
fnc:
        Return lfdnr
    End Function

    Private Function AddNotizFile(File As String, Text As String) As Integer
        Dim lfdnr As Integer
        Dim lCom As New LexCommandBuilder()
        Dim cmd As SACommand
        ' Creates a contact labelled with Text, then attaches File to it. The returned contact ID
        ' does not depend on whether the attachment succeeds.
        lfdnr = lc.GetMax("FK_Kontakt", "lID") + 1
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        lCom.AddParameter("tsKontakt", Now, SADbType.TimeStamp)
        lCom.AddParameter("lKennung", 2, SADbType.Integer)
        lCom.AddParameter("lArt", 0, SADbType.Integer)
        lCom.AddParameter("szBemerkung", Text, SADbType.VarChar)
        lCom.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        cmd = lCom.InsertCommand("FK_Kontakt")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
        KontaktDokument(File, lfdnr)
fnc:
        Return lfdnr
    End Function

    ''' <summary>
    ''' Links a file record to an existing contact. The link ID is computed before AddFile runs, and
    ''' if AddFile returns 0 the method returns 0 without inserting a link.
    ''' </summary>
    Private Function KontaktDokument(file As String, kontaktid As Integer) As Integer
        Dim lfdnr As Integer
        Dim lCom As New LexCommandBuilder
        Dim cmd As SACommand
        lfdnr = lc.GetMax("FK_KontaktDokument", "lID") + 1
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        Dim dokumentID As Integer = AddFile(file)
        If dokumentID = 0 Then Return 0
        lCom.AddParameter("lDokumentID", dokumentID, SADbType.Integer)
        lCom.AddParameter("lKontaktID", kontaktid, SADbType.Integer)
        cmd = lCom.InsertCommand("FK_KontaktDokument")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
fnc:
        Return lfdnr
    End Function

    ''' <summary>
    ''' Only the path string is stored in szDokumentDateiPfad, and the file itself is not read here.
    ''' Returns the new FK_Dokument ID, or 0 when the insert fails.
    ''' </summary>
    Private Function AddFile(file As String) As Integer
        Dim lfdnr As Integer
        Dim lCom As New LexCommandBuilder()
        Dim cmd As SACommand
        lfdnr = lc.GetMax("FK_Dokument", "lID") + 1
        lCom.AddParameter("lID", lfdnr, SADbType.Integer)
        lCom.AddParameter("szDokumentDateiPfad", file, SADbType.VarChar)
        lCom.AddParameter("tsLastUpdate", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_created_user", "RenriRel", SADbType.VarChar)
        lCom.AddParameter("System_updated", Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), SADbType.DateTime)
        lCom.AddParameter("System_updated_user", "RenriRel", SADbType.VarChar)
        cmd = lCom.InsertCommand("FK_Dokument")
        Try
            lc.ExecuteNonQuery(cmd)
        Catch ex As Exception
            lfdnr = 0
            GoTo fnc
        End Try
fnc:
        Return lfdnr
    End Function

#End Region

End Class
