' Builds an opacity mask from a 5 by 5 grid of black rectangles, drawn in a unit-square
' DrawingGroup and stretched over the target. As Position rises, the cells appear in a diagonal
' wave from the top-left corner. Flags choose whether each cell fades in, grows, grows about its
' centre or slides into place, and whether several diagonals animate at once.
Imports System.Windows
Imports System.Windows.Media

Public Class RectsOpacityMask : Inherits OpacityBrush


    '*******************************************************************
    Dim DG As DrawingGroup
    Dim B As DrawingBrush
    Sub New()
        MyBase.New(New DrawingBrush)
        B = CType(Me.Brush, DrawingBrush)
        DG = New DrawingGroup()
        B.Drawing = DG
        DG.ClipGeometry = New RectangleGeometry(New Rect(0, 0, 1, 1))
        B.Stretch = Stretch.Fill

        Dim i, j As Integer

        ' Children 0 to 24 are the cells in row-major order, index i * 5 + j, which
        ' PositionChanged relies on. Their empty rects hide them until it first runs.
        For i = 0 To 4
            For j = 0 To 4
                DG.Children.Add(New GeometryDrawing(New SolidColorBrush(Colors.Black), Nothing, New RectangleGeometry(New Rect())))
            Next
        Next
        ' This transparent full-square drawing keeps the group's bounds at the unit square, so
        ' Stretch.Fill maps the grid the same way however small the visible cells are.
        DG.Children.Add(New GeometryDrawing(New SolidColorBrush(Colors.Transparent), Nothing, New RectangleGeometry(New Rect(0, 0, 1, 1))))
        PositionChanged()
    End Sub
    Friend Overrides Sub PositionChanged()
        Dim i, j As Integer

        For i = 0 To 4
            For j = 0 To 4

                Dim G = CType(CType(DG.Children(i * 5 + j), GeometryDrawing).Geometry, RectangleGeometry)
                Dim Brush As SolidColorBrush = CType(CType(DG.Children(i * 5 + j), GeometryDrawing).Brush, SolidColorBrush)


                If Me._UseOpacity = False AndAlso Me._ScaleRects = False Then
                    ' With neither fading nor scaling, a cell switches on once Position reaches (i
                    ' + j + 1) / 9: cell 0,0 at about 0.11, and cell 4,4 at 1.
                    Dim main = (j + 0.5 + i + 0.5) / 9 <= Position
                    If main Then Brush.Color = Colors.Black Else Brush.Color = Colors.Transparent
                    Dim r5 = New Rect((j) / 5, (i) / 5, 0.205, 0.205)

                    G.Rect = r5
                    Continue For
                End If

                Dim b1 = (j + i) / 9

                Dim l = 1 / 9
                Dim spread = 2
                ' With overlap, Position is stretched by 13/9 and shifted by 2/9, so each cell's
                ' ramp spans 5/9 of the range; without overlap each ramp spans only 1/9.
                Dim m = If(_Overlap, (Position * ((9 + spread * 2) / 9) - b1), (Position - b1))
                If _Overlap Then m -= l * spread

                ' Without overlap, the ramp is one step l wide and starts at b1.
                If m > If(_Overlap, l + l * spread, l) Then
                    Brush.Color = Color.FromArgb(255, 0, 0, 0)
                    G.Rect = New Rect((j) / 5, (i) / 5, 0.205, 0.205)
                ElseIf m < If(_Overlap, -l * spread, 0) Then

                    Brush.Color = Colors.Transparent
                    G.Rect = New Rect()
                Else
                    ' Rescales m to 0..1 within the ramp. For example, with overlap at Position
                    ' 0.5, cell 2,2 gets m = 6.5/9 - 4/9 - 2/9 = 0.5/9, then (2.5/9) * 9/5 ≈ 0.5.
                    ' That gives an alpha of about 128 and a side of about 0.1025.
                    If _Overlap Then m += l * spread Else m += 0
                    m *= If(_Overlap, 1 / (l * spread * 2 + l), 9)
                    If _UseOpacity = True Then Brush.Color = Color.FromArgb(Math.Round(255 * m), 0, 0, 0) Else Brush.Color = Color.FromArgb(255, 0, 0, 0)
                    If _ScaleRects = True Then
                        G.Rect = New Rect((j) / 5, (i) / 5, m * 0.205, m * 0.205)
                        ' Keeps the shrunken rect about the centre of its cell.
                        If _CenteralizeRects = True Then G.Rect = New Rect(G.Rect.X + 0.105 - G.Rect.Width / 2, G.Rect.Y + 0.105 - G.Rect.Height / 2, G.Rect.Width, G.Rect.Height)
                    Else
                        G.Rect = New Rect((j) / 5, (i) / 5, 0.205, 0.205)
                    End If
                    If _Translate Then
                        Dim r = G.Rect
                        ' A partly grown cell is pushed down and right by up to 2.5/9 and slides
                        ' back as m nears 1; at m 0.5 the offset is about 0.139.
                        r.X += (1 - m) * l * 2.5
                        r.Y += (1 - m) * l * 2.5
                        G.Rect = r
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writing these public fields directly skips the redraw that the matching property performs.
    ''' </summary>
    Public _Translate As Boolean = True
    Public Property Translate As Boolean
        Get
            Return Me._Translate
        End Get
        Set(value As Boolean)
            If Me._Translate = value Then Return
            Me._Translate = value
            Me.PositionChanged()
        End Set
    End Property
    '*******************************************************************
    Public _Overlap As Boolean = True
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
