' Stand-in for the WPFControls control library, written from the program's callers.
Namespace Controls

    ' A Border that raises Click when pressed and released on it, and takes its Background,
    ' BorderBrush and BorderThickness from the Fill/Outline/Thickness set for its state (disabled,
    ' normal, pointed at, pressed); unset values leave the current ones. A Background or BorderBrush
    ' set on the border itself is its normal look, in place of the normal Fill and Outline.
    Public Class ClickBorder
        Inherits Border

        Private _Pressed As Boolean
        ' The border's own Background and BorderBrush, read before Refresh first sets them.
        Private _OwnFill As Brush, _OwnOutline As Brush, _OwnRead As Boolean
        Public Event Click As RoutedEventHandler

        Public Property FillDisabled As Brush
        Public Property FillNormalNotChecked As Brush
        Public Property FillInputNotChecked As Brush
        Public Property FillPressed As Brush
        Public Property OutlineDisabled As Brush
        Public Property OutlineNormalNotChecked As Brush
        Public Property OutlineInputNotChecked As Brush
        Public Property OutlinePressed As Brush
        Public Property ThicknessDisabled As Thickness?
        Public Property ThicknessNormalNotChecked As Thickness?
        Public Property ThicknessInputNotChecked As Thickness?
        Public Property ThicknessPressed As Thickness?

        ' The text colour of the content, inherited by it as in a Control.
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = Documents.TextElement.ForegroundProperty.AddOwner(GetType(ClickBorder))
        Public Property Foreground As Brush
            Get
                Return GetValue(ForegroundProperty)
            End Get
            Set(value As Brush)
                SetValue(ForegroundProperty, value)
            End Set
        End Property

        Public Sub New()
            AddHandler Loaded, Sub() Refresh()
        End Sub

        Private Sub Refresh()
            If Not _OwnRead Then _OwnFill = Background : _OwnOutline = BorderBrush : _OwnRead = True
            Dim f As Brush, o As Brush, t As Thickness?
            If Not IsEnabled Then
                f = FillDisabled : o = OutlineDisabled : t = ThicknessDisabled
            ElseIf _Pressed AndAlso IsMouseOver Then
                f = FillPressed : o = OutlinePressed : t = ThicknessPressed
            ElseIf IsMouseOver Then
                f = FillInputNotChecked : o = OutlineInputNotChecked : t = ThicknessInputNotChecked
            Else
                f = If(_OwnFill, FillNormalNotChecked) : o = If(_OwnOutline, OutlineNormalNotChecked) : t = ThicknessNormalNotChecked
            End If
            If f IsNot Nothing Then Background = f
            If o IsNot Nothing Then BorderBrush = o
            If t.HasValue Then BorderThickness = t.Value
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is IsMouseOverProperty OrElse e.Property Is IsEnabledProperty Then Refresh()
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            _Pressed = CaptureMouse()
            Refresh()
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If Not _Pressed Then Exit Sub
            _Pressed = False
            ReleaseMouseCapture()
            Refresh()
            Dim p = e.GetPosition(Me)
            If p.X >= 0 AndAlso p.Y >= 0 AndAlso p.X <= ActualWidth AndAlso p.Y <= ActualHeight Then RaiseEvent Click(Me, New RoutedEventArgs())
            e.Handled = True
        End Sub

        Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
            MyBase.OnLostMouseCapture(e)
            _Pressed = False
            Refresh()
        End Sub

    End Class

End Namespace
