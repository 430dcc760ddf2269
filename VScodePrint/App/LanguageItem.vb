' Keeps a code object and its display text, both fixed at construction. The code can be any
' object, including Nothing.
Namespace App
    ''' <summary>
    ''' Pairs a code with the text shown for it.
    ''' </summary>
    Friend Class LanguageItem
        Private ReadOnly _code As Object
        Private ReadOnly _displayText As String

        Public Sub New(ByVal displayText As String, ByVal code As Object)
            _displayText = displayText
            _code = code
        End Sub

        Friend ReadOnly Property Code() As Object
            Get
                Return _code
            End Get
        End Property

        ''' <summary>
        ''' Returns the display text, so anything that shows the item through ToString shows the
        ''' text and not the code.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _displayText
        End Function
    End Class
End Namespace
