' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

Namespace Controls

    ' The vertical scroll bar of a List. CurrentValue is the same as Value; StyleIndex 1 makes it slim.
    Public Class ListScrollBar
        Inherits ScrollBar

        Private _StyleIndex As Integer

        Public Sub New()
            Orientation = Orientation.Vertical
            SmallChange = 20
        End Sub

        Public Property CurrentValue As Double
            Get
                Return Value
            End Get
            Set(value As Double)
                Me.Value = value
            End Set
        End Property

        Public Property StyleIndex As Integer
            Get
                Return _StyleIndex
            End Get
            Set(value As Integer)
                _StyleIndex = value
                If value = 1 Then Width = 10 Else ClearValue(WidthProperty)
            End Set
        End Property
    End Class

    ' A vertical list of Children in a clipped Container, scrolled by SB and the mouse wheel.
    ' Lv is the stack of items; Columns ("35;85") gives the column widths of its ListRows.
    <ContentProperty("Children")>
    Public Class List
        Inherits ContentControl

        Private ReadOnly Shift As New TranslateTransform
        Public ReadOnly Property Container As New Grid With {.ClipToBounds = True, .Background = Brushes.Transparent}
        Public ReadOnly Property Lv As New StackPanel With {.VerticalAlignment = VerticalAlignment.Top}
        Public ReadOnly Property SB As New ListScrollBar
        Public Property Columns As String

        Public Sub New()
            Dim g As New Grid
            g.ColumnDefinitions.Add(New ColumnDefinition)
            g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Lv.RenderTransform = Shift
            Container.Children.Add(Lv)
            g.Children.Add(Container)
            g.Children.Add(SB)
            Grid.SetColumn(SB, 1)
            Content = g
            AddHandler Container.SizeChanged, AddressOf Measured
            AddHandler Lv.SizeChanged, AddressOf Measured
            AddHandler SB.ValueChanged, Sub() Shift.Y = -SB.Value
            Measured(Nothing, Nothing)
        End Sub

        Public ReadOnly Property Children As UIElementCollection
            Get
                Return Lv.Children
            End Get
        End Property

        Private Sub Measured(sender As Object, e As EventArgs)
            SB.Maximum = Math.Max(0, Lv.ActualHeight - Container.ActualHeight)
            SB.ViewportSize = Container.ActualHeight
            SB.LargeChange = Math.Max(1, Container.ActualHeight)
            SB.Visibility = If(SB.Maximum > 0, Visibility.Visible, Visibility.Collapsed)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
            MyBase.OnMouseWheel(e)
            SB.Value -= e.Delta / 120 * SB.SmallChange
            e.Handled = True
        End Sub
    End Class

    Public Class ListItem
        Inherits ContentControl
    End Class

    Public Class ListLabel
        Inherits TextBlock

        Public Sub New()
            VerticalAlignment = VerticalAlignment.Center
        End Sub
    End Class

    ' A row of children side by side: child i takes the width of column i of the enclosing List's
    ' Columns; the children past the columns share what is left.
    Public Class ListRow
        Inherits Panel

        Private Function ColumnWidths() As List(Of Double)
            Dim res As New List(Of Double)
            Dim p As DependencyObject = Me
            While p IsNot Nothing AndAlso Not TypeOf p Is List
                p = If(VisualTreeHelper.GetParent(p), LogicalTreeHelper.GetParent(p))
            End While
            If p Is Nothing OrElse CType(p, List).Columns Is Nothing Then Return res
            For Each c In CType(p, List).Columns.Split(";"c)
                Dim w As Double
                If Double.TryParse(c, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, w) Then res.Add(w)
            Next
            Return res
        End Function

        Private Function Widths(total As Double) As Double()
            Dim cols = ColumnWidths(), n = InternalChildren.Count, res(n - 1) As Double
            Dim fixedSum = 0.0, rest = 0
            For i = 0 To n - 1
                If i < cols.Count Then res(i) = cols(i) : fixedSum += cols(i) Else rest += 1
            Next
            For i = cols.Count To n - 1
                res(i) = If(Double.IsInfinity(total), Double.PositiveInfinity, Math.Max(0, total - fixedSum) / rest)
            Next
            Return res
        End Function

        Protected Overrides Function MeasureOverride(available As Size) As Size
            Dim w = Widths(available.Width), size As New Size
            For i = 0 To InternalChildren.Count - 1
                InternalChildren(i).Measure(New Size(w(i), available.Height))
                size.Width += If(Double.IsInfinity(w(i)), InternalChildren(i).DesiredSize.Width, w(i))
                size.Height = Math.Max(size.Height, InternalChildren(i).DesiredSize.Height)
            Next
            If Not Double.IsInfinity(available.Width) Then size.Width = Math.Min(size.Width, available.Width)
            Return size
        End Function

        Protected Overrides Function ArrangeOverride(final As Size) As Size
            Dim w = Widths(final.Width), x = 0.0
            For i = 0 To InternalChildren.Count - 1
                InternalChildren(i).Arrange(New Rect(x, 0, w(i), final.Height))
                x += w(i)
            Next
            Return final
        End Function
    End Class

End Namespace
