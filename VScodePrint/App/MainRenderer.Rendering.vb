Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class MainRenderer

    ''' <summary>
    ''' Renders a markup file's lines (HTML, XML or XAML) into the source listing. Each run's style
    ''' comes from the font map: its FontCode, in the column of its markup language. members holds
    ''' the item's CodeElementInfo by start line, or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        mPrintState.Load(language)
        mBufferState.BufferFont = PrintState.WeightOf(language)
        mBufferState.IsOpen = False
        mLineCount = lines.Length
        BeginRender(document, members, mIndexCache)
        Using analyser As New ConnectionAnalyser
            For I As Integer = 0 To lines.Length - 1
                mColorLine = New AddInGlobals.SourceLine
                mColorLine.Number = I + 1
                mColorLine.Text = lines(I)
                mColorLine.InComment = mBufferState.IsOpen
                mColorLine.Runs.AddRange(mPrintState.ParseMarkup(lines(I)))
                mBufferState.IsOpen = mPrintState.IsOpen
                OutputLine(mColorLine, analyser.Analyse(mColorLine))
            Next
        End Using
        EndRender()
    End Sub

    ''' <summary>
    ''' XML takes the Primary style, HTML the Tertiary one, XAML the Secondary one and other text
    ''' the Quaternary one; kinds without an entry are code runs.
    ''' </summary>
    Protected Overrides Function StyleOf(ByVal run As PrintState.FontRun) As C1.C1Preview.Style
        If Not mFontMap.Contains(run.Code) Then Return MyBase.StyleOf(run)
        Dim entry As FontEntry = mFontMap(run.Code)
        Select Case run.Weight
            Case PrintState.WeightOf(AddInGlobals.SourceLanguage.XML)
                Return GetStyle(entry.Primary)
            Case PrintState.WeightOf(AddInGlobals.SourceLanguage.Html)
                Return GetStyle(entry.Tertiary)
            Case PrintState.WeightOf(AddInGlobals.SourceLanguage.Xaml)
                Return GetStyle(entry.Secondary)
        End Select
        Return GetStyle(entry.Quaternary)
    End Function

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposedValue Then
            If disposing Then
                mPrintState.Dispose()
                mBasicRenderer.Dispose()
                mOutlineRenderer.Dispose()
                mFontMap.Clear()
                mOutputCode.Clear()
                mColorLine = Nothing
            End If
        End If
        mDisposedValue = True
    End Sub

    ''' <summary>
    ''' The font entries by FontCode.
    ''' </summary>
    Partial Private Class FontMap
        Friend Sub Add(ByVal entry As FontEntry)
            Dictionary.Add(entry.Code, entry)
        End Sub

        Friend Function Contains(ByVal code As PrintState.FontCode) As Boolean
            Return Dictionary.Contains(code)
        End Function

        Default Friend ReadOnly Property Item(ByVal code As PrintState.FontCode) As FontEntry
            Get
                Return CType(Dictionary(code), FontEntry)
            End Get
        End Property
    End Class
End Class
End Namespace
