' Entrance animation that reveals the target through a rectangle-pattern opacity mask, copying the
' current ratio into the mask position on every frame while keeping the item visible. The start
' handler resets opacity, scale, rotation and translation before applying the first frame. It has
' no direction setting.
Imports System.Windows

Public Class RectsEnteranceAnimation : Inherits AnimationEffect
    Public Mask As RectsOpacityMask

    Sub New()
        MyBase.New(0)
        Mask = New RectsOpacityMask
    End Sub

    Public Overrides Sub ChangeValues()
        Dim item As RunItem = Target

        item.ItemOpacity.VisibleProp.SetValue(True)
        Mask.Position = CurrentRatio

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
