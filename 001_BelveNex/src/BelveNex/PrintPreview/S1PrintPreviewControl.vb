Imports C1.Win.C1Preview
Namespace BelveNex.PrintPreview
Public Class S1PrintPreviewControl
    Inherits System.Windows.Forms.UserControl
    Public Event PreviewReady()
End Class
End Namespace
