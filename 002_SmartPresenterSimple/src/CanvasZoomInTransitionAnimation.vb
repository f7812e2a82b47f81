' Zooms the canvas into the target frame while a snapshot of the old view fades out on top. The
' start handler stores the target frame; each ChangeValues call fades PostVisual and, while
' active, moves the canvas to a scaled frame.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class CanvasZoomInTransitionAnimation : Inherits TransitionAnimation
    Dim TF As AnimationFrame
    Sub New(ByVal getter As AnimationEffectGetter)
        MyBase.New(0, getter)
        PostVisual = New Border
        RenderOptions.SetCacheInvalidationThresholdMaximum(PostVisual, 3)
        RenderOptions.SetCacheInvalidationThresholdMinimum(PostVisual, 0.33)
        RenderOptions.SetCachingHint(PostVisual, CachingHint.Cache)
    End Sub

    Public Overrides Sub ChangeValues()
        Dim Val As Double = WPFControls.Math2D.BezierInterPolate4(0, 0, 0, 1, CurrentRatio)
        CType(PostVisual, Border).Opacity = 1 - Val
        If IsActive Then
            Dim f As AnimationFrame
            ' The scale grows from a tenth of the target scale to the full scale: at ratio 0 it is
            ' TF.Scale/10, at 0.5 it is TF.Scale/5.5, and at 1 it is TF.Scale.
            Dim e As Double = (TF.Scale) / (10 + (-9) * CurrentRatio)
            Dim c As Point = TransitionTarget.getFrameCenter(TF)
            f.TransX = -c.X
            c = TransitionTarget.getFrameCenter(TF)
            f.TransY = -c.Y
            f = TransitionTarget.GetFrameAt(e, TF.Rotation, New Point(f.TransX, f.TransY))

            ' When the eased value reaches 1, the exact target frame replaces the computed one.
            If Val = 1 Then f = TF
            TransitionTarget.SetCurrentFrame(f)
        End If
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' TF is set only here, so ChangeValues relies on OnStart having fired first.
    ''' </summary>
    Private Sub CanvasZoomInTransitionAnimation_OnStart(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnStart
        TF = GetTrargetFrame()
    End Sub
End Class
