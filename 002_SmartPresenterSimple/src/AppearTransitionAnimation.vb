Public Class AppearTransitionAnimation
    Inherits TransitionAnimation

    Public Sub New(ByVal getter As AnimationEffectGetter)
        ' No values are interpolated, so ChangeValues has nothing to do.
        MyBase.New(0, getter)
    End Sub

    Public Overrides Sub ChangeValues()

    End Sub

    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    Private Sub FadeAndZoomTransitionAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnEnded

    End Sub
End Class
