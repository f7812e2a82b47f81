' Factory for the "Split" entrance effect: it creates SplitEnteranceAnimation instances, persists
' AllowZoom and Direction as one byte each after the base data, and wires the animation onto a
' RunItem. Applying registers the animation's second value as a scale setter and installs its
' gradient brush as the item's OpacityMask. Removing resets opacity and scale to 1, then drops the
' mask only if it is still this animation's brush. GoToStart and GoToEnd both remove first and
' then set their own final state.
Imports System.Windows
Imports System.Windows.Media

Public Class SplitEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Split", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim effect = New SplitEnteranceAnimation()
        effect.SetData(data)
        Return effect
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data = New AnimationEffectData(Me)
        data.Add("AllowZoom", True)
        data.Add("Direction", 0)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim data = GetNewData()
        data.LoadData(s)
        ' Reads must follow SaveData's order: base data, then AllowZoom, then Direction.
        data("AllowZoom") = FileIO.ReadByte(s)
        data("Direction") = FileIO.ReadByte(s)
        Return data
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteByte(s, data("AllowZoom"))
        FileIO.WriteByte(s, data("Direction"))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function

    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            ' Removing before adding keeps the setter registered only once, even if the effect is
            ' applied repeatedly.
            .Transform.ScaleProp.ValueSetters.Remove(eff.Values(1))
            .Transform.ScaleProp.ValueSetters.Add(eff.Values(1))
            ' Here the gradient brush itself is the mask, not a wrapper's Brush property.
            .OpacityMask = CType(eff, SplitEnteranceAnimation).Mask
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim tObj = DirectCast(obj, RunItem)
        ' Opacity and scale are reset whether or not the mask below belongs to this effect.
        tObj.ItemOpacity.OpacityProp.SetValue(1)
        tObj.Transform.ScaleProp.SetValue(New Point(1, 1))
        If Object.ReferenceEquals(tObj.OpacityMask, CType(eff, SplitEnteranceAnimation).Mask) Then
            tObj.OpacityMask = Nothing
        End If
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem = obj
        RemoveEffect(item, eff)
        item.ItemOpacity.VisibleProp.SetValue(True)
        item.ItemOpacity.OpacityProp.SetValue(1)
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As RunItem = obj
        RemoveEffect(item, eff)
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub
End Class
