Namespace App.Logging
''' <summary>
''' Records an exception with the method or key it happened in, as an entry in the temp-folder
''' entry file of the library's FileLogger (written whatever the logging switch says).
''' </summary>
Friend Class ErrorReporter
    Implements IDisposable

    Private m_Logger As FileLogger

    Friend Sub New()
        m_Logger = BelveNex.PrintPreview.BasPrintPreviewMain._logger
    End Sub

    Friend Sub LogError(ByVal ex As Exception, ByVal Methode As String)
        If m_Logger Is Nothing Then Return
        m_Logger.WriteEntry(ex.Source, Methode, ex.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Logger = Nothing
    End Sub

End Class
End Namespace
