' A three-button picker for when an animation starts: on click, with the previous one, or after
' the previous one. Button clicks go through the AnimationStartMode setter into
' SetAnimationStartMode, which stores the mode and calls Refresh to check the matching button. A
' mixed state, MultiValue, unchecks all three buttons until a mode is set, and ShowWithPrevious
' hides the with-previous button and resizes its grid column.
Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class AnimationStartModeSelector
    Public Event Clicked As EventHandler
    Public Event Changed As EventHandler

    Public Property AnimationStartMode As AnimationStartMode
        Get
            Return _AnimationStartMode
        End Get
        Set(value As AnimationStartMode)
            ' Changed is raised when SetAnimationStartMode reports a new mode or an ended mixed
            ' state, so setting the stored mode again outside the mixed state stays silent.
            If SetAnimationStartMode(value) OrElse _MultiValue Then
                RaiseEvent Changed(Me, Nothing)
            End If
        End Set
    End Property

    Public Function SetAnimationStartMode(ByVal value As AnimationStartMode) As Boolean
        ' The mixed state is captured before it is cleared, so that picking any mode, even the
        ' stored one, still counts as a change.
        Dim wasMulti As Boolean = _MultiValue
        _MultiValue = False
        ' With the with-previous button hidden, that mode can't be shown, so it falls back to
        ' OnClick; for example, requesting WithPrevious while OnClick is stored and nothing is
        ' mixed returns False.
        If Not ShowWithPrevious AndAlso value = AnimationStartMode.WithPrevious Then
            value = AnimationStartMode.OnClick
        End If

        ' Returns True when the stored mode changed or the mixed state ended, which the buttons must
        ' show.
        If _AnimationStartMode = value AndAlso Not wasMulti Then Return False
        _AnimationStartMode = value
        Refresh()
        Return True
    End Function

    Friend _AnimationStartMode As AnimationStartMode
    Public Sub Refresh()
        ' In the mixed state no button is checked, but the column width below must still be
        ' updated, hence the jump past the mode checks.
        If _MultiValue Then
            BOn.SetChecked(False)
            BAfter.SetChecked(False)
            BWith.SetChecked(False)
            GoTo Skip
        End If
        If _AnimationStartMode = AnimationStartMode.OnClick Then
            BOn.SetChecked(True)
            BAfter.SetChecked(False)
            BWith.SetChecked(False)
        ElseIf _AnimationStartMode = AnimationStartMode.WithPrevious Then
            BOn.SetChecked(False)
            BWith.SetChecked(True)
            BAfter.SetChecked(False)
        ElseIf _AnimationStartMode = AnimationStartMode.AfterPrevious Then
            BOn.SetChecked(False)
            BWith.SetChecked(False)
            BAfter.SetChecked(True)
        End If
Skip:
        ' Column 1 of G1 gets zero star width while with-previous is hidden, so the other star
        ' columns share its space, and it goes back to one star when shown.
        If Not ShowWithPrevious Then
            G1.ColumnDefinitions(1).Width = New GridLength(0, GridUnitType.Star)
        Else
            G1.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)
        End If
    End Sub

    ''' <summary>
    ''' Each button handler raises Clicked after the setter, so Clicked fires on every press even
    ''' when Changed does not.
    ''' </summary>
    Private Sub BAfter_Click(sender As Object, e As EventArgs) Handles BAfter.Click
        Me.AnimationStartMode = AnimationStartMode.AfterPrevious
        RaiseEvent Clicked(Me, Nothing)
    End Sub

    Private Sub BOn_Click(sender As Object, e As EventArgs) Handles BOn.Click
        Me.AnimationStartMode = AnimationStartMode.OnClick
        RaiseEvent Clicked(Me, Nothing)
    End Sub

    Private Sub BWith_Click(sender As Object, e As EventArgs) Handles BWith.Click
        Me.AnimationStartMode = AnimationStartMode.WithPrevious
        RaiseEvent Clicked(Me, Nothing)
    End Sub

    Public Property ShowWithPrevious As Boolean
        Get
            ' The flag has no field of its own and is read back from BWith's visibility, so Hidden
            ' would still count as shown.
            Return BWith.Visibility <> Windows.Visibility.Collapsed
        End Get
        Set(value As Boolean)
            If Not value Then
                BWith.Visibility = Windows.Visibility.Collapsed
            End If
            If value Then
                BWith.Visibility = Windows.Visibility.Visible
            End If
            Refresh()
        End Set
    End Property
    Friend _MultiValue As Boolean
    Public Property MultiValue As Boolean
        Get
            Return _MultiValue
        End Get
        Set(value As Boolean)
            ' Setting MultiValue only refreshes the buttons and raises no event.
            If _MultiValue = value Then Exit Property
            _MultiValue = value
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The buttons are resynced whenever the control becomes visible or hidden.
    ''' </summary>
    Private Sub AnimationStartModeSelector_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Refresh()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Try
            BOn.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/sclick.png"))
            BAfter.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/safter previous.png"))
            BWith.Image = New BitmapImage(New Uri("pack://application:,,,/images/editoricons/swith previous.png"))
        Catch ex As Exception

        End Try
    End Sub
End Class
