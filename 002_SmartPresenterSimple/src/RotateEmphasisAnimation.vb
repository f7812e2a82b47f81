' Writes one rotation value from the eased ratio e = Math2D.BezierInterPolate4(0, 1, 1, 1,
' CurrentRatio). When ToLeft is set the value is 720 − 720e (for example, 360 at e = 0.5);
' otherwise it is −720e.
Imports WPFControls

Public Class RotateEmphasisAnimation
    Inherits AnimationEffect
    Public ToLeft As Boolean = True

    Public Sub New()
        MyBase.New(1)
    End Sub
    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub
    Public Overrides Sub ChangeValues()
        Dim d As Double
        Dim n As Double = CurrentRatio
        d = Math2D.BezierInterPolate4(0, 1, 1, 1, n)
        If ToLeft Then
            d = 720 - 720 * d
        Else
            d = -720 * d
        End If
        Values(0).SetValue(d)
    End Sub


End Class
