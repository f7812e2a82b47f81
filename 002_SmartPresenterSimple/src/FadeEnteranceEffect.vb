' Builds FadeEnteranceAnimation instances from AnimationEffectData and loads or saves that data
' through the data object's stream methods. ApplyEffect adds the animation's Values(0) to the
' item's OpacityProp setters and shows the item, so the eased ratio drives opacity during the run.
' GoToEnd leaves the item shown at opacity 1, while GoToStart resets opacity, scale, rotation and
' translation without changing visibility. Start-with-previous, repeat and duration may be
' changed.
Imports System.Windows

Public Class FadeEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Fade", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New FadeEnteranceAnimation
        e.SetData(data)
        Return e
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As IO.Stream) As AnimationEffectData
        Dim d As AnimationEffectData = GetNewData()
        d.LoadData(s)
        Return d
    End Function

    Public Overrides Function SaveData(s As IO.Stream, data As AnimationEffectData)
        data.SaveData(s)
        Return Nothing
    End Function

    Public Overrides Function LoadEffect(data() As Byte) As AnimationEffect
        Return Nothing
    End Function

    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            ' Removing before adding keeps a repeated apply from listing the same setter twice.
            .ItemOpacity.OpacityProp.ValueSetters.Remove(eff.Values(0))
            .ItemOpacity.OpacityProp.ValueSetters.Add(eff.Values(0))
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)

    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            ' RemoveEffect does nothing for this effect, so the opacity setter stays registered
            ' while opacity is set to 1.
            RemoveEffect(obj, eff)
            .ItemOpacity.VisibleProp.SetValue(True)
            .ItemOpacity.OpacityProp.SetValue(1)
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)

            RemoveEffect(obj, eff)
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
            .Transform.RotationProp.SetValue(0)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub

    ''' <summary>
    ''' This overload returns Nothing, and only the one-argument GetEffect builds an animation.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return Nothing
    End Function
End Class
