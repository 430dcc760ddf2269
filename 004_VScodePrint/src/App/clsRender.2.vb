Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class SqlRenderer

    ''' <summary>
    ''' Renders a SQL script's lines into the source listing with the document's styles. members
    ''' holds the item's CodeElementInfo by start line, or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        pJoinProject.Load(lines, language)
        pJoinProject.Detail = True
        Owner = pJoinProject.Rules.Settings
        BeginRender(document, members, pExportSheet)
        Using analyser As New ConnectionAnalyser
            Do Until pJoinProject.AtEnd
                pRenderDocument = pJoinProject.ParseLine()
                OutputLine(pRenderDocument, analyser.Analyse(pRenderDocument))
            Loop
        End Using
        EndRender()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            pCollectionOfStyleHandles.Clear()
            pSheets.Clear()
            pColumns.Clear()
            pRenderDocument = Nothing
        End If
    End Sub
End Class

Partial Friend Class TextRenderer

    ''' <summary>
    ''' Renders plain text lines into the source listing in the source code style. members holds
    ''' the item's CodeElementInfo by start line, or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        pParser.Load(lines, language)
        Owner = pParser.Rules.Settings
        pRenderedStyles.Initialize()
        BeginRender(document, members, pExportSheet)
        Do Until pParser.AtEnd
            pRenderDocument = pParser.ParseLine()
            OutputLine(pRenderDocument, pRenderedStyles.Analyse(pRenderDocument))
        Loop
        EndRender()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            pRenderedStyles.Dispose()
            pSheets.Clear()
            pRenderDocument = Nothing
        End If
    End Sub
End Class
End Namespace
