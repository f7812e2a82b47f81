' Provides the "Split Tilt" transition. It creates SplitTiltTransitionAnimation instances and
' stores an EnableAnimation flag after the base data in streams. ApplyFreeEffect captures images
' of the target before and after switching to the destination frame, then mounts the pre and post
' visuals in the back and front animation hosts. RemoveEffect detaches both of them.
Imports System.Windows
Imports System.Windows.Media

Public Class SplitTiltTransitionEffect : Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Split Tilt", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Return GetEffect(data, False)
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect
        Dim eff As New SplitTiltTransitionAnimation(Me, forVideo)
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data As New AnimationEffectData(Me)
        ' EnableAnimation is the only setting this effect adds to the base data.
        data.Add("EnableAnimation", True)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As IO.Stream) As AnimationEffectData
        Dim data As AnimationEffectData = GetNewData()
        data.LoadData(s)
        ' Reads in the same order SaveData writes: the base data first, then the boolean.
        data("EnableAnimation") = FileIO.ReadBool(s)
        Return data
    End Function

    Public Overrides Function SaveData(s As IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteBool(s, data("EnableAnimation"))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function

    ''' <summary>
    ''' Casts the effect to SplitTiltTransitionAnimation, so the effect passed in must be of that
    ''' type.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As Object, eff As AnimationEffect) As Boolean
        Dim eff2 As SplitTiltTransitionAnimation = eff
        eff2.TransitionTarget.StopCanvasAnimation()
        ' Resetting before capture means the visual shows its start state until the first
        ' ChangeValues.
        ResetPrePostVisuals(eff)

        ' This capture must happen before SetCurrentFrame, so the pre image is the frame being
        ' left and the post image is the destination frame.
        Dim prebmp As ImageSource = eff2.TransitionTarget.CaptureCurrentRender()

        ' Freezing makes the captured image unmodifiable.
        prebmp.Freeze()

        eff2.TransitionTarget.SetCurrentFrame(eff2.GetTrargetFrame())

        Dim postbmp As ImageSource = eff2.TransitionTarget.CaptureCurrentRender()
        postbmp.Freeze()


        ' Uses the target's first background colour, or black when there is no background.
        eff2.Visual.Background = If(eff2.TransitionTarget.CurrentBackground IsNot Nothing, New SolidColorBrush(eff2.TransitionTarget.CurrentBackground.BackColor1), Brushes.Black)
        eff2.Visual.SetImages(prebmp, postbmp)
        eff2.TransitionTarget.GetBackAnim().Child = eff2.PreVisual
        eff2.TransitionTarget.GetFrontAnim().Child = eff2.PostVisual
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function

    Friend Shared Sub ResetPrePostVisuals(eff As AnimationEffect)
        Dim eff2 As SplitTiltTransitionAnimation = eff
        ' Collapsing all points to the origin, with Black at 0 and split progress at 0, gives the
        ' starting state.
        eff2.Visual.SetPoints(New Point(0, 0), New Point(0, 0), New Point(0, 0), New Point(0, 0))
        eff2.Visual.PSEffect.Black = 0
        eff2.Visual.SetSplit(eff2.SplitCount, 0)
    End Sub

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim eff2 As TransitionAnimation = eff
        ' Clearing both hosts removes the transition visuals from the target.
        eff2.TransitionTarget.GetBackAnim().Child = Nothing
        eff2.TransitionTarget.GetFrontAnim().Child = Nothing
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)

    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)

    End Sub
End Class
