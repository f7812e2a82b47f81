' Makes its RunItem leave by opening a transparent gap from its horizontal centre outward while
' stretching it sideways. A four-stop horizontal gradient serves as the opacity mask, with white
' stops at the outer edges and transparent stops on the inside. Each frame moves the stops and
' sets a horizontal scale. On completion opacity and scale are reset before the item is hidden.
Imports System.Windows
Imports System.Windows.Media

Public Class SplitLeaveAnimation
    Inherits AnimationEffect

    Public Mask As LinearGradientBrush
    Public Sub New()
        MyBase.New(2)

        ' The stops go white, transparent, transparent, white along a left-to-right axis. An
        ' opacity mask hides the item wherever the brush is transparent, so the inner pair marks
        ' the gap.
        Mask = New LinearGradientBrush
        Mask.GradientStops = New System.Windows.Media.GradientStopCollection
        Mask.GradientStops.Add(New GradientStop(Colors.White, -0.1))
        Mask.GradientStops.Add(New GradientStop(Colors.Transparent, 0))
        Mask.GradientStops.Add(New GradientStop(Colors.Transparent, 1))
        Mask.GradientStops.Add(New GradientStop(Colors.White, -0.1))
        Mask.StartPoint = New Point(0, 0)
        Mask.EndPoint = New Point(1, 0)


    End Sub

    Public Overrides Sub ChangeValues()
        InternalChangeValues(CurrentRatio)
    End Sub
    Public Sub InternalChangeValues(nv As Double)

        Dim r, val As Double
        ' nv runs 0 to 1 and r runs 1 to 0, so the horizontal scale 2 - r goes from 1 to 2.
        r = 1 - nv
        Values(0).SetValue(1 - r) 'From 0 to 1
        Values(1).SetValue(New Point(2 - r, 1))

        ' Clamping to 0.5 keeps the left pair on the left half and the right pair on the right
        ' half. At nv 0.5, val is 0.2 and the stops sit at 0.2, 0.3, 0.7 and 0.8. At nv 1 they sit
        ' at -0.1, 0, 1 and 1.1, which leaves the whole item transparent.
        val = -0.1 + 0.6 * r
        Mask.GradientStops(0).Offset = Math.Min(0.5, val)
        Mask.GradientStops(1).Offset = Math.Min(0.5, val + 0.1)
        Mask.GradientStops(2).Offset = Math.Max(0.5, 1 - (val + 0.1))
        Mask.GradientStops(3).Offset = Math.Max(0.5, 1 - val)
    End Sub
    Private Sub FadeAndMoveLeaveAnimation_OnStart(sender As Object, e As EventArgs) Handles Me.OnStart
        Dim item As RunItem
        item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)

        InternalChangeValues(0)
        ChangeValues()

    End Sub

    Private Sub EllipseLeaveAnimation_OnComplete(sender As Object, e As EventArgs) Handles Me.OnComplete
        Dim item As RunItem
        item = CType(Target, RunItem)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))

        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub

End Class
