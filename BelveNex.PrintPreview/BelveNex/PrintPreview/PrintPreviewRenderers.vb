' Draws two custom shapes for a C1 print preview document. S1RenderContinuationMarker checks a
' rectangle against a row height that every marker shares and that is taken again for each page
' drawing. If the rectangle is taller, it draws a bent line down its right side that ends in a
' left-pointing arrow head. S1RenderConnectionLine reads a pen width and a color from its render
' object's UserData and draws a bracket along the right edge of its bounds. Each DrawShape creates
' and disposes its own pens and fonts on every call.
Option Strict On
Imports System.ComponentModel
Imports C1.C1Preview
Imports System.Drawing.Drawing2D

Namespace BelveNex.PrintPreview
<LicenseProvider(GetType(LicFileLicenseProvider))> _
Public Class S1RenderContinuationMarker
    Inherits RenderRectangle

    ''' <summary>
    ''' Shared by all markers: a marker draws its arrow only if it is taller than this many pixels.
    ''' -1 means the height has not yet been taken for the current page drawing.
    ''' </summary>
    Protected Shared m_rowHeight As Integer = -1
    ''' <summary>
    ''' The page drawing m_rowHeight was taken in; a new drawing (other zoom or resolution) takes it
    ''' again from its first marker.
    ''' </summary>
    Protected Shared m_rowHeightDrawing As PageDrawParams

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub DrawShape(ByVal g As Drawing.Graphics, ByVal drawBoundsPx As Drawing.Rectangle, _
                                      ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As PageDrawParams)
        Dim lt As Color = Color.DarkOrchid
        Dim myPen As Drawing.Pen = New Drawing.Pen(lt, 1)

        'draw borders
        If pdp IsNot m_rowHeightDrawing Then m_rowHeight = -1 : m_rowHeightDrawing = pdp
        ' The first marker drawn in a page drawing sets the threshold to one and a half times its
        ' own height. For example, 20 px gives CInt(20 + 10) = 30. That first marker is never
        ' taller than 1.5 times itself, so it draws no arrow, while a later marker 45 px tall
        ' does.
        If m_rowHeight = -1 Then m_rowHeight = CInt(drawBoundsPx.Height + drawBoundsPx.Height / 2)

        'draw text for debugging
        If BasPrintPreviewMain._logger.DebugMode = True Then

            Dim drawStringFormat As New Drawing.StringFormat(Drawing.StringFormat.GenericTypographic)
            drawStringFormat.Alignment = Drawing.StringAlignment.Far
            drawStringFormat.LineAlignment = Drawing.StringAlignment.Near

            Dim font As New Drawing.Font("Arial", 6, Drawing.FontStyle.Regular)
            Dim fore As Color = MyBase.Style.TextColor
            Using brush As New Drawing.SolidBrush(fore)
                g.DrawString(CStr(drawBoundsPx.Height), font, brush, drawBoundsPx, drawStringFormat)
            End Using
            font.Dispose()
        End If

        If drawBoundsPx.Height > m_rowHeight Then
            ' sp is the 16 px unit for every offset below. With R the inset right edge and B the
            ' bottom, the line runs down R from 16 px below the top to B-32, then 32 px to the
            ' left.
            Dim sp As Integer = 16

            'inset a bit
            Dim drawBoundsPx2 As New Drawing.Rectangle(drawBoundsPx.X, drawBoundsPx.Y, drawBoundsPx.Width - sp, drawBoundsPx.Height)

            g.DrawLines( _
                myPen, _
                New Drawing.PointF() _
                { _
                    New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width, drawBoundsPx2.Y + sp), _
                    New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width, drawBoundsPx2.Y + drawBoundsPx2.Height - sp - sp), _
                    New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width - (sp * 2), drawBoundsPx2.Y + drawBoundsPx2.Height - sp - sp) _
                } _
            )

            'arrow head
            Dim arrowHead As Drawing.PointF() = New Drawing.PointF() _
                                                    { _
                                                        New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width - (sp * 2), drawBoundsPx2.Y + drawBoundsPx2.Height - sp - (sp * 2)), _
                                                        New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width - (sp * 2), drawBoundsPx2.Y + drawBoundsPx2.Height - sp), _
                                                        New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width - (sp * 3), drawBoundsPx2.Y + drawBoundsPx2.Height - sp - sp), _
                                                        New Drawing.PointF(drawBoundsPx2.X + drawBoundsPx2.Width - (sp * 2), drawBoundsPx2.Y + drawBoundsPx2.Height - sp - (sp * 2)) _
                                                    }

            ' Outside debug mode the arrow head is a triangle with its vertical side at R-32, from
            ' B-48 to B-16, and its tip at (R-48, B-32), so it caps the end of the horizontal
            ' line.
            If BasPrintPreviewMain._logger.DebugMode = False Then
                Dim borderpath As New Drawing.Drawing2D.GraphicsPath(FillMode.Alternate)

                ' The outline is stroked, the closed path is filled in the same color, and then
                ' the outline is stroked again over the edge of the fill.
                g.DrawPolygon(myPen, arrowHead)
                borderpath.AddLines(arrowHead)
                borderpath.CloseFigure()

                Dim arrowFill As New SolidBrush(lt)
                g.FillPath(arrowFill, borderpath)
                arrowFill.Dispose()

                g.DrawLines(myPen, arrowHead)
                borderpath.Dispose()
            End If

        End If
        myPen.Dispose()
    End Sub
