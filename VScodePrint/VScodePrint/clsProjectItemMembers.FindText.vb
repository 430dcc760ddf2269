Namespace VScodePrint
    Partial Public Class clsProjectItemMembers
        ''' <summary>
        ''' The 1-based position of find in text, case ignored; 0 when it is not there.
        ''' </summary>
        Private Function FindText(text As String, find As String) As Integer
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(find) Then Return 0
            Return InStr(1, text, find, CompareMethod.Text)
        End Function
    End Class
End Namespace
