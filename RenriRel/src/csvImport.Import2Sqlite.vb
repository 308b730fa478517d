' Replays a text export of logged database changes into a local SQLite file. Each line is stripped
' of CSV quoting and, if it records an INSERT or UPDATE, parsed as one XML element. The element's
' Table attribute names the target table and its children name columns. Tables and columns are
' created as needed before the row is updated or replaced, keyed on rowid.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Partial Public Class csvImport

	Function Import2Sqlite() As Collection

		Dim files As New Collection
		Dim rline As String
		Dim xmldoc As New XmlDocument
		Dim sql As New sqlite
		Dim i As Integer

		' Null resolver means external DTDs or entities referenced in a line are not fetched
		' during Load.
		xmldoc.XmlResolver = Nothing
		sql.Open(LoggerSystem.AppDataPath & "\translog.sqlite")
		Try
		Do Until stream.EndOfStream

			rline = stream.ReadLine
			' Example: "<r Table=""Log"" rowid=""5""/>"0 becomes <r Table='Log' rowid='5'/> after
			' these steps; any run of trailing zeros is removed, not just one.
			rline = rline.TrimStart(Chr(34))
			rline = rline.TrimEnd("0"c)
			rline = rline.TrimEnd()
			rline = rline.TrimEnd(Chr(34))
			rline = rline.Replace(Chr(34) & Chr(34), "'")

			If (rline.Contains("INSERT") Or rline.Contains("UPDATE")) And Not rline.Contains("SystemConfiguration") Then

				xmldoc.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(rline)))
				Dim tbl_name As String = xmldoc.ChildNodes(0).Name
				tbl_name = xmldoc.ChildNodes(0).Attributes("Table").Value
				Dim ColString As String = ""
				Dim ValueString As String = ""
				Dim SetString As String = ""

				For i = 0 To xmldoc.ChildNodes(0).ChildNodes.Count - 1
					' Only the first child's pass can create the table, with that child as first
					' column plus rowid as primary key; later passes are no-ops.
					sql.ExecuteNonQuery("CREATE TABLE IF NOT EXISTS " & QuoteIdentifier(tbl_name) & "(" & QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name) &
										IIf(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name = "rowid", ", PRIMARY KEY (rowid))", ",'rowid', PRIMARY KEY (rowid))"))

					' Columns are declared as single-quoted names, so the stored schema text is
					' searched for 'name'; quotes are quadrupled because the LIKE literal escapes
					' the already-doubled schema text.
					If sql.CheckExistance("SELECT * FROM sqlite_master WHERE type='table'  AND tbl_name = " & QuoteLiteral(tbl_name) & " AND sql LIKE '%''" & xmldoc.ChildNodes(0).ChildNodes.Item(i).Name.Replace("'", "''''") & "''%'") = False Then
						sql.ExecuteNonQuery("ALTER TABLE " & QuoteIdentifier(tbl_name) & " ADD " & QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name))
					End If

					If Not String.IsNullOrEmpty(xmldoc.ChildNodes(0).ChildNodes.Item(i).InnerXml) Then
						ColString &= IIf(String.IsNullOrEmpty(ColString), QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name), "," & QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name))
						ValueString &= IIf(String.IsNullOrEmpty(ValueString), QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).InnerXml), "," & QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).InnerXml))
						SetString &= IIf(String.IsNullOrEmpty(SetString), "", ", ")
						SetString &= QuoteIdentifier(xmldoc.ChildNodes(0).ChildNodes.Item(i).Name) & " = " & QuoteLiteral(xmldoc.ChildNodes(0).ChildNodes.Item(i).InnerXml)
					End If
				Next

				If Not String.IsNullOrEmpty(tbl_name) And Not String.IsNullOrEmpty(ColString) And Not String.IsNullOrEmpty(ValueString) Then
					' Surrounding commas make this match a whole column entry rather than a
					' substring.
					If Not ("," & ColString & ",").Contains(",'rowid',") Then
						ColString &= ",'rowid'"
						ValueString &= "," & QuoteLiteral(xmldoc.ChildNodes(0).Attributes("rowid").Value)
						SetString &= ", " & QuoteIdentifier("rowid") & " = " & QuoteLiteral(xmldoc.ChildNodes(0).Attributes("rowid").Value)
					End If

					Dim rowIdAttr As XmlAttribute = xmldoc.ChildNodes(0).Attributes("rowid")
					' rowid comes from the root attribute, falling back to a child element of that
					' name.
					Dim rowIdValue As String = If(rowIdAttr IsNot Nothing, rowIdAttr.Value, xmldoc.ChildNodes(0).Item("rowid").InnerXml)
					If sql.CheckExistance("SELECT * FROM " & QuoteIdentifier(tbl_name) & " WHERE rowid = " & QuoteLiteral(rowIdValue)) Then

						sql.ExecuteNonQuery("UPDATE " & QuoteIdentifier(tbl_name) & " SET " & SetString & " WHERE rowid=" & QuoteLiteral(rowIdValue))
					Else
						' Used only when no row has this rowid.
						sql.ExecuteNonQuery("REPLACE INTO " & QuoteIdentifier(tbl_name) & "(" & ColString & ") VALUES (" & ValueString & ")")
					End If
				End If

			End If
		Loop
		Finally
		' Runs even when a line fails to parse, so the connection is released.
		sql.Close()
		End Try

		Return files
	End Function

	Private Shared Function QuoteIdentifier(name As String) As String
		Return """" & name.Replace("""", """""") & """"
	End Function

	Private Shared Function QuoteLiteral(value As String) As String
		' Doubles embedded quotes: O'Brien gives 'O''Brien'.
		Return "'" & value.Replace("'", "''") & "'"
	End Function

	''' <summary>
	''' Numeric text is normalised, "0042" giving 42; anything else becomes a quoted literal.
	''' </summary>
	Private Shared Function RowIdLiteral(value As String) As String
		Dim number As Long
		If Long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
			Return number.ToString(CultureInfo.InvariantCulture)
		End If
		Return QuoteLiteral(value)
	End Function

End Class
