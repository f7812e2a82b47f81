' Reveals the target item through a line-pattern opacity mask: each frame keeps the item visible
' and copies the animation's current ratio into the mask position. On start, opacity, scale,
' rotation and translation are reset to neutral values before the first frame is applied.
Imports System.Windows

Public Class RandomLinesEnteranceAnimation : Inherits AnimationEffect
    Public Mask As LinesOpacityBrush

    Sub New()
        MyBase.New(0)
        Mask = New LinesOpacityBrush
    End Sub

    Public Overrides Sub ChangeValues()
        Dim item As RunItem = Target
        item.ItemOpacity.VisibleProp.SetValue(True)
        Mask.Position = CurrentRatio
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)

        Mask.direction = data("Direction")
    End Sub

    Private Sub AppearEnteranceAnimation_OnStart(sender As Object, e As System.EventArgs) Handles Me.OnStart
        Dim item As RunItem = Target


        item.ItemOpacity.VisibleProp.SetValue(True)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))

        ChangeValues()
    End Sub
End Class
