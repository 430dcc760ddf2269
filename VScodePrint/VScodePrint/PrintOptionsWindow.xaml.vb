' Lets the user edit the print settings held in AddInGlobals.ActiveSink from a WPF window: fonts
' and colours per display item, output options, index placement and line numbering. Each Load or
' Bind method first copies the stored values into the controls and only then attaches its
' handlers, removing each one before adding it so repeated calls keep a single subscription per
' event. Handlers write the control's value back to the sink and, for settings that change the
' rendered output, call QueueInitialization. Two shared flags coordinate this: the option handlers
' do nothing while AddInGlobals.IsPreviewing is True, and AddInGlobals.IsPrinting marks that
' SelectFontItem is filling the font controls.
Imports System.Windows.Controls
Imports BelveNex.PrintPreview
Imports App

Namespace VScodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Writes the chosen background to each item selected in lstDisplayItems, so one pick colours a
    ''' whole multi-selection. Nothing is stored while IsPreviewing is True. With no selection the
    ''' loop stores nothing, but QueueInitialization still runs unless IsPrinting is set.
    ''' </summary>
    Private Sub ApplyBackground(color As System.Windows.Media.Color)
        Dim msg As String = ""
        Try
            If AddInGlobals.IsPreviewing = False Then
                Dim item As LanguageItem
                For Each li As ListBoxItem In lstDisplayItems.SelectedItems
                    item = DirectCast(li.Content, LanguageItem)
                    ' When colours are not user-defined, SelectFontItem shows the editor set, so
                    ' the colour is written there and also to the custom set. Under CUSTOM_FONTS_AND_COLORS
                    ' only the custom set changes.
                    If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing <> enColorUsing.CUSTOM_FONTS_AND_COLORS Then
                        AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems(item.Code).Background = App.ColorConverter.ToStoredColor(color)
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(item.Code).Background = App.ColorConverter.ToStoredColor(color)
                    Else
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(item.Code).Background = App.ColorConverter.ToStoredColor(color)
                    End If
                Next
                ' IsPrinting is True while SelectFontItem fills the controls; the colour is still
                ' stored then, but whether the preview is re-queued is left to SelectFontItem's
                ' own refresh argument.
                If AddInGlobals.IsPrinting = True Then
                Else
                    QueueInitialization()
                End If
            End If
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, msg)
        End Try
    End Sub
    ''' <summary>
    ''' Foreground counterpart of ApplyBackground: the same selection loop, the same choice of set
    ''' by ColorUsing and the same IsPrinting check before QueueInitialization.
    ''' </summary>
    Private Sub ApplyForeground(color As System.Windows.Media.Color)
        Dim msg As String = ""
        Try
            If AddInGlobals.IsPreviewing = False Then
                Dim item As LanguageItem
                For Each li As ListBoxItem In lstDisplayItems.SelectedItems
                    item = DirectCast(li.Content, LanguageItem)
                    If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing <> enColorUsing.CUSTOM_FONTS_AND_COLORS Then
                        AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems(item.Code).Foreground = App.ColorConverter.ToStoredColor(color)
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(item.Code).Foreground = App.ColorConverter.ToStoredColor(color)
                    Else
                        AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(item.Code).Foreground = App.ColorConverter.ToStoredColor(color)
                    End If
                Next
                If AddInGlobals.IsPrinting = True Then
                Else
                    QueueInitialization()
                End If
            End If
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, msg)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the font of SelectedItem only, even when several items are selected, and passes
    ''' refresh False because selecting an item only reads its settings into the controls.
    ''' </summary>
    Private Sub lstDisplayItems_SelectionChanged(sender As System.Object, e As System.EventArgs)
        Dim item As LanguageItem = Nothing
        Dim li As ListBoxItem = DirectCast(lstDisplayItems.SelectedItem, ListBoxItem)
        ' SelectedItem is Nothing when the selection is cleared, for example by Items.Clear in
        ' LoadDisplayItems once this handler is attached, so both steps guard against it.
        If li Is Nothing = False Then item = DirectCast(li.Content, LanguageItem)
        If item Is Nothing = False Then
            SelectFontItem(item.Code, False)
        End If
    End Sub
    ''' <summary>
    ''' Builds the font tab: translated captions, the font and display-item lists, the sizes, and
    ''' then the first item's settings. An empty display list makes Items(0) throw; the Catch shows
    ''' the message, and the handlers below are then left unattached.
    ''' </summary>
    Private Sub LoadFontSection()
        Dim msg As String = ""
        Try
            AddInGlobals.ActiveHandler.Translate(Me, lblDisplayItems, lblFontName, lblFontSize, chkFontBold, chkOutputInColor, lblFontForeground, lblFontBackground)
            LoadFontNames()
            LoadDisplayItems()
            With cboFontSizes
                .Items.Clear()
                ' Sizes go in as strings so that SelectFontItem can find them with
                ' Items.IndexOf(CStr(font.Size)); index 0 holds "2".
                For size As Integer = 2 To 32
                    .Items.Add(CStr(size))
                Next
                ' Index 7 holds "9" (2 + 7). It stays the default until SelectFontItem matches the
                ' item's own size.
                .SelectedIndex = 7
            End With
            Dim item As LanguageItem = DirectCast(DirectCast(lstDisplayItems.Items(0), ListBoxItem).Content, LanguageItem)
            ' Re-queues only when not previewing. On the first call the change handlers are not
            ' attached yet, so filling the controls writes nothing back.
            SelectFontItem(item.Code, AddInGlobals.IsPreviewing = False)
            chkOutputInColor.IsChecked = AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor
            If AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor = True Then
                pnlOutputInColor.Visibility = System.Windows.Visibility.Visible
            Else
                pnlOutputInColor.Visibility = System.Windows.Visibility.Collapsed
            End If
            ' Attaching the handlers after the controls are filled keeps the initial load from
            ' triggering writes on the first call.
            RemoveHandler cboFontNames.SelectionChanged, AddressOf cboFontNames_SelectionChanged
            AddHandler cboFontNames.SelectionChanged, AddressOf cboFontNames_SelectionChanged
            RemoveHandler cboFontSizes.SelectionChanged, AddressOf cboFontSizes_SelectionChanged
            AddHandler cboFontSizes.SelectionChanged, AddressOf cboFontSizes_SelectionChanged
            RemoveHandler chkFontBold.Checked, AddressOf chkFontBold_CheckedChanged
            AddHandler chkFontBold.Checked, AddressOf chkFontBold_CheckedChanged
            RemoveHandler chkFontBold.Unchecked, AddressOf chkFontBold_CheckedChanged
            AddHandler chkFontBold.Unchecked, AddressOf chkFontBold_CheckedChanged
            RemoveHandler lstDisplayItems.SelectionChanged, AddressOf lstDisplayItems_SelectionChanged
            AddHandler lstDisplayItems.SelectionChanged, AddressOf lstDisplayItems_SelectionChanged
            RemoveHandler chkOutputInColor.Checked, AddressOf chkOutputInColor_Changed
            AddHandler chkOutputInColor.Checked, AddressOf chkOutputInColor_Changed
            RemoveHandler chkOutputInColor.Unchecked, AddressOf chkOutputInColor_Changed
            AddHandler chkOutputInColor.Unchecked, AddressOf chkOutputInColor_Changed
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, msg)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds lstDisplayItems and _displayItems from CurrentFontItems and lists the items in
    ''' ascending ID order rather than the dictionary's enumeration order. A duplicate ID makes
    ''' SortedList.Add throw. The exception is not caught here, so it reaches LoadFontSection's
    ''' Catch.
    ''' </summary>
    Private Sub LoadDisplayItems()
        Dim fitems As New SortedList
        Dim x As Integer
        With lstDisplayItems
            .Items.Clear()
            Dim f As clsFontItem
            Dim fontItems As IDictionaryEnumerator = AddInGlobals.ActiveSink.CodeDisplayOptions.CurrentFontItems.GetEnumerator()
            ' The loop bound is read once, before the first removal, so Remove(1) runs once for
            ' each entry present at the start.
            For x = 1 To _displayItems.Count
                _displayItems.Remove(1)
                AddInGlobals.RefreshUi()
            Next
            While fontItems.MoveNext()
                f = DirectCast(fontItems.Value, clsFontItem)
                _displayItems.Add(f.FontFor, f.FontFor)
                ' Keying by ID does the sorting: items enumerated with IDs 3, 1, 2 are listed as
                ' 1, 2, 3.
                fitems.Add(f.ID, f)
                AddInGlobals.RefreshUi()
            End While
            For x = 0 To fitems.Count - 1
                f = DirectCast(fitems.GetByIndex(x), clsFontItem)
                Dim li As New ListBoxItem
                ' The handlers later read item.Code back from this LanguageItem to index the font
                ' sets.
                li.Content = New LanguageItem(f.DisplayName, f.FontFor)
                .Items.Add(li)
                AddInGlobals.RefreshUi()
            Next
            ' Setting SelectedIndex raises SelectionChanged. This reaches SelectFontItem only if
            ' an earlier LoadFontSection already attached the handler.
            If .Items.Count > 0 Then .SelectedIndex = 0
        End With
    End Sub
    ''' <summary>
    ''' Fills cboFontNames with installed family names in the order InstalledFontCollection returns
    ''' them; SelectFontItem matches against these exact strings.
    ''' </summary>
    Private Sub LoadFontNames()
        Dim fonts As New System.Drawing.Text.InstalledFontCollection
        cboFontNames.Items.Clear()
        For i As Integer = 0 To fonts.Families.Length - 1
            ' A family whose Name cannot be read is skipped, so the rest of the list still loads.
            Try
                cboFontNames.Items.Add(fonts.Families(i).Name)
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Copies one display item's font settings into the font controls and enables or disables them
    ''' by its ShowDisabled flag. The refresh argument decides whether the preview is re-queued
    ''' afterwards.
    ''' </summary>
    Private Sub SelectFontItem(fontFor As String, Optional refresh As Boolean = True)
        Dim msg As String = ""
        Try
            AddInGlobals.Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(52052), "")
            ' IsPrinting works as a re-entry guard. Assigning the controls below can raise their
            ' change events; a nested SelectFontItem call returns here, and ApplyBackground and
            ' ApplyForeground skip QueueInitialization. The flag is cleared on both the normal and
            ' the exception path.
            If AddInGlobals.IsPrinting = True Then Return
            AddInGlobals.IsPrinting = True
            Dim font As clsFontItem
            ' Under CUSTOM_FONTS_AND_COLORS the custom set is shown, otherwise the editor set. This matches
            ' where ApplyBackground and ApplyForeground write.
            If AddInGlobals.ActiveSink.CodeDisplayOptions.ColorUsing = enColorUsing.CUSTOM_FONTS_AND_COLORS Then
                font = AddInGlobals.ActiveSink.CodeDisplayOptions.CustomFontItems.Font(fontFor)
            Else
                font = AddInGlobals.ActiveSink.CodeDisplayOptions.EditorFontItems.Font(fontFor)
            End If
            ' Trim lets a stored name with surrounding spaces still match a list entry.
            Dim text As String = Trim(font.Name)
            cboFontNames.SelectedIndex = cboFontNames.Items.IndexOf(text)
            ' A font that is not installed falls back to the first name in the list rather than
            ' leaving the name unselected.
            If cboFontNames.SelectedIndex = -1 Then cboFontNames.SelectedIndex = 0
            text = CStr(font.Size)
            ' Size 9 becomes "9", found at index 7. A size outside 2 to 32, or a fractional one
            ' such as 10.5, gives -1 from IndexOf, which leaves no size selected.
            cboFontSizes.SelectedIndex = cboFontSizes.Items.IndexOf(text)
            chkFontBold.IsChecked = font.Bold
            clrFontForeground.SelectedColor = App.ColorConverter.ToMediaColor(font.Foreground)
            clrFontBackground.SelectedColor = App.ColorConverter.ToMediaColor(font.Background)
            ' A single ShowDisabled flag sets the enabled state of every font control for this
            ' item, labels included.
            lblFontName.IsEnabled = Not font.ShowDisabled
            cboFontNames.IsEnabled = Not font.ShowDisabled
            lblFontSize.IsEnabled = Not font.ShowDisabled
            cboFontSizes.IsEnabled = Not font.ShowDisabled
            chkFontBold.IsEnabled = Not font.ShowDisabled
            chkOutputInColor.IsEnabled = Not font.ShowDisabled
            lblFontForeground.IsEnabled = Not font.ShowDisabled
            lblFontBackground.IsEnabled = Not font.ShowDisabled
            clrFontForeground.IsEnabled = Not font.ShowDisabled
            clrFontBackground.IsEnabled = Not font.ShowDisabled
            ' RefreshUi runs after the controls are filled and before any QueueInitialization.
            AddInGlobals.RefreshUi()
            If refresh = True Then QueueInitialization()
            AddInGlobals.IsPrinting = False
        Catch ex As Exception
            ' The controls are released again, so later selections still fill them.
            AddInGlobals.IsPrinting = False
            AddInGlobals.ShowMessage(ex, msg)
        End Try

    End Sub
    ''' <summary>
    ''' Stores OutputCodeInClosedOutlines without re-queuing the preview.
    ''' </summary>
    Private Sub chkOutputCollapsedOutlines_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.Options.OutputCodeInClosedOutlines = chkOutputCollapsedOutlines.IsChecked.Value
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Raising IsPreviewing while buk is written and the preview is queued makes the other handlers
    ''' here that test it ignore any change events raised in the meantime. The flag is set back to
    ''' False afterwards.
    ''' </summary>
    Private Sub chkOutputComments_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.IsPreviewing = True
                AddInGlobals.ActiveSink.Options.buk = chkOutputComments.IsChecked.Value
                QueueInitialization()
                AddInGlobals.IsPreviewing = False
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same guarded pattern as chkOutputComments_Changed, applied to buq, including the re-queue.
    ''' </summary>
    Private Sub chkManageBlankLines_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.IsPreviewing = True
                AddInGlobals.ActiveSink.Options.buq = chkManageBlankLines.IsChecked.Value
                QueueInitialization()
                AddInGlobals.IsPreviewing = False
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Writes bui directly, with no IsPreviewing raised around the write and no re-queue.
    ''' </summary>
    Private Sub chkOutputDesignerGeneratedSourceCode_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.Options.bui = chkOutputDesignerGeneratedSourceCode.IsChecked.Value
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Raises IsPreviewing around the write of bus but, unlike chkOutputComments_Changed, does not
    ''' call QueueInitialization.
    ''' </summary>
    Private Sub chkAllowPageBreakTagsInComments_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.IsPreviewing = True
                AddInGlobals.ActiveSink.Options.bus = chkAllowPageBreakTagsInComments.IsChecked.Value
                AddInGlobals.IsPreviewing = False
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Copies the five output options into their checkboxes and then attaches the handlers. On the
    ''' first call nothing is attached yet, so these assignments write nothing back. On later calls
    ''' a handler fires only where the value differs, and then it stores the value just read.
    ''' </summary>
    Private Sub BindOutputOptions()
        AddInGlobals.ActiveHandler.Translate(Me, chkOutputDesignerGeneratedSourceCode, chkOutputComments, chkOutputCollapsedOutlines)
        chkOutputComments.IsChecked = AddInGlobals.ActiveSink.Options.buk
        chkOutputCollapsedOutlines.IsChecked = AddInGlobals.ActiveSink.Options.OutputCodeInClosedOutlines
        chkOutputDesignerGeneratedSourceCode.IsChecked = AddInGlobals.ActiveSink.Options.bui
        chkAllowPageBreakTagsInComments.IsChecked = AddInGlobals.ActiveSink.Options.bus
        chkManageBlankLines.IsChecked = AddInGlobals.ActiveSink.Options.buq
        RemoveHandler chkManageBlankLines.Checked, AddressOf chkManageBlankLines_Changed
        AddHandler chkManageBlankLines.Checked, AddressOf chkManageBlankLines_Changed
        RemoveHandler chkManageBlankLines.Unchecked, AddressOf chkManageBlankLines_Changed
        AddHandler chkManageBlankLines.Unchecked, AddressOf chkManageBlankLines_Changed
        RemoveHandler chkOutputComments.Checked, AddressOf chkOutputComments_Changed
        AddHandler chkOutputComments.Checked, AddressOf chkOutputComments_Changed
        RemoveHandler chkOutputComments.Unchecked, AddressOf chkOutputComments_Changed
        AddHandler chkOutputComments.Unchecked, AddressOf chkOutputComments_Changed
        RemoveHandler chkOutputDesignerGeneratedSourceCode.Checked, AddressOf chkOutputDesignerGeneratedSourceCode_Changed
        AddHandler chkOutputDesignerGeneratedSourceCode.Checked, AddressOf chkOutputDesignerGeneratedSourceCode_Changed
        RemoveHandler chkOutputDesignerGeneratedSourceCode.Unchecked, AddressOf chkOutputDesignerGeneratedSourceCode_Changed
        AddHandler chkOutputDesignerGeneratedSourceCode.Unchecked, AddressOf chkOutputDesignerGeneratedSourceCode_Changed
        RemoveHandler chkOutputCollapsedOutlines.Checked, AddressOf chkOutputCollapsedOutlines_Changed
        AddHandler chkOutputCollapsedOutlines.Checked, AddressOf chkOutputCollapsedOutlines_Changed
        RemoveHandler chkOutputCollapsedOutlines.Unchecked, AddressOf chkOutputCollapsedOutlines_Changed
        AddHandler chkOutputCollapsedOutlines.Unchecked, AddressOf chkOutputCollapsedOutlines_Changed
        RemoveHandler chkAllowPageBreakTagsInComments.Checked, AddressOf chkAllowPageBreakTagsInComments_Changed
        AddHandler chkAllowPageBreakTagsInComments.Checked, AddressOf chkAllowPageBreakTagsInComments_Changed
        RemoveHandler chkAllowPageBreakTagsInComments.Unchecked, AddressOf chkAllowPageBreakTagsInComments_Changed
        AddHandler chkAllowPageBreakTagsInComments.Unchecked, AddressOf chkAllowPageBreakTagsInComments_Changed
        chkOutputDesignerGeneratedSourceCode.Focus()
    End Sub
    ''' <summary>
    ''' Copies btx into chkOutputIndex and bty into one of four radio buttons. A bty that matches
    ''' none of the four cases leaves every radio unchecked. The radios are enabled only while btx
    ''' is True.
    ''' </summary>
    Private Sub BindIndexOptions()
        AddInGlobals.ActiveHandler.Translate(Me, chkOutputIndex, rbtnIndexEndofProjectItem, rbtnIndexEndofProject, rbtnIndexEndofSolution, rbtnIndexEndofOutput)
        chkOutputIndex.IsChecked = AddInGlobals.ActiveSink.ts.btx
        Select Case AddInGlobals.ActiveSink.ts.bty
            Case AddInGlobals.SideKind.fxProjectItem
                rbtnIndexEndofProjectItem.IsChecked = True
            Case AddInGlobals.SideKind.fxProject
                rbtnIndexEndofProject.IsChecked = True
            Case AddInGlobals.SideKind.fxSolution
                rbtnIndexEndofSolution.IsChecked = True
            Case AddInGlobals.SideKind.fxOutput
                rbtnIndexEndofOutput.IsChecked = True
        End Select
        rbtnIndexEndofProjectItem.IsEnabled = AddInGlobals.ActiveSink.ts.btx
        rbtnIndexEndofProject.IsEnabled = AddInGlobals.ActiveSink.ts.btx
        rbtnIndexEndofSolution.IsEnabled = AddInGlobals.ActiveSink.ts.btx
        rbtnIndexEndofOutput.IsEnabled = AddInGlobals.ActiveSink.ts.btx
        ' Each radio's handler is attached to both Checked and Unchecked and stores its own kind
        ' either way. The stored bty is therefore right only if the newly checked button's Checked
        ' runs after the previous button's Unchecked.
        RemoveHandler chkOutputIndex.Checked, AddressOf chkOutputIndex_Changed
        AddHandler chkOutputIndex.Checked, AddressOf chkOutputIndex_Changed
        RemoveHandler chkOutputIndex.Unchecked, AddressOf chkOutputIndex_Changed
        AddHandler chkOutputIndex.Unchecked, AddressOf chkOutputIndex_Changed
        RemoveHandler rbtnIndexEndofProjectItem.Checked, AddressOf rbtnIndexEndofProjectItem_Changed
        AddHandler rbtnIndexEndofProjectItem.Checked, AddressOf rbtnIndexEndofProjectItem_Changed
        RemoveHandler rbtnIndexEndofProjectItem.Unchecked, AddressOf rbtnIndexEndofProjectItem_Changed
        AddHandler rbtnIndexEndofProjectItem.Unchecked, AddressOf rbtnIndexEndofProjectItem_Changed
        RemoveHandler rbtnIndexEndofProject.Checked, AddressOf rbtnIndexEndofProject_Changed
        AddHandler rbtnIndexEndofProject.Checked, AddressOf rbtnIndexEndofProject_Changed
        RemoveHandler rbtnIndexEndofProject.Unchecked, AddressOf rbtnIndexEndofProject_Changed
        AddHandler rbtnIndexEndofProject.Unchecked, AddressOf rbtnIndexEndofProject_Changed
        RemoveHandler rbtnIndexEndofSolution.Checked, AddressOf rbtnIndexEndofSolution_Changed
        AddHandler rbtnIndexEndofSolution.Checked, AddressOf rbtnIndexEndofSolution_Changed
        RemoveHandler rbtnIndexEndofSolution.Unchecked, AddressOf rbtnIndexEndofSolution_Changed
        AddHandler rbtnIndexEndofSolution.Unchecked, AddressOf rbtnIndexEndofSolution_Changed
        RemoveHandler rbtnIndexEndofOutput.Checked, AddressOf rbtnIndexEndofOutput_Changed
        AddHandler rbtnIndexEndofOutput.Checked, AddressOf rbtnIndexEndofOutput_Changed
        RemoveHandler rbtnIndexEndofOutput.Unchecked, AddressOf rbtnIndexEndofOutput_Changed
        AddHandler rbtnIndexEndofOutput.Unchecked, AddressOf rbtnIndexEndofOutput_Changed
        chkOutputIndex.Focus()
    End Sub
    ''' <summary>
    ''' Writes btx and then enables or disables the radios from the stored value, so they track the
    ''' sink and not only the checkbox.
    ''' </summary>
    Private Sub chkOutputIndex_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ts.btx = chkOutputIndex.IsChecked.Value
                rbtnIndexEndofProjectItem.IsEnabled = AddInGlobals.ActiveSink.ts.btx
                rbtnIndexEndofProject.IsEnabled = AddInGlobals.ActiveSink.ts.btx
                rbtnIndexEndofSolution.IsEnabled = AddInGlobals.ActiveSink.ts.btx
                rbtnIndexEndofOutput.IsEnabled = AddInGlobals.ActiveSink.ts.btx
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Stores fxOutput whenever this radio's Checked or Unchecked fires; the three handlers below
    ''' do the same for their own kinds. None of them re-queues the preview.
    ''' </summary>
    Private Sub rbtnIndexEndofOutput_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxOutput
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofProjectItem_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxProjectItem
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofProject_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxProject
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofSolution_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxSolution
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Stores bvk, shows the line-number panel only while it is True, and re-queues the preview.
    ''' </summary>
    Private Sub chkOutputlineNumbers_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ty.bvk = chkOutputlineNumbers.IsChecked.Value
                If AddInGlobals.ActiveSink.ty.bvk = True Then
                    pnlOutputlineNumbers.Visibility = System.Windows.Visibility.Visible
                Else
                    pnlOutputlineNumbers.Visibility = System.Windows.Visibility.Collapsed
                End If
                QueueInitialization()
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Like the other two reset handlers, it runs on both Checked and Unchecked and re-queues each
    ''' time. Switching from another reset radio therefore queues the preview from both handlers,
    ''' and bvl ends as whichever handler runs last.
    ''' </summary>
    Private Sub rbtnlineNumbersResetNever_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.Never
                QueueInitialization()
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    Private Sub rbtnlineNumbersResetStartOfProcedure_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.StartOfProcedure
                QueueInitialization()
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    Private Sub rbtnlineNumbersResetStartOfProjectItem_Changed(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim msg As String = ""
        If AddInGlobals.IsPreviewing = False Then
            Try
                AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.StartOfProjectItem
                QueueInitialization()
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, msg)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Handles txtlineNumberInterval.ValueChanged: it stores bvm while IsPreviewing is held True
    ''' and re-queues. BindLineNumberOptions configures the control for whole numbers from 1 to 100,
    ''' so choosing 5 stores 5D.
    ''' </summary>
    Private Sub OnLineNumberIntervalChanged(value As Decimal)
        If AddInGlobals.IsPreviewing = False Then
            AddInGlobals.IsPreviewing = True
            AddInGlobals.ActiveSink.ty.bvm = value
            QueueInitialization()
            AddInGlobals.IsPreviewing = False
        End If
    End Sub
    ''' <summary>
    ''' Copies the line-number settings into the controls and then attaches the handlers, following
    ''' the same first-call rule as BindOutputOptions.
    ''' </summary>
    Private Sub BindLineNumberOptions()
        AddInGlobals.ActiveHandler.Translate(Me, chkOutputlineNumbers, lbllineNumberInterval, grpResetlineNumber, rbtnlineNumbersResetNever, rbtnlineNumbersResetStartOfProcedure, rbtnlineNumbersResetStartOfProjectItem)
        chkOutputlineNumbers.IsChecked = AddInGlobals.ActiveSink.ty.bvk
        pnlOutputlineNumbers.Visibility = If(AddInGlobals.ActiveSink.ty.bvk, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        If AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.StartOfProcedure Then
            rbtnlineNumbersResetStartOfProcedure.IsChecked = True
        ElseIf AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.StartOfProjectItem Then
            rbtnlineNumbersResetStartOfProjectItem.IsChecked = True
        ElseIf AddInGlobals.ActiveSink.ty.bvl = AddInGlobals.StyleKind.Never Then
            rbtnlineNumbersResetNever.IsChecked = True
        Else
            ' An unrecognised bvl shows StartOfProjectItem. On the first call this leaves bvl
            ' unchanged, as no handler is attached yet; on a later call the attached handler
            ' stores StartOfProjectItem.
            rbtnlineNumbersResetStartOfProjectItem.IsChecked = True
        End If
        With txtlineNumberInterval
            ' Zero decimal places with a step of 1 makes the interval whole-number. The range is
            ' set before Value is assigned below.
            .DecimalPlaces = 0
            .Minimum = 1
            .Maximum = 100
            .Increment = 1
        End With
        ' On the first call this runs before ValueChanged is hooked, so loading neither writes bvm
        ' back nor queues a preview.
        txtlineNumberInterval.Value = AddInGlobals.ActiveSink.ty.bvm
        RemoveHandler chkOutputlineNumbers.Checked, AddressOf chkOutputlineNumbers_Changed
        AddHandler chkOutputlineNumbers.Checked, AddressOf chkOutputlineNumbers_Changed
        RemoveHandler chkOutputlineNumbers.Unchecked, AddressOf chkOutputlineNumbers_Changed
        AddHandler chkOutputlineNumbers.Unchecked, AddressOf chkOutputlineNumbers_Changed
        RemoveHandler rbtnlineNumbersResetNever.Checked, AddressOf rbtnlineNumbersResetNever_Changed
        AddHandler rbtnlineNumbersResetNever.Checked, AddressOf rbtnlineNumbersResetNever_Changed
        RemoveHandler rbtnlineNumbersResetNever.Unchecked, AddressOf rbtnlineNumbersResetNever_Changed
        AddHandler rbtnlineNumbersResetNever.Unchecked, AddressOf rbtnlineNumbersResetNever_Changed
        RemoveHandler rbtnlineNumbersResetStartOfProcedure.Checked, AddressOf rbtnlineNumbersResetStartOfProcedure_Changed
        AddHandler rbtnlineNumbersResetStartOfProcedure.Checked, AddressOf rbtnlineNumbersResetStartOfProcedure_Changed
        RemoveHandler rbtnlineNumbersResetStartOfProcedure.Unchecked, AddressOf rbtnlineNumbersResetStartOfProcedure_Changed
        AddHandler rbtnlineNumbersResetStartOfProcedure.Unchecked, AddressOf rbtnlineNumbersResetStartOfProcedure_Changed
        RemoveHandler rbtnlineNumbersResetStartOfProjectItem.Checked, AddressOf rbtnlineNumbersResetStartOfProjectItem_Changed
        AddHandler rbtnlineNumbersResetStartOfProjectItem.Checked, AddressOf rbtnlineNumbersResetStartOfProjectItem_Changed
        RemoveHandler rbtnlineNumbersResetStartOfProjectItem.Unchecked, AddressOf rbtnlineNumbersResetStartOfProjectItem_Changed
        AddHandler rbtnlineNumbersResetStartOfProjectItem.Unchecked, AddressOf rbtnlineNumbersResetStartOfProjectItem_Changed
        RemoveHandler txtlineNumberInterval.ValueChanged, AddressOf OnLineNumberIntervalChanged
        AddHandler txtlineNumberInterval.ValueChanged, AddressOf OnLineNumberIntervalChanged
        chkOutputlineNumbers.Focus()
    End Sub

End Class
End Namespace
