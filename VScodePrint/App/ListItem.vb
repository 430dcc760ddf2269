' Holds an ID and a text, both fixed by the constructor and read-only afterwards. The constructor
' takes the text first and the ID second.
Namespace App
    Friend Class ListItem
        Private _id As String
        Private _text As String

        Public Sub New(ByVal text As String, ByVal id As String)
            _text = text
            _id = id
        End Sub

        Public ReadOnly Property ID() As String
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return _text
            End Get
        End Property
    End Class
End Namespace
