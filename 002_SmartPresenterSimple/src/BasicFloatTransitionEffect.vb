' Creates, stores and applies the "Basic Float" transition, whose settings are edited through
' BasicOptions and which builds each effect as a type-0 BasicTransitionAnimation. ApplyFreeEffect
' paints the visual's backdrop and captures the renderer before and after switching to the target
' frame. It then hands both frozen snapshots to the visual and mounts the pre and post visuals on
' the back and front layers, and the animation advances the visual each tick. Saved settings are
' the base data, the EnableAnimation flag and the Direction byte.
Imports System.Windows.Media
Imports System.IO

Public Class BasicFloatTransitionEffect : Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Basic Float", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New BasicOptions
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        ' Type 0 is the float variant and matches the "Type" entry in GetNewData. The getter is
        ' taken from the data rather than from Me.
        Dim Result As New BasicTransitionAnimation(data.Getter, 0)
        Result.SetData(data)
        Return Result
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim R As New AnimationEffectData(Me)
        R.Add("EnableAnimation", True)
        R.Add("Direction", 0)
        ' BasicOptions reads the type from here; float is 0.
        R.Add("Type", 0)
        Return R
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        ' Starting from GetNewData restores the "Type" entry, which is never saved, to 0 before
        ' the stored fields overwrite the rest.
        Dim R = GetNewData()
        R.LoadData(s)
        R("EnableAnimation") = ReadBool(s)
        R("Direction") = ReadByte(s)
        Return R
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        WriteBool(s, data("EnableAnimation"))
        WriteByte(s, data("Direction"))
        Return Nothing
    End Function
    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
        Return Nothing
    End Function
    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        Dim TransEff As BasicTransitionAnimation = DirectCast(eff, BasicTransitionAnimation)
        TransEff.TransitionTarget.StopCanvasAnimation()
        ' Set Background
        If TransEff.TransitionTarget.CurrentBackground Is Nothing Then
            TransEff.visual.Background = New SolidColorBrush(Colors.White)
        Else
            Dim BackColor As Color = TransEff.TransitionTarget.CurrentBackground.BackColor1
            ' Alpha is forced to 255 so the backdrop is opaque, in the same way as the white
            ' fallback. For example, a BackColor1 with A = 128 becomes fully opaque.
            BackColor.A = 255
            TransEff.visual.Background = New SolidColorBrush(BackColor)
        End If
        ' Capture Old Imgae
        Dim Img1 As ImageSource = TransEff.TransitionTarget.CaptureCurrentRender()
        ' Order matters here: Img1 is captured before SetCurrentFrame and Img2 after it. Moving
        ' the frame switch would make both snapshots show the same frame.
        Dim TF = TransEff.GetTrargetFrame()
        ' Apply Target
        TransEff.TransitionTarget.SetCurrentFrame(TF)
        ' Get New Image
        Dim Img2 As ImageSource = TransEff.TransitionTarget.CaptureCurrentRender()
        ' Set Visual Images
        Img1.Freeze()
        ' Frozen image sources can no longer be modified and may be read from other threads.
        Img2.Freeze()
        TransEff.visual.SetImgs(Img1, Img2)
        TransEff.visual.Reset()
        ' Add Visuals to the scene
        TransEff.TransitionTarget.GetBackAnim().Child = TransEff.PreVisual
        ' PostVisual is the BasicTransitionVisual created in the BasicTransitionAnimation
        ' constructor, so the animated visual goes on the front layer.
        TransEff.TransitionTarget.GetFrontAnim().Child = TransEff.PostVisual
        Return True
    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        ' obj is narrowed to RunItem in this call, so an object of any other type throws
        ' InvalidCastException.
        Return BasicFloatTransitionEffect.ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim TransEff As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        ' This throws unless PostVisual is a Border; otherwise it puts the front visual back at
        ' full opacity.
        CType(TransEff.PostVisual, System.Windows.Controls.Border).Opacity = 1
    End Sub
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim TransEff As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        TransEff.TransitionTarget.GetBackAnim().Child = Nothing
        TransEff.TransitionTarget.GetFrontAnim().Child = Nothing
    End Sub
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
End Class
