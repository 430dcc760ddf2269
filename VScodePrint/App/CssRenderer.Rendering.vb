Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class CssRenderer

    ''' <summary>
    ''' Renders a style sheet's lines into the source listing with the document's styles. members
    ''' holds the item's CodeElementInfo by start line, or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        mScanner.Load(lines)
        BeginRender(document, members, mIndexCache)
        Using analyser As New ConnectionAnalyser
            Do Until mScanner.AtEnd
                mColorLine = mScanner.ParseLine()
                OutputLine(mColorLine, analyser.Analyse(mColorLine))
            Loop
        End Using
        EndRender()
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposedValue Then
            If disposing Then
                mOutputCode.Clear()
                mLineStarts.Clear()
                mColorLine = Nothing
            End If
        End If
        mDisposedValue = True
    End Sub
End Class
End Namespace
