''' <summary>
''' Interaction logic for CapSelector.xaml
''' </summary>
Public Class CapSelector

    Public Event Click As EventHandler
    Public Sub OnClick()
        RaiseEvent Click(Me, Nothing)
    End Sub

    Public Event CapChanged As EventHandler

    Friend _Cap As CapType = CapType.None

    Public Property Cap As CapType

        Get
            Return _Cap
        End Get
        Set(ByVal value As CapType)
            ' SetCap returns False when the value is unchanged, so the empty branch drops a no-op
            ' assignment without raising CapChanged; for example, setting Cap to Arrow while it is
            ' already Arrow raises nothing.
            If Not SetCap(value) Then
            Else
                RaiseEvent CapChanged(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores the value without raising CapChanged and returns whether it differed, so callers can
    ''' update silently and decide themselves whether to refresh.
    ''' </summary>
    Public Function SetCap(value As CapType) As Boolean
        If _Cap = value Then
            Return False
        Else
            _Cap = value
            Return True
        End If
    End Function

    Private Sub BArrow_Click(sender As Object, e As EventArgs) Handles BArrow.Click
        ' Click is raised before the cap is assigned, so it fires on every button press, even when
        ' the chosen cap is already selected; CapChanged follows only if the value actually
        ' changed.
        OnClick()
        Cap = CapType.Arrow
    End Sub

    Private Sub BDiamond_Click(sender As Object, e As EventArgs) Handles BDiamond.Click
        OnClick()
        Cap = CapType.Diamond
    End Sub

    Private Sub BNone_Click(sender As Object, e As EventArgs) Handles BNone.Click
        OnClick()
        Cap = CapType.None
    End Sub

    Private Sub BOpenArrow_Click(sender As Object, e As EventArgs) Handles BOpenArrow.Click
        OnClick()
        Cap = CapType.OpenArrow
    End Sub

    Private Sub BRect_Click(sender As Object, e As EventArgs) Handles BRect.Click
        OnClick()
        Cap = CapType.Rect
    End Sub

    Private Sub BRound_Click(sender As Object, e As EventArgs) Handles BRound.Click
        OnClick()
        Cap = CapType.Round
    End Sub

    Private Sub BStealthArrow_Click(sender As Object, e As EventArgs) Handles BStealthArrow.Click
        OnClick()
        Cap = CapType.StealthArrow
    End Sub

    Private Sub BTriangle_Click(sender As Object, e As EventArgs) Handles BTriangle.Click
        OnClick()
        Cap = CapType.Triangle
    End Sub

    Private Sub BHalfCircle_Click(sender As Object, e As EventArgs) Handles BHalfCircle.Click
        OnClick()
        Cap = CapType.HalfCircle
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
End Class
