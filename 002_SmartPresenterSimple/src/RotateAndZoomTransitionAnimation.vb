' Plays a zoom-and-spin transition with a Border that holds a snapshot of the old frame. As
' progress grows, the Border fades out, scales up towards double size and turns up to 45 degrees.
' RotateAndZoomTransitionEffect.ApplyFreeEffect supplies the snapshot, and OnEnded drops it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFControls

Public Class RotateAndZoomTransitionAnimation
    Inherits TransitionAnimation

    Sub New(ByVal getter As AnimationEffectGetter)
        MyBase.New(0, getter)
        PostVisual = New Border
        ' With the origin at the centre, scaling and rotation happen around the middle of the
        ' snapshot rather than its top-left corner.
        CType(PostVisual, Border).RenderTransformOrigin = New Point(0.5, 0.5)
        Dim rtgroup As New System.Windows.Media.TransformGroup
        CType(PostVisual, Border).RenderTransform = rtgroup

        ' Order matters here: ChangeValues and ResetPrePostVisuals fetch the scale at index 0 and
        ' the rotation at index 1.
        rtgroup.Children.Add(New System.Windows.Media.ScaleTransform(1, 1))
        rtgroup.Children.Add(New System.Windows.Media.RotateTransform())


        RenderOptions.SetCacheInvalidationThresholdMaximum(PostVisual, 3.0)
        RenderOptions.SetCacheInvalidationThresholdMinimum(PostVisual, 0.33)
        RenderOptions.SetCachingHint(PostVisual, CachingHint.Cache)

    End Sub
    Public RotateRight As Boolean
    Public Overrides Sub ChangeValues()
        Dim bez As Double = Math2D.BezierInterPolate4(0, 0, 0, 1, CurrentRatio)

        ' At bez 0.5 this gives opacity 0.5, scale 1.5 and an angle of 22.5 degrees, or -22.5 when
        ' RotateRight is False.
        CType(PostVisual, Border).Opacity = 1 - bez
        Dim RTGroup As System.Windows.Media.TransformGroup = CType(PostVisual, Border).RenderTransform
        Dim Sc As System.Windows.Media.ScaleTransform = RTGroup.Children(0)
        Dim Rt As System.Windows.Media.RotateTransform = RTGroup.Children(1)

        Sc.ScaleX = 1 + bez
        Sc.ScaleY = 1 + bez
        Rt.Angle = If(RotateRight, 45, -45) * bez

    End Sub

    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
        RotateRight = data.GetValue("RotateRight")


    End Sub
    Private Sub FadeRotateAndZoomTransitionAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.OnEnded
        ' Only an ImageBrush that holds a bitmap is released: its source is cleared and a garbage
        ' collection is forced.
        If TypeOf CType(PostVisual, Border).Background Is ImageBrush Then
            If CType(CType(PostVisual, Border).Background, ImageBrush).ImageSource IsNot Nothing Then

                Dim source As ImageSource = CType(CType(PostVisual, Border).Background, ImageBrush).ImageSource
                CType(CType(PostVisual, Border).Background, ImageBrush).ImageSource = Nothing
                GC.SuppressFinalize(source)
                source = Nothing
                GC.Collect()
            End If
        End If
    End Sub


End Class
