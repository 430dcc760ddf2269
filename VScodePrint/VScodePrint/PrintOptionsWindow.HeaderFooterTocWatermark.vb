' Loads and edits the print options for header and footer text, the task list, the table of
' contents and the watermark, and builds the embedded print preview. Each Initialize routine
' translates its controls, copies the saved values from App.AddInGlobals.ActiveSink into them,
' sets enabled states, and only then attaches its change handlers. The checkbox and task-list
' combo handlers here write straight back into ActiveSink, do nothing while IsPreviewing is True,
' and report exceptions through ShowMessage instead of rethrowing them. The table-of-contents and
' watermark Output checkboxes decide which dependent controls are enabled, both at load time and
' on every change. The preview control lives in grdPrintPreview inside a WindowsFormsHost, and
' QueueInitialization defers RefreshPreview onto the window's dispatcher.
Imports System.ComponentModel
Imports App
Namespace VScodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Fills the six header/footer combo boxes, loads their text from the saved page layout and
    ''' only then attaches the change handlers, so loading does not write back into the settings.
    ''' Run once per window: the item lists are cleared on each call, but the sort descriptions are
    ''' added again each time. The handlers are detached before they are attached, so each runs once.
    ''' </summary>
    Private Sub InitializeHeaderFooter()
        Dim strProcedureName As String = ""

        Try
            ' This is the first step inside the Try, so if translation throws, none of the lists,
            ' texts or handlers below are set up.
            Call App.AddInGlobals.ActiveHandler.Translate(Me, cboHeaderLeft, cboHeaderCenter, cboHeaderRight, grpHeader, grpFooter, cboFooterLeft, cboFooterCenter, cboFooterRight, lblHeaderLeft, lblHeaderCenter, lblHeaderRight, _
                                  lblFooterLeft, lblFooterCenter, lblFooterRight)

            ' cboHeaderLeft is the master list. Its items are built here first, and the loop below
            ' copies them into the other five boxes, so all six must be filled in this order.
            With cboHeaderLeft
                .Items.Clear()
                Dim MenuItem As App.ListItem
                ' The property named here is also used as the DisplayMemberPath of the other five
                ' boxes and as the sort property below, so all of them must name the same property
                ' of ListItem.
                .DisplayMemberPath = App.StringTable.GetString(11721)
                ' Each ListItem pairs a text translated for the document with a second
                ' string-table entry. For most of these fifteen entries both parts use the same
                ' id, but the 39961, 40129 and 40218 entries take their second part from a
                ' different id.
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(16453)), App.StringTable.GetString(16453)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(16718)), App.StringTable.GetString(16718)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(39882)), App.StringTable.GetString(39882)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(39961)), App.StringTable.GetString(52221)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40305)), App.StringTable.GetString(40305)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(16844)), App.StringTable.GetString(16844)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40042)), App.StringTable.GetString(40042)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40129)), App.StringTable.GetString(52304)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40218)), App.StringTable.GetString(52395)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(17108)), App.StringTable.GetString(17108)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40384)), App.StringTable.GetString(40384)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40429)), App.StringTable.GetString(40429)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(16982)), App.StringTable.GetString(16982)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(40661)), App.StringTable.GetString(40661)))
                .Items.Add(New App.ListItem(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(16604)), App.StringTable.GetString(16604)))
                ' The other five boxes are emptied before the copy loop, so running this method
                ' again does not append a second set of entries.
                cboHeaderCenter.Items.Clear()
                cboHeaderRight.Items.Clear()
                cboFooterLeft.Items.Clear()
                cboFooterCenter.Items.Clear()
                cboFooterRight.Items.Clear()

                ' Every entry of the master list is added to each of the other five boxes in the
                ' same order, so after the loop each box holds the same fifteen entries. Setting
                ' DisplayMemberPath on every pass leaves it equal to the master box's path.
                For i As Integer = 0 To cboHeaderLeft.Items.Count - 1
                    MenuItem = CType(cboHeaderLeft.Items(i), App.ListItem)
                    cboHeaderCenter.DisplayMemberPath = App.StringTable.GetString(11721)
                    cboHeaderCenter.Items.Add(MenuItem)
                    cboHeaderRight.DisplayMemberPath = App.StringTable.GetString(11721)
                    cboHeaderRight.Items.Add(MenuItem)
                    cboFooterLeft.DisplayMemberPath = App.StringTable.GetString(11721)
                    cboFooterLeft.Items.Add(MenuItem)
                    cboFooterCenter.DisplayMemberPath = App.StringTable.GetString(11721)
                    cboFooterCenter.Items.Add(MenuItem)
                    cboFooterRight.DisplayMemberPath = App.StringTable.GetString(11721)
                    cboFooterRight.Items.Add(MenuItem)
                Next
                ' A single SortDescription is built and added to all six views. It is a structure,
                ' so each Add stores its own copy. Because the sort is ascending on the display
                ' property, the order in which the items were added above does not decide the
                ' order the user sees.
                Dim desc As New System.ComponentModel.SortDescription _
                                (App.StringTable.GetString(11721), ListSortDirection.Ascending)

                ' Sorting is applied after all items are added and sorts the view by the property
                ' named in DisplayMemberPath. Every item must expose that property.
                Me.cboHeaderLeft.Items.SortDescriptions.Add(desc)
                Me.cboHeaderCenter.Items.SortDescriptions.Add(desc)
                Me.cboHeaderRight.Items.SortDescriptions.Add(desc)
                Me.cboFooterLeft.Items.SortDescriptions.Add(desc)
                Me.cboFooterCenter.Items.SortDescriptions.Add(desc)
                Me.cboFooterRight.Items.SortDescriptions.Add(desc)
            End With

            ' The header and footer use different types. The header has RangeStart, RangeMiddle
            ' and RangeEnd, and the footer has Start, Middle and End. For both, the Left box takes
            ' Middle, the Center box takes Start and the Right box takes End, so changes to this
            ' mapping must be made to both halves together.
            Dim ReportPage As App.AddInGlobals.RangeSet = App.AddInGlobals.ActiveSink.HeaderFooter.Header

            cboHeaderLeft.Text = ReportPage.RangeMiddle.Text
            cboHeaderCenter.Text = ReportPage.RangeStart.Text
            cboHeaderRight.Text = ReportPage.RangeEnd.Text
            Dim FooterReportPage As App.AddInGlobals.PositionSet = App.AddInGlobals.ActiveSink.HeaderFooter.Footer
            cboFooterLeft.Text = FooterReportPage.Middle.Text
            cboFooterCenter.Text = FooterReportPage.Start.Text
            cboFooterRight.Text = FooterReportPage.End.Text
            ' SelectionChanged covers picking an entry from the drop-down. All three footer
            ' positions share the single handler FooterTextChanged.
            RemoveHandler cboFooterCenter.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboFooterCenter.SelectionChanged, AddressOf FooterTextChanged
            RemoveHandler cboFooterLeft.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboFooterLeft.SelectionChanged, AddressOf FooterTextChanged
            RemoveHandler cboFooterRight.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboFooterRight.SelectionChanged, AddressOf FooterTextChanged

            ' The three header positions likewise share HeaderTextChanged for list picks.
            RemoveHandler cboHeaderCenter.SelectionChanged, AddressOf HeaderTextChanged
            AddHandler cboHeaderCenter.SelectionChanged, AddressOf HeaderTextChanged
            RemoveHandler cboHeaderLeft.SelectionChanged, AddressOf HeaderTextChanged
            AddHandler cboHeaderLeft.SelectionChanged, AddressOf HeaderTextChanged
            RemoveHandler cboHeaderRight.SelectionChanged, AddressOf HeaderTextChanged
            AddHandler cboHeaderRight.SelectionChanged, AddressOf HeaderTextChanged

            ' TextChangedEvent is a routed event raised by the text box inside an editable
            ' ComboBox and bubbling up to it, so typed text reaches the same handlers as list
            ' picks. A new delegate built from the same method and instance compares equal to the
            ' one added earlier, which is what lets RemoveHandler find and drop it.
            cboHeaderLeft.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderLeft.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderCenter.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderCenter.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderRight.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderRight.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboFooterLeft.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterLeft.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterCenter.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterCenter.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterRight.RemoveHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterRight.AddHandler(System.Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New System.Windows.Controls.TextChangedEventHandler(AddressOf FooterTextChanged))

            cboHeaderLeft.Focus()
        Catch ex As Exception

            ' Every failure in the block above lands here. Because the handlers are attached near
            ' the end, an exception during translation or list setup leaves the six boxes with no
            ' change handlers.
            Call App.AddInGlobals.ShowMessage(ex, strProcedureName)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the header setup, this routine has no Try, so an exception from Translate or from
    ''' reading the settings goes to the caller. The saved value is put into the checkbox before the
    ''' handlers below are attached, so loading it does not pass through chkOutputTaskList_Changed
    ''' by way of them.
    ''' </summary>
    Private Sub InitializeTaskListOption()
        Call App.AddInGlobals.ActiveHandler.Translate(Me, chkOutputTaskList)
        chkOutputTaskList.IsChecked = App.AddInGlobals.ActiveSink.TaskList.Output
        RemoveHandler chkOutputTaskList.Checked, AddressOf chkOutputTaskList_Changed
        ' Checked and Unchecked share one handler, which reads IsChecked itself instead of
        ' depending on which event fired.
        AddHandler chkOutputTaskList.Checked, AddressOf chkOutputTaskList_Changed
        RemoveHandler chkOutputTaskList.Unchecked, AddressOf chkOutputTaskList_Changed
        AddHandler chkOutputTaskList.Unchecked, AddressOf chkOutputTaskList_Changed
        chkOutputTaskList.Focus()
    End Sub

    ''' <summary>
    ''' Stores the chosen entry's Code in TaskList.OutputAfter as a BorderStyle2. While IsPreviewing
    ''' is True the change is ignored, so the box can show a choice that the sink does not hold.
    ''' </summary>
    Private Sub cboTaskListOutputAfter_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim strProcedureName As String = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                ' A selected item that is not a LanguageItem throws here and goes to
                ' ShowMessage. With no selection the result is Nothing and the setting is left
                ' as it is.
                Dim selectedItem As LanguageItem =
                CType(DirectCast(sender, System.Windows.Controls.ComboBox).SelectedItem, LanguageItem)
                If selectedItem IsNot Nothing Then
                    App.AddInGlobals.ActiveSink.TaskList.OutputAfter = CType(selectedItem.Code, App.AddInGlobals.BorderStyle2)
                End If
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the output-after box, but Code is stored in TaskList.SortOrder as an
    ''' AnchorMode. A selection that is not a LanguageItem goes to ShowMessage, and no selection
    ''' leaves the setting unchanged.
    ''' </summary>
    Private Sub cboTaskListSortOrder_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim strProcedureName As String = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                Dim selectedItem As LanguageItem =
                CType(DirectCast(sender, System.Windows.Controls.ComboBox).SelectedItem, LanguageItem)
                If selectedItem IsNot Nothing Then
                    App.AddInGlobals.ActiveSink.TaskList.SortOrder = CType(selectedItem.Code, App.AddInGlobals.AnchorMode)
                End If
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' IsChecked is a nullable Boolean, and .Value throws if the box is ever in the indeterminate
    ''' state. The exception is passed to ShowMessage.
    ''' </summary>
    Private Sub chkOutputTaskList_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.TaskList.Output = chkOutputTaskList.IsChecked.Value
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)
            End Try
        End If
    End Sub
    Private Sub ApplyTaskListOutput(value As App.AddInGlobals.BorderStyle2)
    End Sub

    Private Sub ApplySortOrder(value As App.AddInGlobals.AnchorMode)
    End Sub
    ''' <summary>
    ''' Loads the four table-of-contents flags. This routine has no Try block, so errors reach the
    ''' caller.
    ''' </summary>
    Private Sub InitializeTocOptions()
        Call App.AddInGlobals.ActiveHandler.Translate(Me, chkOutputTOC, chkTocIncludeMethods, _
                                  chkTocIncludeProperties, chkTOCSortMethodsAndProperties)

        chkOutputTOC.IsChecked = App.AddInGlobals.ActiveSink.TableOfContents.Output
        Me.chkTocIncludeMethods.IsChecked = App.AddInGlobals.ActiveSink.TableOfContents.IncludeMethods
        Me.chkTocIncludeProperties.IsChecked = App.AddInGlobals.ActiveSink.TableOfContents.IncludeProperties
        Me.chkTOCSortMethodsAndProperties.IsChecked = App.AddInGlobals.ActiveSink.TableOfContents.SortMethodsAndProperties

        ' The three sub-options are enabled only when the saved Output flag is True. For example,
        ' a saved Output of False shows IncludeMethods with its saved check state but greyed out.
        ' chkOutputTOC_Changed applies the same rule later, so the two places must change
        ' together.
        chkTocIncludeMethods.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output
        Me.chkTocIncludeProperties.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output
        Me.chkTOCSortMethodsAndProperties.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output

        ' All four handlers are attached after the values are loaded, so the initial IsChecked
        ' assignments above do not reach them through these subscriptions.
        RemoveHandler chkOutputTOC.Checked, AddressOf chkOutputTOC_Changed
        AddHandler chkOutputTOC.Checked, AddressOf chkOutputTOC_Changed
        RemoveHandler chkOutputTOC.Unchecked, AddressOf chkOutputTOC_Changed
        AddHandler chkOutputTOC.Unchecked, AddressOf chkOutputTOC_Changed

        RemoveHandler chkTocIncludeMethods.Checked, AddressOf chkTOCIncludeMethods_Changed
        AddHandler chkTocIncludeMethods.Checked, AddressOf chkTOCIncludeMethods_Changed
        RemoveHandler chkTocIncludeMethods.Unchecked, AddressOf chkTOCIncludeMethods_Changed
        AddHandler chkTocIncludeMethods.Unchecked, AddressOf chkTOCIncludeMethods_Changed
        RemoveHandler chkTocIncludeProperties.Checked, AddressOf chkTOCIncludeProperties_Changed
        AddHandler chkTocIncludeProperties.Checked, AddressOf chkTOCIncludeProperties_Changed
        RemoveHandler chkTocIncludeProperties.Unchecked, AddressOf chkTOCIncludeProperties_Changed
        AddHandler chkTocIncludeProperties.Unchecked, AddressOf chkTOCIncludeProperties_Changed
        RemoveHandler chkTOCSortMethodsAndProperties.Checked, AddressOf chkTOCSortMethodsAndProperties_Changed
        AddHandler chkTOCSortMethodsAndProperties.Checked, AddressOf chkTOCSortMethodsAndProperties_Changed
        RemoveHandler chkTOCSortMethodsAndProperties.Unchecked, AddressOf chkTOCSortMethodsAndProperties_Changed
        AddHandler chkTOCSortMethodsAndProperties.Unchecked, AddressOf chkTOCSortMethodsAndProperties_Changed
        chkOutputTOC.Focus()
    End Sub

    ''' <summary>
    ''' The flag is written first and the enabled state is then read back from the sink, so the
    ''' three boxes follow whatever TableOfContents.Output holds after the assignment. Turning
    ''' Output off greys out the sub-options but does not clear their stored values. While
    ''' IsPreviewing is True neither the flag nor the enabled states change, so the checkbox can
    ''' show a state the dependent boxes do not reflect.
    ''' </summary>
    Private Sub chkOutputTOC_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.TableOfContents.Output = chkOutputTOC.IsChecked.Value
                chkTocIncludeMethods.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output
                chkTocIncludeProperties.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output
                chkTOCSortMethodsAndProperties.IsEnabled = App.AddInGlobals.ActiveSink.TableOfContents.Output
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each sub-option handler writes exactly one flag and leaves the enabled states alone. Only
    ''' chkOutputTOC_Changed manages those.
    ''' </summary>
    Private Sub chkTOCIncludeMethods_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.TableOfContents.IncludeMethods = chkTocIncludeMethods.IsChecked.Value
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)

            End Try
        End If
    End Sub
    Private Sub chkTOCIncludeProperties_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.TableOfContents.IncludeProperties = chkTocIncludeProperties.IsChecked.Value
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)
            End Try
        End If
    End Sub

    Private Sub chkTOCSortMethodsAndProperties_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.TableOfContents.SortMethodsAndProperties = chkTOCSortMethodsAndProperties.IsChecked.Value
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)

            End Try
        End If

    End Sub

