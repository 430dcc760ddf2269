' A plain container of print settings exposed as fields with no checks: copies, page range and
' count, margins, layout and colour flags, font, tab width and the files to print.
Namespace App
Friend Class PrintOptions2

    Friend Copies As Integer
    Friend ShowHeader As Boolean
    Friend ShowFooter As Boolean
    Friend TabWidth As Integer
    Friend LinesPerPage As Integer
    Friend WrapLines As Boolean
    Friend PrintColours As Boolean
    Friend Landscape As Boolean
    Friend FontName As String
    Friend FirstPage As Integer
    Friend LastPage As Integer
    Friend Pages As Integer
    Friend MarginLeft As Double
    Friend MarginRight As Double
    Friend MarginTop As Double
    Friend MarginBottom As Double
    Friend FileNames() As String

End Class
End Namespace
