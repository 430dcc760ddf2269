' Holds a read-only mark string and the fixed font name Trebuchet MS.
Namespace App
Friend Class FontSettings
#Region "Declarations"

    Private ReadOnly mark As String
    Private Const mFontName As String = "Trebuchet MS"

#End Region 'Declarations
End Class
End Namespace
