' Builds a transition that captures what is currently shown, switches the target to its next frame
' underneath, and then fades and enlarges the capture until it is gone.
' FadeAndZoomTransitionEffect creates FadeAndZoomTransitionAnimation instances and saves one
' EnableAnimation flag after the base data. Its ApplyEffect places the visuals into the target's
' back and front layers. The animation owns PostVisual, a Border holding a single ScaleTransform,
' and ChangeValues sets its opacity and scale from CurrentRatio. When the play ends, the captured
' image is dropped from the border's brush.
Imports WPFControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class FadeAndZoomTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Fade And Zoom", EffectType.Transition, False, Nothing,
                   New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    ''' <summary>
    ''' Each call builds a new animation object, so two transitions never share one PostVisual
    ''' border.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim ans As New FadeAndZoomTransitionAnimation(Me)
        ans.SetData(data)
        Return ans
    End Function

    ''' <summary>
    ''' The video flag is ignored, so this transition builds the same visuals either way.
    ''' </summary>
    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function


    ''' <summary>
    ''' EnableAnimation defaults to True. LoadData starts from this data, so the key exists before
    ''' it is overwritten.
    ''' </summary>
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim res As New AnimationEffectData(Me)
        res.Add("EnableAnimation", True)
        Return res
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    ''' <summary>
    ''' Reads in the same order that SaveData writes: the base data first, then the single
    ''' EnableAnimation bool.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim res As AnimationEffectData = GetNewData()
        res.LoadData(s)
        res("EnableAnimation") = FileIO.ReadBool(s)
        Return res
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteBool(s, CBool(data("EnableAnimation")))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
    End Function


    ''' <summary>
    ''' The current render must be captured before SetCurrentFrame switches frames, so the front
    ''' border shows the outgoing picture while the back layer holds PreVisual. Freezing the bitmap
    ''' makes it immutable, so the brush can hold it without tracking changes.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        targ.TransitionTarget.StopCanvasAnimation()
        Dim InitialFrame As Imaging.BitmapSource = targ.TransitionTarget.CaptureCurrentRender()
        InitialFrame.Freeze()
        DirectCast(targ.PostVisual, Border).Background = New ImageBrush(InitialFrame)

        ' Resets opacity and scale so that a replayed transition starts from the full-size, fully
        ' opaque capture.
        ResetPrePostVisuals(eff)
        targ.TransitionTarget.GetBackAnim.Child = targ.PreVisual
        targ.TransitionTarget.GetFrontAnim.Child = targ.PostVisual
        ' Forces a layout pass on the border now that it sits in the front layer.
        DirectCast(targ.PostVisual, Border).UpdateLayout()

        targ.TransitionTarget.SetCurrentFrame(targ.GetTrargetFrame)
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    ''' <summary>
    ''' Children(0) must be the ScaleTransform that the animation's constructor adds. Any other
    ''' transform layout makes these casts throw.
    ''' </summary>
    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        CType(targ.PostVisual, Border).Opacity = 1
        DirectCast(DirectCast(CType(targ.PostVisual, Border).RenderTransform, TransformGroup).Children(0), ScaleTransform).ScaleX = 1
        DirectCast(DirectCast(CType(targ.PostVisual, Border).RenderTransform, TransformGroup).Children(0), ScaleTransform).ScaleY = 1
    End Sub

    ''' <summary>
    ''' Detaches the children of both layers so the transition visuals stop covering the target.
    ''' </summary>
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        targ.TransitionTarget.GetBackAnim.Child = Nothing
        targ.TransitionTarget.GetFrontAnim.Child = Nothing
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
    End Sub
End Class

Public Class FadeAndZoomTransitionAnimation
    Inherits TransitionAnimation

    ''' <summary>
    ''' RenderTransformOrigin (0.5, 0.5) makes the zoom grow from the centre. The cache thresholds
    ''' let WPF reuse a cached rendering while the scale stays between 0.33 and 3, which covers the
    ''' 1 to 2 range that ChangeValues uses.
    ''' </summary>
    Public Sub New(getter As AnimationEffectGetter)
        MyBase.New(0, getter)

        PostVisual = New Border
        CType(PostVisual, Border).RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
        Dim trg As New TransformGroup
        CType(PostVisual, Border).RenderTransform = trg
        trg.Children.Add(New ScaleTransform(1, 1))
        RenderOptions.SetCacheInvalidationThresholdMaximum(PostVisual, 3)
        RenderOptions.SetCacheInvalidationThresholdMinimum(PostVisual, 0.33)
        RenderOptions.SetCachingHint(PostVisual, CachingHint.Cache)
    End Sub


    Public Overrides Sub ChangeValues()
        ' A Bezier curve starts at its first control value and ends at its last, so v runs from 0
        ' at ratio 0 to 1 at ratio 1. At the end, opacity is 0 and the capture is drawn at twice
        ' its size.
        Dim v As Double = Math2D.BezierInterPolate4(0, 0, 0, 1, CurrentRatio)
        CType(PostVisual, Border).Opacity = 1 - v
        Dim trg As ScaleTransform = DirectCast(DirectCast(CType(PostVisual, Border).RenderTransform, TransformGroup).Children(0), ScaleTransform)
        trg.ScaleX = 1 + v
        trg.ScaleY = 1 + v
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' After the play the capture is no longer needed. Clearing the brush source removes the
    ''' border's reference to the bitmap, and a collection is then forced to reclaim it.
    ''' </summary>
    Private Sub FadeAndZoomTransitionAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnEnded
        If TypeOf CType(PostVisual, Border).Background Is ImageBrush Then
            If Not DirectCast(CType(PostVisual, Border).Background, ImageBrush).ImageSource Is Nothing Then
                Dim bimgsrc As ImageSource = DirectCast(CType(PostVisual, Border).Background, ImageBrush).ImageSource
                DirectCast(CType(PostVisual, Border).Background, ImageBrush).ImageSource = Nothing
                GC.SuppressFinalize(bimgsrc)
                bimgsrc = Nothing
                GC.Collect()
            End If
        End If
    End Sub

End Class
