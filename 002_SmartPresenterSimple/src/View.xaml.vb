' Extends RichTextBox to measure its height at a given width and to cache its actual size and
' visibility. These values are cached from property-change notifications and then read through
' plain properties.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink

Public Class RTB
    Inherits RichTextBox
    Overloads Function GetHeight(ByVal width As Double) As Double
        ' Measures with an unbounded height, so the result is the height the content needs at that
        ' width.
        Return Me.MeasureOverride(New Size(width, Double.MaxValue)).Height
    End Function
    ReadOnly Property Size As Size
        Get
            Return New Size(__width, __height)
        End Get
    End Property
    Friend __width, __height As Double
    Friend __Visible As Boolean
    ''' <summary>
    ''' The base handler runs first. The cached fields then follow ActualWidth, ActualHeight and
    ''' IsVisible as each one changes.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property.Equals(FrameworkElement.ActualHeightProperty) Then
            __height = e.NewValue
        ElseIf e.Property.Equals(FrameworkElement.ActualWidthProperty) Then
            __width = e.NewValue
        ElseIf e.Property.Equals(UIElement.IsVisibleProperty) Then
            __Visible = e.NewValue
        End If
    End Sub
    ReadOnly Property Visible As Boolean
        Get
            Return __Visible
        End Get
    End Property
End Class
