' Counts FK_Auftrag rows for the EDI export form: GetMarkedOrderCount counts rows whose marker
' field contains the selected prefix, and GetOrderCountWithWrongDeliveryDate counts rows with no
' tsLieferTermin. Both pick a scope from selectedProfile flags (customer groups, a Bearbeiter, or
' everything) and filter on the kennung chosen in cmbAuftrasKennung and on the DateTimePicker day.
' They then splice GLN and order-number conditions from the form's controls in after WHERE and
' rename the date column. The finished text goes to lc.GetValue, and its result is read as an
' Integer. SqlStringLiteral quotes the text values and ReplaceFirst does the splicing in the
' second method.
Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one SELECT COUNT(*) from the profile and form state, then narrows it in steps. Each
    ''' step either prepends a condition right after WHERE or appends one with AND, so all
    ''' conditions combine with AND.
    ''' </summary>
    Private Function GetMarkedOrderCount() As Integer
        Dim szQuery As String = ""

        ' Customer-group scope. It builds a query only when the profile lists at least one group
        ' and the kennung is Lieferschein or Rechnung. Otherwise szQuery stays empty and the
        ' method returns 0.
        If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.chkExport_nach_Kundengruppen Then
            If Not selectedProfile.Export_nach_Kundengruppen Is Nothing AndAlso selectedProfile.Export_nach_Kundengruppen.Length > 0 Then
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                                    "WHERE bStatus_storniert = 0 AND lKundengruppenID IN (" & KundengruppenlIDs_String() & ") " &
                                    "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                                    "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                                    "WHERE bStatus_storniert = 0 AND lKundengruppenID IN (" & KundengruppenlIDs_String() & ") " &
                                    "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                                    "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                End If
            End If
        ElseIf selectedProfile.OrderEDIExportBearbeiter And selectedProfile.OrderBearbeiterChk Then
            ' Bearbeiter scope. The Bearbeiter condition is added only for kennungs other than
            ' Lieferschein and Rechnung; those two count marked rows of any Bearbeiter.
            If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                                "WHERE bStatus_storniert = 0 " &
                                "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                                "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
            ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                                "WHERE bStatus_storniert = 0 " &
                                "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                                "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
            Else
                szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                                "WHERE bStatus_storniert = 0 AND Bearbeiter = '" & SqlStringLiteral(selectedProfile.OrderBearbeiter) & "' " &
                                "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                                "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
            End If
        Else
            szQuery = "SELECT COUNT(*) FROM FK_Auftrag " &
                            "WHERE bStatus_storniert = 0 " &
                            "AND szUserdefined" & selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & SqlStringLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' " &
                            "AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
        End If

        ' An empty query means the customer-group branch matched nothing, so no database call is
        ' made.
        If String.IsNullOrEmpty(szQuery) Then Return 0

        If chkGLNonly.Checked Then
            ' Index 0 of the GLN list accepts any non-empty Anschrift_Zusatz; any other entry must
            ' match exactly. Each query here contains a single "WHERE ", so String.Replace
            ' prepends the condition exactly once.
            If cmbFirmenlistGLN.SelectedIndex = 0 Then
                szQuery = szQuery.Replace("WHERE ", "WHERE Anschrift_Zusatz <> '' AND ")
            Else
                szQuery = szQuery.Replace("WHERE ", "WHERE Anschrift_Zusatz = '" & cmbFirmenlistGLN.Text.Replace("'", "''") & "' AND ")
            End If
        End If

        ' The filter text is built with System_created, but the executed query compares
        ' Datum_erfassung against the chosen day at midnight. The time of day on the picker is
        ' dropped by .Date.
        szQuery = szQuery.Replace("System_created", "Datum_erfassung")

        ' Runs after the GLN step, so the BestellNr condition ends up in front of the GLN
        ' condition. Both are ANDed either way.
        If chkEDIVorauswahlBestellnummer.Checked AndAlso Not String.IsNullOrEmpty(txtEDIVorauswahlBestellnummer.Text) Then
            szQuery = szQuery.Replace("WHERE ", "WHERE BestellNr = '" & txtEDIVorauswahlBestellnummer.Text.Replace("'", "''") & "' AND ")
        End If

        ' The profile value is a column number: the value n selects column szUserdefinedn. An
        ' empty selected kennung matches rows where that column is NULL or empty. Otherwise the
        ' lower-cased column must equal the kennung text as given.
        If selectedProfile.OrderEDIExportKennungFreifeld > 0 AndAlso cmbEDIFreifeldkennung.Items.Count > 0 Then
            Try
                If String.IsNullOrEmpty(cmbEDIFreifeldkennung.SelectedItem("kennung")) Then
                    szQuery &= " AND (szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " IS NULL OR szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & " = '')"
                Else
                    szQuery &= " AND LOWER(szUserdefined" & selectedProfile.OrderEDIExportKennungFreifeld & ") = '" & SqlStringLiteral(cmbEDIFreifeldkennung.SelectedItem("kennung")) & "'"
                End If
            Catch ex As Exception

            End Try
        End If

        Return CInt(lc.GetValue(szQuery))
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted SQL literal by doubling quotes; for example it's becomes
    ''' it''s. Nothing and DBNull both give an empty string.
    ''' </summary>
    Private Shared Function SqlStringLiteral(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace("'", "''")
    End Function

    ''' <summary>
    ''' Replaces only the first ordinal match and returns the text unchanged when there is none. For
    ''' example, in "x WHERE a IN (SELECT … WHERE b)" only the outer WHERE is touched.
    ''' </summary>
    Private Shared Function ReplaceFirst(text As String, oldValue As String, newValue As String) As String
        Dim index As Integer = text.IndexOf(oldValue, StringComparison.Ordinal)
        If index < 0 Then Return text
        Return text.Substring(0, index) & newValue & text.Substring(index + oldValue.Length)
    End Function

    ''' <summary>
    ''' Uses the same scope choice as GetMarkedOrderCount but has no marker-field or
    ''' Kennung-Freifeld filter. In the Bearbeiter scope it also counts documents that descend from
    ''' that Bearbeiter's earlier records.
    ''' </summary>
    Private Function GetOrderCountWithWrongDeliveryDate() As Integer
        Dim wrongDeliveryDateCount As Integer = 0
        Dim szQuery As String = ""

        ' As in GetMarkedOrderCount, this branch leaves szQuery empty when no groups are listed or
        ' the kennung is neither Lieferschein nor Rechnung.
        If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.chkExport_nach_Kundengruppen Then
            If Not selectedProfile.Export_nach_Kundengruppen Is Nothing AndAlso selectedProfile.Export_nach_Kundengruppen.Length > 0 Then
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.tsLieferTermin IS NULL AND a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND a.lKundengruppenID IN (" & KundengruppenlIDs_String() & ") AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.tsLieferTermin IS NULL AND a.bStatus_storniert = 0 AND a.AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND a.lKundengruppenID IN (" & KundengruppenlIDs_String() & ") AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                End If
            End If
        Else
            If selectedProfile.OrderEDIExportBearbeiter And selectedProfile.OrderBearbeiterChk Then
                If cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Lieferschein Then
                    ' Counts a row if the row itself is the Bearbeiter's, or if its SheetNr is the
                    ' forward reference of the kennung-1 record it came from
                    ' (Verweis_weiter_aus_nr) and that record belongs to the Bearbeiter.
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.tsLieferTermin IS NULL AND a.bStatus_storniert = 0 AND a.AuftragsKennung = " _
                        & cmbAuftrasKennung.SelectedItem("kennung") _
                        & " AND (a.Bearbeiter = '" & SqlStringLiteral(selectedProfile.OrderBearbeiter) _
                        & "' OR a.SheetNr IN (SELECT b.Verweis_weiter_in_nr FROM FK_Auftrag b WHERE b.AuftragsKennung = 1 AND a.Verweis_weiter_aus_nr = b.SheetNr AND b.Bearbeiter='" & SqlStringLiteral(selectedProfile.OrderBearbeiter) & "')) AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                ElseIf cmbAuftrasKennung.SelectedItem("kennung") = IPlugin.Ordertype.Rechnung Then
                    ' Walks back two links: from the row to its kennung-2 source b, and from b to
                    ' a kennung-1 source c whose Bearbeiter matches. Each link needs the backward
                    ' and forward references to agree.
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag a WHERE a.tsLieferTermin IS NULL AND a.bStatus_storniert = 0 AND a.AuftragsKennung = " _
                        & cmbAuftrasKennung.SelectedItem("kennung") _
                        & " AND (a.Bearbeiter = '" & SqlStringLiteral(selectedProfile.OrderBearbeiter) _
                        & "' OR a.SheetNr IN (SELECT b.Verweis_weiter_in_nr FROM FK_Auftrag b WHERE b.AuftragsKennung = 2 AND a.Verweis_weiter_aus_nr = b.SheetNr AND b.SheetNr IN (SELECT c.Verweis_weiter_in_nr FROM FK_Auftrag c WHERE c.AuftragsKennung = 1 AND b.Verweis_weiter_aus_nr = c.SheetNr AND c.Bearbeiter='" & SqlStringLiteral(selectedProfile.OrderBearbeiter) & "'))) AND a.System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                Else
                    ' Any other kennung counts only rows whose own Bearbeiter matches; no
                    ' referenced records are followed.
                    szQuery = "SELECT COUNT(*) FROM FK_Auftrag WHERE tsLieferTermin IS NULL AND bStatus_storniert = 0 AND AuftragsKennung = " _
                        & cmbAuftrasKennung.SelectedItem("kennung") & " AND Bearbeiter = '" & SqlStringLiteral(selectedProfile.OrderBearbeiter) & "' AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
                End If
            Else
                ' Without a Bearbeiter or group restriction, all non-cancelled rows of the kennung
                ' from the chosen day on are counted.
                szQuery = "SELECT COUNT(*) FROM FK_Auftrag WHERE tsLieferTermin IS NULL AND bStatus_storniert = 0 AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung") & " AND System_created >= '" & DateTimePicker.Value.Date.ToString("yyyy-MM-dd 00:00:00.000") & "'"
            End If
        End If


        ' Nothing was built, so the method returns the initial 0 without querying.
        If String.IsNullOrEmpty(szQuery) Then Return wrongDeliveryDateCount

        If chkGLNonly.Checked Then
            If cmbFirmenlistGLN.SelectedIndex = 0 Then
                ' ReplaceFirst is needed here because the Bearbeiter subqueries contain their own
                ' "WHERE ". A global replace would also put the GLN condition inside them.
                szQuery = ReplaceFirst(szQuery, "WHERE ", "WHERE Anschrift_Zusatz <> '' AND ")
            Else
                szQuery = ReplaceFirst(szQuery, "WHERE ", "WHERE Anschrift_Zusatz = '" & cmbFirmenlistGLN.Text.Replace("'", "''") & "' AND ")
            End If
        End If

        If chkEDIVorauswahlBestellnummer.Checked AndAlso Not String.IsNullOrEmpty(txtEDIVorauswahlBestellnummer.Text) Then
            ' Prepended after the GLN step, so it comes first in the outer WHERE.
            szQuery = ReplaceFirst(szQuery, "WHERE ", "WHERE BestellNr = '" & txtEDIVorauswahlBestellnummer.Text.Replace("'", "''") & "' AND ")
        End If

        ' The replace also rewrites the aliased form a.System_created, so every date comparison
        ' uses Datum_erfassung.
        szQuery = szQuery.Replace("System_created", "Datum_erfassung")
        wrongDeliveryDateCount = CInt(lc.GetValue(szQuery))

        Return wrongDeliveryDateCount
    End Function
End Class
