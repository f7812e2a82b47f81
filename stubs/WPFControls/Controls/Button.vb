' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Namespace Controls

    Public Enum ButtonIcon
        None
        Play
        Pause
    End Enum

    Public Enum ButtonOptions
        Normal
        ImageOnly
    End Enum

    ' A MetroUI that raises Click when pressed and released on it. It shows an image (Image, Source
    ' or Glyph) or a built-in Icon beside its Text (Lab), under its Children. ButtonOptions.ImageOnly
    ' shows the image or icon alone, hiding Text and Content. StyleIndex 0 gives a shaded face, 1 a
    ' flat one; hover and press tint the face.
    Public Class Button
        Inherits MetroUI

        Private ReadOnly Tint As New Border With {.Background = Brushes.Transparent}
        Private ReadOnly Face As New Grid
        Private ReadOnly Img As New Image With {.Stretch = Stretch.Uniform, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly IconPath As New Path With {.Width = 10, .Height = 10, .Stretch = Stretch.Uniform, .Margin = New Thickness(2)}
        Private _Lab As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(3, 0, 3, 0)}
        Private _Text As String, _Image As ImageSource, _Glyph As String
        Private _Icon As ButtonIcon, _Options As ButtonOptions
        Private _StyleIndex As Integer, _Increment As Double, _HoverColor As Color?
        Protected Pressed As Boolean
        Protected Shared ReadOnly PressedTint As New SolidColorBrush(Color.FromArgb(96, 60, 120, 200))

        Public Event Click As RoutedEventHandler

        Public Sub New()
            Face.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Face.ColumnDefinitions.Add(New ColumnDefinition)
            Face.Children.Add(Img)
            Face.Children.Add(IconPath)
            Face.Children.Add(_Lab)
            Grid.SetColumn(_Lab, 1)
            Layer.Children.Insert(0, Tint)
            Layer.Children.Insert(1, Face)
            Bind(IconPath, Shape.FillProperty, ForegroundProperty)
            BindingOperations.SetBinding(Tint, Border.CornerRadiusProperty, New Binding("CornerRadius") With {.Source = Root})
            Refresh()
        End Sub

        Public ReadOnly Property Lab As TextBlock
            Get
                Return _Lab
            End Get
        End Property

        Public Property Text As String
            Get
                Return _Text
            End Get
            Set(value As String)
                _Text = value
                _Lab.Text = value
                Refresh()
            End Set
        End Property

        Public Property Image As ImageSource
            Get
                Return _Image
            End Get
            Set(value As ImageSource)
                _Image = value
                Img.Source = value
                Refresh()
            End Set
        End Property

        Public Property Source As ImageSource
            Get
                Return Image
            End Get
            Set(value As ImageSource)
                Image = value
            End Set
        End Property

        ' An image path; a "Gray:" prefix shows the image in grey levels.
        Public Property Glyph As String
            Get
                Return _Glyph
            End Get
            Set(value As String)
                _Glyph = value
                Dim path = If(value, ""), gray = path.StartsWith("Gray:", StringComparison.OrdinalIgnoreCase)
                If gray Then path = path.Substring(5)
                Try
                    Dim bmp As BitmapSource = New BitmapImage(New Uri(path, UriKind.RelativeOrAbsolute))
                    If gray Then bmp = New FormatConvertedBitmap(bmp, PixelFormats.Gray8, Nothing, 0)
                    Image = bmp
                Catch ex As Exception
                    Image = Nothing
                End Try
            End Set
        End Property

        Public Property Icon As ButtonIcon
            Get
                Return _Icon
            End Get
            Set(value As ButtonIcon)
                _Icon = value
                IconPath.Data = If(value = ButtonIcon.Play, Geometry.Parse("M0,0 L8,5 L0,10Z"),
                                If(value = ButtonIcon.Pause, Geometry.Parse("M0,0 H3 V10 H0Z M5,0 H8 V10 H5Z"), Nothing))
                Refresh()
            End Set
        End Property

        Public Property ButtonOptions As ButtonOptions
            Get
                Return _Options
            End Get
            Set(value As ButtonOptions)
                _Options = value
                Refresh()
            End Set
        End Property

        Public Property ButtonBackHoverColor As Color
            Get
                Return _HoverColor.GetValueOrDefault()
            End Get
            Set(value As Color)
                _HoverColor = value
                Refresh()
            End Set
        End Property

        Public Property StyleIndex As Integer
            Get
                Return _StyleIndex
            End Get
            Set(value As Integer)
                _StyleIndex = value
                Refresh()
            End Set
        End Property

        ' Pixels the image grows by while the pointer is over the button.
        Public Property Increment As Double
            Get
                Return _Increment
            End Get
            Set(value As Double)
                _Increment = value
                Refresh()
            End Set
        End Property

        ' The face of the checked state, Nothing when not checked.
        Protected Overridable Function CheckedTint() As Brush
            Return Nothing
        End Function

        Protected Sub Refresh()
            Dim hasText = Not String.IsNullOrEmpty(_Text) AndAlso _Options <> ButtonOptions.ImageOnly
            _Lab.Visibility = If(hasText, Visibility.Visible, Visibility.Collapsed)
            Host.Visibility = If(_Options = ButtonOptions.ImageOnly, Visibility.Collapsed, Visibility.Visible)
            Img.Visibility = If(_Image Is Nothing, Visibility.Collapsed, Visibility.Visible)
            IconPath.Visibility = If(_Icon = ButtonIcon.None, Visibility.Collapsed, Visibility.Visible)
            Grid.SetColumnSpan(Img, If(hasText, 1, 2))
            Grid.SetColumnSpan(IconPath, If(hasText, 1, 2))
            Img.Margin = New Thickness(If(IsMouseOver, -_Increment / 2, 0))
            Layer.Opacity = If(IsEnabled, 1, 0.5)
            If Not IsEnabled Then
                Tint.Background = Brushes.Transparent
            ElseIf Pressed AndAlso IsMouseOver Then
                Tint.Background = PressedTint
            ElseIf CheckedTint() IsNot Nothing Then
                Tint.Background = CheckedTint()
            ElseIf IsMouseOver Then
                Tint.Background = New SolidColorBrush(If(_HoverColor, Color.FromArgb(64, 120, 170, 230)))
            ElseIf _StyleIndex = 0 Then
                Tint.Background = New SolidColorBrush(Color.FromArgb(32, 128, 128, 128))
            Else
                Tint.Background = Brushes.Transparent
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If Tint IsNot Nothing AndAlso (e.Property Is IsMouseOverProperty OrElse e.Property Is IsEnabledProperty) Then Refresh()
        End Sub

        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            Pressed = CaptureMouse()
            Refresh()
            e.Handled = True
        End Sub

        Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonUp(e)
            If Not Pressed Then Exit Sub
            Pressed = False
            ReleaseMouseCapture()
            Refresh()
            Dim p = e.GetPosition(Me)
            If p.X >= 0 AndAlso p.Y >= 0 AndAlso p.X <= ActualWidth AndAlso p.Y <= ActualHeight Then OnClick()
            e.Handled = True
        End Sub

        Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
            MyBase.OnLostMouseCapture(e)
            Pressed = False
            Refresh()
        End Sub

        Protected Overridable Sub OnClick()
            RaiseEvent Click(Me, New RoutedEventArgs())
        End Sub

    End Class

    ' A Button that toggles Checked on each click (before Click) and raises CheckedChanged, except
    ' that a click leaves checked the only checked one of several CheckButtons side by side in a
    ' panel (a radio row or a row of tabs), so the row keeps its choice. SetChecked changes the
    ' state silently. Checked shows as a tinted face.
    Public Class CheckButton
        Inherits Button

        Private _Checked As Boolean
        Private _Description As String

        Public Event CheckedChanged As EventHandler

        ' Whether the checked state shows the pressed face rather than a lighter one.
        Public Property ShowPressedVisual As Boolean

        Public Property Checked As Boolean
            Get
                Return _Checked
            End Get
            Set(value As Boolean)
                If _Checked = value Then Exit Property
                SetChecked(value)
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub SetChecked(value As Boolean)
            _Checked = value
            Refresh()
        End Sub

        ' Shown as the tool tip.
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
                ToolTip = value
            End Set
        End Property

        Protected Overrides Function CheckedTint() As Brush
            If Not _Checked Then Return Nothing
            Return If(ShowPressedVisual, PressedTint, New SolidColorBrush(Color.FromArgb(64, 60, 120, 200)))
        End Function

        Protected Overrides Sub OnClick()
            Dim row = If(TryCast(Parent, Panel)?.Children.OfType(Of CheckButton)(), Enumerable.Empty(Of CheckButton)())
            If Not (_Checked AndAlso row.Count() > 1 AndAlso row.Count(Function(b) b.Checked) = 1) Then Checked = Not _Checked
            MyBase.OnClick()
        End Sub

    End Class

    ' A tab-shaped CheckButton.
    Public Class CheckTab
        Inherits CheckButton

        Public Sub New()
            CornerRadius = New CornerRadius(4, 4, 0, 0)
            MinHeight = 22
        End Sub
    End Class

End Namespace
