Imports System.Drawing.Printing
Imports BelveNex.Outlines
Imports BelveNex.PrintPreview
Imports C1.C1Preview

''' <summary>
''' The jobs of the print-preview library as VScodePrint drives them, then the rules they rest on.
''' </summary>
Public Class PrintPreviewTests

    ''' <summary>
    ''' A custom font set: each enFonts id given with its foreground and background.
    ''' </summary>
    Private Shared Function MakeFonts(ByVal ParamArray items As Object()) As clsFonts
        ' ColorUsing is left at its default; Fonts_BecomeStylesByColorUsingAndOutputInColor
        ' expects the Courier New custom items from it.
        Dim fonts As New clsFonts With {.OutputInColor = True}
        ' Arguments come in triples of enFonts id, foreground and background, so their count must
        ' be a multiple of three.
        For i As Integer = 0 To items.Length - 1 Step 3
            Dim name As String = [Enum].GetName(GetType(enFonts), items(i))
            ' The position i is the item's number, and only the first triple (i = 0) is bold,
            ' which is why Source_Code reads as bold in the first test.
            Dim item As New clsFontItem(name, i, name, "Courier New", 10, CType(items(i + 1), Color), CType(items(i + 2), Color), i = 0, False, False, True, True, False)
            fonts.CustomFontItems.Add(item)
            ' The editor copy is Arial 8, so a test can tell by font name which set a style was
            ' built from.
            fonts.EditorFontItems.Add(New clsFontItem(name, i, name, "Arial", 8, CType(items(i + 1), Color), CType(items(i + 2), Color), False, False, False, True, True, False))
        Next
        Return fonts
    End Function

    Private Shared Function StandardFonts() As clsFonts
        Return MakeFonts(enFonts.TOKEN_Source_Code, Color.Black, Color.Transparent,
                         enFonts.TOKEN_Line_Numbers, Color.Gray, Color.Transparent,
                         enFonts.TOKEN_Line_Labels, Color.Gray, Color.Transparent,
                         enFonts.TOKEN_Outline_Banner, Color.Blue, Color.Transparent,
                         enFonts.TOKEN_Page_Header, Color.Navy, Color.Transparent,
                         enFonts.TOKEN_Page_Footer, Color.Maroon, Color.Transparent,
                         enFonts.TOKEN_Comment, Color.Green, Color.Yellow)
    End Function

    Private Shared Function NewDocument() As S1PrintDocument
        Dim doc As New S1PrintDocument
        ' Assigning Fonts is what builds the document's styles; getStyle is used only after it.
        doc.Fonts = StandardFonts()
        Return doc
    End Function

    Private Shared Function CellText(ByVal table As RenderTable, ByVal row As Integer, ByVal col As Integer) As String
        ' The cell must hold a RenderText; any other render object, such as a connection line,
        ' makes CType throw InvalidCastException.
        Return CType(table.Cells(row, col).RenderObject, RenderText).Text
    End Function

    <Fact>
    Public Sub Document_TakesItsStylesFromTheFonts()
        Dim doc As S1PrintDocument = NewDocument()
        Dim code As Style = doc.getStyle(enFonts.TOKEN_Source_Code)
        Dim comment As Style = doc.getStyle(enFonts.TOKEN_Comment)
        Assert.Equal("Courier New", code.FontName)
        Assert.Equal(10.0F, code.FontSize)
        Assert.True(code.FontBold)
        Assert.Equal(Color.Green.ToArgb(), comment.TextColor.ToArgb())
        Assert.Equal(Color.Yellow.ToArgb(), comment.BackColor.ToArgb())
        Dim width As Double = doc.CharWidth(code)
        Assert.True(width > 0)
        ' A style at 30 points with the same font must measure wider per character than the
        ' 10-point code style.
        Dim large As Style = doc.Style.Children.Add()
        large.FontName = code.FontName
        large.FontSize = 30
        Assert.True(doc.CharWidth(large) > width)
        ' A white background is stored as transparent, and found so.
        Dim onWhite As New clsFontItem("TOKEN_Keyword", 9, "Keyword", "Arial", 9, Color.Blue, Color.White, False, False, False, True, True, False)
        Assert.Equal(0, doc.getStyle(onWhite, True).BackColor.A)
        Assert.True(doc.CalcText("Public Sub Main()", code) > doc.CalcText("Sub", code))
        ' The footer takes the footer font item, the header its own.
        doc.SetPageHeaderFooter("File||Date", "||Page (PageNo) of (PageCount)", 1, False, False)
        Assert.Equal(Color.Navy.ToArgb(), doc.PageLayout.PageHeader.Style.TextColor.ToArgb())
        Assert.Equal(Color.Maroon.ToArgb(), doc.PageLayout.PageFooter.Style.TextColor.ToArgb())
    End Sub

    <Fact>
    Public Sub Grid_IsBuiltFromColumnSpecsHeadingsAndCells()
        Dim doc As S1PrintDocument = NewDocument()
        Dim grid As New S1RenderGrid(New S1RenderArea(doc))
        ' The assertions read each spec as width, horizontal mark (^ centre) and vertical mark (~
        ' top, + centre, _ bottom), with column 0 not word-wrapping.
        grid.ColumnFormats("35<~|20^+|15>_")
        ' A leading ^ on a heading is dropped from its text and turns it 90 degrees.
        grid.ColumnHeadings("Name|^Kind|Size")
        grid.AppendCellText("Main", "Sub", "12")
        ' Rows are heading 0 and Main 1; InsertRow puts a new row 1 ahead of Main, which moves to
        ' row 2.
        grid.InsertRow()
        ' A single string is split on the column separator the same way separate arguments fill
        ' cells.
        grid.AppendCellText("Run|Function|3")
        Assert.Equal(3, grid.Cols.Count)
        Assert.Equal(35.0, grid.Cols(0).Width.Value)
        Assert.Equal(AlignHorzEnum.Center, grid.Cells(1, 1).Style.TextAlignHorz)
        Assert.Equal({AlignVertEnum.Top, AlignVertEnum.Center, AlignVertEnum.Bottom}, Enumerable.Range(0, 3).Select(Function(c) grid.Cols(c).Style.TextAlignVert).ToArray())
        Assert.False(grid.Cols(0).Style.WordWrap)
        Assert.Equal("Kind", CellText(grid, 0, 1))
        Assert.Equal(90.0F, grid.Cells(0, 1).RenderObject.Style.TextAngle)
        Assert.Equal("Main", CellText(grid, 2, 0))
        ' InsertRow puts the new row before the last one and writes into it.
        Assert.Equal(3, grid.Rows.Count)
        Assert.Equal("Run", CellText(grid, 1, 0))
        Assert.Equal("12", CellText(grid, 2, 2))
        ' FillCells adds a row per line, each from the first column.
        grid.CurrentColumnIndex = 0
        ' The two lines become rows 3 and 4, one cell per "|" part.
        grid.FillCells("a1|b1|c1" & vbLf & "a2|b2|c2")
        Assert.Equal(5, grid.Rows.Count)
        Assert.Equal({"a1", "c1", "a2", "c2"}, {CellText(grid, 3, 0), CellText(grid, 3, 2), CellText(grid, 4, 0), CellText(grid, 4, 2)})
        ' Texts are split on the grid's own column separator.
        grid.ColumnSeparator = ";"c
        ' The new row goes in ahead of the a2 row, so it becomes row 4 and a2 moves on.
        grid.InsertRow()
        grid.AppendCellText("x", "y|z")
        Assert.Equal({"x", "y|z"}, {CellText(grid, 4, 0), CellText(grid, 4, 1)})
        doc.Body.Children.Add(grid)
        doc.Generate()
        Assert.Equal(1, doc.Pages.Count)
    End Sub

    <Fact>
    Public Sub Area_FlowsItsParagraphsOverPages()
        Dim doc As S1PrintDocument = NewDocument()
        Dim area As New S1RenderArea(doc)
        Dim code As Style = doc.getStyle(enFonts.TOKEN_Source_Code)
        Dim first As RenderObject = area.Paragraph("first", code, New Unit(0.5, UnitTypeEnum.Inch))
        ' 120 more short paragraphs are enough to push the area past one page.
        For i As Integer = 1 To 120
            area.Paragraph("line " & i, code, 0, 20)
        Next
        doc.Body.Children.Add(area)
        doc.Generate()
        ' Text is measured at its own size; a rule is drawn in the area.
        Assert.True(area.TextWidth("Public Sub Main()") > 4 * area.TextWidth("Sub"))
        Assert.True(area.TextHeight("Sub") < 720)
        area.RenderLine(Color.Red, "2pt", "1mm", "1mm")
        ' The first paragraph and 120 more take indexes 0 to 120, so the rule is child 121 of 122.
        Assert.Equal(Color.Red.ToArgb(), area.Children(121).Style.Borders.Top.Color.ToArgb())
        Assert.Equal(122, area.Children.Count)
        Assert.Equal("Courier New", first.Style.FontName)
        Assert.True(doc.Pages.Count > 1)
        Assert.True(doc.Ready)
    End Sub

    <Fact>
    Public Sub MultiDocument_TakesThePagesOfItsDocuments()
        Dim multi As New S1MultiDocument
        Dim first As S1PrintDocument = NewDocument()
        first.Body.Children.Add(New RenderText("one"))
        ' The line-number marker set on the first document is expected to pass to the
        ' multi-document.
        first.roLineNumber = first.Body.Children(0)
        Dim marker As RenderObject = first.roLineNumber
        Dim second As S1PrintDocument = NewDocument()
        second.Body.Children.Add(New RenderText("two"))
        Dim skipped As S1PrintDocument = NewDocument()
        ' The first document is made even: its one page and an empty one.
        multi.AddDocument(first, True, False)
        multi.AddDocument(second, False, False)
        ' The final True leaves this document out, so Items counts 2, while the call still clears
        ' the caller's variable, as the Null checks expect.
        multi.AddDocument(skipped, False, True)
        Assert.Null(first)
        Assert.Null(skipped)
        Assert.Equal(2, multi.Items.Count)
        Assert.Equal(3, multi.Pages.Count)
        Assert.Same(marker, multi.roLineNumber)
        Assert.True(multi.Ready)
    End Sub

    <Fact>
    Public Sub SourceListing_PrintsOpenOutlinesWithALineAndClosedOnesAsBanner()
        Dim doc As S1PrintDocument = NewDocument()
        Dim area As New S1RenderArea(doc)
        Dim outlines As New SortedList From {
            {2, New Outline(2, 0, 4, 0, True, False, "")},
            {6, New Outline(6, 0, 8, 0, False, False, "") With {.BannerText = "#Region Hidden"}}}
        Dim listing As New S1RenderSourceCode(area) With {.OutlinesByStartLineNumber = outlines}
        Dim printed As New List(Of Integer)
        For n As Integer = 1 To 10
            If listing.AddLine(n) Then
                printed.Add(n)
                listing.AddSegment("line " & n, doc.getStyle(enFonts.TOKEN_Comment))
                If n = 9 Then listing.AddDivider(New S1RenderDivider With {.Kind = S1RenderDivider.DIVIDER_Kind.DIVIDER_NEW_PAGE})
            End If
        Next
        Assert.Equal({1, 2, 3, 4, 5, 9, 10}, printed.ToArray())
        ' Rows: page header, 8 printed rows (banner included), page footer.
        Assert.Equal(10, listing.Rows.Count)
        Assert.Equal("#Region Hidden", CellText(listing, 6, 6))
        Assert.Equal("+", CellText(listing, 6, 1))
        Assert.Equal("-", CellText(listing, 2, 1))
        Dim connection As TableCell = listing.Cells(2, 2)
        Assert.IsType(Of S1RenderConnectionLine)(connection.RenderObject)
        Assert.Equal(3, connection.SpanRows)
        Assert.IsType(Of s1RenderConnectionLineLabel)(listing.Cells(9, 2).RenderObject)

        ' With OutputCodeInClosedOutlines every line is printable, closed outline or not; this
        ' listing is only probed, never laid out.
        Dim withCode As New S1RenderSourceCode(area) With {.OutlinesByStartLineNumber = outlines, .OutputCodeInClosedOutlines = True}
        Assert.True(Enumerable.Range(1, 10).All(Function(n) withCode.AddLine(n)))

        ' Line 9 starts a new page, under the repeated header row.
        area.Children.Add(listing)
        doc.Body.Children.Add(area)
        doc.Generate()
        Assert.Equal(2, doc.Pages.Count)
        Assert.Equal(2, listing.Fragments.Count)
        ' The second page fragment repeats the one header row above its lines.
        Assert.Equal(1, CType(listing.Fragments(1), RenderTableFragment).TopHeaderRowCount)
    End Sub

    ''' <summary>
    ''' A connection-line label that notes, as "top" or "bottom", the listing's page fragment and
    ''' its column, each time it draws its letter.
    ''' </summary>
    Private Class LetterProbe
        Inherits s1RenderConnectionLineLabel
        Private ReadOnly m_Drawn As List(Of String)

        Public Sub New(ByVal Drawn As List(Of String))
            m_Drawn = Drawn
        End Sub

        Protected Overrides Sub DrawShape(ByVal g As Graphics, ByVal drawBoundsPx As Rectangle, ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As PageDrawParams)
            ' The base label is drawn onto a bitmap at least 1 by 1 pixel, so empty draw bounds do
            ' not throw.
            Using bmp As New Bitmap(Math.Max(1, drawBoundsPx.Width), Math.Max(1, drawBoundsPx.Height)), canvas As Graphics = Graphics.FromImage(bmp)
                MyBase.DrawShape(canvas, New Rectangle(Point.Empty, bmp.Size), shapeParams, pdp)
                ' Only a bitmap with some non-transparent pixel counts as a drawn letter; a label
                ' that drew nothing records nothing.
                If Enumerable.Range(0, bmp.Width * bmp.Height).Any(Function(i) bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width).A > 0) Then
                    ' The drawing context is the cell's fragment, whose parent is the listing's
                    ' page fragment; its IndexInRenderObject is 0 on page 1 and 1 on page 2.
                    Dim fragment As RenderFragment = CType(CType(shapeParams.Context, RenderFragment).Parent, RenderFragment)
                    m_Drawn.Add(String.Format("{0} {1} {2}", If(TableCell.Row = 0, "top", "bottom"), fragment.IndexInRenderObject, TableCell.Col))
                End If
            End Using
        End Sub
    End Class

    <Fact>
    Public Sub SourceListing_LettersTheLinesThatRunOnOverAPageBreak()
        Dim doc As S1PrintDocument = NewDocument()
        Dim area As New S1RenderArea(doc)
        Dim outlines As New SortedList
        For Each lines As Integer() In {({1, 5}), ({38, 42}), ({42, 47}), ({43, 47})}
            outlines.Add(lines(0), New Outline(lines(0), 0, lines(1), 0, True, False, ""))
        Next
        Dim listing As New S1RenderSourceCode(area) With {.OutlinesByStartLineNumber = outlines}
        For n As Integer = 1 To 50
            listing.AddLine(n)
            If n = 42 Then listing.AddDivider(New S1RenderDivider With {.Kind = S1RenderDivider.DIVIDER_Kind.DIVIDER_NEW_PAGE})
        Next
        Dim drawn As New List(Of String)
        For col As Integer = 2 To 5
            ' Probes replace the label cells in columns 2 to 5 of the header row and the footer
            ' row.
            listing.Cells(0, col).RenderObject = New LetterProbe(drawn)
            listing.Cells(listing.Rows.Count - 1, col).RenderObject = New LetterProbe(drawn)
        Next
        area.Children.Add(listing)
        doc.Body.Children.Add(area)
        ' Export renders every page to a PNG in the temporary folder and returns the file names,
        ' which are deleted straight away.
        Dim files As String() = doc.Export(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png"))
        Array.ForEach(files, AddressOf IO.File.Delete)

        ' Page 1 ends at line 41: of the lines 1-5, 38-42 (column 2), 42-47 (column 4) and 43-47
        ' (column 2), only 38-42 runs on, under page 1 and over page 2.
        Assert.Equal(2, files.Length)
        ' Distinct collapses repeated draws of one label, so each position where a letter appears
        ' counts once.
        Assert.Equal({"bottom 0 2", "top 1 2"}, drawn.Distinct().OrderBy(Function(d) d).ToArray())
    End Sub

    <Fact>
    Public Sub PreviewControl_ShowsExportsAndPrintsTheDocument()
        Dim doc As S1PrintDocument = NewDocument()
        For i As Integer = 1 To 150
            doc.Body.Children.Add(New RenderText("line " & i, doc.getStyle(enFonts.TOKEN_Source_Code)))
        Next
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using control As New S1PrintPreviewControl With {.ExportDirectory = folder, .ExportFileName = "listing.png"}
            Dim ready As Integer = 0
            ' Counting the event shows that assigning PrintDocument raises PreviewReady exactly
            ' once.
            AddHandler control.PreviewReady, Sub() ready += 1
            control.PrintDocument = doc
            Dim pages As Integer = control.PreviewPane.Pages.Count
            Assert.Equal(1, ready)
            Assert.True(pages > 1)
            Assert.True(control.PreviewPane.DoGoNextPage())
            ' Going to the next page moves the first page shown from index 0 to 1.
            Assert.Equal(1, control.PreviewPane.StartPageIdx)

            Dim files As String() = control.Export(False)
            Assert.Equal(pages, files.Length)
            ' One image per page is written, each name built from the ExportFileName base and an
            ' underscore.
            Assert.True(files.All(Function(f) IO.File.Exists(f) AndAlso IO.Path.GetFileName(f).StartsWith("listing_")))

            ' Printing needs an installed printer (Mono checks for one even when previewing).
            If New PrinterSettings().IsValid Then
                ' PreviewPrintController collects the printed pages instead of sending them to a
                ' printer, so their count can be compared.
                Dim controller As New PreviewPrintController
                control.PreviewPane.PrintController = controller
                control.Print(False)
                Assert.Equal(pages, controller.GetPreviewPageInfo().Length)
            End If
        End Using
        ' The export folder and its files are removed, though only when every assertion above
        ' passed.
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub FileLogger_WritesMessagesWhenLoggingIsOnAndErrorsAlways()
        Dim logger As New App.Logging.FileLogger
        ' A fresh GUID keeps these messages apart from anything else in the temporary logs.
        Dim message As String = Guid.NewGuid().ToString()
        logger.LoggingEnabled = False
        logger.Initialize("Tests", "Off", message & "off")
        logger.LoggingEnabled = True
        logger.Initialize("Tests", "On", message & "on")
        logger.WriteErrorEntry(message & "error")
        ' Every .log file in the temporary folder written in the last minute is read, since the
        ' log file name is not known here.
        Dim text As String = String.Concat(IO.Directory.GetFiles(IO.Path.GetTempPath(), "*.log").
            Where(Function(f) IO.File.GetLastWriteTime(f) > Now.AddMinutes(-1)).Select(Function(f) IO.File.ReadAllText(f)))
        Assert.DoesNotContain(message & "off", text)
        Assert.Contains("Tests::On: " & message & "on", text)
        ' Initialize messages appear as "Tests::On:", while the error entry appears as "Tests.On:"
        ' under the names of the last Initialize, written even though it carries no enabled check.
        Assert.Contains("Tests.On: " & message & "error", text)
    End Sub

    <Fact>
    Public Sub GetStyle_FindsStylesByEnumNameAndFallsBackForHeaderAndLineNumbers()
        Dim doc As New S1PrintDocument
        doc.Fonts = MakeFonts(enFonts.TOKEN_Source_Code, Color.Black, Color.Transparent,
                              enFonts.TOKEN_Line_Labels, Color.Gray, Color.Transparent,
                              enFonts.TOKEN_Page_Footer, Color.Maroon, Color.Transparent)
        ' Styles are keyed by the upper-case enum name.
        Assert.Same(doc.Styles("TOKEN_SOURCE_CODE"), doc.getStyle(enFonts.TOKEN_Source_Code))
        ' With no header item, a request for the header style gets the footer style, and line
        ' numbers fall back to line labels.
        Assert.Same(doc.Styles("TOKEN_PAGE_FOOTER"), doc.getStyle(enFonts.TOKEN_Page_Header))
        Assert.Same(doc.Styles("TOKEN_LINE_LABELS"), doc.getStyle(enFonts.TOKEN_Line_Numbers))
    End Sub

    <Theory>
    <InlineData("255", 255, 0, 0)>
    <InlineData("&HFF0000", 0, 0, 255)>
    <InlineData("Green", 0, 128, 0)>
    <InlineData("#00FF00", 0, 255, 0)>
    <InlineData("12 ab", 245, 245, 245)>
    Public Sub TranslateColor_ReadsWin32NumbersNamesAndHtml(ByVal value As String, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Dim c As Color = New S1PrintDocument().TranslateColor(value)
        Assert.Equal({r, g, b}, {CInt(c.R), CInt(c.G), CInt(c.B)})
    End Sub

    <Fact>
    Public Sub SetPageHeaderFooter_SplitsThreePartsAndAddsColumnsAndLandscape()
        Dim doc As S1PrintDocument = NewDocument()
        ' A two-part footer leaves its first cell empty; 2 sets two page columns and True turns
        ' the page to landscape.
        doc.SetPageHeaderFooter("Left|Centre|Right", "only|two", 2, True, False)
        Dim header As RenderTable = CType(doc.PageLayout.PageHeader, RenderTable)
        Assert.Equal({"Left", "Centre", "Right"}, {CellText(header, 0, 0), CellText(header, 0, 1), CellText(header, 0, 2)})
        Assert.Equal(AlignHorzEnum.Right, header.Cells(0, 2).Style.TextAlignHorz)
        Assert.Null(CType(doc.PageLayout.PageFooter, RenderTable).Cells(0, 0).RenderObject)
        Assert.Equal(2, doc.PageLayout.Columns.Count)
        Assert.True(doc.Landscape)
    End Sub

    <Fact>
    Public Sub Fonts_BecomeStylesByColorUsingAndOutputInColor()
        ' White in Win32 number form, as an editor setting would hold it.
        Dim editorWhite As Color = New S1PrintDocument().TranslateColor("16777215")
        Dim fonts As clsFonts = MakeFonts(enFonts.TOKEN_Source_Code, Color.Red, Color.White,
                                          enFonts.TOKEN_Comment, Color.Red, editorWhite,
                                          enFonts.TOKEN_Line_Numbers, Color.Teal, Color.Transparent)
        Dim doc As New S1PrintDocument
        doc.Fonts = fonts
        Dim custom As Style = doc.getStyle(enFonts.TOKEN_Source_Code)
        Assert.Equal("Courier New", custom.FontName)
        Assert.Equal(Color.Red.ToArgb(), custom.TextColor.ToArgb())
        ' A white background is stored as transparent, so its alpha is 0.
        Assert.Equal(0, custom.BackColor.A)
        Assert.Equal(Color.Red.ToArgb(), doc.getStyle(enFonts.TOKEN_Comment).TextColor.ToArgb())

        ' Printer colours: editor-white backgrounds clear and take the line numbers' colour.
        fonts.ColorUsing = enColorUsing.PRINTER_FONTS_AND_COLORS
        doc.Fonts = fonts
        ' Under printer colours the styles come from the Arial editor items instead of the custom
        ' ones.
        Assert.Equal("Arial", doc.getStyle(enFonts.TOKEN_Source_Code).FontName)
        Assert.Equal(Color.Teal.ToArgb(), doc.getStyle(enFonts.TOKEN_Comment).TextColor.ToArgb())
        Assert.Equal(0, doc.getStyle(enFonts.TOKEN_Comment).BackColor.A)

        fonts.OutputInColor = False
        doc.Fonts = fonts
        ' With colour output off, text turns black even where the font item says teal.
        Assert.Equal(Color.Black.ToArgb(), doc.getStyle(enFonts.TOKEN_Line_Numbers).TextColor.ToArgb())
    End Sub

End Class
