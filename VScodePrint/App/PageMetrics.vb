Namespace App
Partial Friend Class PageMetrics
    Implements IDisposable

    ' 1/2 inch in twips
    Private Const HalfInch As Long = 720L

    Private mCaption As String
    Private mRenderArea As BelveNex.PrintPreview.S1RenderArea
    Private mPageNumber As Integer
    Private mTable As C1.C1Preview.RenderTable
    Private mDocument As BelveNex.PrintPreview.S1PrintDocument
    Private mExplorer As VScodePrint.SolutionExplorerWindow
    Private mDisposedValue As Boolean

    ''' <summary>
    ''' Page numbering starts at 0, and the caption comes from StringTable entry 49713.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        mCaption = StringTable.GetString(49713)
        mPageNumber = 0

    End Sub

    ''' <summary>
    ''' All three values are converted to the same unit before subtracting, and each is truncated to
    ''' Long, so the result is in that unit. For example, 12240 - 720 - 720 = 10800. mDocument must
    ''' be set before this is read.
    ''' </summary>
    Private ReadOnly Property AvailableWidth() As Long
        Get
            ' calculate available width (page width - left margin - right margin)
            AvailableWidth = CLng(mDocument.PageLayout.PageSettings.Width.ConvertUnit(C1.C1Preview.UnitTypeEnum.TWIPS)) - CLng(mDocument.PageLayout.PageSettings.LeftMargin.ConvertUnit(C1.C1Preview.UnitTypeEnum.TWIPS)) - CLng(mDocument.PageLayout.PageSettings.RightMargin.ConvertUnit(C1.C1Preview.UnitTypeEnum.TWIPS))
        End Get
    End Property

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean-up code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
