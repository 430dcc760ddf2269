' Holds the page logic of a WPF print options window: each Init method loads the current settings
' from AddInGlobals.ActiveSink into the page's controls and then attaches that page's change
' handlers, and each handler writes the control's new state back into ActiveSink. Most handlers
' then call QueueInitialization so the change takes effect. AddInGlobals.IsPreviewing is the
' shared guard: every handler that checks it returns at once while it is True, and several
' handlers set it True around their own QueueInitialization call. Pages cover connecting lines,
' the coversheet, block dividers, excluded files and folders, export, and fonts and colors. Most
' methods pass any exception to AddInGlobals.HandleExceptionSilently rather than letting it reach
' the window.
Imports System.Windows
Imports System.Windows.Controls
Imports App
Imports BelveNex.PrintPreview

Namespace VScodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs for both Checked and Unchecked. It stores the box state and shows or collapses the
    ''' thickness and color panel to match the stored value. IsPreviewing is held True across
    ''' QueueInitialization, so any guarded handler raised during that call returns without writing
    ''' to ActiveSink.
    ''' </summary>
    Private Sub chkDrawConnectingLines_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub

        Try
            AddInGlobals.ActiveSink.ConnectingLineOptions.DrawConnectingLines = chkDrawConnectingLines.IsChecked

            AddInGlobals.IsPreviewing = True

            If AddInGlobals.ActiveSink.ConnectingLineOptions.DrawConnectingLines = True Then
                pnlConnectingLinesDetails.Visibility = Visibility.Visible
            Else
                pnlConnectingLinesDetails.Visibility = Visibility.Collapsed
            End If
            QueueInitialization()
            AddInGlobals.IsPreviewing = False
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the checked thickness button to a stored amount: button 1 gives 4, 2 gives 8, 3 gives
    ''' 10 and 4 gives 14. InitConnectingLinesOptions uses the same four values to choose which
    ''' button to check. If no button is checked, Amount keeps its old value, but an initialization
    ''' is still queued.
    ''' </summary>
    Private Sub ConnectingLineThickness_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub
        Try
            With AddInGlobals.ActiveSink.ConnectingLineOptions.ConnectingLineFormat
                If rbtnConnectingLinesThickness_1.IsChecked = True Then
                    .Amount = 4
                ElseIf rbtnConnectingLinesThickness_2.IsChecked = True Then
                    .Amount = 8
                ElseIf rbtnConnectingLinesThickness_3.IsChecked = True Then
                    .Amount = 10
                ElseIf rbtnConnectingLinesThickness_4.IsChecked = True Then
                    .Amount = 14
                End If
            End With

            AddInGlobals.IsPreviewing = True

            QueueInitialization()

            AddInGlobals.IsPreviewing = False

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
    ''' <summary>
    ''' Converts the picker's WPF color to the stored form with ToStoredColor.
    ''' InitConnectingLinesOptions converts it back with ToMediaColor, so the two calls must stay
    ''' paired.
    ''' </summary>
    Private Sub SetConnectingLinesColor(ByVal newColor As System.Windows.Media.Color)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub
        Try

            AddInGlobals.ActiveSink.ConnectingLineOptions.ConnectingLineFormat.Color = App.ColorConverter.ToStoredColor(newColor)

            AddInGlobals.IsPreviewing = True

            QueueInitialization()

            AddInGlobals.IsPreviewing = False
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the connecting-lines page from ActiveSink and wires its handlers. It can run more than
    ''' once, and each wiring step removes the handler before adding it.
    ''' </summary>
    Private Sub InitConnectingLinesOptions()

        Dim sProcName As String = ""

        Try

            ' Localizes the listed controls of this window through the active handler before
            ' values are loaded into them.
            AddInGlobals.ActiveHandler.Translate(Me, {chkDrawConnectingLines})

            chkDrawConnectingLines.IsChecked = AddInGlobals.ActiveSink.ConnectingLineOptions.DrawConnectingLines

            ' These handlers are attached before the Select Case below, so checking a button
            ' there raises Checked and runs ConnectingLineThickness_Changed, which returns
            ' early only while IsPreviewing is True.
            RemoveHandler rbtnConnectingLinesThickness_1.Checked, AddressOf ConnectingLineThickness_Changed
            AddHandler rbtnConnectingLinesThickness_1.Checked, AddressOf ConnectingLineThickness_Changed
            RemoveHandler rbtnConnectingLinesThickness_2.Checked, AddressOf ConnectingLineThickness_Changed
            AddHandler rbtnConnectingLinesThickness_2.Checked, AddressOf ConnectingLineThickness_Changed
            RemoveHandler rbtnConnectingLinesThickness_3.Checked, AddressOf ConnectingLineThickness_Changed
            AddHandler rbtnConnectingLinesThickness_3.Checked, AddressOf ConnectingLineThickness_Changed
            RemoveHandler rbtnConnectingLinesThickness_4.Checked, AddressOf ConnectingLineThickness_Changed
            AddHandler rbtnConnectingLinesThickness_4.Checked, AddressOf ConnectingLineThickness_Changed

            ' When lines are off, the panel is collapsed and the thickness buttons keep whatever
            ' state they had.
            If AddInGlobals.ActiveSink.ConnectingLineOptions.DrawConnectingLines = True Then
                pnlConnectingLinesDetails.Visibility = Visibility.Visible

                ' Checking a button here stores the same amount it was read from. For example, a
                ' stored 8 checks button 2, and the handler writes 8 back and queues an
                ' initialization. A stored amount other than 4, 8, 10 or 14 checks no button.
                Select Case AddInGlobals.ActiveSink.ConnectingLineOptions.ConnectingLineFormat.Amount
                    Case 4
                        rbtnConnectingLinesThickness_1.IsChecked = True

                    Case 8
                        rbtnConnectingLinesThickness_2.IsChecked = True

                    Case 10
                        rbtnConnectingLinesThickness_3.IsChecked = True

                    Case 14
                        rbtnConnectingLinesThickness_4.IsChecked = True


                End Select
            Else
                pnlConnectingLinesDetails.Visibility = Visibility.Collapsed
            End If


            clrConnectingLines.SelectedColor = App.ColorConverter.ToMediaColor(AddInGlobals.ActiveSink.ConnectingLineOptions.ConnectingLineFormat.Color)

            ' Attached after IsChecked is loaded so that loading the stored value does not run the
            ' handler. Each is detached first, so a second call of this method does not attach it twice.
            RemoveHandler chkDrawConnectingLines.Checked, AddressOf chkDrawConnectingLines_Changed
            AddHandler chkDrawConnectingLines.Checked, AddressOf chkDrawConnectingLines_Changed
            RemoveHandler chkDrawConnectingLines.Unchecked, AddressOf chkDrawConnectingLines_Changed
            AddHandler chkDrawConnectingLines.Unchecked, AddressOf chkDrawConnectingLines_Changed
            ' Focus moves to the first control of this page once it is loaded.
            chkDrawConnectingLines.Focus()

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try

    End Sub
    ''' <summary>
    ''' Loads the coversheet page. The file name box, its label and the browse button are enabled
    ''' only while OutputCoversheet is on. This method has no Try, so an exception from Translate or
    ''' ActiveSink reaches the caller.
    ''' </summary>
    Private Sub InitCoversheetOptions()

        AddInGlobals.ActiveHandler.Translate(Me, {ChkOutputCoversheet, lblCoversheetFilename})

        txtCoversheetFilename.Text = AddInGlobals.ActiveSink.PrintOptions.CoversheetName
        ChkOutputCoversheet.IsChecked = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet
        lblCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet
        txtCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet
        btnBrowseCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet

        RemoveHandler ChkOutputCoversheet.Checked, AddressOf chkOutputCoversheet_Changed
        AddHandler ChkOutputCoversheet.Checked, AddressOf chkOutputCoversheet_Changed
        RemoveHandler ChkOutputCoversheet.Unchecked, AddressOf chkOutputCoversheet_Changed
        AddHandler ChkOutputCoversheet.Unchecked, AddressOf chkOutputCoversheet_Changed
        RemoveHandler btnBrowseCoversheetFilename.Click, AddressOf btnBrowseCoversheet_Click
        AddHandler btnBrowseCoversheetFilename.Click, AddressOf btnBrowseCoversheet_Click

        ChkOutputCoversheet.Focus()
    End Sub
    ''' <summary>
    ''' Keeps the three coversheet controls enabled or disabled in step with the stored flag. It
    ''' also refreshes the text box from the stored name, which discards any typing in the box that
    ''' was not saved.
    ''' </summary>
    Private Sub chkOutputCoversheet_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub

        Try
            AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet = ChkOutputCoversheet.IsChecked
            txtCoversheetFilename.Text = AddInGlobals.ActiveSink.PrintOptions.CoversheetName
            lblCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet
            txtCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet
            btnBrowseCoversheetFilename.IsEnabled = AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
    ''' <summary>
    ''' Picks a coversheet file with a Windows Forms OpenFileDialog. Only an OK result stores the
    ''' chosen path in ActiveSink and the text box; any other result leaves both unchanged.
    ''' </summary>
    Private Sub btnBrowseCoversheet_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim sProcName As String = ""
        Dim sMethodName As String

        sMethodName = StringTable.GetString(51608)

        Try

            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), sMethodName, "")

            Dim dlg As New System.Windows.Forms.OpenFileDialog

            dlg.ReadOnlyChecked = True
            dlg.Filter = AddInGlobals.ActiveHandler.Translate(CommandCode.OptionsDialog, StringTable.GetString(51659))
            dlg.Title = AddInGlobals.ActiveHandler.Translate(CommandCode.OptionsDialog, StringTable.GetString(51702))
            ' FilterIndex is 1-based, so this preselects the second filter pair in the translated
            ' Filter string.
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True
            dlg.FileName = ""

            If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                With dlg
                    AddInGlobals.ActiveSink.PrintOptions.CoversheetName = .FileName
                    txtCoversheetFilename.Text = .FileName
                End With
            End If

            dlg = Nothing

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)

        End Try
    End Sub

#Region "Divider Lines"
    ''' <summary>
    ''' Stores the new line color on the divider selected in lstDividerItem and queues an
    ''' initialization. With no selection, nothing is stored or queued.
    ''' </summary>
    Private Sub SetDividerColor(ByVal newColor As System.Windows.Media.Color)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub
        Try
            If lstDividerItem.SelectedItem IsNot Nothing Then
                With CType(lstDividerItem.SelectedItem, LanguageItem)
                    AddInGlobals.ActiveSink.BlockDividers(.Code).SecondKind.Color = App.ColorConverter.ToStoredColor(newColor)
                End With
                QueueInitialization()
            End If

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the stored settings of the newly selected divider. Items.Clear in InitDividerOptions
    ''' also raises this event with no selection.
    ''' </summary>
    Private Sub lstDividerItem_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If AddInGlobals.IsPreviewing = True Then Exit Sub
        Dim liListItem As LanguageItem
        liListItem = lstDividerItem.SelectedItem

        ' A cleared selection shows nothing.
        If liListItem IsNot Nothing Then ShowDividerDetails(liListItem.Code)

    End Sub

    ''' <summary>
    ''' Shared Checked handler for the three divider kind buttons. It stores the kind in FirstKind
    ''' of the selected divider. With no selection, the cast gives Nothing, and the Code access
    ''' throws into the Catch.
    ''' </summary>
    Private Sub rbtnDividerKind_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim sProcName As String = ""
        Dim eDivider As SortOrder

        If AddInGlobals.IsPreviewing = True Then Exit Sub

        Try
            eDivider = CType(lstDividerItem.SelectedItem, LanguageItem).Code

            If rbtnDividerKindNone.IsChecked = True Then
                AddInGlobals.ActiveSink.BlockDividers(eDivider).FirstKind = SortOrder.dlsNone
                pnlDividerLineDetails.Visibility = Visibility.Collapsed

                QueueInitialization()

            ElseIf rbtnDividerKindPageBreak.IsChecked = True Then
                AddInGlobals.ActiveSink.BlockDividers(eDivider).FirstKind = SortOrder.dlsPageBreak
                pnlDividerLineDetails.Visibility = Visibility.Collapsed

                QueueInitialization()

            ElseIf rbtnDividerKindDrawLine.IsChecked = True Then
                AddInGlobals.ActiveSink.BlockDividers(eDivider).FirstKind = SortOrder.dlsDrawLine

                clrDividerLineColor.SelectedColor = App.ColorConverter.ToMediaColor(AddInGlobals.ActiveSink.BlockDividers(eDivider).SecondKind.Color)

                pnlDividerLineDetails.Visibility = Visibility.Visible
                ShowDividerDetails(eDivider)

                QueueInitialization()

            End If

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try


    End Sub
    ''' <summary>
    ''' Builds the divider list with two entries, coded 1 and 2, and shows the first one. The kind,
    ''' selection and thickness handlers are wired afterwards.
    ''' </summary>
    Private Sub InitDividerOptions()
        Dim sProcName As String = ""

        Dim liListItem As LanguageItem

        Try
            AddInGlobals.ActiveHandler.Translate(Me, {lblDividerItem, lblDividerKind, rbtnDividerKindNone,
                                                                    rbtnDividerKindPageBreak, rbtnDividerKindDrawLine, lblDividerLineColor})

            With lstDividerItem
                .Items.Clear()

                .Items.Add(New LanguageItem(AddInGlobals.ActiveHandler.Translate(CommandCode.OptionsDialog, StringTable.GetString(51755)), CStr(1)))
                .Items.Add(New LanguageItem(AddInGlobals.ActiveHandler.Translate(CommandCode.OptionsDialog, StringTable.GetString(51780)), CStr(2)))


                ' On a first call, the SelectionChanged handler is not yet attached, so the
                ' explicit ShowDividerDetails call is what loads the first divider. Because no
                ' thickness or kind handler is attached yet either, that load writes nothing back.
                .SelectedIndex = 0
                liListItem = lstDividerItem.Items.Item(0)
                ShowDividerDetails(liListItem.Code)
            End With

            RemoveHandler rbtnDividerKindNone.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler rbtnDividerKindNone.Checked, AddressOf rbtnDividerKind_Changed
            RemoveHandler rbtnDividerKindPageBreak.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler rbtnDividerKindPageBreak.Checked, AddressOf rbtnDividerKind_Changed
            RemoveHandler rbtnDividerKindDrawLine.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler rbtnDividerKindDrawLine.Checked, AddressOf rbtnDividerKind_Changed

            RemoveHandler lstDividerItem.SelectionChanged, AddressOf lstDividerItem_SelectionChanged
            AddHandler lstDividerItem.SelectionChanged, AddressOf lstDividerItem_SelectionChanged

            RemoveHandler rbtnDividerLineThickness_1.Checked, AddressOf rbtnDividerLineThickness_Changed
            AddHandler rbtnDividerLineThickness_1.Checked, AddressOf rbtnDividerLineThickness_Changed
            RemoveHandler rbtnDividerLineThickness_2.Checked, AddressOf rbtnDividerLineThickness_Changed
            AddHandler rbtnDividerLineThickness_2.Checked, AddressOf rbtnDividerLineThickness_Changed
            RemoveHandler rbtnDividerLineThickness_3.Checked, AddressOf rbtnDividerLineThickness_Changed
            AddHandler rbtnDividerLineThickness_3.Checked, AddressOf rbtnDividerLineThickness_Changed
            RemoveHandler rbtnDividerLineThickness_4.Checked, AddressOf rbtnDividerLineThickness_Changed
            AddHandler rbtnDividerLineThickness_4.Checked, AddressOf rbtnDividerLineThickness_Changed
            RemoveHandler rbtnDividerLineThickness_5.Checked, AddressOf rbtnDividerLineThickness_Changed
            AddHandler rbtnDividerLineThickness_5.Checked, AddressOf rbtnDividerLineThickness_Changed

            ' Focus goes to lstDisplayItems, a control on the font and color page, not to a
            ' control on this page.
            lstDisplayItems.Focus()
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try

    End Sub
    ''' <summary>
    ''' Stores n × 4/3 for thickness button n, with 10 decimals: button 1 gives 1.3333333333, button
    ''' 3 gives 4 and button 5 gives 6.6666666667. ShowDividerDetails reverses this mapping.
    ''' </summary>
    Private Sub rbtnDividerLineThickness_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sProcName As String = ""

        Dim eDivider As SortOrder

        If AddInGlobals.IsPreviewing = True Then Exit Sub

        Try
            eDivider = CType(lstDividerItem.SelectedItem, LanguageItem).Code

            With AddInGlobals.ActiveSink.BlockDividers(eDivider).SecondKind
                If rbtnDividerLineThickness_1.IsChecked Then
                    .Amount = 1.3333333333D

                ElseIf rbtnDividerLineThickness_2.IsChecked Then
                    .Amount = 2.6666666667D

                ElseIf rbtnDividerLineThickness_3.IsChecked Then
                    .Amount = 4

                ElseIf rbtnDividerLineThickness_4.IsChecked Then
                    .Amount = 5.3333333333D

                ElseIf rbtnDividerLineThickness_5.IsChecked Then
                    .Amount = 6.6666666667D
                End If
            End With

            AddInGlobals.IsPreviewing = True

            QueueInitialization()

            AddInGlobals.IsPreviewing = False
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the kind buttons, color and thickness from the stored divider. The detail panel is
    ''' collapsed first and shown again only for DrawLine. Checking a button that was not already
    ''' checked raises its handler, which can write back to ActiveSink when IsPreviewing is False.
    ''' </summary>
    Private Sub ShowDividerDetails(ByVal Divider As SortOrder)
        Dim sProcName As String = ""

        Try

            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(51809), "")

            pnlDividerLineDetails.Visibility = Visibility.Collapsed

            With AddInGlobals.ActiveSink.BlockDividers(Divider)
                If .FirstKind = SortOrder.dlsDrawLine Then
                    rbtnDividerKindDrawLine.IsChecked = True
                    pnlDividerLineDetails.Visibility = Visibility.Visible

                    clrDividerLineColor.SelectedColor = App.ColorConverter.ToMediaColor(.SecondKind.Color)

                    ' The button whose number the stored n × 4/3 stands for.
                    Select Case Math.Round(.SecondKind.Amount * 3 / 4)
                        Case 1
                            rbtnDividerLineThickness_1.IsChecked = True
                        Case 2
                            rbtnDividerLineThickness_2.IsChecked = True
                        Case 3
                            rbtnDividerLineThickness_3.IsChecked = True
                        Case 4
                            rbtnDividerLineThickness_4.IsChecked = True
                        Case 5
                            rbtnDividerLineThickness_5.IsChecked = True
                    End Select

                ElseIf .FirstKind = SortOrder.dlsPageBreak Then
                    rbtnDividerKindPageBreak.IsChecked = True
                Else
                    rbtnDividerKindNone.IsChecked = True
                End If
            End With
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try


    End Sub

    ''' <summary>
    ''' Stores the trimmed text on every text change and queues no initialization. Leading and
    ''' trailing spaces are therefore never kept in ExcludeFoldersAndFiles.
    ''' </summary>
    Private Sub txtExcludeFilesAndFolders_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If AddInGlobals.IsPreviewing Then Exit Sub

        Dim sExclude As String = ""
        sExclude = txtExcludeFilesAndFolders.Text.Trim
        AddInGlobals.ActiveSink.ExcludeFoldersAndFiles = sExclude
    End Sub
#End Region

#Region "Exclude Files and Folders"
    ''' <summary>
    ''' The stored text is loaded before TextChanged is wired, so loading it does not write it back.
    ''' </summary>
    Private Sub InitExcludeFilesOptions()
        Dim sProcName As String = ""

        Try
            AddInGlobals.ActiveHandler.Translate(Me, {lblExcludeFilesAndFolders, tbExcludeFilesAndFolders})

            txtExcludeFilesAndFolders.Text = AddInGlobals.ActiveSink.ExcludeFoldersAndFiles

            RemoveHandler txtExcludeFilesAndFolders.TextChanged, AddressOf txtExcludeFilesAndFolders_TextChanged
            AddHandler txtExcludeFilesAndFolders.TextChanged, AddressOf txtExcludeFilesAndFolders_TextChanged

            txtExcludeFilesAndFolders.Focus()
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
#End Region

