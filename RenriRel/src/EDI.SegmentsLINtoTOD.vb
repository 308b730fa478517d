' Turns parsed EDIFACT segments (LIN, MOA, NAD, PCD, PIA, PRI, QTY, RFF, TAX, TDT, TOD) into
' fields of the plugin's order, item and address objects, or into plain text for the caller. Every
' function except NADCheck receives one segment as a Collection, reads qualifiers and values
' through GetC and GetCList, and returns the object it was given, so one item can be passed
' through all segments of a line in turn. Call order matters: QTY must come before MOA 66 and PRI
' AAB because they use OrderQuantity, and LIN fills ItemNo and EAN, which PIA then keeps or
' overwrites. Unknown qualifiers raise the Message event and processing continues. Article numbers
' are looked up in FK_Artikel by main barcode through lc.
Imports System.IO
Imports Renci.SshNet
Imports LexCom.Base
Imports System.Net.Mail
Imports LexCom
Imports RestSharp
Imports LexCom.CDefaults
Imports LexCom.CDefaults.setting
Imports System.Data.SqlClient

Partial Public Class EDI


#Region "   EDIFACT Funktions"


    ''' <summary>
    ''' Builds a new item from a LIN segment, or returns Nothing when the collection has exactly two
    ''' entries. When the profile takes position numbers from the file, a non-empty
    ''' Teilbestellnummer is put in front, e.g. "A" and position "10" give "A10". For EN and SRV,
    ''' the barcode is looked up in FK_Artikel with apostrophes doubled for the SQL literal, unless
    ''' the profile uses article numbers only. MF and SA use the identifier as both ItemNo and
    ''' Matchcode. BP and unknown codes leave ItemNo empty, so a later PIA must supply it.
    ''' </summary>
    Private Function LIN(col As Collection, Optional Teilbestellnummer As String = "") As IPlugin.Item
        If col.Count = 2 Then
            Return Nothing
        End If
        Dim item As New IPlugin.Item
        If selectedProfile.ItemPosNrAusDatei = True Then
            item.PosNr = GetC(col, 2)
            If Not String.IsNullOrEmpty(Teilbestellnummer) Then
                item.PosNr = Teilbestellnummer & item.PosNr
            End If
        End If
        Select Case GetC(col, 4, 1)
            Case "BP" 'Buyer’s (i.e. customer’s) part number
            Case "EN" 'universal item number (EAN)
                If selectedProfile.ChkEDIArtikelNrOnly = True Then Exit Select
                item.EAN = GetC(col, 4)
                item.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'")
            Case "MF" 'Manufacturer's (Producer’s) part number
                item.ItemNo = GetC(col, 4)
                item.Matchcode = GetC(col, 4)
            Case "SA"
                item.ItemNo = GetC(col, 4)
                item.Matchcode = GetC(col, 4)
            Case "SRV"
                If selectedProfile.ChkEDIArtikelNrOnly = True Then Exit Select
                item.EAN = GetC(col, 4)
                item.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'")
            Case Else
                RaiseEvent Message("unknown item type identification code LIN " & GetC(col, 4, 1), "", frmTransferImport.LogIcons.Error)
        End Select

        Return item
    End Function

    ''' <summary>
    ''' Only qualifier 77 is used, and it sets the gross total. Val reads the leading number with a
    ''' period as decimal separator, and Math.Abs drops the sign, so "-12.50" gives 12.5 and
    ''' non-numeric text gives 0.
    ''' </summary>
    Private Function MOA(col As Collection, order As IPlugin.Order) As IPlugin.Order
        Select Case GetC(col, 2)
            Case "77" 'Goods Total Gross
                order.TotalBrutto = Math.Abs(Val(GetC(col, 2, 1)))
        End Select


        Return order
    End Function

    ''' <summary>
    ''' Sets item prices from an MOA segment. A later MOA overwrites values set by an earlier one,
    ''' so the last matching qualifier in the line wins. Qualifier 86 counts only for gross-price
    ''' profiles and 125 only for net-price profiles; each sets OrderPrice and Einzelpreis to the
    ''' same amount. Qualifier 203 keeps the sign, unlike the others.
    ''' </summary>
    Private Function MOA(col As Collection, item As IPlugin.Item) As IPlugin.Item
        Select Case GetC(col, 2)
            Case "66" 'line item amount
                item.OrderPrice = Math.Abs(Val(GetC(col, 2, 1)))
                ' Needs the quantity from a QTY segment read before this one, because the amount
                ' is divided by it, e.g. 30 for quantity 12 gives a unit price of 2.5; without a
                ' quantity the unit price is left as it is.
                If item.OrderQuantity > 0 Then item.Einzelpreis = Math.Abs(Val(GetC(col, 2, 1))) / item.OrderQuantity
            Case "86" 'Gesamtpreis
                If selectedProfile.Preisangaben <> Profile.preise.Brutto Then
                    Exit Select
                End If
                item.OrderPrice = Math.Abs(Val(GetC(col, 2, 1)))
                item.Einzelpreis = Math.Abs(Val(GetC(col, 2, 1)))

            Case "124" 'Tax amount (125 - 203)
                item.TaxAmount = Math.Abs(Val(GetC(col, 2, 1)))
            Case "125" ' einzel preis inklusiv flaschenpfand ?
                If selectedProfile.Preisangaben <> Profile.preise.netto Then
                    Exit Select
                End If
                item.OrderPrice = Math.Abs(Val(GetC(col, 2, 1)))
                item.Einzelpreis = Math.Abs(Val(GetC(col, 2, 1)))

            Case "203" 'Gesamtpreis inkl Steuer
                item.OrderPrice = Val(GetC(col, 2, 1))

        End Select
        Return item
    End Function

    ''' <summary>
    ''' Fills adr only when the segment has at least 9 entries, a known party code, and a qualifier
    ''' equal to key. Otherwise adr is returned unchanged, so the caller can call this once per
    ''' wanted party. The country is read only when there are exactly 10 entries; 9 or more than 10
    ''' entries give "DE".
    ''' </summary>
    Private Function NAD(col As Collection, key As String, ByVal adr As IPlugin.Address) As IPlugin.Address
        If col.Count < 9 Then Return adr
        If NADCheck(col(2)(0)) = False Then Return adr
        If key <> GetC(col, 2) Then Return adr

        adr.Company = GetCList(col(5), 0, 5)
        adr.Street = GetCList(col(6), 0, 4)
        adr.City = GetC(col, 7)
        adr.PostCode = GetC(col, 9)
        If col.Count = 10 Then
            adr.Country = GetC(col, 10)
        Else
            adr.Country = "DE"
        End If
        ' A GLN already on the address takes priority over the identifier in the segment.
        If String.IsNullOrEmpty(adr.GLN) Then
            adr.MiddleName = GetC(col, 3)
        Else
            adr.MiddleName = adr.GLN
        End If

        ' Upper-cases the country and searches for it as a substring of this comma-joined list, so
        ' "de" gives True and "CH" gives False.
        If ("DE,AT,NL,PT,SK,SI,ES,SE,GB,PL,CY,CZ,DK,EE,GR,HU,IT,LV,LT,LU,MT,FR,IE,BE,FI,RO,BG,HR").Contains(adr.Country.ToUpper) Then
            adr.SteuerbareUmsaetze = True
        Else
            adr.SteuerbareUmsaetze = False
        End If

        Return adr
    End Function

    ''' <summary>
    ''' Accepts the eight listed party codes. NAD calls this before it compares the key, so an
    ''' unknown code is logged as an error even when another party was asked for.
    ''' </summary>
    Private Function NADCheck(key As String) As Boolean
        Select Case key
            Case "DP" 'delivery party
                Return True
            Case "UC" 'Ultimate customer
                Return True
            Case "UD" ' End User / ultimate delivery party
                Return True
            Case "ST" ' ship to
                Return True
            Case "SU" 'supplier
                Return True
            Case "BY" 'Buyer
                Return True
            Case "IV" 'Invoicee (rechnungsempfänger)
                Return True
            Case "ITO" 'ordering consolidator 
                Return True
            Case Else
                RaiseEvent Message("unknown NAD Party function code NAD " & key, "", frmTransferImport.LogIcons.Error)
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only qualifier 3 is read, and its value is stored as WEBPaymentMethod. Other qualifiers are
    ''' logged at Info level only.
    ''' </summary>
    Private Function PCD(col As Collection, order As IPlugin.Order) As IPlugin.Order
        Select Case GetC(col, 2)
            Case "3" 'Payment instructions
                order.WEBPaymentMethod = GetC(col, 2, 1)
            Case Else
                RaiseEvent Message("unknown transport information code PCD" & GetC(col, 2), "", frmTransferImport.LogIcons.Info)
        End Select

        Return order
    End Function

    ''' <summary>
    ''' Under qualifier 1, each entry of the segment with at least two fields is read as a value
    ''' plus its code. Entries are handled in order, so an EN entry placed before SA in the same
    ''' segment decides which SA branch runs. Every entry must be a String array for the loop cast
    ''' to succeed.
    ''' </summary>
    Private Function PIA(col As Collection, item As IPlugin.Item) As IPlugin.Item
        Select Case GetC(col, 2)
            Case "1"
                For Each row As String() In col
                    If row.Count > 1 Then
                        Select Case GetF(row, 1)
                            Case "BP" 'Buyer’s (i.e. customer’s) part number
                                ' A buyer's number is used only when LIN or an earlier entry has
                                ' left ItemNo empty.
                                If String.IsNullOrEmpty(item.ItemNo) Then
                                    item.ItemNo = GetF(row, 0)
                                    item.Matchcode = GetF(row, 0)
                                End If

                            Case "CG"  'component X gehört zu Y
                            Case "EN" 'universal item number (EAN)
                                item.EAN = GetF(row, 0)

                            Case "SA"
                                ' With an EAN already known and present in FK_Artikel, ItemNo and
                                ' Matchcode come from the database. Otherwise the supplier's
                                ' number is used.
                                If String.IsNullOrEmpty(item.EAN) Then
                                    item.ItemNo = GetF(row, 0)
                                    item.Matchcode = GetF(row, 0)
                                Else
                                    If lc.CheckExistance("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'") = False Then
                                        item.ItemNo = GetF(row, 0)
                                        item.Matchcode = GetF(row, 0)
                                    Else
                                        item.ItemNo = lc.GetValue("SELECT ArtikelNr FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'")
                                        item.Matchcode = lc.GetValue("SELECT Matchcode FROM FK_Artikel WHERE szHauptbarcode = '" & Replace(item.EAN, "'", "''") & "'")
                                    End If
                                End If

                            Case "IZ" 'ien attribute number
                                ' Appends the attribute to the current number, e.g. "4711" and
                                ' "02" give "4711-02", and Matchcode follows it.
                                item.ItemNo = item.ItemNo & "-" & GetF(row, 0)
                                item.Matchcode = item.ItemNo

                            Case "IN"
                            Case Else
                                RaiseEvent Message("unknown item type identification code PIA " & GetF(row, 0), "", frmTransferImport.LogIcons.Error)

                        End Select
                    End If

                Next

            ' Under qualifier 5, SA always overwrites ItemNo and Matchcode, whatever LIN or
            ' earlier segments set.
            Case "5"
                For Each row As String() In col
                    If row.Count > 1 Then
                        Select Case GetF(row, 1)
                            Case "IN"
                            Case "SA"
                                item.ItemNo = GetF(row, 0)
                                item.Matchcode = GetF(row, 0)
                            Case Else
                                RaiseEvent Message("unknown item type identification code PIA " & GetF(row, 0), "", frmTransferImport.LogIcons.Error)
                        End Select
                    End If
                Next
            Case Else
                RaiseEvent Message("unknown product identifier code qualifier PIA " & GetC(col, 4, 1), "", frmTransferImport.LogIcons.Error)
        End Select
        Return item
    End Function

    ''' <summary>
    ''' AAA and AAB set the unit price without dropping the sign, and AAD is ignored. For AAB with a
    ''' known quantity, the total is recomputed, e.g. 2.5 × 12 = 30; without a quantity OrderPrice
    ''' keeps its earlier value.
    ''' </summary>
    Private Function PRI(col As Collection, item As IPlugin.Item) As IPlugin.Item
        Select Case GetC(col, 2)
            Case "AAA"
                item.Einzelpreis = Val(GetC(col, 2, 1))

            Case "AAB"
                item.Einzelpreis = Val(GetC(col, 2, 1))
                If item.OrderQuantity > 0 Then
                    item.OrderPrice = (item.Einzelpreis * item.OrderQuantity)
                End If

            Case "AAD"

            Case Else
                RaiseEvent Message("unknown price code qualifier PRI " & GetC(col, 2), "", frmTransferImport.LogIcons.Error)
        End Select
        Return item
    End Function

    ''' <summary>
    ''' Qualifiers 12, 21, 47 and 193 overwrite the quantity. Qualifier 59 fills it only while it is
    ''' still 0. Select Case has no fall-through, so 11, 129, 131 and 192 change nothing.
    ''' </summary>
    Private Function QTY(col As Collection, item As IPlugin.Item) As IPlugin.Item

        Select Case GetC(col, 2)
            Case "11" 'Internal Carton (small packaging, e.g. folding box)
            Case "12" 'External Carton (outer packaging, e.g wooden box)
                item.OrderQuantity = Val(GetC(col, 2, 1))
            Case "21" 'Ordered quantity (Bestellmenge)
                item.OrderQuantity = Val(GetC(col, 2, 1))
            Case "47" 'Invoiced quantity
                item.OrderQuantity = Val(GetC(col, 2, 1))
            Case "59" 'Number of consumer units in trade item
                If item.OrderQuantity = 0 Then
                    item.OrderQuantity = Val(GetC(col, 2, 1))
                End If
            Case "129" 'Outer Carton
            Case "131" 'inner carton
            Case "192" 'Packets
            Case "193" 'Package
                item.OrderQuantity = Val(GetC(col, 2, 1))

            Case "1" 'Pieces
                ' Logs the piece count with the current ItemNo and EAN, which are empty unless LIN
                ' or PIA ran first.
                RaiseEvent Message("Einzelstückanzahl " & GetC(col, 2, 1) & ", Artikel " & item.ItemNo & " " & item.EAN, "", frmTransferImport.LogIcons.Info)
            Case Else
                RaiseEvent Message("unknown quantity type code qualifier QTY " & GetC(col, 2), "", frmTransferImport.LogIcons.Error)
        End Select

        Return item
    End Function

    ''' <summary>
    ''' Returns the reference as text. With the flag set, most qualifiers return "code:value", e.g.
    ''' "AFO:123"; without it they return an empty string. BO and DQ are the exceptions and return
    ''' the bare value.
    ''' </summary>
    Private Function RFF(col As Collection, mit_Reference_code_qualifier As Boolean) As String
        Select Case GetC(col, 2)
            Case "AFO" 'advance file reference number
                If mit_Reference_code_qualifier = True Then
                    Return "AFO:" & GetC(col, 2, 1)
                Else
                    Return String.Empty
                End If

            Case "AFP" 'Filiale Plus-Nummer
                If mit_Reference_code_qualifier = True Then
                    Return "AFP:" & GetC(col, 2, 1)
                Else
                    Return String.Empty
                End If
            Case "AAS" 'Routing
                If mit_Reference_code_qualifier = True Then
                    Return "AAS:" & GetC(col, 2, 1)
                Else
                    Return String.Empty
                End If
            Case "ACD"
                If mit_Reference_code_qualifier = True Then
                    Return "ACD:" & GetC(col, 2, 1)
                Else
                    Return String.Empty
                End If
            Case "AEP"
                If mit_Reference_code_qualifier = True Then
                    Return "AEP:" & GetC(col, 2, 1)
                Else
                    Return String.Empty
                End If
            Case "API" 'Position in order
                Return String.Empty
            Case "BO"
                ' For profiles whose SpecialCode contains "1003", BO returns "Zentralauftrag" plus
                ' the value and three line breaks, whatever the flag.
                If selectedProfile.SpecialCode.Contains("1003") Then
                    Return "Zentralauftrag " & GetC(col, 2, 1) & vbNewLine & vbNewLine & vbNewLine
                End If

                If mit_Reference_code_qualifier = True Then
                    Return "BO:" & GetC(col, 2, 1)
                Else
                    Return GetC(col, 2, 1)
                End If

            Case "DQ"
                If mit_Reference_code_qualifier = True Then
                    Return "DQ:" & GetC(col, 2, 1)
                Else
                    Return GetC(col, 2, 1)
                End If
            Case "PD"
                'plu
                Return String.Empty
            Case "VA" 'SRV+SDT-VAT
                Return String.Empty
            Case "IT"
                RaiseEvent Message("Werbekennzeichen " & GetC(col, 2, 1) & " wird nicht verarbeitet", "", frmTransferImport.LogIcons.Info)
                Return String.Empty
            Case Else
                RaiseEvent Message("unknown reference type code qualifier RFF " & GetC(col, 2), "", frmTransferImport.LogIcons.Info)
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Only qualifier 7 is read. The rate is read by GetC(col, 6, 3) and parsed by Val, so "19"
    ''' gives 19; other qualifiers leave Tax unchanged.
    ''' </summary>
    Private Function TAX(col As Collection, item As IPlugin.Item) As IPlugin.Item

        Select Case GetC(col, 2)
            Case "7"
                item.Tax = Val(GetC(col, 6, 3))

            Case Else
                RaiseEvent Message("unknown relevant duty/tax/fee information. TAX" & GetC(col, 2), "", frmTransferImport.LogIcons.Error)


        End Select
        Return item
    End Function

    ''' <summary>
    ''' For qualifier 13, maps the transport mode code from GetC(col, 4) to a German label. An
    ''' unknown mode or any other qualifier returns an empty string after a log message.
    ''' </summary>
    Private Function TDT(col As Collection) As String ' versand service
        Select Case GetC(col, 2)
            Case "13"
                Select Case GetC(col, 4)
                    Case "1" : Return "Seefracht"
                    Case "2" : Return "Bahnfracht Express"
                    Case "21" : Return "Bahnfracht Waggon"
                    Case "22" : Return "Bahnfracht"
                    Case "3" : Return "Straße (LKW)"
                    Case "30" : Return "Spedition"
                    Case "4" : Return "Luftfracht"
                    Case "5" : Return "Postsendung"
                    Case "50" : Return "Paketdienst" 'DHL, Airsurfaceplus etc
                    Case "51" : Return "Paketdienst Express"
                    Case "6" : Return "Gemsicht"
                    Case "90" : Return "Abholung"
                    Case Else
                        RaiseEvent Message("unknown Transport means description code TDT:13 " & GetC(col, 4), "", frmTransferImport.LogIcons.Error)
                End Select
                Return String.Empty
            Case Else
                RaiseEvent Message("unknown transport information code TDT" & GetC(col, 2), "", frmTransferImport.LogIcons.Info)
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' For qualifier 6 with more than three entries, returns the delivery terms text joined by
    ''' GetCList from the fourth entry. With three or fewer entries rv is never assigned, so Nothing
    ''' is returned rather than an empty string.
    ''' </summary>
    Private Function TOD(col As Collection) As String
        Dim rv As String
        Select Case GetC(col, 2)
            Case "6"
                If col.Count > 3 Then
                    rv = GetCList(col.Item(4), 0, 4)
                End If
            Case Else
                rv = String.Empty
                RaiseEvent Message("unknown transport information code TOD" & GetC(col, 2), "", frmTransferImport.LogIcons.Info)
        End Select

        Return rv
    End Function


#End Region


End Class
