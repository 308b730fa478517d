' Post-processes a collection holding exactly one parsed order: UpdateOrdernumber takes the order
' number and document type from an identifier shaped like PREFIX-NUMBER, and UpdateKundenNr sets
' the order's customer ID from database lookups on an identifier. Both functions do nothing unless
' the collection is non-null with exactly one element, and otherwise hand back the input
' unchanged. When they do act, the order gets its new fields and a freshly built item collection,
' and it is returned in a new collection.
Imports PdfSharp
Imports PdfSharp.Pdf

Imports RenriRel.Classes

Imports Renci.SshNet

Imports RestSharp
Imports System.Web

Partial Public Class frmTransferImport
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits id at each dash and uses only the first two segments, so "AB-12-3" gives prefix "AB"
    ''' and number "12". A known prefix with a numeric second segment sets the number and type, logs
    ''' it and returns a new collection. Any other shape returns col as passed in.
    ''' </summary>
    Private Function UpdateOrdernumber(col As Collection, id As String) As Collection
        If col IsNot Nothing Then
            ' Only a single-order collection is renumbered; empty or multi-order collections pass
            ' through untouched.
            If col.Count = 1 Then
                If id.Contains("-") Then
                    ' The Contains check above ensures index 1 exists. It is empty for an id
                    ' ending in a dash, such as "LS-", which then falls through to the unchanged
                    ' return.
                    If Not String.IsNullOrEmpty(id.Split("-"c)(1)) Then
                        Dim newcol As New Collection
                        Dim newcolitem As New Collection
                        ' Example: id "LS-1001" gives OrderNumber "1001" and type Lieferschein.
                        ' "LS-10a" fails IsNumeric and reaches the Else branch, so col comes back
                        ' unchanged and nothing is logged.
                        If id.Split("-"c)(0) = "LS" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Lieferschein
                                For Each item As IPlugin.Item In ord.Items
                                    ' Items are copied one by one into newcolitem, which is
                                    ' declared once for the whole method. This causes no mixing
                                    ' because the loop runs over exactly one order.
                                    newcolitem.Add(item)
                                Next
                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next

                            ' The log message carries the same second segment that was written
                            ' into OrderNumber.
                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Lieferschein angelegt", "", LogIcons.Info)
                            Return newcol
                        ElseIf id.Split("-"c)(0) = "AB" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Auftragsbestätigung
                                For Each item As IPlugin.Item In ord.Items
                                    newcolitem.Add(item)
                                Next

                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next

                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Auftragsbestätigung angelegt", "", LogIcons.Info)
                            Return newcol
                        ElseIf id.Split("-"c)(0) = "AG" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Angebot
                                For Each item As IPlugin.Item In ord.Items
                                    newcolitem.Add(item)
                                Next

                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next
                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Angebot angelegt", "", LogIcons.Info)
                            Return newcol
                        ElseIf id.Split("-"c)(0) = "RG" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Rechnung
                                For Each item As IPlugin.Item In ord.Items
                                    newcolitem.Add(item)
                                Next

                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next
                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Rechnung angelegt", "", LogIcons.Info)
                            Return newcol

                        ElseIf id.Split("-"c)(0) = "IA" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Internetauftrag
                                For Each item As IPlugin.Item In ord.Items
                                    newcolitem.Add(item)
                                Next

                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next
                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Internetauftrag angelegt", "", LogIcons.Info)
                            Return newcol

                        ElseIf id.Split("-"c)(0) = "GS" And IsNumeric(id.Split("-"c)(1)) Then
                            For Each ord As IPlugin.Order In col
                                ord.OrderNumber = id.Split("-"c)(1)
                                ord.Ordertype = IPlugin.Ordertype.Rechnungskorrektur
                                For Each item As IPlugin.Item In ord.Items
                                    newcolitem.Add(item)
                                Next

                                ord.Items = newcolitem
                                newcol.Add(ord)
                            Next
                            AddLog("Auftrag wird mit Auftragsnummer " & id.Split("-"c)(1) & " aus Dateinamen als Rechnungskorrektur angelegt", "", LogIcons.Info)
                            Return newcol

                        Else
                            ' An unrecognised prefix leaves col as it was and writes no log entry.
                            Return col
                        End If
                    End If
                End If
                ' Reached when id has no dash or its number segment is empty.
                Return col

            End If
        End If
        Return col

    End Function

    ''' <summary>
    ''' Looks up the order's customer ID in the customer table first and the supplier table second,
    ''' using identifier columns chosen by the profile flag. The first match sets CustomerID and
    ''' returns a new collection. If nothing matches, col is returned unchanged.
    ''' </summary>
    Private Function UpdateKundenNr(col As Collection, id As String) As Collection

        If col IsNot Nothing Then
            If col.Count = 1 Then
                Dim newcol As New Collection
                Dim newcolitem As New Collection
                ' Each single quote is doubled so the id stays inside the quoted SQL literal; for
                ' example, "O'B" becomes "O''B".
                Dim sqlId As String = Replace(id, "'", "''")

                ' With the flag set, id is matched against cross-reference columns (our number as
                ' recorded by the partner). Without it, id is matched against the customer and
                ' supplier numbers directly.
                If Main.selectedProfile.ClientNoBeiLieferantChk Then
                    ' The customer table is tried first, so an id that matches in both tables
                    ' resolves to the customer.
                    If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE RA_LieferantenNr_beim_Kunden = '" & sqlId & "'") Then
                        For Each ord As IPlugin.Order In col
                            ' The value is read again with the same condition used by the
                            ' existence check, and CStr turns it into the string form of
                            ' CustomerID.
                            ord.CustomerID = CStr(Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE RA_LieferantenNr_beim_Kunden = '" & sqlId & "'"))

                            For Each item As IPlugin.Item In ord.Items
                                newcolitem.Add(item)
                            Next
                            ord.Items = newcolitem
                            newcol.Add(ord)
                        Next
                        Return newcol
                    ElseIf Main.lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE KundenNr_beim_Lieferanten = '" & sqlId & "'") Then
                        For Each ord As IPlugin.Order In col
                            ord.CustomerID = CStr(Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE KundenNr_beim_Lieferanten = '" & sqlId & "'"))

                            For Each item As IPlugin.Item In ord.Items
                                newcolitem.Add(item)
                            Next
                            ord.Items = newcolitem
                            newcol.Add(ord)
                        Next
                        Return newcol
                    End If

                    ' Neither table matched, so the order keeps its existing CustomerID.
                    Return col


                Else
                    ' Direct match on the customer number; the value written back is the stored
                    ' KundenNr for that id.
                    If Main.lc.CheckExistance("SELECT * FROM FK_Kunde WHERE KundenNr = '" & sqlId & "'") Then
                        For Each ord As IPlugin.Order In col
                            ord.CustomerID = CStr(Main.lc.GetValue("SELECT KundenNr FROM FK_Kunde WHERE KundenNr = '" & sqlId & "'"))

                            For Each item As IPlugin.Item In ord.Items
                                newcolitem.Add(item)
                            Next
                            ord.Items = newcolitem
                            newcol.Add(ord)
                        Next
                        Return newcol
                    ElseIf Main.lc.CheckExistance("SELECT * FROM FK_Lieferant WHERE LieferantenNr = '" & sqlId & "'") Then
                        For Each ord As IPlugin.Order In col
                            ord.CustomerID = CStr(Main.lc.GetValue("SELECT LieferantenNr FROM FK_Lieferant WHERE LieferantenNr = '" & sqlId & "'"))

                            For Each item As IPlugin.Item In ord.Items
                                newcolitem.Add(item)
                            Next
                            ord.Items = newcolitem
                            newcol.Add(ord)
                        Next
                        Return newcol
                    End If
                End If

            End If
        End If
        ' Returned for a null collection, a collection not holding exactly one order, or a direct
        ' lookup that found no match.
        Return col

    End Function


End Class
