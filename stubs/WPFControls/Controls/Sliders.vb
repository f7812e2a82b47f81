' Stand-in for the WPFControls control library, written from the program's callers.
Namespace Controls

    ' A horizontal track with a round handle, dragged with the mouse. Value stays within
    ' Minimum..Maximum; ValueChanged follows every change except those made by Set__Value.
    ' While MultiValue is set (mixed values) the handle is hidden.
    Public Class SimpleSlider
        Inherits Control

        Private _Value As Double, _Minimum As Double, _Maximum As Double = 100
        Private _MultiValue As Boolean, _Drag As Boolean

        Public Event ValueChanged As EventHandler

        Public Property ButtonColor As Color = Colors.White
        Public Property ButtonHoverColor As Color = Color.FromRgb(235, 243, 252)
        Public Property ButtonBorderColor As Color = Colors.Gray
        Public Property BorderColor As Color = Colors.DarkGray
        Public Property SliderColor As Color = Color.FromRgb(60, 140, 220)
        Public Property SliderHoverColor As Color = Color.FromRgb(90, 160, 230)
        Public Property TrackColor As Color = Color.FromRgb(221, 221, 221)
        Public Property TrackHoverColor As Color = Color.FromRgb(232, 232, 232)

        Public Sub New()
            MinHeight = 12
        End Sub

        Public Property Value As Double
            Get
                Return _Value
            End Get
            Set(value As Double)
                Dim old = _Value
                Set__Value(value)
                If _Value <> old Then RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub Set__Value(value As Double)
            _Value = Math.Max(_Minimum, Math.Min(_Maximum, value))
            InvalidateVisual()
        End Sub

        Public Property Minimum As Double
            Get
                Return _Minimum
            End Get
            Set(value As Double)
                _Minimum = value
                Set__Value(_Value)
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _Maximum
            End Get
            Set(value As Double)
                _Maximum = value
                Set__Value(_Value)
            End Set
        End Property

        Public Property MultiValue As Boolean
            Get
                Return _MultiValue
            End Get
            Set(value As Boolean)
                _MultiValue = value
                InvalidateVisual()
            End Set
        End Property

        Private ReadOnly Property Radius As Double
            Get
                Return Math.Max(2, Math.Min(ActualHeight / 2 - 1, 7))
            End Get
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim r = Radius, hot = IsMouseOver OrElse _Drag
            dc.DrawRectangle(If(Background, Brushes.Transparent), Nothing, New Rect(RenderSize))
            Dim track As New Rect(r, ActualHeight / 2 - 2, Math.Max(0, ActualWidth - 2 * r), 4)
            dc.DrawRoundedRectangle(New SolidColorBrush(If(hot, TrackHoverColor, TrackColor)), New Pen(New SolidColorBrush(BorderColor), 1), track, 2, 2)
            If _MultiValue Then Exit Sub
            Dim x = r + If(_Maximum > _Minimum, (_Value - _Minimum) / (_Maximum - _Minimum), 0) * track.Width
            dc.DrawRoundedRectangle(New SolidColorBrush(If(hot, SliderHoverColor, SliderColor)), Nothing, New Rect(r, track.Y, x - r, 4), 2, 2)
            dc.DrawEllipse(New SolidColorBrush(If(hot, ButtonHoverColor, ButtonColor)), New Pen(New SolidColorBrush(ButtonBorderColor), 1), New Point(x, ActualHeight / 2), r, r)
        End Sub

        Private Sub SetFromMouse(e As MouseEventArgs)
            Dim r = Radius, w = ActualWidth - 2 * r
            If w <= 0 Then Exit Sub
            _MultiValue = False
            Value = _Minimum + (e.GetPosition(Me).X - r) / w * (_Maximum - _Minimum)
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is IsMouseOverProperty Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            _Drag = CaptureMouse()
            SetFromMouse(e)
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _Drag Then SetFromMouse(e)
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            ReleaseMouseCapture()
        End Sub

        Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
            MyBase.OnLostMouseCapture(e)
            _Drag = False
            InvalidateVisual()
        End Sub
    End Class

    ' A SimpleSlider with a Caption in a column Fixed wide and a read-out of Value followed by
    ' Postfix; when Value equals DefaultValue the read-out shows Postfix2 instead, if given.
    Public Class Slider
        Inherits ContentControl

        Private ReadOnly Bar As New SimpleSlider With {.VerticalAlignment = VerticalAlignment.Center, .Height = 16}
        Private ReadOnly Cap As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly Readout As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .MinWidth = 36, .TextAlignment = TextAlignment.Right}
        Private ReadOnly CapColumn As New ColumnDefinition With {.Width = GridLength.Auto}
        Private _DefaultValue As Double, _Postfix As String, _Postfix2 As String

        Public Event ValueChanged As EventHandler

        Public Sub New()
            Dim g As New Grid With {.Margin = New Thickness(2)}
            g.ColumnDefinitions.Add(CapColumn)
            g.ColumnDefinitions.Add(New ColumnDefinition)
            g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            g.Children.Add(Cap)
            g.Children.Add(Bar)
            g.Children.Add(Readout)
            Grid.SetColumn(Bar, 1)
            Grid.SetColumn(Readout, 2)
            Content = g
            AddHandler Bar.ValueChanged, Sub()
                                             UpdateText()
                                             RaiseEvent ValueChanged(Me, EventArgs.Empty)
                                         End Sub
            UpdateText()
        End Sub

        Private Sub UpdateText()
            Readout.Text = If(Bar.Value = _DefaultValue AndAlso Not String.IsNullOrEmpty(_Postfix2), _Postfix2, Math.Round(Bar.Value, 2) & _Postfix)
        End Sub

        Public Property Caption As String
            Get
                Return Cap.Text
            End Get
            Set(value As String)
                Cap.Text = value
            End Set
        End Property

        Public Property Fixed As Double
            Get
                Return CapColumn.Width.Value
            End Get
            Set(value As Double)
                CapColumn.Width = New GridLength(value)
            End Set
        End Property

        Public Property Value As Double
            Get
                Return Bar.Value
            End Get
            Set(value As Double)
                Bar.Value = value
            End Set
        End Property

        Public Sub Set__Value(value As Double)
            Bar.Set__Value(value)
            UpdateText()
        End Sub

        Public Property Minimum As Double
            Get
                Return Bar.Minimum
            End Get
            Set(value As Double)
                Bar.Minimum = value
                UpdateText()
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return Bar.Maximum
            End Get
            Set(value As Double)
                Bar.Maximum = value
                UpdateText()
            End Set
        End Property

        Public Property DefaultValue As Double
            Get
                Return _DefaultValue
            End Get
            Set(value As Double)
                _DefaultValue = value
                UpdateText()
            End Set
        End Property

        Public Property Postfix As String
            Get
                Return _Postfix
            End Get
            Set(value As String)
                _Postfix = value
                UpdateText()
            End Set
        End Property

        Public Property Postfix2 As String
            Get
                Return _Postfix2
            End Get
            Set(value As String)
                _Postfix2 = value
                UpdateText()
            End Set
        End Property
    End Class

    ' A dial: dragging points Angle (degrees, 0 = right, clockwise) at the mouse.
    ' AngleChanged follows changes except those made by SetAngle.
    Public Class SimpleAngleSelector
        Inherits Control

        Private _Angle As Double, _Drag As Boolean
        Public Event AngleChanged As EventHandler

        Public Property Angle As Double
            Get
                Return _Angle
            End Get
            Set(value As Double)
                If value = _Angle Then Exit Property
                SetAngle(value)
                RaiseEvent AngleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub SetAngle(value As Double)
            _Angle = value
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim c As New Point(ActualWidth / 2, ActualHeight / 2), r = Math.Max(1, Math.Min(ActualWidth, ActualHeight) / 2 - 1)
            dc.DrawEllipse(If(Background, Brushes.White), New Pen(Brushes.Gray, 1), c, r, r)
            Dim p = Math2D.GetPointAt(c, r - 3, _Angle)
            dc.DrawLine(New Pen(Brushes.Black, 1.5), c, p)
            dc.DrawEllipse(Brushes.Black, Nothing, p, 2.5, 2.5)
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            _Drag = CaptureMouse()
            OnMouseMove(e)
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _Drag Then Angle = Math.Round(Math2D.GetAngle(New Point(ActualWidth / 2, ActualHeight / 2), e.GetPosition(Me)))
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            ReleaseMouseCapture()
            _Drag = False
        End Sub
    End Class

    ' A box where dragging places Point, relative (0..1 on each axis); the value is written under
    ' it with TextAlignment. PointChanged follows changes except those made by SetPoint.
    Public Class SimplePointSelector
        Inherits Control

        Private _Point As New Point(0.5, 0.5), _Drag As Boolean
        Public Event PointChanged As EventHandler
        Public Property TextAlignment As TextAlignment

        Public Property Point As Point
            Get
                Return _Point
            End Get
            Set(value As Point)
                If value = _Point Then Exit Property
                SetPoint(value)
                RaiseEvent PointChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub SetPoint(value As Point)
            _Point = value
            InvalidateVisual()
        End Sub

        Private ReadOnly Property Box As Rect
            Get
                Return New Rect(0, 0, ActualWidth, Math.Max(0, ActualHeight - 16))
            End Get
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim b = Box
            dc.DrawRectangle(If(Background, Brushes.White), New Pen(Brushes.Gray, 1), b)
            dc.DrawEllipse(Brushes.Black, New Pen(Brushes.White, 1), New Point(b.X + _Point.X * b.Width, b.Y + _Point.Y * b.Height), 3, 3)
            Dim ft As New FormattedText(_Point.X.ToString("0.00") & "; " & _Point.Y.ToString("0.00"), Globalization.CultureInfo.CurrentUICulture,
                                        FlowDirection.LeftToRight, New Typeface("Segoe UI"), 11, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
            ft.TextAlignment = TextAlignment
            ft.MaxTextWidth = Math.Max(1, ActualWidth)
            dc.DrawText(ft, New Point(0, b.Bottom + 1))
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            _Drag = CaptureMouse()
            OnMouseMove(e)
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not _Drag Then Exit Sub
            Dim b = Box, p = e.GetPosition(Me)
            If b.Width > 0 AndAlso b.Height > 0 Then Point = New Point(Math.Max(0, Math.Min(1, p.X / b.Width)), Math.Max(0, Math.Min(1, p.Y / b.Height)))
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            ReleaseMouseCapture()
            _Drag = False
        End Sub
    End Class

    ' Two halves side by side: B1 (arrow P1) raises TickPrevious, B2 (arrow P2) TickNext; holding
    ' one repeats after InitialInterval, then every Interval (milliseconds).
    Public Class TickButton
        Inherits ContentControl

        Public ReadOnly Property P1 As New GeometryDrawing(New SolidColorBrush(Colors.Black), Nothing, Geometry.Parse("M0,0 L8,0 L4,5Z"))
        Public ReadOnly Property P2 As New GeometryDrawing(New SolidColorBrush(Colors.Black), Nothing, Geometry.Parse("M0,5 L8,5 L4,0Z"))
        Public ReadOnly Property B1 As New Border
        Public ReadOnly Property B2 As New Border
        Public Property InitialInterval As Integer = 500
        Public Property Interval As Integer = 100
        Private WithEvents Timer As New Threading.DispatcherTimer
        Private _Held As Border

        Public Event TickNext As EventHandler
        Public Event TickPrevious As EventHandler

        Public Sub New()
            Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal}
            For Each b In {B1, B2}
                b.Background = Brushes.Gray
                b.Padding = New Thickness(5, 4, 5, 4)
                b.Margin = New Thickness(0, 0, 1, 0)
                b.Child = New Image With {.Source = New DrawingImage(If(b Is B1, P1, P2)), .Stretch = Stretch.None}
                AddHandler b.MouseLeftButtonDown, AddressOf Half_Down
                AddHandler b.MouseLeftButtonUp, Sub(s, e) b.ReleaseMouseCapture()
                AddHandler b.LostMouseCapture, Sub() Release()
                sp.Children.Add(b)
            Next
            Content = sp
        End Sub

        Private Sub Half_Down(sender As Object, e As MouseButtonEventArgs)
            _Held = sender
            _Held.CaptureMouse()
            Tick()
            Timer.Interval = TimeSpan.FromMilliseconds(Math.Max(1, InitialInterval))
            Timer.Start()
            e.Handled = True
        End Sub

        Private Sub Release()
            Timer.Stop()
            _Held = Nothing
        End Sub

        Private Sub Tick()
            If _Held Is B1 Then RaiseEvent TickPrevious(Me, EventArgs.Empty) Else RaiseEvent TickNext(Me, EventArgs.Empty)
        End Sub

        Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
            If _Held Is Nothing Then Timer.Stop() : Exit Sub
            Timer.Interval = TimeSpan.FromMilliseconds(Math.Max(1, Interval))
            Tick()
        End Sub
    End Class

    ' ARGB sliders under a swatch. ColorChanged follows changes made with the sliders; Set__Color
    ' changes the colour silently.
    Public Class ColorSelector
        Inherits ContentControl

        Private ReadOnly Swatch As New Border With {.Height = 20, .Margin = New Thickness(2), .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)}
        Private ReadOnly Bars(3) As SimpleSlider

        Public Event ColorChanged As EventHandler

        Public Sub New()
            Dim sp As New StackPanel
            sp.Children.Add(Swatch)
            For i = 0 To 3
                Dim row As New DockPanel With {.Margin = New Thickness(2)}
                Dim lab As New TextBlock With {.Text = "ARGB".Substring(i, 1), .Width = 14}
                Bars(i) = New SimpleSlider With {.Maximum = 255, .Height = 16}
                row.Children.Add(lab)
                row.Children.Add(Bars(i))
                sp.Children.Add(row)
                AddHandler Bars(i).ValueChanged, Sub()
                                                     Swatch.Background = New SolidColorBrush(Color)
                                                     RaiseEvent ColorChanged(Me, EventArgs.Empty)
                                                 End Sub
            Next
            Content = sp
            Set__Color(Colors.Black)
        End Sub

        Public ReadOnly Property Color As Color
            Get
                Return Media.Color.FromArgb(CByte(Bars(0).Value), CByte(Bars(1).Value), CByte(Bars(2).Value), CByte(Bars(3).Value))
            End Get
        End Property

        Public Sub Set__Color(value As Color)
            Bars(0).Set__Value(value.A)
            Bars(1).Set__Value(value.R)
            Bars(2).Set__Value(value.G)
            Bars(3).Set__Value(value.B)
            Swatch.Background = New SolidColorBrush(value)
        End Sub
    End Class

End Namespace
