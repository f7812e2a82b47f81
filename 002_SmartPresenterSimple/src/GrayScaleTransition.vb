' Builds a transition that captures the current picture, switches the target to its next frame,
' and applies a GrayScaleEffect shader to the capture. The shader's Progress follows CurrentRatio
' from 0 to 1. GrayScaleTransitionEffect creates the animation, persists one EnableAnimation flag
' after the base data, and wires the back and front layers in ApplyEffect. When the animation is
' built for video, the shader is created and driven but never attached to the border.
Imports WPFControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class GrayScaleTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("GrayScale", EffectType.Transition, False, Nothing,
                   New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function


    ''' <summary>
    ''' Without a video flag, the shader is attached to the border.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Return GetEffect(data, False)
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        ' forVideo is passed through to decide whether the shader is attached.
        Dim ans As New GrayScaleTransitionAnimation(Me, forVideo)
        ans.SetData(data)
        Return ans
    End Function


    ''' <summary>
    ''' Defaults EnableAnimation to True. LoadData starts from this data and then overwrites the
    ''' value.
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
    ''' The read order matches SaveData: the base data first, then the EnableAnimation bool.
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
    ''' The render is captured before SetCurrentFrame changes frames, so the front border keeps the
    ''' outgoing picture. Freezing makes the bitmap immutable while the brush holds it.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        targ.TransitionTarget.StopCanvasAnimation()
        Dim InitialFrame As Imaging.BitmapSource = targ.TransitionTarget.CaptureCurrentRender()
        InitialFrame.Freeze()
        DirectCast(targ.PostVisual, Border).Background = New ImageBrush(InitialFrame)

        ' Resets the shader before the visuals are placed.
        ResetPrePostVisuals(eff)
        targ.TransitionTarget.GetBackAnim.Child = targ.PreVisual
        targ.TransitionTarget.GetFrontAnim.Child = targ.PostVisual

        targ.TransitionTarget.SetCurrentFrame(targ.GetTrargetFrame)
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    ''' <summary>
    ''' Casts to GrayScaleTransitionAnimation, so it only works with animations created by this
    ''' getter. Setting Progress to 0 matches ChangeValues at ratio 0.
    ''' </summary>
    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        DirectCast(targ, GrayScaleTransitionAnimation).PSEffect.Progress = 0
    End Sub

    ''' <summary>
    ''' Detaches both layer children so the transition visuals no longer cover the target.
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

Public Class GrayScaleTransitionAnimation
    Inherits TransitionAnimation

    ''' <summary>
    ''' Kept in a field even when it is not attached, so ChangeValues and ResetPrePostVisuals can
    ''' always set Progress without a null check.
    ''' </summary>
    Friend PSEffect As GrayScaleEffect

    Public Sub New(getter As AnimationEffectGetter, adjustForVideo As Boolean)
        MyBase.New(0, getter)

        ' The cache hints let WPF reuse a cached rendering of the border while its scale stays
        ' between 0.33 and 3.
        PostVisual = New Border
        RenderOptions.SetCacheInvalidationThresholdMaximum(PostVisual, 3)
        RenderOptions.SetCacheInvalidationThresholdMinimum(PostVisual, 0.33)
        RenderOptions.SetCachingHint(PostVisual, CachingHint.Cache)
        PSEffect = New GrayScaleEffect
        If Not adjustForVideo Then CType(PostVisual, Border).Effect = PSEffect
    End Sub

    Public Overrides Sub ChangeValues()
        ' Progress equals the play ratio directly, for example 0.25 a quarter of the way through.
        PSEffect.Progress = CurrentRatio
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' Once the play ends, clearing the brush source drops the reference to the captured bitmap,
    ''' and a collection is forced to reclaim it.
    ''' </summary>
    Private Sub Me_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnEnded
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
