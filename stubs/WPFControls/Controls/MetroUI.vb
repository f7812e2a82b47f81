' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Markup

Namespace Controls

    ' A control whose content is a Children collection laid over each other like a Grid, inside a
    ' border that shows Background, BorderBrush, BorderThickness, Padding and CornerRadius.
    ' Location is the top-left margin; LayoutRectChanged follows margin and size changes.
    ' Templates are not used.
    <ContentProperty("Children")>
    Public Class MetroUI
        Inherits Control

        Protected ReadOnly Root As New Border
        Protected ReadOnly Layer As New Grid
        Protected ReadOnly Host As New Grid
        Private _Content As Object

        Public Event LayoutRectChanged As EventHandler

        Public Sub New()
            Root.Child = Layer
            Layer.Children.Add(Host)
            Bind(Root, Border.BackgroundProperty, BackgroundProperty)
            Bind(Root, Border.BorderBrushProperty, BorderBrushProperty)
            Bind(Root, Border.BorderThicknessProperty, BorderThicknessProperty)
            Bind(Root, Border.PaddingProperty, PaddingProperty)
            AddLogicalChild(Root)
            AddVisualChild(Root)
        End Sub

        Protected Sub Bind(target As DependencyObject, dp As DependencyProperty, source As DependencyProperty)
            BindingOperations.SetBinding(target, dp, New Binding() With {.Source = Me, .Path = New PropertyPath(source)})
        End Sub

        Public ReadOnly Property Children As UIElementCollection
            Get
                Return Host.Children
            End Get
        End Property

        ' Replaces the children by the given element, or by a text for any other value.
        Public Property Content As Object
            Get
                Return _Content
            End Get
            Set(value As Object)
                _Content = value
                Host.Children.Clear()
                If TypeOf value Is UIElement Then
                    Host.Children.Add(value)
                ElseIf value IsNot Nothing Then
                    Host.Children.Add(New TextBlock With {.Text = value.ToString(), .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center})
                End If
            End Set
        End Property

        Public Property CornerRadius As CornerRadius
            Get
                Return Root.CornerRadius
            End Get
            Set(value As CornerRadius)
                Root.CornerRadius = value
            End Set
        End Property

        Public Property Location As Point
            Get
                Return New Point(Margin.Left, Margin.Top)
            End Get
            Set(value As Point)
                Margin = New Thickness(value.X, value.Y, Margin.Right, Margin.Bottom)
            End Set
        End Property

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return Root
        End Function

        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Return New Object() {Root}.GetEnumerator()
            End Get
        End Property

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is MarginProperty Then RaiseEvent LayoutRectChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnRenderSizeChanged(info As SizeChangedInfo)
            MyBase.OnRenderSizeChanged(info)
            RaiseEvent LayoutRectChanged(Me, EventArgs.Empty)
        End Sub

    End Class

    ' An element that draws DG.
    Public Class NativeDrawingUI
        Inherits FrameworkElement

        Public ReadOnly Property DG As New DrawingGroup

        Protected Overrides Sub OnRender(dc As DrawingContext)
            dc.DrawDrawing(DG)
        End Sub
    End Class

    ' A MetroUI that draws DG under its children.
    Public Class DrawingUI
        Inherits MetroUI

        Private ReadOnly Drawing As New NativeDrawingUI

        Public Sub New()
            Layer.Children.Insert(0, Drawing)
        End Sub

        Public ReadOnly Property DG As DrawingGroup
            Get
                Return Drawing.DG
            End Get
        End Property
    End Class

End Namespace
