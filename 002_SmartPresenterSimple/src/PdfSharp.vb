' Defines the "Zoom Blur" transition. The getter creates, saves and loads its data and applies or
' removes it on a transition target, while ZoomBlurTransitionAnimation drives a ZoomBlurEffect
' from the animation's progress. Applying captures the target's current render into a frozen
' bitmap shown in the front slot, puts PreVisual in the back slot and switches the target to the
' transition's frame. While the animation runs, ChangeValues sets the shader's Progress to
' CurrentRatio. When it ends, the captured bitmap is dropped.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Public Class ZoomBlurTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Zoom Blur", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As FrameworkElement
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Return GetEffect(data, False)
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Dim modx As New ZoomBlurTransitionAnimation(Me, forVideo)
        modx.SetData(data)
        Return modx
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data As New AnimationEffectData(Me)
        data.Add("EnableAnimation", True)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Reads the base data first and then the EnableAnimation flag, in the same order SaveData
    ''' writes them, so the two must change together.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim data = GetNewData()
        data.LoadData(s)
        data("EnableAnimation") = ReadBool(s)
        Return data
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData)
        data.SaveData(s)
        WriteBool(s, data("EnableAnimation"))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    ''' <summary>
    ''' eff must be a ZoomBlurTransitionAnimation, since ResetPrePostVisuals casts it to that type.
    ''' The running canvas animation is stopped before capture, and the bitmap is frozen, which
    ''' makes it immutable in WPF. Progress is reset to 0 before the visuals are placed, and layout
    ''' is forced before the frame switch.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(ByVal item As Object, ByVal eff As AnimationEffect) As Boolean
        Dim mod1 As TransitionAnimation = eff
        mod1.TransitionTarget.StopCanvasAnimation()
        Dim bmp As BitmapSource = mod1.TransitionTarget.CaptureCurrentRender
        bmp.Freeze()
        CType(mod1.PostVisual, Image).Source = bmp
        ResetPrePostVisuals(eff)
        mod1.TransitionTarget.GetBackAnim().Child = mod1.PreVisual
        mod1.TransitionTarget.GetFrontAnim.Child = mod1.PostVisual
        CType(mod1.PostVisual, Image).UpdateLayout()
        mod1.TransitionTarget.SetCurrentFrame(mod1.GetTrargetFrame)
        Return True
    End Function

    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function

    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim eff1 = eff, eff2 As ZoomBlurTransitionAnimation = eff1
        eff2.PSEffect.Progress = 0
    End Sub

    ''' <summary>
    ''' Empties both slots, undoing what ApplyFreeEffect put there.
    ''' </summary>
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        With CType(eff, TransitionAnimation)
            .TransitionTarget.GetBackAnim.Child = Nothing
            .TransitionTarget.GetFrontAnim.Child = Nothing
        End With
    End Sub

    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
End Class

Public Class ZoomBlurTransitionAnimation
    Inherits TransitionAnimation

    Friend PSEffect As ZoomBlurEffect
    Public Sub New(ByVal getter As AnimationEffectGetter, ByVal adjustForVideo As Boolean)
        MyBase.New(0, getter)
        PostVisual = New Image
        PSEffect = New ZoomBlurEffect

        With PSEffect
            .Center = New Point(0.5, 0.5)
        End With
        ' For video output the shader is not attached, so the Progress changes made in
        ' ChangeValues have no visible effect on the image.
        If adjustForVideo = False Then

            CType(PostVisual, Image).Effect = PSEffect
        End If
    End Sub

    Public Overrides Sub ChangeValues()
        PSEffect.Progress = CurrentRatio
    End Sub
    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)
    End Sub

    ''' <summary>
    ''' Clears the captured bitmap from PostVisual, then forces a garbage collection.
    ''' </summary>
    Private Sub Me_OnEnded(ByVal sender As Object, ByVal e As EventArgs) Handles Me.OnEnded
        If CType(PostVisual, Image).Source IsNot Nothing Then
            Dim r = CType(PostVisual, Image).Source
            CType(PostVisual, Image).Source = Nothing
            GC.SuppressFinalize(r)
            r = Nothing
            GC.Collect()
        End If

    End Sub
End Class
