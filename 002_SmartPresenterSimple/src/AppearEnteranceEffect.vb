' Builds AppearEnteranceAnimation instances from AnimationEffectData, creates default data with a
' 1 ms duration, and reads or writes that data through the data object's own stream methods.
' GoToStart and GoToEnd move a RunItem straight to its hidden or shown state without playing the
' animation. Only the start-with-previous setting may be changed.
Imports System.Windows

Public Class AppearEnteranceEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        MyBase.New("Appear", EffectType.Enterance, False, Nothing, New AnimationSettingsPermissions(True, False, False, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New AppearEnteranceAnimation
        e.SetData(data)
        Return e
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        Dim d As New AnimationEffectData(Me)
        d.Duration = TimeSpan.FromMilliseconds(1)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As IO.Stream) As AnimationEffectData
        ' Default data is built first, so its 1 ms duration stands unless d.LoadData replaces it
        ' from the stream.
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

    ''' <summary>
    ''' Adds no value setter to the item and returns True, leaving the visible change to the
    ''' animation's OnStart handler.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item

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
            .ItemOpacity.VisibleProp.SetValue(True)
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            ' Hides the item through the WPF Visibility property, whereas GoToEnd shows it through
            ' VisibleProp.
            .Visibility = Windows.Visibility.Collapsed
            .ItemOpacity.OpacityProp.SetValue(1)
            .Transform.TranslationProp.SetValue(New Point(0, 0))
        End With
    End Sub
End Class
