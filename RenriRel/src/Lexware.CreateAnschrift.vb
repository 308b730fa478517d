' Finds or creates FK_Anschrift address records for a customer read from FK_Kunde by KundenNr. The
' order overload also links those records to a Vorgang. It handles the billing address first and
' the delivery address second. Each one is matched against the customer's records on Ort, Strasse,
' Name, HausNr, Plz, Vorname and lKundeID, and a record with the next lID is inserted when nothing
' matches. A delivery address can also be matched by GLN, and otherwise it is built from the
' order's shipping fields. The overload taking art and neu does the lookup or insert for one
' address and writes no Vorgang links.
Imports Sap.Data.SQLAnywhere
Partial Public Class Lexware
    ''' <summary>
    ''' Returns the delivery address id when apptype is Lieferschein and the billing id otherwise.
    ''' Both ids stay at the Integer default of 0 when no customer matches. A failed address insert
    ''' sets er and returns 0 at once, so any links not yet written are skipped, while links already
    ''' written stay.
    ''' </summary>
    Private Function CreateAnschrift(order As IPlugin.Order, apptype As IPlugin.Ordertype, Vorgang As Integer) As Integer
        Dim anschriftIDLieferschein As Integer
        Dim anschriftID As Integer
        ' The customer's SheetNr taken from this row is the lKundeID of every address looked up or
        ' created below.
        Dim dr As DataRow = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & SqlLiteral(order.CustomerID) & "'")
        If Not dr Is Nothing Then
            ' All later reads of the customer go through the row FixRow returns, not the row just
            ' fetched.
            dr = frmTransferImport.FixRow(dr)
            ' The test and the fetch use the same condition, so GetValue runs only after
            ' CheckExistance has reported a match.
            If lc.CheckExistance("FK_Anschrift", "Anschrift_Ort = '" & SqlLiteral(dr.Item("Anschrift_Ort")) & "' AND Anschrift_Strasse = '" & SqlLiteral(dr.Item("Anschrift_Strasse")) & "' AND Anschrift_Name = '" & SqlLiteral(dr.Item("Anschrift_Name")) & "' AND Anschrift_HausNr = '" & SqlLiteral(dr.Item("Anschrift_HausNr")) & "' AND Anschrift_Plz = '" & SqlLiteral(dr.Item("Anschrift_Plz")) & "' AND Anschrift_Vorname = '" & SqlLiteral(dr.Item("Anschrift_Vorname")) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'") Then
                anschriftID = lc.GetValue("FK_Anschrift", "Anschrift_Ort = '" & SqlLiteral(dr.Item("Anschrift_Ort")) & "' AND Anschrift_Strasse = '" & SqlLiteral(dr.Item("Anschrift_Strasse")) & "' AND Anschrift_Name = '" & SqlLiteral(dr.Item("Anschrift_Name")) & "' AND Anschrift_HausNr = '" & SqlLiteral(dr.Item("Anschrift_HausNr")) & "' AND Anschrift_Plz = '" & SqlLiteral(dr.Item("Anschrift_Plz")) & "' AND Anschrift_Vorname = '" & SqlLiteral(dr.Item("Anschrift_Vorname")) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'", "lID")
            Else
                RaiseEvent Message("neue RG - Anschrift wird erstellt", frmTransferImport.LogIcons.Info)
                Dim c As New LexCommandBuilder
                c.AddParameter("Anschrift_Anrede", dr.Item("Anschrift_Anrede"), SADbType.VarChar)
                c.AddParameter("Anschrift_Ansprech", dr.Item("Anschrift_Ansprech"), SADbType.VarChar)
                c.AddParameter("Anschrift_Email", dr.Item("Anschrift_Email"), SADbType.VarChar)
                c.AddParameter("Anschrift_Email2", dr.Item("Anschrift_Email2"), SADbType.VarChar)
                c.AddParameter("Anschrift_Fax", dr.Item("Anschrift_Fax"), SADbType.VarChar)
                c.AddParameter("Anschrift_Firma", dr.Item("Anschrift_Firma"), SADbType.VarChar)
                c.AddParameter("Anschrift_HausNr", dr.Item("Anschrift_HausNr"), SADbType.VarChar)
                c.AddParameter("Anschrift_Land", dr.Item("Anschrift_Land"), SADbType.VarChar)
                c.AddParameter("Anschrift_MobilTel", dr.Item("Anschrift_MobilTel"), SADbType.VarChar)
                c.AddParameter("Anschrift_Name", dr.Item("Anschrift_Name"), SADbType.VarChar)
                c.AddParameter("Anschrift_Ort", dr.Item("Anschrift_Ort"), SADbType.VarChar)
                c.AddParameter("Anschrift_Plz", dr.Item("Anschrift_Plz"), SADbType.VarChar)
                c.AddParameter("Anschrift_Strasse", dr.Item("Anschrift_Strasse"), SADbType.VarChar)
                c.AddParameter("Anschrift_Tel1", dr.Item("Anschrift_Tel1"), SADbType.VarChar)
                c.AddParameter("Anschrift_Tel2", dr.Item("Anschrift_Tel2"), SADbType.VarChar)
                c.AddParameter("Anschrift_Tel3", dr.Item("Anschrift_Tel3"), SADbType.VarChar)
                c.AddParameter("Anschrift_Vorname", dr.Item("Anschrift_Vorname"), SADbType.VarChar)
                c.AddParameter("Anschrift_Web", dr.Item("Anschrift_Web"), SADbType.VarChar)
                c.AddParameter("Anschrift_Zusatz", dr.Item("Anschrift_Zusatz"), SADbType.VarChar)
                ' Art 1 marks this record as a billing address; both delivery inserts below use 2.
                c.AddParameter("lAnschriftArt", 1, SADbType.Integer)
                c.AddParameter("lKundeID", dr.Item("SheetNr"), SADbType.Integer)
                ' The new lID is one above what GetMax returns for FK_Anschrift lID, so with ids
                ' up to 57 the record gets 58. The id is kept in anschriftID for the link row.
                anschriftID = lc.GetMax("FK_Anschrift", "lID") + 1
                c.AddParameter("lID", anschriftID, SADbType.Integer)
                Dim lcc As SACommand = c.InsertCommand("FK_Anschrift")
                Try
                    lc.ExecuteNonQuery(lcc)
                Catch ex As Exception
                    RaiseEvent Message("Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                    er = True
                    Return 0
                End Try
            End If
            ' The insert path either sets anschriftID or returns, so this only fails when a
            ' matched record's lID comes back as 0.
            If anschriftID > 0 Then
                Dim c As New LexCommandBuilder
                c.AddParameter("lAnschriftId", anschriftID, SADbType.Integer)
                c.AddParameter("lVorgangId", Vorgang, SADbType.Integer)
                ' The link row draws its own lID from FK_Vorgang2Anschrift, separate from the
                ' address id.
                c.AddParameter("lID", lc.GetMax("FK_Vorgang2Anschrift", "lID") + 1, SADbType.Integer)
                Dim lcc As SACommand = c.InsertCommand("FK_Vorgang2Anschrift")
                Try
                    lc.ExecuteNonQuery(lcc)
                Catch ex As Exception
                    RaiseEvent Message("RG Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                    ' A failed link only sets er, and processing continues with the delivery
                    ' address.
                    er = True
                End Try
            End If

            ' Liefer Adresse
            If lc.CheckExistance("FK_Anschrift", "Anschrift_Ort = '" & SqlLiteral(dr.Item("Liefer_Ort")) & "' AND Anschrift_Strasse = '" & SqlLiteral(dr.Item("Liefer_Strasse")) & "' AND Anschrift_Name = '" & SqlLiteral(dr.Item("Liefer_Name")) & "' AND Anschrift_HausNr = '" & SqlLiteral(dr.Item("Liefer_HausNr")) & "' AND Anschrift_Plz = '" & SqlLiteral(dr.Item("Liefer_Plz")) & "' AND Anschrift_Vorname = '" & SqlLiteral(dr.Item("Liefer_Vorname")) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'") Then
                anschriftIDLieferschein = lc.GetValue("FK_Anschrift", "Anschrift_Ort = '" & SqlLiteral(dr.Item("Liefer_Ort")) & "' AND Anschrift_Strasse = '" & SqlLiteral(dr.Item("Liefer_Strasse")) & "' AND Anschrift_Name = '" & SqlLiteral(dr.Item("Liefer_Name")) & "' AND Anschrift_HausNr = '" & SqlLiteral(dr.Item("Liefer_HausNr")) & "' AND Anschrift_Plz = '" & SqlLiteral(dr.Item("Liefer_Plz")) & "' AND Anschrift_Vorname = '" & SqlLiteral(dr.Item("Liefer_Vorname")) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'", "lID")
            Else
                ' The customer's stored delivery fields matched no record. With a GLN on the
                ' order that a record or a customer's Liefer_Zusatz holds, the address is then
                ' looked up through Anschrift_Zusatz instead of the name and street fields;
                ' otherwise it is created from the order.
                If order.ShippingAddress.GLN <> "" AndAlso (lc.CheckExistance("FK_Anschrift", "Anschrift_Zusatz = '" & SqlLiteral(order.ShippingAddress.GLN) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'") OrElse lc.CheckExistance("FK_Kunde", "Liefer_Zusatz = '" & SqlLiteral(order.ShippingAddress.GLN) & "'")) Then
                    ' A record of this customer that already carries the GLN is reused. A new
                    ' record is copied only when the GLN was found on an FK_Kunde row.
                    If lc.CheckExistance("FK_Anschrift", "Anschrift_Zusatz = '" & SqlLiteral(order.ShippingAddress.GLN) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'") Then
                        anschriftIDLieferschein = lc.GetValue("FK_Anschrift", "Anschrift_Zusatz = '" & SqlLiteral(order.ShippingAddress.GLN) & "' AND lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'", "lID")
                    Else
                        ' This reads whichever customer has this GLN in Liefer_Zusatz, which need
                        ' not be the ordering customer. Its Liefer_ fields are copied below.
                        Dim dr2 As DataRow = lc.GetRow("SELECT * FROM FK_Kunde WHERE Liefer_Zusatz = '" & SqlLiteral(order.ShippingAddress.GLN) & "'")
                        RaiseEvent Message("neue Lieferanschrift zum Auftrag wird erstellt", frmTransferImport.LogIcons.Info)
                        Dim c As New LexCommandBuilder
                        c.AddParameter("Anschrift_Anrede", dr2.Item("Liefer_Anrede"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Ansprech", dr2.Item("Liefer_Ansprech"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Email", dr2.Item("Liefer_Email"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Email2", dr2.Item("Liefer_Email2"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Fax", dr2.Item("Liefer_Fax"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Firma", dr2.Item("Liefer_Firma"), SADbType.VarChar)
                        c.AddParameter("Anschrift_HausNr", dr2.Item("Liefer_HausNr"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Land", dr2.Item("Liefer_Land"), SADbType.VarChar)
                        c.AddParameter("Anschrift_MobilTel", dr2.Item("Liefer_MobilTel"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Name", dr2.Item("Liefer_Name"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Ort", dr2.Item("Liefer_Ort"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Plz", dr2.Item("Liefer_Plz"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Strasse", dr2.Item("Liefer_Strasse"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Tel1", dr2.Item("Liefer_Tel1"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Tel2", dr2.Item("Liefer_Tel2"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Tel3", dr2.Item("Liefer_Tel3"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Vorname", dr2.Item("Liefer_Vorname"), SADbType.VarChar)
                        c.AddParameter("Anschrift_Web", dr2.Item("Liefer_Web"), SADbType.VarChar)
                        ' The new record stores the GLN from Liefer_Zusatz in Anschrift_Zusatz, so
                        ' the GLN lookup above finds it for this customer next time.
                        c.AddParameter("Anschrift_Zusatz", dr2.Item("Liefer_Zusatz"), SADbType.VarChar)
                        c.AddParameter("lAnschriftArt", 2, SADbType.Integer)
                        ' lKundeID is the ordering customer's SheetNr from dr, not from dr2.
                        c.AddParameter("lKundeID", dr.Item("SheetNr"), SADbType.Integer)
                        anschriftIDLieferschein = lc.GetMax("FK_Anschrift", "lID") + 1
                        c.AddParameter("lID", anschriftIDLieferschein, SADbType.Integer)
                        Dim lcc As SACommand = c.InsertCommand("FK_Anschrift")
                        Try
                            lc.ExecuteNonQuery(lcc)
                        Catch ex As Exception
                            RaiseEvent Message("Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                            er = True
                            Return 0
                        End Try
                    End If
                Else
                    RaiseEvent Message("neue LS - Anschrift wird erstellt", frmTransferImport.LogIcons.Info)
                    Dim c As New LexCommandBuilder
                    ' Collapsing ". " to "." and then expanding every "." to ". " leaves one space
                    ' after a period that had one or none. For example, "Xstr.12" becomes "Xstr.
                    ' 12" and can then split before the number. The result is written back into
                    ' the order object.
                    order.ShippingAddress.Street = order.ShippingAddress.Street.Replace(". ", ".")
                    order.ShippingAddress.Street = order.ShippingAddress.Street.Replace(".", ". ")
                    ' Reversing the string and splitting at the first space splits the original at
                    ' its last space. For example, "Weg 12a" reverses to "a21 geW" and yields
                    ' "a21" and "geW".
                    Dim strSplitted() As String = Split(StrReverse(order.ShippingAddress.Street), " ", 2)
                    If strSplitted.Count > 1 Then
                        ' Only the length of the last word is tested: under six characters it
                        ' becomes HausNr, so "Weg 12a" gives HausNr "12a" and Strasse "Weg". A
                        ' longer last word is joined back onto the street and HausNr is left
                        ' empty.
                        If strSplitted(0).Length < 6 Then
                            c.AddParameter("Anschrift_HausNr", StrReverse(strSplitted(0)), SADbType.VarChar)
                            c.AddParameter("Anschrift_Strasse", StrReverse(strSplitted(1)), SADbType.VarChar)
                        Else
                            c.AddParameter("Anschrift_Strasse", StrReverse(strSplitted(1)) & " " & StrReverse(strSplitted(0)), SADbType.VarChar)
                            c.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                        End If
                    Else
                        ' With no space in the street, the whole string becomes Anschrift_Strasse.
                        c.AddParameter("Anschrift_Strasse", order.ShippingAddress.Street, SADbType.VarChar)
                        c.AddParameter("Anschrift_HausNr", "", SADbType.VarChar)
                    End If
                    c.AddParameter("Anschrift_Anrede", order.ShippingAddress.Title, SADbType.VarChar)
                    c.AddParameter("Anschrift_Ansprech", order.ShippingAddress.Ansprech, SADbType.VarChar)
                    c.AddParameter("Anschrift_Email", order.ShippingAddress.eMail, SADbType.VarChar)
                    c.AddParameter("Anschrift_Email2", order.ShippingAddress.eMail2, SADbType.VarChar)
                    c.AddParameter("Anschrift_Fax", order.ShippingAddress.Telefax, SADbType.VarChar)
                    c.AddParameter("Anschrift_Firma", order.ShippingAddress.Company, SADbType.VarChar)
                    c.AddParameter("Anschrift_Land", order.ShippingAddress.Country, SADbType.VarChar)
                    c.AddParameter("Anschrift_MobilTel", order.ShippingAddress.Mobil, SADbType.VarChar)
                    c.AddParameter("Anschrift_Name", order.ShippingAddress.LastName, SADbType.VarChar)
                    c.AddParameter("Anschrift_Ort", order.ShippingAddress.City, SADbType.VarChar)
                    c.AddParameter("Anschrift_Plz", order.ShippingAddress.PostCode, SADbType.VarChar)
                    c.AddParameter("Anschrift_Tel1", order.ShippingAddress.Telephone, SADbType.VarChar)
                    c.AddParameter("Anschrift_Tel2", order.ShippingAddress.Telephone2, SADbType.VarChar)
                    c.AddParameter("Anschrift_Tel3", order.ShippingAddress.Telephone3, SADbType.VarChar)
                    c.AddParameter("Anschrift_Vorname", order.ShippingAddress.FirstName, SADbType.VarChar)
                    c.AddParameter("Anschrift_Web", order.ShippingAddress.Web, SADbType.VarChar)
                    ' MiddleName fills Anschrift_Zusatz, the column the GLN lookup reads.
                    c.AddParameter("Anschrift_Zusatz", order.ShippingAddress.MiddleName, SADbType.VarChar)
                    c.AddParameter("lAnschriftArt", 2, SADbType.Integer)
                    c.AddParameter("lKundeID", dr.Item("SheetNr"), SADbType.Integer)
                    anschriftIDLieferschein = lc.GetMax("FK_Anschrift", "lID") + 1
                    c.AddParameter("lID", anschriftIDLieferschein, SADbType.Integer)
                    Dim lcc As SACommand = c.InsertCommand("FK_Anschrift")
                    Try
                        lc.ExecuteNonQuery(lcc)
                    Catch ex As Exception
                        RaiseEvent Message("Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                        er = True
                        Return 0
                    End Try
                End If
            End If
            ' The link id is kept in VA2AID because a second row in FK_VorgangAnschrift2Belegart
            ' refers to it with lBelegart 2. The billing link gets no such row.
            If anschriftIDLieferschein > 0 Then
                Dim c As New LexCommandBuilder
                c.AddParameter("lAnschriftId", anschriftIDLieferschein, SADbType.Integer)
                c.AddParameter("lVorgangId", Vorgang, SADbType.Integer)
                Dim VA2AID As Integer = lc.GetMax("FK_Vorgang2Anschrift", "lID") + 1
                c.AddParameter("lID", VA2AID, SADbType.Integer)
                Dim lcc As SACommand = c.InsertCommand("FK_Vorgang2Anschrift")
                Try
                    lc.ExecuteNonQuery(lcc)
                Catch ex As Exception
                    RaiseEvent Message("LS Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                    er = True
                End Try
                ' This row is inserted whether or not the link insert above succeeded.
                c = New LexCommandBuilder
                c.AddParameter("lVorgang2AnschriftId", VA2AID, SADbType.Integer)
                c.AddParameter("lBelegart", 2, SADbType.Integer)
                lcc = c.InsertCommand("FK_VorgangAnschrift2Belegart")
                Try
                    lc.ExecuteNonQuery(lcc)
                Catch ex As Exception
                    RaiseEvent Message("LS Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
                    er = True
                End Try
            End If
        End If
        If apptype = IPlugin.Ordertype.Lieferschein Then
            Return anschriftIDLieferschein
        Else
            Return anschriftID
        End If
    End Function

    ''' <summary>
    ''' Returns the FK_Anschrift id of customer KundenNr's billing address (art 1, Anschrift_
    ''' fields) or delivery address (art 2, Liefer_ fields), for the project addresses. A record of
    ''' this customer with the same Ort, Strasse, Name, HausNr, Plz and Vorname is reused unless
    ''' neu is True; otherwise a record with lAnschriftArt art is added. Returns 0 if no customer
    ''' row exists or the insert fails; a failed insert also sets er.
    ''' </summary>
    Private Function CreateAnschrift(art As Integer, KundenNr As String, neu As Boolean) As Integer
        Dim dr As DataRow = lc.GetRow("SELECT * FROM FK_Kunde WHERE KundenNr = '" & SqlLiteral(KundenNr) & "'")
        If dr Is Nothing Then Return 0
        ' IIf returns Object, which is converted to String here. Only art 2 reads Liefer_ columns;
        ' any other art reads Anschrift_ columns and is still stored as lAnschriftArt art.
        Dim p As String = IIf(art = 2, "Liefer_", "Anschrift_")
        ' For art 2 the loop appends clauses such as " AND Anschrift_Ort = '" followed by the
        ' customer's Liefer_Ort. The prefixed customer values are compared with the Anschrift_
        ' columns of FK_Anschrift.
        Dim where As String = "lKundeID = '" & SqlLiteral(dr.Item("SheetNr")) & "'"
        For Each f As String In {"Ort", "Strasse", "Name", "HausNr", "Plz", "Vorname"}
            where &= " AND Anschrift_" & f & " = '" & SqlLiteral(dr.Item(p & f)) & "'"
        Next
        ' With neu True the lookup is skipped and a new record is always inserted, even when an
        ' identical one exists.
        If Not neu AndAlso lc.CheckExistance("FK_Anschrift", where) Then Return lc.GetValue("FK_Anschrift", where, "lID")
        Dim c As New LexCommandBuilder
        ' Nineteen fields are copied, each from customer column p & f into Anschrift_ & f. These
        ' are the same fields the order overload writes one by one.
        For Each f As String In {"Anrede", "Ansprech", "Email", "Email2", "Fax", "Firma", "HausNr", "Land", "MobilTel", "Name", "Ort", "Plz", "Strasse", "Tel1", "Tel2", "Tel3", "Vorname", "Web", "Zusatz"}
            c.AddParameter("Anschrift_" & f, dr.Item(p & f), SADbType.VarChar)
        Next
        c.AddParameter("lAnschriftArt", art, SADbType.Integer)
        c.AddParameter("lKundeID", dr.Item("SheetNr"), SADbType.Integer)
        ' The id is one above what GetMax returns for FK_Anschrift lID and is returned only after
        ' the insert succeeds.
        Dim anschriftID As Integer = lc.GetMax("FK_Anschrift", "lID") + 1
        c.AddParameter("lID", anschriftID, SADbType.Integer)
        Try
            lc.ExecuteNonQuery(c.InsertCommand("FK_Anschrift"))
        Catch ex As Exception
            RaiseEvent Message("Anschrift wurde nicht erstellt/eingetragen, " & ex.Message, frmTransferImport.LogIcons.Error)
            er = True
            Return 0
        End Try
        Return anschriftID
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string, and each single quote is
    ''' doubled so it stays inside the quoted literal: a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
