' Factory for the "Random Lines" entrance effect: it creates RandomLinesEnteranceAnimation
' instances from effect data, serializes that data, and binds the animation's mask brush to a
' RunItem. The data carries one extra key, Direction, which defaults to 0 and is stored as a
' single byte after the base data. Applying sets the item's OpacityMask to the animation's brush.
' Removing the effect, going to start and going to end clear the mask again, but only when the
' item still holds that exact brush.
Imports System.Windows

Public Class RandomLinesEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Random Lines", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return New RandomLinesOptions
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim effect = New RandomLinesEnteranceAnimation()
        effect.SetData(data)
        Return effect
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data = New AnimationEffectData(Me)
        data.Add("Direction", 0)
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim data = GetNewData()
        data.LoadData(s)
        ' The Direction byte must be read after the base data, matching the order in which
        ' SaveData writes them.
        data("Direction") = FileIO.ReadByte(s)
        Return data
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        FileIO.WriteByte(s, data("Direction"))
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            .OpacityMask = CType(eff, RandomLinesEnteranceAnimation).Mask.Brush
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim tObj = DirectCast(obj, RunItem)
        ' The reference comparison leaves untouched a mask that some other effect has set.
        If Object.ReferenceEquals(tObj.OpacityMask, CType(eff, RandomLinesEnteranceAnimation).Mask.Brush) Then
            tObj.OpacityMask = Nothing
        End If
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem = obj
        RemoveEffect(item, eff)
        ' The item ends up visible with no mask applied.
        item.ItemOpacity.VisibleProp.SetValue(True)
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
