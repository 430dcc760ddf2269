Namespace App
''' <summary>
''' Holds no state; its constructor does nothing.
''' </summary>
Friend Class AppEntry

    Private Const CLASS_NAME As String = "AppEntry"

    ''' <summary>
    ''' The names of the usage fields, in the order the callers pass them.
    ''' </summary>
    Private Shared ReadOnly mFieldNames As String() = {"Product", "Version", "RegisteredTo", "LicenseKey", "Action", "Item", "User", "LogFile"}

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Records one use of the product. The tracking service cannot be reached here, so the record
    ''' goes to the log as one line that names each field, for example "Action=PREVIEW".
    ''' </summary>
    Friend Shared Sub Track(ByVal Product As String, ByVal ParamArray Fields() As String)
        Dim record As New Text.StringBuilder(Product)
        For i As Integer = 0 To Fields.Length - 1
            Dim name As String = If(i < mFieldNames.Length, mFieldNames(i), "Field" & (i + 1))
            record.AppendFormat(" {0}={1};", name, Fields(i))
        Next
        AddInGlobals.Logger.WriteEntry(CLASS_NAME, "Track", record.ToString())
    End Sub

End Class
End Namespace
