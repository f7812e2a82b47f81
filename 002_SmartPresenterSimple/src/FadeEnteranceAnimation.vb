' Fades the target RunItem in. On start it makes the item visible at opacity 0 and resets its
' scale, rotation and translation. Each update then writes Math2D.BezierInterPolate4(0, 0, 1, 1,
' CurrentRatio) into the single value slot, which the Fade entrance effect adds to OpacityProp.
Imports System.Windows
Imports WPFControls

Public Class FadeEnteranceAnimation
    Inherits AnimationEffect
    Dim s As New SpeedCalculator

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        With CType(Target, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
            Dim n As Double = Math2D.BezierInterPolate4(0, 0, 1, 1, CurrentRatio)
            Values(0).SetValue(n)
        End With
    End Sub

    Private Sub AppearEnteranceAnimation_OnStart(ByVal sender As Object, ByVal e As EventArgs) Handles Me.OnStart
        With CType(Target, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
            .ItemOpacity.OpacityProp.SetValue(0)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
            ChangeValues()
        End With
    End Sub
End Class
