' Builds an open PathGeometry outline from a ContentPresenter's rendered size. The outline runs
' down the left side, rounds into a bottom line under the content, then curves back up to the top
' past the right edge. Each dimension is floored at 10, and height is stretched by 1.4.
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class ContentToPathConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim cp As ContentPresenter = DirectCast(value, ContentPresenter)
        ' Sizes of 10 or less fall back to 10, with no 1.4 stretch; a 20-high, 50-wide presenter
        ' gives height 28 and width 50.
        Dim height As Double = If(cp.ActualHeight > 10, 1.4 * cp.ActualHeight, 10)
        Dim width As Double = If(cp.ActualWidth > 10, 1.0 * cp.ActualWidth, 10)

        Dim segs As New PathSegmentCollection(4)
        Dim pf As PathFigure
        Dim pg As PathGeometry

        segs.Add(New LineSegment(New Point(1, 0.7 * height), True))
        ' The bottom-left corner ends at x = 0.3 * height, so the rounding grows with the
        ' content's height.
        segs.Add(New BezierSegment(New Point(1, 0.9 * height), New Point(0.1 * height, height), New Point(0.3 * height, height), True))
        segs.Add(New LineSegment(New Point(width, height), True))
        ' The right flank rises to the top at x = width + 1.3 * height, beyond the content; with
        ' height 28 and width 50 that is 86.4.
        segs.Add(New BezierSegment(New Point(width + 0.6 * height, height), New Point(width + height, 0), New Point(width + height * 1.3, 0), True))

        ' False leaves the figure open, so no stroke is drawn back along the top edge.
        pf = New PathFigure(New Point(1, 0), segs, False)
        pg = New PathGeometry()
        pg.Figures.Add(pf)

        Return pg
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
