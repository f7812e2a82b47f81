Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Same grid timing as RectsOpacityMask, drawn with circles and without the sliding option.
''' </summary>
Public Class EllipseOpacityMask : Inherits OpacityBrush


    '*******************************************************************
    Dim DG As DrawingGroup
    ''' <summary>
    ''' Brush that paints the mask; its drawing is the DrawingGroup DG, which holds the 25 circles
    ''' followed by one background rectangle.
    ''' </summary>
    Dim B As DrawingBrush
    Sub New()
        MyBase.New(New DrawingBrush)
        B = CType(Me.Brush, DrawingBrush)
        DG = New DrawingGroup()
        B.Drawing = DG
        ' Clipping to the unit square trims the parts of the circles that reach past it, since a
        ' full circle in the last row or column reaches about 1.05.
        DG.ClipGeometry = New RectangleGeometry(New Rect(0, 0, 1, 1))
        B.Stretch = Stretch.Fill

        Dim i, j As Integer

        For i = 0 To 4
            For j = 0 To 4
                ' The circles are added row by row, so circle (i, j) is child i * 5 + j.
                ' PositionChanged depends on this order. Each one starts with an empty rect and a
                ' black brush until it is first positioned.
                DG.Children.Add(New GeometryDrawing(New SolidColorBrush(Colors.Black), Nothing, New EllipseGeometry(New Rect())))
            Next
        Next
        ' This transparent unit square comes after the 25 circles, so their indices stay 0 to 24.
        ' It keeps the drawing's bounds at 0..1 however small the circles get, which keeps
        ' Stretch.Fill scaling the same.
        DG.Children.Add(New GeometryDrawing(New SolidColorBrush(Colors.Transparent), Nothing, New RectangleGeometry(New Rect(0, 0, 1, 1))))
        PositionChanged()
    End Sub
    ''' <summary>
    ''' Sets each circle's center, radii and brush color from Position and the option flags. Circles
    ''' on the same anti-diagonal (equal i + j) always get the same state.
    ''' </summary>
    Friend Overrides Sub PositionChanged()
        Dim i, j As Integer

        For i = 0 To 4
            For j = 0 To 4

                Dim G = CType(CType(DG.Children(i * 5 + j), GeometryDrawing).Geometry, EllipseGeometry)
                Dim Brush As SolidColorBrush = CType(CType(DG.Children(i * 5 + j), GeometryDrawing).Brush, SolidColorBrush)


                ' Step mode: a circle is either fully black or hidden. Its threshold is its
                ' center's diagonal. For example, the corner cell at (0, 0) appears once Position
                ' reaches 1/9, and cell (4, 4) only at 9/9.
                If Me._UseOpacity = False AndAlso Me._ScaleRects = False Then
                    Dim main = (j + 0.5 + i + 0.5) / 9 <= Position
                    If main Then Brush.Color = Colors.Black Else Brush.Color = Colors.Transparent
                    Dim r5 = New Rect((j) / 5, (i) / 5, 0.21, 0.21)

                    G.Center = New Point(r5.X + r5.Width / 2, r5.Top + r5.Height / 2)
                    ' A radius of 0.7 times the 0.21 side is 0.147, more than the half-diagonal of
                    ' a 0.2 cell (about 0.141). So a full circle covers its whole cell.
                    G.RadiusX = r5.Width * 0.7
                    G.RadiusY = r5.Height * 0.7
                    Continue For
                End If

                ' This is the diagonal's start time, from 0 for the first cell to 8/9 for the
                ' last.
                Dim b1 = (j + i) / 9

                Dim l = 1 / 9
                ' With overlap, progress is stretched by 10/9 and each circle ramps over 2/9. The
                ' last diagonal, at 8/9, therefore completes at Position 1.
                Dim m = If(_Overlap, (Position * (1 + 1 / 9) - b1), (Position - b1))
                If _Overlap Then m -= l * 0.5

                Dim r As Rect

                ' Example with overlap at Position 0.5, cell (2, 2): m = 0.5556 - 0.4444 - 0.0556
                ' = 0.0556. That lies between -0.0556 and 0.1667, so the ramp branch runs. Adding
                ' back 0.0556 and multiplying by 4.5 gives 0.5, which means half opacity and half
                ' size.
                If m > If(_Overlap, l * 1.5, l) Then
                    Brush.Color = Color.FromArgb(255, 0, 0, 0)
                    r = New Rect((j) / 5, (i) / 5, 0.21, 0.21)
                ElseIf m < If(_Overlap, -l * 0.5, 0) Then

                    Brush.Color = Colors.Transparent
                    r = New Rect()
                Else
                    If _Overlap Then m += l * 0.5 Else m += 0
                    ' 4.5 is 1 / (2/9), which maps the two-step overlap ramp to 0..1. Without
                    ' overlap the one-step ramp is scaled by 9.
                    m *= If(_Overlap, 4.5, 9)
                    If _UseOpacity = True Then Brush.Color = Color.FromArgb(Math.Round(255 * m), 0, 0, 0) Else Brush.Color = Color.FromArgb(255, 0, 0, 0)
                    If _ScaleRects = True Then
                        r = New Rect((j) / 5, (i) / 5, m * 0.21, m * 0.21)
                        ' 0.105 is half of 0.21, so a scaled circle stays centered where the
                        ' full-size one is.
                        If _CenteralizeRects = True Then r = New Rect(r.X + 0.105 - r.Width / 2, r.Y + 0.105 - r.Height / 2, r.Width, r.Height)
                    Else
                        ' Without scaling, the circle keeps its full size, and the ramp shows only
                        ' through the alpha value set above.
                        r = New Rect((j) / 5, (i) / 5, 0.21, 0.21)
                    End If
                End If
                ' An empty cell gives a zero rect and so radii of 0.
                G.Center = New Point(r.X + r.Width / 2, r.Top + r.Height / 2)
                G.RadiusX = r.Width * 0.7
                G.RadiusY = r.Height * 0.7
            Next
        Next
    End Sub

    '*******************************************************************
    Public _Overlap As Boolean = True
    ''' <summary>
    ''' Each setter returns early when the value is unchanged. Otherwise it redraws every circle at
    ''' the current Position.
    ''' </summary>
    Public Property Overlap As Boolean
        Get
            Return Me._Overlap
        End Get
        Set(value As Boolean)
            If Me._Overlap = value Then Return
            Me._Overlap = value
            Me.PositionChanged()
        End Set
    End Property
    '*******************************************************************
    Public _UseOpacity As Boolean = True
    Public Property UseOpacity As Boolean
        Get
            Return Me._UseOpacity
        End Get
        Set(value As Boolean)
            If Me._UseOpacity = value Then Return
            Me._UseOpacity = value
            Me.PositionChanged()
        End Set
    End Property
    '*******************************************************************
    Public _ScaleRects As Boolean = True
    Public Property ScaleRects As Boolean
        Get
            Return Me._ScaleRects
        End Get
        Set(value As Boolean)
            If Me._ScaleRects = value Then Return
            Me._ScaleRects = value
            Me.PositionChanged()
        End Set
    End Property
    Public _CenteralizeRects As Boolean = True
    Public Property CenteralizeRects As Boolean
        Get
            Return Me._CenteralizeRects
        End Get
        Set(value As Boolean)
            If Me._CenteralizeRects = value Then Return
            Me._CenteralizeRects = value
            Me.PositionChanged()
        End Set
    End Property
End Class
