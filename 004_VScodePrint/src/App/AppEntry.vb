Namespace App
''' <summary>
''' Holds no state; its constructor does nothing.
''' </summary>
Friend Class AppEntry

    Public Sub New()
    End Sub

End Class
End Namespace