#Region "Export Options Page"
    ''' <summary>
    ''' Loads the export path and the per-project checkbox, then wires the checkbox and the browse
    ''' button. This method has no Try.
    ''' </summary>
    Private Sub InitExportOptions()
        txtExportPath.Text = AddInGlobals.ActiveSink.ExportOptions.Name
        chkExportCreateNewFileForEachProject.IsChecked = AddInGlobals.ActiveSink.ExportOptions.IsEnabled

        RemoveHandler chkExportCreateNewFileForEachProject.Checked, AddressOf chkExportCreateNewFileForEachProject_Changed
        AddHandler chkExportCreateNewFileForEachProject.Checked, AddressOf chkExportCreateNewFileForEachProject_Changed
        RemoveHandler chkExportCreateNewFileForEachProject.Unchecked, AddressOf chkExportCreateNewFileForEachProject_Changed
        AddHandler chkExportCreateNewFileForEachProject.Unchecked, AddressOf chkExportCreateNewFileForEachProject_Changed
        RemoveHandler btnBrowseExportPath.Click, AddressOf btnBrowseExportPath_Click
        AddHandler btnBrowseExportPath.Click, AddressOf btnBrowseExportPath_Click
        chkExportCreateNewFileForEachProject.Focus()
    End Sub

    ''' <summary>
    ''' Besides the checkbox state, it copies the current path text into ExportOptions.Name. Edits
    ''' typed into the path box reach ActiveSink only through this handler or the browse button.
    ''' </summary>
    Private Sub chkExportCreateNewFileForEachProject_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sProcName As String = ""

        If AddInGlobals.IsPreviewing = True Then Exit Sub

        Try

            With AddInGlobals.ActiveSink.ExportOptions
                .IsEnabled = chkExportCreateNewFileForEachProject.IsChecked
                .Name = txtExportPath.Text
            End With

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub

    ''' <summary>
    ''' The folder dialog starts at the stored export path. A non-empty selected path is written to
    ''' both the text box and ExportOptions.Name. An empty path leaves both unchanged.
    ''' </summary>
    Private Sub btnBrowseExportPath_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim sProcName As String = ""
        Dim sMethodName As String = StringTable.GetString(51846)
        Dim sPath As String = ""

        Try

            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), sMethodName, "")


            Dim dlg As New System.Windows.Forms.FolderBrowserDialog

            dlg.Description = StringTable.GetString(51897)
            dlg.ShowNewFolderButton = True
            dlg.SelectedPath = AddInGlobals.ActiveSink.ExportOptions.Name

            If dlg.ShowDialog Then
                With dlg
                    sPath = .SelectedPath
                End With
            End If

            dlg = Nothing
            If sPath <> "" Then
                txtExportPath.Text = sPath
                AddInGlobals.ActiveSink.ExportOptions.Name = sPath
            End If
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try
    End Sub
