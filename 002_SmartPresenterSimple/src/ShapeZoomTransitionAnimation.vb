' Draws a shaped window that opens over the slide during a transition.
' ShapeZoomTransitionAnimation passes its progress ratio to a nested ShapeZoomPostVisual. That
' visual's Path is filled with a white-to-grey radial gradient, and its geometry is a full-size
' rectangle grouped with one of three shapes chosen by a Shape byte. GeometryGroup uses the
' EvenOdd fill rule by default, so the shape's area is left unfilled and content beneath shows
' through it. In the first half of the progress an overlaid image fades out while the shape keeps
' its starting size; in the second half the shape grows to its end size, and Refresh plus SetRatio
' keep the geometry matched to resizes and shape changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFControls

Public Class ShapeZoomTransitionAnimation : Inherits TransitionAnimation

    Public Sub New(getter As AnimationEffectGetter)
        MyBase.New(0, getter)
        PostVisual = New ShapeZoomPostVisual()
    End Sub

    Public Overrides Sub ChangeValues()
        ' SetRatio treats the ratio as running from 0 to 1, with 0.5 separating the image-fade
        ' phase from the shape-growth phase.
        CType(PostVisual, ShapeZoomPostVisual).SetRatio(CurrentRatio)
    End Sub

    Public Overrides Sub SetData(data As AnimationEffectData)
        MyBase.SetData(data)
        ' The implicit conversion relies on the constructor having assigned a ShapeZoomPostVisual
        ' to PostVisual.
        Dim post As ShapeZoomPostVisual = PostVisual
        ' Assigning Shape rebuilds the geometry only when the new value differs from the current
        ' one.
        post.Shape = data("Shape")
    End Sub

    Private Sub ShapeZoomTransitionAnimation_OnEnded(sender As Object, e As EventArgs) Handles Me.OnEnded

    End Sub

    ''' <summary>
    ''' Img is added to the Grid after Path, so it draws on top and covers the gradient and cut-out
    ''' completely while its opacity is 1.
    ''' </summary>
    Public Class ShapeZoomPostVisual : Inherits UserControl
        Friend Path As New System.Windows.Shapes.Path
        Friend G As New GeometryGroup
        ''' <summary>
        ''' Rectangle covering the whole control; its Rect is updated on every size change.
        ''' </summary>
        Friend G1 As New RectangleGeometry
        ''' <summary>
        ''' Current shape geometry, Nothing until the first Refresh; an EllipseGeometry for shape 0
        ''' and a PathGeometry with a centred ScaleTransform for shapes 1 and 2.
        ''' </summary>
        Friend G2 As Geometry

        Friend Img As New System.Windows.Controls.Image

        Friend Grid As New Grid

        Public Sub New()
            Path.Fill = New RadialGradientBrush(Colors.White, Color.FromArgb(255, 224, 224, 224))
            ' Moving the first stop to 0.3 keeps the centre solid white out to 30% of the radius
            ' before shading toward light grey.
            CType(Path.Fill, RadialGradientBrush).GradientStops(0).Offset = 0.3
            Path.Data = G
            G.Children.Add(G1)
            Grid.Children.Add(Path)
            Grid.Children.Add(Img)
            Content = Grid
        End Sub

        Private Sub SplitPostVisual_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
            ' Shape sizes derive from ActualWidth and ActualHeight, so the rectangle and the shape
            ' must both be rebuilt whenever the size changes.
            G1.Rect = New Rect(0, 0, ActualWidth, ActualHeight)
            Refresh()
            SetRatio(_Ratio)
        End Sub

        ''' <summary>
        ''' Last ratio applied, kept so Refresh and resizes can reapply it to freshly built
        ''' geometry.
        ''' </summary>
        Friend _Ratio As Double
        Public Sub SetRatio(vaue As Double)
            _Ratio = vaue
            ' Shape 0 animates the ellipse radii directly, while shapes 1 and 2 scale a fixed path
            ' about its centre.
            If _Shape = 0 Then
                ' This also covers the first call, when G2 is still Nothing because the
                ' constructor never calls Refresh; after Refresh G2 is an ellipse, so Refresh's
                ' own call back into SetRatio does not trigger another rebuild.
                If TypeOf (G2) Is EllipseGeometry = False Then Refresh()
                If _Ratio > 0.5 Then
                    ' Maps 0.5..1 onto 0..1. For an 800x600 control at ratio 0.75, val is 0.5
                    ' before easing, min is 150, max is 500 (half the diagonal, so the circle
                    ' reaches the corners), and the radius is 150 plus 350 times the eased val.
                    Dim val As Double = (_Ratio - 0.5) / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 0, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    Dim max As Double = Math.Sqrt((ActualWidth / 2) ^ 2 + (ActualHeight / 2) ^ 2)
                    Dim r As Double = min + (max - min) * val
                    CType(G2, EllipseGeometry).RadiusX = r
                    CType(G2, EllipseGeometry).RadiusY = r
                    Img.Opacity = 0
                Else
                    ' Fade phase: the shape holds its starting radius while the image opacity
                    ' falls from 1 toward 0 as val goes from 0 to 1.
                    Dim val As Double = _Ratio / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 1, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    CType(G2, EllipseGeometry).RadiusX = min
                    CType(G2, EllipseGeometry).RadiusY = min
                    Img.Opacity = 1 - val
                End If
            ElseIf _Shape = 1 Then
                If G2 Is Nothing Then Refresh()
                If _Ratio > 0.5 Then
                    Dim val As Double = (_Ratio - 0.5) / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 0, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    Dim max As Double = Math.Sqrt((ActualWidth / 2) ^ 2 + (ActualHeight / 2) ^ 2)
                    Dim r As Double = min + (max - min) * val
                    ' The path was built around the min radius, so scaling from 1 up to max/min
                    ' grows it in proportion; 800x600 ends at 500/150, about 3.33.
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleX = 1 + (max / min - 1) * val
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleY = 1 + (max / min - 1) * val
                    Img.Opacity = 0
                Else
                    Dim val As Double = _Ratio / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 1, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleX = 1
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleY = 1

                    Img.Opacity = 1 - val
                End If
            ElseIf _Shape = 2 Then
                If G2 Is Nothing Then Refresh()
                If _Ratio > 0.5 Then
                    Dim val As Double = (_Ratio - 0.5) / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 0, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    ' Shape 2 stops at three quarters of the larger half-dimension instead of the
                    ' half-diagonal, so 800x600 gives max 300 and a final scale of 2.
                    Dim max As Double = Math.Max(ActualWidth / 2, ActualHeight / 2) * 0.75
                    Dim r As Double = min + (max - min) * val
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleX = 1 + (max / min - 1) * val
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleY = 1 + (max / min - 1) * val
                    Img.Opacity = 0
                Else
                    Dim val As Double = _Ratio / 0.5
                    val = Math2D.BezierInterPolate4(0, 0, 1, 1, val)
                    Dim min As Double = Math.Min(ActualWidth, ActualHeight) / 4
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleX = 1
                    CType(CType(G2, PathGeometry).Transform, ScaleTransform).ScaleY = 1

                    Img.Opacity = 1 - val
                End If
            End If
        End Sub

        Friend _Shape As Byte
        Public Property Shape As Byte
            Get
                Return _Shape
            End Get
            Set(value As Byte)
                ' An unchanged value skips the rebuild.
                If _Shape = value Then Exit Property
                _Shape = value
                Refresh()
            End Set
        End Property

        Public Sub SetImage(image As System.Windows.Media.ImageSource)
            Dim oldSource As ImageSource = Me.Img.Source
            Me.Img.Source = image
            ' Fill stretches the image to the control's size regardless of its aspect ratio.
            Me.Img.Stretch = Stretch.Fill
            If oldSource IsNot Nothing Then
                GC.SuppressFinalize(oldSource)
                oldSource = Nothing
                GC.Collect()
            End If
        End Sub

        ''' <summary>
        ''' Builds the shape centred on the control, sized from a quarter of the smaller dimension,
        ''' swaps it into the group, then reapplies the stored ratio so the new geometry starts at
        ''' the correct size.
        ''' </summary>
        Public Sub Refresh()
            If _Shape = 0 Then
                Dim r As Double = Math.Min(Me.ActualWidth, Me.ActualHeight) / 4
                G2 = New EllipseGeometry(New Point(Me.ActualWidth / 2, Me.ActualHeight / 2), r, r)
            ElseIf _Shape = 1 Then
                Dim r As Double = Math.Min(Me.ActualWidth, Me.ActualHeight) / 4
                Dim C As New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)
                ' Q is about r times the square root of 2, so r = 150 gives Q of about 212 and a
                ' square about 424 wide.
                Dim Q As Double = r * 2 * 0.707
                Dim Rect As New Rect(C.X - Q, C.Y - Q, Q * 2, Q * 2)
                Dim P As New Windows.Media.PathGeometry
                P.Figures.Add(New PathFigure)
                ' The closed curve passes through the four points a quarter of the way inside the
                ' square, and each segment bends toward an edge midpoint because both control
                ' points sit there.
                P.Figures(0).StartPoint = New Point(Rect.X + Rect.Width * 0.25, Rect.Y + Rect.Height * 0.25)
                P.Figures(0).Segments.Add(New BezierSegment(New Point(Rect.X + Rect.Width * 0.5, Rect.Y), New Point(Rect.X + Rect.Width * 0.5, Rect.Y), New Point(Rect.Right - Rect.Width * 0.25, Rect.Y + Rect.Height * 0.25), True))
                P.Figures(0).Segments.Add(New BezierSegment(New Point(Rect.Right, Rect.Y + Rect.Height * 0.5), New Point(Rect.Right, Rect.Y + Rect.Height * 0.5), New Point(Rect.Right - Rect.Width * 0.25, Rect.Bottom - Rect.Height * 0.25), True))
                P.Figures(0).Segments.Add(New BezierSegment(New Point(Rect.X + Rect.Width * 0.5, Rect.Bottom), New Point(Rect.X + Rect.Width * 0.5, Rect.Bottom), New Point(Rect.X + Rect.Width * 0.25, Rect.Bottom - Rect.Height * 0.25), True))
                P.Figures(0).Segments.Add(New BezierSegment(New Point(Rect.X, Rect.Y + Rect.Height * 0.5), New Point(Rect.X, Rect.Y + Rect.Height * 0.5), New Point(Rect.X + Rect.Width * 0.25, Rect.Y + Rect.Height * 0.25), True))
                ' Scaling about C makes the shape grow in place from the centre.
                P.Transform = New ScaleTransform(1, 1, C.X, C.Y)
                G2 = P
            ElseIf _Shape = 2 Then
                Dim a As Double = Math.Min(Me.ActualWidth, Me.ActualHeight) / 4
                Dim center As New Point(Me.ActualWidth / 2, Me.ActualHeight / 2)
                ' The square's side is 3a; for example, a = 150 gives a2 = 225 and a 450-wide
                ' square.
                Dim a2 As Double = a * 2 * 0.75
                Dim rect As New Rect(center.X - a2, center.Y - a2, a2 * 2, a2 * 2)
                Dim P As New Windows.Media.PathGeometry
                P.Figures.Add(New PathFigure)
                ' Starts at the left edge midpoint and curves through the top, right and bottom
                ' midpoints with control points on the corners, giving a square with rounded
                ' corners.
                P.Figures(0).StartPoint = New Point(rect.X, rect.Y + rect.Height * 0.5)
                P.Figures(0).Segments.Add(New BezierSegment(rect.TopLeft, rect.TopLeft, New Point(rect.X + rect.Width * 0.5, rect.Y), True))
                P.Figures(0).Segments.Add(New BezierSegment(rect.TopRight, rect.TopRight, New Point(rect.Right, rect.Y + rect.Height * 0.5), True))
                P.Figures(0).Segments.Add(New BezierSegment(rect.BottomRight, rect.BottomRight, New Point(rect.Left + rect.Width * 0.5, rect.Bottom), True))
                P.Figures(0).Segments.Add(New BezierSegment(rect.BottomLeft, rect.BottomLeft, New Point(rect.X, rect.Y + rect.Height * 0.5), True))
                P.Transform = New ScaleTransform(1, 1, center.X, center.Y)
                G2 = P
            End If
            ' Clearing drops the previous shape, so the group holds only the rectangle and the
            ' current shape.
            G.Children.Clear()
            G.Children.Add(G1)
            G.Children.Add(G2)
            SetRatio(_Ratio)
        End Sub
    End Class

End Class
