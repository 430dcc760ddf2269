' Drives the page-layout part of the print options window: paper size, orientation, four margin
' boxes with a unit selector, and header and footer text. InitializePageLayout fills the controls
' from ActiveSink.PageSetup and clamps stored margins to the box ranges. Only after that does it
' attach the change handlers. The paper, orientation, margin and unit handlers write the new value
' back into ActiveSink and call QueueInitialization. The shared IsPreviewing flag makes them
' ignore events while it is set. The margin boxes pair with Margins fields as Top to Default,
' Bottom to Minimum, Left to Maximum and Right to Step.
Imports System.Drawing.Printing
Imports App
Imports App.AddInGlobals

Namespace VScodePrint
Partial Class PrintOptionsWindow
    Inherits System.Windows.Window

    Private Sub InitializePageLayout()
        Dim sSource As String = ""
        Try
            ' Localizes the label and radio-button captions before any list is filled.
            ActiveHandler.Translate(Me, lblPaperSize, lblOrientation, rbtnPageOrientationPortrait,
                        rbtnPageOrientationLandscape, lblUnits)
            ' The paper list must be loaded before SelectPaperKind runs, because selection
            ' searches the combo items.
            LoadPaperSizes()
            SelectPaperKind(ActiveSink.PageSetup.PaperKind)
            If ActiveSink.PageSetup.Orientation = EnabledKind.Landscape Then
                rbtnPageOrientationLandscape.IsChecked = True
            Else
                rbtnPageOrientationPortrait.IsChecked = True
            End If
            ' All four boxes start with the same range of 0 to 20, a 0.01 step and two decimals.
            ' The 0.5 set here is only a starting value; the stored margins overwrite it below
            ' when they fit the range.
            With txtMarginTop
                .DecimalPlaces = 2
                .Minimum = 0
                .Maximum = 20
                .Increment = 0.01
                .Value = 0.5
            End With
            With txtMarginBottom
                .DecimalPlaces = 2
                .Minimum = 0
                .Maximum = 20
                .Increment = 0.01
                .Value = 0.5
            End With
            With txtMarginLeft
                .DecimalPlaces = 2
                .Minimum = 0
                .Maximum = 20
                .Increment = 0.01
                .Value = 0.5
            End With
            With txtMarginRight
                .DecimalPlaces = 2
                .Minimum = 0
                .Maximum = 20
                .Increment = 0.01
                .Value = 0.5
            End With
            With cboMarginUnits
                .Items.Clear()
                ' The translation keys are set before the two unit captions are translated. Each
                ' item pairs translated display text with a code string, and that code is what
                ' Margins.Label is compared against.
                SetIniTranslationKeys()
                .Items.Add(New LanguageItem(ActiveHandler.Translate(StringTable.GetString(52099)), StringTable.GetString(17472)))
                .Items.Add(New LanguageItem(ActiveHandler.Translate(StringTable.GetString(52112)), StringTable.GetString(17436)))
                .SelectedIndex = 0
            End With
            ' Runs after the unit items exist, so a saved label can be matched; an unmatched label
            ' falls back to the first item.
            SelectMarginUnit(ActiveSink.PageSetup.Margins.Label)
            With ActiveSink.PageSetup.Margins
                ' The upper bound is exclusive for Default, Minimum and Maximum but inclusive for
                ' Step. For example, a stored Default of 20 fails this test and is reset to 0 in
                ' both the box and Margins, while a Step of 20 is kept.
                If (.[Default] >= txtMarginTop.Minimum) And (.[Default] < txtMarginTop.Maximum) Then
                    txtMarginTop.Value = .[Default]
                Else
                    .[Default] = txtMarginTop.Minimum
                    txtMarginTop.Value = .[Default]
                End If
                If (.Minimum >= txtMarginBottom.Minimum) And (.Minimum < txtMarginBottom.Maximum) Then
                    txtMarginBottom.Value = .Minimum
                Else
                    .Minimum = txtMarginBottom.Minimum
                    txtMarginBottom.Value = .Minimum
                End If
                If (.Maximum >= txtMarginLeft.Minimum) And (.Maximum < txtMarginLeft.Maximum) Then
                    txtMarginLeft.Value = .Maximum
                Else
                    .Maximum = txtMarginLeft.Minimum
                    txtMarginLeft.Value = .Maximum
                End If
                If (.[Step] >= txtMarginRight.Minimum) And (.[Step] <= txtMarginRight.Maximum) Then
                    txtMarginRight.Value = .[Step]
                Else
                    .[Step] = txtMarginRight.Minimum
                    txtMarginRight.Value = .[Step]
                End If
            End With
            'Update by pass focus at init
            txtMarginTop.Value += 0.1D
            ' Each box ends at its original value after the +0.1/-0.1 pair; for example, 0.5 goes
            ' to 0.6 and back to 0.5. The handlers are attached only further down, so these
            ' changes do not reach OnMargin*Changed on the first run.
            txtMarginTop.Value -= 0.1D
            txtMarginBottom.Value += 0.1D
            txtMarginBottom.Value -= 0.1D
            txtMarginLeft.Value += 0.1D
            txtMarginLeft.Value -= 0.1D
            txtMarginRight.Value += 0.1D
            txtMarginRight.Value -= 0.1D

            ' Rechecks the stored margins against the box limits, now with inclusive bounds on
            ' every side.
            ValidateMargins()
            ' Removing before adding leaves exactly one subscription per event, even when this
            ' method runs more than once for the same window.
            RemoveHandler cboPaperSizes.SelectionChanged, AddressOf cboPaperSizes_SelectionChanged
            AddHandler cboPaperSizes.SelectionChanged, AddressOf cboPaperSizes_SelectionChanged
            RemoveHandler txtMarginLeft.ValueChanged, AddressOf OnMarginLeftChanged
            AddHandler txtMarginLeft.ValueChanged, AddressOf OnMarginLeftChanged
            RemoveHandler txtMarginRight.ValueChanged, AddressOf OnMarginRightChanged
            AddHandler txtMarginRight.ValueChanged, AddressOf OnMarginRightChanged
            RemoveHandler txtMarginTop.ValueChanged, AddressOf OnMarginTopChanged
            AddHandler txtMarginTop.ValueChanged, AddressOf OnMarginTopChanged
            RemoveHandler txtMarginBottom.ValueChanged, AddressOf OnMarginBottomChanged
            AddHandler txtMarginBottom.ValueChanged, AddressOf OnMarginBottomChanged
            RemoveHandler cboMarginUnits.SelectionChanged, AddressOf cboMarginUnits_ValuesChanged
            AddHandler cboMarginUnits.SelectionChanged, AddressOf cboMarginUnits_ValuesChanged
            RemoveHandler rbtnPageOrientationLandscape.Checked, AddressOf OrientationChanged
            AddHandler rbtnPageOrientationLandscape.Checked, AddressOf OrientationChanged
            RemoveHandler rbtnPageOrientationPortrait.Checked, AddressOf OrientationChanged
            AddHandler rbtnPageOrientationPortrait.Checked, AddressOf OrientationChanged
            ' Puts keyboard focus on the paper list once setup has finished.
            cboPaperSizes.Focus()

        Catch ex As Exception
            ShowMessage(ex, sSource)
        End Try
    End Sub


    ''' <summary>
    ''' Finds the unit item whose Code equals units by linear search. When nothing matches, the VB
    ''' For loop leaves i equal to Count, which is then reset to 0. For example, with two items and
    ''' no match, i ends at 2 and then becomes 0. With no items, nothing is selected.
    ''' </summary>
    Private Sub SelectMarginUnit(ByVal units As String)
        Dim i As Integer
        Dim lastIndex As Integer = cboMarginUnits.Items.Count - 1
        Dim comboItem As LanguageItem
        For i = 0 To lastIndex
            comboItem = cboMarginUnits.Items(i)
            If comboItem.Code = units Then
                Exit For
            End If
        Next
        If i = cboMarginUnits.Items.Count Then
            i = 0
        End If
        If cboMarginUnits.Items.Count > 0 Then
            cboMarginUnits.SelectedIndex = i
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the paper combo from the current output device and clears
    ''' ActiveSink.PaperSizeCache. Each entry's Code holds the RawKind, which SelectPaperKind and
    ''' cboPaperSizes_SelectionChanged later rely on.
    ''' </summary>
    Private Sub LoadPaperSizes()
        GetPaperSizes(ActiveSink.PrinterSetup.OutputDevice)
        cboPaperSizes.Items.Clear()
        ActiveSink.PaperSizeCache.Clear()
        Dim paper As PaperSize
        For Each paper In GetPaperSizes(ActiveSink.PrinterSetup.OutputDevice)
            Try
                ' A failure to add one paper size is swallowed, so the rest of the list still
                ' loads.
                cboPaperSizes.Items.Add(New LanguageItem(paper.PaperName, paper.RawKind))
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns the paper sizes of the named printer, keyed by RawKind as a string. An invalid
    ''' printer name gives an empty collection. Sizes whose Kind is not a defined PaperKind member
    ''' are left out, and a repeated RawKind is added only once, which also avoids a duplicate-key
    ''' error from Collection.Add.
    ''' </summary>
    Private Function GetPaperSizes(ByVal aPrinterName As String) As Collection
        Dim sizes As New Collection

        Dim pr As New PrintDocument
        Dim settings As New PrinterSettings
        settings.PrinterName = aPrinterName
        Dim size As PaperSize
        If settings.IsValid Then
            For Each size In settings.PaperSizes
                If [Enum].IsDefined(size.Kind.GetType(), size.Kind) Then
                    If Not sizes.Contains(size.RawKind) Then
                        sizes.Add(size, CStr(size.RawKind), Nothing, Nothing)
                    End If
                End If
            Next
        End If
        ' The PrintDocument is only disposed and never read; the sizes come from the
        ' PrinterSettings alone.
        pr.Dispose()
        settings = Nothing
        Return sizes
    End Function

    ''' <summary>
    ''' Same search-and-fallback pattern as SelectMarginUnit. Each item's Code is converted with
    ''' CDbl and compared with the numeric value of the PaperKind, so a kind missing from the list
    ''' selects the first paper.
    ''' </summary>
    Private Sub SelectPaperKind(ByVal PaperKind As PaperKind)
        Dim i As Integer
        Dim lastIndex As Integer = cboPaperSizes.Items.Count - 1
        Dim comboItem As LanguageItem
        For i = 0 To lastIndex
            comboItem = cboPaperSizes.Items(i)
            If CDbl(comboItem.Code) = PaperKind Then
                Exit For
            End If
        Next
        If i = cboPaperSizes.Items.Count Then
            i = 0
        End If
        If cboPaperSizes.Items.Count > 0 Then
            cboPaperSizes.SelectedIndex = i
        End If
    End Sub

    ''' <summary>
    ''' Rescales the four box values when the unit changes, choosing the branch by the new
    ''' Margins.Label. It then copies the results into Margins. Any conversion that throws sets that
    ''' box to its minimum instead.
    ''' </summary>
    Private Sub ConvertMarginUnits()
        Dim sSource As String = ""
        Try
            Logger.WriteEntry(StringTable.GetString(12689), StringTable.GetString(52135), "")
            With ActiveSink.PageSetup.Margins
                Select Case .Label
                    Case StringTable.GetString(17472)
                        ' In this branch each value is multiplied by 0.394, for example 5 becomes
                        ' 1.97. The box maxima are lowered to 5 only after the values are
                        ' converted.
                        Try
                            txtMarginTop.Value = CDec(Convert.ToDouble(txtMarginTop.Value) * 0.394)
                        Catch ex As Exception
                            txtMarginTop.Value = txtMarginTop.Minimum
                        End Try
                        Try
                            txtMarginBottom.Value = CDec(Convert.ToDouble(txtMarginBottom.Value) * 0.394)
                        Catch ex As Exception
                            txtMarginBottom.Value = txtMarginBottom.Minimum
                        End Try
                        Try
                            txtMarginLeft.Value = CDec(Convert.ToDouble(txtMarginLeft.Value) * 0.394)
                        Catch ex As Exception
                            txtMarginLeft.Value = txtMarginLeft.Minimum
                        End Try
                        Try
                            txtMarginRight.Value = CDec(Convert.ToDouble(txtMarginRight.Value) * 0.394)
                        Catch ex As Exception
                            txtMarginRight.Value = txtMarginRight.Minimum
                        End Try
                        txtMarginTop.Maximum = 5
                        txtMarginBottom.Maximum = 5
                        txtMarginLeft.Maximum = 5
                        txtMarginRight.Maximum = 5
                    Case StringTable.GetString(17436)
                        ' In this branch the maxima are raised to 12.7 before the values are
                        ' multiplied by 2.54. That order lets a value of 5 become 12.7 without
                        ' being limited by the old maximum of 5.
                        txtMarginTop.Maximum = 12.7D
                        txtMarginBottom.Maximum = 12.7D
                        txtMarginLeft.Maximum = 12.7D
                        txtMarginRight.Maximum = 12.7D
                        Try
                            txtMarginTop.Value = CDec(Convert.ToDouble(txtMarginTop.Value) * 2.54)
                        Catch ex As Exception
                            txtMarginTop.Value = txtMarginTop.Minimum
                        End Try
                        Try
                            txtMarginBottom.Value = CDec(Convert.ToDouble(txtMarginBottom.Value) * 2.54)
                        Catch ex As Exception
                            txtMarginBottom.Value = txtMarginBottom.Minimum
                        End Try
                        Try
                            txtMarginLeft.Value = CDec(Convert.ToDouble(txtMarginLeft.Value) * 2.54)
                        Catch ex As Exception
                            txtMarginLeft.Value = txtMarginLeft.Minimum
                        End Try
                        Try
                            txtMarginRight.Value = CDec(Convert.ToDouble(txtMarginRight.Value) * 2.54)
                        Catch ex As Exception
                            txtMarginRight.Value = txtMarginRight.Minimum
                        End Try
                End Select
                ' Stores the converted box values using the same pairing as InitializePageLayout.
                .[Default] = txtMarginTop.Value
                .Minimum = txtMarginBottom.Value
                .Maximum = txtMarginLeft.Value
                .[Step] = txtMarginRight.Value
            End With
        Catch ex As Exception
            ShowMessage(ex, sSource)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any stored margin outside its box's inclusive range with a default. The default is
    ''' 2 when the label equals the second unit code, otherwise 0.5. For example, a Step of 25 with
    ''' the first unit becomes 0.5.
    ''' </summary>
    Private Sub ValidateMargins()
        With ActiveSink.PageSetup.Margins
            If (.[Default] < txtMarginTop.Minimum) Or (.[Default] > txtMarginTop.Maximum) Then
                .[Default] = IIf(ActiveSink.PageSetup.Margins.Label = StringTable.GetString(17436), 2, 0.5)
            End If
            If (.Minimum < txtMarginBottom.Minimum) Or (.Minimum > txtMarginBottom.Maximum) Then
                .Minimum = IIf(.Label = StringTable.GetString(17436), 2, 0.5)
            End If
            If (.Maximum < txtMarginLeft.Minimum) Or (ActiveSink.PageSetup.Margins.Maximum > txtMarginLeft.Maximum) Then
                .Maximum = IIf(ActiveSink.PageSetup.Margins.Label = StringTable.GetString(17436), 2, 0.5)
            End If
            If (.[Step] < txtMarginRight.Minimum) Or (.[Step] > txtMarginRight.Maximum) Then
                .[Step] = IIf(.Label = StringTable.GetString(17436), 2, 0.5)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler. The IsChecked test means only the newly checked
    ''' button updates Orientation and queues a refresh. Unlike the margin handlers, it does not
    ''' raise IsPreviewing itself.
    ''' </summary>
    Private Sub OrientationChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPreviewing Then
            If sender Is rbtnPageOrientationPortrait Then
                If rbtnPageOrientationPortrait.IsChecked Then
                    ActiveSink.PageSetup.Orientation = EnabledKind.Portrait
                    QueueInitialization()
                End If
            ElseIf sender Is rbtnPageOrientationLandscape Then
                If rbtnPageOrientationLandscape.IsChecked Then
                    ActiveSink.PageSetup.Orientation = EnabledKind.Landscape
                    QueueInitialization()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' IsPreviewing is raised while PaperKind is written and the refresh is queued. Selection
    ''' events raised during that time are therefore ignored. The item's Code is the RawKind stored
    ''' by LoadPaperSizes.
    ''' </summary>
    Private Sub cboPaperSizes_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim sSource As String = ""
        If Not IsPreviewing Then
            Try
                Dim comboItem As LanguageItem = cboPaperSizes.SelectedItem
                IsPreviewing = True
                ActiveSink.PageSetup.PaperKind = comboItem.Code
                QueueInitialization()
                IsPreviewing = False
            Catch ex As Exception
                ShowMessage(ex, sSource)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The bottom box writes Margins.Minimum. A refresh is queued only when the value actually
    ''' differs, and IsPreviewing blocks nested margin events while it is written.
    ''' </summary>
    Private Sub OnMarginBottomChanged(ByVal aValue As Decimal)
        If Not IsPreviewing Then
            IsPreviewing = True
            If ActiveSink.PageSetup.Margins.Minimum <> aValue Then
                ActiveSink.PageSetup.Margins.Minimum = aValue
                QueueInitialization()
            End If
            IsPreviewing = False
        End If

    End Sub

    ''' <summary>
    ''' The left box writes Margins.Maximum, with the same compare-then-queue rule and IsPreviewing
    ''' guard as the other margin handlers.
    ''' </summary>
    Private Sub OnMarginLeftChanged(ByVal aValue As Decimal)
        If Not IsPreviewing Then
            With ActiveSink.PageSetup.Margins
                IsPreviewing = True
                If .Maximum <> aValue Then
                    ActiveSink.PageSetup.Margins.Maximum = aValue
                    QueueInitialization()
                End If
                IsPreviewing = False
            End With
        End If
    End Sub

    ''' <summary>
    ''' The right box writes Margins.Step, with the same compare-then-queue rule and IsPreviewing
    ''' guard.
    ''' </summary>
    Private Sub OnMarginRightChanged(ByVal aValue As Decimal)
        If Not IsPreviewing Then
            With ActiveSink.PageSetup.Margins
                IsPreviewing = True
                If .[Step] <> aValue Then
                    ActiveSink.PageSetup.Margins.[Step] = aValue
                    QueueInitialization()
                End If
                IsPreviewing = False

            End With
        End If

    End Sub

    ''' <summary>
    ''' The top box writes Margins.Default, with the same compare-then-queue rule and IsPreviewing
    ''' guard.
    ''' </summary>
    Private Sub OnMarginTopChanged(ByVal aValue As Decimal)
        If Not IsPreviewing Then
            With ActiveSink.PageSetup.Margins
                IsPreviewing = True
                If .[Default] <> aValue Then
                    ActiveSink.PageSetup.Margins.[Default] = aValue
                    QueueInitialization()
                End If
                IsPreviewing = False

            End With
        End If
    End Sub

    ''' <summary>
    ''' The label must be stored before ConvertMarginUnits runs, because that method picks its
    ''' branch from Margins.Label. The preview refresh is queued after the boxes have been rescaled.
    ''' </summary>
    Private Sub cboMarginUnits_ValuesChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPreviewing Then
            Dim comboItem As LanguageItem = cboMarginUnits.SelectedItem
            ActiveSink.PageSetup.Margins.Label = comboItem.Code
            ConvertMarginUnits()
            QueueInitialization()
        End If
    End Sub

    ''' <summary>
    ''' Copies the chosen footer text into ActiveSink. The combos map to footer parts as Left to
    ''' Middle, Center to Start and Right to End. Text typed without a selected item is stored with
    ''' the ID from string 52172; a selected item supplies both its Text and its ID. No refresh is
    ''' queued here.
    ''' </summary>
    Private Sub FooterTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPreviewing Then
            With ActiveSink.HeaderFooter.Footer
                Dim comboItem As ListItem
                If sender Is cboFooterLeft Then
                    comboItem = cboFooterLeft.SelectedItem
                    If comboItem Is Nothing Then
                        ' With no selected item, the combo's typed text is read through late
                        ' binding on sender.
                        .Middle.Text = sender.Text
                        .Middle.ID = StringTable.GetString(52172)
                    Else
                        .Middle.Text = comboItem.Text
                        .Middle.ID = comboItem.ID
                    End If
                ElseIf sender Is cboFooterCenter Then
                    comboItem = cboFooterCenter.SelectedItem
                    If comboItem Is Nothing Then
                        .Start.Text = sender.Text
                        .Start.ID = StringTable.GetString(52172)
                    Else
                        .Start.Text = comboItem.Text
                        .Start.ID = comboItem.ID
                    End If
                ElseIf sender Is cboFooterRight Then
                    comboItem = cboFooterRight.SelectedItem
                    If comboItem Is Nothing Then
                        .[End].Text = sender.Text
                        .[End].ID = StringTable.GetString(52172)
                    Else
                        .[End].Text = comboItem.Text
                        .[End].ID = comboItem.ID
                    End If
                End If

            End With
        End If
    End Sub
    ''' <summary>
    ''' Header counterpart of FooterTextChanged, with the same typed-text fallback. The combos map
    ''' as Left to RangeMiddle, Center to RangeStart and Right to RangeEnd, and no refresh is
    ''' queued.
    ''' </summary>
    Private Sub HeaderTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not IsPreviewing Then
            With ActiveSink.HeaderFooter.Header
                Dim comboItem As ListItem
                If sender Is cboHeaderLeft Then
                    comboItem = cboHeaderLeft.SelectedItem
                    If comboItem Is Nothing Then
                        .RangeMiddle.Text = sender.Text
                        .RangeMiddle.ID = StringTable.GetString(52172)
                    Else
                        .RangeMiddle.Text = comboItem.Text
                        .RangeMiddle.ID = comboItem.ID
                    End If
                ElseIf sender Is cboHeaderCenter Then
                    comboItem = cboHeaderCenter.SelectedItem
                    If comboItem Is Nothing Then
                        .RangeStart.Text = sender.Text
                        .RangeStart.ID = StringTable.GetString(52172)
                    Else
                        .RangeStart.Text = comboItem.Text
                        .RangeStart.ID = comboItem.ID
                    End If
                ElseIf sender Is cboHeaderRight Then
                    comboItem = cboHeaderRight.SelectedItem
                    If comboItem Is Nothing Then
                        .RangeEnd.Text = sender.Text
                        .RangeEnd.ID = StringTable.GetString(52172)
                    Else
                        .RangeEnd.Text = comboItem.Text
                        .RangeEnd.ID = comboItem.ID
                    End If
                End If
            End With

        End If
    End Sub


End Class
End Namespace
