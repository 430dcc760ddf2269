Namespace BelveNex.PrintPreview.Extensions
''' <summary>
''' Lengths in twips, the unit of the library's documents: TWIPS is one twip, Inch one inch.
''' </summary>
Public Module Measures
    Public Const TWIPS As Double = 1.0
    Public Const Inch As Double = 1440.0
End Module
End Namespace
