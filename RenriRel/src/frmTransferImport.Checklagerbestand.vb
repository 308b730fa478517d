' Validates an order's items against article master data and stock, and merges repeated article
' lines into one line with a batch list. Checklagerbestand reads the import type from
' cmbImportType and queries FK_Artikel through lc, logging each failing item with AddLog.
' CollectChg rebuilds its result collection on each pass, folding items with a batch number into
' the first earlier line of the same article.
Imports RenriRel.Plugin
Imports Renci.SshNet
Imports RestSharp
Imports SytatiaCom.PluginBase

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False if any item fails, but keeps looping so that every failing article gets its
    ''' own log entry.
    ''' </summary>
    Private Function Checklagerbestand(ByVal Order As IPlugin.Order) As Boolean
        Dim blnResult As Boolean = True
        For Each it As IPlugin.Item In Order.Items
            ' Checks run only for these five document types; under any other import type every
            ' item passes.
            If cmbImportType.SelectedItem("Kennung").ToString = Type.Angebot Or
                cmbImportType.SelectedItem("Kennung").ToString = Type.Auftragsbestätigung Or
                        cmbImportType.SelectedItem("Kennung").ToString = Type.Lieferschein Or
                        cmbImportType.SelectedItem("Kennung").ToString = Type.Rechnung Or
                        cmbImportType.SelectedItem("Kennung").ToString = Type.Internetauftrag Then
                ' Apostrophes are doubled so that article numbers containing them still form a
                ' valid SQL string literal.
                If lc.CheckExistance("SELECT bStatus_lager FROM FK_Artikel WHERE ArtikelNr = '" & Replace(it.ItemNo, "'", "''") & "'") Then
                    ' Stock is compared only for master articles whose bStatus_lager value is 1;
                    ' other existing articles pass unchecked.
                    If it.PosTyp = IPlugin.PosTyp.Stammartikel And lc.GetValue("SELECT bStatus_lager FROM FK_Artikel WHERE ArtikelNr = '" & Replace(it.ItemNo, "'", "''") & "'") = 1 Then

                        If GetLagerbestand(it.ItemNo, "ArtikelNr") < it.OrderQuantity Then
                            ' Without an order ID, the message names the customer number instead.
                            If String.IsNullOrEmpty(Order.ID) Then
                                AddLog("Auftrag zu Kundennummer " & Order.CustomerID & " Bestand Artikel " & it.ItemNo & " zu gering", "", LogIcons.Error)
                            Else
                                AddLog("Auftrag " & Order.ID & " Bestand Artikel " & it.ItemNo & " zu gering", "", LogIcons.Error)
                            End If
                            blnResult = False
                        End If
                    End If
                Else
                    If String.IsNullOrEmpty(Order.ID) Then
                        AddLog("Auftrag zu Kundennummer " & Order.CustomerID & " Artikel " & it.ItemNo & " existiert nicht", "", LogIcons.Error)
                    Else
                        AddLog("Auftrag " & Order.ID & " Artikel " & it.ItemNo & " existiert nicht", "", LogIcons.Error)
                    End If
                    blnResult = False
                End If
            End If
        Next
        Return blnResult
    End Function

    ''' <summary>
    ''' Merges lines that share an ItemNo when the incoming line carries a batch, e.g. A/X/5 then
    ''' A/Y/3 becomes one A line with quantity 8 and batches X:5, Y:3.
    ''' </summary>
    Private Function CollectChg(ByVal itemcol As Collection) As Collection
        Dim ItemCollection As New Collection
        Dim tmpCollection As New Collection
        Dim blnChg As Boolean = False
        For Each it As IPlugin.Item In itemcol
            blnChg = False
            For Each itt As IPlugin.Item In ItemCollection
                If itt.ItemNo = it.ItemNo And Not String.IsNullOrEmpty(it.Charge) And Not blnChg Then
                    ' On the first merge, the existing line's own batch and quantity are added
                    ' first so they are kept.
                    If itt.Chargenliste Is Nothing Then
                        itt.Chargenliste = New Collection
                        Dim Ch As New IPlugin.Charge
                        Ch.Menge = itt.OrderQuantity
                        Ch.ChargenNr = itt.Charge
                        itt.Chargenliste.Add(Ch)
                    End If
                    Dim CH1 As New IPlugin.Charge
                    CH1.Menge = it.OrderQuantity
                    CH1.ChargenNr = it.Charge
                    itt.Chargenliste.Add(CH1)

                    itt.OrderQuantity += it.OrderQuantity
                    blnChg = True
                End If
                ' Each existing line is carried into the rebuilt collection; the incoming line is
                ' appended only if it was not merged.
                tmpCollection.Add(itt)
            Next
            If blnChg = False Then tmpCollection.Add(it)
            ItemCollection = tmpCollection
            tmpCollection = New Collection
        Next
        Return ItemCollection
    End Function

End Class
