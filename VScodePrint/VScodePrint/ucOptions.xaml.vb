' Runs a WPF options window for print settings. Each group of settings sits in an expander, and
' its controls are filled from AddInGlobals.ActiveSink the first time that expander opens. Change
' handlers write edits straight back to ActiveSink, and several of them then call
' QueueInitialization, the call win_Loaded uses to send values to the outputter.
' AddInGlobals.IsPreviewing is the shared guard: code that fills or resets controls sets it first,
' and the change handlers that test it return early, so a value the code puts into a control is
' not written back as if the user typed it. Done, or closing the window, keeps the edited
' settings; Cancel passes a temp-folder file and the settings file to AttributeTracker.Restore,
' while Restore reloads sections after BrowseOptionsWindow returns True.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports App

Namespace VScodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Declared WithEvents so that methods of this class can subscribe to the control's events with
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents m_S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl ' Outputter

    ''' <summary>
    ''' Each of these flags records that one options section has already been loaded.
    ''' Expander_Expanded tests and sets them, and RestoreDefaultOptions clears them so sections
    ''' reload from the restored settings.
    ''' </summary>
    Private _additionalFileTypesLoaded As Boolean = False
    Private _alternativeLineColorLoaded As Boolean = False
    Private _bitmapsLoaded As Boolean = False
    Private _connectingLinesLoaded As Boolean = False
    Private _isRestoring As Boolean = False
    Private _coversheetLoaded As Boolean = False
    Private _dividersLoaded As Boolean = False
    Private _excludeFilesAndFoldersLoaded As Boolean = False
    Private _exportLoaded As Boolean = False
    Private _fontsAndColorsLoaded As Boolean = False
    Private _generalLoaded As Boolean = False
    Private _indexLoaded As Boolean = False
    Private _lineNumbersLoaded As Boolean = False
    Private _pageHeaderFooterLoaded As Boolean = False
    Private _pageLayoutLoaded As Boolean = False
    Private _taskListLoaded As Boolean = False
    Private _tocLoaded As Boolean = False
    Private _watermarkLoaded As Boolean = False

    ''' <summary>
    ''' Set by Expander_Expanded and cleared when the user collapses an expander.
    ''' RestoreDefaultOptions reaches the sibling expanders through this expander's Parent, so a
    ''' restore made while no expander is recorded reopens nothing.
    ''' </summary>
    Private OptionsExpander As Expander = Nothing ' Expander in the process of expanding
    ''' <summary>
    ''' True only while Expander_Expanded runs. The collapses its own sibling loop causes raise
    ''' Expander_Collapsed, which sees this flag and leaves OptionsExpander pointing at the expander
    ''' being opened.
    ''' </summary>
    Private _isExpanderBusy As Boolean = False

    Private _sampleLines As New Collection
    Private _displayItems As New Collection

    Private _isRefreshing As Boolean


    ''' <summary>
    ''' InitializeComponent must run first so the named controls exist before LocalizeControls
    ''' passes them to the translator.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        LocalizeControls()

    End Sub
    ''' <summary>
    ''' Create collection of printers
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property Printers As Collection
        Get
            ' Builds a VB Collection in which each printer name is both the item and its key.
            ' Collection.Add throws if two installed printers report the same name, because keys
            ' must be unique.
            Dim printerList As New Collection
            Dim PrinterName As String

            ' InstalledPrinters is zero-based, so the loop runs from 0 to Count - 1; with no
            ' printers installed it does not run and the collection comes back empty.
            For i = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                PrinterName = System.Drawing.Printing.PrinterSettings.InstalledPrinters(i)

                printerList.Add(PrinterName, PrinterName)
            Next i
            Return printerList
        End Get
    End Property

    ''' <summary>
    ''' Fills the output-device combo with plain printer-name strings, which is what lets
    ''' SelectOutputDevice select an entry by assigning a name string.
    ''' </summary>
    Private Sub PopulatePrinters()
        Dim PrintersCollection As Collection = Printers()

        ' Clearing first keeps a repeated call from doubling the list; the clear also raises
        ' SelectionChanged with nothing selected, which is why win_Loaded calls this under
        ' IsPreviewing.
        cboOutputDevices.Items.Clear()

        ' The VB Collection is one-based, so this loop runs from 1 to Count, unlike the zero-based
        ' loop in Printers.
        For i = 1 To PrintersCollection.Count()
            cboOutputDevices.Items.Add(PrintersCollection(i))
        Next i

    End Sub

    ''' <summary>
    ''' Adds the eight preview languages in a fixed order and selects the one stored in
    ''' General.PreviewLanguage. The Select Case indices must follow the Add order exactly:
    ''' LANG_HTML is the fifth item added, so it maps to index 4. A stored value that is none of the
    ''' eight cases leaves the combo with no selection.
    ''' </summary>
    Private Sub PopulateLanguages()

        With cboPreviewLanguage

            .Items.Clear()

            .Items.Add(New LanguageItem(StringTable.GetString(5073), PrintState.FontWeight.LANG_BASIC))

            .Items.Add(New LanguageItem(StringTable.GetString(5187), PrintState.FontWeight.LANG_CSHARP))

            .Items.Add(New LanguageItem(StringTable.GetString(51277), PrintState.FontWeight.LANG_CPP))
            .Items.Add(New LanguageItem(StringTable.GetString(51290), PrintState.FontWeight.LANG_JAVASCRIPT))

            .Items.Add(New LanguageItem(StringTable.GetString(4906), PrintState.FontWeight.LANG_HTML))
            .Items.Add(New LanguageItem(StringTable.GetString(4973), PrintState.FontWeight.LANG_XML))
            .Items.Add(New LanguageItem(StringTable.GetString(5021), PrintState.FontWeight.LANG_XAML))

            .Items.Add(New LanguageItem(StringTable.GetString(7775), PrintState.FontWeight.LANG_CSS))

            Select Case AddInGlobals.ActiveSink.General.PreviewLanguage
                Case PrintState.FontWeight.LANG_BASIC
                    .SelectedIndex = 0
                Case PrintState.FontWeight.LANG_CSHARP
                    .SelectedIndex = 1

                Case PrintState.FontWeight.LANG_CPP
                    .SelectedIndex = 2

                Case PrintState.FontWeight.LANG_JAVASCRIPT
                    .SelectedIndex = 3

                Case PrintState.FontWeight.LANG_HTML
                    .SelectedIndex = 4

                Case PrintState.FontWeight.LANG_XML
                    .SelectedIndex = 5

                Case PrintState.FontWeight.LANG_XAML
                    .SelectedIndex = 6

                Case PrintState.FontWeight.LANG_CSS
                    .SelectedIndex = 7

            End Select

        End With
    End Sub

    ''' <summary>
    ''' Select a specific combobox item based on the output device name
    ''' </summary>
    ''' <param name="OutputDevice"></param>
    ''' <remarks></remarks>
    Private Sub SelectOutputDevice(OutputDevice As String)

        If OutputDevice = "" Then
        End If

        ' Selection is by value: the combo holds strings, so the item equal to OutputDevice
        ' becomes selected when it is in the list.
        cboOutputDevices.SelectedItem = OutputDevice

    End Sub

    ''' <summary>
    ''' Select the combobox item of a preview language, or the first item if it is not listed
    ''' </summary>
    ''' <param name="Language"></param>
    ''' <remarks></remarks>
    Private Sub SelectPreviewLanguage(Language As PrintState.FontWeight)

        ' i is declared outside the loop so its value survives it. Exit For leaves i at the
        ' matching index; with no match the For ends with i equal to Count.
        Dim i As Integer

        For i = 0 To cboPreviewLanguage.Items.Count - 1
            If CType(cboPreviewLanguage.Items(i), LanguageItem).Code = Language Then
                Exit For
            End If
        Next

        ' Example: with all eight languages listed and no match, the loop ends with i = 8, which
        ' is reset to 0 so the first item is selected instead.
        If i = cboPreviewLanguage.Items.Count Then
            i = 0
        End If

        ' An empty combo is left untouched, so index 0 is never assigned to a list with no items.
        If cboPreviewLanguage.Items.Count > 0 Then
            cboPreviewLanguage.SelectedIndex = i
        End If

    End Sub

    ''' <summary>
    ''' Stores the chosen language in General.PreviewLanguage and queues a refresh. IsPreviewing is
    ''' set around the update so that control changes raised during the queued refresh are ignored
    ''' by the guarded handlers. Any exception, including one from a cleared selection that gives
    ''' Nothing at SelectedItem, goes to ShowMessage.
    ''' </summary>
    Private Sub cboPreviewLanguage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPreviewLanguage.SelectionChanged

        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return

        Try

            Dim item As LanguageItem = CType(cboPreviewLanguage.SelectedItem, LanguageItem)

            AddInGlobals.IsPreviewing = True

            Dim language As PrintState.FontWeight = CType(CInt(item.Code), PrintState.FontWeight)

            AddInGlobals.ActiveSink.General.PreviewLanguage = language

            QueueInitialization()

            AddInGlobals.IsPreviewing = False

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the selected printer name to PrinterSetup.OutputDevice and queues a refresh. It
    ''' expects a selected item; the Items.Clear in PopulatePrinters fires this event with none,
    ''' which the IsPreviewing check at the top turns away during loading.
    ''' </summary>
    Private Sub cboOutputDevices_SelectedionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOutputDevices.SelectionChanged

        If AddInGlobals.IsPreviewing Then Return

        AddInGlobals.ActiveSink.PrinterSetup.OutputDevice = cboOutputDevices.SelectedItem.ToString()

        SelectOutputDevice(AddInGlobals.ActiveSink.PrinterSetup.OutputDevice)

        QueueInitialization()

    End Sub


    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            ' Mouse capture is released first so that the system move loop, started by the message
            ' below, receives the mouse input.
            ReleaseCapture()
            ' Sending a non-client left-button-down with the caption hit-test (HT_CAPTION) lets the
            ' user drag the window from any point in it.
            SendMessage(CType(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If

    End Sub


    Private Sub CloseWindow()

        Close()

    End Sub


    ''' <summary>
    ''' Translates only the window-level controls: the buttons, the expander headers and the top
    ''' labels. Controls inside each section are translated later by that section's loader, when it
    ''' first opens.
    ''' </summary>
    Private Sub LocalizeControls()
        AddInGlobals.ActiveHandler.Translate(Me,
                   btnCancel, btnDone, btnRestore, btnSaveAs,
                   expAlternativeLineColor, expBitmaps, expConnectingLines, expCoversheet, expDividers,
                   expExcludeFilesAndFolders, expFontsAndColors, expGeneral, expIndex, explineNumbers,
                   expPageHeaderFooter, expPageLayout, expTaskList, expTOC, expWatermark,
                   lblExpanderTitle, lblOutputDevice, lblPreviewLanguage)
    End Sub

    ''' <summary>
    ''' A collapse caused by Expander_Expanded closing siblings arrives while _isExpanderBusy is
    ''' True. In that case OptionsExpander is kept, and e.Handled stays False so the event keeps
    ''' routing. A collapse made by the user clears it.
    ''' </summary>
    Private Sub Expander_Collapsed(sender As Object, e As RoutedEventArgs)
        If _isExpanderBusy Then
            e.Handled = False
        Else
            OptionsExpander = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Loads the opened section on first use, then collapses every other expander under the same
    ''' parent. The busy flag stops the Expanded and Collapsed events raised by that collapsing from
    ''' re-entering this logic.
    ''' </summary>
    Private Sub Expander_Expanded(sender As Object, e As RoutedEventArgs)

        ' To trap changes to the expander state
        If _isExpanderBusy Then
            ' Reached for an Expanded event raised while this method is still running; the event
            ' is left unhandled and nothing is reloaded.
            e.Handled = False
            Return
        End If

        _isExpanderBusy = True

        ' Stop spurious property changed events occurring whilst the view loads
        OptionsExpander = CType(sender, Expander)

        'show the user contol that is bound to the data

        If sender Is Me.expAdditionalFileTypessToProcess Then
            ' The flag is set only after a successful load, so each section loads once per window,
            ' until RestoreDefaultOptions clears the flags. A loader detaches its handlers before it
            ' attaches them, so a reload leaves each attached once.
            If Not _additionalFileTypesLoaded Then  '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitAdditionalFileTypes()
                _additionalFileTypesLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expAlternativeLineColor Then
            If Not _alternativeLineColorLoaded Then '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                ' Example of the guard at work: this loader sets
                ' txtAlternativeLineColorAlphaBlend.Value, which raises ValueChanged.
                ' SetAlternativeLineBlend then sees IsPreviewing as True and returns, so the
                ' stored value is not rewritten.
                InitAlternativeLineControls()
                _alternativeLineColorLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expBitmaps Then
            If Not _bitmapsLoaded Then
                AddInGlobals.IsPreviewing = True
                InitBitmapOptions()
                _bitmapsLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expConnectingLines Then
            If Not _connectingLinesLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitConnectingLinesOptions()
                _connectingLinesLoaded = True
                AddInGlobals.IsPreviewing = False
            End If

        ElseIf sender Is Me.expCoversheet Then
            If Not _coversheetLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitCoversheetOptions()
                _coversheetLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expDividers Then
            If Not _dividersLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitDividerOptions()
                _dividersLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expExcludeFilesAndFolders Then
            If Not _excludeFilesAndFoldersLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitExcludeFilesOptions()
                _excludeFilesAndFoldersLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expExport Then
            If Not _exportLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitExportOptions()
                _exportLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expFontsAndColors Then
            If Not _fontsAndColorsLoaded Then
                AddInGlobals.IsPreviewing = True
                LoadFontSection()
                _fontsAndColorsLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expGeneral Then
            If Not _generalLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                BindOutputOptions()
                _generalLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expIndex Then
            If Not _indexLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                BindIndexOptions()
                _indexLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.explineNumbers Then
            If Not _lineNumbersLoaded Then
                AddInGlobals.IsPreviewing = True
                BindLineNumberOptions()
                _lineNumbersLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expPageHeaderFooter Then
            If Not _pageHeaderFooterLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitializeHeaderFooter()
                _pageHeaderFooterLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expPageLayout Then
            If Not _pageLayoutLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitializePageLayout()
                _pageLayoutLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expTaskList Then
            If Not _taskListLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitializeTaskListOption()
                _taskListLoaded = True
                AddInGlobals.IsPreviewing = False
            End If

        ElseIf sender Is Me.expTOC Then
            If Not _tocLoaded Then   '  This prevents spurious property change events occurring whilst the control hierarchy is being set up
                AddInGlobals.IsPreviewing = True
                InitializeTocOptions()
                _tocLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        ElseIf sender Is Me.expWatermark Then
            If Not _watermarkLoaded Then
                AddInGlobals.IsPreviewing = True
                InitializeWatermarkOptions()
                _watermarkLoaded = True
                AddInGlobals.IsPreviewing = False
            End If
        End If


        ' Collapse any other sub-sections in Properties Grid
        Dim oParent As Object = CType(sender, Expander).Parent

        ' oParent is typed Object, so Children is resolved at run time; the expander's parent must
        ' expose a Children collection, as a Panel does.
        For Each child In oParent.Children
            If TypeOf child Is Expander Then
                ' Siblings are matched by Name, so the opened expander is skipped and every other
                ' expander under the parent is collapsed.
                If child.Name <> sender.Name Then
                    ' Each collapse raises Expander_Collapsed while _isExpanderBusy is still True,
                    ' so OptionsExpander keeps pointing at the expander that was just opened.
                    child.IsExpanded = False
                End If
            End If
        Next

        _isExpanderBusy = False

        ' Marking the event handled stops Expanded from bubbling to any expander that contains
        ' this one.
        e.Handled = True

    End Sub


    ''' <summary>
    ''' The order matters. The lists are filled under IsPreviewing so their SelectionChanged
    ''' handlers ignore the clearing and the initial language selection. The saved choices are then
    ''' selected with the guard off. Selecting the stored printer therefore runs
    ''' cboOutputDevices_SelectionChanged, which writes back the list's own entry: a stored name
    ''' with surrounding spaces is replaced by the exact installed-printer name.
    ''' </summary>
    Private Sub win_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim ThisMethod As String = ""

        Try

            _isRefreshing = False

            AddInGlobals.IsPreviewing = True  '  Stops recursion 

            ' Add output devices (printers)
            ' Preview languages
            PopulatePrinters()

            PopulateLanguages()

            AddInGlobals.IsPreviewing = False  '  Stops recursion

            CreatePrintPreviewHost()

            ' Itemised options
            SelectOutputDevice(Trim(AddInGlobals.ActiveSink.PrinterSetup.OutputDevice))

            ' PopulateLanguages has already selected this language, so this normally changes
            ' nothing; it matters when the stored language selected no entry, because then the
            ' first item is chosen.
            SelectPreviewLanguage(AddInGlobals.ActiveSink.General.PreviewLanguage)

            ' Send initial values to the outputter
            QueueInitialization()

            expAlternativeLineColor.Focus()

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub

    Private Sub winOptions_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A close without Done or Cancel counts as Done; Cancel keeps its False.
        If Not DialogResult.HasValue Then DialogResult = True
    End Sub


    ''' <summary>
    ''' Done saves nothing itself: the section handlers have already written each edit to
    ''' ActiveSink. Setting DialogResult requires the window to have been opened with ShowDialog.
    ''' </summary>
    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs)

        DialogResult = True

        Close()

    End Sub

    ''' <summary>
    ''' CancelOptions sets DialogResult to False, which winOptions_Closing then keeps.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)

        CancelOptions()

        Close()

    End Sub

    Private Sub btnSaveAsOptions_Click(sender As Object, e As RoutedEventArgs)

        SaveOptionsAs()

        e.Handled = True

    End Sub


    Private Sub btnRestoreOptions_Click(sender As Object, e As RoutedEventArgs)
        RestoreDefaultOptions()

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Disables Done and Cancel while ActiveSink.SaveSettings runs with a wait cursor; an exception
    ''' from the save is reported through ShowMessage.
    ''' </summary>
    Private Sub ApplyOptions()

        Dim ThisMethod As String = ""

        Try

            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(21221), "")

            btnCancel.IsEnabled = False
            btnDone.IsEnabled = False

            Me.Cursor = Input.Cursors.Wait

            AddInGlobals.ActiveSink.SaveSettings(StringTable.GetString(51297), "", True)

            Me.Cursor = Input.Cursors.None

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the current settings to a file the user picks. If the dialog is cancelled, nothing is
    ''' saved.
    ''' </summary>
    Private Sub SaveOptionsAs()

        Dim ThisMethod As String = ""
        Dim filename As String = ""

        Try

            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(21221), "")

            Dim pSaveFileDialog As New System.Windows.Forms.SaveFileDialog
            pSaveFileDialog.Filter = StringTable.GetString(51340)
            ' FilterIndex is one-based, so 2 selects the second description-and-pattern pair in
            ' the filter string.
            pSaveFileDialog.FilterIndex = 2
            pSaveFileDialog.DefaultExt = StringTable.GetString(51435)
            pSaveFileDialog.CheckPathExists = True
            pSaveFileDialog.FileName = StringTable.GetString(5438)

            If pSaveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                filename = pSaveFileDialog.FileName

                AddInGlobals.ActiveSink.SaveSettings(StringTable.GetString(51442), filename, True)

            End If

            pSaveFileDialog = Nothing

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' The temp path depends only on the temp folder, the assembly name and a string-table suffix.
    ''' Whatever code creates that file must build the same path for AttributeTracker.Restore to
    ''' find it. The buttons are disabled before the restore starts.
    ''' </summary>
    Private Sub CancelOptions()

        Dim f As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), My.Application.Info.AssemblyName & StringTable.GetString(2231))

        btnCancel.IsEnabled = False
        btnDone.IsEnabled = False

        Dim tracker As New AttributeTracker

        tracker.Restore(f, AddInGlobals.SettingsFile())

        AddInGlobals.ActiveSink.SaveSettings("")

        Me.Cursor = Input.Cursors.None

        ' Because this gives DialogResult a value, winOptions_Closing leaves it as False instead
        ' of turning the close into Done.
        DialogResult = False

    End Sub

    ''' <summary>
    ''' Shows BrowseOptionsWindow modally and continues only when it returns True. It then saves
    ''' settings, clears every section-loaded flag, reloads the open section, queues a refresh and
    ''' reports completion. Closed sections reload from the restored settings the next time they are
    ''' opened.
    ''' </summary>
    Private Sub RestoreDefaultOptions()

        Dim aWin As New BrowseOptionsWindow

        ' Returns false/true/nothing depending on whether the restore was cancelled, closed normally or an error occurred
        aWin.ShowDialog()

        If aWin.DialogResult.HasValue And aWin.DialogResult.Value Then

            ' Options dialog re-wound
            AddInGlobals.ActiveSink.SaveSettings("")

            ' Stop the Expander events occurring whilst we traverse the property grid resetting everything
            AddInGlobals.IsPreviewing = True

            _alternativeLineColorLoaded = False
            _additionalFileTypesLoaded = False
            _bitmapsLoaded = False
            _connectingLinesLoaded = False
            _isRestoring = False
            _coversheetLoaded = False
            _dividersLoaded = False
            _excludeFilesAndFoldersLoaded = False
            _exportLoaded = False
            _fontsAndColorsLoaded = False
            _generalLoaded = False
            _indexLoaded = False
            _lineNumbersLoaded = False
            _pageHeaderFooterLoaded = False
            _pageLayoutLoaded = False
            _taskListLoaded = False
            _tocLoaded = False
            _watermarkLoaded = False


            ' Toggling an open expander off and on re-runs Expander_Expanded, and because its flag
            ' was just cleared, the section reloads at once. Example: with General open, the
            ' collapse clears OptionsExpander, and the re-expand records it again and calls
            ' BindOutputOptions.
            If OptionsExpander IsNot Nothing Then
                Dim oParent As Object = OptionsExpander.Parent

                ' Each child of the parent is cast to Expander by the For Each, so every element
                ' in that panel must be an Expander.
                For Each ae As Expander In oParent.Children

                    If ae.IsExpanded Then
                        ae.IsExpanded = False
                        ae.IsExpanded = True
                    End If

                Next
            End If

            AddInGlobals.IsPreviewing = False

            QueueInitialization()

            AddInGlobals.ShowMessage(StringTable.GetString(51491), StringTable.GetString(51500), MsgBoxStyle.Information)
        End If

        aWin.Close()
        aWin = Nothing

    End Sub


    Private Sub winOptions_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' Runs after the first render, once the title control is in place, and gives it the
        ' add-in's version text.
        ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub


    Private Sub HideMinMaxButtons()
        '  Get this window's handle
        Dim hwnd As IntPtr = New WindowInteropHelper(Me).Handle

        '  Remove the minimize (WS_MINIMIZEBOX) and maximize (WS_MAXIMIZEBOX) buttons from the window style
        Dim styleBits As Long = GetWindowLong(hwnd, GWL_STYLE)
        ' And Not clears just those two bits and keeps the others. Example: a style of &HCF0000
        ' becomes &HCC0000, because &H20000 + &H10000 = &H30000 is removed.
        styleBits = styleBits And Not &H20000L And Not &H10000L

        SetWindowLong(hwnd, GWL_STYLE, CInt(styleBits))

    End Sub

    ''' <summary>
    ''' Writes the trimmed text to AdditionalFileTypes on every change; unlike the colour handlers
    ''' it queues no refresh.
    ''' </summary>
    Private Sub txtAdditionalFileTypesToProcess_TextChanged(sender As Object, e As EventArgs)

        If AddInGlobals.IsPreviewing Then
            Return
        End If

        Dim t As String = txtAdditionalFileTypesToProcess.Text.Trim

        AddInGlobals.ActiveSink.AdditionalFileTypes = t

    End Sub


    ''' <summary>
    ''' The text box is filled before its TextChanged handler is attached, and under the
    ''' IsPreviewing set by Expander_Expanded, so the stored value is not written straight back.
    ''' </summary>
    Private Sub InitAdditionalFileTypes()

        Dim ThisMethod As String = ""

        Try

            AddInGlobals.ActiveHandler.Translate(Me, lblExcludeFilesAndFolders, tbExcludeFilesAndFolders)

            txtAdditionalFileTypesToProcess.Text = AddInGlobals.ActiveSink.AdditionalFileTypes

            RemoveHandler txtAdditionalFileTypesToProcess.TextChanged, AddressOf txtAdditionalFileTypesToProcess_TextChanged
            AddHandler txtAdditionalFileTypesToProcess.TextChanged, AddressOf txtAdditionalFileTypesToProcess_TextChanged

            txtAdditionalFileTypesToProcess.Focus()

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Resets the alternate-line colour to LightSlateGray and the blend to 30. The controls are set
    ''' while IsPreviewing is True, so the colour-picker and blend handlers return early. Both
    ''' values are then written to AlternativeLine here, directly, before a single refresh is
    ''' queued.
    ''' </summary>
    Private Sub btnAlternativeLineColorDefault_Click(sender As Object, e As RoutedEventArgs)

        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return


        Try

            AddInGlobals.IsPreviewing = True

            clrAlternativeLineColor.SelectedColor = ColorConverter.ToMediaColor(System.Drawing.Color.LightSlateGray)
            txtAlternativeLineColorAlphaBlend.Value = 30

            AddInGlobals.ActiveSink.AlternativeLine.Color = ColorConverter.ToStoredColor(clrAlternativeLineColor.SelectedColor)
            AddInGlobals.ActiveSink.AlternativeLine.AlphaBlend = txtAlternativeLineColorAlphaBlend.Value

            QueueInitialization()

            AddInGlobals.IsPreviewing = False

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Stores the checkbox state in AlternativeLine.UseColors and enables or disables the colour
    ''' picker, blend box, default button and their labels to match. The guard is set before those
    ''' changes so that they raise no further writes.
    ''' </summary>
    Private Sub chkUseAlternativeLineColors_Changed(sender As Object, e As RoutedEventArgs)

        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return

        Try

            AddInGlobals.ActiveSink.AlternativeLine.UseColors = chkUseAlternativeLineColors.IsChecked

            AddInGlobals.IsPreviewing = True

            clrAlternativeLineColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            txtAlternativeLineColorAlphaBlend.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            btnAlternativeLineColorDefault.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            lblAlternativeLineBackgroundColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            lblAlternativeLineBackgroundColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            lblAlternativeLineBackgroundColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            lblTransparency.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            clrAlternativeLineColor.Focus()

            QueueInitialization()

            AddInGlobals.IsPreviewing = False

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub

    ''' <summary>
    ''' Stores the picked colour in AlternativeLine.Color in stored form and queues a refresh. The
    ''' guard is raised only around the refresh, after the setting has been written.
    ''' </summary>
    Private Sub SetAlternativeLineColor(selectedColor As System.Windows.Media.Color)
        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return


        Try

            AddInGlobals.ActiveSink.AlternativeLine.Color = ColorConverter.ToStoredColor(selectedColor)

            AddInGlobals.IsPreviewing = True

            QueueInitialization()

            AddInGlobals.IsPreviewing = False

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub

    ''' <summary>
    ''' Hands the colour picked in a section's colour picker to the setting it belongs to.
    ''' </summary>
    Private Sub ColorPicker_SelectedColorChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of System.Windows.Media.Color))
        ' Each section's colour picker is told apart by reference; a picker not listed here
        ' changes no setting.
        If sender Is clrAlternativeLineColor Then
            SetAlternativeLineColor(e.NewValue)
        ElseIf sender Is clrConnectingLines Then
            SetConnectingLinesColor(e.NewValue)
        ElseIf sender Is clrDividerLineColor Then
            SetDividerColor(e.NewValue)
        ElseIf sender Is clrFontForeground Then
            ApplyForeground(e.NewValue)
        ElseIf sender Is clrFontBackground Then
            ApplyBackground(e.NewValue)
        End If
    End Sub

    ''' <summary>
    ''' Reads the blend from the control rather than from the parameter, and writes and refreshes
    ''' only when it differs from the stored AlphaBlend.
    ''' </summary>
    Private Sub SetAlternativeLineBlend(value As Decimal)
        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return
        Try

            Dim alphaBlend As Decimal = txtAlternativeLineColorAlphaBlend.Value


            If AddInGlobals.ActiveSink.AlternativeLine.AlphaBlend <> alphaBlend Then    ' The test is required because setting of values of the control during dialog initialisation triggers this event, despite the value not changing.
                AddInGlobals.ActiveSink.AlternativeLine.AlphaBlend = alphaBlend

                AddInGlobals.IsPreviewing = True

                QueueInitialization()

                AddInGlobals.IsPreviewing = False

            End If

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Fills the alternate-line controls from AlternativeLine and enables them only when UseColors
    ''' is True. The handlers are attached after the values are set, and one handler serves both
    ''' Checked and Unchecked, so a single method follows the checkbox either way.
    ''' </summary>
    Private Sub InitAlternativeLineControls()

        Dim ThisMethod As String = ""

        Try

            AddInGlobals.ActiveHandler.Translate(Me, btnAlternativeLineColorDefault, chkUseAlternativeLineColors, lblAlternativeLineBackgroundColor, lblTransparency, txtAlternativeLineColorAlphaBlend)

            clrAlternativeLineColor.SelectedColor = ColorConverter.ToMediaColor(AddInGlobals.ActiveSink.AlternativeLine.Color)
            txtAlternativeLineColorAlphaBlend.Value = AddInGlobals.ActiveSink.AlternativeLine.AlphaBlend
            chkUseAlternativeLineColors.IsChecked = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            clrAlternativeLineColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            txtAlternativeLineColorAlphaBlend.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            btnAlternativeLineColorDefault.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            lblAlternativeLineBackgroundColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors
            lblAlternativeLineBackgroundColor.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            lblTransparency.IsEnabled = AddInGlobals.ActiveSink.AlternativeLine.UseColors

            RemoveHandler txtAlternativeLineColorAlphaBlend.ValueChanged, AddressOf SetAlternativeLineBlend
            AddHandler txtAlternativeLineColorAlphaBlend.ValueChanged, AddressOf SetAlternativeLineBlend
            RemoveHandler btnAlternativeLineColorDefault.Click, AddressOf btnAlternativeLineColorDefault_Click
            AddHandler btnAlternativeLineColorDefault.Click, AddressOf btnAlternativeLineColorDefault_Click
            RemoveHandler chkUseAlternativeLineColors.Checked, AddressOf chkUseAlternativeLineColors_Changed
            AddHandler chkUseAlternativeLineColors.Checked, AddressOf chkUseAlternativeLineColors_Changed
            RemoveHandler chkUseAlternativeLineColors.Unchecked, AddressOf chkUseAlternativeLineColors_Changed
            AddHandler chkUseAlternativeLineColors.Unchecked, AddressOf chkUseAlternativeLineColors_Changed

            chkUseAlternativeLineColors.Focus()

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Opens a folder browser that starts at the stored bitmap folder. A non-empty chosen path is
    ''' copied to both the text box and Bitmaps.FolderName; a blank path leaves both unchanged.
    ''' </summary>
    Private Sub btnBrowseBitmaps_Click(sender As Object, e As RoutedEventArgs)

        Dim sFolder As String = ""
        Dim objDlg As New System.Windows.Forms.FolderBrowserDialog

        objDlg.Description = AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.SHBmp, StringTable.GetString(51559))
        objDlg.ShowNewFolderButton = False

        objDlg.SelectedPath = AddInGlobals.ActiveSink.Bitmaps.FolderName

        If (objDlg.ShowDialog()) Then
            sFolder = objDlg.SelectedPath
        End If

        objDlg = Nothing

        'Update output pane
        If Not sFolder = "" Then
            txtBitmapsFolderName.Text = sFolder
            AddInGlobals.ActiveSink.Bitmaps.FolderName = sFolder
        End If

    End Sub


    ''' <summary>
    ''' Stores the checkbox state in OutputBitmaps and enables or disables the browse button, folder
    ''' label, folder box and all three alignment buttons to match.
    ''' </summary>
    Private Sub chkOutputBitmaps_Changed(sender As Object, e As RoutedEventArgs)

        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return


        Try

            AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps = chkOutputBitmaps.IsChecked

            btnBrowseBitmaps.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
            lblBitmapsFoldername.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
            rbtnBitmapsAlignmentCenter.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
            rbtnBitmapsAlignmentLeft.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
            rbtnBitmapsAlignmentRight.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
            txtBitmapsFolderName.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Each alignment handler is attached to both Checked and Unchecked but writes only when its
    ''' own button is checked. Example: clicking Left while Center is checked raises Center's
    ''' Unchecked, which writes nothing, then Left's Checked, which stores CodeKind.Left.
    ''' </summary>
    Private Sub rbtnBitmapAlignmentCenter_Changed(sender As Object, e As RoutedEventArgs)
        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return

        Try

            If rbtnBitmapsAlignmentCenter.IsChecked Then
                AddInGlobals.ActiveSink.Bitmaps.Alignment = AddInGlobals.CodeKind.Center
            End If

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    Private Sub rbtnBitmapAlignmentLeft_Changed(sender As Object, e As RoutedEventArgs)
        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return

        Try

            If rbtnBitmapsAlignmentLeft.IsChecked Then
                AddInGlobals.ActiveSink.Bitmaps.Alignment = AddInGlobals.CodeKind.Left
            End If

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    Private Sub rbtnBitmapAlignmentright_Changed(sender As Object, e As RoutedEventArgs)
        Dim ThisMethod As String = ""

        If AddInGlobals.IsPreviewing Then Return

        Try

            If rbtnBitmapsAlignmentRight.IsChecked Then
                AddInGlobals.ActiveSink.Bitmaps.Alignment = AddInGlobals.CodeKind.Right
            End If

        Catch ex As System.Exception
            AddInGlobals.ShowMessage(ex, ThisMethod)

        End Try

    End Sub


    ''' <summary>
    ''' Any stored alignment other than Left or Center is shown as Right. The dependent controls
    ''' take their enabled state from OutputBitmaps, and the handlers are attached only after the
    ''' values are set. Unlike the other loaders there is no Try here, so an exception goes back to
    ''' Expander_Expanded.
    ''' </summary>
    Private Sub InitBitmapOptions()

        AddInGlobals.ActiveHandler.Translate(Me, chkOutputBitmaps, txtBitmapsFolderName, rbtnBitmapsAlignmentLeft, rbtnBitmapsAlignmentCenter, rbtnBitmapsAlignmentRight)

        txtBitmapsFolderName.Text = AddInGlobals.ActiveSink.Bitmaps.FolderName
        chkOutputBitmaps.IsChecked = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        If AddInGlobals.ActiveSink.Bitmaps.Alignment = AddInGlobals.CodeKind.Left Then
            rbtnBitmapsAlignmentLeft.IsChecked = True
        ElseIf AddInGlobals.ActiveSink.Bitmaps.Alignment = AddInGlobals.CodeKind.Center Then
            rbtnBitmapsAlignmentCenter.IsChecked = True
        Else
            rbtnBitmapsAlignmentRight.IsChecked = True
        End If

        lblBitmapsFoldername.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        rbtnBitmapsAlignmentLeft.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        rbtnBitmapsAlignmentCenter.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        rbtnBitmapsAlignmentRight.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        btnBrowseBitmaps.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps
        txtBitmapsFolderName.IsEnabled = AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps

        RemoveHandler rbtnBitmapsAlignmentLeft.Checked, AddressOf rbtnBitmapAlignmentLeft_Changed
        AddHandler rbtnBitmapsAlignmentLeft.Checked, AddressOf rbtnBitmapAlignmentLeft_Changed
        RemoveHandler rbtnBitmapsAlignmentLeft.Unchecked, AddressOf rbtnBitmapAlignmentLeft_Changed
        AddHandler rbtnBitmapsAlignmentLeft.Unchecked, AddressOf rbtnBitmapAlignmentLeft_Changed

        RemoveHandler rbtnBitmapsAlignmentCenter.Checked, AddressOf rbtnBitmapAlignmentCenter_Changed
        AddHandler rbtnBitmapsAlignmentCenter.Checked, AddressOf rbtnBitmapAlignmentCenter_Changed
        RemoveHandler rbtnBitmapsAlignmentCenter.Unchecked, AddressOf rbtnBitmapAlignmentCenter_Changed
        AddHandler rbtnBitmapsAlignmentCenter.Unchecked, AddressOf rbtnBitmapAlignmentCenter_Changed

        RemoveHandler rbtnBitmapsAlignmentRight.Checked, AddressOf rbtnBitmapAlignmentright_Changed
        AddHandler rbtnBitmapsAlignmentRight.Checked, AddressOf rbtnBitmapAlignmentright_Changed
        RemoveHandler rbtnBitmapsAlignmentRight.Unchecked, AddressOf rbtnBitmapAlignmentright_Changed
        AddHandler rbtnBitmapsAlignmentRight.Unchecked, AddressOf rbtnBitmapAlignmentright_Changed

        RemoveHandler chkOutputBitmaps.Checked, AddressOf chkOutputBitmaps_Changed
        AddHandler chkOutputBitmaps.Checked, AddressOf chkOutputBitmaps_Changed
        RemoveHandler chkOutputBitmaps.Unchecked, AddressOf chkOutputBitmaps_Changed
        AddHandler chkOutputBitmaps.Unchecked, AddressOf chkOutputBitmaps_Changed

        RemoveHandler btnBrowseBitmaps.Click, AddressOf btnBrowseBitmaps_Click
        AddHandler btnBrowseBitmaps.Click, AddressOf btnBrowseBitmaps_Click

        chkOutputBitmaps.Focus()

    End Sub

End Class
End Namespace
