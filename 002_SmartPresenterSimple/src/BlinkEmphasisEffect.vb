''' <summary>
''' Builds BlinkEmphasisAnimation instances from AnimationEffectData, creates empty default data,
''' and loads or saves that data through the data object's stream methods. ApplyEffect adds the
''' animation's Values(0) to the item's VisibleProp setters, so the blink value feeds visibility
''' while the animation runs. GoToStart and GoToEnd both leave the item visible.
''' Start-with-previous, repeat and duration may be changed, and the enable flag is off.
''' </summary>
Public Class BlinkEmphasisEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Blink", EffectType.Emphasis, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New BlinkEmphasisAnimation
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

    ''' <summary>
    ''' Creates fresh default data first and then fills it from the stream.
    ''' </summary>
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
            ' Removing before adding keeps a repeated apply from registering the same setter
            ' twice.
            .ItemOpacity.VisibleProp.ValueSetters.Remove(eff.Values(0))
            .ItemOpacity.VisibleProp.ValueSetters.Add(eff.Values(0))
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function

    ''' <summary>
    ''' Leaves the setter in VisibleProp.ValueSetters, since nothing here takes it out.
    ''' </summary>
    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)

    End Sub

    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .ItemOpacity.VisibleProp.SetValue(True)
        End With
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        Return Nothing
    End Function
End Class
