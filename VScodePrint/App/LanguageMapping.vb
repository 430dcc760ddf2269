' Pairs a file extension with an AddInGlobals.SourceLanguage. clsSupportedFileType keeps one per
' extension key and swaps in a new object when an extension's language changes.
Namespace App
    Friend Class LanguageMapping
        Private _extension As String
        Private _language As AddInGlobals.SourceLanguage

        ''' <summary>
        ''' Leaves Extension Nothing and Language at the enum's zero value.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal extension As String, ByVal language As AddInGlobals.SourceLanguage)
            Me.Extension = extension
            Me.Language = language
        End Sub

        Friend Property Extension() As String
            Get
                Return _extension
            End Get
            Set(ByVal value As String)
                _extension = value
            End Set
        End Property

        Friend Property Language() As AddInGlobals.SourceLanguage
            Get
                Return _language
            End Get
            Set(ByVal value As AddInGlobals.SourceLanguage)
                _language = value
            End Set
        End Property
    End Class
End Namespace
