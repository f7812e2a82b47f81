' Describes the "Shrink And Turn" leave effect and builds ShrinkAndTurnLeaveAnimation instances.
' Unlike the mask-based effects, it applies by hooking the animation's three value setters into
' the item's opacity, scale and rotation properties. Leaving the effect at either end is done by
' writing the resting values directly. Loading and saving use the base effect data only.
Imports System.Windows

Public Class ShrinkAndTurnLeaveEffect
    Inherits AnimationEffectGetter


    Public Sub New()
        MyBase.New("Shrink And Turn", EffectType.Leave, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim eff As New ShrinkAndTurnLeaveAnimation
        eff.SetData(data)
        Return eff
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As AnimationEffectData
        d = New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData)
    End Function

    ''' <summary>
    ''' Reads into a freshly created data object, so the stream layout is exactly what SaveData
    ''' writes.
    ''' </summary>
    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData
        d = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function
    ''' <summary>
    ''' Removing each setter before adding it keeps a setter from being registered twice when the
    ''' effect is applied again to the same item. The indices must match the slots ChangeValues
    ''' fills: 0 opacity, 1 scale, 2 rotation.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(0))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(0))

            .Transform.ScaleProp.ValueSetters.Remove(eff.Values(1))
            .Transform.ScaleProp.ValueSetters.Add(eff.Values(1))
            .Transform.RotationProp.ValueSetters.Remove(eff.Values(2))
            .Transform.RotationProp.ValueSetters.Add(eff.Values(2))
        End With
        Return True
    End Function
    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
    End Sub
    ''' <summary>
    ''' Snaps the item to the post-leave state: transforms back at identity and the item hidden, so
    ''' a later entrance starts from normal size.
    ''' </summary>
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem
        item = CType(obj, RunItem)
        RemoveEffect(item, eff)
        With item
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))

            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
            .ItemOpacity.VisibleProp.SetValue(False)
        End With
    End Sub
    ''' <summary>
    ''' The item is taken from the effect's Target, then opacity and every transform are put back to
    ''' identity.
    ''' </summary>
    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As runitem
        item = CType(eff.Target, RunItem)
        RemoveEffect(item, eff)
        With item
            .ItemOpacity.OpacityProp.SetValue(1)

            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub

    Public Overrides Function GetEffect(data As AnimationEffectData, forVideo As Boolean) As AnimationEffect

    End Function
End Class