End Class

<LicenseProvider(GetType(LicFileLicenseProvider))> _
Public Class S1RenderConnectionLine
    Inherits RenderRectangle

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub DrawShape(ByVal g As Drawing.Graphics, ByVal drawBoundsPx As Drawing.Rectangle, _
                                      ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As PageDrawParams)
        ' The shape's context is its render fragment. The parent's child at the fragment's own
        ' index gives the render object whose UserData holds the width and color.
        Dim rf = TryCast(shapeParams.Context, RenderFragment)
        Dim rt = rf.Parent

        'value is always in points
        Dim args() As String = rt.Children(rf.IndexInParent).RenderObject.UserData.ToString().Split(New [Char]() {" "c})

        Dim rc As Color
        Dim sColor As String = args(1)
        ' UserData is "width color" split on single spaces, for example "1.5 Red".
        Dim sWidth As Object = args(0)

        ' A comma list with exactly three parts is read as R,G,B. With more parts the first is
        ' skipped and the next three are R,G,B, so "255,10,20,30" gives 10,20,30. Each part must
        ' fit in a Byte, and text without a comma is taken as a color name.
        If (sColor.IndexOf(","c) >= 0) Then
            Dim pieces() As String = Split(sColor, ",")
            If UBound(pieces) = 2 Then
                rc = Color.FromArgb(CByte(pieces(0)), CByte(pieces(1)), CByte(pieces(2)))
            Else
                rc = Color.FromArgb(CByte(pieces(1)), CByte(pieces(2)), CByte(pieces(3)))
            End If
        Else
            rc = Color.FromName(sColor)
        End If

        Dim f As New Drawing.Font("Arial", 8)
        g.DrawString("Line", f, Brushes.Transparent, New Drawing.PointF(0, 0))

        Dim fh As Single = f.GetHeight(g) / 2.0!

        ' A strip fh wide at the right edge, full height. fh is half the 8 pt line height in
        ' device pixels, for example 14 px gives 7.
        Dim rect As New Drawing.Rectangle(CType(drawBoundsPx.Right - fh, Integer), drawBoundsPx.Top, CType(fh, Integer), drawBoundsPx.Height)

        Dim pen As New Drawing.Pen(rc)
        pen.Width = CType(sWidth, Single)

        ' Arc from the strip's top-right point, counterclockwise to its left side fh lower. The
        ' vertical line and the lower arc, which ends at the bottom-right point, finish a bracket
        ' that opens to the right.
        g.DrawArc(pen, rect.Left, rect.Top, rect.Width * 2, rect.Width * 2, -90, -90)
        g.DrawLine(pen, rect.Left, rect.Top + rect.Width, rect.Left, rect.Bottom - rect.Width)
        g.DrawArc(pen, rect.Left, rect.Bottom - (rect.Width * 2), (rect.Width * 2), rect.Width * 2, -180, -90)
        pen.Dispose()
        f.Dispose()
    End Sub
End Class
End Namespace
