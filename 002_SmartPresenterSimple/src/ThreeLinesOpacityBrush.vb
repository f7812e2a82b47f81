Imports System.Windows.Media

Public Class ThreeLinesOpacityBrush : Inherits OpacityBrush

    Private B As LinearGradientBrush

    Sub New()
        MyBase.New(New LinearGradientBrush)
        B = Me.Brush
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(255, 0, 0, 0), 0))
        B.GradientStops.Add(New GradientStop(Color.FromArgb(0, 0, 0, 0), 0))
        PositionChanged()
    End Sub
    Friend Overrides Sub PositionChanged()
        ' pos runs from -0.6 to 1. At Position 0 the last stop sits at 0, so the area is
        ' transparent. At Position 1 the first stop sits at 1, and everything before it takes stop
        ' 0's opaque colour.
        Dim pos As Double = -0.6 + 1.6 * Position
        B.GradientStops(0).Offset = pos
        B.GradientStops(1).Offset = pos
        B.GradientStops(2).Offset = pos + 0.05
        B.GradientStops(3).Offset = pos + 0.05
        B.GradientStops(4).Offset = pos + 0.2
        B.GradientStops(5).Offset = pos + 0.2
        B.GradientStops(6).Offset = pos + 0.3
        B.GradientStops(7).Offset = pos + 0.3
        B.GradientStops(8).Offset = pos + 0.4
        B.GradientStops(9).Offset = pos + 0.4
        B.GradientStops(10).Offset = pos + 0.55
        B.GradientStops(11).Offset = pos + 0.55
        B.GradientStops(12).Offset = pos + 0.6
        B.GradientStops(13).Offset = pos + 0.6
    End Sub
End Class
