' Creates, stores and applies the instant "Appear" transition. GetNewEffect builds default data,
' and GetEffect wraps it in an AppearTransitionAnimation. ApplyEffect stops the renderer's canvas
' animation, puts the effect's pre and post visuals on the back and front layers, and jumps
' straight to the target frame. RemoveEffect empties both layers again. LoadData and SaveData must
' keep the same field order: the base data first, then the EnableAnimation flag.
Imports System.IO
Imports System.Windows

Public Class AppearTransitionEffect : Inherits AnimationEffectGetter
    Sub New()
        MyBase.New("Appear", EffectType.Transition, False, Nothing, New AnimationSettingsPermissions(False, False, True, True))
    End Sub
    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData) As AnimationEffect
        Dim Result As New AppearTransitionAnimation(Me)
        Result.SetData(data)
        Return Result
    End Function
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return GetEffect(data)
    End Function
    Public Overrides Function GetNewData() As AnimationEffectData
        Dim R As New AnimationEffectData(Me)
        R.Add("EnableAnimation", True)
        ' A 1 ms duration leaves the transition with practically no run time, because the frame
        ' switch itself happens at once in ApplyFreeEffect.
        R.Duration = TimeSpan.FromMilliseconds(1.0R)
        Return R
    End Function
    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function
    Public Overrides Function LoadData(ByVal s As System.IO.Stream) As AnimationEffectData
        Dim R = GetNewData()
        R.LoadData(s)
        ' Read after the base fields, in the same order that SaveData writes them.
        R("EnableAnimation") = ReadBool(s)
        Return R
    End Function
    Public Overrides Function SaveData(ByVal s As System.IO.Stream, ByVal data As AnimationEffectData) As Object
        data.SaveData(s)
        WriteBool(s, data("EnableAnimation"))
        Return Nothing
    End Function
    Public Overrides Function LoadEffect(ByVal data() As Byte) As AnimationEffect
        Return Nothing
    End Function
    Public Shared Function ApplyFreeEffect(ByVal item As Object, ByVal eff As AnimationEffect) As Boolean
        ' DirectCast throws InvalidCastException unless eff is an AppearTransitionAnimation.
        Dim TransEff As AppearTransitionAnimation = DirectCast(eff, AppearTransitionAnimation)
        TransEff.TransitionTarget.StopCanvasAnimation()
        TransEff.TransitionTarget.GetBackAnim().Child = TransEff.PreVisual
        TransEff.TransitionTarget.GetFrontAnim().Child = TransEff.PostVisual
        ' This is Nothing when the effect's Target is neither a RunItem nor a
        ' CustomTransitionFrame, and that value is passed to SetCurrentFrame unchanged.
        Dim TF = TransEff.GetTrargetFrame()
        TransEff.TransitionTarget.SetCurrentFrame(TF)
        Return True
    End Function
    Public Overrides Function ApplyEffect(ByVal obj As Object, ByVal eff As AnimationEffect) As Boolean
        Return AppearTransitionEffect.ApplyFreeEffect(obj, eff)
    End Function
    Friend Shared Sub ResetPrePostVisuals(ByVal eff As AnimationEffect)
        Dim TransEff As AppearTransitionAnimation = DirectCast(eff, AppearTransitionAnimation)
    End Sub
    Public Overrides Sub RemoveEffect(ByVal obj As Object, ByVal eff As AnimationEffect)
        ' The cast is only to the base TransitionAnimation, so the layers of any transition can be
        ' cleared here.
        Dim TransEff As TransitionAnimation = DirectCast(eff, TransitionAnimation)
        TransEff.TransitionTarget.GetBackAnim().Child = Nothing
        TransEff.TransitionTarget.GetFrontAnim().Child = Nothing
    End Sub
    Public Overrides Sub GoToEnd(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
    Public Overrides Sub GoToStart(ByVal obj As Object, ByVal eff As AnimationEffect)
    End Sub
End Class
