' Imports the files checked in lstFiles into the company data as orders, items or addresses. Each
' file is opened by the reader that matches the license's file type, read into a Collection of
' IPlugin.Order objects, adjusted by the profile's options, checked, written, and then moved. The
' list of files is built first: for iDeal files it is reordered and every file's Bearbeiter is
' checked before anything is imported. Each file starts from the profile and import type the run
' started with, and a Finally block restores them at the end. Any Exit Sub stops the whole run,
' and files finished earlier stay imported and moved.
Imports System.Environment
Imports System.IO
Imports rio2
Imports RenriRel.IPlugin
Imports RestSharp
Imports LexCom.SYS_CONST
Imports REST
Imports System.Web.HttpUtility
Imports System.Drawing.Printing

Partial Public Class frmTransferImport
    Inherits Form

    ''' <summary>
    ''' Runs one import pass over the checked files and shows progress on frmMain's barFiles (files)
    ''' and barLines (lines, reset per file). Many failures end the pass through Exit Sub; the
    ''' Finally at the end always restores the starting profile.
    ''' </summary>
    Private Sub ImportFiles()
        ' With nothing checked it returns before the progress bars are shown or the profile is
        ' touched.
        If Me.lstFiles.CheckedItems.Count = 0 Then Exit Sub
        frmMain.barFiles.Visible = True
        ' barFiles counts up by one at the end of each file that goes through the whole loop body,
        ' so Maximum is the number of checked files.
        frmMain.barFiles.Maximum = Me.lstFiles.CheckedItems.Count
        frmMain.barFiles.Value = 0
        frmMain.barLines.Visible = True
        frmMain.barLines.Value = 0
        Dim filePath As String
        Dim files As New ArrayList
        ' For iDeal, every checked file's Bearbeiter is checked before the import loop. The first
        ' file that fails ends the run, so no file of the selection is imported.
        If Lictype.FileType = FileType.iDeal Then
            For Each ifile As String In Me.lstFiles.CheckedItems
                If CheckBearbeiterIdeal(ifile) = False Then
                    AddLog("Der Bearbeiter der Datei " & ifile & " wurde noch nicht erstellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                    Exit Sub
                End If
            Next
            Try
                ' translog.csv in AppDataPath is removed before any iDeal file is read; the empty
                ' Catch lets the run go on when the file is missing or cannot be deleted.
                File.Delete(AppDataPath & "\translog.csv")
            Catch ex As Exception
            End Try
            ' Two passes put the files whose names start with "TransactionLog" (case-sensitive)
            ' ahead of the rest, keeping the checked order within each group. For example, A.csv,
            ' TransactionLog1.csv, B.csv becomes TransactionLog1.csv, A.csv, B.csv.
            For Each ifile As String In Me.lstFiles.CheckedItems
                If ifile.StartsWith("TransactionLog") Then
                    files.Add(ifile)
                End If
            Next
            For Each ifile As String In Me.lstFiles.CheckedItems
                If ifile.StartsWith("TransactionLog") = False Then
                    files.Add(ifile)
                End If
            Next
        ElseIf Lictype.FileType = FileType.iDealXML Then
            ' For iDealXML the check and the add happen in one pass. The first failing file ends
            ' the run while the import loop has not started, so nothing is imported.
            For Each ifile As String In Me.lstFiles.CheckedItems
                If CheckBearbeiterIdeal(ifile) = False Then
                    AddLog("Der Bearbeiter der Datei " & ifile & " wurde noch nicht erstellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                    frmMain.barFiles.Visible = False
                    frmMain.barLines.Visible = False
                    Exit Sub
                Else
                    files.Add(ifile)
                End If

            Next
        Else
            ' All other file types keep the order of the checked items.
            For Each ifile As String In Me.lstFiles.CheckedItems
                files.Add(ifile)
            Next
        End If


        ' The active profile, its path and the selected import type are captured once. The loop
        ' resets them before each file, and the Finally puts them back.
        Dim runProfile = selectedProfile, runPath = selectedProfilePath, runArt = cmbImportType.SelectedItem
        Try
            ' The loop uses the ordered list built above, not lstFiles. Files handled before an
            ' Exit Sub remain imported and moved.
            For Each ifile As String In files
                ' Each file starts from the profile and Auftragsart the run started with; only a
                ' Profilwechsel rule switches them for this file.
                selectedProfile = runProfile : selectedProfilePath = runPath : cmbImportType.SelectedItem = runArt
                ' ChangeProfile is given the file name after the reset, so any switch it makes
                ' lasts only for this file. Everything below reads selectedProfile and
                ' cmbImportType, so it works with the switched values. DoEvents lets the form
                ' repaint between files.
                frmMain.ChangeProfile(ifile)
                Application.DoEvents()
                ' The license is checked for every file. A missing license stops the run at this
                ' file, and the files before it are already done.
                If lic.License Is Nothing Then
                    AddLog("keine gültige Lizenz gefunden", "", LogIcons.Exclamation)
                    Exit Sub
                End If
                ' A license whose name starts with DEMO, in any letter case, counts as used up
                ' when the stored "lf" value (default "0") has reached UseCounter. For example, a
                ' UseCounter of 20 and a stored 20 stops the run.
                If lic.License.Name.ToUpper.StartsWith("DEMO") = True AndAlso CInt(rw.ReadC("lf", "0")) >= CInt(lic.License.UseCounter) Then
                    AddLog("RenriRel Demoversion abgelaufen", "", LogIcons.Exclamation)
                    ' An expired demo deletes its own license file, found by the license GUID in
                    ' the Licenses folder under application data, shows a message and stops the
                    ' run.
                    Kill(Environment.GetFolderPath(SpecialFolder.ApplicationData) & "\TormeLio\" & System.Windows.Forms.Application.ProductName & "\Licenses\" & lic.License.GUID & ".lxlic")
                    MessageBox.Show("Die Demo-Version ist leider abgelaufen, erwerben sie eine Volllizenz", "Lizenz", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' er is cleared for every file. It is read after the readers have run (the error
                ' branch, the EDI branch, and the error flag passed to MoveFile).
                er = False
                If selectedProfile.Importpath.Contains("ftp://") Then
                    filePath = GetFolderPath(SpecialFolder.ApplicationData) & "\TormeLio\" & System.Windows.Forms.Application.ProductName & "\tmp\" & ifile
                    ftpserver.ReceiveFile(GetFolderPath(SpecialFolder.ApplicationData) & "\TormeLio\" & System.Windows.Forms.Application.ProductName & "\tmp\" & ifile, ifile, TransferMode.Ascii)
                    AddLog("Datei " & ifile & "von FTP Server geladen und lokal gespeichert", "", LogIcons.Success)
                Else
                    filePath = selectedProfile.Importpath & "\" & ifile
                End If
                ' A file that fails CheckFile ends the whole run rather than being skipped.
                If CheckFile(filePath) = False Then Exit Sub
                AddLog("öffne Datei: " & ifile, "", LogIcons.Info)
                Dim Orders As Collection
                ' The reader is chosen by the license's file type, which is the same for every
                ' file in the run. Each branch either logs success or logs and ends the run. A
                ' type with no branch here opens nothing, and the run goes on.
                Select Case Lictype.FileType
                    Case FileType.ExcelCSVImport
                        Try
                            ' The extension test is an exact, case-sensitive comparison. "x.csv"
                            ' goes to the csv reader, while "x.CSV" or "x.xlsx" go to xlsImport.
                            If Path.GetExtension(filePath).ToString = ".csv" Then
                                If csv.Open(filePath) = False Then
                                    AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                    Exit Sub
                                End If
                            Else
                                If xlsImport.Open(filePath, True, "") = False Then
                                    ' A False result from xlsImport.Open is reported with the
                                    ' message about the maximum number of Bearbeiter, not the
                                    ' general read error used by the other branches.
                                    AddLog("Maximalanzahl an Bearbeitern erreicht, Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                    Exit Sub
                                End If
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            AddLog(ex.Message, "", LogIcons.Error)
                            Exit Sub
                        End Try
                    ' Strato and epages files share the xmlStrato reader, both here and when
                    ' orders are read.
                    Case FileType.StratoXMLImport, FileType.epagesXML
                        Try
                            If xmlStrato.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.OpentransXMLImport
                        Try
                            If xmlOpentrans.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    ' iDeal files, TransactionLog or not, are opened with the same csv reader. The
                    ' two kinds are told apart only when orders are read.
                    Case FileType.iDeal
                        Try
                            If csv.Open(filePath) = False Then
                                AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.csvOhneExcelImport, FileType.gallatec
                        Try
                            If csv.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.Shopfactory
                        Try
                            If xmlShopfactory.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.Invoice2go
                        Try
                            If invoice2go.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.Afterbuy
                        Try
                            If afterbuy.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.LexMOBIL
                        Try
                            If LexMOBIL.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.LexwareXML
                        Try
                            If LexwareXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.ZooPlusXML
                        Try
                            If ZooXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.MeiappsXML
                        Try
                            If MeiappsXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.ebayCSV
                        Try
                            If ebay.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.EDI
                        Try
                            If EDI.Open(filePath, False) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.iDealXML
                        Try
                            If ideal.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.SobXML
                        Try
                            If SobXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.EDIVDA
                        Try
                            If vda.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.AldavelXML
                        Try
                            If AldavelXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.opencofakt
                        Try
                            If cofakt.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            AddLog(ex.Message, "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.TelvoliaXML
                        Try
                            If TelvoliaXML.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            AddLog(ex.Message, "", LogIcons.Error)
                            Exit Sub
                        End Try
                    Case FileType.IxneReleservice
                        Try
                            If IxneRel.Open(filePath) = False Then
                                AddLog("Datei kann nicht gelesen werden", "", LogIcons.Exclamation)
                                Exit Sub
                            End If
                            AddLog("Datei geöffnet", "", LogIcons.Success)
                        Catch ex As Exception
                            AddLog("Datei konnte nicht geöffnet werden", "", LogIcons.Error)
                            Exit Sub
                        End Try
                End Select
                ' The company connection is made for every file. If ConnectToCompany returns
                ' False, the Else branch logs the error, refreshes the file list and ends the run.
                Application.DoEvents()
                If lc.ConnectToCompany = True Then
                    frmMain.barLines.Value = 0
                    ' Each branch reads from the reader opened above and closes it. Orders is set
                    ' to Nothing first because a Dim inside a loop body without an initializer
                    ' keeps its value from the previous iteration in VB.
                    If selectedProfile.ImportOrders = True Then
                        Select Case Lictype.FileType
                            Case FileType.ExcelCSVImport
                                If Path.GetExtension(filePath) = ".csv" Then
                                    Orders = Nothing
                                    ' The csv branches pass Nothing to ImportOrders, while EDI
                                    ' passes the current Orders.
                                    Orders = csv.ImportOrders(Nothing)
                                    csv.close()
                                Else
                                    Orders = Nothing
                                    Orders = xlsImport.ImportOrders
                                    xlsImport.Close()
                                End If
                            Case FileType.StratoXMLImport, FileType.epagesXML
                                Orders = Nothing
                                Orders = xmlStrato.ImportOrders
                                xmlStrato.Close()
                            Case FileType.OpentransXMLImport
                                Orders = Nothing
                                Orders = xmlOpentrans.ImportOrders
                                xmlOpentrans.Close()
                            Case FileType.iDeal
                                ' TransactionLog files are not imported as orders. Each record
                                ' from Import2Sqlite with a non-empty CustomerID goes to Client.
                                ' The file is then closed and moved with the error flag False, and
                                ' Continue For skips writing, AddFile and the progress step.
                                ' Because of the ordering at the start, these files are handled
                                ' before the other iDeal files.
                                If ifile.Contains("TransactionLog") Then
                                    For Each order As IPlugin.Order In csv.Import2Sqlite
                                        If order.CustomerID <> "" Then Client(order)
                                    Next
                                    csv.close()
                                    MoveFile(filePath, ifile, False)
                                    AddLog(ifile & " erolgreich bearbeitet", "", LogIcons.Success)
                                    Continue For
                                Else
                                    Orders = Nothing
                                    ' The Bearbeiter for other iDeal files is looked up from the
                                    ' file path and passed to the reader.
                                    Orders = csv.ImportOrdersiDeal(GetBearbeiterIdeal(filePath))
                                    csv.close()
                                End If
                            Case FileType.csvOhneExcelImport, FileType.gallatec
                                Orders = Nothing
                                Orders = csv.ImportOrders(Nothing)
                                csv.close()
                                ' For one license name, UpdateOrderCol gets the file name with
                                ' every ".csv" removed. UpdateOrdernumber always gets that name,
                                ' and UpdateKundenNr gets it when ClientNoAusDateiname is set. For
                                ' example, "4711.csv" gives "4711", while "4711.CSV" stays
                                ' unchanged because Replace is case-sensitive.
                                If lic.License.Name = "LFHASA" Then
                                    Orders = UpdateOrderCol(Orders, ifile.Replace(".csv", ""))
                                End If
                                Orders = UpdateOrdernumber(Orders, ifile.Replace(".csv", ""))
                                If selectedProfile.ClientNoAusDateiname Then
                                    Orders = UpdateKundenNr(Orders, ifile.Replace(".csv", ""))
                                End If
                            Case FileType.Shopfactory
                                Orders = Nothing
                                Orders = xmlShopfactory.ImportOrders
                                xmlShopfactory.Close("")

                            Case FileType.Invoice2go
                                ' If CheckBearbeiter fails, the reader is closed, the bars are
                                ' hidden and the run ends, so later files are not imported.
                                If invoice2go.CheckBearbeiter = True Then
                                    Orders = Nothing
                                    Orders = invoice2go.ImportOrders
                                Else
                                    invoice2go.Close()
                                    frmMain.barFiles.Visible = False
                                    frmMain.barLines.Visible = False
                                    Exit Sub
                                End If
                                invoice2go.Close()
                            Case FileType.Afterbuy
                                Orders = Nothing
                                Orders = afterbuy.ImportOrders
                                afterbuy.Close()
                            Case FileType.LexMOBIL
                                Orders = Nothing
                                Orders = LexMOBIL.ImportOrders
                                LexMOBIL.Close()
                            Case FileType.LexwareXML
                                Orders = Nothing
                                Orders = LexwareXML.ImportOrders
                                LexwareXML.Close()
                            Case FileType.ZooPlusXML
                                Orders = Nothing
                                Orders = ZooXML.ImportOrders
                                ZooXML.Close()
                            Case FileType.MeiappsXML
                                Orders = Nothing
                                Orders = MeiappsXML.ImportOrders
                                MeiappsXML.Close()
                            Case FileType.ebayCSV
                                Orders = Nothing
                                Orders = ebay.ImportOrders()
                                ebay.close()
                            Case FileType.EDI
                                ' EDI is the only branch that does not clear Orders first.
                                ' ImportOrders receives whatever collection the previous EDI file
                                ' left in the variable, or Nothing for the first file.
                                Orders = EDI.ImportOrders(Orders)
                                EDI.close()
                                ' Every EDI file except the last in the list skips writing and
                                ' moving through Continue For. It is recorded with AddFile only
                                ' when er is False. Only the last file goes on to the write step,
                                ' and the skipped files are moved after the loop.
                                If ifile <> files(files.Count - 1) Then
                                    If er Then
                                        Continue For
                                    Else
                                        AddFile(filePath)
                                        Continue For
                                    End If
                                End If
                            Case FileType.iDealXML
                                Orders = Nothing
                                Orders = ideal.ImportOrders(GetBearbeiterIdeal(filePath))
                                ideal.Close()
                            Case FileType.SobXML
                                Orders = Nothing
                                Orders = SobXML.ImportOrders
                                SobXML.Close()
                            Case FileType.EDIVDA
                                Orders = Nothing
                                Orders = vda.ImportOrders
                                vda.close()
                            Case FileType.AldavelXML
                                Orders = Nothing
                                Orders = AldavelXML.ImportOrders
                                AldavelXML.Close()
                            Case FileType.opencofakt
                                Orders = Nothing
                                Orders = cofakt.ImportOrders
                                cofakt.Close()
                            Case FileType.TelvoliaXML
                                Orders = Nothing
                                Orders = TelvoliaXML.ImportOrders
                                TelvoliaXML.close()
                            Case FileType.IxneReleservice
                                Orders = Nothing
                                Orders = IxneRel.ImportOrders
                                IxneRel.close()
                        End Select
                        ' SpecialCode is matched as a substring, so "1064;1072" enables both
                        ' blocks below. Each order gets a Notizfile item whose Desc is Exportpath
                        ' plus the file name. If Orders is Nothing, the run ends.
                        If selectedProfile.SpecialCode.Contains("1064") Then
                            If Orders IsNot Nothing Then
                                Dim neworders As New Collection
                                For Each order As IPlugin.Order In Orders
                                    order.Items.Add(New IPlugin.Item With {.PosTyp = IPlugin.PosTyp.Notizfile, .Desc = selectedProfile.Exportpath & "\" & ifile})
                                    neworders.Add(order)
                                Next
                                Orders = neworders
                            Else
                                AddLog("Es wurden Fehler beim Einlesen der Datei " & ifile & " festgestellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                                Exit Sub
                            End If
                        End If
                        ' For each order, items whose ItemNo has an FK_Artikel row whose
                        ' szUserdefined1 names an existing ArtikelNr are summed per target
                        ' article. The sums are appended after a text line, and the original items
                        ' stay. For example, items A(2) and B(3) that both map to P, plus an
                        ' unmapped C(1), add the text line and P with quantity 5.
                        If selectedProfile.SpecialCode.Contains("1072") Then
                            If Orders IsNot Nothing Then
                                Dim neworders As New Collection
                                For Each order As IPlugin.Order In Orders
                                    Dim PreisgruppenArtikel As New Collection
                                    For Each item As IPlugin.Item In order.Items
                                        ' Apostrophes in ItemNo are doubled so the value stays
                                        ' inside the quoted SQL literal. The nested select checks
                                        ' that the target article itself exists.
                                        If lc.CheckExistance("SELECT * FROM FK_Artikel WHERE ArtikelNr = (SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "')") Then
                                            Dim ArtikelExists As Boolean = False
                                            Dim newItems As New Collection
                                            ' The collection is rebuilt from the loop variables so
                                            ' the added quantity is kept whether Item is a class
                                            ' or a structure. A structure copy changed in For Each
                                            ' is what gets added to newItems.
                                            For Each realItem As IPlugin.Item In PreisgruppenArtikel
                                                If realItem.ItemNo = lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'") Then
                                                    realItem.OrderQuantity += item.OrderQuantity
                                                    ArtikelExists = True
                                                End If
                                                newItems.Add(realItem)
                                            Next
                                            PreisgruppenArtikel = newItems
                                            ' A target article not yet collected starts with this
                                            ' item's quantity. Later items that map to it add to
                                            ' that entry.
                                            If ArtikelExists = False Then
                                                Dim realItem As New IPlugin.Item With {.PosTyp = IPlugin.PosTyp.Stammartikel, .ItemNo = lc.GetValue("SELECT szUserdefined1 FROM FK_Artikel WHERE ArtikelNr = '" & Replace(item.ItemNo, "'", "''") & "'"), .OrderQuantity = item.OrderQuantity}
                                                PreisgruppenArtikel.Add(realItem)
                                            End If
                                        End If
                                    Next
                                    ' Orders with no mapped items get no text line and no extra
                                    ' positions.
                                    If PreisgruppenArtikel.Count > 0 Then
                                        order.Items.Add(New IPlugin.Item With {.PosTyp = IPlugin.PosTyp.Textposition, .Desc = "Zusammenfassung der Preisgruppenartikel"})
                                        For Each Item As IPlugin.Item In PreisgruppenArtikel
                                            order.Items.Add(Item)
                                        Next
                                    End If
                                    neworders.Add(order)
                                Next
                                Orders = neworders
                            Else
                                AddLog("Es wurden Fehler beim Einlesen der Datei " & ifile & " festgestellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                                Exit Sub
                            End If
                        End If
                    End If
                    ' Item import replaces Orders with item records, but only for ExcelCSVImport,
                    ' csvOhneExcelImport and opencofakt. Other types leave Orders as the steps
                    ' above set it.
                    If selectedProfile.ImportItems = True Then
                        Select Case Lictype.FileType
                            Case FileType.ExcelCSVImport
                                If Path.GetExtension(filePath) = ".csv" Then
                                    Orders = Nothing
                                    Orders = csv.ImportItems
                                    csv.close()
                                Else
                                    Orders = Nothing
                                    Orders = xlsImport.ImportItems
                                    xlsImport.Close()
                                End If
                            Case FileType.csvOhneExcelImport
                                Orders = Nothing
                                Orders = csv.ImportItems
                                csv.close()
                            Case FileType.opencofakt
                                Orders = Nothing
                                Orders = cofakt.ImportItems
                                cofakt.Close()
                        End Select
                    End If
                    ' Address import reads addresses through csv.ImportOrders and exists only for
                    ' csvOhneExcelImport. Any other type logs that it is not supported and ends
                    ' the whole run.
                    If selectedProfile.ImportAdress = True Then
                        Select Case Lictype.FileType
                            Case FileType.csvOhneExcelImport
                                Orders = Nothing
                                Orders = csv.ImportOrders(Nothing)
                                csv.close()
                            Case Else
                                AddLog("Adressimport dieses Typs wird nicht unterstützt", 2, LogIcons.Info)
                                Exit Sub
                        End Select
                    End If
                    ' With chkMail on, a file read with errors is moved with the error flag True
                    ' and its data is not written. An empty path from MoveFile ends the run. With
                    ' chkMail off, the run stops, and a stored Automatik setting of True is saved
                    ' as False and unticked in the form.
                    If er = True Then
                        If selectedProfile.chkMail Then
                            AddLog("Es wurden Fehler beim Einlesen der Datei " & ifile & " festgestellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                            If String.IsNullOrEmpty(MoveFile(filePath, ifile, er And selectedProfile.chkMail)) Then
                                frmMain.barFiles.Visible = False
                                frmMain.barLines.Visible = False
                                Exit Sub
                            End If
                            ' The moved file's orders are not written; the run goes on with the next file.
                            Continue For
                        Else
                            AddLog("Es wurden Fehler beim Einlesen der Datei " & ifile & " festgestellt, Datei kann nicht importiert werden", "", LogIcons.Error)
                            AddLog("Vorgang abgebrochen", "", LogIcons.Info)
                            frmMain.barFiles.Visible = False
                            frmMain.barLines.Visible = False
                            If rw.Read("Automatik", False, "") Then
                                rw.Save("Automatik", False, "")
                                chkImportautomatik.Checked = False
                                AddLog("Importautomatik unterbrochen", "", LogIcons.Exclamation)
                            End If
                            Exit Sub
                        End If
                    End If
                    ' Lieferantenaufträge is applied only for import types with Kennung 5, 15, 16 or
                    ' 18, and only when OrderClientIdChk is off. The Kennung is compared as text
                    ' against Type members through implicit conversion.
                    If selectedProfile.ImportOrders = True AndAlso (selectedProfile.OrderClientIdChk = False And (cmbImportType.SelectedItem("Kennung").ToString = Type.Bestellung Or cmbImportType.SelectedItem("Kennung").ToString = Type.Bestellanfrage Or cmbImportType.SelectedItem("Kennung").ToString = Type.Wareneingang Or cmbImportType.SelectedItem("Kennung").ToString = Type.Eingangsrechnung)) Then
                        Orders = Lieferantenaufträge(Orders)
                    End If
                    ' A Nothing collection here ends the run instead of skipping the file, so
                    ' later files are not imported.
                    If Orders Is Nothing Then
                        frmMain.barFiles.Visible = False
                        frmMain.barLines.Visible = False
                        AddLog("Datei enthält keine verwertbaren Daten, es werden keine Daten importiert", "", LogIcons.Info)
                        Exit Sub
                    End If
                    ' Item and client ID recalculation apply only to order imports.
                    ' UpdateOrderWithLL below applies in every mode when its option is set.
                    If selectedProfile.ImportOrders = True And selectedProfile.CheckArtikelIDFreifeld Then
                        Orders = RecalcItemIDs(Orders)
                    End If
                    If selectedProfile.ImportOrders = True And selectedProfile.CheckKundenIDFreifeld Then
                        Orders = RecalcClientIDs(Orders)
                    End If
                    If selectedProfile.OrderLLZeitaus2PositionenChk = True Then
                        Orders = UpdateOrderWithLL(Orders)
                    End If
                    If selectedProfile.ImportOrders = True Then
                        ' CheckOrder returning Nothing ends the run before anything of this file
                        ' is written.
                        Orders = CheckOrder(Orders)
                        If Orders Is Nothing Then
                            frmMain.barFiles.Visible = False
                            frmMain.barLines.Visible = False
                            Exit Sub
                        End If
                    End If
                    If selectedProfile.ImportOrders = True Then
                        ' A True result from WriteOrder or WriteItems ends the run, so the file is
                        ' not moved and later files are not processed.
                        If WriteOrder(Orders) = True Then
                            frmMain.barFiles.Visible = False
                            frmMain.barLines.Visible = False
                            Exit Sub
                        End If
                    Else
                        If selectedProfile.ImportItems = True Then
                            If WriteItems(Orders) = True Then
                                frmMain.barFiles.Visible = False
                                frmMain.barLines.Visible = False
                                Exit Sub
                            End If
                        ElseIf selectedProfile.ImportAdress = True Then
                            ' Each address read goes to Client, which creates or updates the customer
                            ' as CreateClient and UpdateClient allow.
                            For Each adr As IPlugin.Order In Orders
                                Client(adr)
                            Next
                        End If
                    End If
                Else
                    AddLog("Keine Verbindung zum Lexwaremandant, Vorgang abgebrochen", "", LogIcons.Error)
                    UpdateFileList()
                    frmMain.barFiles.Visible = False
                    frmMain.barLines.Visible = False
                    Exit Sub
                End If
                ' Only files that reach this point are recorded with AddFile and moved. The error
                ' flag passed to MoveFile is set only when er and chkMail are both True. An empty
                ' result from MoveFile ends the run.
                AddFile(filePath)
                Dim newPath As String = MoveFile(filePath, ifile, er And selectedProfile.chkMail)
                If String.IsNullOrEmpty(newPath) Then
                    frmMain.barFiles.Visible = False
                    frmMain.barLines.Visible = False
                    Exit Sub
                End If
                ' With Importfile2Notiz set, the moved file's new path is attached through
                ' AuftragNotizKontakt to every entry in AuftragsNrs, using each entry's Kennung
                ' and Nr.
                If selectedProfile.Importfile2Notiz AndAlso Not String.IsNullOrEmpty(newPath) Then
                    For Each auftrag In AuftragsNrs
                        lx.AuftragNotizKontakt(auftrag.Kennung, auftrag.Nr, newPath, True, "")
                    Next
                End If
                ' The source file is deleted from the FTP server only for FTP import paths with
                ' the delete option set. A failed delete is logged, and the run goes on.
                If selectedProfile.Importpath.Contains("ftp://") And selectedProfile.Importpath_ftpFile_delete Then
                    If ftpserver.DeleteFile(ifile) = True Then
                        AddLog("Datei " & ifile & "von FTP Server gelöscht", "", LogIcons.Success)
                    Else
                        AddLog("Datei " & ifile & " nicht von FTP Server gelöscht", "", LogIcons.Exclamation)
                    End If
                End If
                ' Any exception from setting the progress value is ignored, so the progress bar
                ' cannot end the run.
                Try
                    frmMain.barFiles.Value += 1
                Catch ex As Exception
                End Try
            Next
            ' After the loop, EDI files that are still in Importpath are moved. These are the
            ' files that Continue For skipped past MoveFile. The error flag uses er as the last
            ' file left it.
            If selectedProfile.ImportOrders = True Then
                Select Case Lictype.FileType
                    Case FileType.EDI
                        For Each ifile As String In files
                            filePath = selectedProfile.Importpath & "\" & ifile
                            If File.Exists(filePath) Then
                                MoveFile(filePath, ifile, er And selectedProfile.chkMail)
                            End If
                        Next
                End Select
            End If
            ' The completion message is logged only when the loop ends without Exit Sub. Both
            ' paths still run the Finally block.
            AddLog("Datenübertragung beendet", "", LogIcons.Success)
            frmMain.barFiles.Visible = False
            frmMain.barLines.Visible = False
        Finally
            ' However the run ends, the profile, company and Auftragsart it started with are active
            ' again, not those of the last file's Profilwechsel rule.
            selectedProfile = runProfile : selectedProfilePath = runPath : cmbImportType.SelectedItem = runArt
            ' The starting profile, path and import type are restored first, so that LoadProfile
            ' runs with them after every kind of exit.
            frmMain.LoadProfile(Nothing)
        End Try
    End Sub

End Class
