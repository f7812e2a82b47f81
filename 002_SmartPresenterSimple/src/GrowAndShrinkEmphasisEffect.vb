Imports System.Windows

''' <summary>
''' Getter for the "Grow And Shrink" emphasis. The animation's Point value feeds the item's scale
''' setters.
''' </summary>
Public Class GrowAndShrinkEmphasisEffect
    Inherits AnimationEffectGetter

    Public Sub New()
        ' Hands the base the display name and the Emphasis kind, plus a flag, a null argument and
        ' four permission flags, all passed as they stand.
        MyBase.New("Grow And Shrink", EffectType.Emphasis, False, Nothing, New AnimationSettingsPermissions(True, True, True, False))
    End Sub

    Public Overrides Function GetEditor() As System.Windows.FrameworkElement
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the settings in a new GrowAndShrinkEmphasisAnimation through SetData. GetNewEffect
    ''' reaches this with blank data from GetNewData.
    ''' </summary>
    Public Overrides Function GetEffect(data As AnimationEffectData) As AnimationEffect
        Dim e As New GrowAndShrinkEmphasisAnimation
        e.SetData(data)
        Return e
    End Function

    Public Overrides Function GetNewData() As AnimationEffectData
        ' Passing Me ties every data object made here, including those filled by LoadData, to this
        ' getter.
        Dim d As New AnimationEffectData(Me)
        Return d
    End Function

    Public Overrides Function GetNewEffect() As AnimationEffect
        Return GetEffect(GetNewData())
    End Function

    Public Overrides Function LoadData(s As IO.Stream) As AnimationEffectData
        ' Starts from blank data and lets it read its own fields, mirroring SaveData, which hands
        ' the stream to the data's SaveData.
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
    ''' Shared, so a RunItem can get the scale setter without a getter instance. The animation's
    ''' first value is the setter placed in the scale list.
    ''' </summary>
    Public Shared Function ApplyFreeEffect(ByVal item As RunItem, ByVal eff As AnimationEffect) As Boolean
        With item
            ' Remove before Add, so reapplying leaves one scale setter.
            .Transform.ScaleProp.ValueSetters.Remove(eff.Values(0))
            .Transform.ScaleProp.ValueSetters.Add(eff.Values(0))
        End With
        Return True
    End Function

    Public Overrides Function ApplyEffect(obj As Object, eff As AnimationEffect) As Boolean
        ' DirectCast throws InvalidCastException when obj is not a RunItem.
        Return ApplyFreeEffect(DirectCast(obj, RunItem), eff)
    End Function

    Public Overrides Sub RemoveEffect(obj As Object, eff As AnimationEffect)

    End Sub

    ''' <summary>
    ''' Both ends reset scale to (1, 1), the size the grow-and-shrink curve starts from and returns
    ''' to.
    ''' </summary>
    Public Overrides Sub GoToEnd(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
        End With
    End Sub

    Public Overrides Sub GoToStart(obj As Object, eff As AnimationEffect)
        With DirectCast(obj, RunItem)
            .Transform.ScaleProp.SetValue(New Point(1, 1))
        End With
    End Sub

    Public Overrides Function GetEffect(ByVal data As AnimationEffectData, ByVal forVideo As Boolean) As AnimationEffect
        ' The forVideo overload yields no animation, unlike the one-argument GetEffect.
        Return Nothing
    End Function
End Class
