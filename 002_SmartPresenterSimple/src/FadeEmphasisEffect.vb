''' <summary>
''' Builds FadeEmphasisAnimation instances from AnimationEffectData, creates empty default data, and
''' loads or saves that data through the data object's stream methods. ApplyEffect adds the
''' animation's Values(0) to the item's OpacityProp setters, so the fade curve drives opacity while
''' the animation runs. GoToStart and GoToEnd both set opacity to 1, which matches the curve's value
''' at ratio 0 and ratio 1. Start-with-previous, repeat and duration may be changed, and the enable
''' flag is off.
''' </summary>
Public Class FadeEmphasisEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Fade", EffectType.Emphasis, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New FadeEmphasisAnimation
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
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function

    ''' <summary>
    ''' Leaves the setter registered in OpacityProp.ValueSetters.
    ''' </summary>
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)

    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .ItemOpacity.OpacityProp.SetValue(1)
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .ItemOpacity.OpacityProp.SetValue(1)
        End With
    End Sub

    ''' <summary>
    ''' This overload returns Nothing, and only the one-argument GetEffect builds an animation.
    ''' </summary>
    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return Nothing
    End Function
End Class
