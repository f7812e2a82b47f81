' Registers the "Rotate And Zoom" transition, whose settings carry EnableAnimation and a
' RotateRight direction flag, both True by default. Settings are written as the base data, then a
' bool, then a byte, and LoadData reads them back in that order. ApplyFreeEffect resets the
' animation's transforms and puts a frozen capture of the current render on its Border. It then
' hosts the visuals on the target's animation layers and switches the target to its destination
' frame, so the snapshot animates while the target shows the new frame.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D


Public Class RotateAndZoomTransitionEffect
    Inherits AnimationEffectGetter

    Sub New()
        MyBase.New("Rotate And Zoom", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    ''' <summary>
    ''' This must equal the literal key that RotateAndZoomTransitionAnimation.SetData reads, or the
    ''' direction is lost.
    ''' </summary>
    Public Const Rotation_Key As String = "RotateRight"
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim eff As New RotateAndZoomTransitionAnimation(Me)
        eff.SetData(data)
        eff.RotateRight = data.GetValue(Rotation_Key)
        Return eff
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        ' forVideo makes no difference for this transition, and both overloads build the same
        ' animation.
        Return GetEffect(data)
    End Function


    Public Overrides Function GetNewData() As AnimationEffectData
        Dim dat As New AnimationEffectData(Me)
        dat.Add("EnableAnimation", True)
        dat.Add(Rotation_Key, True)
        Return dat
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    Public Overrides Function LoadData(ByVal s As IO.Stream) As AnimationEffectData
        Dim dat As AnimationEffectData = GetNewData()
        dat.LoadData(s)
        dat("EnableAnimation") = FileIO.ReadBool(s)
        ' The direction was written as a byte, and the byte value read is stored back under the
        ' key.
        dat(Rotation_Key) = FileIO.ReadByte(s)
        Return dat
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteBool(s, data("EnableAnimation"))
        FileIO.WriteByte(s, data(Rotation_Key))
    End Function


    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
    End Function
    Public Shared Function ApplyFreeEffect(ByVal item As Object, ByVal eff As AnimationEffect) As Boolean

        ' Any TransitionAnimation passes this conversion, but ResetPrePostVisuals then needs a
        ' Border PostVisual with the scale-then-rotate TransformGroup.
        Dim trans As TransitionAnimation = eff
        ' The reset comes first so that a snapshot left scaled, rotated or faded by an earlier run
        ' does not show before the first ChangeValues.
        ResetPrePostVisuals(trans)
        trans.TransitionTarget.StopCanvasAnimation()
        Dim b As System.Windows.Media.Imaging.BitmapSource
        b = trans.TransitionTarget.CaptureCurrentRender
        b.Freeze()
        ' One capture is enough here, because only the old frame is animated and the new frame
        ' comes from the target itself after SetCurrentFrame.
        CType(trans.PostVisual, Border).Background = New System.Windows.Media.ImageBrush(b)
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
        CType(trans.PostVisual, Border).Opacity = 1
        CType(CType(CType(trans.PostVisual, Border).RenderTransform, System.Windows.Media.TransformGroup).Children(0), System.Windows.Media.ScaleTransform).ScaleX = 1
        CType(CType(CType(trans.PostVisual, Border).RenderTransform, System.Windows.Media.TransformGroup).Children(0), System.Windows.Media.ScaleTransform).ScaleY = 1
        CType(CType(CType(trans.PostVisual, Border).RenderTransform, System.Windows.Media.TransformGroup).Children(1), System.Windows.Media.RotateTransform).Angle = 0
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
