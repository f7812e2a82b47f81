' Writes a uniform Point(r, r) in two phases, using r1 = CurrentRatio × 2.9. The first 1/2.9 of
' the run grows by 1 + 0.5 × the eased r1. The rest settles by 1.5 − 0.5 × ElasticEase(m, 0.3),
' where m = (r1 − 1) / 1.9 reaches 1 at ratio 1.
Imports System.Windows
Imports WPFControls

Public Class GrowAndShrinkEmphasisAnimation
    Inherits AnimationEffect
    Public Smoothness As Double

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        Dim r As Double
        Dim r1 As Double = CurrentRatio * 2.9
        Dim m As Double
        If r1 < 1 Then
            m = r1 / 1
            r = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            r = 1 + 0.5 * r
        Else
            m = (r1 - 1) / 1.9
            r = 1.5 - 0.5 * Ease.ElasticEase(m, 0.3)
        End If
        Values(0).SetValue(New Point(r, r))
    End Sub

End Class
