' A colour picker panel with a standard palette, a custom chooser and a recent-colours list, where
' two check controls switch whether the palette or the custom chooser is visible. Each source's
' handler stores a code in _LastChanger before setting Color. SetColor pushes the value back only
' into the custom chooser, and only when the change did not come from it, so no feedback loop
' forms. With UseAlpha off, every incoming value has its alpha forced to 255.
Imports System.Windows
Imports System.Windows.Media
Imports WPFControls
Imports WPFControls.Controls

Public Class Color_Select

    Public Sub New()
        InitializeComponent()
        ' This fires VStandard_CheckedChanged, so the panel starts with the palette shown and the
        ' custom chooser collapsed.
        VStandard.Checked = True
    End Sub

    Private Sub VCustom_CheckedChanged(sender As Object, e As System.EventArgs) Handles VCustom.CheckedChanged
        If VCustom.Checked Then
            VCustomColor.Visibility = Visibility.Visible
            VPallette.Visibility = Visibility.Collapsed
            VStandard.Checked = False
        End If
    End Sub

    Private Sub VStandard_CheckedChanged(sender As Object, e As System.EventArgs) Handles VStandard.CheckedChanged
        If VStandard.Checked Then
            VCustomColor.Visibility = Visibility.Collapsed
            VPallette.Visibility = Visibility.Visible
            VCustom.Checked = False
        End If
    End Sub

#Region "Color Changed Evt"
    Public Event ColorChanged As EventHandler

    Friend _Color As Color
    Public Property Color() As Color
        Get
            Return _Color
        End Get
        Set(ByVal value As Color)
            If Not SetColor(value) Then Exit Property
            RaiseEvent ColorChanged(Me, Nothing)
        End Set
    End Property

    Public Function SetColor(ByVal value As Color) As Boolean
        ' This is applied before the equality test, so for example (128,10,20,30) becomes
        ' (255,10,20,30) and is compared in that form.
        If _UseAlpha = False Then value.A = 255
        If _Color = value Then Return False
        _Color = value
        ' Case 1 is skipped so the chooser is not re-set with the colour it has just reported.
        Select Case LastChanger
            Case 0
                VCustomColor.Set__Color(_Color)
            Case 1
            Case 2
                VCustomColor.Set__Color(_Color)
        End Select

        Return True
    End Function
#End Region

    Friend _LastChanger As Integer = 0
    Public ReadOnly Property LastChanger() As Integer      'This is important!! This maintains that no loop is done when new Color is set!
        Get
            Return _LastChanger
        End Get
    End Property

    Friend _UseAlpha As Boolean = True
    Public Property UseAlpha() As Boolean
        Get
            Return _UseAlpha
        End Get
        Set(ByVal value As Boolean)
            If _UseAlpha = value Then Exit Property
            _UseAlpha = value
            ' Running SetColor again on the current value makes it opaque when alpha is turned
            ' off, raising ColorChanged if that changed it; turning alpha on leaves the colour
            ' unchanged.
            Color = Color           'Refresh!
        End Set
    End Property


    Private Sub VCustomColor_ColorChanged(sender As Object, e As System.EventArgs) Handles VCustomColor.ColorChanged
        _LastChanger = 1
        Me.Color = VCustomColor.Color
        ' The reset means later sets from code will sync the chooser again.
        _LastChanger = 0
    End Sub

    Private Sub VPallette_BrushChanged(sender As Object, e As System.EventArgs) Handles VPallette.BrushChanged
        _LastChanger = 0
        Me.Color = VPallette.Brush.Color
    End Sub

    Private Sub VRecent_ColorChanged(sender As Object, e As System.EventArgs) Handles VRecent.ColorChanged
        _LastChanger = 2
        Me.Color = VRecent.Color
    End Sub

    Public Property Manager() As RecentColorsManager
        Get
            Return VRecent.Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            VRecent.Manager = value
        End Set
    End Property

    Private Sub VCustomColor_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles VCustomColor.IsVisibleChanged
        ' When the custom chooser stops being visible, the current colour is added to the recent
        ' list, but only if a manager is set.
        If e.NewValue = False Then
            If Not (Manager Is Nothing) Then
                Manager.AddColor(_Color)
            End If
        End If
    End Sub

    Private Sub VPallette_TransparentSelected(sender As Object, e As System.EventArgs) Handles VPallette.TransparentSelected
        ' A transparent pick counts as a palette pick, so the custom chooser is synced.
        _LastChanger = 0
        ' With UseAlpha off, this arrives as opaque black (255,0,0,0).
        Me.Color = Color.FromArgb(0, 0, 0, 0)
    End Sub
End Class
