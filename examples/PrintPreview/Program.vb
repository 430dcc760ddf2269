Imports BelveNex.PrintPreview

Namespace PrintPreviewExample
''' <summary>
''' Prints a source file the way VScodePrint does: PrintPreview.exe source-file export-folder.
''' The file becomes an S1PrintDocument (styles from clsFonts, page header and footer, its lines
''' in an S1RenderSourceCode, comments coloured, #Region blocks as outlines), is shown in an S1PrintPreviewControl, exported
''' to the folder as one image per page, and the window then closes.
''' </summary>
Module Program

    <STAThread>
    Function Main(ByVal args As String()) As Integer
        ' Fewer than two arguments stops here, before any file is read or window made, with the
        ' usage text on standard error.
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: PrintPreview <source file> <export folder>")
            Return 2
        End If
        Dim sourceFile As String = args(0)
        ' The document is fully built before the form exists; IO.File.ReadAllLines throws if the
        ' source file cannot be read.
        Dim doc As S1PrintDocument = BuildDocument(sourceFile)

        Dim form As New Form With {.Text = "Print preview - " & IO.Path.GetFileName(sourceFile), .Width = 900, .Height = 700}
        ' The export folder comes straight from the second argument, and each page image takes its
        ' name from the source file name plus ".png".
        Dim preview As New S1PrintPreviewControl With {.Dock = DockStyle.Fill, .ExportDirectory = args(1), .ExportFileName = IO.Path.GetFileName(sourceFile) & ".png"}
        form.Controls.Add(preview)
        AddHandler preview.PreviewReady, Sub() Console.WriteLine("Preview ready: {0} page(s)", preview.PreviewPane.Pages.Count)
        ' Shown fires once the form is first on screen, so the document is assigned, previewed and
        ' exported while the window is visible.
        AddHandler form.Shown, Sub()
                                   preview.PrintDocument = doc
                                   ' DoEvents lets pending window messages be handled before the
                                   ' export starts.
                                   Application.DoEvents()
                                   For Each exported As String In preview.Export(False)
                                       Console.WriteLine(exported)
                                   Next
                                   ' Closing the only form ends Application.Run, so Main goes on
                                   ' to return 0.
                                   form.Close()
                               End Sub
        Application.Run(form)
        Return 0
    End Function

    ''' <summary>
    ''' Font items for the styles the listing uses; custom set, in colour.
    ''' </summary>
    Private Function ExampleFonts() As clsFonts
        ' With CUSTOM_FONTS_AND_COLORS the CustomFontItems filled below are the ones turned into
        ' styles.
        Dim fonts As New clsFonts With {.OutputInColor = True, .ColorUsing = enColorUsing.CUSTOM_FONTS_AND_COLORS}
        ' Each row holds the enFonts id, font name, point size, text colour and bold flag.
        Dim items As New List(Of Object()) From {
            New Object() {enFonts.TOKEN_Source_Code, "Courier New", 9, Color.Black, False},
            New Object() {enFonts.TOKEN_Comment, "Courier New", 9, Color.Green, False},
            New Object() {enFonts.TOKEN_String, "Courier New", 9, Color.DarkRed, False},
            New Object() {enFonts.TOKEN_Line_Numbers, "Arial", 7, Color.Gray, False},
            New Object() {enFonts.TOKEN_Line_Labels, "Arial", 7, Color.DarkGray, False},
            New Object() {enFonts.TOKEN_Outline_Banner, "Courier New", 9, Color.Blue, False},
            New Object() {enFonts.TOKEN_Page_Header, "Arial", 9, Color.Black, True},
            New Object() {enFonts.TOKEN_Page_Footer, "Arial", 8, Color.Black, False}}
        For Each item As Object() In items
            Dim name As String = [Enum].GetName(GetType(enFonts), item(0))
            ' The enum name is both key and display name, the id is the enum's integer value, and
            ' every background is White, which the document stores as transparent.
            fonts.CustomFontItems.Add(name, CInt(item(0)), name, CStr(item(1)), CInt(item(2)), CType(item(3), Color), Color.White, CBool(item(4)), False, False, True, True, False)
        Next
        Return fonts
    End Function

    Private Function BuildDocument(ByVal sourceFile As String) As S1PrintDocument
        Dim doc As New S1PrintDocument With {.ID = sourceFile}
        doc.MarginLeft = New C1.C1Preview.Unit(0.75, C1.C1Preview.UnitTypeEnum.Inch)
        doc.MarginRight = doc.MarginLeft
        doc.MarginTop = doc.MarginLeft
        doc.MarginBottom = doc.MarginLeft
        doc.Fonts = ExampleFonts()
        ' Parts are split on "|", so "name||date" gives the name on the left, an empty centre and
        ' the date on the right; 1 is the column count and the first False keeps portrait.
        doc.SetPageHeaderFooter(IO.Path.GetFileName(sourceFile) & "||" & Date.Today.ToShortDateString(), "||Page (PageNo) of (PageCount)", 1, False, False)

        Dim lines As String() = IO.File.ReadAllLines(sourceFile)
        Dim area As New S1RenderArea(doc)
        ' Outlines are keyed by 1-based start line, the same numbering lineNumber uses below.
        Dim listing As New S1RenderSourceCode(area) With {.OutlinesByStartLineNumber = RegionOutlines(lines)}
        Dim codeStyle = doc.getStyle(enFonts.TOKEN_Source_Code)
        Dim commentStyle = doc.getStyle(enFonts.TOKEN_Comment)
        Dim lineNumber As Integer = 0
        For Each line As String In lines
            lineNumber += 1
            ' AddLine returns False for a line hidden in a closed outline; RegionOutlines only
            ' makes open ones, so in practice each line is printed.
            If Not listing.AddLine(lineNumber) Then Continue For
            ' Tabs are widened before the comment search so the split offsets match the text
            ' actually printed.
            line = line.Replace(vbTab, "    ")
            Dim comment As Integer = CommentStart(line)
            ' For "x = 1 ' set" CommentStart gives 6, so "x = 1 " is code and "' set" is comment;
            ' with no comment the whole line is code and the second segment is skipped.
            listing.AddSegment(line.Substring(0, comment), codeStyle)
            If comment < line.Length Then listing.AddSegment(line.Substring(comment), commentStyle)
        Next
        area.Children.Add(listing)
        doc.Body.Children.Add(area)
        Return doc
    End Function

    ''' <summary>
    ''' The #Region blocks as outlines by start line, as the editor's outlining would give them.
    ''' </summary>
    Private Function RegionOutlines(ByVal lines As String()) As SortedList
        Dim outlines As New SortedList
        ' A stack pairs each end with the most recent unclosed #Region, so nested regions close
        ' inside out.
        Dim open As New Stack(Of Integer)
        For i As Integer = 0 To lines.Length - 1
            ' Trimming and lower-casing make indentation and letter case irrelevant to the match.
            Dim text As String = lines(i).Trim().ToLowerInvariant()
            If text.StartsWith("#region") Then open.Push(i + 1)
            ' Both end spellings are accepted; an end with nothing open is ignored, and a #Region
            ' never closed gets no outline.
            If (text.StartsWith("#end region") OrElse text.StartsWith("#endregion")) AndAlso open.Count > 0 Then
                Dim start As Integer = open.Pop()
                outlines.Add(start, New BelveNex.Outlines.Outline(start, 0, i + 1, 0, True, False, ""))
            End If
        Next
        Return outlines
    End Function

    ''' <summary>
    ''' Where a VB (') or C-style (//) comment starts, outside strings; the line length if none.
    ''' </summary>
    Private Function CommentStart(ByVal line As String) As Integer
        Dim inString As Boolean = False
        For i As Integer = 0 To line.Length - 1
            ' Each double quote flips the state, so VB's doubled quote inside a string flips twice
            ' and leaves it unchanged.
            If line(i) = """"c Then inString = Not inString
            ' In s = "a'b" ' c the apostrophe at 6 is inside quotes and passed over, and 10 is
            ' returned.
            If Not inString AndAlso (line(i) = "'"c OrElse (line(i) = "/"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = "/"c)) Then Return i
        Next
        ' Returning the length makes the caller's code segment the whole line and skips the
        ' comment segment.
        Return line.Length
    End Function

End Module
End Namespace
