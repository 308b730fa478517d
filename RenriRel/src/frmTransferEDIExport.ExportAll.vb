' ExportAll writes the orders listed in cmbEDIAuftragsnummer either into one batch EDI file
' through the shared edi writer or, when chkeinEDIFile is unchecked, into one file per order
' through Export. In batch mode the steps run in a fixed order: validate delivery dates, pick the
' file encoding on Main.selectedProfile, open the file, write a head and body per unmarked order,
' write the trailer with the count and close, then stamp the orders in a user-defined column.
' Failures before the file is complete close and delete it. The column number, flag and encoding
' all come from Main.selectedProfile.
Imports Renci.SshNet.Sftp
Imports System.IO

Partial Public Class frmTransferEDIExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing and DBNull yield an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return CStr(value).Replace("'", "''")
    End Function

    Private Sub ExportAll(folder As String)
        If chkeinEDIFile.Checked Then
            ' Only order kinds whose kennung is below 4 are checked for missing delivery dates;
            ' any such order aborts before a file is created.
            If cmbAuftrasKennung.SelectedItem("kennung") < 4 Then
                If GetOrderCountWithWrongDeliveryDate() > 0 Then
                    AddLog("im angegebenen Zeitraum existieren Aufträge ohne Lieferdatum", "", LogIcons.Error)
                    Return
                End If
            End If

            ' For profiles whose SpecialCode contains "1048", Dateicodierung is set on the shared
            ' profile: 1 for kennung below 4, 0 otherwise. The setting stays on
            ' Main.selectedProfile after this export.
            If Main.selectedProfile.SpecialCode.Contains("1048") Then
                If cmbAuftrasKennung.SelectedItem("kennung") < 4 Then
                    Main.selectedProfile.Dateicodierung = 1
                    AddLog("Export Warenausgangsaufträge mit Codierung ISO-8859-1", "", LogIcons.Info)
                Else
                    If Main.selectedProfile.SpecialCode.Contains("1048") Then
                        Main.selectedProfile.Dateicodierung = 0
                        AddLog("Export Wareneingangsaufträge mit Codierung UTF-8", "", LogIcons.Info)

                    End If
                End If
            End If

            ' The name is the prefix, then a timestamp in the form _yyyy-MM-dd_HH_mm_ss, then
            ' .edi, so batches made in different seconds get distinct files.
            Dim path As String = folder & "\" & cmbAuftrasKennung.SelectedItem("präfix") & Now.ToString("_yyyy-MM-dd_HH_mm_ss") & ".edi"

            If edi.Open(path, True) Then
                ' Set only after the trailer is written and the file closed; the exception filter
                ' below uses it to decide whether the file is kept or deleted.
                Dim fileComplete As Boolean = False
                Try
                    ' success turns True once any order is written; written is the count passed to
                    ' WriteOrdersEnd.
                    Dim success As Boolean = False
                    Dim written As Integer = 0

                    For Each row As DataRowView In cmbEDIAuftragsnummer.Items
                        ' An order counts as already batch-exported when its profile-chosen
                        ' szUserdefined column contains the prefix for the same kennung; such
                        ' orders are skipped, not written.
                        If Not Main.lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsNr = '" & EscapeSqlLiteral(row.Item("AuftragsNr")) & "' AND szUserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung")) Then
                            success = True
                            edi.WriteOrdersHead(FixRow(GetOrder(row.Item("AuftragsNr"))), FixRow(GetRechnungsempfaenger(row.Item("AuftragsNr"))))

                            ' A False result aborts the whole batch: the partial file is closed
                            ' and deleted and Return leaves before any order is stamped.
                            If Not edi.WriteOrders(FixRow(GetOrder(row.Item("AuftragsNr"))), FixTable(GetOrderItems(row.Item("AuftragsNr"))), FixRow(GetRechnungsempfaenger(row.Item("AuftragsNr"))), FixTable(GetPosSum(row.Item("AuftragsNr")))) Then
                                AddLog(path & " konnte aufgrund falscher Angaben in Auftrag " & row.Item("AuftragsNr") & " nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)

                                edi.close()
                                File.Delete(path)

                                Return
                            Else
                                AddLog("Auftrag " & row.Item("AuftragsNr") & " wurde in die Datei geschrieben", "", LogIcons.Success)
                                written += 1
                            End If

                        Else
                            AddLog("Auftrag " & row.Item("AuftragsNr") & " wurde schon im Stapel exportiert, nur Einzelexport möglich", "", LogIcons.Info)
                        End If
                    Next

                    ' When every listed order was already marked, nothing was written, so the
                    ' empty file is removed and Exit Try skips the marking and the success log.
                    If Not success Then
                        AddLog(path & " alle Aufträge wurden schon im Stapel exportiert, Datei wird gelöscht. Nur Einzelexport möglich", "", LogIcons.Error)
                        edi.close()
                        File.Delete(path)
                        Exit Try
                    Else
                        edi.WriteOrdersEnd(written)
                        edi.close()
                        fileComplete = True
                    End If

                    ' Stamping runs only after a complete file, over every listed order, and only
                    ' when the profile's marking flag is set.
                    For Each row As DataRowView In cmbEDIAuftragsnummer.Items
                        If Main.selectedProfile.OrderExportmarkierungsfreifeldChk = True Then
                            ' Orders not cancelled that already carry the prefix take this branch;
                            ' all others fall to the UPDATE that writes the stamp.
                            If Main.lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE bStatus_storniert = 0 AND AuftragsNr = '" & EscapeSqlLiteral(row.Item("AuftragsNr")) & "' AND szUserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung")) Then
                                Dim neues As String = Main.lc.GetValue("SELECT szUserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " FROM FK_Auftrag WHERE AuftragsNr = '" & EscapeSqlLiteral(row.Item("AuftragsNr")) & "' AND szUserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung"))

                                If String.IsNullOrEmpty(neues) Then
                                    neues = ""
                                End If

                                If neues.Length < 14 Then
                                    neues = ""
                                Else
                                    neues = MarkierungEntfernen(neues)

                                End If
                            Else
                                ' The stamp is the prefix, today's date as yyyy-MM-dd and a
                                ' trailing space, e.g. prefix ABC gives ABC followed by the date;
                                ' the LIKE '%prefix%' checks on later runs find this text and skip
                                ' the order.
                                Main.lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szuserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " = '" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & Now.ToString("yyyy-MM-dd") & " ' " & "WHERE AuftragsNr = '" & EscapeSqlLiteral(row.Item("AuftragsNr")) & "' AND AuftragsKennung = '" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("kennung")) & "'")
                            End If
                        End If
                    Next

                    AddLog("EDIFACT Datei erfolgreich erstellt", "", LogIcons.Success)
                Catch ex As Exception When fileComplete
                    ' The file is complete, so an exception while marking keeps it.
                    AddLog("Aufträge in " & path & " konnten nicht alle markiert werden, " & ex.Message, "", LogIcons.Error)
                Catch ex As Exception
                    ' Any other exception after opening closes and deletes the batch file.
                    AddLog(path & " konnte aufgrund falsch gelesener Angaben nicht mit Daten gefüllt werden, Datei wird gelöscht", "", LogIcons.Error)
                    edi.close()
                    File.Delete(path)
                End Try
            Else
                ' When the file cannot be opened nothing is written or stamped.
                AddLog(path & " konnte nicht zum Scheiben geöffnet werden", "", LogIcons.Error)
                Exit Sub
            End If
        Else
            ' Per-order mode hands each unmarked order to Export. This branch writes no stamp, so
            ' these orders can be exported again later.
            For Each row As DataRowView In cmbEDIAuftragsnummer.Items
                If Not Main.lc.CheckExistance("SELECT * FROM FK_Auftrag WHERE AuftragsNr = '" & EscapeSqlLiteral(row.Item("AuftragsNr")) & "' AND szUserdefined" & Main.selectedProfile.OrderExportmarkierungsfreifeld & " LIKE '%" & EscapeSqlLiteral(cmbAuftrasKennung.SelectedItem("präfix")) & "%' AND AuftragsKennung = " & cmbAuftrasKennung.SelectedItem("kennung")) Then
                    AddLog("erstelle Datei " & cmbAuftrasKennung.SelectedItem("präfix") & row.Item("AuftragsNr") & ".edi zu Auftrag " & row.Item("AuftragsNr"), "", LogIcons.Info)

                    If folder.StartsWith("sftp://") Or folder.StartsWith("ftp://") Then
                        Export(cmbAuftrasKennung.SelectedItem("präfix") & row.Item("AuftragsNr") & ".edi", row.Item("AuftragsNr"))
                    Else
                        Export(folder & "\" & cmbAuftrasKennung.SelectedItem("präfix") & row.Item("AuftragsNr") & ".edi", row.Item("AuftragsNr"))
                    End If

                Else
                    AddLog("Auftrag " & row.Item("AuftragsNr") & " wurde schon im Stapel exportiert, nur Einzelexport möglich", "", LogIcons.Info)
                End If
            Next
        End If
    End Sub
End Class
