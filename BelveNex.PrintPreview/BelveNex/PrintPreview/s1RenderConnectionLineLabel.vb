Imports System.ComponentModel
Imports C1.C1Preview
Namespace BelveNex.PrintPreview
''' <summary>
''' Draws a column letter beside a connection line. It draws only when an S1RenderConnectionLine
''' cell in the same column reaches past the end row of this fragment.
''' </summary>
<LicenseProvider(GetType(LicFileLicenseProvider))> _
Public Class s1RenderConnectionLineLabel
    Inherits RenderRectangle

    ''' <summary>
    ''' Built once in the shared constructor: right-aligned and vertically centered, and shared by
    ''' all labels.
    ''' </summary>
    Protected Shared s_DrawStringFormat As Drawing.StringFormat

    Shared Sub New()
        s_DrawStringFormat = New Drawing.StringFormat(Drawing.StringFormat.GenericTypographic)

        s_DrawStringFormat.Alignment = Drawing.StringAlignment.Far
        s_DrawStringFormat.LineAlignment = Drawing.StringAlignment.Center
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns the last 0-based table row covered by fragments 0 to indexInRenderObject. Footer
    ''' rows are left out, and so are the repeated header rows of every fragment after the first.
    ''' Example: fragments of 10 rows with 1 header and 1 footer give index 0 → 8 and index 1 → 16.
    ''' </summary>
    Protected Function GetTableFragmentEndRow(ByVal renderTable As RenderTable, ByVal indexInRenderObject As Integer) As Integer
        Dim row As Integer = 0

        For i As Integer = 0 To indexInRenderObject
            Dim tableFragment As RenderTableFragment = CType(DirectCast(renderTable, RenderObject).Fragments(i), RenderTableFragment)

            row += (tableFragment.RowCount - tableFragment.BottomFooterRowCount)
            If i > 0 Then
                row -= tableFragment.TopHeaderRowCount
            End If
        Next i

        Return row - 1
    End Function

    Protected Overrides Sub DrawShape(ByVal g As Drawing.Graphics, ByVal drawBoundsPx As Drawing.Rectangle, _
                                      ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As PageDrawParams)
        'do we have a table cell?
        If Not (TableCell Is Nothing) Then

            Dim trf As RenderTableFragment = TryCast(TryCast(shapeParams.Context, RenderFragment).Parent, RenderTableFragment)

            If Not (trf Is Nothing) Then
                'only starting in 2nd column
                If TableCell.Col >= 2 Then BasPrintPreviewMain._isPreviewActive = True

                If BasPrintPreviewMain._isPreviewActive = True Then
                    '***old code to handle doing the cool examples in the C1 demo
                    'If cell above us is the same
                    Dim theRow As Integer

                    ' On the first fragment the index passed is -1. The loop then does not run and
                    ' theRow is -1.
                    If TableCell.Row = 0 Then
                        'end of the previous fragment
                        theRow = GetTableFragmentEndRow(trf.RenderObject, (CType(trf, RenderFragment).IndexInRenderObject - 1))
                    Else
                        'end of the current fragment
                        theRow = GetTableFragmentEndRow(trf.RenderObject, CType(trf, RenderFragment).IndexInRenderObject)
                    End If

                    'get the table cell at the last row before the break
                    Dim NextTableCell As C1.C1Preview.TableCell = Nothing
                    ' Searches upward from theRow and stops at the first cell found in this
                    ' column.
                    For j As Integer = theRow To (0) Step -1
                        NextTableCell = trf.RenderObject.Cells.FindCell(j, TableCell.Col)
                        If Not (NextTableCell Is Nothing) Then Exit For

                    Next j

                    If NextTableCell Is Nothing Then
                        BasPrintPreviewMain._isPreviewActive = False
                        Return
                    End If

                    If Not (TypeOf NextTableCell.RenderObject Is S1RenderConnectionLine) Then
                        BasPrintPreviewMain._isPreviewActive = False
                        Return
                    End If

                    ' Draws only when the cell's last row, Row+SpanRows-1, is past theRow, so its
                    ' line runs on over the break. Example: with theRow 16, a cell at row 15
                    ' spanning 3 ends at 17 and draws.
                    If (NextTableCell.Row + NextTableCell.SpanRows - 1) <= theRow Then
                        BasPrintPreviewMain._isPreviewActive = False
                        Return
                    End If
                    '***end

                    'inset a bit
                    drawBoundsPx.Width = drawBoundsPx.Width - (16)

                    Dim n As Integer = TableCell.Col

                    ' The column index picks the letter, so column 2 gives "C". Substring throws
                    ' for columns above 5.
                    Dim text As String = "ABCDEF".Substring(n, 1)

                    Dim font As Drawing.Font = MyBase.Style.Font
                    Dim fore As Color = MyBase.Style.TextColor
                    Using brush As Drawing.SolidBrush = New Drawing.SolidBrush(fore)
                        g.DrawString(text, font, brush, drawBoundsPx, s_DrawStringFormat)
                    End Using
                End If
            End If
        End If
    End Sub
End Class
End Namespace
