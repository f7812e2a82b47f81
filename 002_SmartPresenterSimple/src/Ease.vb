' Maps a progress ratio, clamped to 0–1 and pre-eased, to an elastic value that overshoots 1 by
' easeRatio, swings back below 1 by half of easeRatio, then settles on exactly 1.
Imports WPFControls.Math2D

Public Class Ease
    Public Shared Function ElasticEase(ByVal ratio As Double, ByVal easeRatio As Double) As Double
        ratio = Math.Min(Math.Max(0.0R, ratio), 1.0R)
        ratio = BezierInterPolate4(0.0R, 0.4R, 1.0R, 1.0R, ratio)
        Dim FullCycleRatio As Double = 1.0R + easeRatio
        Dim MidCycleRatio As Double = easeRatio + (easeRatio / 2)
        Dim clip As Double = easeRatio / 2
        Dim MidCycleEnd As Double = FullCycleRatio - MidCycleRatio
        ' With easeRatio 0.2 the values are FullCycleRatio 1.2, MidCycleRatio 0.3, clip 0.1,
        ' MidCycleEnd 0.9 and EndCycleEnd 1.6. The eased ratio times 1.6 therefore climbs to 1.2,
        ' falls to 0.9, then rises to 1. A ratio of 1 gives 1.6, which reaches the last branch and
        ' returns exactly 1.
        Dim EndCycleEnd As Double = FullCycleRatio + MidCycleRatio + clip
        Dim Progress = ratio * EndCycleEnd
        If Progress < FullCycleRatio Then
            Progress = Progress / (FullCycleRatio)
            Progress = BezierInterPolate4(0.0R, 0.1, 0.9, 1.0R, Progress)
            Progress = Progress * FullCycleRatio
            Return Progress
        ElseIf Progress < FullCycleRatio + MidCycleRatio Then
            Progress = (Progress - FullCycleRatio) / MidCycleRatio
            Progress = BezierInterPolate4(0.0R, 0.1, 0.9, 1.0R, Progress)
            Progress = FullCycleRatio + (MidCycleEnd - FullCycleRatio) * Progress
            Return Progress
        ElseIf Progress < EndCycleEnd Then
            Progress = (Progress - (FullCycleRatio + MidCycleRatio)) / clip
            Progress = BezierInterPolate4(0.0R, 0.0R, 1.0R, 1.0R, Progress)
            Progress = MidCycleEnd + (1.0R - MidCycleEnd) * Progress
            Return Progress
        Else
            Progress = 1.0R
            Return Progress
        End If
    End Function
End Class
