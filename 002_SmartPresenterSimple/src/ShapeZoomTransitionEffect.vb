' Defines the "Shape Zoom" transition: it supplies its editor, default settings and
' ShapeZoomTransitionAnimation instances, and writes settings to a stream and reads them back. New
' settings come from GetNewData, and LoadData and SaveData use its two keys, EnableAnimation and
' Shape, after the base data block. ApplyEffect hands off to ApplyFreeEffect. That method freezes
' a capture of the current render and places the animation's pre and post visuals into the
' target's back and front hosts. It then resets the post visual to ratio 0 with the capture as its
' image and switches the target frame. RemoveEffect detaches both visuals again.
Imports System.Windows
Imports System.IO
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

Public Class ShapeZoomTransitionEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Shape Zoom", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New ShapeZoomOptions()
    End Function

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim anim = New ShapeZoomTransitionAnimation(Me)
        anim.SetData(data)
        Return anim
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data As AnimationEffectData = New AnimationEffectData(Me)
        data.Add("EnableAnimation", True)
        ' Shape is held as an Integer here but saved with CByte, so it must stay within 0–255 or
        ' SaveData throws an overflow.
        data.Add("Shape", 1)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return Me.GetEffect(Me.GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        ' Starting from defaults makes both keys exist before they are overwritten. The reads must
        ' mirror SaveData exactly: base data, then a Boolean, then a Byte.
        Dim data As AnimationEffectData = Me.GetNewData()
        data.LoadData(s)
        data("EnableAnimation") = FileIO.ReadBool(s)

        data("Shape") = FileIO.ReadByte(s)
        Return data
    End Function

    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        FileIO.WriteBool(s, data("EnableAnimation"))
        FileIO.WriteByte(s, CByte(data("Shape")))
        Return Nothing
    End Function

    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Overloads Function ApplyFreeEffect(ByVal item As Object, ByVal eff As TransitionAnimation) As Boolean
        Dim anim = eff
        anim.TransitionTarget.StopCanvasAnimation()

        ' The capture is taken before SetCurrentFrame below, so it holds the render from before
        ' the switch. Freezing makes the bitmap immutable.
        Dim bmp = CType(anim.TransitionTarget.CaptureCurrentRender, BitmapSource)

        bmp.Freeze()

        anim.TransitionTarget.GetBackAnim.Child = anim.PreVisual
        anim.TransitionTarget.GetFrontAnim.Child = anim.PostVisual

        ' Ratio 0 is the post visual's starting state; ResetPrePostVisuals sets the same value.
        CType(anim.PostVisual, ShapeZoomTransitionAnimation.ShapeZoomPostVisual).SetRatio(0)
        CType(anim.PostVisual, ShapeZoomTransitionAnimation.ShapeZoomPostVisual).SetImage(bmp)
        CType(anim.PostVisual, ShapeZoomTransitionAnimation.ShapeZoomPostVisual).UpdateLayout()
        ' The frame switch comes last, after both visuals are attached and the captured image is
        ' set.
        anim.TransitionTarget.SetCurrentFrame(anim.GetTrargetFrame)

        Return True
    End Function

    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As SmartPresenterSimple.AnimationEffect) As Boolean
        Return ApplyFreeEffect(obj, CType(eff, TransitionAnimation))
    End Function

    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim anim = CType(eff, TransitionAnimation)

        ' Restores only the ratio; the image and the host attachments are left as they are.
        CType(anim.PostVisual, ShapeZoomTransitionAnimation.ShapeZoomPostVisual).SetRatio(0)
    End Sub

    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As SmartPresenterSimple.AnimationEffect)

        Dim anim = CType(eff, TransitionAnimation)

        ' Clears the two hosts that ApplyFreeEffect filled.
        anim.TransitionTarget.GetBackAnim.Child = Nothing
        anim.TransitionTarget.GetFrontAnim.Child = Nothing

    End Sub

    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As SmartPresenterSimple.AnimationEffect)

    End Sub

    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As SmartPresenterSimple.AnimationEffect)

    End Sub

End Class
