' Reveals the target RunItem through an EllipseFadeOpacityMaskBrush: each update keeps the item
' visible and moves the mask's Position to CurrentRatio. On start it resets opacity, scale,
' rotation and translation, so only the mask decides how much of the item shows.
Imports System.Windows

Public Class EllipseEnteranceAnimation
    Inherits AnimationEffect
    Public Mask As EllipseFadeOpacityMaskBrush
    Public Sub New()
        MyBase.New(0)
        Mask = New EllipseFadeOpacityMaskBrush()
    End Sub
    Public Overrides Sub ChangeValues()
        With CType(Target, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
            Mask.Position = CurrentRatio
        End With
    End Sub

    Private Sub AppearEnteranceAnimation_OnStart(ByVal sender As Object, ByVal e As EventArgs) Handles Me.OnStart
        With CType(Target, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
            ChangeValues()
        End With
    End Sub
End Class
