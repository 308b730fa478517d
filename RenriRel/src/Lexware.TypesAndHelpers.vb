Imports Sap.Data.SQLAnywhere

Partial Public Class Lexware

    ''' <summary>
    ''' Document types by short code. Each value is Lexware's AuftragsKennung, as in
    ''' frmTransferImport.TypeShort and its Kennung_kurz list (4 = GS, the Rechnungskorrektur).
    ''' RE and GU are not document types of their own: they bound the chain AG, AB, LS, RG, GS
    ''' that CreateOrder links back (below RE) and forward (below GU). GS is declared after them
    ''' so that Enum.ToString gives "GS" for 4, the key CreateOrder passes to NumberRegionNextValue.
    ''' </summary>
    Public Enum Type
        AG = 0
        AB = 1
        LS = 2
        RG = 3
        RE = 4
        GU = 4
        GS = 4
        B = 5
        IA = 8
        BA = 15
        WE = 16
        ER = 18
        LG = 19
        GT = 34
    End Enum

    ''' <summary>
    ''' How a new charge is marked (selectedProfile.ChargeNeu_0CH_1CHSN_2Frage): always batch,
    ''' serial number for quantity 1, or ask the user.
    ''' </summary>
    Public Enum ChargenNeu
        Chargenartikel = 0
        CHSN = 1
        Frage = 2
    End Enum

    ''' <summary>
    ''' For the profile option ClientFirstToUpper: returns a copy of the address in which every
    ''' word of the name, street and city fields starts with a capital letter, e.g. "max
    ''' mustermann-lüdenscheid" becomes "Max Mustermann-Lüdenscheid". The other letters stay as
    ''' they are, so "GmbH" is kept.
    ''' </summary>
    Private Function ConvertAddress(a As IPlugin.Address) As IPlugin.Address
        Dim up As Func(Of String, String) = Function(s) If(String.IsNullOrEmpty(s), s, Text.RegularExpressions.Regex.Replace(s, "(?<=^|[\s-])\p{Ll}", Function(m) m.Value.ToUpper))
        a.Title = up(a.Title)
        a.Company = up(a.Company)
        a.FirstName = up(a.FirstName)
        a.MiddleName = up(a.MiddleName)
        a.LastName = up(a.LastName)
        a.Ansprech = up(a.Ansprech)
        a.Street = up(a.Street)
        a.City = up(a.City)
        Return a
    End Function

    ''' <summary>
    ''' The address as text lines for a header text: company, title and name, addition, street,
    ''' postcode and city, country. Empty parts and lines are left out.
    ''' </summary>
    Private Function FormatAddress(a As IPlugin.Address) As String
        Dim join As Func(Of String, String(), String) = Function(sep, parts) String.Join(sep, parts.Where(Function(t) Not String.IsNullOrEmpty(Trim(t))))
        Return join(vbNewLine, {a.Company, join(" ", {a.Title, a.FirstName, a.LastName}), a.MiddleName, a.Street, join(" ", {a.PostCode, a.City}), a.Country})
    End Function

    ''' <summary>
    ''' Address text for a GLN: prefix, the GLN, then the address lines. feld is either the number
    ''' 1 to 6 of the order's user-defined field (OrderInfo to OrderInfo6) into which the EDI import
    ''' wrote the GLN, or the GLN itself. The address is found, as the EDI import checks it, by the
    ''' GLN in a customer's Anschrift_Zusatz or Liefer_Zusatz, else in FK_Anschrift.Anschrift_Zusatz.
    ''' An empty GLN gives "", a GLN without an address gives prefix and GLN only.
    ''' </summary>
    Private Function GetAdress(order As IPlugin.Order, feld As Object, prefix As String) As String
        Dim gln As String = Convert.ToString(feld)
        Select Case gln
            Case "1" : gln = order.OrderInfo
            Case "2" : gln = order.OrderInfo2
            Case "3" : gln = order.OrderInfo3
            Case "4" : gln = order.OrderInfo4
            Case "5" : gln = order.OrderInfo5
            Case "6" : gln = order.OrderInfo6
        End Select
        If String.IsNullOrEmpty(gln) Then Return ""
        Dim p As String = "Anschrift_"
        Dim dr As DataRow = lc.GetRow("SELECT * FROM FK_Kunde WHERE Anschrift_Zusatz = '" & SqlLiteral(gln) & "' OR Liefer_Zusatz = '" & SqlLiteral(gln) & "'")
        If dr IsNot Nothing AndAlso Convert.ToString(dr("Anschrift_Zusatz")) <> gln Then p = "Liefer_"
        If dr Is Nothing Then dr = lc.GetRow("SELECT * FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & SqlLiteral(gln) & "'")
        If dr Is Nothing Then Return prefix & gln
        Dim v As Func(Of String, String) = Function(c) Convert.ToString(dr(p & c))
        Dim a As New IPlugin.Address
        a.Company = v("Firma")
        a.FirstName = v("Vorname")
        a.LastName = v("Name")
        a.Street = Trim(v("Strasse") & " " & v("HausNr"))
        a.PostCode = v("Plz")
        a.City = v("Ort")
        a.Country = v("Land")
        Return prefix & gln & vbNewLine & FormatAddress(a)
    End Function

    ''' <summary>
    ''' Returns the shipping method text for Konditionen_Lieferart. A text that no FK_Lieferart row
    ''' has yet is added with the next LieferartNr; if that fails, er is set and the text is still
    ''' returned.
    ''' </summary>
    Private Function CreateShippingMethod(lieferart As String) As String
        If Not lc.CheckExistance("FK_Lieferart", "Text = '" & SqlLiteral(lieferart) & "'") Then
            Dim cb As New LexCommandBuilder
            cb.AddParameter("LieferartNr", lc.GetMax("FK_Lieferart", "LieferartNr") + 1, SADbType.Integer)
            cb.AddParameter("Text", lieferart, SADbType.VarChar)
            Try
                lc.ExecuteNonQuery(cb.InsertCommand("FK_Lieferart"))
                RaiseEvent Message("neue Lieferart " & lieferart & " hinzugefügt", frmTransferImport.LogIcons.Success)
            Catch ex As Exception
                RaiseEvent Message("Lieferart " & lieferart & " nicht erstellt, " & ex.Message, frmTransferImport.LogIcons.Error)
                er = True
            End Try
        End If
        Return lieferart
    End Function

    ''' <summary>
    ''' New process number (VorgangNr) for the sales document sheetNr of type appType: the highest
    ''' VorgangNr in FK_Auftrag plus one, the way the program numbers its other new keys. The new
    ''' document itself has none yet, so it does not count.
    ''' </summary>
    Private Function NewProcessID(sheetNr As Integer, appType As Type) As Integer
        Return lc.GetMax("FK_Auftrag", "VorgangNr") + 1
    End Function

    ''' <summary>
    ''' Sales price of an article from FK_Preismatrix. The price group is mode when it is above 0,
    ''' otherwise the customer's Konditionen_PreisgrpNr (kundenID is its SheetNr), and group 1 when
    ''' neither gives one. With scale prices on in the company (ConfigStaffelpreise), the quantity
    ''' tier is the highest FK_Menge tier whose Menge is not above qty, otherwise tier 1. Returns 0
    ''' when the matrix has no price there.
    ''' </summary>
    Private Function GetFK_PreisMatrix(itemNo As String, qty As Double, kundenID As Integer, mode As Integer) As Double
        Dim grp As Integer = mode
        If grp <= 0 Then grp = Val(lc.GetValue("SELECT Konditionen_PreisgrpNr FROM FK_Kunde WHERE SheetNr = " & kundenID))
        If grp <= 0 Then grp = 1
        Dim tier As Integer = 1
        If ConfigStaffelpreise Then tier = Math.Max(1, Val(lc.GetValue("SELECT MAX(MengenNr) FROM FK_Menge WHERE ArtikelNr = '" & SqlLiteral(itemNo) & "' AND Menge <= " & qty.ToString(Globalization.CultureInfo.InvariantCulture))))
        Return Val(lc.GetValue("SELECT Vk_preis_eur FROM FK_Preismatrix WHERE ArtikelNr = '" & SqlLiteral(itemNo) & "' AND MengeNr = " & tier & " AND PreisgrpNr = " & grp))
    End Function

    ''' <summary>
    ''' The customer's own price of an article from FK_Preis (kundenID is the customer's SheetNr):
    ''' of this customer's rows for the article, the one with the highest Menge not above qty.
    ''' Returns 0 when there is none.
    ''' </summary>
    Private Function GetFK_Preis(itemNo As String, qty As Double, kundenID As Integer) As Double
        Return Val(lc.GetValue("SELECT Vk_preis_eur FROM FK_Preis WHERE lKundenID = " & kundenID & " AND lArtikelID = (SELECT SheetNr FROM FK_Artikel WHERE ArtikelNr = '" & SqlLiteral(itemNo) & "') AND Menge <= " & qty.ToString(Globalization.CultureInfo.InvariantCulture) & " ORDER BY Menge DESC"))
    End Function

    ''' <summary>
    ''' The revenue account for a position's ErloesKonto as text: the account the caller took for
    ''' the address's geozone from the goods group, labour or surcharge record, and "0" when that
    ''' record has none (Nothing, empty). The code holds no further account rule, e.g. for OSS
    ''' deliveries, so address and nebenleistung do not change the result.
    ''' </summary>
    Private Function UpdErloesKonto(konto As Object, address As IPlugin.Address, nebenleistung As Boolean) As String
        If String.IsNullOrEmpty(Convert.ToString(konto)) Then Return "0"
        Return Convert.ToString(konto)
    End Function

    ''' <summary>
    ''' OSS tax group of a position delivered to country countryISO2 at rate tax (percent): the
    ''' tax key (BH_STEUERSCHLUESSEL.lNr) whose szKurz starts with the country code and whose
    ''' dftProzent is the rate. Returns 0 when there is none.
    ''' </summary>
    Private Function GetOSSSteuerID(countryISO2 As String, tax As Double) As Integer
        Return Val(lc.GetValue("SELECT lNr FROM BH_STEUERSCHLUESSEL WHERE szKurz LIKE '" & SqlLiteral(countryISO2) & "%' AND dftProzent = " & tax.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' Adds a surcharge (FK_Nebenleistung) named title with the short key keyKurz and returns its
    ''' NebenlNr, the highest plus one. Its domestic revenue account is the account the tax
    ''' automation gives the sales tax key of this rate, found as CreateClassOfGoods finds it. On
    ''' failure er is set and the number is still returned.
    ''' </summary>
    Private Function CreatePerk(title As String, keyKurz As String, tax As Double) As Integer
        Dim nr As Integer = lc.GetMax("FK_Nebenleistung", "NebenlNr") + 1
        Dim cb As New LexCommandBuilder
        cb.AddParameter("NebenlNr", nr, SADbType.Integer)
        cb.AddParameter("Bezeichnung", title, SADbType.VarChar)
        cb.AddParameter("Bezeichnung_kurz", keyKurz, SADbType.VarChar)
        cb.AddParameter("Kontierung_inland", lc.GetValue("SELECT lKonto FROM BH_STEUERAUTOMATIK WHERE lSteuer = (SELECT lNr FROM BH_STEUERSCHLUESSEL WHERE szKurz LIKE 'UST%' AND dftProzent = " & tax.ToString(Globalization.CultureInfo.InvariantCulture) & ") AND datGueltigAb <= '" & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "' ORDER BY datGueltigAb DESC"), SADbType.Integer)
        Try
            lc.ExecuteNonQuery(cb.InsertCommand("FK_Nebenleistung"))
            RaiseEvent Message("Nebenleistung " & title & " angelegt", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Nebenleistung " & title & " nicht angelegt, " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try
        Return nr
    End Function

    ''' <summary>
    ''' Returns the labour service number (FK_Lohnleistung.szNr) of the item, its ItemNo. A number
    ''' no record has yet is added with the item's matchcode, name, unit and price; if that fails,
    ''' er is set. An empty ItemNo is returned as it is.
    ''' </summary>
    Private Function CreateLL(item As IPlugin.Item) As String
        If String.IsNullOrEmpty(item.ItemNo) OrElse lc.CheckExistance("FK_Lohnleistung", "szNr = '" & SqlLiteral(item.ItemNo) & "'") Then Return item.ItemNo
        Dim cb As New LexCommandBuilder
        cb.AddParameter("szNr", item.ItemNo, SADbType.VarChar)
        cb.AddParameter("szMatchcode", IIf(String.IsNullOrEmpty(item.Matchcode), item.ItemNo, item.Matchcode), SADbType.VarChar)
        cb.AddParameter("szBezeichnung", item.Name, SADbType.VarChar)
        cb.AddParameter("szEinheit", item.Einheit, SADbType.VarChar)
        cb.AddParameter("dftPreis", item.Einzelpreis, SADbType.Double)
        cb.AddParameter("fInaktiv", 0, SADbType.Integer)
        Try
            lc.ExecuteNonQuery(cb.InsertCommand("FK_Lohnleistung"))
            RaiseEvent Message("Lohnleistung " & item.ItemNo & " angelegt", frmTransferImport.LogIcons.Success)
        Catch ex As Exception
            RaiseEvent Message("Lohnleistung " & item.ItemNo & " nicht angelegt, " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
        End Try
        Return item.ItemNo
    End Function

End Class
