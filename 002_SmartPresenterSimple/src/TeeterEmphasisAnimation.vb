' Writes a rocking value to one slot across five phases of the run. Each phase rescales its own
' ratio m to the range 0–1 and eases it with Math2D.BezierInterPolate4(0, 0, 1, 1, m), with an
' amplitude of max = 10.
Imports WPFControls

Public Class TeeterEmphasisAnimation
    Inherits AnimationEffect

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        Dim d As Double
        Dim n As Double = CurrentRatio
        Const r1 As Double = 0.125
        Const r2 As Double = r1 * 2
        Const r3 As Double = r1 * 3
        Const r4 As Double = r1 * 5
        Const r5 As Double = r1 * 7
        Const max As Double = 10
        Dim m As Double
        ' The phase bounds are 0.125, 0.375, 0.625 and 0.875, and as eased m goes from 0 to 1 the
        ' value moves 0→10, 10→−10, −10→10, 10→−10, then −10→0. For example, n = 0.5 gives m =
        ' (0.5 − 0.375) / 0.25 = 0.5.
        If n < r1 Then
            m = n / r1
            m = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            d = m * max
        ElseIf n < r3 Then
            m = (n - r1) / r2
            m = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            d = max - max * 2 * m
        ElseIf n < r4 Then
            m = (n - r3) / r2
            m = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            d = -max + max * 2 * m
        ElseIf n < r5 Then
            m = (n - r4) / r2
            m = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            d = max - max * 2 * m
        Else
            m = (n - r5) / r1
            m = Math2D.BezierInterPolate4(0, 0, 1, 1, m)
            d = -max + max * m
        End If
        Values(0).SetValue(d)
    End Sub


End Class
