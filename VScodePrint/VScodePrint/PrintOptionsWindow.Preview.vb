Imports EnvDTE
Imports App
Imports System.Windows

Namespace VScodePrint
Partial Friend Class PrintOptionsWindow

    Inherits System.Windows.Window
    ''' <summary>
    ''' Rebuilds the sample preview from the item picked in cboPreviewLanguage. It chooses a
    ''' FontWeight value, fills _sampleLines with that language's sample source read from
    ''' StringTable, and fills _elementInfos with start and end lines through AddElementInfos. It
    ''' then passes the value and both lists to CodePrintJob.RenderSample, and the result becomes
    ''' the preview control's PrintDocument. Errors raised during the rebuild are reported through
    ''' AddInGlobals.ShowMessage and are not thrown to the caller.
    ''' </summary>
    Friend Sub RefreshPreview(Optional bShowDuringCoding As Boolean = False, Optional eCodeToPreview As App.PrintState.FontWeight = App.PrintState.FontWeight.LANG_HTML)
        Dim sOptionName As String = ""
        ' If no language item is selected, the value stays LANG_BASIC and that sample is previewed.
        Dim eCodePreview As App.PrintState.FontWeight = App.PrintState.FontWeight.LANG_BASIC
        ' Stays Nothing when the combo box has no selection, because CType of Nothing to a class
        ' gives Nothing without throwing.
        Dim oCodeToPreview As LanguageItem = Nothing
        ' A new CodePrintJob is created on every call, even one the guard then skips. It is used
        ' only for the RenderSample call below.
        Dim oPreviewDoc As New App.CodePrintJob

        ' This runs before the guard check, so every call swaps in a fresh empty list, including a
        ' call that the guard then skips.
        _elementInfos = New SortedList
        ' The guard flag is set for the whole rebuild and reset in Finally, so a call that arrives
        ' while a rebuild is running returns without doing anything.
        If Not _isRefreshing Then

            _isRefreshing = True

            'Figure out which language we plan to show...
            Try
                ' A selected item of another type makes CType throw InvalidCastException. The
                ' empty Catch swallows it and leaves oCodeToPreview as Nothing, so the LANG_BASIC
                ' default is used.
                oCodeToPreview = CType(cboPreviewLanguage.SelectedItem, LanguageItem)
            Catch ex As Exception
            End Try

            ' Code is passed through CInt and then cast to the enum, so a Code of "5" picks the
            ' FontWeight member whose value is 5. This conversion sits outside both Try blocks, so
            ' a Code that CInt cannot convert throws to the caller.
            If oCodeToPreview IsNot Nothing Then
                ' The Code value of the selected item chooses both the sample line list below and
                ' the element set passed to AddElementInfos.
                eCodePreview = CType(CInt(oCodeToPreview.Code), App.PrintState.FontWeight)
            End If

            ' Everything from hiding the control to assigning PrintDocument is inside this Try. A
            ' failure in any StringTable lookup, in AddElementInfos or in RenderSample therefore
            ' goes to the Catch below.
            Try
                ' The control is hidden while it is being reconfigured. It is shown again only
                ' after PrintDocument is assigned, so after an exception it stays hidden.
                m_S1PrintPreviewControl.Visible = False
                With m_S1PrintPreviewControl
                    ' This is a bit mask of C1PreviewActionFlags that sets which preview actions
                    ' stay available.
                    .AvailablePreviewActions = CType(40894496L, C1.Win.C1Preview.C1PreviewActionFlags)
                    ' The navigation panel and the printable-area outline are turned off, so the
                    ' control shows only the rendered sample page.
                    .ShowNavigationPanel = False
                    .ShowPrintableArea = False
                    ' The control is not re-enabled in this method, so the preview stays
                    ' non-interactive.
                    m_S1PrintPreviewControl.Enabled = False
                    ' With Custom zoom the control does not fit the page to the window. No zoom
                    ' factor is set here, so the control keeps the factor it already has.
                    .ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom
                    ' The list is cleared before refilling. Without this, the previous language's
                    ' sample lines would be appended to the new ones. A value with no branch below
                    ' leaves the list empty.
                    _sampleLines.Clear()
                    ' Each branch adds the sample source lines in print order, and "" entries are
                    ' blank lines. Collection.Add takes no key here, so repeated lines such as
                    ' GetString(3140) are kept as separate entries.
                    If eCodePreview = App.PrintState.FontWeight.LANG_BASIC Then
                        ' 22 entries, three of them blank. This is also the sample shown when
                        ' nothing usable is selected, because eCodePreview starts as LANG_BASIC.
                        With _sampleLines
                            .Add(App.StringTable.GetString(52623))
                            .Add(App.StringTable.GetString(52656))
                            .Add(App.StringTable.GetString(52703))
                            .Add("")
                            .Add(App.StringTable.GetString(52762))
                            .Add(App.StringTable.GetString(2844))
                            .Add(App.StringTable.GetString(52857))
                            .Add(App.StringTable.GetString(52884))
                            .Add(App.StringTable.GetString(52927))
                            .Add(App.StringTable.GetString(52990))
                            .Add(App.StringTable.GetString(53007))
                            .Add(App.StringTable.GetString(53050))
                            .Add("")
                            .Add(App.StringTable.GetString(53133))
                            .Add(App.StringTable.GetString(53194))
                            .Add(App.StringTable.GetString(53279))
                            .Add(App.StringTable.GetString(53302))
                            .Add(App.StringTable.GetString(53393))
                            .Add(App.StringTable.GetString(53488))
                            .Add(App.StringTable.GetString(53521))
                            .Add("")
                            .Add(App.StringTable.GetString(53544))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_JAVASCRIPT Then
                        ' 18 entries with one blank at position 11.
                        With _sampleLines
                            .Add(App.StringTable.GetString(53571))
                            .Add(App.StringTable.GetString(3137))
                            .Add(App.StringTable.GetString(53636))
                            .Add(App.StringTable.GetString(2850))
                            .Add(App.StringTable.GetString(53687))
                            .Add(App.StringTable.GetString(53766))
                            .Add(App.StringTable.GetString(53791))
                            .Add(App.StringTable.GetString(53880))
                            .Add(App.StringTable.GetString(53905))
                            .Add(App.StringTable.GetString(53950))
                            .Add("")
                            .Add(App.StringTable.GetString(53997))
                            .Add(App.StringTable.GetString(54149))
                            .Add(App.StringTable.GetString(54172))
                            .Add(App.StringTable.GetString(54223))
                            .Add(App.StringTable.GetString(54276))
                            .Add(App.StringTable.GetString(54412))
                            .Add(App.StringTable.GetString(3140))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_CSHARP Then
                        ' 19 entries. The only differences from the LANG_CPP list below are at
                        ' positions 3 and 4 and at the repeated entry in positions 8 and 14.
                        With _sampleLines
                            .Add(App.StringTable.GetString(54548))
                            .Add(App.StringTable.GetString(54575))
                            .Add("")
                            .Add(App.StringTable.GetString(54624))
                            .Add(App.StringTable.GetString(54645))
                            .Add(App.StringTable.GetString(54704))
                            .Add(App.StringTable.GetString(54737))
                            .Add(App.StringTable.GetString(54758))
                            .Add(App.StringTable.GetString(54785))
                            .Add(App.StringTable.GetString(54848))
                            .Add(App.StringTable.GetString(54939))
                            .Add(App.StringTable.GetString(54972))
                            .Add(App.StringTable.GetString(54983))
                            .Add(App.StringTable.GetString(54758))
                            .Add(App.StringTable.GetString(55008))
                            .Add(App.StringTable.GetString(55091))
                            .Add(App.StringTable.GetString(54972))
                            .Add(App.StringTable.GetString(55164))
                            .Add(App.StringTable.GetString(3140))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_CPP Then
                        ' 19 entries, built position by position like the LANG_CSHARP list. Both
                        ' languages get the same AddElementInfos(9, 15), so keeping the two lists
                        ' aligned keeps those ranges on the same entries in each.
                        With _sampleLines
                            .Add(App.StringTable.GetString(54548))
                            .Add(App.StringTable.GetString(54575))
                            .Add(App.StringTable.GetString(55171))
                            .Add(App.StringTable.GetString(55228))
                            .Add(App.StringTable.GetString(54645))
                            .Add(App.StringTable.GetString(54704))
                            .Add(App.StringTable.GetString(54737))
                            .Add(App.StringTable.GetString(55247))
                            .Add(App.StringTable.GetString(54785))
                            .Add(App.StringTable.GetString(54848))
                            .Add(App.StringTable.GetString(54939))
                            .Add(App.StringTable.GetString(54972))
                            .Add(App.StringTable.GetString(54983))
                            .Add(App.StringTable.GetString(55247))
                            .Add(App.StringTable.GetString(55008))
                            .Add(App.StringTable.GetString(55091))
                            .Add(App.StringTable.GetString(54972))
                            .Add(App.StringTable.GetString(55164))
                            .Add(App.StringTable.GetString(3140))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_HTML Then
                        ' 39 entries, four of them blank. IDs 55693 and 55834 are each added many
                        ' times at different positions.
                        With _sampleLines
                            .Add(App.StringTable.GetString(55272))
                            .Add(App.StringTable.GetString(55468))
                            .Add(App.StringTable.GetString(55481))
                            .Add(App.StringTable.GetString(55548))
                            .Add("")
                            .Add(App.StringTable.GetString(55565))
                            .Add(App.StringTable.GetString(55648))
                            .Add(App.StringTable.GetString(55693))
                            .Add(App.StringTable.GetString(55714))
                            .Add(App.StringTable.GetString(55757))
                            .Add(App.StringTable.GetString(55834))
                            .Add(App.StringTable.GetString(55693))
                            .Add(App.StringTable.GetString(55857))
                            .Add(App.StringTable.GetString(55912))
                            .Add(App.StringTable.GetString(55967))
                            .Add(App.StringTable.GetString(55834))
                            .Add(App.StringTable.GetString(56022))
                            .Add("")
                            .Add(App.StringTable.GetString(56047))
                            .Add(App.StringTable.GetString(55648))
                            .Add(App.StringTable.GetString(55693))
                            .Add(App.StringTable.GetString(56124))
                            .Add(App.StringTable.GetString(55857))
                            .Add(App.StringTable.GetString(55834))
                            .Add(App.StringTable.GetString(55693))
                            .Add(App.StringTable.GetString(56181))
                            .Add(App.StringTable.GetString(55912))
                            .Add(App.StringTable.GetString(55834))
                            .Add(App.StringTable.GetString(55693))
                            .Add(App.StringTable.GetString(55967))
                            .Add(App.StringTable.GetString(55834))
                            .Add(App.StringTable.GetString(56022))
                            .Add("")
                            .Add(App.StringTable.GetString(56260))
                            .Add(App.StringTable.GetString(56275))
                            .Add(App.StringTable.GetString(56407))
                            .Add("")
                            .Add(App.StringTable.GetString(56424))
                            .Add(App.StringTable.GetString(56443))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_CSS Then
                        ' 46 entries with a single blank at position 25. IDs 3140 and 2847 appear
                        ' together as an adjacent pair six times.
                        With _sampleLines
                            .Add(App.StringTable.GetString(24414))
                            .Add(App.StringTable.GetString(56458))
                            .Add(App.StringTable.GetString(56507))
                            .Add(App.StringTable.GetString(56512))
                            .Add(App.StringTable.GetString(56563))
                            .Add(App.StringTable.GetString(56602))
                            .Add(App.StringTable.GetString(56647))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(56690))
                            .Add(App.StringTable.GetString(56707))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(56746))
                            .Add(App.StringTable.GetString(56757))
                            .Add(App.StringTable.GetString(56864))
                            .Add(App.StringTable.GetString(56907))
                            .Add(App.StringTable.GetString(56946))
                            .Add(App.StringTable.GetString(56993))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(57068))
                            .Add(App.StringTable.GetString(57105))
                            .Add(App.StringTable.GetString(3140))
                            .Add("")
                            .Add(App.StringTable.GetString(57158))
                            .Add(App.StringTable.GetString(57185))
                            .Add(App.StringTable.GetString(57216))
                            .Add(App.StringTable.GetString(57273))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(57308))
                            .Add(App.StringTable.GetString(57339))
                            .Add(App.StringTable.GetString(57368))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(57409))
                            .Add(App.StringTable.GetString(57428))
                            .Add(App.StringTable.GetString(57467))
                            .Add(App.StringTable.GetString(3140))
                            .Add(App.StringTable.GetString(2847))
                            .Add(App.StringTable.GetString(57508))
                            .Add(App.StringTable.GetString(57527))
                            .Add(App.StringTable.GetString(57622))
                            .Add(App.StringTable.GetString(57673))
                            .Add(App.StringTable.GetString(3140))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_XAML Then
                        ' 37 entries, with blanks at positions 7 and 9.
                        With _sampleLines
                            .Add(App.StringTable.GetString(57732))
                            .Add(App.StringTable.GetString(57751))
                            .Add(App.StringTable.GetString(57786))
                            .Add(App.StringTable.GetString(57841))
                            .Add(App.StringTable.GetString(57906))
                            .Add(App.StringTable.GetString(57987))
                            .Add("")
                            .Add(App.StringTable.GetString(58046))
                            .Add("")
                            .Add(App.StringTable.GetString(58292))
                            .Add(App.StringTable.GetString(58381))
                            .Add(App.StringTable.GetString(58428))
                            .Add(App.StringTable.GetString(58541))
                            .Add(App.StringTable.GetString(58560))
                            .Add(App.StringTable.GetString(58577))
                            .Add(App.StringTable.GetString(58670))
                            .Add(App.StringTable.GetString(58693))
                            .Add(App.StringTable.GetString(58802))
                            .Add(App.StringTable.GetString(58827))
                            .Add(App.StringTable.GetString(58864))
                            .Add(App.StringTable.GetString(58907))
                            .Add(App.StringTable.GetString(58982))
                            .Add(App.StringTable.GetString(59057))
                            .Add(App.StringTable.GetString(58802))
                            .Add(App.StringTable.GetString(59084))
                            .Add(App.StringTable.GetString(59135))
                            .Add(App.StringTable.GetString(59176))
                            .Add(App.StringTable.GetString(59263))
                            .Add(App.StringTable.GetString(59057))
                            .Add(App.StringTable.GetString(59336))
                            .Add(App.StringTable.GetString(59379))
                            .Add(App.StringTable.GetString(59458))
                            .Add(App.StringTable.GetString(59525))
                            .Add(App.StringTable.GetString(59622))
                            .Add(App.StringTable.GetString(59647))
                            .Add(App.StringTable.GetString(59670))
                            .Add(App.StringTable.GetString(59689))
                        End With
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_XML Then
                        ' 33 entries and no blank lines. The last one reuses ID 2847, which the
                        ' LANG_CSS list also uses.
                        With _sampleLines
                            .Add(App.StringTable.GetString(59704))
                            .Add(App.StringTable.GetString(59721))
                            .Add(App.StringTable.GetString(59774))
                            .Add(App.StringTable.GetString(59833))
                            .Add(App.StringTable.GetString(59898))
                            .Add(App.StringTable.GetString(59937))
                            .Add(App.StringTable.GetString(60006))
                            .Add(App.StringTable.GetString(60065))
                            .Add(App.StringTable.GetString(60134))
                            .Add(App.StringTable.GetString(60181))
                            .Add(App.StringTable.GetString(60268))
                            .Add(App.StringTable.GetString(60345))
                            .Add(App.StringTable.GetString(60394))
                            .Add(App.StringTable.GetString(60419))
                            .Add(App.StringTable.GetString(60448))
                            .Add(App.StringTable.GetString(60644))
                            .Add(App.StringTable.GetString(60681))
                            .Add(App.StringTable.GetString(60750))
                            .Add(App.StringTable.GetString(60807))
                            .Add(App.StringTable.GetString(60880))
                            .Add(App.StringTable.GetString(60949))
                            .Add(App.StringTable.GetString(61026))
                            .Add(App.StringTable.GetString(61101))
                            .Add(App.StringTable.GetString(61178))
                            .Add(App.StringTable.GetString(61312))
                            .Add(App.StringTable.GetString(61520))
                            .Add(App.StringTable.GetString(61732))
                            .Add(App.StringTable.GetString(61944))
                            .Add(App.StringTable.GetString(61987))
                            .Add(App.StringTable.GetString(62026))
                            .Add(App.StringTable.GetString(62061))
                            .Add(App.StringTable.GetString(62084))
                            .Add(App.StringTable.GetString(2847))
                        End With
                    End If

                    ' Only languages 0, 1, 5 and 8 get element infos. Every other language keeps
                    ' the empty list created at the top of this method.
                    If eCodePreview = App.PrintState.FontWeight.LANG_BASIC Then
                        ' One entry keyed 17, with StartPointLine 17 and EndPointLine 27.
                        AddElementInfos(17)
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_CSHARP Then
                        AddElementInfos(9, 15)
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_CPP Then
                        ' Same two ranges as LANG_CSHARP, matching the shared layout of the two
                        ' sample lists.
                        AddElementInfos(9, 15)
                    ElseIf eCodePreview = App.PrintState.FontWeight.LANG_JAVASCRIPT Then
                        AddElementInfos(1)
                    End If

                    ' The document is built from the language value, the element infos and the
                    ' sample lines. All three must be filled in before this call.
                    m_S1PrintPreviewControl.PrintDocument = oPreviewDoc.RenderSample(eCodePreview, _elementInfos, _sampleLines)
                    m_S1PrintPreviewControl.Visible = True
                End With
            Catch ex As Exception
                ' sOptionName is always "" at this point, so the report carries no option name.
                App.AddInGlobals.ShowMessage(ex, sOptionName)
            Finally
                ' This also runs after the Catch, so a rebuild that failed still lets the next
                ' call through the guard.
                _isRefreshing = False
            End Try
            _isRefreshing = False
        End If

    End Sub

    ''' <summary>
    ''' Each number becomes both the sort key and the start line of one entry. For example,
    ''' AddElementInfos(9, 15) gives keys 9 and 15 with EndPointLine 19 and 25.
    ''' </summary>
    Friend Sub AddElementInfos(ParamArray nStartLines As Integer())

        ' _elementInfos must already exist, and RefreshPreview creates it. The list is cleared so
        ' that only the numbers from this call remain.
        _elementInfos.Clear()
        ' With no arguments, LBound is 0 and UBound is -1, so the loop does not run and the list
        ' stays empty.
        For nNext As Integer = LBound(nStartLines) To UBound(nStartLines)
            ' Each loop pass builds its own CodeElementInfo. Because _elementInfos is a SortedList
            ' keyed by the number, AddElementInfos(15, 9) still lists the 9 entry first.
            Dim oElementInfo As New App.AddInGlobals.CodeElementInfo
            With oElementInfo
                .ElementText = ""
                ' Any Integer is stored as given. Nothing here checks it against the length of
                ' _sampleLines.
                .StartPointLine = nStartLines(nNext)
                ' The offset of 10 is fixed, so every entry spans the same number of lines
                ' whatever the sample length.
                .EndPointLine = nStartLines(nNext) + 10
                ' Every entry is marked as a function and has no CodeElement attached. Only the
                ' start and end lines carry information.
                .ElementKind = EnvDTE.vsCMElement.vsCMElementFunction
                .CodeElement = Nothing
            End With
            ' SortedList.Add throws ArgumentException on a duplicate key, so the same number must
            ' not be passed twice in one call.
            _elementInfos.Add(nStartLines(nNext), oElementInfo)
        Next

    End Sub


End Class
End Namespace
