' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Shapes
Imports CV = WPFControls.CheckValue

' The state of a CheckBox. CheckedFixed is the third ("mixed") state. In XAML, True and False
' are accepted for Checked and None.
<TypeConverter(GetType(CheckValueConverter))>
Public Enum CheckValue
    None = 0
    Checked = 1
    CheckedFixed = 2
End Enum

Public Class CheckValueConverter
    Inherits EnumConverter

    Public Sub New()
        MyBase.New(GetType(CheckValue))
    End Sub

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim b As Boolean
        If TypeOf value Is String AndAlso Boolean.TryParse(value, b) Then Return If(b, CheckValue.Checked, CheckValue.None)
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class

' A check box with a caption. A click steps None -> Checked -> CheckedFixed -> None, skipping
' CheckedFixed while DisableFixedMode is set, then raises CheckedChanged and Click.
Public Class CheckBox
    Inherits ContentControl

    Private ReadOnly Box As New Border With {.Width = 13, .Height = 13, .BorderThickness = New Thickness(1), .BorderBrush = Brushes.Gray, .Background = Brushes.White, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly Mark As New Path With {.Data = Geometry.Parse("M2,6 L5,9 L10,3"), .StrokeThickness = 2}
    Private ReadOnly Cap As New TextBlock With {.Margin = New Thickness(5, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private _Checked As CheckValue
    Private _Pressed As Boolean

    Public Event CheckedChanged As EventHandler
    Public Event Click As RoutedEventHandler

    Public Property DisableFixedMode As Boolean
    ' Set in XAML by the program; kept as given.
    Public Property CheckValue As Boolean

    Public Sub New()
        Box.Child = Mark
        Dim sp As New StackPanel With {.Orientation = Orientation.Horizontal, .Background = Brushes.Transparent}
        sp.Children.Add(Box)
        sp.Children.Add(Cap)
        Content = sp
        Refresh()
    End Sub

    Public Property Caption As String
        Get
            Return Cap.Text
        End Get
        Set(value As String)
            Cap.Text = value
        End Set
    End Property

    Public Property Checked As CV
        Get
            Return _Checked
        End Get
        Set(value As CV)
            If _Checked = value Then Exit Property
            SetChecked(value)
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ' Sets the state without raising CheckedChanged.
    Public Sub SetChecked(value As CV)
        _Checked = value
        Refresh()
    End Sub

    Private Sub Refresh()
        Mark.Visibility = If(_Checked = CV.None, Visibility.Hidden, Visibility.Visible)
        Mark.Stroke = If(_Checked = CV.CheckedFixed, Brushes.Gray, Brushes.Black)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        _Pressed = CaptureMouse()
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not _Pressed Then Exit Sub
        _Pressed = False
        ReleaseMouseCapture()
        Dim p = e.GetPosition(Me)
        If p.X < 0 OrElse p.Y < 0 OrElse p.X > ActualWidth OrElse p.Y > ActualHeight Then Exit Sub
        Select Case _Checked
            Case CV.None
                Checked = CV.Checked
            Case CV.Checked
                Checked = If(DisableFixedMode, CV.None, CV.CheckedFixed)
            Case Else
                Checked = CV.None
        End Select
        RaiseEvent Click(Me, New RoutedEventArgs())
        e.Handled = True
    End Sub

End Class
