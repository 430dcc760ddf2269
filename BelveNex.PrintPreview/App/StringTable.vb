Namespace App
''' <summary>
''' The constant strings of this assembly, by their number in the table. An unknown number gives
''' an empty string, so callers in shared initialisation never fail here.
''' </summary>
Friend NotInheritable Class StringTable

    Private Sub New()
    End Sub

    Friend Shared Function ReadEncodedString(ByVal index As Integer) As String
        Select Case index
            Case 1492 : Return ": "
            Case 2075 : Return String.Empty
            Case 2328 : Return "{0} {1}.{2}: {3}"
            Case 2361 : Return "::MSG::"
            Case 2376 : Return "::DTL::"
            Case 2391 : Return ".log"
            Case 2400 : Return "::"
            Case 2405 : Return ": "
            Case 2410 : Return "The trace log file cannot be written. Check that the temporary folder exists and is writable, or switch logging off in the application's configuration.\nReason: "
            Case 2734 : Return ".txt"
            Case 2743 : Return "LogToFiles"
            Case 2764 : Return "Writes the trace log file to the temp path"
            Case 2849 : Return "TraceDetails"
            Case 2874 : Return "Trace level of log output"
            Case 2925 : Return "Detailed"
            Case 2942 : Return "Write verbose entries"
            Case 2985 : Return "_{0}.log"
            Case Else : Return String.Empty
        End Select
    End Function

End Class
End Namespace
