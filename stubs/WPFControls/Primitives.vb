' Stand-in for the WPFControls control library, written from the program's callers.
Imports System.Windows.Controls.Primitives

Namespace Primitives

    Public Enum FillMode
        Zoom
        Stretch
    End Enum

    ' Draws Image: Zoom keeps its aspect and centres it, Stretch fills the element.
    Public Class Image
        Inherits FrameworkElement

        Public Shared ReadOnly ImageProperty As DependencyProperty = DependencyProperty.Register("Image", GetType(ImageSource), GetType(Image),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))
        Public Shared ReadOnly FillModeProperty As DependencyProperty = DependencyProperty.Register("FillMode", GetType(FillMode), GetType(Image),
            New FrameworkPropertyMetadata(FillMode.Zoom, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property Image As ImageSource
            Get
                Return GetValue(ImageProperty)
            End Get
            Set(value As ImageSource)
                SetValue(ImageProperty, value)
            End Set
        End Property

        Public Property FillMode As FillMode
            Get
                Return GetValue(FillModeProperty)
            End Get
            Set(value As FillMode)
                SetValue(FillModeProperty, value)
            End Set
        End Property

        Protected Overrides Function MeasureOverride(available As Size) As Size
            If Image Is Nothing Then Return New Size
            Dim s As New Size(Image.Width, Image.Height)
            Dim k = Math.Min(1, Math.Min(available.Width / s.Width, available.Height / s.Height))
            Return If(Double.IsNaN(k), New Size, New Size(s.Width * k, s.Height * k))
        End Function

        Protected Overrides Sub OnRender(dc As DrawingContext)
            dc.DrawRectangle(Brushes.Transparent, Nothing, New Rect(RenderSize))
            If Image Is Nothing Then Exit Sub
            Dim r = New Rect(RenderSize)
            If FillMode = FillMode.Zoom Then r = Math2D.GetUniformRect(r, New Size(Image.Width, Image.Height))
            dc.DrawImage(Image, r)
        End Sub
    End Class

    ' A Popup opened by Show (with its child, target, placement, animation and offset) and closed by
    ' Hide. It closes when the user clicks elsewhere unless StaysOpen is set.
    Public Class PopUp
        Inherits System.Windows.Controls.Primitives.Popup

        Public Sub New()
            AllowsTransparency = True
            StaysOpen = False
        End Sub

        Public Sub Show()
            IsOpen = True
        End Sub

        Public Sub Show(content As UIElement, target As UIElement, Optional placement As PlacementMode = PlacementMode.Bottom)
            Show(content, target, placement, PopupAnimation, New Point)
        End Sub

        Public Sub Show(content As UIElement, target As UIElement, placement As PlacementMode, offset As Point)
            Show(content, target, placement, PopupAnimation, offset)
        End Sub

        Public Sub Show(content As UIElement, target As UIElement, placement As PlacementMode, animation As PopupAnimation, Optional offset As Point = Nothing)
            If content IsNot Nothing AndAlso Child IsNot content Then Child = content
            PlacementTarget = target
            Me.Placement = placement
            PopupAnimation = animation
            HorizontalOffset = offset.X
            VerticalOffset = offset.Y
            IsOpen = True
        End Sub

        Public Sub Hide()
            IsOpen = False
        End Sub
    End Class

End Namespace
