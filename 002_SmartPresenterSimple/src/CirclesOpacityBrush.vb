' Builds a radial opacity mask of ten concentric rings that turn opaque one by one as Position
' runs from 0 to 1. The rings turn opaque in the shuffled order held in rs. The constructor
' creates the stops, all transparent, and PositionChanged recolours them.
Imports System.Windows
Imports System.Windows.Media

Public Class CirclesOpacityBrush : Inherits OpacityBrush

    Friend Shared rs() As Integer = New Integer(9) {3, 8, 5, 0, 9, 6, 1, 7, 2, 4}

    '*******************************************************************
    Private B As New RadialGradientBrush()
    Sub New()
        MyBase.New(New RadialGradientBrush)
        B = Me.Brush
        B.RelativeTransform = New ScaleTransform(1.4, 1.4, 0.5, 0.5)
        For i = 0 To 9
            B.GradientStops.Add(New GradientStop(Colors.Transparent, (i + 0.5) / 10))
        Next
    End Sub
    Public Property GradientOrigin As Point
        Get
            Return Me.B.GradientOrigin
        End Get
        Set(value As Point)
            Me.B.GradientOrigin = value
            ' Assumes RelativeTransform is still the ScaleTransform set in New. The point's X and
            ' Y become its scale center.
            CType(Me.B.RelativeTransform, ScaleTransform).CenterX = value.X
            CType(Me.B.RelativeTransform, ScaleTransform).CenterY = value.Y
        End Set
    End Property
    Friend Overrides Sub PositionChanged()
        For i As Integer = 0 To rs.Length - 1
            ' Each ring's alpha ramps over two units of pos, one unit after the ring before it. At
            ' Position 0.5, pos is 4.5, so stops 3, 8, 5 and 0 are opaque, stop 9 gets alpha 191,
            ' stop 6 gets 64 and the rest stay transparent.
            Dim pos = -1 + Me.Position * 11
            Dim G = B.GradientStops(rs(i))
            Dim A = pos - i
            If A < -1 Then G.Color = Color.FromArgb(0, 0, 0, 0) : Continue For
            If A > 1 Then G.Color = Color.FromArgb(255, 0, 0, 0) : Continue For

            A = (A + 1) / 2
            G.Color = Color.FromArgb(Math.Round(255 * A), 0, 0, 0)
        Next
    End Sub
End Class
