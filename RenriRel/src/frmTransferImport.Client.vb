' Finds the customer or supplier number that an imported order should be booked against, and
' creates or updates the customer record when the selected profile allows it. Client first moves
' the shared connection lc to the order's company, then works through stages in a fixed order:
' linked order, explicit customer ID, debitor ID, billing e-mail, billing name and city, and
' finally the order's project. The first stage that finds or creates a number returns it. Misses
' are written with AddLog, some also set the shared er flag, and "" comes back when no stage
' succeeds.
Imports RenriRel.IPlugin
Imports System.Data.OleDb

Partial Public Class frmTransferImport
    Inherits Form

#Region "Standard Variables/Properties"

#End Region 'Standard Variables/Properties

#Region "Support Functions"
    ''' <summary>
    ''' Returns the resolved number, or "" when the company switch fails or every stage misses. This
    ''' function only ever sets er to True and never clears it.
    ''' </summary>
    Private Function Client(oOrder As Order) As String
        ' Reconnecting only when the company changes keeps one connection for a run of orders from
        ' the same company.
        If oOrder.GetMandant <> lc.Company Then
            lc.Company = oOrder.GetMandant
            If lc.ConnectToCompany = False Then
                MessageBox.Show("Verbindung zu Mandant " & lc.Company & " nicht möglich", "Verbingungsfehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' After a failed switch, lc is moved to a company returned by FindWorkingMandant
                ' so later orders still have a connection, and this order is abandoned.
                lc.Company = FindWorkingMandant(lc.Company)
                lc.ConnectToCompany()
                er = True
                Return ""
            End If
            AddLog("in Mandant " & oOrder.GetMandant & " gewechselt", "", LogIcons.Success)
        End If
        ' For order types 1 to 4, the customer is taken from the referenced preceding order,
        ' looked up one kind lower. For example, oType 2 with VerweisVonAuftragsNr "A100" queries
        ' AuftragsKennung '1' and AuftragsNr 'A100'.
        If String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.VerweisVonAuftragsNr) And oType < 5 And oType > 0 Then
            Return lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & oType - 1 & "' AND AuftragsNr = '" & Replace(oOrder.VerweisVonAuftragsNr, "'", "''") & "'")
        ElseIf String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.VerweisZuAuftragsNr) And oType < 4 And oType >= 0 Then
            Return lc.GetValue("SELECT KundenNr FROM FK_Auftrag WHERE AuftragsKennung = '" & oType + 1 & "' AND AuftragsNr = '" & Replace(oOrder.VerweisZuAuftragsNr, "'", "''") & "'")
        ElseIf Not String.IsNullOrEmpty(oOrder.CustomerID) AndAlso lc.CheckExistance("SELECT SheetNr FROM FK_Lieferant WHERE LieferantenNr='" & Replace(oOrder.CustomerID, "'", "''") & "'") Then
            Return oOrder.CustomerID
        ElseIf Not String.IsNullOrEmpty(oOrder.CustomerID) AndAlso lc.CheckExistance("SELECT SheetNr FROM FK_Kunde WHERE KundenNr = '" & Replace(oOrder.CustomerID, "'", "''") & "'") Then

            ' An existing customer is refreshed when either update flag is set on the profile.
            If selectedProfile.UpdateClient Or selectedProfile.UpdateLieferadresse Then
                AddLog("Kunde " & oOrder.CustomerID & ", Daten aktualisieren", "", LogIcons.Info)
                lx.UpdateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.CustomerID)
            End If
            ' When the profile's special code contains 1092, the billing GLN is also written into
            ' the customer's Anschrift_Zusatz column.
            If selectedProfile.SpecialCode.Contains("1092") AndAlso Not String.IsNullOrEmpty(oOrder.BillingAddress.GLN) Then
                lc.ExecuteNonQuery("UPDATE FK_Kunde SET Anschrift_Zusatz = '" & Replace(oOrder.BillingAddress.GLN, "'", "''") & "' WHERE KundenNr='" & Replace(oOrder.CustomerID, "'", "''") & "'")
            End If
            Return oOrder.CustomerID
        ElseIf Not String.IsNullOrEmpty(oOrder.CustomerID) Then
            If selectedProfile.CreateClient Then
                AddLog("neuer Kunde wird erstellt", "", LogIcons.Info)
                ' For the iDeal file type, an empty billing country defaults to "de" before
                ' creation.
                If Lictype.FileType = FileType.iDeal AndAlso oOrder.BillingAddress.Country = "" Then oOrder.BillingAddress.Country = "de"
                ' When no address field mapping is switched on in the profile, a customer ID with
                ' commas is read as "Company, Street, PostCode City". For example, "Firma A, Weg
                ' 1, 12345 Stadt" gives Company "Firma A", Street "Weg 1", PostCode "12345" and
                ' City "Stadt".
                If oOrder.CustomerID.Contains(",") And Not selectedProfile.AdressePLZ And Not selectedProfile.AdresseOrt And Not selectedProfile.AdresseStrasse And Not selectedProfile.AdresseName And Not selectedProfile.AdresseFirma Then
                    Dim sAddress() As String = Split(oOrder.CustomerID.Trim, ",")
                    If sAddress.Length > 2 Then
                        oOrder.BillingAddress.Company = sAddress(0).Trim
                        oOrder.BillingAddress.Street = sAddress(1).Trim

                        If sAddress(2).Trim.Contains(" ") Then
                            oOrder.BillingAddress.PostCode = Split(sAddress(2).Trim, " ")(0).Trim
                            oOrder.BillingAddress.City = Split(sAddress(2).Trim, " ")(1).Trim
                        Else
                            oOrder.BillingAddress.City = sAddress(2).Trim
                        End If
                        ' The address text is not usable as a number, so CreateClient gets an
                        ' empty ID and its return value is passed back.
                        Return lx.CreateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.PaymentMethod, "")
                    End If
                Else
                    ' In all other cases the order's own ID is passed to CreateClient and then
                    ' returned.
                    lx.CreateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.PaymentMethod, oOrder.CustomerID)
                    Return oOrder.CustomerID
                End If
            Else
                ' With creation switched off, a supplier match is still accepted. Otherwise the
                ' miss is only logged, and control falls through to the later stages.
                If lc.CheckExistance("SELECT SheetNr FROM FK_Lieferant WHERE LieferantenNr='" & Replace(oOrder.CustomerID, "'", "''") & "'") Then Return oOrder.CustomerID
                AddLog("Kunden-/Lieferanten-Nr " & oOrder.CustomerID & " in Lexware nicht vorhanden", "", LogIcons.Info)
            End If

        End If
        ' When the special code contains 1067 and there is no customer ID, the debitor ID is
        ' matched against customer debitor accounts first, then supplier creditor accounts. A miss
        ' sets er but still continues to the later stages.
        If selectedProfile.SpecialCode.Contains("1067") Then
            If String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.DebitID) AndAlso lc.CheckExistance("SELECT * FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'") Then
                Return lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'")
            ElseIf String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.DebitID) AndAlso lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE Kontierung_KreditorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'") Then
                Return lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE Kontierung_KreditorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'")
            Else
                AddLog("ein Kunde/Lieferant kann anhand der Kreditorennummer " & oOrder.DebitID & " nicht ermittelt werden", "", LogIcons.Error)
                er = True
            End If

        Else

            ' Without 1067, a debitor match is accepted only when exactly one customer has it. The
            ' number is written back into oOrder.CustomerID.
            If String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.DebitID) AndAlso lc.GetValue("SELECT COUNT(*) FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'") = 1 Then
                oOrder.CustomerID = lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Kontierung_DebitorenNr = '" & Replace(oOrder.DebitID, "'", "''") & "'")

                If selectedProfile.UpdateClient Or selectedProfile.UpdateLieferadresse Then
                    AddLog("Kunde " & oOrder.CustomerID & ", Daten aktualisieren", "", LogIcons.Info)
                    lx.UpdateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.CustomerID)
                End If
                Return oOrder.CustomerID
            Else
                ' With creation switched off, the explicit ID gets one last check through the
                ' two-argument CheckExistance overload, and er is set if it fails. With creation
                ' switched on, control moves on to the creating stages without a message.
                If Not selectedProfile.CreateClient Then
                    If Not String.IsNullOrEmpty(oOrder.CustomerID) AndAlso lc.CheckExistance("FK_Kunde", "KundenNr = '" & Replace(oOrder.CustomerID, "'", "''") & "'") Then Return oOrder.CustomerID
                    If String.IsNullOrEmpty(oOrder.DebitID) Then
                        AddLog("keine Kunden für diesen Auftrag angelegt/vorhanden", "", LogIcons.Error)
                    Else
                        AddLog("mehrere oder keine Kunden mit Debitorennummer " & oOrder.DebitID & " vorhanden", "", LogIcons.Error)
                    End If
                    er = True
                End If
            End If
        End If

        ' The e-mail and name stages are skipped for the iDeal file type and for the license named
        ' LFHASA.
        If Lictype.FileType <> FileType.iDeal And lic.License.Name <> "LFHASA" Then
            ' Looks for a customer with the same billing e-mail address. An empty or missing
            ' address never counts as a match.
            If lc.CheckExistance("SELECT SheetNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(oOrder.BillingAddress.eMail, "'", "''") & "'") And oOrder.BillingAddress.eMail IsNot Nothing And oOrder.BillingAddress.eMail <> "" Then
                If selectedProfile.UpdateClient Or selectedProfile.UpdateLieferadresse Then
                    AddLog("Kunde " & oOrder.BillingAddress.eMail & ", Daten aktualisieren", "", LogIcons.Info)
                    ' This update passes an empty ID instead of a customer number.
                    lx.UpdateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, "")
                End If
                Return lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(oOrder.BillingAddress.eMail, "'", "''") & "'")
            ElseIf oOrder.BillingAddress.eMail <> "" AndAlso selectedProfile.CreateClient Then
                AddLog("neuer Kunde wird erstellt", "", LogIcons.Info)
                If Lictype.FileType = FileType.iDeal AndAlso oOrder.BillingAddress.Country = "" Then oOrder.BillingAddress.Country = "de"
                lx.CreateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.PaymentMethod, oOrder.CustomerID)
                ' After creation, the new number is read back by e-mail instead of being taken
                ' from CreateClient's result.
                Return lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE Anschrift_EMail='" & Replace(oOrder.BillingAddress.eMail, "'", "''") & "'")
            End If
        End If

        ' Runs only if at least one of company, last name, first name or city is set.
        If Lictype.FileType <> FileType.iDeal And lic.License.Name <> "LFHASA" AndAlso Not (oOrder.BillingAddress.Company Is Nothing And oOrder.BillingAddress.LastName Is Nothing And oOrder.BillingAddress.FirstName Is Nothing And oOrder.BillingAddress.City Is Nothing) Then

            ' ISNULL on both sides makes a NULL column equal to an empty value. The two queries
            ' share one WHERE clause: strIdFilter tests whether a match exists, and strIdCheck
            ' fetches its KundenNr.
            Dim strIdFilter = "SELECT * FROM FK_Kunde WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & Replace(oOrder.BillingAddress.Company, "'", "''") & "','') AND " & _
                    "ISNULL(Anschrift_Name,'')=ISNULL('" & Replace(oOrder.BillingAddress.LastName, "'", "''") & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & Replace(oOrder.BillingAddress.FirstName, "'", "''") & "','') AND " & _
                    "ISNULL(Anschrift_Ort,'')=ISNULL('" & Replace(oOrder.BillingAddress.City, "'", "''") & "','')"
            Dim strIdCheck = "SELECT KundenNr FROM FK_Kunde WHERE ISNULL(Anschrift_Firma,'')=ISNULL('" & Replace(oOrder.BillingAddress.Company, "'", "''") & "','') AND " & _
                    "ISNULL(Anschrift_Name,'')=ISNULL('" & Replace(oOrder.BillingAddress.LastName, "'", "''") & "','') AND ISNULL(Anschrift_Vorname,'')=ISNULL('" & Replace(oOrder.BillingAddress.FirstName, "'", "''") & "','') AND " & _
                    "ISNULL(Anschrift_Ort,'')=ISNULL('" & Replace(oOrder.BillingAddress.City, "'", "''") & "','')"

            If lc.CheckExistance(strIdFilter) Then
                ' If a match exists but neither update flag is set, nothing is returned here and
                ' the project stage runs next.
                If selectedProfile.UpdateClient Or selectedProfile.UpdateLieferadresse Then
                    Dim cl As String = lc.GetValue(strIdCheck)
                    AddLog("Kunde " & cl & ", Daten aktualisieren", "", LogIcons.Info)
                    lx.UpdateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, cl)
                    Return cl
                End If
            Else
                ' A new customer is created only when no name/city match exists and the profile
                ' allows creation.
                If selectedProfile.CreateClient Then
                    AddLog("neuer Kunde wird erstellt", "", LogIcons.Info)
                    If Lictype.FileType = FileType.iDeal AndAlso oOrder.BillingAddress.Country = "" Then oOrder.BillingAddress.Country = "de"
                    Return lx.CreateClient(oOrder.BillingAddress, oOrder.ShippingAddress, oOrder.ClientInfos, oOrder.PaymentMethod, oOrder.CustomerID)
                End If
            End If
        End If

        ' As the last stage, an order without a customer ID takes the customer assigned to its
        ' project, but only if that customer exists in FK_Kunde.
        If String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.OrderProjektNr) And lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(oOrder.OrderProjektNr, "'", "''") & "')") Then
            Return lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(oOrder.OrderProjektNr, "'", "''") & "')")
        Else
            ' A project that is missing, or has no customer, gets its own log entry before the
            ' general message below.
            If String.IsNullOrEmpty(oOrder.CustomerID) AndAlso Not String.IsNullOrEmpty(oOrder.OrderProjektNr) And Not lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = (SELECT KundenNr FROM FK_Projekt WHERE ProjektNr = '" & Replace(oOrder.OrderProjektNr, "'", "''") & "')") Then
                AddLog("Projekt " & oOrder.OrderProjektNr & " ist nicht in Lexware angelegt oder Kunde wurde Projekt nicht zugewiesen", "", LogIcons.Error)
                er = True
            End If
            If String.IsNullOrEmpty(oOrder.CustomerID) Then
                AddLog("zugehöriger Kunde kann nicht gefunden/angelegt werden", "", LogIcons.Error)
            Else
                AddLog("Kunde " & oOrder.CustomerID & " kann nicht gefunden/angelegt werden", "", LogIcons.Error)
            End If
            ' Every path that reaches this point sets er and returns "".
            er = True
            Return ""
        End If
    End Function

#End Region 'Support Functions

End Class
