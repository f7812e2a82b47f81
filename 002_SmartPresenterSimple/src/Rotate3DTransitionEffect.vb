' Registers the "Rotate 3D" transition. It builds Rotate3DTransitionAnimation instances and stores
' their settings as the base data followed by one EnableAnimation flag. ApplyFreeEffect captures
' the current render, switches the target to its destination frame and captures again. It then
' hands both bitmaps and a colour to the animation and hosts the animation's visuals on the
' target's two animation layers. RemoveEffect empties those layers again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Effects

Public Class Rotate3DTransitionEffect
    Inherits AnimationEffectGetter

    Sub New()
        MyBase.New("Rotate 3D", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        ' A call without a video flag gets the on-screen version, which has the tilt effect
        ' attached.
        Return GetEffect(data, False)
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Dim eff As New Rotate3DTransitionAnimation(Me, forVideo)
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim dat As New AnimationEffectData(Me)
        dat.Add("EnableAnimation", True)
        Return dat
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As IO.Stream) As AnimationEffectData
        ' Starts from the defaults, then reads the fields in exactly the order SaveData writes
        ' them: first the base data, then the EnableAnimation bool.
        Dim dat As AnimationEffectData = GetNewData()
        dat.LoadData(s)
        dat("EnableAnimation") = FileIO.ReadBool(s)
        Return dat
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteBool(s, data("EnableAnimation"))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function
    Public Shared Function ApplyFreeEffect(ByVal item As Object, ByVal eff As AnimationEffect) As Boolean
        ' eff must be a Rotate3DTransitionAnimation, or this conversion throws.
        Dim trans As Rotate3DTransitionAnimation = eff
        trans.TransitionTarget.StopCanvasAnimation()

        trans.TransitionTarget.StopCanvasAnimation()
        Dim b1, b2 As System.Windows.Media.Imaging.BitmapSource
        b1 = trans.TransitionTarget.CaptureCurrentRender
        ' A frozen bitmap is immutable, so WPF can render it without tracking changes.
        b1.Freeze()
        trans.B1.ImageSource = b1
        ' Switching to the target frame between the two captures is what gives B1 the old slide
        ' and B2 the new one.
        trans.TransitionTarget.SetCurrentFrame(trans.GetTrargetFrame)
        b2 = trans.TransitionTarget.CaptureCurrentRender
        b2.Freeze()
        trans.B2.ImageSource = b2
        CType(trans.PostVisual, Border).Background = trans.B1
        If trans.TransitionTarget.CurrentBackground IsNot Nothing Then
            Dim backColor As Windows.Media.Color = trans.TransitionTarget.CurrentBackground.BackColor1
            ' Alpha is forced to 255 so that the colour handed to the tilt effect is opaque even
            ' when the slide background is translucent.
            backColor.A = 255
            trans.PSEffect.Color = backColor
        Else
            trans.PSEffect.Color = Windows.Media.Colors.White
        End If
        ' The corners go back to the unit square so the first frame shows B1 undistorted, even if
        ' an earlier run left them pinched.
        ResetPrePostVisuals(eff)
        trans.TransitionTarget.GetBackAnim.Child = trans.PreVisual
        trans.TransitionTarget.GetFrontAnim.Child = trans.PostVisual
        trans.TransitionTarget.SetCurrentFrame(trans.GetTrargetFrame)
        Return True

    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim trans As TransitionAnimation = eff
        Dim tr As Rotate3DTransitionAnimation = trans
        tr.PSEffect.Pt1 = New Point(0, 0)
        tr.PSEffect.Pt2 = New Point(1, 0)
        tr.PSEffect.Pt3 = New Point(0, 1)
        tr.PSEffect.Pt4 = New Point(1, 1)
    End Sub
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        Dim trans As TransitionAnimation = eff
        trans.TransitionTarget.GetBackAnim.Child = Nothing
        trans.TransitionTarget.GetFrontAnim.Child = Nothing
    End Sub

    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)

    End Sub
End Class
