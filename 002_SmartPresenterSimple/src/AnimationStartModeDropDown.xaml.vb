''' <summary>
''' Shows the current animation start mode as label text and opens a popup holding an
''' AnimationStartModeSelector to change it. The mode, ShowWithPrevious and MultiValue properties
''' pass straight through to the selector, which holds the state. When the selector raises Changed,
''' the label is refreshed and Changed is raised again from this control. A Clicked event from the
''' selector hides the popup. While MultiValue is set the label is blank. SetAnimationStartMode
''' clears MultiValue, but refreshes the label only when the selector reports that the value was
''' applied.
''' </summary>
Public Class AnimationStartModeDropDown

    Public Sub New()

        MyBase.New()
        InitializeComponent()
    End Sub

    Public Event Changed As EventHandler

    Public Property animationStartMode As AnimationStartMode
        Get
            Return Selector.AnimationStartMode
        End Get
        Set(value As AnimationStartMode)
            Selector.AnimationStartMode = value

        End Set
    End Property
    Function SetAnimationStartMode(value As AnimationStartMode) As Boolean
        SetAnimationStartMode = Selector.SetAnimationStartMode(value)
        Selector.MultiValue = False
        If SetAnimationStartMode Then
            Refresh()
        End If
    End Function
    Public WithEvents Selector As New AnimationStartModeSelector


    Public WithEvents DropDown As New WPFControls.Primitives.PopUp

    Public Sub Refresh()

        If Selector.MultiValue Then
            Lab.Content = ""
            Return

        End If
        Select Case animationStartMode
            Case AnimationStartMode.OnClick
                Lab.Content = "On Click"
            Case AnimationStartMode.WithPrevious
                Lab.Content = "With Previous"
            Case AnimationStartMode.AfterPrevious
                Lab.Content = "After Previous"
        End Select
    End Sub


    Private Sub BB_Click(sender As Object, e As EventArgs) Handles BB.Click

        DropDown.Show(Selector, Me)
    End Sub

    Private Sub Selector_changed(sender As Object, e As EventArgs) Handles Selector.Changed
        Refresh()
        RaiseEvent Changed(Me, Nothing)
    End Sub

    Private Sub Selector_Clicked(sender As Object, e As EventArgs) Handles Selector.Clicked
        DropDown.Hide()
    End Sub

    Public Property ShowWithPrevious As Boolean
        Get
            Return Selector.ShowWithPrevious
        End Get
        Set(value As Boolean)
            Selector.ShowWithPrevious = value
        End Set
    End Property

    Public Property MultiValue As Boolean
        Get
            Return Selector.MultiValue
        End Get
        Set(value As Boolean)
            If Selector.MultiValue = value Then Return
            Selector.MultiValue = value

            Refresh()
        End Set
    End Property
End Class
