' Exposes the fields of one SettingsData object as properties, most of them read-only, and keeps
' five hashtables alongside. Every property goes through _settings, which the constructor does not
' assign. _settings must therefore be set before any property is read or written, or a
' NullReferenceException follows.
Namespace App
    Partial Friend Class SettingsReader
        Implements IDisposable

        Private Const KeywordsNode As String = "Keywords"
        Private _keywordTable As Hashtable
        Private _lineCommentTable As Hashtable
        Private _blockCommentTable As Hashtable
        Private _stringCloseTable As Hashtable
        Private _stringEscapeTable As Hashtable
        Private _settings As SettingsData
        Private _disposed As Boolean

        ''' <summary>
        ''' Creates the five tables empty, while _settings stays Nothing.
        ''' </summary>
        Friend Sub New()
            _lineCommentTable = New Hashtable()
            _blockCommentTable = New Hashtable()
            _keywordTable = New Hashtable()
            _stringCloseTable = New Hashtable()
            _stringEscapeTable = New Hashtable()
        End Sub

        Friend ReadOnly Property IsCaseSensitive() As Boolean
            Get
                Return _settings._caseSensitive
            End Get
        End Property

        Friend ReadOnly Property IsLineCommentEnabled() As Boolean
            Get
                Return _settings._lineCommentEnabled
            End Get
        End Property

        Friend ReadOnly Property IsBlockCommentEnabled() As Boolean
            Get
                Return _settings._blockCommentEnabled
            End Get
        End Property

        Friend ReadOnly Property IsStringEnabled() As Boolean
            Get
                Return _settings._stringEnabled
            End Get
        End Property

        ''' <summary>
        ''' Gets and sets the array itself, not a copy, so changes to its items show up in
        ''' SettingsData.
        ''' </summary>
        Friend Property Keywords() As String()
            Get
                Return _settings._keywords
            End Get
            Set(ByVal value As String())
                _settings._keywords = value
            End Set
        End Property

        ''' <summary>
        ''' The getter widens the Integer field to Long. The setter narrows with CInt, which throws
        ''' OverflowException outside the Integer range; for example, 3000000000 throws.
        ''' </summary>
        Friend Property MaxLength() As Long
            Get
                Return _settings._maxLength
            End Get
            Set(ByVal value As Long)
                _settings._maxLength = CInt(value)
            End Set
        End Property

        Friend ReadOnly Property MinLength() As Long
            Get
                Return _settings._minLength
            End Get
        End Property

        Friend ReadOnly Property IsNumericEnabled() As Boolean
            Get
                Return _settings._numericEnabled
            End Get
        End Property

        Friend Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
