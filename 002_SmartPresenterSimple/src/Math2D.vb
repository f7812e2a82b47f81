' Adds linear interpolation, a bounding rectangle for path nodes, and an easing function to
' WPFControls.Math2D. Smooth keeps one shared PathGeometry: a Bezier ramp from (0, acc*smoothness)
' down to (acc, 0), a straight line to (1-dec, 0), and a Bezier up to (1, dec*smoothness). It
' returns the X coordinate at fraction rat of that path's length. X therefore grows slowly along
' the curved ends and evenly along the line.
Imports System.Windows
Imports System.Windows.Media

Public MustInherit Class Math2D
    Inherits WPFControls.Math2D
    Public Shared Function Lerp(ByVal first As Double, ByVal last As Double, ByVal rat As Double) As Double
        Return first + (last - first) * rat
    End Function

    Public Overloads Shared Function GetRectfromPoints(ByVal nodes As List(Of PathNode)) As Rect
        Dim points As List(Of Point) = ShapeManager.GetPoints(nodes)
        Return WPFControls.Math2D.GetRectfromPoints(points.ToArray)
    End Function

    Public Shared Function Smooth(ByVal acc As Double, ByVal dec As Double, ByVal rat As Double) As Double
        Return Smooth(acc, dec, rat, 1)
    End Function

    Friend Shared PG As PathGeometry
    Public Shared Function Smooth(ByVal acc As Double, ByVal dec As Double, ByVal rat As Double, ByVal smoothness As Double) As Double

        ' When acc and dec together exceed 1, they are rescaled to sum to 1. For example, 0.6 and
        ' 0.6 become 0.5 and 0.5, which leaves the middle line with zero length.
        If acc + dec > 1 Then
            acc /= acc + dec
            dec = 1 - acc
        End If

        If PG Is Nothing Then
            PG = New PathGeometry
            PG.Figures = New PathFigureCollection
            PG.Figures.Add(New PathFigure)
            PG.Figures(0).StartPoint = New Point(0, acc * smoothness)
            PG.Figures(0).Segments.Add(New BezierSegment(New Point(0, 0), New Point(0, 0), New Point(acc, 0), True))
            PG.Figures(0).Segments.Add(New LineSegment(New Point(1 - dec, 0), True))
            PG.Figures(0).Segments.Add(New BezierSegment(New Point(1, 0), New Point(1, 0), New Point(1, dec * smoothness), True))
        End If
        ' The shared geometry is built only once, so every call rewrites its end points. Without
        ' this, the values from the first call would stay in effect.
        PG.Figures(0).StartPoint = New Point(0, acc * smoothness)
        CType(PG.Figures(0).Segments(0), BezierSegment).Point3 = New Point(acc, 0)
        CType(PG.Figures(0).Segments(1), LineSegment).Point = New Point(1 - dec, 0)
        CType(PG.Figures(0).Segments(2), BezierSegment).Point3 = New Point(1, dec * smoothness)

        Dim PT As Point
        Dim PTAN As Point = New Point(0.01, 0.01)
        PG.GetPointAtFractionLength(rat, PT, PTAN)
        Return PT.X

    End Function

End Class
