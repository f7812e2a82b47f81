' Provides the Transition Color slide transition. The current look of the target is captured as a
' still image, and a solid color is layered over it. The animation fades that color in until it
' covers everything, then fades it back out. Applying the effect hangs the animation's visuals on
' the target's back and front layers and moves the target to its next frame, so the fade-out
' uncovers that frame; RemoveEffect detaches them. Settings are an enable flag and a color,
' written after the base data and read back in the same order.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports WPFControls

Public Class TransitionColorTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Transition Color", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Dim cp As New TransitionColorOptions()
        ' Links the color picker to the editor's recent colors only when an editor exists.
        If Not MainWindowManager.Current.Editor Is Nothing Then cp.CS.Manager = MainWindowManager.Current.Editor._RecentColors
        Return cp
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New TransitionColorTransitionAnimation(Me)
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        ' The video flag makes no difference for this effect.
        Return GetEffect(data)
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As New AnimationEffectData(Me)
        d.Add("EnableAnimation", True)
        d.Add("Color", Colors.Black)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData = GetNewData()

        ' Base data is read first, then the flag and then the color, matching the order that
        ' SaveData writes them.
        d.LoadData(s)

        d("EnableAnimation") = FileIO.ReadBool(s)
        d("Color") = FileIO.ReadColor(s)

        Return d
    End Function

    Public Overrides Function SaveData(ByVal s As IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)

        FileIO.WriteBool(s, CBool(data("EnableAnimation")))
        FileIO.WriteColor(s, data("Color"))
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function

    Public Shared Function ApplyFreeEffect(ByVal item As Object, ByVal eff As AnimationEffect) As Boolean
        Dim anim = CType(eff, TransitionColorTransitionAnimation)

        ' The canvas animation is stopped before the capture so the snapshot is a still frame. The
        ' frozen bitmap becomes the picture that the color covers.
        anim.TransitionTarget.StopCanvasAnimation()
        Dim src = CType(anim.TransitionTarget.CaptureCurrentRender(), BitmapSource)

        src.Freeze()
        anim.Brdr.Background = New ImageBrush(src)

        ' Makes the color layer fully transparent and the snapshot visible, so the transition
        ' starts out looking like the current slide.
        ResetPrePostVisuals(eff)

        anim.TransitionTarget.GetBackAnim.Child = anim.PreVisual
        anim.TransitionTarget.GetFrontAnim.Child = anim.PostVisual

        ' Forces a layout pass on the new overlay before the target moves to the frame the
        ' animation aims at.
        DirectCast(anim.PostVisual, Grid).UpdateLayout()

        anim.TransitionTarget.SetCurrentFrame(anim.GetTrargetFrame)

        Return True
    End Function

    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return TransitionColorTransitionEffect.ApplyFreeEffect(obj, eff)
    End Function

    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim anim = CType(eff, TransitionColorTransitionAnimation)

        ' Needs the SolidColorBrush that SetData builds, so the animation must have received its
        ' data first.
        Dim cl = CType(anim.ColorBrd.Background, SolidColorBrush).Color
        CType(anim.ColorBrd.Background, SolidColorBrush).Color = System.Windows.Media.Color.FromArgb(0, cl.R, cl.G, cl.B)

        anim.Brdr.Visibility = Windows.Visibility.Visible
    End Sub

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        ' Only base-class members are used here, so the cast is to TransitionAnimation.
        Dim anim = CType(eff, TransitionAnimation)
        anim.TransitionTarget.GetBackAnim.Child = Nothing
        anim.TransitionTarget.GetFrontAnim.Child = Nothing
    End Sub

    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)

    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)

    End Sub

End Class

Public Class TransitionColorTransitionAnimation
    Inherits TransitionAnimation

    Friend Visual As New Grid
    Friend Brdr As New Border
    Friend ColorBrd As New Border

    Public Sub New(ByVal getter As AnimationEffectGetter)
        MyBase.New(0, getter)
        ' Brdr is added before ColorBrd, so the color layer is drawn above the snapshot.
        PostVisual = Visual
        Visual.Children.Add(Brdr)
        Visual.Children.Add(ColorBrd)
    End Sub

    Public Overrides Sub ChangeValues()
        ' Eases the raw progress, then splits it into three phases. Below 0.45, the color's alpha
        ' rises from 0 while the snapshot still shows; for example, rt 0.225 gives about 128. From
        ' 0.45 to 0.55, the color is opaque and the snapshot is hidden. Above 0.55, alpha falls
        ' from 255 at 0.55 to 0 at 1, revealing the new frame.
        Dim rt = WPFControls.Math2D.BezierInterPolate4(0, 0.5, 0.5, 1, CurrentRatio)

        Dim cl = CType(ColorBrd.Background, SolidColorBrush).Color

        If rt > 0.55 Then
            Brdr.Visibility = Windows.Visibility.Collapsed

            CType(ColorBrd.Background, SolidColorBrush).Color = System.Windows.Media.Color.FromArgb(CByte((1 - rt) / 0.45 * 255), cl.R, cl.G, cl.B)
        ElseIf rt < 0.45 Then
            Brdr.Visibility = Windows.Visibility.Visible

            CType(ColorBrd.Background, SolidColorBrush).Color = System.Windows.Media.Color.FromArgb(CByte(rt / 0.45 * 255), cl.R, cl.G, cl.B)
        Else
            Brdr.Visibility = Windows.Visibility.Collapsed

            CType(ColorBrd.Background, SolidColorBrush).Color = System.Windows.Media.Color.FromArgb(255, cl.R, cl.G, cl.B)
        End If
    End Sub

    Public Overrides Sub SetData(ByVal data As AnimationEffectData)
        MyBase.SetData(data)

        Dim cl As System.Windows.Media.Color = data("Color")
        ' The stored color's alpha is forced to full, so only ChangeValues and the reset control
        ' the color's transparency.
        cl.A = 255

        ColorBrd.Background = New System.Windows.Media.SolidColorBrush(cl)
    End Sub

    Private Sub FadeAndZoomTransitionAnimation_OnEnded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.OnEnded
        ' When the run ends, the captured bitmap is removed from the snapshot brush and a
        ' collection is forced to release it.
        If TypeOf Brdr.Background Is ImageBrush Then
            If Not CType(Brdr.Background, ImageBrush).ImageSource Is Nothing Then
                Dim src = CType(Brdr.Background, ImageBrush).ImageSource
                CType(Brdr.Background, ImageBrush).ImageSource = Nothing
                GC.SuppressFinalize(src)
                src = Nothing
                GC.Collect()
            End If
        End If
    End Sub

End Class
