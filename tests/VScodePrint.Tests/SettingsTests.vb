Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports App
Imports BelveNex.PrintPreview
Imports Xunit

' The settings live in process-wide globals (ActiveSink, the settings file), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings jobs: the shipped defaults, the settings file, and a snapshot restored over it.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID-named folder under the temp path gives each test its own settings location.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "VScodePrintSettings" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The old value may be Nothing. Dispose passes it back to SetEnvironmentVariable, and a
    ''' Nothing value removes the variable.
    ''' </summary>
    Private ReadOnly mOldConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly mOldCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this constructor and Dispose wrap every test.
    ''' </summary>
    Public Sub New()
        ' Mono takes the application data folder, and so the settings file, from XDG_CONFIG_HOME.
        Directory.CreateDirectory(mFolder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mFolder)
        ' ActiveSink is a process-wide global. Clearing it stops a PrintOptions left over from an
        ' earlier test from being used.
        AddInGlobals.ActiveSink = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AddInGlobals.ActiveSink = Nothing
        Thread.CurrentThread.CurrentCulture = mOldCulture
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", mOldConfig)
        ' The recursive delete removes the settings file, the snapshot and any other files written
        ' into the folder.
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>
    ''' Returns the sorted names of the root element's child elements. Text, whitespace and comment
    ''' nodes are skipped, so two files compare equal when they have the same groups in any order.
    ''' </summary>
    Private Shared Function GroupNames(ByVal file As String) As String()
        Dim document As New XmlDocument
        document.Load(file)
        Return document.DocumentElement.ChildNodes.OfType(Of XmlElement).Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray
    End Function

    <Fact>
    Public Sub VerifyLoadsTheDefaultsIntoEveryGroupAndWritesTheSettingsFile()
        Dim options As New PrintOptions
        ' The settings path follows XDG_CONFIG_HOME into the test folder, and no file exists there
        ' yet.
        Assert.StartsWith(mFolder, AddInGlobals.SettingsFile())
        Assert.False(File.Exists(AddInGlobals.SettingsFile()))

        Assert.True(options.Verify())

        ' Verify has written the settings file with the same groups as the shipped default file.
        Assert.Equal(GroupNames(AddInGlobals.DefaultOptionFile()), GroupNames(AddInGlobals.SettingsFile()))
        Assert.Equal(AddInGlobals.SortOrder.dlsDrawLine, options.BlockDividers(1).FirstKind)
        Assert.Equal("cm", options.PageSetup.Margins.Label)
        Assert.Equal("PageOfPages", options.HeaderFooter.Footer.Start.ID)
        Assert.Equal(Color.Blue, options.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Keyword).Foreground)
        ' Each enFonts value must have a custom font item whose ID equals the value's integer, and
        ' an editor font item.
        For Each font As enFonts In [Enum].GetValues(GetType(enFonts))
            Assert.Equal(CInt(font), options.CodeDisplayOptions.CustomFontItems.Font(font).ID)
            Assert.NotNull(options.CodeDisplayOptions.EditorFontItems.Font(font))
        Next
    End Sub

    <Fact>
    Public Sub SavedSettingsComeBackInTheNextPrintOptionsWhateverTheCulture()
        ' German formatting writes 5.5 as "5,5". Saving under de-DE and loading under the
        ' invariant culture checks that the file's numbers are read the same whatever the culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Dim options As New PrintOptions
        options.ts.bty = AddInGlobals.SideKind.fxSolution
        options.ty.bvm = 5.5D
        options.ConnectingLineOptions.ConnectingLineFormat.Color = Color.FromArgb(120, 10, 20, 30)
        options.BlockDividers(2).FirstKind = AddInGlobals.SortOrder.dlsPageBreak
        options.HeaderFooter.Header.RangeEnd.Text = "Mine"
        options.PageSetup.PaperKind = Printing.PaperKind.Letter
        options.WindowSpecificSettings.PreviewZoomFactor = 1.25
        options.UserData.RegisteredTo = "Someone"
        options.ExcludeFoldersAndFiles = "bin;obj"
        options.CodeDisplayOptions.ColorUsing = enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
        options.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Comment).Size = 11.5
        options.CodeDisplayOptions.EditorFontItems.Font(enFonts.TOKEN_String).Italic = True

        Assert.True(options.SaveSettings("test"))
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' A new PrintOptions reads back the file that SaveSettings just wrote.
        Dim loaded As New PrintOptions

        Assert.Equal(AddInGlobals.SideKind.fxSolution, loaded.ts.bty)
        Assert.Equal(5.5D, loaded.ty.bvm)
        Assert.Equal(Color.FromArgb(120, 10, 20, 30), loaded.ConnectingLineOptions.ConnectingLineFormat.Color)
        Assert.Equal(AddInGlobals.SortOrder.dlsPageBreak, loaded.BlockDividers(2).FirstKind)
        Assert.Equal("Mine", loaded.HeaderFooter.Header.RangeEnd.Text)
        Assert.Equal(Printing.PaperKind.Letter, loaded.PageSetup.PaperKind)
        Assert.Equal(1.25, loaded.WindowSpecificSettings.PreviewZoomFactor)
        Assert.Equal("Someone", loaded.UserData.RegisteredTo)
        Assert.Equal("bin;obj", loaded.ExcludeFoldersAndFiles)
        Assert.Equal(enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS, loaded.CodeDisplayOptions.ColorUsing)
        ' After loading, choosing editor fonts makes CurrentFontItems the very same object as
        ' EditorFontItems.
        Assert.Same(loaded.CodeDisplayOptions.EditorFontItems, loaded.CodeDisplayOptions.CurrentFontItems)
        Assert.Equal(11.5, loaded.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Comment).Size)
        Assert.True(loaded.CodeDisplayOptions.EditorFontItems.Font(enFonts.TOKEN_String).Italic)
        ' The custom and editor font lists are saved apart: Italic was set only on the editor
        ' String font.
        Assert.False(loaded.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_String).Italic)
    End Sub

    <Fact>
    Public Sub RestoreBringsTheSnapshotBackAndReportsEachChangedValue()
        ' Restore applies its changes to ActiveSink, so it must be set before the restore.
        AddInGlobals.ActiveSink = New PrintOptions
        Dim snapshot As String = Path.Combine(mFolder, "snapshot.xml")
        ' The snapshot holds the defaults in its own file, before the two values are changed.
        AddInGlobals.ActiveSink.SaveSettings("snapshot", snapshot, True)
        AddInGlobals.ActiveSink.Watermark.Output = True
        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Keyword).Bold = True
        AddInGlobals.ActiveSink.SaveSettings("apply", "", True)
        Dim tracker As New AttributeTracker
        Dim changes As New List(Of String)
        ' Each change is recorded as "name attribute old new" for the comparison below.
        AddHandler tracker.AttributeChanged, Sub(name, attribute, oldValue, newValue) changes.Add(String.Join(" ", name, attribute, oldValue, newValue))

        Assert.True(tracker.Restore(snapshot, AddInGlobals.SettingsFile()))

        ' Sorting removes any dependence on the order of the events. Only the two changed
        ' attributes are reported, each from True back to False.
        Assert.Equal(New String() {"TOKEN_Keyword Bold True False", "Watermark Output True False"}, changes.OrderBy(Function(c) c).ToArray)
        Assert.False(AddInGlobals.ActiveSink.Watermark.Output)
        Assert.False(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Keyword).Bold)
        ' A fresh PrintOptions reads Output as False, so Restore also wrote the restored values
        ' into the settings file.
        Assert.False(New PrintOptions().Watermark.Output)
    End Sub

    <Fact>
    Public Sub BrokenOrMissingFilesFallBackOrAreRefused()
        ' The XML is cut off before its end tags, so the file cannot be parsed.
        File.WriteAllText(AddInGlobals.SettingsFile(), "<VScodePrintSettings><Watermark Output=""True""")
        Dim options As New PrintOptions
        ' The broken file is ignored, and the defaults are loaded in its place.
        Assert.False(options.Watermark.Output)
        Assert.NotNull(options.CodeDisplayOptions.CustomFontItems.Font(enFonts.TOKEN_Source_Code))
        Assert.True(options.Verify())
        ' Verify rewrites the broken file with every default group.
        Assert.Equal(GroupNames(AddInGlobals.DefaultOptionFile()), GroupNames(AddInGlobals.SettingsFile()))

        Dim tracker As New AttributeTracker
        Dim other As String = Path.Combine(mFolder, "other.xml")
        File.WriteAllText(other, "<Other><Watermark Output=""True"" /></Other>")
        ' A missing source file is refused.
        Assert.False(tracker.Restore(Path.Combine(mFolder, "missing.xml"), AddInGlobals.SettingsFile()))
        ' A file whose root element differs from the settings root is refused, and the settings
        ' stay unchanged.
        Assert.False(tracker.Restore(other, AddInGlobals.SettingsFile()))
        Assert.False(New PrintOptions().Watermark.Output)

        File.Delete(AddInGlobals.SettingsFile())
        ' Restore succeeds even with no settings file present, and it writes one with every
        ' default group.
        Assert.True(tracker.Restore(AddInGlobals.DefaultOptionFile(), AddInGlobals.SettingsFile()))
        Assert.Equal(GroupNames(AddInGlobals.DefaultOptionFile()), GroupNames(AddInGlobals.SettingsFile()))
    End Sub

End Class