#Region " WaterMark Combobox Handlers "

    ''' <summary>
    ''' Unlike the other handlers, this one does not check IsPreviewing, so a file chosen during a
    ''' preview is written to the sink at once. A log entry is written before the dialog opens.
    ''' </summary>
    Private Sub btnBrowseWatermark_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strMessage As String = ""
        Dim strProcedureName = App.StringTable.GetString(52482)
        Try
            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12689), strProcedureName, "")
            Dim myOpenFileDialog As New System.Windows.Forms.OpenFileDialog
            myOpenFileDialog.ReadOnlyChecked = True
            myOpenFileDialog.Filter = App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(52531))
            ' FilterIndex is one-based, so 2 preselects the second description and pattern pair of
            ' the translated filter string. That choice assumes the filter supplies at least two
            ' pairs.
            myOpenFileDialog.FilterIndex = 2
            myOpenFileDialog.Title = App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.DocumentIdentifier, App.StringTable.GetString(52572))
            myOpenFileDialog.FileName = ""
            ' RestoreDirectory puts the process's current directory back when the dialog closes,
            ' so browsing here does not change it for other file access.
            myOpenFileDialog.RestoreDirectory = True

            ' Only an OK result updates anything. Both the sink and the text box get the same full
            ' path. Cancel leaves both as they were.
            If myOpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                App.AddInGlobals.ActiveSink.Watermark.Filename = myOpenFileDialog.FileName
                txtWatermarkFilename.Text = myOpenFileDialog.FileName
            End If
        Catch ex As Exception
            App.AddInGlobals.ShowMessage(ex, strMessage)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same write-then-read-back pattern as chkOutputTOC_Changed. Output controls the
    ''' label, the filename box and the browse button, and turning it off keeps the stored filename.
    ''' </summary>
    Private Sub chkOutputWatermark_Changed(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim strProcedureName As String = ""
        If Not App.AddInGlobals.IsPreviewing Then
            Try
                App.AddInGlobals.ActiveSink.Watermark.Output = chkOutputWatermark.IsChecked.Value
                lblWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
                txtWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
                btnBrowseWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
            Catch ex As Exception
                App.AddInGlobals.ShowMessage(ex, strProcedureName)

            End Try
        End If
    End Sub
    ''' <summary>
    ''' The saved filename, check state and the three enabled states are all loaded before the
    ''' handlers below are attached. Like the other Initialize routines except the header one, this
    ''' has no Try.
    ''' </summary>
    Private Sub InitializeWatermarkOptions()
        Call App.AddInGlobals.ActiveHandler.Translate(Me, chkOutputWatermark, lblWatermarkFilename)
        lblWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
        txtWatermarkFilename.Text = App.AddInGlobals.ActiveSink.Watermark.Filename
        chkOutputWatermark.IsChecked = App.AddInGlobals.ActiveSink.Watermark.Output
        txtWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
        btnBrowseWatermarkFilename.IsEnabled = App.AddInGlobals.ActiveSink.Watermark.Output
        RemoveHandler chkOutputWatermark.Checked, AddressOf chkOutputWatermark_Changed
        AddHandler chkOutputWatermark.Checked, AddressOf chkOutputWatermark_Changed
        RemoveHandler chkOutputWatermark.Unchecked, AddressOf chkOutputWatermark_Changed
        AddHandler chkOutputWatermark.Unchecked, AddressOf chkOutputWatermark_Changed
        ' Removing before adding keeps one Click subscription, so calling this routine again does
        ' not make a single click open the dialog twice.
        RemoveHandler btnBrowseWatermarkFilename.Click, AddressOf btnBrowseWatermark_Click
        AddHandler btnBrowseWatermarkFilename.Click, AddressOf btnBrowseWatermark_Click
        chkOutputWatermark.Focus()
    End Sub

#End Region

    ''' <summary>
    ''' BeginInvoke returns at once and queues RefreshPreview on this window's dispatcher. It runs
    ''' only after the current dispatcher work, such as the rest of window setup, has finished. The
    ''' returned operation is not kept or awaited.
    ''' </summary>
    Public Sub QueueInitialization()
        Dispatcher.BeginInvoke(New App.UpdateCallback(AddressOf RefreshPreview))
    End Sub

    ''' <summary>
    ''' Builds a WinForms preview control, keeps it in m_S1PrintPreviewControl and shows it in
    ''' grdPrintPreview through a WindowsFormsHost, which lets a WinForms control sit in a WPF
    ''' panel. Each call creates a new control and host, adds another child to the grid and points
    ''' the field at the newest control.
    ''' </summary>
    Private Sub CreatePrintPreviewHost()
        Dim WindowsFormHost As New System.Windows.Forms.Integration.WindowsFormsHost
        m_S1PrintPreviewControl = New BelveNex.PrintPreview.S1PrintPreviewControl
        ' Printing and saving are switched off inside the preview control itself. Document,
        ' PrintDocument and S1MultiDocument are all set to Nothing, so the control starts with
        ' nothing to show until a document is assigned to it.
        m_S1PrintPreviewControl.AllowPrint = False
        m_S1PrintPreviewControl.AllowSave = False
        m_S1PrintPreviewControl.BorderStyle = System.Windows.Forms.BorderStyle.None
        m_S1PrintPreviewControl.ColorMode = False
        m_S1PrintPreviewControl.Document = Nothing
        m_S1PrintPreviewControl.ExportDirectory = Nothing
        m_S1PrintPreviewControl.ExportFileName = Nothing
        m_S1PrintPreviewControl.Landscape = False
        m_S1PrintPreviewControl.Name = App.StringTable.GetString(12034)
        m_S1PrintPreviewControl.NavigationPanel = True
        m_S1PrintPreviewControl.PaperKind = System.Drawing.Printing.PaperKind.Custom
        m_S1PrintPreviewControl.PrintDocument = Nothing
        m_S1PrintPreviewControl.S1MultiDocument = Nothing
        m_S1PrintPreviewControl.ShowToolBars = True
        m_S1PrintPreviewControl.ZoomFactor = 0.31678358!
        ' ZoomMode and AvailablePreviewActions are given as numeric values cast to the preview
        ' library's enum types. Any change should be made in terms of those enum members.
        m_S1PrintPreviewControl.ZoomMode = CType(3, C1.Win.C1Preview.ZoomModeEnum)
        m_S1PrintPreviewControl.AvailablePreviewActions = CType(40894496L, C1.Win.C1Preview.C1PreviewActionFlags)
        m_S1PrintPreviewControl.ShowNavigationPanel = False
        m_S1PrintPreviewControl.ShowPrintableArea = False
        m_S1PrintPreviewControl.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        ' The control becomes the host's child before the host is added to grdPrintPreview.
        WindowsFormHost.Child = m_S1PrintPreviewControl
        grdPrintPreview.Children.Add(WindowsFormHost)
    End Sub

End Class
End Namespace
