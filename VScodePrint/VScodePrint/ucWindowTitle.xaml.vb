' Title control whose Version property reads and writes the lblVersion label's text directly,
' holding no separate copy.
Namespace VScodePrint
Public Class ucWindowTitle

#Region " The window's version number "
    Public Property Version As String
        Get
            Return lblVersion.Text
        End Get
        Set(ByVal value As String)
            lblVersion.Text = value
        End Set
    End Property
#End Region

End Class
End Namespace
