' Holds the flags, length limits, keyword array and preprocessor text that SettingsReader exposes.
' _preprocessor starts as "", while the other strings and the array start as Nothing.
Namespace App
    Friend Class SettingsData
        Friend _name As String
        Friend _maxLength As Integer
        Friend _minLength As Integer
        Friend _stringEnabled As Boolean
        Friend _caseSensitive As Boolean
        Friend _lineCommentEnabled As Boolean
        Friend _blockCommentEnabled As Boolean
        Friend _numericEnabled As Boolean
        Friend _keywords As String()
        Friend _preprocessor As String = ""

        Public Sub New()
        End Sub
    End Class
End Namespace
