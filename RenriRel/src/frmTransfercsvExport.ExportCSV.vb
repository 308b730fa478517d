Imports System.IO
Partial Public Class frmTransfercsvExport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps each iDealType to one fixed file name and one csvex write method, so exporting a full
    ''' set means calling this once per type with the matching table. Close runs after the Select in
    ''' every case, including when Openfile returned False or no case matched.
    ''' </summary>
    Private Function iDeal(dt As DataTable, foldername As String, type As iDealType) As Boolean


        Select Case type
            Case iDealType.Orders
                If csvex.Openfile(foldername, "orders.csv") Then
                    csvex.WriteiDealOrderTable(dt)
                End If
            Case iDealType.Items
                If csvex.Openfile(foldername, "items.csv") Then
                    ' Only the item export also receives product groups, and the checkbox state is
                    ' passed to GetProduktgruppen.
                    csvex.WriteiDealItemTable(dt, GetProduktgruppen(chkExpNurInternetartikel.Checked))
                End If
            Case iDealType.ItemDescription
                If csvex.Openfile(foldername, "ItemDescription.csv") Then
                    csvex.WriteiDealItemDescriptionTable(dt)
                End If
            Case iDealType.Pricelist
                If csvex.Openfile(foldername, "pricelist.csv") Then
                    csvex.WriteiDealPricelistTable(dt)
                End If
            Case iDealType.PriceTypeDesc
                If csvex.Openfile(foldername, "PriceTypeDesc.csv") Then
                    csvex.WriteiDealPriceTypeDescTable(dt)
                End If
            Case iDealType.Person
                If csvex.Openfile(foldername, "person.csv") Then
                    csvex.WriteiDealPersonTable(dt)
                End If
            Case iDealType.Adress
                If csvex.Openfile(foldername, "address.csv") Then
                    csvex.WriteiDealAddressTable(dt)
                End If
            Case iDealType.Communication
                If csvex.Openfile(foldername, "communication.csv") Then
                    csvex.WriteiDealCommunicationTable(dt)
                End If
            Case iDealType.Company
                If csvex.Openfile(foldername, "company.csv") Then
                    csvex.WriteiDealCompanyTable(dt)
                End If
            Case iDealType.Invoice
                If csvex.Openfile(foldername, "invoices.csv") Then
                    csvex.WriteiDealInvoiceTable(dt)
                End If
            Case iDealType.Paymentterms
                If csvex.Openfile(foldername, "paymentterms.csv") Then
                    csvex.WriteiDealPaymenttermsTable(dt)
                End If
            Case iDealType.SystemConfiguration
                If csvex.Openfile(foldername, "SystemConfiguration.csv") Then
                    ' The configuration file is written without using dt, so the table passed for
                    ' this type can be anything.
                    csvex.WriteiDealConfigFile()
                End If
            Case iDealType.Staff
                If csvex.Openfile(foldername, "Staff.csv") Then
                    csvex.WriteStaffTable(dt)
                End If
        End Select

        csvex.Close()
    End Function


    ''' <summary>
    ''' Writes any table as-is with WriteDatatable2csv, to "artikel.csv" unless a name is given. A
    ''' Nothing table only logs an error and creates no file. The FTP upload is the only one in this
    ''' file that is retried.
    ''' </summary>
    Private Sub ArtikelExportCSV(ByVal dt As DataTable, foldername As String, Optional ByVal filename As String = "artikel.csv")
        Dim orgFolder As String = ""
        If foldername.Contains("ftp://") Then
            orgFolder = foldername
            foldername = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp"
        End If

        If Not dt Is Nothing Then
            If csvex.Openfile(foldername, filename) Then
                csvex.WriteDatatable2csv(dt, False, False)
                csvex.Close()
                If Not String.IsNullOrEmpty(orgFolder) Then
                    Dim uploadcomplete = False
                    Dim attempts As Integer = 0
                    ' Retries the whole connect, upload and delete sequence until one pass runs
                    ' without an exception, at most three times. Each failed pass is logged
                    ' before the next one starts.
                    Do
                        attempts += 1
                        ' Only the last statement of the Try sets this flag, so a pass counts as
                        ' complete only if connect, upload, close and local delete all succeed.
                        uploadcomplete = False
                        Try
                            ' Each pass builds a new FTP instance and overwrites the form field,
                            ' so a retry never reuses a connection left over from a failed pass.
                            ftpserver = New FTP
                            ftpserver.connectionString = orgFolder
                            ftpserver.Open()
                            AddLog("mit FTP verbunden", "", LogIcons.Success)
                            ftpserver.Upload_Local(foldername & "\" & filename, filename)
                            AddLog("Datei übertragen", "", LogIcons.Success)
                            ftpserver.CloseConnection()
                            AddLog("FTP Verbindung getrennt", "", LogIcons.Success)
                            ' The local copy is removed only after the upload returned. If all
                            ' three passes fail, the file stays in the tmp folder.
                            File.Delete(foldername & "\" & filename)
                            uploadcomplete = True
                        Catch ftpEx As FTPClientException
                            AddLog(ftpEx.Message, "", LogIcons.Error)
                        Catch ex As Exception
                            AddLog(ex.Message, "", LogIcons.Error)
                            AddLog("Datei " & foldername & "\" & filename & " konnte nicht auf den ftp geladen werden", "", LogIcons.Error)
                        Finally
                            ' A failed pass tries to close the connection, and any error from that
                            ' close is swallowed. This keeps the logged cause intact and lets the
                            ' loop go on to its next attempt.
                            If Not uploadcomplete AndAlso ftpserver IsNot Nothing Then
                                Try
                                    ftpserver.CloseConnection()
                                Catch
                                End Try
                            End If
                        End Try
                    Loop Until uploadcomplete OrElse attempts = 3
                End If
            End If
        Else
            ' Reached only when dt is Nothing; an empty but existing table still produces a file.
            AddLog("es konnten keine Daten für einen Export gelesen werden", "", LogIcons.Error)
        End If

    End Sub

    ''' <summary>
    ''' Builds artikel.csv from separate item, supplier, product group, barcode, purchase and sales
    ''' price tables. The brutto checkbox is passed through to the writer. Unlike the single-table
    ''' overload, the upload is tried only once.
    ''' </summary>
    Private Sub ArtikelExportCSV(ByVal dtItems As DataTable, dtLieferant As DataTable, dtWarengrp As DataTable, dtBarcode As DataTable, dtEK As DataTable, dtVK As DataTable, foldername As String)
        Dim orgFolder As String = ""
        Dim filename As String = "artikel.csv"
        If foldername.Contains("ftp://") Then
            orgFolder = foldername
            foldername = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp"
        End If
        If csvex.Openfile(foldername, filename) Then
            csvex.WriteCsvItemsTable(dtItems, dtLieferant, dtWarengrp, dtBarcode, dtEK, dtVK, chkcsvExportBrutto.Checked)
            csvex.Close()
            If Not String.IsNullOrEmpty(orgFolder) Then
                Try
                    ftpserver = New FTP
                    ftpserver.connectionString = orgFolder
                    ftpserver.Open()
                    ftpserver.Upload_Local(foldername & "\" & filename, filename)
                    ftpserver.CloseConnection()

                    ' The delete sits inside the Try, so it is skipped when the upload throws and
                    ' the tmp file remains.
                    File.Delete(foldername & "\" & filename)
                Catch ex As Exception
                    AddLog(ex.Message, "", LogIcons.Error)
                    AddLog("Datei " & foldername & "\" & filename & " konnte nicht auf den ftp geladen werden", "", LogIcons.Error)
                End Try
            End If
        End If
        ' Close is called here whether or not Openfile succeeded.
        csvex.Close()

    End Sub

    ''' <summary>
    ''' Names the quantity file after the current "lacash" value. For example, if rw.Read yields 5
    ''' the file is ARTMENGE5.txt and 6 is saved afterwards, so the next run writes a new file.
    ''' </summary>
    Private Sub ArtikelMengenExportKasse(ByVal dtItems As DataTable, dtLieferant As DataTable, dtWarengrp As DataTable, dtBarcode As DataTable, dtEK As DataTable, dtVK As DataTable, foldername As String)
        If csvex.Openfile(foldername, "ARTMENGE" & rw.Read("lacash", 1, "") & ".txt") Then
            csvex.WriteKasseItemsQtyTable(dtItems, dtLieferant, dtWarengrp, dtBarcode, dtEK, dtVK, chkcsvExportBrutto.Checked)
        End If
        csvex.Close()
        ' The value is advanced after Close even when Openfile failed.
        rw.Save("lacash", rw.Read("lacash", 1, "") + 1, "")
    End Sub

    ''' <summary>
    ''' Writes artikel.txt for the till and derives a price factor from the profile's price setting
    ''' before choosing the writer.
    ''' </summary>
    Private Sub ArtikelExportKasse(ByVal dtItems As DataTable, dtLieferant As DataTable, dtWarengrp As DataTable, dtBarcode As DataTable, dtEK As DataTable, dtVK As DataTable, foldername As String)
        If csvex.Openfile(foldername, "artikel.txt") Then
            Dim multi As Double = 1

            ' Unit and total price variants of the same resolution share a factor: whole units
            ' give 1, cents 100, tenths of a cent 1000, hundredths 10000. For example,
            ' Gesamtpreis_10tel_ct passes 1000. A setting not listed here leaves multi at 1.
            Select Case selectedProfile.ItemPreisePro
                Case Profile.Artikelpreis.Stueckpreis
                    multi = 1
                Case Profile.Artikelpreis.Gesamtpreis
                    multi = 1
                Case Profile.Artikelpreis.Stueckpreis_ct
                    multi = 100
                Case Profile.Artikelpreis.Gesamtpreis_ct
                    multi = 100
                Case Profile.Artikelpreis.Stueckpreis_10tel_ct
                    multi = 1000
                Case Profile.Artikelpreis.Gesamtpreis_10tel_ct
                    multi = 1000
                Case Profile.Artikelpreis.Stueckpreis_100tel_ct
                    multi = 10000
                Case Profile.Artikelpreis.Gesamtpreis_100tel_ct
                    multi = 10000

            End Select
            ' A SpecialCode containing "1040" switches to WriteKasseItemsTableNormal with the same
            ' arguments.
            If selectedProfile.SpecialCode.Contains("1040") Then
                csvex.WriteKasseItemsTableNormal(dtItems, dtLieferant, dtWarengrp, dtBarcode, dtEK, dtVK, chkcsvExportBrutto.Checked, multi)
            Else
                csvex.WriteKasseItemsTable(dtItems, dtLieferant, dtWarengrp, dtBarcode, dtEK, dtVK, chkcsvExportBrutto.Checked, multi)
            End If

        End If
        csvex.Close()
        ' The same "lacash" value used for the quantity file name is advanced here too, although
        ' this file's name does not include it.
        rw.Save("lacash", rw.Read("lacash", 1, "") + 1, "")
    End Sub

    ''' <summary>
    ''' Writes customers to kunden.csv, optionally uploading it once to FTP. Errors are logged and
    ''' not returned to the caller.
    ''' </summary>
    Private Sub ClientExportCSV(ByVal clients As DataTable, foldername As String)
        Dim orgFolder As String = ""
        Dim filename As String = "kunden.csv"
        If foldername.Contains("ftp://") Then
            orgFolder = foldername
            foldername = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp"
        End If
        If csvex.Openfile(foldername, filename) Then
            csvex.WriteCsvClients(clients)
            csvex.Close()
            If Not String.IsNullOrEmpty(orgFolder) Then
                Try
                    ftpserver = New FTP
                    ftpserver.connectionString = orgFolder
                    ftpserver.Open()
                    ftpserver.Upload_Local(foldername & "\" & filename, filename)
                    ftpserver.CloseConnection()
                    File.Delete(foldername & "\" & filename)
                Catch ex As Exception
                    AddLog(ex.Message, "", LogIcons.Error)
                    AddLog("Datei " & foldername & "\" & filename & " konnte nicht auf den ftp geladen werden", "", LogIcons.Error)
                End Try
            End If
        End If
        csvex.Close()
    End Sub


    ''' <summary>
    ''' Writes the order table, optionally uploads it, and returns whether the write succeeded. It
    ''' returns False early on some write failures and on any upload failure. A Nothing or empty
    ''' table skips everything and returns the initial False.
    ''' </summary>
    Private Function OrderExportCSV(ByVal orders As DataTable, foldername As String) As Boolean
        Dim success As Boolean
        Dim orgFolder As String = ""
        Dim filename As String = ""
        If foldername.Contains("ftp://") Then
            orgFolder = foldername
            foldername = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TormeLio\" & Application.ProductName & "\tmp"
        End If
        If Not orders Is Nothing AndAlso orders.Rows.Count > 0 Then
            ' SpecialCode is tested by substring in this order and the first match wins. For
            ' example, a code string holding both "1030" and "1061" takes the 1030 branch.
            If selectedProfile.SpecialCode.Contains("1029") Then
                ' The supplier number comes from the selected client row. Time parts are separated
                ' by dots because colons are not valid in Windows file names.
                filename = cmbClient.SelectedItem("LieferantenNr") & " " & Now.ToString("yyyy-MM-dd HH.mm.ss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, "()")
                    csvex.Close()
                    If Not success Then
                        ' This branch deletes the failed file but does not return, so execution
                        ' continues to the upload step.
                        File.Delete(foldername & "\" & filename)
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1030") Then
                filename = "WA_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, "()")
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        For Each row As DataRow In orders.Rows
                            ' After a failed write, every exported order is marked with '#' in
                            ' szUserdefined1, matched by number and identifier. Single quotes are
                            ' doubled so each value stays a valid SQL string literal.
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined1 = '#' WHERE AuftragsNr = '" & row("AuftragsNr").ToString().Replace("'", "''") & "' AND AuftragsKennung = '" & row("AuftragsKennung").ToString().Replace("'", "''") & "'")
                        Next
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1061") Then
                ' The timestamp has one-second resolution, so two exports in the same second get
                ' the same name.
                filename = "rsp_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, "()")
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1070") Then
                filename = "tracking_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    ' This branch and the ones below pass the selected order type's Kennung to
                    ' WriteOrders instead of the fixed "()" argument.
                    success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1071") Then
                filename = cmborderType.SelectedItem("Bezeichnung") & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1077") Then
                filename = cmborderType.SelectedItem("Bezeichnung") & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1097") Then
                ' The file is named after the first order's number, which is always present
                ' because the table was checked to have at least one row.
                filename = cmborderType.SelectedItem("Bezeichnung_kurz") & "_" & orders.Rows(0)("AuftragsNr") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1098") Then
                filename = cmborderType.SelectedItem("Bezeichnung_kurz") & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".csv"
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
                    csvex.Close()
                    If Not success Then
                        File.Delete(foldername & "\" & filename)
                        Return False
                    End If
                End If
            ElseIf selectedProfile.SpecialCode.Contains("1104") Then
                success = csvex.WriteOrders(orders, cmborderType.SelectedItem("Kennung"))
            Else
                ' Code "1056" gets a timestamped name with no separators. Every other profile
                ' reuses the fixed name orders.csv on each export.
                If selectedProfile.SpecialCode.Contains("1056") Then
                    filename = "LEXWARE2ALS" & Now.ToString("yyyyMMddHHmmss") & ".csv"
                Else
                    filename = "orders.csv"
                End If
                If csvex.Openfile(foldername, filename) Then
                    success = csvex.WriteOrders(orders, "()")
                    csvex.Close()
                End If
            End If

            If Not String.IsNullOrEmpty(orgFolder) Then
                Try
                    ftpserver = New FTP
                    ftpserver.connectionString = orgFolder
                    ' In active mode Upload_Local is called directly, with no Open or
                    ' CloseConnection around it.
                    If selectedProfile.ftpActiveMode Then

                        ftpserver.Upload_Local(foldername & "\" & filename, filename)

                    Else
                        ftpserver.Open()
                        ftpserver.Upload_Local(foldername & "\" & filename, filename)
                        ftpserver.CloseConnection()
                    End If

                Catch ex As Exception
                    AddLog(ex.Message, "", LogIcons.Error)
                    AddLog("Datei " & foldername & "\" & filename & " konnte nicht auf den ftp geladen werden", "", LogIcons.Error)
                    ' An upload failure applies the same '#' marking as a write failure for "1030"
                    ' profiles.
                    If selectedProfile.SpecialCode.Contains("1030") Then
                        For Each row As DataRow In orders.Rows
                            lc.ExecuteNonQuery("UPDATE FK_Auftrag SET szUserdefined1 = '#' WHERE AuftragsNr = '" & row("AuftragsNr").ToString().Replace("'", "''") & "' AND AuftragsKennung = '" & row("AuftragsKennung").ToString().Replace("'", "''") & "'")
                        Next
                    End If
                    Return False
                End Try
            End If
        End If
        ' This is the result of WriteOrders, or False if no file could be opened.
        Return success
    End Function


End Class
