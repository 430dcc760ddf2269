Imports App
Imports Xunit
Imports Lang = App.AddInGlobals.SourceLanguage

''' <summary>
''' The parsers' rules per language, read from the shipped language definition file.
''' </summary>
Public Class ParserTests

    ''' <summary>
    ''' Detail = True makes identifiers and operators get runs of their own. Lines are parsed until
    ''' AtEnd, so state such as an open comment carries from one line to the next within one call.
    ''' </summary>
    Private Shared Function Parse(ByVal language As Lang, ByVal ParamArray lines() As String) As List(Of AddInGlobals.SourceLine)
        Dim parser As New BasicParser
        parser.Detail = True
        parser.Load(lines, language)
        Dim result As New List(Of AddInGlobals.SourceLine)
        Do Until parser.AtEnd
            result.Add(parser.ParseLine())
        Loop
        Return result
    End Function

    ''' <summary>
    ''' The first run of the given kind in a line, or Nothing.
    ''' </summary>
    Private Shared Function RunOf(ByVal line As AddInGlobals.SourceLine, ByVal code As PrintState.FontCode) As String
        ' Only the first matching run is returned, and Nothing means the kind is absent, which
        ' Assert.Null checks.
        For Each run As PrintState.FontRun In line.Runs
            If run.Code = code Then Return run.Text
        Next
        Return Nothing
    End Function

    Private Shared Function Kinds(ByVal runs As IEnumerable(Of PrintState.FontRun)) As String
        ' Drops whitespace-only runs and writes each remaining run as Code:Text. For example, the
        ' number run in "x = 12 + y" becomes "Face19:12".
        Return String.Join(" ", runs.Where(Function(r) r.Text.Trim.Length > 0).Select(Function(r) r.Code.ToString & ":" & r.Text))
    End Function

    <Fact>
    Public Sub BasicKeywordsIgnoreCaseAndQuotesDouble()
        ' The doubled quote stays inside one string run. The lowercase "dim" still counts as a
        ' keyword because Basic ignores case.
        Dim line As AddInGlobals.SourceLine = Parse(Lang.BASIC, "dim s = ""a""""b"" ' note")(0)
        Assert.Equal("dim", RunOf(line, PrintState.CODE_KEYWORD))
        Assert.Equal("""a""""b""", RunOf(line, PrintState.CODE_STRING))
        Assert.Equal("' note", RunOf(line, PrintState.CODE_COMMENT))
    End Sub

    <Fact>
    Public Sub BasicRemIsACommentOnlyAsAWord()
        ' "REM" starts a comment only as a whole word, so "Remark = 1" gets no comment run. A
        ' #Region line is marked as preprocessor.
        Dim lines = Parse(Lang.BASIC, "REM old", "Remark = 1", "#Region ""x""")
        Assert.Equal("REM old", RunOf(lines(0), PrintState.CODE_COMMENT))
        Assert.Null(RunOf(lines(1), PrintState.CODE_COMMENT))
        Assert.Equal("#Region ""x""", RunOf(lines(2), PrintState.CODE_PREPROCESSOR))
    End Sub

    <Fact>
    Public Sub CSharpEscapedQuoteAndBlockCommentAcrossLines()
        Dim parser As New SharpParser
        parser.Load(New String() {"var s = ""a\""b""; /* open", "still */ int x;", "/* never closed"}, Lang.CSHARP)
        Dim first = parser.ParseLine()
        Assert.Equal("""a\""b""", RunOf(first, PrintState.CODE_STRING))
        Assert.Equal("/* open", RunOf(first, PrintState.CODE_COMMENT))
        Dim second = parser.ParseLine()
        Assert.True(second.InComment)
        Assert.Equal("still */", RunOf(second, PrintState.CODE_COMMENT))
        Assert.Equal("int", RunOf(second, PrintState.CODE_KEYWORD))
        Assert.False(parser.HasErrors)
        parser.ParseLine()
        Assert.True(parser.HasErrors)
    End Sub

    <Fact>
    Public Sub CSharpVerbatimStringRunsOnAndIsCaseSensitive()
        Dim parser As New SharpParser
        ' In a verbatim string the backslash escapes nothing, so the string runs on to the quote
        ' on the next line. Such a run-on raises a warning but no error. "String" is not taken as
        ' a keyword because C# keywords are case sensitive.
        parser.Load(New String() {"String v = @""a\", "b"";"}, Lang.CSHARP)
        Dim first = parser.ParseLine()
        Assert.Null(RunOf(first, PrintState.CODE_KEYWORD))
        Assert.Equal("@""a\", RunOf(first, PrintState.CODE_STRING))
        Assert.Equal("b""", RunOf(parser.ParseLine(), PrintState.CODE_STRING))
        Assert.True(parser.HasWarnings)
        Assert.False(parser.HasErrors)
    End Sub

    <Fact>
    Public Sub CppPreprocessorOnlyAtLineStart()
        Dim parser As New CppParser
        ' Leading spaces before "#" are allowed, and the preprocessor run takes the rest of the
        ' line, including the "// io" comment. A "#" in mid-line is not preprocessor.
        parser.Load(New String() {"  #include <stdio.h> // io", "x = a # b;"}, Lang.Cpp)
        Assert.Equal("#include <stdio.h> // io", RunOf(parser.ParseLine(), PrintState.CODE_PREPROCESSOR))
        Assert.Null(RunOf(parser.ParseLine(), PrintState.CODE_PREPROCESSOR))
    End Sub

    <Fact>
    Public Sub JavaScriptTemplateStringAcrossLines()
        Dim parser As New JScriptParser
        ' The backtick string continues across the line break. After its closing backtick, "//" is
        ' again recognised as a comment.
        parser.Load(New String() {"let t = `a", "b`; // c"}, Lang.JAVASCRIPT)
        Assert.Equal("`a", RunOf(parser.ParseLine(), PrintState.CODE_STRING))
        Dim second = parser.ParseLine()
        Assert.Equal("b`", RunOf(second, PrintState.CODE_STRING))
        Assert.Equal("// c", RunOf(second, PrintState.CODE_COMMENT))
    End Sub

    <Fact>
    Public Sub SqlKeywordsIgnoreCaseAndQuotesDouble()
        Dim parser As New SharpParser
        ' The rules follow the language passed to Load, not the parser class: SQL here ignores
        ' case, treats the doubled apostrophe as part of the string, and starts a comment at "--".
        parser.Load(New String() {"SeLeCt x FROM t WHERE n = 'it''s' -- c"}, Lang.SQL)
        Dim line = parser.ParseLine()
        Assert.Equal("SeLeCt", RunOf(line, PrintState.CODE_KEYWORD))
        Assert.Equal("'it''s'", RunOf(line, PrintState.CODE_STRING))
        Assert.Equal("-- c", RunOf(line, PrintState.CODE_COMMENT))
    End Sub

    <Fact>
    Public Sub DetailOffLeavesIdentifiersAndOperatorsPlain()
        Dim parser As New BasicParser
        parser.Load(New String() {"x = 12 + y"}, Lang.BASIC)
        ' With Detail left off, x, =, + and y stay plain, so the number 12 is the only run that is
        ' not plain.
        Assert.Equal("Face19:12", Kinds(parser.ParseLine().Runs.Where(Function(r) r.Code <> PrintState.CODE_PLAIN)))
    End Sub

    <Fact>
    Public Sub PlainTextHasNoRules()
        Dim parser As New BasicParser
        ' TEXT has no rules, so quotes and apostrophes produce no string or comment runs.
        parser.Load(New String() {"Dim s = ""x"" ' not a comment"}, Lang.TEXT)
        Assert.True(parser.ParseLine().Runs.All(Function(r) r.Code = PrintState.CODE_PLAIN))
    End Sub

    <Fact>
    Public Sub CssSelectorsPropertiesValuesAndOpenBlock()
        Dim scanner As New ScriptScanner
        ' The colon inside "a:hover" stays part of the selector, while the colon after "color" is
        ' a separator. The "@media print {" line leaves a block open at the end of the input,
        ' which sets HasErrors.
        scanner.Load(New String() {"a:hover { color: #fff !important; }", "@media print {"})
        Assert.Equal("Face26:a:hover Face21:{ Face20:color Face21:: Face19:#fff Face15:!important Face21:; Face21:}", Kinds(scanner.ParseLine().Runs))
        Assert.Equal("Face24:@media Face26:print Face21:{", Kinds(scanner.ParseLine().Runs))
        Assert.True(scanner.HasErrors)
    End Sub

    <Fact>
    Public Sub HtmlTagsAttributesEntitiesCommentsAndScript()
        Dim state As New PrintState
        ' ParseMarkup keeps its state between calls. The comment opened on the first line
        ' continues as "b -->" on the next, and script content stays Face23 across calls until
        ' "</script>", after which text returns to Face6.
        state.Load(Lang.Html)
        Assert.Equal("Face0:< Face1:p Face2:class Face3:= Face7:""x"" Face0:> Face22:&amp; Face14:<!-- a", Kinds(state.ParseMarkup("<p class=""x"">&amp; <!-- a")))
        Assert.Equal("Face14:b --> Face0:< Face1:script Face0:> Face23:var x = 1;", Kinds(state.ParseMarkup("b --> <script>var x = 1;")))
        Assert.Equal("Face23:go(); Face0:</ Face1:script Face0:> Face6:done", Kinds(state.ParseMarkup("go();</script>done")))
    End Sub

    <Fact>
    Public Sub MarkupTagLeftOpenGoesOn()
        Dim state As New PrintState
        state.Load(Lang.XML)
        ' A tag left open after "=" resumes with the attribute value on the next call, and CDATA
        ' stays Face29 until "]]>".
        Assert.Equal("Face0:< Face1:a Face2:b Face3:=", Kinds(state.ParseMarkup("<a b=")))
        Assert.Equal("Face7:""1"" Face0:/> Face29:<![CDATA[ x", Kinds(state.ParseMarkup("""1""/><![CDATA[ x")))
        Assert.Equal("Face29:y ]]>", Kinds(state.ParseMarkup("y ]]>")))
    End Sub

    <Fact>
    Public Sub XamlNamespacesKeywordsPropertiesAndExtensions()
        Dim state As New PrintState
        state.Load(Lang.Xaml)
        ' Each attribute form gets its own face: namespace declarations Face23, x: keywords
        ' Face18, the attached property Grid.Row Face32, and a {Binding} value Face8 where a plain
        ' value is Face7.
        Assert.Equal("Face0:< Face1:Grid Face23:xmlns:x Face3:= Face7:""u"" Face18:x:Name Face3:= Face7:""g"" Face32:Grid.Row Face3:= Face8:""{Binding R}"" Face0:/>",
                     Kinds(state.ParseMarkup("<Grid xmlns:x=""u"" x:Name=""g"" Grid.Row=""{Binding R}""/>")))
    End Sub
    <Fact>
    Public Sub SupportedTypesMapExtensionsToLanguages()
        ' The lookup ignores case, so ".H" maps to Cpp, and an unlisted extension gives UNKNOWN.
        Dim types As New VScodePrint.clsSupportedFileType
        types.LoadSupportedTypes()
        Assert.Equal(Lang.BASIC, types.GetLanguageByExtension(".vb"))
        Assert.Equal(Lang.Cpp, types.GetLanguageByExtension(".H"))
        Assert.Equal(Lang.XML, types.GetLanguageByExtension(".xsd"))
        Assert.Equal(Lang.UNKNOWN, types.GetLanguageByExtension(".exe"))
    End Sub

    <Fact>
    Public Sub ConnectionsOpenAndCloseAtBlocks()
        Dim analyser As New ConnectionAnalyser
        ' A single-line If opens nothing, Exit Sub closes nothing, and a bare End is neither an
        ' opening nor a closing.
        Dim vb = Parse(Lang.BASIC, "Public Sub Go()", "If x Then y = 1", "If x Then", "End If", "Exit Sub", "End Sub", "End")
        Assert.Equal({BelveNex.PrintPreview.ConnectionKind.Open, BelveNex.PrintPreview.ConnectionKind.None, BelveNex.PrintPreview.ConnectionKind.Open,
                      BelveNex.PrintPreview.ConnectionKind.Close, BelveNex.PrintPreview.ConnectionKind.None, BelveNex.PrintPreview.ConnectionKind.Close,
                      BelveNex.PrintPreview.ConnectionKind.None}, vb.Select(Function(l) analyser.Analyse(l)).ToArray)
        Dim parser As New SharpParser
        ' A line holding both "{" and "}" balances out to None. Only a lone brace opens or closes
        ' a block, and "class A" itself does not.
        parser.Load(New String() {"class A", "{", "  void F() { }", "}"}, Lang.CSHARP)
        Dim kinds As New List(Of BelveNex.PrintPreview.ConnectionKind)
        Do Until parser.AtEnd
            kinds.Add(analyser.Analyse(parser.ParseLine()))
        Loop
        Assert.Equal({BelveNex.PrintPreview.ConnectionKind.None, BelveNex.PrintPreview.ConnectionKind.Open, BelveNex.PrintPreview.ConnectionKind.None,
                      BelveNex.PrintPreview.ConnectionKind.Close}, kinds.ToArray)
    End Sub

    <Fact>
    Public Sub IndexEntriesGatherOccurrencesInTermOrder()
        ' Entries come back sorted without regard to case, so "apply" precedes "Run". A repeated
        ' term adds an occurrence to its existing entry, so "Run" has two.
        Dim index As New IndexCache
        index.Add("Run", New C1.C1Preview.RenderText("1"))
        index.Add("apply", New C1.C1Preview.RenderText("2"))
        index.Add("Run", New C1.C1Preview.RenderText("3"))
        Assert.Equal({"apply", "Run"}, index.Entries.Select(Function(e) e.Text).ToArray)
        Assert.Equal(2, index.Entries(1).Occurrences.Count)
    End Sub
End Class
