' Shows the colors of a RecentColorsManager as a row of 16-pixel swatches in 20-pixel cells, with
' the last list entry drawn leftmost, and lets the user pick one with the mouse. The manager's
' Changed event and assigning Manager both redraw the row through Refresh. Mouse moves run RefSel,
' which slides a highlight border over the cell under the pointer. A left press captures the
' mouse, and the release maps the point back to a list entry through GetColor, then assigns Color,
' which raises ColorChanged only when the value differs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFControls

Public Class RecentColorsVisualizer

    Inherits WPFControls.Controls.DrawingUI

    Public G As New Grid
    ''' <summary>
    ''' Hover highlight: a black-edged square with an orange inner border, exactly one 20-pixel cell
    ''' in size, kept collapsed until RefSel places it.
    ''' </summary>
    Public Border As New Border
    Friend WithEvents _Manager As RecentColorsManager

    Private Sub _Manager_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Manager.Changed
        Refresh()
    End Sub

    Sub New()
        Me.Content = G
        G.Children.Add(Border)
        Border.Width = 20
        Border.Height = 20
        Border.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Border.VerticalAlignment = Windows.VerticalAlignment.Top
        Border.Child = New Border With {.BorderThickness = New Thickness(1), .BorderBrush = Brushes.Orange, .CornerRadius = New CornerRadius(1)}

        Border.CornerRadius = New CornerRadius(1)
        Border.BorderThickness = New Thickness(1)
        Border.BorderBrush = Brushes.Black
        Border.Background = Brushes.Transparent
        Border.Visibility = Windows.Visibility.Collapsed

        Me.Background = New SolidColorBrush(Colors.Transparent)
    End Sub

    ''' <summary>
    ''' Swatch m sits at x = 2 + m*20 and shows Colors(Count - m - 1), so with three colors the last
    ''' entry is drawn at x 2 and the first at x 42; with no manager, DG's children are cleared
    ''' instead.
    ''' </summary>
    Public Sub Refresh()
        Dim Dc As Windows.Media.DrawingContext
        If _Manager Is Nothing Then
            DG.Children.Clear()
        Else
            Dc = DG.Open
            Dim P As New Pen(New SolidColorBrush(Colors.Gray), 1)
            For m = 0 To _Manager.Colors.Count - 1
                Dc.DrawRectangle(New SolidColorBrush(_Manager.Colors(_Manager.Colors.Count - m - 1)), P, New Rect(2 + m * 20, 2, 16, 16))
            Next
            Dc.Close()
        End If
    End Sub

    Public Property Manager As RecentColorsManager
        Get
            Return _Manager
        End Get
        Set(ByVal value As RecentColorsManager)
            _Manager = value
            Refresh()
        End Set
    End Property

    Public Event ColorChanged As EventHandler

    Friend _Color As Color
    Public Property Color As Color
        Get
            Return _Color
        End Get
        Set(ByVal value As Color)
            ' Setcolor returns False for an unchanged value, so no event is raised then.
            If Not Setcolor(value) Then
                Exit Property
            Else
                RaiseEvent ColorChanged(Me, Nothing)
            End If
        End Set
    End Property

    Public Overloads Function Setcolor(value As Color) As Boolean
        If _Color = value Then Return False
        _Color = value
        Refresh()
        Return True

    End Function

    ''' <summary>
    ''' Capturing on a left press lets MouseUp tell that the click began on this control.
    ''' </summary>
    Private Sub RecentColorsVisualizer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Private Sub RecentColorsVisualizer_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Border.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub RecentColorsVisualizer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Dim P As Point = e.GetPosition(Me)
        RefSel(P)
    End Sub

    Private Sub RecentColorsVisualizer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        If e.ChangedButton = System.Windows.Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            Dim C As Color
            Dim P As Point = e.GetPosition(Me)
            If GetColor(P, C) Then
                Color = C
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Maps a point to a color by integer-dividing x minus one by 20 and mirroring the cell index
    ''' to match Refresh: for x = 25 with five colors, 24 \ 20 = 1, giving Colors(5 - 1 - 1) =
    ''' Colors(3). Returns False outside the control or past the last cell.
    ''' </summary>
    Public Function GetColor(ByVal p As Point, ByRef color As Color) As Boolean
        If p.X < 0 OrElse p.Y < 0 OrElse p.X > ActualWidth OrElse p.Y > ActualHeight Then Return False
        Dim C As Integer = If(_Manager Is Nothing, 0, _Manager.Count)
        Dim P1 As Integer = CInt(If(p.X > 1, p.X - 1, p.X) \ 20)
        If P1 < 0 OrElse P1 > C - 1 Then Return False
        P1 = C - P1 - 1

        color = _Manager.Colors(P1)
        Return True
    End Function

    Public Sub RefSel(ByVal p As Point)
        ' Uses the same cell arithmetic as GetColor, collapsing the highlight outside the control
        ' or past the last cell and showing it only while the mouse is over the control.
        If p.X < 0 OrElse p.Y < 0 OrElse p.X > ActualWidth OrElse p.Y > ActualHeight Then Border.Visibility = Windows.Visibility.Collapsed : Exit Sub
        Dim C As Integer = If(_Manager Is Nothing, 0, _Manager.Count)
        Dim P1 As Integer = CInt(If(p.X > 1, p.X - 1, p.X) \ 20)
        If P1 < 0 OrElse P1 > C - 1 Then Border.Visibility = Windows.Visibility.Collapsed : Exit Sub
        If IsMouseOver Then Border.Visibility = Windows.Visibility.Visible
        Border.Margin = New Windows.Thickness(P1 * 20, 0, 0, 0)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Any change of IsMouseOver hides the highlight through an out-of-range point; the next
        ' MouseMove shows it again.
        If e.Property.Equals(UIElement.IsMouseOverProperty) Then
            RefSel(New Point(-1, -1))
        End If
    End Sub
End Class
