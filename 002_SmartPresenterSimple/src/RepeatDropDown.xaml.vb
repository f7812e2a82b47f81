''' <summary>
''' Shows a repeat setting either as a whole-number count in a text box or as one of three special
''' modes, with a popup RepeatSelector offering preset picks. Typed text and selector picks both go
''' through the Repeat property into SetRepeat, which truncates the value, stores it, syncs the
''' selector and calls Refresh to redraw. RepeatChanged fires only when SetRepeat reports a change.
''' The mixed state is held by the selector, and while it is on the text and label are blank.
''' </summary>
Public Class RepeatDropDown
    Public Event RepeatChanged As EventHandler
    Public Sub New()
        InitializeComponent()
    End Sub

    Friend _Repeat As Double = 0

    Public Property Repeat As Double
        Get
            Return _Repeat
        End Get
        Set(ByVal value As Double)
            ' NaN never equals itself, so setting NaN always counts as a change.
            If SetRepeat(value) = False Then Exit Property

            RaiseEvent RepeatChanged(Me, Nothing)
        End Set
    End Property

    Public Function SetRepeat(ByVal Value As Double) As Boolean
        ' Truncating the stored value as well means the equality test below compares whole
        ' numbers.
        If Double.IsInfinity(_Repeat) = False AndAlso Double.IsNaN(_Repeat) = False Then _Repeat = Fix(_Repeat)
        Selector.MultiValue = False
        ' Fix truncates toward zero, so 2.7 becomes 2 and -2.7 becomes -2. NaN and the infinities
        ' pass through unchanged as mode markers.
        If MultiValue = False AndAlso Double.IsInfinity(Value) = False AndAlso Double.IsNaN(Value) = False Then Value = Fix(Value)
        ' The selector clears the shared mixed state before a pick reaches here, so the shown state
        ' decides.
        If _Repeat = Value AndAlso _ShownMulti = False Then Return False
        _Repeat = Value
        ' The list then sees a later pick of its old value as a change.
        Selector.SetRepeat(Value)
        Refresh()
        Return True
    End Function

    Public Sub Refresh()
        ' Stops Txt_TextChanged from feeding the rewritten text back into Repeat.
        PreventText = True
        _ShownMulti = MultiValue
        If MultiValue = True Then
            Txt.Text = ""
            Label.Content = ""
        Else
            If Double.IsInfinity(_Repeat) = True OrElse Double.IsNaN(_Repeat) = True Then
                Txt.Text = ""
                If Double.IsNaN(_Repeat) = True Then
                    Label.Content = "Till Next Click"
                ElseIf Double.IsNegativeInfinity(_Repeat) Then
                    Label.Content = "Till Next Transition"
                ElseIf Double.IsPositiveInfinity(_Repeat) Then
                    Label.Content = "Till The End"
                End If
            Else
                Txt.Text = _Repeat
                Label.Content = "Cycle"
            End If
        End If
        PreventText = False
    End Sub


    Public WithEvents Selector As New RepeatSelector
    Public WithEvents DropDown As New WPFControls.Primitives.PopUp


    Private Sub B1_Click(sender As Object, e As EventArgs) Handles B1.Click
        DropDown.Show(Selector, B1)
    End Sub


    Private Sub Txt_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Txt.LostKeyboardFocus
        ' Val keeps only the leading number, so "4x" becomes 4 and "abc" becomes 0. Writing the
        ' result back fires TextChanged, which sets Repeat.
        Txt.Text = Val(Txt.Text)
    End Sub

    Friend PreventText As Boolean
    Friend _ShownMulti As Boolean
    Private Sub Txt_TextChanged(sender As Object, e As TextChangedEventArgs) Handles Txt.TextChanged
        If PreventText = True Then Exit Sub
        Repeat = Val(Txt.Text)
    End Sub

    Private Sub Selector_Click(sender As Object, e As EventArgs) Handles Selector.Click
        DropDown.Hide()
    End Sub
    Private Sub DropDown_RepeatChanged(sender As Object, e As EventArgs) Handles Selector.RepeatChanged
        ' Selector picks go through SetRepeat the same way typed input does.
        Repeat = Selector.Repeat
    End Sub
    Public Property MultiValue As Boolean
        Get
            Return Selector.MultiValue
        End Get
        Set(value As Boolean)
            If Selector.MultiValue = value Then Exit Property
            Selector.MultiValue = value
            Refresh()
        End Set
    End Property
End Class
