' Split entrance animation: a horizontal gradient opacity mask is white at both edges and
' transparent in the middle, and the white widens from the sides toward the centre as the ratio
' grows. Over the same run Values(1) moves a horizontal scale from 2 to 1 and Values(0) moves from
' 1 to 0.
Imports System.Windows
Imports System.Windows.Media

Public Class SplitEnteranceAnimation : Inherits AnimationEffect
    Public Mask As LinearGradientBrush
    Sub New()
        MyBase.New(2)
        Mask = New LinearGradientBrush()

        Mask.GradientStops = New Windows.Media.GradientStopCollection
        Mask.GradientStops.Add(New GradientStop(Colors.White, -0.1))
        Mask.GradientStops.Add(New GradientStop(Colors.Transparent, 0))
        Mask.GradientStops.Add(New GradientStop(Colors.Transparent, 1))
        Mask.GradientStops.Add(New GradientStop(Colors.White, -0.1))
        Mask.StartPoint = New Point(0, 0)
        Mask.EndPoint = New Point(1, 0)

    End Sub

    Public Overrides Sub ChangeValues()
        Dim item As RunItem = Target
        item.ItemOpacity.VisibleProp.SetValue(True)
        Values(0).SetValue(1.0F - CurrentRatio)
        Values(1).SetValue(New Point(2.0F - CurrentRatio, 1))

        ' Worked through: ratio 0 gives v = -0.1 and stops -0.1, 0, 1, 1.1, so everything between
        ' 0 and 1 is transparent. Ratio 0.5 gives stops 0.2, 0.3, 0.7, 0.8. Ratio 1 gives v = 0.5,
        ' all four stops clamp to 0.5, and the mask is white throughout.
        Dim v = (-0.1 + 0.6 * CurrentRatio)
        Mask.GradientStops(0).Offset = Math.Min(0.5, v)
        Mask.GradientStops(1).Offset = Math.Min(0.5, v + 0.1)
        Mask.GradientStops(2).Offset = Math.Max(0.5, 1 - (v + 0.1))
        Mask.GradientStops(3).Offset = Math.Max(0.5, 1 - (v))
    End Sub

    Private Sub AppearEnteranceAnimation_OnStart(sender As Object, e As System.EventArgs) Handles Me.OnStart
        Dim item As RunItem = Target
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.ItemOpacity.VisibleProp.SetValue(True)
        ChangeValues()
    End Sub
End Class
