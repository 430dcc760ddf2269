Namespace App
Friend Class TokenList
    Inherits CollectionBase

    ''' <summary>
    ''' Items are held as Object; a non-String entry fails the DirectCast.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return DirectCast(List(index), String)
        End Get
    End Property

    ''' <summary>
    ''' Appends one token at the end of the list.
    ''' </summary>
    Friend Sub Add(ByVal token As String)
        List.Add(token)
    End Sub

End Class
End Namespace
