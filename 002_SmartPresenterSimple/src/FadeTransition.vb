' Builds a transition that captures the current picture, switches the target to its next frame
' underneath, and fades the capture out. FadeTransitionEffect creates FadeTransitionAnimation
' instances and saves one EnableAnimation flag after the base data. Its ApplyEffect puts PreVisual
' in the back layer and the capture-carrying PostVisual in the front layer. The animation only
' changes PostVisual's opacity, and it releases the captured image when the play ends.
Imports WPFControls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class FadeTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Fade", EffectType.Transition, False, Nothing,
                   New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
    End Function

    ''' <summary>
    ''' Each call creates a separate animation with its own PostVisual border.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim ans As New FadeTransitionAnimation(Me)
        ans.SetData(data)
        Return ans
    End Function

    ''' <summary>
    ''' The video flag has no effect on this transition.
    ''' </summary>
    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function


    ''' <summary>
    ''' Defaults EnableAnimation to True. LoadData relies on this to have the key present before
    ''' reading.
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
    ''' Must mirror SaveData: the base data is read first, then one bool.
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
    ''' The capture is taken before SetCurrentFrame. If the order were reversed, the front border
    ''' would show the new frame and the fade would reveal nothing different.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        targ.TransitionTarget.StopCanvasAnimation()
        Dim InitialFrame As Imaging.BitmapSource = targ.TransitionTarget.CaptureCurrentRender()
        InitialFrame.Freeze()
        DirectCast(targ.PostVisual, Border).Background = New ImageBrush(InitialFrame)

        ' Restores full opacity so that a replay begins with the outgoing frame fully visible.
        ResetPrePostVisuals(eff)
        targ.TransitionTarget.GetBackAnim.Child = targ.PreVisual
        targ.TransitionTarget.GetFrontAnim.Child = targ.PostVisual
        ' Forces the border to be laid out now that it sits in the front layer.
        DirectCast(targ.PostVisual, Border).UpdateLayout()

        targ.TransitionTarget.SetCurrentFrame(targ.GetTrargetFrame)
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    ''' <summary>
    ''' Opacity is the only value this transition animates, so it is the only value reset here.
    ''' </summary>
    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim targ As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        CType(targ.PostVisual, Border).Opacity = 1
    End Sub

    ''' <summary>
    ''' Clears both layers so nothing from the transition stays over the target.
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

Public Class FadeTransitionAnimation
    Inherits TransitionAnimation

    Public Sub New(getter As AnimationEffectGetter)
        MyBase.New(0, getter)

        ' The centred origin affects only transforms, and this transition sets none.
        PostVisual = New Border
        CType(PostVisual, Border).RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
    End Sub


    Public Overrides Sub ChangeValues()
        ' v goes from 0 at ratio 0 to 1 at ratio 1, so opacity falls from 1 to 0. At the end the
        ' incoming frame behind is fully uncovered.
        Dim v As Double = Math2D.BezierInterPolate4(0, 0, 0, 1, CurrentRatio)
        CType(PostVisual, Border).Opacity = 1 - v
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' Releases the captured frame by clearing the brush's image source and then forcing a
    ''' collection.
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
