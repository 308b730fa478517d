' Builds the address part of an outgoing record as one delimited string: "++", then name, street
' and city joined by "+", then "++", the postcode and an optional "+" with a two-letter country
' code. The data comes from one of four places: customer rows looked up by customer number, order
' rows looked up by sheet number, free text with labelled lines, or several tables searched by
' GLN. The lookup methods read values through lc. All four optionally or always swap umlauts via
' UmlauteTauschen, shorten fields with TrimTextlength and map the country through GetIsoCode.
' Problems are reported through the Message event, and the text parser and the GLN lookup also set
' the shared er flag.
Partial Public Class EDI

    ''' <summary>
    ''' Returns the address of the FK_Kunde row for KundenNr, or "" when none of name, street, city
    ''' or postcode has text. Umlauts are swapped only when Umlautetausch is True, and each field is
    ''' read by its own query.
    ''' </summary>
    Private Function GetAdressFromKundenNr(KundenNr As String, Optional Umlautetausch As Boolean = False) As String
        Dim Firma As String = ""
        Dim Strasse As String = ""
        Dim Ort As String = ""
        Dim Plz As String = ""
        Dim Land As String = ""
        ' Single quotes are doubled so the number stays inside the SQL string literal in every
        ' query below.
        Dim kundenNrSql As String = Replace(KundenNr, "'", "''")
        ' Without a matching row all fields stay empty, so the method returns "" regardless of the
        ' country default below.
        If lc.CheckExistance("FK_Kunde", "KundenNr = '" & kundenNrSql & "'") Then
            Firma = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Firma FROM FK_Kunde WHERE KundenNr = '" & kundenNrSql & "'"), Umlautetausch)
            Strasse = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Strasse FROM FK_Kunde WHERE KundenNr = '" & kundenNrSql & "'"), Umlautetausch)
            Ort = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Ort FROM FK_Kunde WHERE KundenNr = '" & kundenNrSql & "'"), Umlautetausch)
            Plz = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Plz FROM FK_Kunde WHERE KundenNr = '" & kundenNrSql & "'"), Umlautetausch)
            Land = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Land FROM FK_Kunde WHERE KundenNr = '" & kundenNrSql & "'"), Umlautetausch)
        End If
        ' A customer without a stored country is treated as German, so the record still ends with
        ' a country code.
        If String.IsNullOrEmpty(Land) Then Land = "Deutschland"
        If Not String.IsNullOrEmpty(Land) Then
            Try
                Land = "+" & GetIsoCode(Land, isocode.ISO_3166_ALPHA_2)
            Catch ex As Exception
                ' An unknown country is reported and left out, so the text ends with the postcode.
                RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                Land = ""
            End Try
        End If


        ' The country is left out of this test, so a row that has only a country still yields "".
        If (Firma & Strasse & Ort & Plz).Length = 0 Then
            Return ""
        Else
            ' TrimTextlength gets 17 for the postcode and 35 for the other fields. Example: Firma
            ' "Muster GmbH", Strasse "Hauptweg 3", Ort "Bonn", Plz "53111" and country code DE
            ' give "++Muster GmbH+Hauptweg 3+Bonn++53111+DE", provided TrimTextlength returns such
            ' short values unchanged.
            Return "++" & TrimTextlength(Firma, 35, 1, "") & "+" & TrimTextlength(Strasse, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
        End If
    End Function

    ''' <summary>
    ''' Returns the address stored on the FK_Auftrag row for sheetNr, with umlauts always swapped.
    ''' Unlike the customer lookup there is no existence check and no default country, so an empty
    ''' country simply leaves the country element off.
    ''' </summary>
    Private Function GetAdressFromLieferschein(sheetNr As String) As String
        Dim Firma As String = ""
        Dim Strasse As String = ""
        Dim Ort As String = ""
        Dim Plz As String = ""
        Dim Land As String = ""
        Dim Name As String = ""
        Dim sheetNrSql As String = Replace(sheetNr, "'", "''")
        Firma = lc.GetValue("SELECT Anschrift_Firma FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        Name = lc.GetValue("SELECT Anschrift_Vorname +' '+ Anschrift_Name FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        Strasse = lc.GetValue("SELECT Anschrift_Strasse FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        Ort = lc.GetValue("SELECT Anschrift_Ort FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        Plz = lc.GetValue("SELECT Anschrift_Plz FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        Land = lc.GetValue("SELECT Anschrift_Land FROM FK_Auftrag WHERE SheetNr = '" & sheetNrSql & "'")
        ' Land is not passed through UmlauteTauschen, so GetIsoCode receives the stored spelling.
        Firma = UmlauteTauschen(Firma, True)
        Name = UmlauteTauschen(Name, True)
        Strasse = UmlauteTauschen(Strasse, True)
        Ort = UmlauteTauschen(Ort, True)
        Plz = UmlauteTauschen(Plz, True)


        If Not String.IsNullOrEmpty(Land) Then
            Try
                Land = "+" & GetIsoCode(Land, isocode.ISO_3166_ALPHA_2)
            Catch ex As Exception
                RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                Land = ""
            End Try
        End If


        ' Name counts here, so an order with only a personal name still produces an address.
        If (Firma & Name & Strasse & Ort & Plz).Length = 0 Then
            Return ""
        End If
        ' Firma takes precedence; Name fills the first field only when no company name is stored,
        ' and it is dropped otherwise.
        If String.IsNullOrEmpty(Firma) Then
            Return "++" & TrimTextlength(Name, 35, 1, "") & "+" & TrimTextlength(Strasse, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
        Else
            Return "++" & TrimTextlength(Firma, 35, 1, "") & "+" & TrimTextlength(Strasse, 35, 1, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
        End If
    End Function

    ''' <summary>
    ''' Extracts an address from free text in which each part sits on its own line after a label
    ''' such as "Firma:", "Straße:" or "PLZ:". For each label, the text after its first occurrence
    ''' up to the next CRLF is taken and trimmed. A missing street, city or postcode label sets er
    ''' and logs an error, but parsing continues; the company, name and country labels are optional.
    ''' </summary>
    Private Function GetAdressausVorbem(src As String) As String
        ' Every "+" in the source gets a "?" in front of it, so a plus inside a value is not read
        ' as a separator in the returned string. For example, "Bau+Plan GmbH" becomes "Bau?+Plan
        ' GmbH".
        src = Replace(src, "+", "?+")
        Dim Firma As String = String.Empty
        Dim Strasse As String = String.Empty
        Dim Ort As String = String.Empty
        Dim Plz As String = String.Empty
        Dim Name As String = String.Empty
        Dim Land As String = String.Empty
        Dim ansprech As String = String.Empty

        Try
            ' Example: for "Firma: Bau GmbH" & vbCrLf & "Straße: Ring 2", splitting on "Firma:"
            ' gives element 1 " Bau GmbH" & vbCrLf & "Straße: Ring 2". Splitting that on vbCrLf
            ' and trimming leaves "Bau GmbH". A value on the last line, with no CRLF after it, is
            ' still taken in full.
            If src.Contains("Firma:") Then
                Firma = Split(Split(src, "Firma:")(1), vbCrLf)(0).Trim
            End If

            If src.Contains("Name:") Then
                Name = Split(Split(src, "Name:")(1), vbCrLf)(0).Trim
            End If

            If src.Contains("Straße:") Then
                Strasse = Split(Split(src, "Straße:")(1), vbCrLf)(0).Trim
            Else
                er = True
                RaiseEvent Message("Kennung für Straße ist nicht im Text enthalten ('Straße:')", "", frmTransferImport.LogIcons.Error)
            End If

            If src.Contains("Ort:") Then
                Ort = Split(Split(src, "Ort:")(1), vbCrLf)(0).Trim
            Else
                er = True
                RaiseEvent Message("Kennung für Ort ist nicht im Text enthalten ('Ort:')", "", frmTransferImport.LogIcons.Error)
            End If

            If src.Contains("PLZ:") Then
                Plz = Split(Split(src, "PLZ:")(1), vbCrLf)(0).Trim
            Else
                er = True
                RaiseEvent Message("Kennung für PLZ ist nicht im Text enthalten ('PLZ:')", "", frmTransferImport.LogIcons.Error)
            End If

            ' Here a GetIsoCode exception is not caught locally. It falls into the outer Catch,
            ' which discards the whole address instead of only the country.
            If src.Contains("Land:") Then
                Land = "+" & GetIsoCode(Split(Split(src, "Land:")(1), vbCrLf)(0).Trim, isocode.ISO_3166_ALPHA_2)
            End If

            ' True only when none of the five values has text, for example when the text has just
            ' a "Land:" line. It adds one more error and returns "" before any umlaut swap.
            If (Firma & Name & Strasse & Ort & Plz).Length = 0 Then
                er = True
                RaiseEvent Message("Adresse kann aus dem Text nicht ausgelesen werden", "", frmTransferImport.LogIcons.Error)
                Return ""
            Else
                Firma = UmlauteTauschen(Firma, True)
                Name = UmlauteTauschen(Name, True)
                Strasse = UmlauteTauschen(Strasse, True)
                Ort = UmlauteTauschen(Ort, True)
                Plz = UmlauteTauschen(Plz, True)
                ' When both company and name are present, they are joined with a space into the
                ' first field; otherwise whichever one is present is used alone.
                If String.IsNullOrEmpty(Firma) Then
                    Return "++" & TrimTextlength(Name, 35, 5, "") & "+" & TrimTextlength(Strasse, 35, 4, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
                ElseIf String.IsNullOrEmpty(Name) Then
                    Return "++" & TrimTextlength(Firma, 35, 5, "") & "+" & TrimTextlength(Strasse, 35, 4, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
                Else
                    ' Example: Firma "Bau GmbH" and Name "Einkauf" give the first field "Bau GmbH
                    ' Einkauf", which TrimTextlength then limits with 35.
                    Return "++" & TrimTextlength(Firma & " " & Name, 35, 5, "") & "+" & TrimTextlength(Strasse, 35, 4, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
                End If
            End If
        Catch ex As Exception
            ' Any exception during parsing, including a failed country lookup, sets er and returns
            ' "" with the same general message, so the specific cause is not logged.
            er = True
            RaiseEvent Message("Adresse kann aus dem Text nicht ausgelesen werden", "", frmTransferImport.LogIcons.Error)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up the address belonging to a GLN and returns it in the same layout. The result is ""
    ''' when nothing with text was found, and Nothing after an exception. Sources are tried in order
    ''' and the first match wins: the billing columns of Tabelle, its delivery columns,
    ''' FK_Anschrift, and finally the own company tables when GLN equals the profile's GLNFirma.
    ''' Tabelle is inserted into the SQL as it stands, so it must be a valid table name.
    ''' </summary>
    Private Function GetAdress(GLN As String, Optional Tabelle As String = "FK_Kunde", Optional UmlauteTausch As Boolean = False) As String
        Try
            Dim Firma As String = ""
            Dim Strasse As String = ""
            Dim Ort As String = ""
            Dim Plz As String = ""
            Dim Ansprech As String = ""
            Dim Land As String = "DE"
            Dim glnSql As String = Replace(GLN, "'", "''")
            ' Tests the GLN against the Zusatz and Ansprech columns of the billing address.
            If lc.CheckExistance(Tabelle, "Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'") Then
                Firma = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Firma FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'"), UmlauteTausch)
                Ansprech = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Vorname +' '+ Anschrift_Name FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'"), UmlauteTausch)
                ' Street and house number are joined with a space, which is added only when a
                ' house number is stored. For example, "Ringstr." and "5" give "Ringstr. 5", while
                ' an empty number leaves "Ringstr.".
                Strasse = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Strasse FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'") & IIf(String.IsNullOrEmpty(lc.GetValue("SELECT Anschrift_HausNr FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'")), "", " " & lc.GetValue("SELECT Anschrift_HausNr FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'")), UmlauteTausch)
                Ort = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Ort FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'"), UmlauteTausch)
                Plz = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Plz FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'"), UmlauteTausch)
                Land = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Land FROM " & Tabelle & " WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "' OR szUserdefined1 = '" & glnSql & "' OR szUserdefined2 = '" & glnSql & "' OR szUserdefined3 = '" & glnSql & "' OR szUserdefined4 = '" & glnSql & "' OR szUserdefined5 = '" & glnSql & "' OR szUserdefined6 = '" & glnSql & "'"), UmlauteTausch)
            ElseIf lc.CheckExistance(Tabelle, "Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'") Then
                Firma = UmlauteTauschen(lc.GetValue("SELECT Liefer_Firma FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Ansprech = UmlauteTauschen(lc.GetValue("SELECT Liefer_Vorname +' '+ Liefer_Name FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Strasse = UmlauteTauschen(lc.GetValue("SELECT Liefer_Strasse FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'") & IIf(String.IsNullOrEmpty(lc.GetValue("SELECT Liefer_HausNr FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'")), "", " " & lc.GetValue("SELECT Liefer_HausNr FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'")), UmlauteTausch)
                Ort = UmlauteTauschen(lc.GetValue("SELECT Liefer_Ort FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Plz = UmlauteTauschen(lc.GetValue("SELECT Liefer_Plz FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Land = UmlauteTauschen(lc.GetValue("SELECT Liefer_Land FROM " & Tabelle & " WHERE Liefer_Zusatz = '" & glnSql & "' OR Liefer_Ansprech = '" & glnSql & "'"), UmlauteTausch)
            ElseIf lc.CheckExistance("FK_Anschrift", "Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'") Then
                Firma = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Firma FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Ansprech = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Vorname +' '+ Anschrift_Name FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Strasse = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Strasse FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'") & IIf(String.IsNullOrEmpty(lc.GetValue("SELECT Anschrift_HausNr FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'")), "", " " & lc.GetValue("SELECT Anschrift_HausNr FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'")), UmlauteTausch)
                Ort = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Ort FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Plz = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Plz FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'"), UmlauteTausch)
                Land = UmlauteTauschen(lc.GetValue("SELECT Anschrift_Land FROM FK_Anschrift WHERE Anschrift_Zusatz = '" & glnSql & "' OR Anschrift_Ansprech = '" & glnSql & "'"), UmlauteTausch)
            ElseIf GLN = selectedProfile.GLNFirma Then
                ' The company name is szName, followed by szName2 after a space when szName2 is
                ' set. These queries have no WHERE clause.
                Firma = UmlauteTauschen(lc.GetValue("SELECT szName FROM LX_FIRMA") & IIf(String.IsNullOrEmpty(lc.GetValue("SELECT szName2 FROM LX_FIRMA")), "", " " & lc.GetValue("SELECT szName2 FROM LX_FIRMA")), UmlauteTausch)
                Strasse = UmlauteTauschen(lc.GetValue("SELECT szStrasse FROM LX_FIRMA_ADRESSE") & IIf(String.IsNullOrEmpty(lc.GetValue("SELECT szHausnummer FROM LX_FIRMA_ADRESSE")), "", " " & lc.GetValue("SELECT szHausnummer FROM LX_FIRMA_ADRESSE")), UmlauteTausch)
                Ort = UmlauteTauschen(lc.GetValue("SELECT szOrt FROM LX_FIRMA_ADRESSE"), UmlauteTausch)
                Plz = UmlauteTauschen(lc.GetValue("SELECT szPlz FROM LX_FIRMA_ADRESSE"), UmlauteTausch)
            End If
            ' When no source matched, Land still holds "DE" and passes through GetIsoCode, though
            ' the empty fields then make the result "". A country that cannot be converted is
            ' logged and dropped, so the string ends with the postcode.
            If Not String.IsNullOrEmpty(Land) Then
                Try
                    Land = "+" & GetIsoCode(Land, isocode.ISO_3166_ALPHA_2)
                Catch ex As Exception
                    RaiseEvent Message(ex.Message, "", frmTransferImport.LogIcons.Error)
                    Land = ""
                End Try
            Else
                ' Only a matched source whose stored country was empty arrives here. It gets the
                ' German code directly, without calling GetIsoCode.
                Land = "+DE"
            End If

            ' Ansprech fills the first field only when Firma is empty.
            If (Firma & Ansprech & Strasse & Ort & Plz).Length = 0 Then
                Return ""
            ElseIf String.IsNullOrEmpty(Firma) Then
                Return "++" & TrimTextlength(Ansprech, 35, 5, "") & "+" & TrimTextlength(Strasse, 35, 4, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
            Else
                Return "++" & TrimTextlength(Firma, 35, 5, "") & "+" & TrimTextlength(Strasse, 35, 4, "") & "+" & TrimTextlength(Ort, 35, 1, "") & "++" & TrimTextlength(Plz, 17, 1, "") & Land
            End If
        Catch ex As Exception
            ' Any failure in the lookups sets er and returns Nothing rather than "", so callers
            ' must handle both results.
            RaiseEvent Message("Adressfehler erkannt, GLN " & GLN, "", frmTransferImport.LogIcons.Error)
            er = True
            Return Nothing
        End Try
    End Function
End Class
