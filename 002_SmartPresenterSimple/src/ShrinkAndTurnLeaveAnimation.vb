' Makes its RunItem leave by fading, shrinking and rotating it together through three value
' setters. The setters are bound to opacity, scale and rotation by ShrinkAndTurnLeaveEffect. The
' item is shown on start and restored to full opacity, unit scale and no rotation on completion
' before it is hidden.
Imports System.Windows

Public Class ShrinkAndTurnLeaveAnimation
    Inherits AnimationEffect


    Public Smoothness As Double
    Dim s As New SpeedCalculator
    Public Sub New()
        ' Three value slots: 0 opacity, 1 scale, 2 rotation in degrees.
        MyBase.New(3)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        If Smoothness < 0.1 Then Smoothness = 0.1
        If Smoothness > 1 Then Smoothness = 1
        Smoothness = 1
        s.Acceleration = 0
        s.Deceleration = Smoothness
        ' The eased ratio r drives all three values; for r = 0.5 this gives opacity 0.5, scale
        ' (0.5, 0.5) and a rotation of 90.
        Dim r = s.GetRatioAt(CurrentRatio)
        Values(0).SetValue(1 - r)
        Values(1).SetValue(New Point(1 - r, 1 - r))
        Values(2).SetValue(180 * r)
    End Sub
    Private Sub FadeAndMoveLeaveAnimation_OnStart(sender As Object, e As EventArgs) Handles Me.OnStart
        Dim item As RunItem
        item = CType(Target, RunItem)
        item.ItemOpacity.VisibleProp.SetValue(True)
        ChangeValues()
    End Sub

    Private Sub EllipseLeaveAnimation_OnComplete(sender As Object, e As EventArgs) Handles Me.OnComplete
        Dim item As RunItem
        item = CType(Target, RunItem)
        ' Restoring the transforms before hiding lets the item reappear at normal size if it is
        ' shown again later.
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.ItemOpacity.VisibleProp.SetValue(False)
    End Sub
End Class
