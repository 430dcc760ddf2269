Imports System.Windows
Imports System.Windows.Media

Namespace BelveNex.Controls

    ''' <summary>
    ''' A round progress mark: a circle whose filled slice grows clockwise from the top as Value
    ''' goes from 0 to 100.
    ''' </summary>
    Public Class CircularProgress
        Inherits FrameworkElement

        ''' <summary>
        ''' AffectsRender makes every change of Value invalidate the visual so OnRender draws again;
        ''' the default 0 shows only the empty circle.
        ''' </summary>
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Double), GetType(CircularProgress),
            New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender))

        ''' <summary>The percentage done, 0 to 100; values outside are drawn as the nearest end.</summary>
        Public Property Value As Double
            Get
                Return CDbl(GetValue(ValueProperty))
            End Get
            Set(value As Double)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            ' The smaller side sets the radius so the circle always fits; before layout, or at
            ' zero size, the radius is 0 and nothing is drawn.
            Dim radius As Double = Math.Min(ActualWidth, ActualHeight) / 2
            If radius <= 0 Then Return
            Dim center As New Point(ActualWidth / 2, ActualHeight / 2)
            Dim fill As Brush = SystemColors.HighlightBrush
            ' The background disc and its outline go first so the slice paints over them.
            drawingContext.DrawEllipse(SystemColors.ControlBrush, New Pen(SystemColors.ControlDarkBrush, 1), center, radius, radius)

            ' Clamped to 0..1, so Value 150 gives 1 and -5 gives 0.
            Dim fraction As Double = Math.Max(0, Math.Min(100, Value)) / 100
            ' A full turn would end the arc where it starts, so a whole filled ellipse stands in
            ' for it.
            If fraction >= 1 Then
                drawingContext.DrawEllipse(fill, Nothing, center, radius, radius)
            ElseIf fraction > 0 Then
                ' The angle runs clockwise from the top; y subtracts the cosine because screen y
                ' grows downward, so Value 25 gives π/2 and an arc end at the rightmost point.
                Dim angle As Double = fraction * 2 * Math.PI
                Dim arcEnd As New Point(center.X + radius * Math.Sin(angle), center.Y - radius * Math.Cos(angle))
                Dim slice As New StreamGeometry
                Using context As StreamGeometryContext = slice.Open()
                    ' The figure is filled and closed, so the closing edge back to the centre
                    ' completes the wedge.
                    context.BeginFigure(center, True, True)
                    context.LineTo(New Point(center.X, center.Y - radius), False, False)
                    ' Past half, the large-arc flag takes the long way round, e.g. Value 75 sweeps
                    ' 270 degrees.
                    context.ArcTo(arcEnd, New Size(radius, radius), 0, fraction > 0.5, SweepDirection.Clockwise, False, False)
                End Using
                slice.Freeze()
                drawingContext.DrawGeometry(fill, Nothing, slice)
            End If
        End Sub
    End Class

End Namespace
