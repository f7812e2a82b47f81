' Stand-in for the WPFControls control library, written from the program's callers.
' Plane geometry helpers. Angles are in degrees, measured like Math.Atan2 in screen space (y down),
' so a positive angle turns the same way as a RotateTransform.
Public Class Math2D

    Public Shared Function GetDistance(p1 As Point, p2 As Point) As Double
        Return Math.Sqrt((p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2)
    End Function

    ' Angle of the direction p1 -> p2, in -180..180.
    Public Shared Function GetAngle(p1 As Point, p2 As Point) As Double
        Return Math.Atan2(p2.Y - p1.Y, p2.X - p1.X) * 180 / Math.PI
    End Function

    ' The point at distance from p in the direction angle.
    Public Shared Function GetPointAt(p As Point, distance As Double, angle As Double) As Point
        Dim a = angle * Math.PI / 180
        Return New Point(p.X + distance * Math.Cos(a), p.Y + distance * Math.Sin(a))
    End Function

    ' The point at distance from p toward target.
    Public Shared Function GetPointAt(p As Point, distance As Double, target As Point) As Point
        Return GetPointAt(p, distance, GetAngle(p, target))
    End Function

    ' Linear interpolation: ratio 0 gives p1, 1 gives p2; other ratios extrapolate.
    Public Shared Function GetPointAt(p1 As Point, p2 As Point, ratio As Double) As Point
        Return New Point(p1.X + (p2.X - p1.X) * ratio, p1.Y + (p2.Y - p1.Y) * ratio)
    End Function

    ' p rotated by angle around center, and its distance from center multiplied by scale.
    Public Shared Function GetPointAt(center As Point, p As Point, angle As Double, scale As Double) As Point
        Dim a = angle * Math.PI / 180, x = p.X - center.X, y = p.Y - center.Y
        Return New Point(center.X + (x * Math.Cos(a) - y * Math.Sin(a)) * scale, center.Y + (x * Math.Sin(a) + y * Math.Cos(a)) * scale)
    End Function

    ' One-dimensional cubic Bezier value at t for the control values v0..v3.
    Public Shared Function BezierInterPolate4(v0 As Double, v1 As Double, v2 As Double, v3 As Double, t As Double) As Double
        Dim u = 1 - t
        Return u * u * u * v0 + 3 * u * u * t * v1 + 3 * u * t * t * v2 + t * t * t * v3
    End Function

    ' Quadratic Bezier point at t.
    Public Shared Function BezierInterPolate3(p0 As Point, p1 As Point, p2 As Point, t As Double) As Point
        Dim u = 1 - t
        Return New Point(u * u * p0.X + 2 * u * t * p1.X + t * t * p2.X, u * u * p0.Y + 2 * u * t * p1.Y + t * t * p2.Y)
    End Function

    ' count + 1 evenly spaced (in t) points of a cubic Bezier; the start point is left out unless includeStart.
    Public Shared Function GetBezierPoints4(p0 As Point, p1 As Point, p2 As Point, p3 As Point, count As Integer, includeStart As Boolean) As Point()
        Dim res As New List(Of Point)
        For i = If(includeStart, 0, 1) To count
            Dim t = i / count
            res.Add(New Point(BezierInterPolate4(p0.X, p1.X, p2.X, p3.X, t), BezierInterPolate4(p0.Y, p1.Y, p2.Y, p3.Y, t)))
        Next
        Return res.ToArray()
    End Function

    ' Bounding box of the points (Rect.Empty for none).
    Public Shared Function GetRectfromPoints(points As IEnumerable(Of Point)) As Rect
        If Not points.Any() Then Return Rect.Empty
        Return New Rect(New Point(points.Min(Function(p) p.X), points.Min(Function(p) p.Y)), New Point(points.Max(Function(p) p.X), points.Max(Function(p) p.Y)))
    End Function

    ' The largest rect of the aspect of size that fits in bounds, centred.
    Public Shared Function GetUniformRect(bounds As Rect, size As Size) As Rect
        Return ScaleCentered(bounds, size, Math.Min(bounds.Width / size.Width, bounds.Height / size.Height))
    End Function

    ' The smallest rect of the aspect of size that covers bounds, centred.
    Public Shared Function GetUniformFillRect(bounds As Rect, size As Size) As Rect
        Return ScaleCentered(bounds, size, Math.Max(bounds.Width / size.Width, bounds.Height / size.Height))
    End Function

    Private Shared Function ScaleCentered(bounds As Rect, size As Size, k As Double) As Rect
        If Double.IsNaN(k) OrElse Double.IsInfinity(k) Then k = 0
        Dim w = size.Width * k, h = size.Height * k
        Return New Rect(bounds.X + (bounds.Width - w) / 2, bounds.Y + (bounds.Height - h) / 2, w, h)
    End Function

    ' Cumulative ratios for consecutive lengths: n lengths give n + 1 values from 0 to 1.
    Public Shared Function GetRatiosFromLengths(lengths() As Double) As Double()
        Dim res(lengths.Length) As Double, total = lengths.Sum()
        For i = 0 To lengths.Length - 1
            res(i + 1) = res(i) + If(total > 0, lengths(i) / total, 1.0 / lengths.Length)
        Next
        If lengths.Length > 0 Then res(lengths.Length) = 1
        Return res
    End Function

    ' For a ratio in 0..1 and the result of GetRatiosFromLengths: X is the segment index, Y the ratio within it.
    Public Shared Function GetRatioFromRatios(ratios() As Double, ratio As Double) As Point
        If ratios.Length < 2 Then Return New Point(0, 0)
        ratio = Math.Max(0, Math.Min(1, ratio))
        Dim i = 0
        While i < ratios.Length - 2 AndAlso ratio > ratios(i + 1)
            i += 1
        End While
        Dim len = ratios(i + 1) - ratios(i)
        Return New Point(i, If(len > 0, (ratio - ratios(i)) / len, 0))
    End Function

    ' Intersection of the line through a1, a2 with the line through b1, b2 (a1 when parallel).
    Public Shared Function RightIntersectLines(a1 As Point, a2 As Point, b1 As Point, b2 As Point) As Point
        Dim d1 = a2 - a1, d2 = b2 - b1
        Dim den = d1.X * d2.Y - d1.Y * d2.X
        If den = 0 Then Return a1
        Dim t = ((b1.X - a1.X) * d2.Y - (b1.Y - a1.Y) * d2.X) / den
        Return a1 + d1 * t
    End Function

    ' True when p lies on the right of the direction p1 -> p2 as seen on screen.
    Public Shared Function PointOnRight(p1 As Point, p2 As Point, p As Point) As Boolean
        Return (p2.X - p1.X) * (p.Y - p1.Y) - (p2.Y - p1.Y) * (p.X - p1.X) > 0
    End Function

End Class
