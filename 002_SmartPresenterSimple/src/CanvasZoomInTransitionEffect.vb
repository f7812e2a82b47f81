' Defines the "Canvas Zoom In" transition, which has no editor and one stored setting,
' EnableAnimation. When applied, it photographs the current canvas into the post visual on the
' front host, shows it at full opacity, and then jumps the canvas to the target frame underneath.
' CanvasZoomInTransitionAnimation then fades that snapshot out and zooms the canvas in.
' RemoveEffect clears both hosts.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class CanvasZoomInTransitionEffect : Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Canvas Zoom In", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim a As New CanvasZoomInTransitionAnimation(data.Getter)
        a.SetData(data)
        Return a
    End Function
    ''' <summary>
    ''' The video flag is ignored; video and screen get the same animation.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data As New AnimationEffectData(Me)
        data.Add("EnableAnimation", True)
        Return data
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function
    ''' <summary>
    ''' Reads base data and then one bool, which is the order SaveData writes them in.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim data As AnimationEffectData = GetNewData()
        data.LoadData(s)
        data("EnableAnimation") = FileIO.ReadBool(s)
        Return data
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        FileIO.WriteBool(s, CBool(data("EnableAnimation")))
        Return Nothing
    End Function
    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        Dim eff2 As TransitionAnimation = eff
        eff2.TransitionTarget.StopCanvasAnimation()
        Dim CurrentImg As Imaging.BitmapSource
        ' The capture must come before SetCurrentFrame, so the snapshot shows the view before the
        ' jump and hides that jump while it is still opaque.
        CurrentImg = eff2.TransitionTarget.CaptureCurrentRender()
        CType(eff2.PostVisual, Border).Background = New ImageBrush(CurrentImg)
        CurrentImg.Freeze()
        eff2.TransitionTarget.GetBackAnim().Child = eff2.PreVisual
        eff2.TransitionTarget.GetFrontAnim.Child = eff2.PostVisual
        ' Opacity goes back to 1 in case an earlier run left the snapshot faded.
        ResetPrePostVisuals(eff)
        eff2.TransitionTarget.SetCurrentFrame(eff2.GetTrargetFrame)
        Return True
    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim TR As TransitionAnimation = eff
        CType(TR.PostVisual, Border).Opacity = 1
    End Sub
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim eff2 As TransitionAnimation = eff
        eff2.TransitionTarget.GetBackAnim().Child = Nothing
        eff2.TransitionTarget.GetFrontAnim().Child = Nothing
    End Sub
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)

    End Sub
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)

    End Sub
End Class
