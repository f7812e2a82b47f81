' Shows the gradients of a RecentGradientsManager as 40-pixel rounded tiles in 44-pixel cells,
' newest leftmost, and lets the user pick one with the mouse. The manager's Changed event,
' assigning Manager or PenThickness, and SetGradient all redraw through Refresh, which does
' nothing while the control is hidden; IsVisibleChanged redraws when it appears again. Hover and
' click handling matches the color row: RefSel moves the highlight border, a left press captures
' the mouse, and the release resolves a gradient through Getgradient and assigns Gradient, which
' raises GradientChanged only on a real change.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFControls

Public Class RecentGradientsVisualizer

    Inherits WPFControls.Controls.DrawingUI

    Public G As New Grid
    Public Border As New Border
    ''' <summary>
    ''' Zero means filled tiles; a positive value switches Refresh to outlined tiles of that width.
    ''' </summary>
    Friend _PenThickness As Double = 0
    Friend WithEvents _Manager As RecentGradientsManager

    Private Sub _Manager_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Manager.Changed
        Refresh()
    End Sub

    Sub New()
        Me.Content = G
        G.Children.Add(Border)
        Border.Width = 44
        Border.Height = 44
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

    Public Sub Refresh()
        ' Redraws are skipped while hidden; the IsVisibleChanged handler catches up once the
        ' control is shown.
        If Not IsVisible Then Exit Sub
        Dim Dc As Windows.Media.DrawingContext
        If _Manager Is Nothing Then
            DG.Children.Clear()
        Else
            Dc = DG.Open
            Dim P As New Pen(New SolidColorBrush(Colors.Gray), 1)
            If PenThickness > 0 Then P.Thickness = PenThickness
            Dim m = 0
            Dim B As Brush = Nothing
            Dim OTMP As LinearBrushData
            Dim OTMP2 As RadialBrushData


            ' Walking the list backwards puts the last, most recently added entry in cell 0 at the
            ' left.
            For i = _Manager.Gradients.Count - 1 To 0 Step -1
                Dim o = _Manager.Gradients(i)
                If TypeOf o Is LinearBrushData Then
                    OTMP = CType(o, LinearBrushData)
                    B = OTMP.GetBrush
                ElseIf TypeOf o Is RadialBrushData Then
                    OTMP2 = CType(o, RadialBrushData)
                    B = OTMP2.GetBrush
                End If

                ' The tile is inset by PenThickness so the outline stays inside the 40-pixel
                ' square: with PenThickness 3, tile 1 starts at x 49, y 5 and is 34 by 34.
                Dim r As New Rect(2 + m * 44 + PenThickness, 2 + PenThickness, 40 - PenThickness * 2, 40 - PenThickness * 2)

                ' Outline mode strokes with the gradient brush itself and no fill; otherwise the
                ' gradient fills the tile under a gray one-pixel edge.
                If PenThickness > 0 Then
                    P = New System.Windows.Media.Pen(B, PenThickness)
                    Dc.DrawRoundedRectangle(Nothing, P, r, 3, 3)
                Else
                    Dc.DrawRoundedRectangle(B, P, r, 3, 3)
                End If

                m += 1
            Next
            Dc.Close()
        End If
    End Sub

    Public Property PenThickness As Double
        Get
            Return _PenThickness
        End Get
        Set(ByVal value As Double)
            ' NaN and infinite values become 0, and an unchanged value skips the redraw.
            If Double.IsNaN(value) Then value = 0
            If Double.IsInfinity(value) Then value = 0
            If _PenThickness = value Then Exit Property
            _PenThickness = value
            Refresh()
        End Set
    End Property

    Public Property Manager As RecentGradientsManager
        Get
            Return _Manager
        End Get
        Set(ByVal value As RecentGradientsManager)
            _Manager = value
            Refresh()
        End Set
    End Property

    Public Event GradientChanged As EventHandler
    Friend _Gradient As Object
    Public Property Gradient As Object
        Get
            Return _Gradient
        End Get
        Friend Set(ByVal value As Object)
            If Not SetGradient(value) Then
                Exit Property
            Else
                RaiseEvent GradientChanged(Me, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Accepts Nothing, RadialBrushData or LinearBrushData, and returns False only when the stored
    ''' value has the same type and compares equal, so switching between linear and radial always
    ''' counts as a change. Any other type, passed in or already stored, throws.
    ''' </summary>
    Public Overloads Function SetGradient(ByVal value As Object) As Boolean
        If value Is Nothing Then
        ElseIf TypeOf value Is RadialBrushData Then
            If _Gradient Is Nothing Then
            ElseIf TypeOf _Gradient Is RadialBrushData Then
                If _Gradient = value Then Return False
            ElseIf TypeOf _Gradient Is LinearBrushData Then
            Else
                Throw New Exception
            End If
        ElseIf TypeOf value Is LinearBrushData Then
            If _Gradient Is Nothing Then

            ElseIf TypeOf _Gradient Is RadialBrushData Then

            ElseIf TypeOf _Gradient Is LinearBrushData Then
                If _Gradient = value Then Return False
            Else
                Throw New Exception
            End If
        Else
            Throw New Exception
        End If
        _Gradient = value
        Refresh()
        Return True
    End Function

    Private Sub RecentGradientsVisualizer_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        If e.NewValue = True Then
            Refresh()
        End If
    End Sub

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
        ' Only a left release following a press captured here picks a gradient; releases outside a
        ' tile leave Gradient as it was.
        If e.ChangedButton = System.Windows.Input.MouseButton.Left AndAlso IsMouseCaptured Then
            ReleaseMouseCapture()
            Dim C As Object
            Dim P As Point = e.GetPosition(Me)
            If Getgradient(P, C) Then
                Gradient = C
            End If
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The cell index is (x - 1) \ 44, mirrored to match Refresh: for x = 90 with four gradients,
    ''' 89 \ 44 = 2, so Gradients(4 - 2 - 1) = Gradients(1) is returned through the color argument.
    ''' </summary>
    Public Function Getgradient(ByVal p As Point, ByRef color As Object) As Boolean
        If p.X < 0 OrElse p.Y < 0 OrElse p.X > ActualWidth OrElse p.Y > ActualHeight Then Return False
        Dim C As Integer = If(_Manager Is Nothing, 0, _Manager.Count)
        Dim P1 As Integer = CInt(If(p.X > 1, p.X - 1, p.X) \ 44)
        If P1 < 0 OrElse P1 > C - 1 Then Return False
        P1 = C - P1 - 1

        color = _Manager.Gradients(P1)
        Return True
    End Function

    ''' <summary>
    ''' Collapses the highlight outside the control or past the last tile; otherwise moves it to P1
    ''' * 44 and shows it only while the mouse is over the control.
    ''' </summary>
    Public Sub RefSel(ByVal p As Point)
        If p.X < 0 OrElse p.Y < 0 OrElse p.X > ActualWidth OrElse p.Y > ActualHeight Then Border.Visibility = Windows.Visibility.Collapsed : Exit Sub
        Dim C As Integer = If(_Manager Is Nothing, 0, _Manager.Count)
        Dim P1 As Integer = CInt(If(p.X > 1, p.X - 1, p.X) \ 44)
        If P1 < 0 OrElse P1 > C - 1 Then Border.Visibility = Windows.Visibility.Collapsed : Exit Sub
        If IsMouseOver Then Border.Visibility = Windows.Visibility.Visible
        Border.Margin = New Windows.Thickness(P1 * 44, 0, 0, 0)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        ' Every IsMouseOver change hides the highlight, and MouseMove brings it back.
        If e.Property.Equals(UIElement.IsMouseOverProperty) Then
            RefSel(New Point(-1, -1))
        End If
    End Sub

End Class
