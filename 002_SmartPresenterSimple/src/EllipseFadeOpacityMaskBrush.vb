' Grows an opaque ellipse outward from the centre as Position rises, with a soft edge 0.1 wide.
Imports System.Windows.Media

Public Class EllipseFadeOpacityMaskBrush : Inherits OpacityBrush

    Sub New()
        MyBase.New(New RadialGradientBrush(Colors.Black, Colors.Transparent))
        CType(Me.Brush, RadialGradientBrush).GradientStops(0).Offset = -0.1
        CType(Me.Brush, RadialGradientBrush).GradientStops(1).Offset = 0.0
        CType(Me.Brush, RadialGradientBrush).RelativeTransform = New ScaleTransform(1.4, 1.4, 0.5, 0.5)
        PositionChanged()
    End Sub

    Friend Overrides Sub PositionChanged()
        ' Scaling by 1.1 lets the transparent stop pass offset 1 at Position 1, so the whole
        ' ellipse turns opaque.
        Dim pos As Double = Me.Position * 1.1
        CType(Me.Brush, RadialGradientBrush).GradientStops(0).Offset = pos - 0.1
        CType(Me.Brush, RadialGradientBrush).GradientStops(1).Offset = pos
    End Sub
End Class
