' Renders the PDF documents for one order with PDFsharp: an order confirmation, a German or an
' English delivery note, a German or an English invoice, and a narrow receipt. Each is built from
' an order DataRow and a DataTable of positions and saved as AuftragsExPDFDir, a backslash, a
' prefix, the base name and ".pdf". SavePDF is the entry point: it picks the layout method from
' the document type and Vorlage, prefixes the name and collects the names written. It then opens
' the files and passes each to SendToPrinter, as the selectedProfile flags ask, rebuilding the
' same path. The layout methods share the font fields and the x positions xleft and col1 to col7.
' They draw top to bottom by advancing a running y value and give text that may wrap to
' Mehrzeiler, whose returned y is where the next element starts. A shared constructor installs the
' font resolver before any instance builds its XFont fields.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf
Imports PdfSharp.Fonts

Public Class PdfSharp
    ''' <summary>
    ''' The 9 pt regular font is used for the info block, the position rows and every line
    ''' Mehrzeiler draws. Mehrzeiler also measures with it, so its size decides where wrapped text
    ''' breaks and whether lines fit the fixed 11 and 14 point spacings used throughout.
    ''' </summary>
    Dim font As New XFont("Arial", 9, XFontStyleEx.Regular)
    Dim font10 As New XFont("Arial", 10, XFontStyleEx.Regular)
    Dim font8u As New XFont("Arial", 8, XFontStyleEx.Underline)
    Dim font8 As New XFont("Arial", 8, XFontStyleEx.Regular)
    Dim font8b As New XFont("Arial", 8, XFontStyleEx.Bold)
    Dim font11b As New XFont("Arial", 11, XFontStyleEx.Bold)
    Dim font12b As New XFont("Arial", 12, XFontStyleEx.Bold)
    ''' <summary>
    ''' The barcode font is used only for the order number wrapped in asterisks. Through the
    ''' resolver below it gets the same regular face as every other family.
    ''' </summary>
    Dim fontBarcode As New XFont("Code-39-25", 24, XFontStyleEx.Regular)

    ''' <summary>
    ''' PDFsharp's Core build brings no fonts: every family, "Arial" and the barcode font
    ''' "Code-39-25" alike, is served from Liberation Sans (Debian fonts-liberation, Arial's
    ''' metrics). Debian packages no Code-39 font, so the barcode prints as plain text.
    ''' </summary>
    Private Class LiberationFontResolver
        Implements IFontResolver
        ''' <summary>
        ''' The requested family name and the italic flag are ignored, and only the bold flag picks
        ''' a face. As a result the Arial fields and the barcode field all share the same metrics,
        ''' and italic requests come out upright.
        ''' </summary>
        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(bold, "LiberationSans-Bold", "LiberationSans-Regular"))
        End Function
        ''' <summary>
        ''' The face name is the one ResolveTypeface returned, so the path is the fixed directory
        ''' plus that name plus ".ttf". If the file is missing, File.ReadAllBytes throws an
        ''' IOException when PDFsharp asks for the face.
        ''' </summary>
        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/liberation/" & faceName & ".ttf")
        End Function
    End Class
    ''' <summary>
    ''' A shared constructor runs before the first instance is created, so the resolver is in place
    ''' before the instance field initializers above construct their XFont objects.
    ''' GlobalFontSettings is process-wide, so the resolver applies to all PDFsharp drawing in the
    ''' process.
    ''' </summary>
    Shared Sub New()
        GlobalFontSettings.FontResolver = New LiberationFontResolver
    End Sub

    ''' <summary>
    ''' The page layouts use points, with the origin at the top left and y growing downward. xInfo
    ''' is the x of the labels in the right-hand info block. Their values go into 100 point wide
    ''' rectangles at x 435, right-aligned so they end at x 535.
    ''' </summary>
    Dim xInfo As Double = 390
    ''' <summary>
    ''' xleft is the left margin for the sender, address, titles and text blocks. Horizontal rules
    ''' run from xleft to the page width minus xleft, so both margins match. SaveBon changes this
    ''' field temporarily, so it is instance state rather than a constant.
    ''' </summary>
    Dim xleft As Double = 57
    ''' <summary>
    ''' col1 to col5 are the x positions of Pos, Menge, Art.-Nr, Gewicht and Text in the position
    ''' table. When the weight column is hidden, Text moves to col4. col6 and col7 hold the unit and
    ''' total price and are drawn only by SavePDFRGInland.
    ''' </summary>
    Dim col1 As Double = 59
    Dim col2 As Double = 107
    Dim col3 As Double = 170
    Dim col4 As Double = 235
    Dim col5 As Double = 310
    Dim col6 As Double = 415
    Dim col7 As Double = 480
    ''' <summary>
    ''' The layout choice only matters for Lieferschein and Rechnung: Inland uses German labels and
    ''' profile-driven positions, while Ausland uses English labels at fixed positions. SavePDFAB
    ''' and SaveBon have a single layout.
    ''' </summary>
    Public Enum Vorlage
        Inland
        Ausland
    End Enum

    ''' <summary>
    ''' The filename parameter is a base name without directory or extension. Each branch prepends a
    ''' prefix, and every layout method saves under AuftragsExPDFDir with ".pdf" appended. If
    ''' Vorlage is omitted, the Inland layouts are used.
    ''' </summary>
    Public Sub SavePDF(ByVal AuftragsKennung As frmTransferImport.Type,
                       ByVal filename As String,
                       ByVal Absender As String,
                       ByVal ABNr As String,
                       ByVal orderrow As DataRow,
                       ByVal pos As DataTable,
                       Optional ByVal Vorlage As Vorlage = Vorlage.Inland)


        ' The list gets the prefixed base names of the files this call wrote. The opening and
        ' printing loops below turn each entry back into a full path.
        Dim dateien As New List(Of String)
        Select Case AuftragsKennung
            Case frmTransferImport.Type.Auftragsbestätigung
                ' The prefix is assigned back into filename, so the add after the Select records
                ' the same name the file was saved under. For example, base "4711" gives
                ' AB4711.pdf.
                filename = "AB" & filename
                SavePDFAB(filename, Absender, ABNr, orderrow, pos)

            Case frmTransferImport.Type.Lieferschein
                ' Both branches apply the same "LS" prefix, so the domestic and foreign delivery
                ' notes for one order share a file name and the later one overwrites the earlier.
                Select Case Vorlage
                    Case vorlage.Inland
                        filename = "LS" & filename
                        SavePDFLSInland(filename, Absender, ABNr, orderrow, pos)
                    Case vorlage.Ausland
                        filename = "LS" & filename
                        SavePDFLSAusland(filename, Absender, ABNr, orderrow, pos)
                End Select

            Case frmTransferImport.Type.Rechnung
                ' A Rechnung can yield two files. The receipt name is built inline and not stored
                ' in filename, so the invoice still gets "RG" plus the original base. With base
                ' "4711" and both flags on, the list holds Bon4711 and RG4711, in that order. With
                ' both flags off, nothing is written and nothing is opened or printed.
                If selectedProfile.createPDFRGBon Then
                    SaveBon("Bon" & filename, Absender, ABNr, orderrow, pos)
                    dateien.Add("Bon" & filename)
                End If
                If selectedProfile.createPDFRG Then
                    Select Case Vorlage
                        Case vorlage.Inland
                            filename = "RG" & filename
                            SavePDFRGInland(filename, Absender, ABNr, orderrow, pos)
                        Case vorlage.Ausland
                            filename = "RG" & filename
                            SavePDFRGAusland(filename, Absender, ABNr, orderrow, pos)
                    End Select
                    ' Adding the name inside the flag check keeps the list equal to the files
                    ' actually written for an invoice.
                    dateien.Add(filename)
                End If

        End Select
        ' Rechnung is excluded because its branch already added its own names. Every other type
        ' contributes exactly the one prefixed name after the Select.
        If AuftragsKennung <> frmTransferImport.Type.Rechnung Then dateien.Add(filename)
        If selectedProfile.DocumentAutoopen Then
            ' Each file written by the branches above is opened by its own path.
            ' Process.Start opens it with the program registered for .pdf files.
            For Each f As String In dateien
                ' This path expression must stay identical to the doc.Save expression in the
                ' layout methods. If they differ, the viewer is started on a file that was never
                ' written.
                System.Diagnostics.Process.Start(selectedProfile.AuftragsExPDFDir & "\" & f & ".pdf")
            Next
        End If

        ' Drucken

        If selectedProfile.PrintAuto Then
            ' Printing runs after opening, on the same paths.
            For Each f As String In dateien
                ' Each call waits about ten seconds for the external program before returning, so
                ' several files print strictly one after another and SavePDF blocks the caller
                ' meanwhile.
                SendToPrinter(selectedProfile.AuftragsExPDFDir & "\" & f & ".pdf")
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sends one finished PDF to the configured printer by starting an external program, then waits
    ''' for it and closes it again. The printer name comes from selectedProfile.Printer. The
    ''' profile's reader path decides between a direct command line and the shell's PrintTo verb.
    ''' </summary>
    Private Sub SendToPrinter(ByVal file2print As String)
        ' The caller already checks PrintAuto, but this guard makes the setting hold for any
        ' direct call as well.
        If Not selectedProfile.PrintAuto Then Exit Sub

        Dim info As New ProcessStartInfo
        If Not String.IsNullOrEmpty(selectedProfile.Adobereaderpath) Then
            ' Only a configured path containing AcroRd32.exe is started directly. The arguments
            ' are /t, the file and the printer, each in double quotes so names with spaces stay
            ' single arguments.
            If selectedProfile.Adobereaderpath.Contains("AcroRd32.exe") Then

                info.FileName = selectedProfile.Adobereaderpath
                info.Arguments = " /t """ & file2print & """ """ & selectedProfile.Printer & """"
            Else
                ' Any other configured program path is not used. The file itself is started with
                ' the PrintTo verb, so the program registered for .pdf files receives the quoted
                ' printer name.
                info.Verb = "PrintTo"
                info.FileName = file2print
                info.Arguments = """" & selectedProfile.Printer & """"
            End If
        Else
            ' With no reader path configured, printing takes the same PrintTo route as the branch
            ' above.
            info.Verb = "PrintTo"
            info.FileName = file2print
            info.Arguments = """" & selectedProfile.Printer & """"
        End If

        info.CreateNoWindow = True
        info.WindowStyle = ProcessWindowStyle.Normal
        Dim p As New Process()
        p.StartInfo = info
        ' A failed start is reported with a message. Errors in the next two blocks are swallowed.
        ' If the start fails, the later calls on the unstarted process throw and are caught too, so
        ' the method returns without printing.
        Try
            p.Start()
        Catch ex As Exception
            MsgBox("Dokument kann nicht gedruckt werden: " & ex.Message, MsgBoxStyle.Critical, "Fehler")
        End Try

        Try

            ' WaitForInputIdle waits until the started program can take input. For a program
            ' without a graphical interface it throws, and the ten-second pause is skipped.
            p.WaitForInputIdle()
            ' The fixed ten-second pause is the only time the program gets to send the job before
            ' the code below asks it to close.
            System.Threading.Thread.Sleep(10000)
        Catch ex As Exception

        End Try

        Try
            ' CloseMainWindow returns False when the program has no main window or the close
            ' request could not be sent. In that case the process is killed outright.
            If p.CloseMainWindow = False Then
                p.Kill()
            End If
        Catch ex As Exception

        End Try
        ' Dispose only releases the Process object; it does not end the started program.
        p.Dispose()

    End Sub

    ''' <summary>
    ''' Loads the file at path, draws it at x 8, y 0 in its natural size, then disposes it and
    ''' returns the disposed object, which no caller uses. Callers invoke this first on each page so
    ''' everything drawn afterwards lies on top of the template. Load errors propagate; each caller
    ''' catches them, shows a message and continues the document without a template.
    ''' </summary>
    Private Function DrawFormXObject(ByRef gfx As XGraphics, ByVal path As String) As XImage
        Dim img As XImage = XImage.FromFile(path)
        gfx.DrawImage(img, 8, 0)
        img.Dispose()
        Return img
    End Function

    ''' <summary>
    ''' Draws a single-page receipt 80 mm wide, listing each position's description and gross amount
    ''' followed by the total, VAT and net figures from orderrow. The page height is computed in
    ''' advance from the position count, so no paging is needed.
    ''' </summary>
    Public Sub SaveBon(ByVal filename As String,
                           ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        ' All drawing below goes through the shared xleft field, so it is narrowed to 10 points
        ' for the small page and put back at the end. Later layouts on this instance rely on that
        ' restore to get their 57 point margin back.
        Dim xleftAlt As Double = xleft
        xleft = 10
        ' lineUp is the 11 point line step. It drives both the vertical advance and the page
        ' height computed below.
        Dim lineUp As Double = 11
        Dim gewicht As Double
        Dim Ypos As Double
        Dim doc As New PdfDocument

        ' The title in the PDF metadata depends only on whether SpecialCode contains "1028". The
        ' printed heading below is "Rechnung Nr." in both cases.
        If selectedProfile.SpecialCode.Contains("1028") Then
            doc.Info.Title = "Kommissionierauftrag " & filename
        Else
            doc.Info.Title = "Lieferschein " & filename
        End If


        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next


        ' Create an empty page    
        Ypos = selectedProfile.PDFStartposition
        Dim page = doc.AddPage()
        page.Width = XUnit.FromMillimeter(80)
        ' The height is 88 mm, about 249.4 points, plus 11 points per position. For three
        ' positions that gives 249.4 + 33 = 282.4 points. The width of 80 mm is about 226.8
        ' points.
        page.Height = XUnit.FromMillimeter(8 * lineUp).Point + pos.Rows.Count * lineUp
        ' Get an XGraphics object for drawing    
        Dim gfx = XGraphics.FromPdfPage(page)


        ' The template is drawn before any text, so the receipt text lies over it. A failure only
        ' shows a message and the receipt is still produced.
        If selectedProfile.pdfVorlageVerwenden Then
            Try
                DrawFormXObject(gfx, selectedProfile.pdfVorlage)
            Catch ex As Exception
                MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
            End Try
        End If


        Dim textFormatter As New XTextFormatter(gfx)
        Dim rect As XRect

        If Not selectedProfile.PDFAbsenderAusblenden Then
            ' The sender string is broken at each ", " into one line per part. A part is bold when
            ' Absender starts with it, which is always true of the first part. For example,
            ' "Firma, Weg 1, 12345 Ort" gives a bold "Firma" and two regular lines.
            Dim sp() As String = Split(Absender, ", ")
            For Each s As String In sp
                If Absender.StartsWith(s) Then
                    gfx.DrawString(s, font8b, XBrushes.Black, xleft, Ypos)
                Else
                    gfx.DrawString(s, font8, XBrushes.Black, xleft, Ypos)

                End If
                ' Each sender part takes one lineUp, so a longer sender pushes everything below it
                ' down without changing the precomputed page height.
                Ypos += lineUp
            Next

        End If


        Ypos += lineUp
        ' The printed timestamp is the moment the receipt is rendered, not a date taken from the
        ' order.
        gfx.DrawString(Now.ToString("dd.MM.yyyy HH:mm"), font8, XBrushes.Black, xleft, Ypos)

        Ypos += lineUp
        Ypos += lineUp

        ' Two line steps precede this heading, one after the date and one as a gap, so the invoice
        ' number stands apart from the sender block.
        gfx.DrawString("Rechnung Nr.: " & orderrow("AuftragsNr"), font8b, XBrushes.Black, xleft, Ypos)
        Ypos += lineUp

        Ypos += lineUp


        ' Bearbeiter is concatenated as-is; an empty field leaves the sentence ending after "Sie".
        gfx.DrawString("Es bediente Sie " & orderrow("Bearbeiter"), font8, XBrushes.Black, xleft, Ypos)
        Ypos += lineUp

        Ypos += lineUp

        ' XTextFormatter places text from the top of its rectangle, while gfx.DrawString puts its
        ' baseline at the given y. Lifting the rectangle by lineUp, minus 4, makes the header text
        ' sit on roughly the same baseline as Ypos. The left column is 0.7 of the page width minus
        ' the margin, about 148.7 points wide.
        rect = New XRect(xleft, Ypos + 4 - lineUp, page.Width.Point * 0.7 - xleft, lineUp)
        textFormatter.Alignment = XParagraphAlignment.Left
        textFormatter.DrawString("Artikel", font8, XBrushes.Black, rect, XStringFormats.TopLeft)

        ' The Betrag rectangle starts at 0.7275 of the width, about 165.0, and is 0.2725 of the
        ' width minus xleft, about 51.8, wide. Its right edge is therefore the page width minus
        ' xleft, about 216.8. The amount rectangles below start at 0.715 of the width with a
        ' matching width, ending at the same edge, so right-aligned header and amounts line up.
        rect = New XRect(page.Width.Point - page.Width.Point * 0.2725, Ypos + 4 - lineUp, page.Width.Point - page.Width.Point * 0.7275 - xleft, lineUp)
        textFormatter.Alignment = XParagraphAlignment.Right
        textFormatter.DrawString("Betrag", font8, XBrushes.Black, rect, XStringFormats.TopLeft)

        Ypos += lineUp * 0.5
        ' The rule sits half a line below the header row. The following 1.5 line step puts the
        ' first position's band two lines below the header baseline.
        gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)
        Ypos += lineUp * 1.5
        Dim Wert As String
        For i = 0 To pos.Rows.Count - 1

            ' The Ypos advance is inside the Try, so a row whose drawing throws leaves Ypos
            ' unchanged and the next row is drawn in the same band.
            Try
                ' Both rectangles of a row start one lineUp above Ypos, the same lift as the
                ' header, so description and amount share one text band.
                rect = New XRect(xleft, Ypos - lineUp, page.Width.Point * 0.7 - xleft, lineUp)
                textFormatter.Alignment = XParagraphAlignment.Left
                textFormatter.DrawString(pos.Rows(i)("Artikel_Bezeichnung"), font8, XBrushes.Black, rect, XStringFormats.TopLeft)

                rect = New XRect(page.Width.Point - page.Width.Point * 0.285, Ypos - lineUp, page.Width.Point - page.Width.Point * 0.715 - xleft, lineUp)
                ' The pattern adds digit grouping, two decimals and a trailing euro sign, with
                ' separators taken from the current culture. Under a German culture, 1234.5
                ' becomes "1.234,50€".
                Wert = Format(pos.Rows(i)("Summen_brutto"), "##,##0.00€")
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(Wert, font8, XBrushes.Black, rect, XStringFormats.TopLeft)
                Ypos += lineUp

            Catch ex As Exception

            End Try

        Next


        ' Ypos has already moved one line past the last position, so the rule is drawn back at
        ' that position's band, 1.1 points lower to clear its descenders.
        gfx.DrawLine(XPens.Black, xleft, Ypos - lineUp + 1.1, page.Width.Point - xleft, Ypos - lineUp + 1.1)

        Ypos += lineUp
        rect = New XRect(xleft, Ypos - lineUp, page.Width.Point * 0.7 - xleft, lineUp)
        textFormatter.Alignment = XParagraphAlignment.Left
        textFormatter.DrawString("SUMME EUR", font8b, XBrushes.Black, rect, XStringFormats.TopLeft)


        rect = New XRect(page.Width.Point - page.Width.Point * 0.285, Ypos - lineUp, page.Width.Point - page.Width.Point * 0.715 - xleft, lineUp)
        ' The total printed is Summen_gesamt from the order row; it is not summed from the
        ' positions drawn above.
        Wert = Format(orderrow("Summen_gesamt"), "##,##0.00€")
        textFormatter.Alignment = XParagraphAlignment.Right
        textFormatter.DrawString(Wert, font8b, XBrushes.Black, rect, XStringFormats.TopLeft)



        Ypos += lineUp

        Ypos += lineUp
        rect = New XRect(xleft, Ypos - lineUp, page.Width.Point * 0.7 - xleft, lineUp)
        textFormatter.Alignment = XParagraphAlignment.Left
        ' The label always reads 19,0%. The amount beside it is Summen_ust_gesamt from the order
        ' row and is not computed from that rate.
        textFormatter.DrawString("MwSt 19,0%", font8, XBrushes.Black, rect, XStringFormats.TopLeft)
        rect = New XRect(page.Width.Point - page.Width.Point * 0.285, Ypos - lineUp, page.Width.Point - page.Width.Point * 0.715 - xleft, lineUp)
        Wert = Format(orderrow("Summen_ust_gesamt"), "##,##0.00€")
        textFormatter.Alignment = XParagraphAlignment.Right
        textFormatter.DrawString(Wert, font8, XBrushes.Black, rect, XStringFormats.TopLeft)


        Ypos += lineUp
        rect = New XRect(xleft, Ypos - lineUp, page.Width.Point * 0.7 - xleft, lineUp)
        textFormatter.Alignment = XParagraphAlignment.Left
        textFormatter.DrawString("Nettobetrag", font8, XBrushes.Black, rect, XStringFormats.TopLeft)
        rect = New XRect(page.Width.Point - page.Width.Point * 0.285, Ypos - lineUp, page.Width.Point - page.Width.Point * 0.715 - xleft, lineUp)
        ' The net amount is the two net fields of the order row added together, then formatted
        ' like the other amounts.
        Wert = Format(orderrow("Summen_netto_haupt") + orderrow("Summen_netto_neben"), "##,##0.00€")
        textFormatter.Alignment = XParagraphAlignment.Right
        textFormatter.DrawString(Wert, font8, XBrushes.Black, rect, XStringFormats.TopLeft)


        Ypos += lineUp

        Ypos += lineUp

        ' This closing line is the last element, and it normally falls inside the fixed 88 mm part
        ' of the computed page height.
        gfx.DrawString("Vielen Dank", font8, XBrushes.Black, xleft, Ypos)


        ' The save path matches the one SavePDF rebuilds for opening and printing the receipt.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")
        ' Restoring xleft here is required because the field is shared with the full-page layouts
        ' of this instance.
        xleft = xleftAlt

    End Sub

    ''' <summary>
    ''' Builds a multi-page order confirmation. Each pass of the Do loop creates a page with
    ''' template, sender, address, info block, optional barcode, heading, head text and column
    ''' header, then fills positions starting at posindex until a row ends below y 730. After the
    ''' last page the weight, delivery method, footer text and signature follow, moving to a new
    ''' page when too little room is left.
    ''' </summary>
    Public Sub SavePDFAB(ByVal filename As String, ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        ' Ypos is an Integer, so every vertical position here is a whole point, as are
        ' Mehrzeiler's parameters and result.
        Dim Ypos, infoRowY As Integer
        Dim doc As New PdfDocument

        ' The SpecialCode "1028" check switches both the metadata title here and the printed
        ' heading further down.
        If selectedProfile.SpecialCode.Contains("1028") Then
            doc.Info.Title = "Kommissionierauftrag " & filename
        Else
            doc.Info.Title = "Auftragsbestätigung " & filename
        End If
        Dim page As PdfPage
        Dim gfx As XGraphics
        Dim textFormatter As XTextFormatter
        Dim rect As XRect
        Dim gewicht As Double
        ' The net weight is the sum of kg per unit times quantity over all positions. For example,
        ' rows of 0.5 kg by 4 and 1.2 kg by 10 give 2 + 12 = 14 kg. It is summed once, before
        ' paging, and printed only in the footer.
        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next

        ' posindex is the index of the next position still to draw, and it carries over from one
        ' page to the next. With zero positions the post-tested Do loop still makes one page with
        ' the full header and an empty table.
        Dim posindex As Integer = 0


        Do

            ' Each page starts again at the profile's start position, so the header repeats at the
            ' same place on every page.
            Ypos = selectedProfile.PDFStartposition
            page = doc.AddPage()

            ' Get an XGraphics object for drawing    
            gfx = XGraphics.FromPdfPage(page)
            ' The template is redrawn on every page created by the loop, but not on an extra page
            ' added for the footer.
            If selectedProfile.pdfVorlageVerwenden Then
                Try
                    DrawFormXObject(gfx, selectedProfile.pdfVorlage)

                Catch ex As Exception
                    MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
                End Try
            End If

            ' A new XTextFormatter is made for each page because it is bound to that page's
            ' XGraphics.
            textFormatter = New XTextFormatter(gfx)
            If Not selectedProfile.PDFAbsenderAusblenden Then
                ' The sender is drawn as one underlined 8 point line, not split as on the receipt,
                ' and the 15 point step leaves a gap before the address.
                gfx.DrawString(Absender, font8u, XBrushes.Black, xleft, Ypos)
                Ypos += 15
            End If


            ' Each address line is drawn only when its first field is non-empty. The second field
            ' of a pair, such as Name, HausNr or Ort, appears only together with its first, and
            ' every drawn line moves down 12 points.
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Firma")) Then
                gfx.DrawString(orderrow("Anschrift_Firma"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Vorname")) Then
                gfx.DrawString(orderrow("Anschrift_Vorname") & " " & orderrow("Anschrift_Name"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Strasse")) Then
                gfx.DrawString(orderrow("Anschrift_Strasse") & " " & orderrow("Anschrift_HausNr"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Plz")) Then
                gfx.DrawString(orderrow("Anschrift_Plz") & " " & orderrow("Anschrift_Ort"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            ' The country line gets an extra 3 points of space above it to set it off from the
            ' rest of the address.
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Land")) Then
                Ypos += 3
                gfx.DrawString(orderrow("Anschrift_Land"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If


            ' infoRowY starts at 2 and steps by 10. Each label's baseline is the start position
            ' plus infoRowY plus 8, and its value rectangle's top is the start position plus
            ' infoRowY. With a start of 100, Seite is at baseline 110 with its rectangle top at
            ' 102, and Kunden Nr. is at 120 and 112.
            infoRowY = 2
            gfx.DrawString("Seite:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            ' The page has just been added, so doc.PageCount equals this page's 1-based number at
            ' this point.
            textFormatter.DrawString(doc.PageCount, font, XBrushes.Black, rect, XStringFormats.TopLeft)

            infoRowY += 10
            gfx.DrawString("Kunden Nr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("KundenNr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            infoRowY += 10
            gfx.DrawString("Bearbeiter:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            ' The label is always drawn, but the value only when the field is non-empty; this
            ' applies the same way to the USt-IdNr. row.
            If Not String.IsNullOrEmpty(orderrow("Bearbeiter")) Then
                rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Bearbeiter"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            infoRowY += 10
            gfx.DrawString("USt-IdNr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            If Not String.IsNullOrEmpty(orderrow("Kontierung_EG_ID_Nr")) Then

                rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Kontierung_EG_ID_Nr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            infoRowY += 10
            gfx.DrawString("Lieferdatum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("tsLieferTermin"), font, XBrushes.Black, rect, XStringFormats.TopLeft)


            infoRowY += 10
            gfx.DrawString("Datum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + infoRowY + 8)
            rect = New XRect(435, selectedProfile.PDFStartposition + infoRowY, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("Datum_erfassung"), font, XBrushes.Black, rect, XStringFormats.TopLeft)


            infoRowY += 10

            ' The order number is wrapped in asterisks, the start and stop character of Code 39.
            ' It is drawn 40 points below the end of the address block, so it moves up or down
            ' with the number of address lines.
            If selectedProfile.pdfBelegBarcode Then

                ' Barcode
                rect = New XRect(xleft, Ypos + 40, 100, 1)
                gfx.DrawString("*" & orderrow("AuftragsNr") & "*", fontBarcode, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If


            If selectedProfile.SpecialCode.Contains("1028") Then
                gfx.DrawString("Kommisionierauftrag " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, Ypos + 80)
            Else
                ' The heading sits 80 points below the address block and the head text 100 points
                ' below it, both following the address length the same way the barcode does.
                gfx.DrawString("Auftragsbestätigung Nr. " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, Ypos + 80)
            End If

            ' Kundenkopftext
            ' ACHTUNG kommt bei jedem durchgang hier hin
            Ypos = Mehrzeiler(gfx, xleft, Ypos + 100, 11, orderrow("Texte_Kopftext"), 400) + 2


            ' Mehrzeiler returned the y after the head text plus 2; with no head text it returns
            ' its start unchanged, so this rule lands 102 points below the address block.
            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

            ' Column labels have their baseline 12 points under the first rule and the second rule
            ' is at 23. The 21 point step then means the first row's baseline, after its own +14,
            ' falls 35 points under the first rule.
            gfx.DrawString("Pos", font10, XBrushes.Black, col1, Ypos + 12)

            gfx.DrawString("Menge", font10, XBrushes.Black, col2, Ypos + 12)
            gfx.DrawString("Art.-Nr", font10, XBrushes.Black, col3, Ypos + 12)
            If selectedProfile.pdfSpalteGewichtausblenden Then
                gfx.DrawString("Text", font10, XBrushes.Black, col4, Ypos + 12)
            Else
                ' With the weight column shown, the text column starts at col5 and wraps at 230
                ' points. With it hidden, the text moves to col4 and wraps at 300, as in the rows
                ' below.
                gfx.DrawString("Gewicht", font10, XBrushes.Black, col4, Ypos + 12)
                gfx.DrawString("Text", font10, XBrushes.Black, col5, Ypos + 12)
            End If
            gfx.DrawLine(XPens.Black, xleft, Ypos + 23, page.Width.Point - xleft, Ypos + 23)
            Ypos += 21


            ' i counts across all positions, so numbering continues on later pages instead of
            ' restarting at 1.
            For i = posindex To pos.Rows.Count - 1
                ' Mehrzeiler leaves y one line step below a row's last text line, and this adds 14
                ' more. For example, a row at baseline 400 with one line of text returns 411, and
                ' the next row is drawn at 425.
                Ypos += 14
                gfx.DrawString((i + 1), font, XBrushes.Black, col1, Ypos)
                ' Positions with PosTyp 2 show no quantity or unit; every other type shows both.
                If pos.Rows(i)("PosTyp") <> 2 Then
                    gfx.DrawString(pos.Rows(i)("Artikel_Menge") & " " & pos.Rows(i)("Artikel_Einheit"), font, XBrushes.Black, col2, Ypos)
                End If
                ' If drawing the article number throws, the cell stays blank and the rest of the
                ' row is still drawn.
                Try
                    gfx.DrawString(pos.Rows(i)("ArtikelNr"), font, XBrushes.Black, col3, Ypos)
                Catch ex As Exception

                End Try

                If selectedProfile.pdfSpalteGewichtausblenden Then
                    ' Description and position text are joined with a line break so the position
                    ' text starts on its own line. When the position text is empty, Mehrzeiler's
                    ' Trim removes the trailing break and no blank line follows.
                    Ypos = Mehrzeiler(gfx, col4, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 300)
                Else
                    ' The weight column shows the per-unit weight as stored, not the quantity
                    ' times weight that makes up the total.
                    gfx.DrawString(pos.Rows(i)("Artikel_kg_Einheit"), font, XBrushes.Black, col4, Ypos)
                    Ypos = Mehrzeiler(gfx, col5, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 230)
                End If
                ' posindex is updated before the break test, so a new page starts with the
                ' following position and no row is drawn twice.
                posindex = i + 1

                ' The test runs after a row is complete, so a row that starts above 730 is
                ' finished on the same page however far its text runs. After Exit For the Do
                ' condition still sees rows left and opens the next page.
                If (Ypos > 600) And (posindex = pos.Rows.Count) OrElse (Ypos > 730) Then Exit For
            Next
        Loop While posindex <> pos.Rows.Count

        Ypos += 5
        ' The closing rule sits 5 points below the last row's returned y, on the last page of
        ' positions.
        gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

        ' A last position ending below 600 leaves no room for the footer, which then starts on a
        ' new page.
        If Ypos > 605 AndAlso (selectedProfile.pdfFußtxt OrElse selectedProfile.pdfUnterschrift) Then
            ' The added page gets neither the template nor the header, and it starts at the
            ' profile's start position.
            page = doc.AddPage()
            gfx = XGraphics.FromPdfPage(page)
            Ypos = selectedProfile.PDFStartposition
        End If
        ' This 20 point gap and each footer item's own 20 point step stack, so the first footer
        ' item lands 40 points below the closing rule or the new page's start.
        Ypos += 20

        If posindex >= pos.Rows.Count - 1 Then
            If selectedProfile.pdfSummengewicht Then
                Ypos += 20
                ' The weight is concatenated with default number formatting in the current
                ' culture, so 14.5 is printed as "14,5" under a German culture, with no fixed
                ' number of decimals.
                gfx.DrawString("Das Nettogewicht beträgt " & gewicht & " kg.", font, XBrushes.Black, xleft, Ypos)
            End If

            If selectedProfile.pdfLieferart Then
                Ypos += 20
                ' Each footer item is added only when its profile flag is set, and every item
                ' moves y down before drawing, so skipped items leave no gap.
                gfx.DrawString(orderrow("Konditionen_Lieferart"), font, XBrushes.Black, xleft, Ypos)
            End If

            ' The footer text wraps at 400 points like the head text, and its returned y becomes
            ' the start for the signature block.
            If selectedProfile.pdfFußtxt Then
                Ypos += 20
                ' Kundenfußtext
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, orderrow("Texte_Fusstext"), 400)
            End If

            If selectedProfile.pdfUnterschrift Then
                Ypos += 20
                ' The text splits into seven lines: the greeting, four empty lines, the
                ' underscores and today's date. Mehrzeiler draws each empty line as a blank line,
                ' leaving 44 points of space for a handwritten signature above the rule.
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, "Ware dankend erhalten" & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & "_________________________________" & vbNewLine & Now.ToString("dd.MM.yyyy"), 400)
            End If
        End If


        ' The save path matches the one SavePDF rebuilds for this "AB" file.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")

    End Sub


    ''' <summary>
    ''' Same paging, row layout and footer as SavePDFAB, but with a fixed Lieferschein title and
    ''' heading. The info block uses literal offsets and adds a row for the confirmation number
    ''' passed in as ABNr.
    ''' </summary>
    Public Sub SavePDFLSInland(ByVal filename As String, ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        Dim Ypos As Integer
        Dim doc As New PdfDocument

        doc.Info.Title = "Lieferschein " & filename
        Dim page As PdfPage
        Dim gfx As XGraphics
        Dim textFormatter As XTextFormatter
        Dim rect As XRect
        Dim gewicht As Double = 0
        ' The total weight is summed over all positions before paging, exactly as in SavePDFAB.
        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next

        ' posindex carries the next position across pages; a table with zero positions still
        ' yields one page.
        Dim posindex As Integer = 0


        Do

            ' Each loop pass begins a fresh page at the profile's start position, so every page
            ' repeats the full header.
            Ypos = selectedProfile.PDFStartposition
            page = doc.AddPage()

            ' Get an XGraphics object for drawing    
            gfx = XGraphics.FromPdfPage(page)
            If selectedProfile.pdfVorlageVerwenden Then
                Try
                    DrawFormXObject(gfx, selectedProfile.pdfVorlage)

                Catch ex As Exception
                    MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
                End Try
            End If


            textFormatter = New XTextFormatter(gfx)

            ' The sender line can be hidden by profile, in which case the address moves up by 15
            ' points.
            If Not selectedProfile.PDFAbsenderAusblenden Then
                gfx.DrawString(Absender, font8u, XBrushes.Black, xleft, Ypos)
                Ypos += 15
            End If

            ' Address lines follow the same rules as in SavePDFAB: fields are skipped when empty,
            ' lines are 12 points apart, and the country gets 3 points more.
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Firma")) Then
                gfx.DrawString(orderrow("Anschrift_Firma"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Vorname")) Then
                gfx.DrawString(orderrow("Anschrift_Vorname") & " " & orderrow("Anschrift_Name"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Strasse")) Then
                gfx.DrawString(orderrow("Anschrift_Strasse") & " " & orderrow("Anschrift_HausNr"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Plz")) Then
                gfx.DrawString(orderrow("Anschrift_Plz") & " " & orderrow("Anschrift_Ort"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            If Not String.IsNullOrEmpty(orderrow("Anschrift_Land")) Then
                Ypos += 3
                gfx.DrawString(orderrow("Anschrift_Land"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If


            ' The labels sit at the start position plus 10, 20 and so on up to 70, one row per 10
            ' points, with each value rectangle's top 8 points above its label's baseline. That is
            ' the same geometry as SavePDFAB, written as literals.
            gfx.DrawString("Seite:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 10)
            rect = New XRect(435, selectedProfile.PDFStartposition + 2, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            ' doc.PageCount is read right after AddPage, so it is this page's number.
            textFormatter.DrawString(doc.PageCount, font, XBrushes.Black, rect, XStringFormats.TopLeft)

            gfx.DrawString("Kunden Nr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 20)
            rect = New XRect(435, selectedProfile.PDFStartposition + 12, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("KundenNr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            ' The Bearbeiter label always prints; its value is skipped when empty.
            gfx.DrawString("Bearbeiter:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 30)
            If Not String.IsNullOrEmpty(orderrow("Bearbeiter")) Then
                rect = New XRect(435, selectedProfile.PDFStartposition + 22, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Bearbeiter"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            ' The long label reaches further right, so the value rectangle starts at x 500 and is
            ' only 35 points wide; it still ends at x 535 like the others. The number comes from
            ' the ABNr argument, not from orderrow, and is omitted when empty.
            gfx.DrawString("Zu Auftragsbestätigung Nr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 40)
            If Not String.IsNullOrEmpty(ABNr) Then
                rect = New XRect(500, selectedProfile.PDFStartposition + 32, 35, 10)

                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(ABNr, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            ' The VAT id value prints only when Kontierung_EG_ID_Nr is non-empty.
            gfx.DrawString("USt-IdNr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 50)
            If Not String.IsNullOrEmpty(orderrow("Kontierung_EG_ID_Nr")) Then

                rect = New XRect(435, selectedProfile.PDFStartposition + 42, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Kontierung_EG_ID_Nr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            ' Delivery date and entry date are passed to the formatter as stored in the row,
            ' without explicit formatting.
            gfx.DrawString("Lieferdatum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 60)
            rect = New XRect(435, selectedProfile.PDFStartposition + 52, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("tsLieferTermin"), font, XBrushes.Black, rect, XStringFormats.TopLeft)


            gfx.DrawString("Datum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 70)
            rect = New XRect(435, selectedProfile.PDFStartposition + 62, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("Datum_erfassung"), font, XBrushes.Black, rect, XStringFormats.TopLeft)


            If selectedProfile.pdfBelegBarcode Then
                ' Barcode
                rect = New XRect(xleft, Ypos + 40, 100, 1)
                ' As in SavePDFAB, the barcode and the heading below are placed relative to the
                ' end of the address block.
                gfx.DrawString("*" & orderrow("AuftragsNr") & "*", fontBarcode, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If


            gfx.DrawString("Lieferschein Nr. " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, Ypos + 80)

            ' Kundenkopftext
            ' ACHTUNG kommt bei jedem durchgang hier hin
            Ypos = Mehrzeiler(gfx, xleft, Ypos + 100, 11, orderrow("Texte_Kopftext"), 400) + 2


            ' The column header is redrawn under the head text on every page.
            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

            gfx.DrawString("Pos", font10, XBrushes.Black, col1, Ypos + 12)

            gfx.DrawString("Menge", font10, XBrushes.Black, col2, Ypos + 12)
            gfx.DrawString("Art.-Nr", font10, XBrushes.Black, col3, Ypos + 12)
            If selectedProfile.pdfSpalteGewichtausblenden Then
                gfx.DrawString("Text", font10, XBrushes.Black, col4, Ypos + 12)
            Else
                gfx.DrawString("Gewicht", font10, XBrushes.Black, col4, Ypos + 12)
                gfx.DrawString("Text", font10, XBrushes.Black, col5, Ypos + 12)
            End If
            ' The second rule sits 23 points under the first, and the following 21 point step
            ' positions the first row.
            gfx.DrawLine(XPens.Black, xleft, Ypos + 23, page.Width.Point - xleft, Ypos + 23)
            Ypos += 21


            For i = posindex To pos.Rows.Count - 1

                ' Each row starts 14 points below the y returned for the previous row's text.
                Ypos += 14
                gfx.DrawString((i + 1), font, XBrushes.Black, col1, Ypos)
                ' PosTyp 2 rows skip the quantity cell here too.
                If pos.Rows(i)("PosTyp") <> 2 Then
                    gfx.DrawString(pos.Rows(i)("Artikel_Menge") & " " & pos.Rows(i)("Artikel_Einheit"), font, XBrushes.Black, col2, Ypos)
                End If

                Try
                    gfx.DrawString(pos.Rows(i)("ArtikelNr"), font, XBrushes.Black, col3, Ypos)
                Catch ex As Exception

                End Try

                If selectedProfile.pdfSpalteGewichtausblenden Then
                    ' With the weight column hidden, the text column starts at col4 with a 300
                    ' point wrap width.
                    Ypos = Mehrzeiler(gfx, col4, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 300)
                Else
                    gfx.DrawString(pos.Rows(i)("Artikel_kg_Einheit"), font, XBrushes.Black, col4, Ypos)
                    Ypos = Mehrzeiler(gfx, col5, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 230)
                End If
                ' The next page resumes at the row after this one.
                posindex = i + 1

                ' A page ends after the first row whose text finishes below y 730.
                If (Ypos > 600) And (posindex = pos.Rows.Count) OrElse (Ypos > 730) Then Exit For
            Next
        Loop While posindex <> pos.Rows.Count

        ' The closing rule is drawn 5 points below the last row on the final page of positions.
        Ypos += 5
        gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

        ' If the table ends below 605 and a footer text or signature is enabled, a blank page
        ' without template or header is added for the footer.
        If Ypos > 605 AndAlso (selectedProfile.pdfFußtxt OrElse selectedProfile.pdfUnterschrift) Then
            page = doc.AddPage()
            gfx = XGraphics.FromPdfPage(page)
            Ypos = selectedProfile.PDFStartposition
        End If
        ' The footer items below each add 20 points more, so the first one starts 40 points below
        ' the rule.
        Ypos += 20

        If posindex >= pos.Rows.Count - 1 Then
            If selectedProfile.pdfSummengewicht Then
                Ypos += 20
                gfx.DrawString("Das Nettogewicht beträgt " & gewicht & " kg.", font, XBrushes.Black, xleft, Ypos)
            End If

            If selectedProfile.pdfLieferart Then
                Ypos += 20
                gfx.DrawString(orderrow("Konditionen_Lieferart"), font, XBrushes.Black, xleft, Ypos)
            End If

            ' Only the flags set in the profile produce footer items, each placed 20 points below
            ' the previous one.
            If selectedProfile.pdfFußtxt Then
                Ypos += 20
                ' Kundenfußtext
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, orderrow("Texte_Fusstext"), 400)
            End If


            ' The signature block is seven lines including four blank ones, dated with today's
            ' date.
            If selectedProfile.pdfUnterschrift Then
                Ypos += 20
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, "Ware dankend erhalten" & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & "_________________________________" & vbNewLine & Now.ToString("dd.MM.yyyy"), 400)
            End If
        End If


        ' The save path matches the one SavePDF rebuilds for this "LS" file.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")

    End Sub


    ''' <summary>
    ''' Renders the foreign delivery note with English labels. Unlike the domestic layouts, it
    ''' places the header block at fixed y positions, always prints the sender, and reads the tax
    ''' number and company VAT id from lc.GetValue. It draws its footer inside the page loop on the
    ''' last page only, with no extra footer page.
    ''' </summary>
    Public Sub SavePDFLSAusland(ByVal filename As String, ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        Dim Ypos As Integer
        Dim doc As New PdfDocument

        ' The total weight is summed once here and printed only in the footer on the last page.
        doc.Info.Title = "Lieferschein " & filename
        Dim gewicht As Double
        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next

        Dim posindex As Integer = 0


        ' Each pass creates one page; page, gfx, textFormatter and rect are declared inside the
        ' loop, so they are fresh for every page.
        Do

            ' The start is fixed at 130 rather than taken from the profile. Only the address block
            ' follows this running y; the info block, barcode, heading and head text below use
            ' absolute y values.
            Ypos = 130
            Dim page = doc.AddPage()

            ' Get an XGraphics object for drawing    
            Dim gfx = XGraphics.FromPdfPage(page)
            If selectedProfile.pdfVorlageVerwenden Then
                Try
                    DrawFormXObject(gfx, selectedProfile.pdfVorlage)

                Catch ex As Exception
                    MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
                End Try
            End If


            ' A new formatter is needed per page because it is bound to that page's XGraphics.
            Dim textFormatter As New XTextFormatter(gfx)
            Dim rect As XRect

            ' The sender line is drawn unconditionally here; PDFAbsenderAusblenden is not
            ' consulted.
            gfx.DrawString(Absender, font8u, XBrushes.Black, xleft, Ypos)
            Ypos += 15


            If Not String.IsNullOrEmpty(orderrow("Anschrift_Firma")) Then
                gfx.DrawString(orderrow("Anschrift_Firma"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Vorname")) Then
                gfx.DrawString(orderrow("Anschrift_Vorname") & " " & orderrow("Anschrift_Name"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Strasse")) Then
                gfx.DrawString(orderrow("Anschrift_Strasse") & " " & orderrow("Anschrift_HausNr"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Plz")) Then
                gfx.DrawString(orderrow("Anschrift_Plz") & " " & orderrow("Anschrift_Ort"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            If Not String.IsNullOrEmpty(orderrow("Anschrift_Land")) Then
                Ypos += 3
                gfx.DrawString(orderrow("Anschrift_Land"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            ' Labels are at fixed baselines from 177 to 247 in steps of 10, with value rectangles
            ' starting 8 points higher, at 169 to 239.
            gfx.DrawString("Page:", font, XBrushes.Black, xInfo, 177)
            rect = New XRect(435, 169, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(doc.PageCount, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            ' Customer number and the other order values come from orderrow exactly as in the
            ' domestic layouts.
            gfx.DrawString("Customer No.:", font, XBrushes.Black, xInfo, 187)
            rect = New XRect(435, 179, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("KundenNr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            gfx.DrawString("Processed by:", font, XBrushes.Black, xInfo, 197)
            If Not String.IsNullOrEmpty(orderrow("Bearbeiter")) Then
                rect = New XRect(435, 189, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Bearbeiter"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("Customer VAT-Id:", font, XBrushes.Black, xInfo, 207)
            If Not String.IsNullOrEmpty(orderrow("Kontierung_EG_ID_Nr")) Then
                rect = New XRect(435, 199, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Kontierung_EG_ID_Nr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("Tax-No.:", font, XBrushes.Black, xInfo, 217)
            ' The tax number is fetched with a query on every page. An empty result leaves the
            ' label without a value.
            Dim Steuernummer As String = lc.GetValue("SELECT szSteuerNr FROM LX_FINAMT")
            If Not String.IsNullOrEmpty(Steuernummer) Then
                rect = New XRect(435, 209, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(Steuernummer, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("VAT-Id:", font, XBrushes.Black, xInfo, 227)
            ' The company VAT id is also queried per page, so each page costs two queries.
            Dim EUID As String = lc.GetValue("SELECT szEUID FROM LX_FIRMA")
            If Not String.IsNullOrEmpty(EUID) Then
                rect = New XRect(435, 219, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(EUID, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            ' Delivery and entry dates are printed as stored, without culture-specific formatting.
            gfx.DrawString("Delivery date:", font, XBrushes.Black, xInfo, 237)
            rect = New XRect(435, 229, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("tsLieferTermin"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            gfx.DrawString("Date:", font, XBrushes.Black, xInfo, 247)
            rect = New XRect(435, 239, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("Datum_erfassung"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            ' The barcode is at the fixed y 225, unlike the domestic layouts where it follows the
            ' address.
            If selectedProfile.pdfBelegBarcode Then
                ' Barcode
                rect = New XRect(xleft, 225, 100, 1)
                gfx.DrawString("*" & orderrow("AuftragsNr") & "*", fontBarcode, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If


            gfx.DrawString("Delivery Note No. " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, 260)

            ' Kundenkopftext
            ' ACHTUNG kommt bei jedem durchgang hier hin

            Ypos = Mehrzeiler(gfx, xleft, 281, 11, orderrow("Texte_Kopftext"), 400) + 2


            ' The head text always starts at y 281 on every page, and the first rule follows it 2
            ' points lower.
            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

            ' English column labels go in the same columns as the domestic layouts, with the same
            ' rule positions.
            gfx.DrawString("Item", font10, XBrushes.Black, col1, Ypos + 12)

            gfx.DrawString("Qty.Unit", font10, XBrushes.Black, col2, Ypos + 12)
            gfx.DrawString("Item No.", font10, XBrushes.Black, col3, Ypos + 12)
            If selectedProfile.pdfSpalteGewichtausblenden Then
                gfx.DrawString("Description", font10, XBrushes.Black, col4, Ypos + 12)
            Else
                gfx.DrawString("Weight kg", font10, XBrushes.Black, col4, Ypos + 12)
                gfx.DrawString("Description", font10, XBrushes.Black, col5, Ypos + 12)
            End If

            gfx.DrawLine(XPens.Black, xleft, Ypos + 23, page.Width.Point - xleft, Ypos + 23)
            Ypos += 21
            ' Position numbers continue across pages because i is the absolute row index.
            For i = posindex To pos.Rows.Count - 1

                Ypos += 14
                ' Each row begins 14 points below the previous row's returned y.
                gfx.DrawString((i + 1), font, XBrushes.Black, col1, Ypos)

                ' Quantity and unit are printed for every row here; PosTyp is not checked.
                gfx.DrawString(pos.Rows(i)("Artikel_Menge") & " " & pos.Rows(i)("Artikel_Einheit"), font, XBrushes.Black, col2, Ypos)

                Try
                    gfx.DrawString(pos.Rows(i)("ArtikelNr"), font, XBrushes.Black, col3, Ypos)
                Catch ex As Exception

                End Try

                ' The text column moves to col4 with a 300 point wrap width when the weight column
                ' is hidden.
                If selectedProfile.pdfSpalteGewichtausblenden Then
                    Ypos = Mehrzeiler(gfx, col4, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 300)
                Else
                    gfx.DrawString(pos.Rows(i)("Artikel_kg_Einheit"), font, XBrushes.Black, col4, Ypos)
                    Ypos = Mehrzeiler(gfx, col5, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 230)
                End If
                ' Updating posindex before the test lets the next pass resume at the following
                ' row.
                posindex = i + 1

                ' A page ends after the first row that finishes below y 730.
                If (Ypos > 600) And (posindex = pos.Rows.Count) OrElse (Ypos > 730) Then Exit For
            Next

            ' Every page closes its table with a rule 5 points below its last row.
            Ypos += 5
            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)
            ' The footer is drawn only on the page where the last position was placed. A
            ' signature, when enabled, replaces the weight, delivery method and footer text
            ' instead of adding to them, and the profile flags pdfSummengewicht, pdfLieferart and
            ' pdfFußtxt are not consulted.
            If posindex = pos.Rows.Count Then
                If selectedProfile.pdfUnterschrift Then
                    Ypos = Mehrzeiler(gfx, xleft, Ypos + 40, 11, "signature of the purchaser" & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & "_________________________________" & vbNewLine & Now.ToString("dd.MM.yyyy"), 400)
                Else

                    ' Weight, delivery method and footer text sit at fixed offsets of 40, 60 and
                    ' 80 points below the closing rule; no check is made against the page bottom
                    ' here.
                    gfx.DrawString("Total weight: " & gewicht & " kg.", font, XBrushes.Black, xleft, Ypos + 40)
                    gfx.DrawString(orderrow("Konditionen_Lieferart"), font, XBrushes.Black, xleft, Ypos + 60)
                    Ypos = Mehrzeiler(gfx, xleft, Ypos + 80, 11, orderrow("Texte_Fusstext"), 400)
                End If
            End If

        Loop While posindex <> pos.Rows.Count

        ' The save path matches the one SavePDF rebuilds for this "LS" file.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")

    End Sub


    ''' <summary>
    ''' Renders the domestic invoice with the paging, header and footer of SavePDFLSInland. It adds
    ''' unit and total price columns to the rows and a double rule with the grand total under the
    ''' table.
    ''' </summary>
    Public Sub SavePDFRGInland(ByVal filename As String, ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        Dim Ypos As Integer
        Dim doc As New PdfDocument
        ' The metadata title uses the "RG"-prefixed name passed in by SavePDF.
        doc.Info.Title = "Rechnung " & filename
        ' Wwert holds each formatted amount just before it is drawn.
        Dim Wwert As String
        Dim page As PdfPage
        Dim gfx As XGraphics
        Dim textFormatter As XTextFormatter
        Dim rect As XRect
        Dim gewicht As Double
        ' The net weight sum is the same kg per unit times quantity total as in the other layouts.
        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next

        Dim posindex As Integer = 0


        ' One page is created per pass, and posindex carries the next row to draw between passes.
        Do

            Ypos = selectedProfile.PDFStartposition
            page = doc.AddPage()

            ' Get an XGraphics object for drawing    
            gfx = XGraphics.FromPdfPage(page)
            If selectedProfile.pdfVorlageVerwenden Then
                Try
                    DrawFormXObject(gfx, selectedProfile.pdfVorlage)

                Catch ex As Exception
                    MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
                End Try
            End If


            textFormatter = New XTextFormatter(gfx)

            ' The sender is optional here as in the other domestic layouts.
            If Not selectedProfile.PDFAbsenderAusblenden Then
                gfx.DrawString(Absender, font8u, XBrushes.Black, xleft, Ypos)
                Ypos += 15
            End If


            If Not String.IsNullOrEmpty(orderrow("Anschrift_Firma")) Then
                gfx.DrawString(orderrow("Anschrift_Firma"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Vorname")) Then
                gfx.DrawString(orderrow("Anschrift_Vorname") & " " & orderrow("Anschrift_Name"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Strasse")) Then
                gfx.DrawString(orderrow("Anschrift_Strasse") & " " & orderrow("Anschrift_HausNr"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Plz")) Then
                gfx.DrawString(orderrow("Anschrift_Plz") & " " & orderrow("Anschrift_Ort"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            If Not String.IsNullOrEmpty(orderrow("Anschrift_Land")) Then
                Ypos += 3
                gfx.DrawString(orderrow("Anschrift_Land"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If


            ' The info block rows use the same literal offsets as SavePDFLSInland, including the
            ' ABNr row.
            gfx.DrawString("Seite:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 10)
            rect = New XRect(435, selectedProfile.PDFStartposition + 2, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(doc.PageCount, font, XBrushes.Black, rect, XStringFormats.TopLeft)

            gfx.DrawString("Kunden Nr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 20)
            rect = New XRect(435, selectedProfile.PDFStartposition + 12, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("KundenNr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            gfx.DrawString("Bearbeiter:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 30)
            If Not String.IsNullOrEmpty(orderrow("Bearbeiter")) Then
                rect = New XRect(435, selectedProfile.PDFStartposition + 22, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Bearbeiter"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            ' The confirmation number is omitted when ABNr is empty; the label still prints.
            gfx.DrawString("Zu Auftragsbestätigung Nr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 40)
            If Not String.IsNullOrEmpty(ABNr) Then
                rect = New XRect(500, selectedProfile.PDFStartposition + 32, 35, 10)

                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(ABNr, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            gfx.DrawString("USt-IdNr.:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 50)
            If Not String.IsNullOrEmpty(orderrow("Kontierung_EG_ID_Nr")) Then
                rect = New XRect(435, selectedProfile.PDFStartposition + 42, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Kontierung_EG_ID_Nr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            gfx.DrawString("Lieferdatum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 60)
            rect = New XRect(435, selectedProfile.PDFStartposition + 52, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("tsLieferTermin"), font, XBrushes.Black, rect, XStringFormats.TopLeft)


            gfx.DrawString("Datum:", font, XBrushes.Black, xInfo, selectedProfile.PDFStartposition + 70)
            rect = New XRect(435, selectedProfile.PDFStartposition + 62, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("Datum_erfassung"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            ' The barcode, heading and head text follow the address block's end, so their height
            ' varies with the address.
            If selectedProfile.pdfBelegBarcode Then
                ' Barcode
                rect = New XRect(xleft, Ypos + 40, 100, 1)
                gfx.DrawString("*" & orderrow("AuftragsNr") & "*", fontBarcode, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            ' The heading shows the order number field under the Rechnung label.
            gfx.DrawString("Rechnung Nr. " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, Ypos + 80)

            ' Kundenkopftext
            ' ACHTUNG kommt bei jedem durchgang hier hin
            Ypos = Mehrzeiler(gfx, xleft, Ypos + 100, 11, orderrow("Texte_Kopftext"), 400) + 2


            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

            gfx.DrawString("Pos", font10, XBrushes.Black, col1, Ypos + 12)

            gfx.DrawString("Menge", font10, XBrushes.Black, col2, Ypos + 12)
            gfx.DrawString("Art.-Nr", font10, XBrushes.Black, col3, Ypos + 12)
            If selectedProfile.pdfSpalteGewichtausblenden Then
                gfx.DrawString("Text", font10, XBrushes.Black, col4, Ypos + 12)
            Else
                gfx.DrawString("Gewicht", font10, XBrushes.Black, col4, Ypos + 12)
                gfx.DrawString("Text", font10, XBrushes.Black, col5, Ypos + 12)
            End If
            ' The two price labels sit at col6 and col7 on the same baseline as the other column
            ' labels.
            gfx.DrawString("Einzelpreis", font10, XBrushes.Black, col6, Ypos + 12)
            gfx.DrawString("Gesamtpreis", font10, XBrushes.Black, col7, Ypos + 12)
            gfx.DrawLine(XPens.Black, xleft, Ypos + 23, page.Width.Point - xleft, Ypos + 23)
            Ypos += 21


            ' Rows continue from posindex, numbered by absolute index.
            For i = posindex To pos.Rows.Count - 1

                Ypos += 14
                gfx.DrawString((i + 1), font, XBrushes.Black, col1, Ypos)
                ' PosTyp 2 rows leave the quantity cell empty.
                If pos.Rows(i)("PosTyp") <> 2 Then
                    gfx.DrawString(pos.Rows(i)("Artikel_Menge") & " " & pos.Rows(i)("Artikel_Einheit"), font, XBrushes.Black, col2, Ypos)
                End If

                Try
                    gfx.DrawString(pos.Rows(i)("ArtikelNr"), font, XBrushes.Black, col3, Ypos)
                Catch ex As Exception

                End Try

                ' The unit price rectangle starts at col6, 415, and is 48 points wide, so
                ' right-aligned amounts end at 463. Its top is 6.5 points above the row baseline
                ' to line up the 8 point text. Prices are drawn before the wrapped text, so they
                ' sit beside the first line of the position.
                rect = New XRect(col6, Ypos - 6.5, 48, Ypos + 7.5)

                Wwert = Format(pos.Rows(i)("dftArtikelpreisBrutto"), "##,##0.00€")
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(Wwert, font8, XBrushes.Black, rect, XStringFormats.TopLeft)
                ' The total price rectangle runs from col7, 480, for 56 points to 536. The height
                ' argument grows with Ypos, but with top placement the text starts at the
                ' rectangle's top.
                rect = New XRect(col7, Ypos - 6.5, 56, Ypos + 7.5)


                ' The line total comes from Summen_brutto_nach_Aufrab in the position row and is
                ' formatted with the same euro pattern as the unit price.
                Wwert = Format(pos.Rows(i)("Summen_brutto_nach_Aufrab"), "##,##0.00€")
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(Wwert, font8, XBrushes.Black, rect, XStringFormats.TopLeft)

                ' The description is wrapped after the prices, so its returned y sets the next
                ' row's start.
                If selectedProfile.pdfSpalteGewichtausblenden Then
                    Ypos = Mehrzeiler(gfx, col4, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 300)
                Else
                    gfx.DrawString(pos.Rows(i)("Artikel_kg_Einheit"), font, XBrushes.Black, col4, Ypos)
                    Ypos = Mehrzeiler(gfx, col5, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 230)
                End If
                ' posindex moves before the break test so the next page resumes at the following
                ' row.
                posindex = i + 1

                ' A page ends once a row finishes below y 730.
                If (Ypos > 600) And (posindex = pos.Rows.Count) OrElse (Ypos > 730) Then Exit For
            Next
        Loop While posindex <> pos.Rows.Count

        Ypos += 5
        ' The double rule, one point apart, marks the end of the positions on the last table page.
        gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)
        gfx.DrawLine(XPens.Black, xleft, Ypos + 1, page.Width.Point - xleft, Ypos + 1)

        Ypos += 20
        ' The grand total label is drawn 20 points below the double rule, always on the table's
        ' last page.
        gfx.DrawString("Gesamtbetrag", font11b, XBrushes.Black, xleft, Ypos)
        rect = New XRect(col7, Ypos - 6, 56, Ypos + 8)
        ' The grand total is Summen_gesamt from the order row, right-aligned in the same 480 to
        ' 536 span as the line totals.
        Wwert = Format(orderrow("Summen_gesamt"), "##,##0.00€")
        textFormatter.Alignment = XParagraphAlignment.Right
        textFormatter.DrawString(Wwert, font11b, XBrushes.Black, rect, XStringFormats.TopLeft)
        ' The total stays under the positions. A last position ending below 600 leaves no room for
        ' the footer, which then starts on a new page.
        If Ypos > 625 AndAlso (selectedProfile.pdfFußtxt OrElse selectedProfile.pdfUnterschrift) Then
            ' The threshold is 625 rather than 605 because Ypos already includes the 20 point step
            ' to the total. The new page carries no template or header.
            page = doc.AddPage()
            gfx = XGraphics.FromPdfPage(page)
            Ypos = selectedProfile.PDFStartposition
        End If
        ' Each footer item is drawn only when its profile flag is set, with 20 points between
        ' items.
        If posindex >= pos.Rows.Count - 1 Then
            If selectedProfile.pdfSummengewicht Then
                Ypos += 20
                gfx.DrawString("Das Nettogewicht beträgt " & gewicht & " kg.", font, XBrushes.Black, xleft, Ypos)
            End If


            If selectedProfile.pdfLieferart Then
                Ypos += 20
                gfx.DrawString(orderrow("Konditionen_Lieferart"), font, XBrushes.Black, xleft, Ypos)
            End If


            If selectedProfile.pdfFußtxt Then
                Ypos += 20
                ' Kundenfußtext
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, orderrow("Texte_Fusstext"), 400)
            End If

            If selectedProfile.pdfUnterschrift Then
                Ypos += 20
                Ypos = Mehrzeiler(gfx, xleft, Ypos, 11, "Ware dankend erhalten" & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & "_________________________________" & vbNewLine & Now.ToString("dd.MM.yyyy"), 400)
            End If
        End If


        ' The save path matches the one SavePDF rebuilds for this "RG" file.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")

    End Sub

    ''' <summary>
    ''' Produces the same page as SavePDFLSAusland, including its metadata title and its "Delivery
    ''' Note No." heading, with no price columns. It uses the same fixed header positions, per-page
    ''' queries and last-page footer.
    ''' </summary>
    Public Sub SavePDFRGAusland(ByVal filename As String, ByVal Absender As String,
                           ByVal ABNr As String,
                           ByVal orderrow As DataRow,
                           ByVal pos As DataTable)
        Dim Ypos As Integer
        Dim doc As New PdfDocument

        doc.Info.Title = "Lieferschein " & filename
        Dim gewicht As Double
        ' The total weight is summed before paging and printed only in the last page's footer.
        For i As Integer = 0 To pos.Rows.Count - 1
            gewicht += pos.Rows(i)("Artikel_kg_Einheit") * pos.Rows(i)("Artikel_Menge")
        Next

        Dim posindex As Integer = 0
        ' posindex carries the next position across the pages this loop creates.
        Do

            ' The address starts at the fixed y 130, and the header elements below use absolute
            ' positions.
            Ypos = 130
            Dim page = doc.AddPage()

            ' Get an XGraphics object for drawing    
            Dim gfx = XGraphics.FromPdfPage(page)
            If selectedProfile.pdfVorlageVerwenden Then
                Try
                    DrawFormXObject(gfx, selectedProfile.pdfVorlage)

                Catch ex As Exception
                    MsgBox("PDF Vorlage kann nicht verwendet werden", MsgBoxStyle.Critical, "Fehler")
                End Try
            End If


            Dim textFormatter As New XTextFormatter(gfx)
            Dim rect As XRect

            ' The sender line always prints in this layout.
            gfx.DrawString(Absender, font8u, XBrushes.Black, xleft, Ypos)
            Ypos += 15


            If Not String.IsNullOrEmpty(orderrow("Anschrift_Firma")) Then
                gfx.DrawString(orderrow("Anschrift_Firma"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Vorname")) Then
                gfx.DrawString(orderrow("Anschrift_Vorname") & " " & orderrow("Anschrift_Name"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Strasse")) Then
                gfx.DrawString(orderrow("Anschrift_Strasse") & " " & orderrow("Anschrift_HausNr"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If
            If Not String.IsNullOrEmpty(orderrow("Anschrift_Plz")) Then
                gfx.DrawString(orderrow("Anschrift_Plz") & " " & orderrow("Anschrift_Ort"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            If Not String.IsNullOrEmpty(orderrow("Anschrift_Land")) Then
                Ypos += 3
                gfx.DrawString(orderrow("Anschrift_Land"), font11b, XBrushes.Black, xleft, Ypos)
                Ypos += 12
            End If

            ' The info block uses the same fixed baselines, 177 to 247, as SavePDFLSAusland.
            gfx.DrawString("Page:", font, XBrushes.Black, xInfo, 177)
            rect = New XRect(435, 169, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(doc.PageCount, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            gfx.DrawString("Customer No.:", font, XBrushes.Black, xInfo, 187)
            rect = New XRect(435, 179, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("KundenNr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            gfx.DrawString("Processed by:", font, XBrushes.Black, xInfo, 197)
            If Not String.IsNullOrEmpty(orderrow("Bearbeiter")) Then
                rect = New XRect(435, 189, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Bearbeiter"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("Customer VAT-Id:", font, XBrushes.Black, xInfo, 207)
            If Not String.IsNullOrEmpty(orderrow("Kontierung_EG_ID_Nr")) Then
                rect = New XRect(435, 199, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(orderrow("Kontierung_EG_ID_Nr"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("Tax-No.:", font, XBrushes.Black, xInfo, 217)
            ' The tax number query runs on every page, and an empty result leaves only the label.
            Dim Steuernummer As String = lc.GetValue("SELECT szSteuerNr FROM LX_FINAMT")
            If Not String.IsNullOrEmpty(Steuernummer) Then
                rect = New XRect(435, 209, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(Steuernummer, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("VAT-Id:", font, XBrushes.Black, xInfo, 227)
            ' The company VAT id is queried per page; an empty result prints the label alone.
            Dim EUID As String = lc.GetValue("SELECT szEUID FROM LX_FIRMA")
            If Not String.IsNullOrEmpty(EUID) Then
                rect = New XRect(435, 219, 100, 10)
                textFormatter.Alignment = XParagraphAlignment.Right
                textFormatter.DrawString(EUID, font, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If
            gfx.DrawString("Delivery date:", font, XBrushes.Black, xInfo, 237)
            rect = New XRect(435, 229, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("tsLieferTermin"), font, XBrushes.Black, rect, XStringFormats.TopLeft)
            gfx.DrawString("Date:", font, XBrushes.Black, xInfo, 247)
            rect = New XRect(435, 239, 100, 10)
            textFormatter.Alignment = XParagraphAlignment.Right
            textFormatter.DrawString(orderrow("Datum_erfassung"), font, XBrushes.Black, rect, XStringFormats.TopLeft)

            ' The barcode is at the fixed y 225 and the heading below at 260.
            If selectedProfile.pdfBelegBarcode Then
                ' Barcode
                rect = New XRect(xleft, 225, 100, 1)
                gfx.DrawString("*" & orderrow("AuftragsNr") & "*", fontBarcode, XBrushes.Black, rect, XStringFormats.TopLeft)
            End If

            ' The heading reads "Delivery Note No." with the order number, the same text as
            ' SavePDFLSAusland.
            gfx.DrawString("Delivery Note No. " & orderrow("AuftragsNr"), font12b, XBrushes.Black, xleft, 260)

            ' Kundenkopftext
            ' ACHTUNG kommt bei jedem durchgang hier hin
            Ypos = Mehrzeiler(gfx, xleft, 281, 11, orderrow("Texte_Kopftext"), 400) + 2


            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)

            gfx.DrawString("Item", font10, XBrushes.Black, col1, Ypos + 12)

            gfx.DrawString("Qty.Unit", font10, XBrushes.Black, col2, Ypos + 12)
            gfx.DrawString("Item No.", font10, XBrushes.Black, col3, Ypos + 12)
            If selectedProfile.pdfSpalteGewichtausblenden Then
                gfx.DrawString("Description", font10, XBrushes.Black, col4, Ypos + 12)
            Else
                gfx.DrawString("Weight kg", font10, XBrushes.Black, col4, Ypos + 12)
                gfx.DrawString("Description", font10, XBrushes.Black, col5, Ypos + 12)
            End If
            gfx.DrawLine(XPens.Black, xleft, Ypos + 23, page.Width.Point - xleft, Ypos + 23)
            Ypos += 21
            ' Rows resume from posindex on each new page.
            For i = posindex To pos.Rows.Count - 1

                Ypos += 14
                gfx.DrawString((i + 1), font, XBrushes.Black, col1, Ypos)

                ' Quantity and unit print for every row regardless of PosTyp.
                gfx.DrawString(pos.Rows(i)("Artikel_Menge") & " " & pos.Rows(i)("Artikel_Einheit"), font, XBrushes.Black, col2, Ypos)

                Try
                    gfx.DrawString(pos.Rows(i)("ArtikelNr"), font, XBrushes.Black, col3, Ypos)
                Catch ex As Exception

                End Try

                If selectedProfile.pdfSpalteGewichtausblenden Then
                    Ypos = Mehrzeiler(gfx, col4, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 300)
                Else
                    gfx.DrawString(pos.Rows(i)("Artikel_kg_Einheit"), font, XBrushes.Black, col4, Ypos)
                    Ypos = Mehrzeiler(gfx, col5, Ypos, 11, pos.Rows(i)("Artikel_Bezeichnung") & vbNewLine & pos.Rows(i)("PosText"), 230)
                End If
                posindex = i + 1

                ' A page closes after the first row ending below y 730.
                If (Ypos > 600) And (posindex = pos.Rows.Count) OrElse (Ypos > 730) Then Exit For
            Next

            ' Each page's table ends with a rule 5 points below its last row.
            Ypos += 5
            gfx.DrawLine(XPens.Black, xleft, Ypos, page.Width.Point - xleft, Ypos)
            If posindex = pos.Rows.Count Then
                ' On the last page the signature block, when enabled, takes the place of the
                ' weight, delivery method and footer text.
                If selectedProfile.pdfUnterschrift Then
                    Ypos = Mehrzeiler(gfx, xleft, Ypos + 40, 11, "signature of the purchaser" & vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & "_________________________________" & vbNewLine & Now.ToString("dd.MM.yyyy"), 400)
                Else

                    ' The footer lines sit 40, 60 and 80 points below the closing rule.
                    gfx.DrawString("Total weight: " & gewicht & " kg.", font, XBrushes.Black, xleft, Ypos + 40)
                    gfx.DrawString(orderrow("Konditionen_Lieferart"), font, XBrushes.Black, xleft, Ypos + 60)
                    Ypos = Mehrzeiler(gfx, xleft, Ypos + 80, 11, orderrow("Texte_Fusstext"), 400)
                End If
            End If

        Loop While posindex <> pos.Rows.Count

        ' The save path matches the one SavePDF rebuilds for this "RG" file.
        doc.Save(selectedProfile.AuftragsExPDFDir & "\" & filename & ".pdf")

    End Sub
    ''' <summary>
    ''' Word-wraps src into lines no wider than maxX points, drawing each with the 9 point font at
    ''' xstart. Lines are Zeilenabstand apart starting at baseline ystart, and the y one step below
    ''' the last drawn line is returned for the caller's next element. Line breaks in src always
    ''' start a new line. maxX is a String that is converted for the width comparison; callers pass
    ''' 230, 300 or 400. A null or empty src draws nothing and returns ystart unchanged.
    ''' </summary>
    Private Function Mehrzeiler(gfx As XGraphics, ByVal xstart As Integer, ByVal ystart As Integer, ByVal Zeilenabstand As Integer, ByVal src As String, ByVal maxX As String) As Integer
        If Not String.IsNullOrEmpty(src) Then
            ' Trimming first drops leading and trailing blanks and line breaks, so an empty
            ' position text after a joining line break does not add a blank line. The text is then
            ' cut at each CR LF pair.
            Dim zeilen() As String = Split(src.Trim.Trim(vbCr), vbNewLine)
            Dim wordIndex As Integer = 0
            Dim satz As String = ""
            ' Each source line ends with satz reset to empty, so no words carry over from one
            ' source line to the next.
            For Each z As String In zeilen
                ' Words are split on single spaces; two spaces in a row yield an empty word that
                ' still adds a space to the line.
                Dim words() As String = Split(z, " ")
                Dim xx As XSize
                For wordIndex = 0 To words.Count - 1
                    ' The candidate is the current line with the next word appended; satz already
                    ' ends in a space, so the space between words is included in the measurement.
                    xx = gfx.MeasureString(satz & words(wordIndex), font)
                    ' On overflow, the words collected so far are drawn and the word starts a new
                    ' line. If the first word of a line is already wider than maxX, satz is empty,
                    ' so a blank line is drawn first and the word then overruns the width. For
                    ' example, with maxX 100, if "Alpha Beta" measures 60 and "Alpha Beta Gamma"
                    ' 105, "Alpha Beta" is drawn at y and "Gamma" at y+11.
                    If xx.Width > maxX Then
                        gfx.DrawString(satz, font, XBrushes.Black, xstart, ystart)
                        ystart += Zeilenabstand
                        satz = words(wordIndex) & " "
                        ' When the overflowing word is also the line's last, it is drawn at once
                        ' so it is not lost when the next source line starts.
                        If wordIndex = words.Count - 1 Then
                            gfx.DrawString(satz, font, XBrushes.Black, xstart, ystart)
                            ystart += Zeilenabstand
                            satz = ""
                        End If

                    ElseIf wordIndex = words.Count - 1 Then
                        ' When the last word fits, the whole line is drawn and the y moves down.
                        ' An empty source line takes this branch and produces a blank line one
                        ' step high.
                        satz &= words(wordIndex) & " "
                        gfx.DrawString(satz, font, XBrushes.Black, xstart, ystart)
                        ystart += Zeilenabstand
                        satz = ""
                    Else
                        ' A fitting word that is not the last is only collected; drawing waits
                        ' until overflow or the end of the line.
                        satz &= words(wordIndex) & " "
                    End If

                Next
            Next
        End If
        ' The returned y is one line step below the last baseline drawn, or the original ystart
        ' when nothing was drawn. Callers add their own gaps to it.
        Return ystart
    End Function

End Class