#End Region

#Region "Font and Color Page"
    ''' <summary>
    ''' Applies the chosen font name. Unless ColorUsing is CUSTOM_FONTS_AND_COLORS, only the single
    ''' SelectedItem row changes, in both EditorFontItems and CustomFontItems; the null-conditional
    ''' lets an empty selection change nothing. In custom mode, every selected row changes, in
    ''' CustomFontItems only. It does nothing while previewing or printing.
    ''' </summary>
    Private Sub cboFontNames_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim lFontItem As clsFontItem = Nothing
        Dim liFontItemAtRow As LanguageItem

        If AddInGlobals.IsPreviewing = True Then Exit Sub
        If AddInGlobals.IsPrinting Then Exit Sub


        If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing <> enColorUsing.CUSTOM_FONTS_AND_COLORS Then
            liFontItemAtRow = CType(CType(lstDisplayItems.SelectedItem, System.Windows.Controls.ListBoxItem)?.Content, LanguageItem)

            If liFontItemAtRow IsNot Nothing Then
                lFontItem = AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code)
                AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems.Font(liFontItemAtRow.Code).Name = cboFontNames.SelectedValue
                AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code).Name = cboFontNames.SelectedValue
            End If
        Else
            For Each o As ListBoxItem In lstDisplayItems.SelectedItems
                liFontItemAtRow = CType(o.Content, LanguageItem)
                AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code)
                AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code).Name = cboFontNames.SelectedValue
                lFontItem = AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code)
            Next

            ' lFontItem is the last selected row (none when no row is selected). If it is a code
            ' font, the name spreads to every code font in _displayItems, unless its FontFor equals
            ' the StringTable entry.
            If lFontItem IsNot Nothing AndAlso lFontItem.isCodeFont Then
                If lFontItem.FontFor <> StringTable.GetString(20499) Then
                    ' _displayItems is walked from 1 to Count as a 1-based collection. The font
                    ' entry and its name property are reached through CallByName, with member
                    ' names taken from the StringTable.
                    For i As Integer = 1 To _displayItems.Count
                        If CType(CallByName(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems, StringTable.GetString(22985), CallType.Get, _displayItems(i)), clsFontItem).isCodeFont Then
                            lFontItem = CallByName(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems, StringTable.GetString(22985), CallType.Get, _displayItems(i))
                            CallByName(CallByName(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems, StringTable.GetString(22985), CallType.Get, _displayItems(i)), StringTable.GetString(8523), CallType.Let, cboFontNames.SelectedValue)
                        End If
                    Next
                End If
            End If
        End If

        If AddInGlobals.IsPrinting = False Then QueueInitialization()
    End Sub
    ''' <summary>
    ''' Applies the chosen font size and follows the same two modes and the same spread to code
    ''' fonts as cboFontNames_SelectionChanged. CInt turns the selected value into a whole size. The
    ''' log entry is written before the guards, so it is written even when the handler then exits.
    ''' </summary>
    Private Sub cboFontSizes_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim sProcName As String = ""

        Dim i As Integer
        Dim liFontItemAtRow As LanguageItem

        Try
            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(51984), "")
            If AddInGlobals.IsPreviewing = True Then Exit Sub
            If AddInGlobals.IsPrinting Then Exit Sub

            Dim liFontItem As clsFontItem = Nothing

            If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing <> enColorUsing.CUSTOM_FONTS_AND_COLORS Then
                liFontItemAtRow = CType(CType(lstDisplayItems.SelectedItem, System.Windows.Controls.ListBoxItem).Content, LanguageItem)

                If liFontItemAtRow IsNot Nothing Then

                    AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems.Font(liFontItemAtRow.Code).Size = CInt(cboFontSizes.SelectedValue)
                    liFontItem = AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code)
                    AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code).Size = CInt(cboFontSizes.SelectedValue)
                End If
            Else
                With AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.GetEnumerator
                    For Each o As ListBoxItem In lstDisplayItems.SelectedItems
                        liFontItemAtRow = CType(o.Content, LanguageItem)
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code).Size = CInt(cboFontSizes.SelectedValue)
                        liFontItem = AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code)
                    Next
                End With

                If liFontItem.isCodeFont Then
                    If liFontItem.FontFor <> StringTable.GetString(20499) Then
                        For i = 1 To _displayItems.Count
                            If CType(CallByName(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems, StringTable.GetString(22985), CallType.Get, _displayItems(i)), clsFontItem).isCodeFont Then
                                CallByName(CallByName(AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems, StringTable.GetString(22985), CallType.Get, _displayItems(i)), StringTable.GetString(52043), CallType.Let, CInt(cboFontSizes.SelectedValue))
                            End If
                        Next
                    End If
                End If
            End If
            If AddInGlobals.IsPrinting = False Then QueueInitialization()

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try

    End Sub

    ''' <summary>
    ''' Applies bold to every selected row in both modes. This differs from name and size, which
    ''' outside custom mode change only the single SelectedItem. Outside custom mode it sets both
    ''' font sets, and in custom mode it sets CustomFontItems only, through its default member. One
    ''' initialization is queued after the loop.
    ''' </summary>
    Private Sub chkFontBold_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim sProcName As String = ""

        Dim liFontItemAtRow As LanguageItem
        Try
            If AddInGlobals.IsPreviewing = True Then Exit Sub
            With lstDisplayItems

                For Each o As ListBoxItem In lstDisplayItems.SelectedItems
                    liFontItemAtRow = CType(o.Content, LanguageItem)
                    If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing <> enColorUsing.CUSTOM_FONTS_AND_COLORS Then
                        AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems.Font(liFontItemAtRow.Code).Bold = chkFontBold.IsChecked
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(liFontItemAtRow.Code).Bold = chkFontBold.IsChecked
                    Else
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems(liFontItemAtRow.Code).Bold = chkFontBold.IsChecked
                    End If
                Next

                QueueInitialization()
            End With

        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, sProcName)
        End Try


    End Sub

    ''' <summary>
    ''' Stores the output-in-color flag and shows pnlOutputInColor only while it is on, then queues
    ''' an initialization.
    ''' </summary>
    Private Sub chkOutputInColor_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If AddInGlobals.IsPreviewing = True Then Exit Sub

        AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor = chkOutputInColor.IsChecked

        If AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor = True Then
            pnlOutputInColor.Visibility = Visibility.Visible
        Else
            pnlOutputInColor.Visibility = Visibility.Collapsed
        End If

        QueueInitialization()
    End Sub
#End Region
End Class
End Namespace
