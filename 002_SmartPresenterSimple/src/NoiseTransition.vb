' Builds a transition that captures the current picture, switches the target to its next frame,
' and runs a NoiseEffect shader on the capture. The shader's Progress goes from 1 down to 0.
' NoiseTransitionEffect creates NoiseTransitionAnimation instances, persists an EnableAnimation
' flag after the base data, and places the visuals in the back and front layers. In video mode the
' shader is still driven but is not attached.
Imports WPFControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class NoiseTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Noise", EffectType.Transition, False, Nothing,
                   New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function


    ''' <summary>
    ''' The non-video path, in which the shader is attached to the border.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Return GetEffect(data, False)
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        ' forVideo decides only whether the shader is attached to PostVisual.
        Dim ans As New NoiseTransitionAnimation(Me, forVideo)
        ans.SetData(data)
        Return ans
    End Function


    ''' <summary>
    ''' EnableAnimation starts as True. LoadData overwrites it after reading the base data.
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
    ''' This order must stay in step with SaveData: the base data, then one bool.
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
    ''' Capturing before SetCurrentFrame keeps the outgoing picture in the front border while the
    ''' target changes frames underneath. The bitmap is frozen so the brush holds an immutable
    ''' image.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        targ.TransitionTarget.StopCanvasAnimation()
        Dim InitialFrame As Imaging.BitmapSource = targ.TransitionTarget.CaptureCurrentRender()
        InitialFrame.Freeze()
        DirectCast(targ.PostVisual, Border).Background = New ImageBrush(InitialFrame)

        ' Puts the shader back to its start value before the visuals are shown.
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
    ''' Progress 1 is the start state, matching ChangeValues at ratio 0, where 1 - 0 = 1. The cast
    ''' means only NoiseTransitionAnimation instances are accepted.
    ''' </summary>
    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        DirectCast(targ, NoiseTransitionAnimation).PSEffect.Progress = 1
    End Sub

    ''' <summary>
    ''' Removes both layer children so the transition leaves nothing over the target.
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

Public Class NoiseTransitionAnimation
    Inherits TransitionAnimation

    ''' <summary>
    ''' Exists even in video mode, so ChangeValues and the reset can always set Progress.
    ''' </summary>
    Friend PSEffect As NoiseEffect

    Public Sub New(getter As AnimationEffectGetter, adjustForVideo As Boolean)
        MyBase.New(0, getter)

        PostVisual = New Border

        PSEffect = New NoiseEffect
        ' Extent is fixed at 0.5 for every instance, because it is not read from the effect data.
        PSEffect.Extent = 0.5
        If Not adjustForVideo Then CType(PostVisual, Border).Effect = PSEffect
    End Sub

    Public Overrides Sub ChangeValues()
        ' Runs opposite to the ratio. For example, at ratio 0.25 Progress is 0.75, and it reaches
        ' 0 at the end.
        PSEffect.Progress = 1 - CurrentRatio
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' Clears the brush's image source after the play to release the captured bitmap, then forces a
    ''' collection.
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
