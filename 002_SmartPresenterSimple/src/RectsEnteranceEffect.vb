' Factory for the "Rects" entrance effect: it builds RectsEnteranceAnimation instances, persists
' their data, and attaches or detaches the animation's mask brush on a RunItem. The data has no
' keys beyond the base set, so loading and saving touch only the base fields. Detaching clears the
' item's OpacityMask only when it still refers to this animation's brush, and both GoToStart and
' GoToEnd rely on that.
Imports System.Windows

Public Class RectsEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Rects", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement

    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim effect = New RectsEnteranceAnimation()
        effect.SetData(data)
        Return effect
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim data = New AnimationEffectData(Me)
        ' No effect-specific keys are added, unlike the direction-based effects.
        Return data
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As System.IO.Stream) As AnimationEffectData
        Dim data = GetNewData()
        data.LoadData(s)
        Return data
    End Function

    Public Overrides Function SaveData(s As System.IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect

    End Function

    Public Shared Function ApplyFreeEffect(item As RunItem, eff As AnimationEffect) As Boolean
        With item
            ' Rewinding the mask position to 0 before attaching means a reused animation does not
            ' show the position left over from its previous run.
            CType(eff, RectsEnteranceAnimation).Mask.Position = 0
            .OpacityMask = CType(eff, RectsEnteranceAnimation).Mask.Brush
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(CType(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)
        Dim tObj = DirectCast(obj, RunItem)
        If Object.ReferenceEquals(tObj.OpacityMask, CType(eff, RectsEnteranceAnimation).Mask.Brush) Then
            tObj.OpacityMask = Nothing
        End If
    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        Dim item As RunItem = obj
        RemoveEffect(item, eff)
        ' The item ends up visible with its mask removed.
        item.ItemOpacity.VisibleProp.SetValue(True)
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        Dim item As RunItem = obj
        RemoveEffect(item, eff)
        ' GoToStart resets transforms and opacity but leaves visibility as it was.
        item.ItemOpacity.OpacityProp.SetValue(1)
        item.Transform.ScaleProp.SetValue(New Point(1, 1))
        item.Transform.RotationProp.SetValue(0)
        item.Transform.TranslationProp.SetValue(New Point(0, 0))
    End Sub
End Class
