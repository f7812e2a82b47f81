' Stand-in for the WPFControls control library, written from the program's callers.
Namespace Controls

    ' Edits a gradient: a bar shows it, with a marker under it per stop. Clicking a marker selects
    ' it and dragging moves it (dragging it well off the bar removes it while more than two stops
    ' remain); clicking elsewhere adds a stop of the colour found there. Changed follows every edit
    ' and SelectionChanged every change of Selected.
    Public Class GradientStops
        Inherits Control

        Public Class Marker
            Public ReadOnly GStop As GradientStop
            Public Sub New(s As GradientStop)
                GStop = s
            End Sub
        End Class

        Private _Stops As New GradientStopCollection From {New GradientStop(Colors.Black, 0), New GradientStop(Colors.White, 1)}
        Private _Selected As Marker, _Drag As Boolean

        Public Event Changed As EventHandler
        Public Event SelectionChanged As EventHandler

        Public Sub New()
            MinHeight = 24
            SetSelected(_Stops(0))
        End Sub

        Public ReadOnly Property Selected As Marker
            Get
                Return _Selected
            End Get
        End Property

        Public Function GetGradient() As GradientStopCollection
            Return _Stops
        End Function

        Public Sub SetGradient(stops As GradientStopCollection, raiseEvents As Boolean)
            _Stops = If(stops.IsFrozen, stops.Clone(), stops)
            SetSelected(If(_Stops.Count > 0, _Stops(0), Nothing))
            If raiseEvents Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub SetSelectionColor(color As Color, raiseEvents As Boolean)
            If _Selected Is Nothing Then Exit Sub
            _Selected.GStop.Color = color
            InvalidateVisual()
            If raiseEvents Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Sub SetSelected(s As GradientStop)
            _Selected = If(s Is Nothing, Nothing, New Marker(s))
            InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        Private ReadOnly Property Bar As Rect
            Get
                Return New Rect(5, 0, Math.Max(0, ActualWidth - 10), Math.Max(0, ActualHeight - 10))
            End Get
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim b = Bar
            dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(RenderSize))
            dc.DrawRectangle(New LinearGradientBrush(_Stops, 0), New Pen(Brushes.Gray, 1), b)
            For Each s In _Stops
                Dim x = b.X + s.Offset * b.Width
                Dim g = Geometry.Parse(String.Format(Globalization.CultureInfo.InvariantCulture, "M{0},{1} l5,9 h-10Z", x, b.Bottom))
                Dim sel = _Selected IsNot Nothing AndAlso _Selected.GStop Is s
                dc.DrawGeometry(New SolidColorBrush(s.Color), New Pen(If(sel, Brushes.Black, Brushes.Gray), If(sel, 2, 1)), g)
            Next
        End Sub

        ' The stop colour at offset, interpolated between its neighbours.
        Private Function ColorAt(offset As Double) As Color
            Dim sorted = _Stops.OrderBy(Function(s) s.Offset).ToList()
            If sorted.Count = 0 Then Return Colors.Black
            If offset <= sorted(0).Offset Then Return sorted(0).Color
            For i = 1 To sorted.Count - 1
                If offset <= sorted(i).Offset Then
                    Dim a = sorted(i - 1), b = sorted(i), k = If(b.Offset > a.Offset, (offset - a.Offset) / (b.Offset - a.Offset), 0)
                    Return Color.FromArgb(CByte(a.Color.A + (CInt(b.Color.A) - a.Color.A) * k), CByte(a.Color.R + (CInt(b.Color.R) - a.Color.R) * k),
                                          CByte(a.Color.G + (CInt(b.Color.G) - a.Color.G) * k), CByte(a.Color.B + (CInt(b.Color.B) - a.Color.B) * k))
                End If
            Next
            Return sorted(sorted.Count - 1).Color
        End Function

        Private Function OffsetAt(p As Point) As Double
            Dim b = Bar
            Return If(b.Width > 0, Math.Max(0, Math.Min(1, (p.X - b.X) / b.Width)), 0)
        End Function

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            Dim p = e.GetPosition(Me), b = Bar
            Dim hit = _Stops.Where(Function(s) Math.Abs(b.X + s.Offset * b.Width - p.X) <= 5).OrderBy(Function(s) Math.Abs(b.X + s.Offset * b.Width - p.X)).FirstOrDefault()
            If hit Is Nothing Then
                hit = New GradientStop(ColorAt(OffsetAt(p)), OffsetAt(p))
                _Stops.Add(hit)
                RaiseEvent Changed(Me, EventArgs.Empty)
            End If
            SetSelected(hit)
            _Drag = CaptureMouse()
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not _Drag OrElse _Selected Is Nothing Then Exit Sub
            _Selected.GStop.Offset = OffsetAt(e.GetPosition(Me))
            InvalidateVisual()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If _Drag AndAlso _Selected IsNot Nothing AndAlso _Stops.Count > 2 Then
                Dim y = e.GetPosition(Me).Y
                If y < -20 OrElse y > ActualHeight + 20 Then
                    _Stops.Remove(_Selected.GStop)
                    SetSelected(_Stops(0))
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End If
            ReleaseMouseCapture()
            _Drag = False
        End Sub

    End Class

End Namespace
