Imports App
Imports VScodePrint
Imports Xunit

''' <summary>
''' The translation of captions and texts through ResourceDocuments (AddInGlobals.ActiveHandler)
''' and the language documents that it loads from the assembly.
''' </summary>
Public Class ResourceDocumentsTests

    ''' <summary>
    ''' The key comes from the string table and is looked up in the language document that a new
    ''' handler loads on its own; the expected text is the English caption.
    ''' </summary>
    <Fact>
    Public Sub MenuCaptionIsTakenFromTheLanguageDocument()
        ' Commands.SetCommandText: the Options entry.
        Assert.Equal("Options...", New ResourceDocuments().Translate(StringTable.GetString(1989)))
    End Sub

    <Fact>
    Public Sub UnknownTextIsShownAsItIs()
        Dim handler As New ResourceDocuments()
        ' A text with no entry in the language document comes back unchanged, from both the
        ' one-argument overload and the overload that takes a command code.
        Assert.Equal(StringTable.GetString(1462), handler.Translate(StringTable.GetString(1462)))
        Assert.Equal(StringTable.GetString(62888), handler.Translate(AddInGlobals.CommandCode.eMessage, StringTable.GetString(62888)))
    End Sub

    <Fact>
    Public Sub CommandCodeTextFallsBackToTheGeneralTexts()
        ' The text has no entry under the eCaption command code, so the lookup falls back to the
        ' general texts.
        Assert.Equal("About VScodePrint...", New ResourceDocuments().Translate(AddInGlobals.CommandCode.eCaption, StringTable.GetString(2043)))
    End Sub

    <Fact>
    Public Sub SelectedLanguageLoadsItsDocument()
        Dim culture As New clsCulture()
        culture.SelectLanguage()
        Dim handler As New ResourceDocuments()
        ' A new handler loads nothing until LoadLanguage is called.
        Assert.False(handler.Loaded)
        Assert.True(handler.LoadLanguage(culture.UiLanguage, False))
        Assert.True(handler.Loaded)
        Assert.Equal("En", handler.Culture)
        Assert.Equal("En", handler.CultureDocument.DocumentElement.GetAttribute("Code"))

        ' A German user interface selects German.
        Dim uiCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        ' The UI culture belongs to the whole thread. The Finally block puts it back even if
        ' SelectLanguage throws, so later tests still see the original culture.
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("de-DE")
            culture.SelectLanguage()
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = uiCulture
        End Try
        ' This is read after the culture has been put back, so UiLanguage keeps the value that
        ' SelectLanguage stored.
        Assert.Equal("De", culture.UiLanguage)
    End Sub

    <Fact>
    Public Sub UnlistedLanguageGetsTheDefaultDocument()
        Dim handler As New ResourceDocuments()
        ' LoadLanguage still returns True here, but Culture stays "En" and the English caption is
        ' used, so this language gets the default document.
        Assert.True(handler.LoadLanguage("De", False))
        Assert.Equal("En", handler.Culture)
        Assert.Equal("Options...", handler.Translate(StringTable.GetString(1989)))
    End Sub

End Class
