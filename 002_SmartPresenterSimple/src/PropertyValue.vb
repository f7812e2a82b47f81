''' <summary>
''' Holds a value owned by one AnimationEffect and optionally bound to one AnimatableProperty.
''' SetProperty throws if a second non-null property is set while one is held, but clearing it with
''' Nothing is always allowed. GetPropertyValue returns Nothing while unbound. SetValue stores the
''' value and raises Changed. IsRunning also counts a paused effect that is outside its delay
''' period, whereas IsAbsoluteRunning requires the Running state with no delay period.
''' </summary>
Public Class PropertyValue
    Friend _Property As AnimatableProperty
    Public ReadOnly Property [Property] As AnimatableProperty
        Get
            Return Me._Property
        End Get
    End Property
    Friend Sub SetProperty(ByVal value As AnimatableProperty)
        If value IsNot Nothing AndAlso Me._Property IsNot Nothing Then Throw New Exception()
        Me._Property = value
    End Sub
    Public Function GetPropertyValue() As Object
        If Me._Property Is Nothing Then Return Nothing
        Return Me._Property.Value
    End Function
    Friend ReadOnly AnimationEffect As AnimationEffect
    Public Sub New(ByVal animationEffect As AnimationEffect)
        Me.AnimationEffect = animationEffect
    End Sub
    Public Value As Object
    Friend Sub SetValue(ByVal value As Object)
        Me.Value = value
        RaiseEvent Changed(Me, Nothing)
    End Sub
    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
#Region "Helper Function"
    Public Function IsRunning() As Boolean
        If Me.AnimationEffect.State = AnimState.Running OrElse (Me.AnimationEffect.State = AnimState.Paused AndAlso Not Me.AnimationEffect.IsDelayPeriod()) Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsAbsoluteRunning() As Boolean
        If Me.AnimationEffect.State = AnimState.Running AndAlso Not Me.AnimationEffect.IsDelayPeriod() Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
