Imports System.IO

Namespace App
    Partial Friend Class TraceConfig

        Private Shared msComponent As String = ""
        Private Shared msMethod As String = ""

        ''' <summary>
        ''' Keeps the component and method for the lines that follow and writes the first one.
        ''' </summary>
        Friend Sub BeginSection(ByVal componentName As String, ByVal methodName As String, ByVal message As String)
            msComponent = componentName
            msMethod = methodName
            WriteEntry(componentName, methodName, message)
        End Sub

        Friend Sub EndSection()
            msComponent = ""
            msMethod = ""
        End Sub

        ''' <summary>
        ''' Writes one line with time, component, method and message. This ignores the switch.
        ''' </summary>
        Friend Sub WriteEntry(ByVal componentName As String, ByVal methodName As String, ByVal message As String)
            WriteToFile(String.Format("{0} {1}.{2}: {3}", Now.ToString, componentName, methodName, message))
        End Sub

        ''' <summary>
        ''' Writes a message under the current section while the general switch is on.
        ''' </summary>
        Friend Sub WriteMessage(ByVal message As String)
            msLastMessage = message
            If mGeneralSwitch.Enabled Then
                WriteToFile(String.Format("{0} {1}.{2}: {3}", Now.ToString, msComponent, msMethod, message))
            End If
        End Sub

        ''' <summary>
        ''' Appends a line to the log file; a failed write is dropped.
        ''' </summary>
        Private Sub WriteToFile(ByVal line As String)
            msLogFile = AddInGlobals.LogFilePath
            If String.IsNullOrEmpty(msLogFile) Then Exit Sub
            Dim writer As StreamWriter = Nothing
            Try
                mLogStream = New FileStream(msLogFile, FileMode.Append, FileAccess.Write)
                writer = New StreamWriter(mLogStream)
                writer.WriteLine(line)
                writer.Flush()
            Catch ex As Exception
            Finally
                If writer IsNot Nothing Then writer.Close()
            End Try
        End Sub
    End Class
End Namespace
