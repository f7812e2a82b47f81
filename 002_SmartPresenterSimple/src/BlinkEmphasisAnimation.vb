''' <summary>
''' Drives one value slot that switches from 0 to -1 at the midpoint of the run, but only when the
''' target RunItem was visible at the moment the effect started. For example, a CurrentRatio of 0.4
''' writes 0 and 0.5 writes -1.
''' </summary>
Public Class BlinkEmphasisAnimation
    Inherits AnimationEffect
    Public ToLeft As Boolean = True
    Friend StartValue As Boolean

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        If Not StartValue Then Return
        Dim r As Double = CurrentRatio
        Dim dis As Double
        If r < 0.5 Then
            dis = 0
        Else
            dis = -1
        End If
        Values(0).SetValue(dis)
    End Sub

    Private Sub BlinkEmphasisAnimation_OnStart(sender As Object, e As System.EventArgs) Handles Me.OnStart
        StartValue = (DirectCast(Target, RunItem)).ItemOpacity.VisibleProp.Value
    End Sub

End Class
