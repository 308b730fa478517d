Imports System.IO
Imports System
Imports System.Text
Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports RenriRel.frmTransferImport

Partial Public Class csvImport

    ''' <summary>
    ''' Signature with a message text, a line text and a log icon.
    ''' </summary>
    Public Delegate Sub MessageEventHandler(text As String, zeile As String, icon As frmTransferImport.LogIcons)

    ''' <summary>
    ''' Returns Nothing if reading or header parsing fails; a row whose values cannot be added is
    ''' reported and skipped, and loading continues.
    ''' </summary>
    Public Function ImportCSVinDatatable(file As String, Trennzeichen As String) As DataTable
        Dim csDtTbl As DataTable

        Try
            ' Passing True lets a byte order mark choose the encoding, with UTF-8 used when none
            ' is found.
            stream = New StreamReader(file, Encoding.UTF8, True)
            Dim z As Integer = 2
            csDtTbl = New DataTable()
            Try
                txt = stream.ReadToEnd
            Finally
                stream.Close()
            End Try
            Dim Spaltenüberschriften() As String = SplitCSVString(txt, 1, Trennzeichen)
            For Each spaltenüberschrift As String In Spaltenüberschriften
                csDtTbl.Columns.Add(spaltenüberschrift)
            Next
            ' Each line is split once for this test and again for the add below.
            While Not SplitCSVString(txt, z, Trennzeichen) Is Nothing
                Try
                    ' Rows.Add throws when the line yields more values than there are columns; a
                    ' shorter line leaves the remaining columns empty.
                    csDtTbl.Rows.Add(SplitCSVString(txt, z, Trennzeichen))
                Catch ex As Exception
                    MessageBox.Show("Beim Laden von " & file & " ist ein Fehler in Zeile " & z + 1 & " aufgetreten, Spaltenanzahl weicht ab", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                z += 1
            End While

        Catch ex As Exception
            MessageBox.Show("Beim Laden von " & file & " ist ein Fehler aufgetreten", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Any failure outside the per-row handler discards the partial table.
            csDtTbl = Nothing
        End Try

        Return csDtTbl
    End Function

    Public Enum Zusammenfassen
        Kundennummer
        Email
        Auftragsnummer
        Bestellnummer
        Adresse
        Debitorennummer
    End Enum

    ''' <summary>
    ''' Returns a new collection holding every item of oldcol plus item, or with item merged. When
    ''' merging is on, every old item with the same key gets item's OrderQuantity added in place,
    ''' and item itself is then left out. Example: old item with ItemNo A and quantity 2, new A with
    ''' quantity 3, gives one A with quantity 5.
    ''' </summary>
    Private Function PositionenZusammenfassen(oldcol As Collection, item As IPlugin.Item) As Collection
        Dim newcol As New Collection
        Dim neueArtikelPos As Boolean = False
        If Main.selectedProfile.ItemsZusammenfassen Then
            Select Case Main.selectedProfile.ItemsZusammenfassenUeber
                Case Profile.ZusammenfassenArtikel.Artikelnummer
                    For Each i As IPlugin.Item In oldcol
                        If Main.selectedProfile.ItemChargeChk Then
                            ' With the charge check on, the charges must match as well. A new item
                            ' with an empty key never matches, so it is appended.
                            If i.ItemNo = item.ItemNo And Not String.IsNullOrEmpty(item.ItemNo) And i.Charge = item.Charge Then
                                i.OrderQuantity += item.OrderQuantity
                                neueArtikelPos = True
                            End If
                            newcol.Add(i)
                        Else
                            If i.ItemNo = item.ItemNo And Not String.IsNullOrEmpty(item.ItemNo) Then
                                i.OrderQuantity += item.OrderQuantity
                                neueArtikelPos = True
                            End If
                            newcol.Add(i)
                        End If
                    Next
                Case Profile.ZusammenfassenArtikel.EAN
                    For Each i As IPlugin.Item In oldcol
                        If Main.selectedProfile.ItemChargeChk Then
                            If i.EAN = item.EAN And Not String.IsNullOrEmpty(item.EAN) And i.Charge = item.Charge Then
                                i.OrderQuantity += item.OrderQuantity
                                neueArtikelPos = True
                            End If
                            newcol.Add(i)
                        Else
                            If i.EAN = item.EAN And Not String.IsNullOrEmpty(item.EAN) Then
                                i.OrderQuantity += item.OrderQuantity
                                neueArtikelPos = True
                            End If
                            newcol.Add(i)
                        End If
                    Next
            End Select
            ' Append only when no existing position took the quantity.
            If Not neueArtikelPos Then
                newcol.Add(item)
            End If
        Else
            ' Merging off: plain copy followed by the new item.
            For Each i As IPlugin.Item In oldcol
                newcol.Add(i)
            Next
            newcol.Add(item)
            Return newcol
        End If

        Return newcol
    End Function

    ''' <summary>
    ''' Acts only when the special code contains the shown value, and returns the same order object.
    ''' </summary>
    Private Function SpecialcodeTransform(ByVal order As IPlugin.Order) As IPlugin.Order
        If Main.selectedProfile.SpecialCode.Contains("1042") Then
            If IsNumeric(Main.selectedProfile.SpecialCodeInfoString) Then
                Dim Auftragsart As String = 1
                ' Order type: 3 if the first or last name differs between billing and shipping
                ' address, otherwise 2 if only the title differs, otherwise 1.
                If Not order.BillingAddress.LastName = order.ShippingAddress.LastName Or Not order.BillingAddress.FirstName = order.ShippingAddress.FirstName Then
                    Auftragsart = 3
                ElseIf Not order.BillingAddress.Title = order.ShippingAddress.Title Then
                    Auftragsart = 2
                End If

                ' The setting is a 1-based column number, so "3" gives index 2. That index is
                ' compared with each OrderInfo index in turn, and only the first match is changed.
                Dim loc_idx As Double = CDbl(Main.selectedProfile.SpecialCodeInfoString) - 1
                If loc_idx = Main.selectedProfile.OrderInfoIdx Then
                    ' An empty field becomes 0, and a filled one is replaced by the order type.
                    If String.IsNullOrEmpty(order.OrderInfo) Then
                        order.OrderInfo = 0
                    Else
                        order.OrderInfo = Auftragsart
                    End If
                ElseIf loc_idx = Main.selectedProfile.OrderInfo2Idx Then
                    If String.IsNullOrEmpty(order.OrderInfo2) Then
                        order.OrderInfo2 = 0
                    Else
                        order.OrderInfo2 = Auftragsart
                    End If
                ElseIf loc_idx = Main.selectedProfile.OrderInfo3Idx Then
                    If String.IsNullOrEmpty(order.OrderInfo3) Then
                        order.OrderInfo3 = 0
                    Else
                        order.OrderInfo3 = Auftragsart
                    End If
                ElseIf loc_idx = Main.selectedProfile.OrderInfo4Idx Then
                    If String.IsNullOrEmpty(order.OrderInfo4) Then
                        order.OrderInfo4 = 0
                    Else
                        order.OrderInfo4 = Auftragsart
                    End If
                ElseIf loc_idx = Main.selectedProfile.OrderInfo5Idx Then
                    If String.IsNullOrEmpty(order.OrderInfo5) Then
                        order.OrderInfo5 = 0
                    Else
                        order.OrderInfo5 = Auftragsart
                    End If
                ElseIf loc_idx = Main.selectedProfile.OrderInfo6Idx Then
                    If String.IsNullOrEmpty(order.OrderInfo6) Then
                        order.OrderInfo6 = 0
                    Else
                        order.OrderInfo6 = Auftragsart
                    End If
                End If
            Else
                ' A non-numeric column setting leaves the order unchanged.
                RaiseEvent Message("Spaltenangabe zum Specialcode ungültig", "", frmTransferImport.LogIcons.Error)
            End If
        End If
        Return order
    End Function

End Class
