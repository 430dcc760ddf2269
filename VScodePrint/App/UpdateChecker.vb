Imports System.ComponentModel

Namespace App
Friend Class UpdateChecker

    Private Const CLASS_NAME As String = "UpdateChecker"

    Private WithEvents bwCheckUpdates As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Stays Nothing until a document is assigned, so check it before use.
    ''' </summary>
    Private doc As System.Xml.XmlDocument = Nothing

    ''' <summary>
    ''' Starts reading the version document at the update address (My.Settings.UpdateAddress, a
    ''' web address or a local file) in the background. The result is written to the log when the
    ''' worker completes. Returns False when a check of this object is still running.
    ''' </summary>
    Friend Function CheckForUpdates() As Boolean
        If bwCheckUpdates IsNot Nothing AndAlso bwCheckUpdates.IsBusy Then Return False
        bwCheckUpdates = New BackgroundWorker
        bwCheckUpdates.RunWorkerAsync(My.Settings.UpdateAddress)
        Return True
    End Function

    ''' <summary>
    ''' Loads the document; a failure is handed to RunWorkerCompleted as e.Error.
    ''' </summary>
    Private Sub bwCheckUpdates_DoWork(sender As Object, e As DoWorkEventArgs) Handles bwCheckUpdates.DoWork
        Dim versionDocument As New System.Xml.XmlDocument
        versionDocument.Load(CStr(e.Argument))
        doc = versionDocument
        e.Result = e.Argument
    End Sub

    ''' <summary>
    ''' Compares the document's version element with the running version and logs whether it is
    ''' newer.
    ''' </summary>
    Private Sub bwCheckUpdates_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bwCheckUpdates.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            AddInGlobals.HandleExceptionSilently(e.Error, CLASS_NAME)
            Exit Sub
        End If
        If doc Is Nothing Then Exit Sub
        Try
            Dim latest As New Version(doc.SelectSingleNode("//version").InnerText.Trim())
            Dim running As Version = My.Application.Info.Version
            If latest > running Then
                AddInGlobals.Logger.WriteEntry(CLASS_NAME, "CheckForUpdates", String.Format("Version {0} is available at {1} (running {2}).", latest, e.Result, running))
            Else
                AddInGlobals.Logger.WriteEntry(CLASS_NAME, "CheckForUpdates", String.Format("No newer version at {1} (latest {0}, running {2}).", latest, e.Result, running))
            End If
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, CLASS_NAME)
        End Try
    End Sub

End Class
End Namespace
