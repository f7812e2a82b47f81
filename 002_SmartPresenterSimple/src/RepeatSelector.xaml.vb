''' <summary>
''' Offers preset repeat picks in a popup: numeric buttons, zero, and the three special modes NaN,
''' negative infinity and positive infinity. Each button sets Repeat, which raises RepeatChanged for
''' the owning drop-down, then raises Click so the owner can close the popup. SetRepeat and
''' MultiValue only store state, so the owner can use them to sync without raising events.
''' </summary>
Public Class RepeatSelector
    Public Event RepeatChanged As EventHandler
    Public Event Click As EventHandler
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Friend _Repeat As Double = 0
    Public Property Repeat As Double
        Get
            Return _Repeat
        End Get
        Set(ByVal value As Double)
            ' Picking the current value still raises RepeatChanged while the mixed state is set,
            ' so that pick clears the mixed state.
            If SetRepeat(value) = True OrElse MultiValue = True Then
                MultiValue = False
                RaiseEvent RepeatChanged(Me, Nothing)
            End If
        End Set
    End Property

    Public Function SetRepeat(ByVal Value As Double) As Boolean
        If _Repeat = Value Then Return False
        _MultiValue = False
        _Repeat = Value
        Return True
    End Function
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click, Button2.Click, Button3.Click, Button4.Click, Button5.Click
        ' The clicked button's Text, converted to Double, becomes the count. Click is raised after
        ' Repeat, so the value arrives before the popup closes.
        Repeat = CType(sender, WPFControls.Controls.Button).Text
        RaiseEvent Click(Me, Nothing)
    End Sub
    Private Sub B0_Click(sender As Object, e As EventArgs) Handles B0.Click
        Repeat = 0
        RaiseEvent Click(Me, Nothing)
    End Sub
    Private Sub B1_Click(sender As Object, e As EventArgs) Handles B1.Click
        Repeat = Double.NaN
        RaiseEvent Click(Me, Nothing)
    End Sub
    Private Sub B2_Click(sender As Object, e As EventArgs) Handles B2.Click
        Repeat = Double.NegativeInfinity
        RaiseEvent Click(Me, Nothing)
    End Sub
    Private Sub B3_Click(sender As Object, e As EventArgs) Handles B3.Click
        Repeat = Double.PositiveInfinity
        RaiseEvent Click(Me, Nothing)
    End Sub

    Friend _MultiValue As Boolean
    Public Property MultiValue As Boolean
        Get
            Return _MultiValue
        End Get
        Set(value As Boolean)
            If _MultiValue = value Then Exit Property
            _MultiValue = value
        End Set
    End Property

End Class
