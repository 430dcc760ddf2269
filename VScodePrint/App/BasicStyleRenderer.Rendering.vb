Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class BasicStyleRenderer

    ''' <summary>
    ''' Renders a project item's lines (JavaScript) into the source listing with the document's
    ''' styles. members holds the item's CodeElementInfo by start line (clsProjectItemMembers'
    ''' ElementsByLine), or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        mLineCount = lines.Length
        RenderCode(mParser, mAnalyser, document, lines, language, members, mIndexCache)
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposedValue Then
            If disposing Then
                mAnalyser.Dispose()
                mOutputCode.Clear()
                mLineStarts.Clear()
                mColorLine = Nothing
            End If
        End If
        mDisposedValue = True
    End Sub
End Class
End Namespace
