''' <summary>
''' Writes one value that falls linearly from 1 to 0 over the first half of the run and rises back
''' to 1 over the second half. For example, CurrentRatio 0.25 and 0.75 both give 0.5.
''' </summary>
Public Class FadeEmphasisAnimation
    Inherits AnimationEffect
    Public ToLeft As Boolean = True

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        Dim r As Double = CurrentRatio
        Dim dis As Double
        If r < 0.5 Then
            dis = 1 - r * 2
        Else
            dis = (r - 0.5) * 2
        End If
        Values(0).SetValue(dis)
    End Sub



End Class
