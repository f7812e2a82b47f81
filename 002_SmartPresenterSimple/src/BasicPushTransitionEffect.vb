' Defines the "Basic Push" transition: it builds default settings (animation on, direction 0, type
' 1), writes and reads them on a stream, and creates a BasicTransitionAnimation from them. When
' applied, it snapshots the target's current render, jumps the target to the effect's target
' frame, and snapshots it again. Both frozen images go to the effect's visual, and the pre and
' post visuals are hung on the target's back and front hosts until RemoveEffect clears them.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class BasicPushTransitionEffect : Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Basic Push", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New BasicOptions()
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim a As New BasicTransitionAnimation(data.Getter, 1)
        a.SetData(data)
        Return a
    End Function
    ''' <summary>
    ''' The video flag is ignored, so video and on-screen playback get the same effect.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data As New AnimationEffectData(Me)
        data.Add("EnableAnimation", True)
        data.Add("Direction", CInt(0))
        ' BasicOptions reads the type from here; push is 1.
        data.Add("Type", 1)
        Return data
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function
    ''' <summary>
    ''' Reads in exactly the order SaveData writes: base data, then one bool, then one byte. "Type"
    ''' is never stored, so a loaded effect keeps the 1 set by GetNewData.
    ''' </summary>
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim data As AnimationEffectData = GetNewData()
        data.LoadData(s)
        data("EnableAnimation") = FileIO.ReadBool(s)
        data("Direction") = FileIO.ReadByte(s)
        Return data
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        FileIO.WriteBool(s, CBool(data("EnableAnimation")))
        ' Direction must fit in a byte, because CByte throws OverflowException for values above
        ' 255 or below 0.
        FileIO.WriteByte(s, CByte(data("Direction")))
        Return Nothing
    End Function
    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        Dim eff2 As BasicTransitionAnimation = eff
        eff2.TransitionTarget.StopCanvasAnimation()
        Dim CurrentImg As ImageSource
        Dim NewImg As ImageSource
        ' Paints the visual with an opaque colour behind the sliding images: white if the target
        ' has no background, otherwise its first back colour. Color is a structure, so setting A
        ' on the copy leaves the target's background unchanged.
        If eff2.TransitionTarget.CurrentBackground Is Nothing Then
            eff2.visual.Background = New SolidColorBrush(Colors.White)
        Else
            Dim Cr As Color = eff2.TransitionTarget.CurrentBackground.BackColor1
            Cr.A = 255
            eff2.visual.Background = New SolidColorBrush(Cr)
        End If

        ' The order matters: the first capture holds the old view, and the second is taken only
        ' after the target has jumped to the effect's target frame, so it holds the new view.
        CurrentImg = eff2.TransitionTarget.CaptureCurrentRender()
        eff2.TransitionTarget.SetCurrentFrame(eff2.GetTrargetFrame)
        NewImg = eff2.TransitionTarget.CaptureCurrentRender()

        ' Freezing makes both snapshots read-only before they are shared through image brushes.
        CurrentImg.Freeze()
        NewImg.Freeze()

        eff2.visual.SetImgs(CurrentImg, NewImg)
        eff2.visual.Reset()
        ' Only now are the pre and post visuals attached to the target's back and front hosts;
        ' RemoveEffect sets both hosts back to Nothing.
        eff2.TransitionTarget.GetBackAnim().Child = eff2.PreVisual
        eff2.TransitionTarget.GetFrontAnim.Child = eff2.PostVisual
        Return True
    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim eff2 As TransitionAnimation = eff
        CType(eff2.PostVisual, Border).Opacity = 1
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
