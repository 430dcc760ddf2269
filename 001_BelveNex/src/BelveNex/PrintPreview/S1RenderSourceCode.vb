Namespace BelveNex.PrintPreview
Public Class S1RenderSourceCode
    Inherits S1RenderGrid
    Public Property OutlinesByStartLineNumber As SortedList
    Public Property OutputCodeInClosedOutlines As Boolean
End Class
End Namespace
