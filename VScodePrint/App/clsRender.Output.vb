Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class SqlRenderer

    ''' <summary>
    ''' Renders a SQL script's lines into the source listing with the document's styles. members
    ''' holds the item's CodeElementInfo by start line, or Nothing.
    ''' </summary>
    Friend Sub Render(ByVal document As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList)
        pParser.Load(lines, language)
        pParser.Detail = True
        Owner = pParser.Rules.Settings
        BeginRender(document, members, pIndexCache)
        Using analyser As New ConnectionAnalyser
            Do Until pParser.AtEnd
                pLine = pParser.ParseLine()
                OutputLine(pLine, analyser.Analyse(pLine))
            Loop
        End Using
        EndRender()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            pCollectionOfStyleHandles.Clear()
            pSheets.Clear()
            pColumns.Clear()
            pLine = Nothing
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
        pAnalyser.Initialize()
        BeginRender(document, members, pIndexCache)
        Do Until pParser.AtEnd
            pLine = pParser.ParseLine()
            OutputLine(pLine, pAnalyser.Analyse(pLine))
        Loop
        EndRender()
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            pAnalyser.Dispose()
            pSheets.Clear()
            pLine = Nothing
        End If
    End Sub
End Class
Partial Friend Class ExceptionLogger

    ''' <summary>
    ''' Appends the time, the text and the exception to the log stream, or to the trace when the
    ''' stream could not be opened.
    ''' </summary>
    Friend Sub WriteErr(ByVal ex As Exception, ByVal text As String)
        Dim entry As String = String.Format("{0} {1}: {2}{3}", Now, text, ex, Environment.NewLine)
        If mStream Is Nothing Then
            Trace.WriteLine(entry)
            Return
        End If
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(entry)
        mStream.Seek(0, System.IO.SeekOrigin.End)
        mStream.Write(bytes, 0, bytes.Length)
        mStream.Flush()
    End Sub

    ''' <summary>
    ''' The log's name from its prefix and the time, without characters a file name cannot hold.
    ''' </summary>
    Private Shared Function CreateSafeFileName() As String
        Dim name As String = pExceptionHandlerfile & Now.ToString("yyyyMMdd_HHmmss", AddInGlobals.InvariantCulture)
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function
End Class
End Namespace
