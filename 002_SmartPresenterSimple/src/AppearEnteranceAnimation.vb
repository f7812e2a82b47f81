' Plays an instant entrance: when the effect starts, it makes the target RunItem visible and
' resets it to full opacity, unit scale, no rotation and no translation.
Imports System.Windows

Public Class AppearEnteranceAnimation
    Inherits AnimationEffect

    ''' <summary>
    ''' Passes 0 to the base, and this class writes no Values entries, setting the item's properties
    ''' directly instead.
    ''' </summary>
    Public Sub New()
        MyBase.New(0)
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        With CType(Target, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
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
