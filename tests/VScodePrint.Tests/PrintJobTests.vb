Imports App
Imports BelveNex.Outlines
Imports BelveNex.PrintPreview
Imports Xunit

''' <summary>
''' The rules of a print, preview or export run (CodePrintJob.Rules). CodePrintJob itself holds
''' WPF windows and renderers in its fields and cannot load without WPF; its rules class holds
''' none, so the page setup, header and footer, the files left out, the sample language, the line
''' ranges, the contents and the export run through it here.
''' </summary>
Public Class PrintJobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, because xUnit builds a new instance for
    ''' every test.
    ''' </summary>
    Private ReadOnly mFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "PrintJobTests" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub New()
        ' Mono takes the application data folder, and so the settings file, from XDG_CONFIG_HOME.
        IO.Directory.CreateDirectory(mFolder)
        ' Every settings file that the run reads or writes then lands in mFolder instead of the
        ' user's profile.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mFolder)
    End Sub

    ''' <summary>
    ''' ActiveSink is shared and UseSettings replaces it, so it is cleared here before the next
    ''' test. The recursive delete also removes the exported PDFs and the watermark picture.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AddInGlobals.ActiveSink = Nothing
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mOldConfig)
        IO.Directory.Delete(mFolder, True)
    End Sub

    Private Shared Function Part(ByVal id As String, Optional ByVal text As String = "") As AddInGlobals.TextPart
        Return New AddInGlobals.TextPart With {.ID = id, .Text = text}
    End Function

    ''' <summary>
    ''' Verify runs on the fresh PrintOptions before any value is set. The margin fields give top,
    ''' bottom, left and right in that order: 2, 1.5, 3 and 1 cm. In the header and footer, the
    ''' Middle part fills cell 0, Start fills cell 1 and End fills cell 2.
    ''' </summary>
    Private Shared Sub UseSettings()
        AddInGlobals.ActiveSink = New PrintOptions
        AddInGlobals.ActiveSink.Verify()
        With AddInGlobals.ActiveSink
            .PageSetup.PaperKind = Drawing.Printing.PaperKind.A4
            .PageSetup.Orientation = AddInGlobals.EnabledKind.Landscape
            .PageSetup.Margins.Label = StringTable.GetString(17436)
            .PageSetup.Margins.Default = 2
            .PageSetup.Margins.Minimum = 1.5D
            .PageSetup.Margins.Maximum = 3
            .PageSetup.Margins.Step = 1
            .HeaderFooter.Header.RangeMiddle = Part(StringTable.GetString(16718))
            .HeaderFooter.Header.RangeStart = Part(StringTable.GetString(40305))
            .HeaderFooter.Header.RangeEnd = Part(StringTable.GetString(52221))
            .HeaderFooter.Footer.Middle = Part(StringTable.GetString(16453))
            .HeaderFooter.Footer.Start = Part(StringTable.GetString(52172), "Confidential")
            .HeaderFooter.Footer.End = Part(StringTable.GetString(52304))
        End With
    End Sub

    ''' <summary>
    ''' Adds lineCount numbered lines of the form "Dim xN As Integer" to a listing inside an area,
    ''' so each document has a body to export.
    ''' </summary>
    Private Shared Function WithListing(ByVal doc As S1PrintDocument, ByVal lineCount As Integer) As S1PrintDocument
        Dim area As New S1RenderArea(doc)
        Dim listing As New S1RenderSourceCode(area)
        For I As Integer = 1 To lineCount
            listing.AddLine(I)
            listing.AddSegment("Dim x" & I & " As Integer", Nothing)
        Next
        area.Children.Add(listing)
        doc.Body.Children.Add(area)
        Return doc
    End Function

    <Fact>
    Public Sub ExportWritesTheRunToTheExportFolderUnderTheSolutionName()
        UseSettings()
        Dim folder As String = IO.Path.Combine(mFolder, "Export")
        Dim multi As New S1MultiDocument
        multi.AddDocument(WithListing(CodePrintJob.Rules.NewDocument("Main.vb", IO.Path.Combine("src", "Main.vb"), "Core", "Demo", ""), 3), False, False)
        multi.AddDocument(WithListing(CodePrintJob.Rules.NewDocument("Util.vb", IO.Path.Combine("src", "Util.vb"), "Core", "Demo", ""), 3), False, False)
        ' With two documents in the multi-document, Export(False) writes one file each. Both names
        ' start with "Demo_", taken from ExportFileName with an empty project.
        Using control As New S1PrintPreviewControl With {.ExportDirectory = folder, .ExportFileName = CodePrintJob.Rules.ExportFileName("Demo", "")}
            control.S1MultiDocument = multi
            Dim files() As String = control.Export(False)
            Assert.Equal(2, files.Length)
            Assert.All(files, Sub(f) Assert.True(IO.File.Exists(f)))
            Assert.StartsWith(IO.Path.Combine(folder, "Demo_"), files(0))
        End Using
        ' A project name is appended after an underscore. With no solution or project, the name
        ' comes from StringTable 1047 and gets ".pdf".
        Assert.Equal("Demo_Core.pdf", CodePrintJob.Rules.ExportFileName("Demo", "Core"))
        Assert.Equal(StringTable.GetString(1047) & ".pdf", CodePrintJob.Rules.ExportFileName("", ""))
    End Sub

    <Fact>
    Public Sub DocumentTakesPaperMarginsWatermarkHeaderAndFooterFromTheSettings()
        UseSettings()
        Dim doc As S1PrintDocument = CodePrintJob.Rules.NewDocument("Main.vb", IO.Path.Combine("src", "Main.vb"), "Core", "Demo", "")
        Assert.True(doc.Landscape)
        Assert.Equal(Drawing.Printing.PaperKind.A4, doc.PaperKind)
        Assert.Equal(2, doc.MarginTop.ConvertUnit(C1.C1Preview.UnitTypeEnum.Cm), 3)
        Assert.Equal(1.5, doc.MarginBottom.ConvertUnit(C1.C1Preview.UnitTypeEnum.Cm), 3)
        Assert.Equal(3, doc.MarginLeft.ConvertUnit(C1.C1Preview.UnitTypeEnum.Cm), 3)
        Assert.Equal(1, doc.MarginRight.ConvertUnit(C1.C1Preview.UnitTypeEnum.Cm), 3)
        Dim header = CType(doc.PageLayout.PageHeader, C1.C1Preview.RenderTable)
        Assert.Equal({"Main.vb", "Core", "(PageNo)"}, {header.Cells(0, 0).Text, header.Cells(0, 1).Text, header.Cells(0, 2).Text})
        Dim footer = CType(doc.PageLayout.PageFooter, C1.C1Preview.RenderTable)
        Assert.Equal({"", "Confidential", "(PageNo) / (PageCount)"}, {footer.Cells(0, 0).Text, footer.Cells(0, 1).Text, footer.Cells(0, 2).Text})

        ' No watermark appears until Output is on and Filename points to a picture. A width of 20
        ' proves that the 20 × 10 bitmap written here is the one that was loaded.
        Assert.Null(doc.PageLayout.Watermark)
        Dim picture As String = IO.Path.Combine(mFolder, "mark.png")
        Using image As New Drawing.Bitmap(20, 10)
            image.Save(picture, Drawing.Imaging.ImageFormat.Png)
        End Using
        AddInGlobals.ActiveSink.Watermark.Output = True
        AddInGlobals.ActiveSink.Watermark.Filename = picture
        ' An empty path, project and solution still produce a document.
        Dim marked = CType(CodePrintJob.Rules.NewDocument("Main.vb", "", "", "", "").PageLayout.Watermark, C1.C1Preview.RenderImage)
        Assert.Equal(20, marked.Image.Width)

        ' Under this label, Margin(1, label) gives one inch, whereas the label set in UseSettings
        ' yields centimetres.
        AddInGlobals.ActiveSink.PageSetup.Margins.Label = StringTable.GetString(17472)
        Assert.Equal(1, CodePrintJob.Rules.Margin(1, AddInGlobals.ActiveSink.PageSetup.Margins.Label).ConvertUnit(C1.C1Preview.UnitTypeEnum.Inch), 3)
    End Sub

    <Fact>
    Public Sub HeaderAndFooterFieldsGiveTheirValues()
        Dim file As String = IO.Path.Combine("src", "App", "Main.vb")
        ' The fields hold the file path, project, solution and program name, in that order. The
        ' file name part is derived from fields(0). A Part's own text comes back where the id is
        ' not a field, while a part whose text is "(None)" yields an empty string. One id comes
        ' back unchanged as its own text.
        Dim fields() As String = {file, "Core", "Demo", "Program"}
        Assert.Equal("", CodePrintJob.Rules.FieldText(Part(StringTable.GetString(16453), "(None)"), fields))
        Assert.Equal("Main.vb", CodePrintJob.Rules.FieldText(Part(StringTable.GetString(16718)), fields))
        Assert.Equal(file, CodePrintJob.Rules.FieldText(Part(StringTable.GetString(39882)), fields))
        Assert.Equal("Demo", CodePrintJob.Rules.FieldText(Part(StringTable.GetString(16844)), fields))
        Assert.Equal("Program", CodePrintJob.Rules.FieldText(Part(StringTable.GetString(16604)), fields))
        Assert.Equal(Environment.UserName, CodePrintJob.Rules.FieldText(Part(StringTable.GetString(40384)), fields))
        Assert.Equal(StringTable.GetString(16982), CodePrintJob.Rules.FieldText(Part(StringTable.GetString(16982)), fields))
        Assert.Equal("Draft", CodePrintJob.Rules.FieldText(Part(StringTable.GetString(52172), "Draft"), fields))
    End Sub

    <Fact>
    Public Sub ExcludedFilesAndFoldersAreLeftOut()
        ' Patterns are separated by ";" or line breaks and are compared without regard to case, so
        ' "*.Designer.vb" matches "Form1.designer.vb". "obj" must match a whole folder name, so
        ' "objects" is not excluded. "Temp*" matches the folder "TempFiles". An empty list
        ' excludes nothing.
        Dim exclusions As String = "*.Designer.vb; obj" & vbCrLf & "Temp*"
        Assert.True(CodePrintJob.Rules.IsExcluded("C:\src\App\Form1.designer.vb", exclusions))
        Assert.True(CodePrintJob.Rules.IsExcluded("C:\src\App\obj\Debug\Gen.vb", exclusions))
        Assert.True(CodePrintJob.Rules.IsExcluded("C:\src\TempFiles\Main.vb", exclusions))
        Assert.False(CodePrintJob.Rules.IsExcluded("C:\src\App\Main.vb", exclusions))
        Assert.False(CodePrintJob.Rules.IsExcluded("C:\src\objects\Main.vb", exclusions))
        Assert.False(CodePrintJob.Rules.IsExcluded("C:\src\App\Main.vb", ""))
    End Sub

    <Fact>
    Public Sub AdditionalFileTypesPrintAsText()
        ' Entries may be separated by ";" or "," and written as ".log", "txt" or "*.cfg". Matching
        ' ignores case. A file that matches no entry, or any file when the list is empty, gives
        ' UNKNOWN.
        Dim fileTypes As String = ".log; txt, *.cfg"
        Assert.Equal(AddInGlobals.SourceLanguage.TEXT, CodePrintJob.Rules.AdditionalLanguage("C:\src\run.LOG", fileTypes))
        Assert.Equal(AddInGlobals.SourceLanguage.TEXT, CodePrintJob.Rules.AdditionalLanguage("C:\src\read.txt", fileTypes))
        Assert.Equal(AddInGlobals.SourceLanguage.TEXT, CodePrintJob.Rules.AdditionalLanguage("C:\src\app.cfg", fileTypes))
        Assert.Equal(AddInGlobals.SourceLanguage.UNKNOWN, CodePrintJob.Rules.AdditionalLanguage("C:\src\logo.png", fileTypes))
        Assert.Equal(AddInGlobals.SourceLanguage.UNKNOWN, CodePrintJob.Rules.AdditionalLanguage("C:\src\run.log", ""))
    End Sub

    <Fact>
    Public Sub SampleLanguageIsTheOneTheOptionsWindowNames()
        ' Each language constant used by the options window maps to exactly one SourceLanguage,
        ' and a new constant needs its own case.
        Assert.Equal(AddInGlobals.SourceLanguage.BASIC, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_BASIC))
        Assert.Equal(AddInGlobals.SourceLanguage.CSHARP, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_CSHARP))
        Assert.Equal(AddInGlobals.SourceLanguage.Cpp, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_CPP))
        Assert.Equal(AddInGlobals.SourceLanguage.JAVASCRIPT, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_JAVASCRIPT))
        Assert.Equal(AddInGlobals.SourceLanguage.Html, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_HTML))
        Assert.Equal(AddInGlobals.SourceLanguage.XML, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_XML))
        Assert.Equal(AddInGlobals.SourceLanguage.Xaml, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_XAML))
        Assert.Equal(AddInGlobals.SourceLanguage.CSS, CodePrintJob.Rules.LanguageOf(PrintState.FontWeight.LANG_CSS))
    End Sub

    <Fact>
    Public Sub ProcedureRangeCountsLinesMembersAndOutlinesFromItsFirstLine()
        Dim lines = Enumerable.Range(1, 30).Select(Function(i) "line " & i).ToArray
        Assert.Equal({"line 10", "line 11"}, CodePrintJob.Rules.Slice(lines, 10, 20).Take(2).ToArray)
        Assert.Equal(11, CodePrintJob.Rules.Slice(lines, 10, 20).Length)

        Dim members As New SortedList From {
            {12, New AddInGlobals.CodeElementInfo With {.ElementText = "Run", .StartPointLine = 12, .EndPointLine = 18, .StartLine = 11, .EndLine = -1}},
            {25, New AddInGlobals.CodeElementInfo With {.ElementText = "Later", .StartPointLine = 25, .EndPointLine = 28}}}
        ' Only members that start inside the range are kept, so "Later" at 25 is dropped.
        ' Positions shift by first − 1: 12 becomes 3, 18 becomes 9 and 11 becomes 2. The EndLine
        ' of −1 is left as −1, and Nothing in gives Nothing out.
        Dim shifted As SortedList = CodePrintJob.Rules.ShiftMembers(members, 10, 20)
        Assert.Equal({3}, shifted.Keys.Cast(Of Integer).ToArray)
        Dim run = CType(shifted(3), AddInGlobals.CodeElementInfo)
        Assert.Equal({3, 9, 2, -1}, {run.StartPointLine, run.EndPointLine, run.StartLine, run.EndLine})
        Assert.Null(CodePrintJob.Rules.ShiftMembers(Nothing, 10, 20))

        Dim outlines As New SortedList From {
            {12, New Outline With {.StartLine = 12, .EndLine = 15, .IsExpanded = False, .BannerText = "..."}},
            {5, New Outline With {.StartLine = 5, .EndLine = 25}}}
        ' The outline at 12–15 becomes 3–6. The one starting at 5 lies partly outside the range
        ' and is dropped. IsExpanded = False comes out as IsCollapsed.
        Dim inside As SortedList = CodePrintJob.Rules.ShiftOutlines(outlines, 10, 20)
        Assert.Equal({3}, inside.Keys.Cast(Of Integer).ToArray)
        Dim outline = CType(inside(3), Outline)
        Assert.Equal({3, 6}, {outline.StartLine, outline.EndLine})
        Assert.True(outline.IsCollapsed)
    End Sub

    <Fact>
    Public Sub ContentsListMethodsAndPropertiesAsAsked()
        Dim members As New SortedList From {
            {3, New AddInGlobals.CodeElementInfo With {.ElementText = "Program", .ElementKind = EnvDTE.vsCMElement.vsCMElementClass}},
            {5, New AddInGlobals.CodeElementInfo With {.ElementText = "Start", .ElementKind = EnvDTE.vsCMElement.vsCMElementFunction}},
            {9, New AddInGlobals.CodeElementInfo With {.ElementText = "Count", .ElementKind = EnvDTE.vsCMElement.vsCMElementProperty}},
            {14, New AddInGlobals.CodeElementInfo With {.ElementText = "Add", .ElementKind = EnvDTE.vsCMElement.vsCMElementFunction}}}
        ' The flags select methods, properties and alphabetical order. The class entry is never
        ' listed, and without sorting the members keep their line order. With both kinds off the
        ' list is empty. ClassNameOf returns the text of the class element.
        Assert.Equal({"Start", "Count", "Add"}, CodePrintJob.Rules.TocMembers(members, True, True, False).Select(Function(m) m.ElementText).ToArray)
        Assert.Equal({"Add", "Count", "Start"}, CodePrintJob.Rules.TocMembers(members, True, True, True).Select(Function(m) m.ElementText).ToArray)
        Assert.Equal({"Start", "Add"}, CodePrintJob.Rules.TocMembers(members, True, False, False).Select(Function(m) m.ElementText).ToArray)
        Assert.Empty(CodePrintJob.Rules.TocMembers(members, False, False, False))
        Assert.Equal("Program", CodePrintJob.Rules.ClassNameOf(members))
    End Sub

End Class
