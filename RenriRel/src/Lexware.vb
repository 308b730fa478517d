' Loads company-wide settings into shared fields so the rest of the partial class can read them
' without querying the database again. ReadConfig runs single-value queries against the FK_Firma
' row with ID 1 and against named FK_Config entries, turning each result into a Boolean or a
' decimal-place count. It must run before any code reads these fields, and the values reflect only
' the database and selectedProfile at the time of the call.
Imports LexCom
Imports LexCom.DBLayer
Imports PdfSharp
Imports System.Data.SqlClient
Imports System.Web
Imports RestSharp

Partial Public Class Lexware


    Public Event Message(ByVal text As String, ByVal icon As frmTransferImport.LogIcons) 'Raise this event to display a Message

    Public Shared ConfigItemReservation As Boolean
    Public Shared ConfigStockItemOnBill As Boolean
    Public Shared ConfigUseNetto As Boolean
    Public Shared ConfigUseScalePrices As Boolean
    Public Shared ConfigStockItemDirektrechnung As Boolean
    Public Shared ConfigStockItemDirekteingangsrechnung As Boolean
    Public Shared ConfigBauleistung As Boolean
    Public Shared ConfigEGLeistung As Boolean
    Public Shared ConfigNachkommastellen_Preis As Integer
    Public Shared ConfigNachkommastellen_Menge As Integer
    Public Shared ConfigStaffelpreise As Boolean
    Public Shared ConfigStockItemRechnungskorrektur As Boolean
    Public Shared ConfigOSS As Boolean

    Public Shared Sub ReadConfig()
        ' Each of these flags is True only when the queried value equals exactly 1, so any other
        ' number, including 0, gives False.
        ConfigOSS = IIf(lc.GetValue("SELECT bOneStopShopVerwenden FROM FK_Firma WHERE lID_Firma=1") = 1, True, False)
        ConfigItemReservation = IIf(lc.GetValue("SELECT lState FROM FK_Config WHERE szName='fArtikelReservierung'") = 1, True, False)
        ConfigStockItemOnBill = IIf(lc.GetValue("SELECT bLagerbuchungBeiRE FROM FK_Firma WHERE lID_Firma=1") = 1, True, False)
        ConfigStockItemRechnungskorrektur = IIf(lc.GetValue("SELECT bLagerbuchungBeiGu FROM FK_Firma WHERE lID_Firma=1") = 1, True, False)
        ' This flag is inverted: it is True when bBrutto is 0, so a stored 1 means gross pricing
        ' and sets it False.
        ConfigUseNetto = IIf(lc.GetValue("SELECT bBrutto FROM FK_Firma WHERE lID_Firma=1") = 0, True, False)
        ConfigUseScalePrices = IIf(lc.GetValue("SELECT bStaffelpreise FROM FK_Firma WHERE lID_Firma=1") = 1, True, False)
		ConfigStockItemDirektrechnung = IIf(lc.GetValue("SELECT lState FROM FK_Config WHERE szName = 'fLBbeiDirektrechnung'") = 1, True, False)
		ConfigStockItemDirekteingangsrechnung = IIf(lc.GetValue("SELECT lState FROM FK_Config WHERE szName = 'fLBbeiEingangsrechnung'") = 1, True, False)
		ConfigBauleistung = IIf(lc.GetValue("SELECT lState FROM FK_Config WHERE szName = 'fBauleistung'") = 1, True, False)
        ConfigEGLeistung = IIf(lc.GetValue("SELECT lState FROM FK_Config WHERE szName = 'fEGleistung'") = 1, True, False)

        ConfigNachkommastellen_Preis = lc.GetValue("SELECT lNK_Preis FROM FK_Firma WHERE lID_Firma=1")
        ' The profile's value overrides the company value only when it is non-empty, numeric and
        ' above zero. For example, "0" or "abc" keeps the database count, while "3" replaces it.
        If Not String.IsNullOrEmpty(selectedProfile.NachkommastellenPreis) AndAlso IsNumeric(selectedProfile.NachkommastellenPreis) AndAlso CDbl(selectedProfile.NachkommastellenPreis) > 0 Then
            ConfigNachkommastellen_Preis = selectedProfile.NachkommastellenPreis
        End If
        ' Quantity decimals follow the same override rule as price decimals.
        ConfigNachkommastellen_Menge = lc.GetValue("SELECT lNK_Menge FROM FK_Firma WHERE lID_Firma=1")
        If Not String.IsNullOrEmpty(selectedProfile.NachkommastellenMenge) AndAlso IsNumeric(selectedProfile.NachkommastellenMenge) AndAlso CDbl(selectedProfile.NachkommastellenMenge) > 0 Then
            ConfigNachkommastellen_Menge = selectedProfile.NachkommastellenMenge
        End If

        ' This reads the same column as ConfigUseScalePrices but converts it with CBool, so any
        ' nonzero value gives True, whereas that flag needs exactly 1.
        ConfigStaffelpreise = IIf(CBool(lc.GetValue("SELECT bStaffelpreise FROM FK_Firma WHERE lID_Firma=1")) = True, True, False)
    End Sub


End Class
