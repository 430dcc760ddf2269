' Wraps DictionaryBase with a typed indexer keyed by string. Getting a missing key returns
' Nothing, and setting a key adds it or replaces its value.
Namespace App
    Friend Class ElementFormatCollection
        Inherits DictionaryBase

        Public Sub New()
        End Sub

        Default Friend Property Item(ByVal key As String) As ElementFormat
            Get
                Return CType(Dictionary(key), ElementFormat)
            End Get
            Set(ByVal value As ElementFormat)
                Dictionary(key) = value
            End Set
        End Property
    End Class
End Namespace
