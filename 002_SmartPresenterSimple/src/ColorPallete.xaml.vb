' Implements a color palette control: a 16-by-4 grid of rectangles from the markup, stored in
' RectMatrix by letter and digit. Hovering a rectangle records its indices and moves the
' SelectionRect overlay onto it. Releasing the mouse on that overlay copies the hovered fill color
' into a new brush and raises BrushChanged. The overlay shows only while the pointer is over the
' control, which is tracked through an IsMouseOverChanged event raised from OnPropertyChanged. The
' separate Q0 element raises TransparentSelected instead of setting a brush.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Partial Public Class ColorPallete

    ''' <summary>
    ''' The first index 0 to 15 follows the letters A to P, and the second index 0 to 3 follows the
    ''' digit. Both bounds are inclusive, so the array holds 64 cells.
    ''' </summary>
    Friend RectMatrix(15, 3) As Rectangle

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

        LoadRectMatrix()
        ' AttachEvents must run after LoadRectMatrix because it reads every cell, and an unfilled
        ' cell would throw on AddHandler.
        AttachEvents()
    End Sub
    ''' <summary>
    ''' Maps each named rectangle by its letter's position and its digit. For example, C2 lands in
    ''' (2, 2) and P3 lands in (15, 3).
    ''' </summary>
    Public Sub LoadRectMatrix()
        RectMatrix(0, 0) = A0
        RectMatrix(0, 1) = A1
        RectMatrix(0, 2) = A2
        RectMatrix(0, 3) = A3

        RectMatrix(1, 0) = B0
        RectMatrix(1, 1) = B1
        RectMatrix(1, 2) = B2
        RectMatrix(1, 3) = B3

        RectMatrix(2, 0) = C0
        RectMatrix(2, 1) = C1
        RectMatrix(2, 2) = C2
        RectMatrix(2, 3) = C3

        RectMatrix(3, 0) = D0
        RectMatrix(3, 1) = D1
        RectMatrix(3, 2) = D2
        RectMatrix(3, 3) = D3

        RectMatrix(4, 0) = E0
        RectMatrix(4, 1) = E1
        RectMatrix(4, 2) = E2
        RectMatrix(4, 3) = E3

        RectMatrix(5, 0) = F0
        RectMatrix(5, 1) = F1
        RectMatrix(5, 2) = F2
        RectMatrix(5, 3) = F3

        RectMatrix(6, 0) = G0
        RectMatrix(6, 1) = G1
        RectMatrix(6, 2) = G2
        RectMatrix(6, 3) = G3


        RectMatrix(7, 0) = H0
        RectMatrix(7, 1) = H1
        RectMatrix(7, 2) = H2
        RectMatrix(7, 3) = H3

        RectMatrix(8, 0) = I0
        RectMatrix(8, 1) = I1
        RectMatrix(8, 2) = I2
        RectMatrix(8, 3) = I3

        RectMatrix(9, 0) = J0
        RectMatrix(9, 1) = J1
        RectMatrix(9, 2) = J2
        RectMatrix(9, 3) = J3

        RectMatrix(10, 0) = K0
        RectMatrix(10, 1) = K1
        RectMatrix(10, 2) = K2
        RectMatrix(10, 3) = K3

        RectMatrix(11, 0) = L0
        RectMatrix(11, 1) = L1
        RectMatrix(11, 2) = L2
        RectMatrix(11, 3) = L3


        RectMatrix(12, 0) = M0
        RectMatrix(12, 1) = M1
        RectMatrix(12, 2) = M2
        RectMatrix(12, 3) = M3

        RectMatrix(13, 0) = N0
        RectMatrix(13, 1) = N1
        RectMatrix(13, 2) = N2
        RectMatrix(13, 3) = N3

        RectMatrix(14, 0) = O0
        RectMatrix(14, 1) = O1
        RectMatrix(14, 2) = O2
        RectMatrix(14, 3) = O3

        RectMatrix(15, 0) = P0
        RectMatrix(15, 1) = P1
        RectMatrix(15, 2) = P2
        RectMatrix(15, 3) = P3

    End Sub
    Public Sub AttachEvents()

        For i = 0 To 15
            For j = 0 To 3
                ' All 64 cells share one handler, which finds the sender's cell by searching the
                ' matrix.
                AddHandler RectMatrix(i, j).MouseEnter, AddressOf Item_MouseEnter
            Next
        Next

    End Sub
    ' Selection 

    Public Event SelectionColorChanged As EventHandler
    ''' <summary>
    ''' Item_MouseEnter writes this field directly, bypassing the property, so hovering alone never
    ''' raises SelectionColorChanged.
    ''' </summary>
    Friend _SelectionX As Integer
    Public Property SelectionX As Integer
        Get

            Return _SelectionX

        End Get
        Set(ByVal value As Integer)


            ' The event fires only when SetSelectionX reports that the stored index actually
            ' changed.
            If SetSelectionX(value) = False Then

            Else

                RaiseEvent SelectionColorChanged(Me, Nothing)

            End If

        End Set
    End Property
    Function SetSelectionX(ByVal value As Integer) As Boolean


        If _SelectionX < 0 Then
            _SelectionX = 0
        End If
        If _SelectionX > 15 Then
            _SelectionX = 15
        End If
        ' Returning False on an unchanged value skips both the overlay refresh and the caller's
        ' SelectionColorChanged.
        If _SelectionX = value Then

            Return False

        End If
        _SelectionX = value
        RefreshSelection()


        Return True
    End Function
    Friend _SelectionY As Integer
    Public Property SelectionY As Integer
        Get
            Return _SelectionY
        End Get
        Set(ByVal value As Integer)
            If _SelectionY < 0 Then
                _SelectionY = 0
            End If
            If _SelectionY > 3 Then
                _SelectionY = 3
            End If
            If SetSelectionY(value) = False Then


            Else


                RaiseEvent SelectionColorChanged(Me, Nothing)
            End If
        End Set
    End Property
    Function SetSelectionY(ByVal value As Integer) As Boolean


        If _SelectionY = value Then

            Return False

        End If

        _SelectionY = value

        RefreshSelection()

        Return True
    End Function
    Sub RefreshSelection()
        ' The overlay is collapsed whenever the pointer is outside the control or an index is
        ' negative.
        If IsMouseOver = True AndAlso _SelectionX > -1 AndAlso _SelectionY > -1 Then

            Dim item As Rectangle = RectMatrix(_SelectionX, _SelectionY)

            ' The transform maps the cell's local coordinates into this control's coordinates.
            Dim tf As Transform = item.TransformToVisual(Me)

            ' Offsetting by -2 places the overlay's corner just up and left of the cell. For
            ' example, a cell at (40, 20) gives a margin of (38, 18, 0, 0).
            Dim pos As Point = tf.Transform(New Point(-2, -2))
            SelectionRect.Visibility = Windows.Visibility.Visible
            SelectionRect.Margin = New Thickness(pos.X, pos.Y, 0, 0)
        Else
            SelectionRect.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub
    ''' <summary>
    ''' Compares references across all 64 cells. A rectangle that is not in the matrix falls through
    ''' without a Return and yields the default Point (0, 0).
    ''' </summary>
    Function GetIndexFromItem(ByVal item As Rectangle) As Point

        For i = 0 To 15
            For j = 0 To 3
                If Object.ReferenceEquals(RectMatrix(i, j), item) Then
                    Return New Point(i, j)
                End If

            Next
        Next

    End Function
    ' Brush
    Public Event BrushChanged As EventHandler
    Friend _Brush As SolidColorBrush
    Public Property Brush As SolidColorBrush
        Get
            Return _Brush
        End Get
        Set(ByVal value As SolidColorBrush)

            ' The comparison is by reference, so a different brush object of the same color still
            ' counts as a change.
            If Object.ReferenceEquals(_Brush, value) Then
            Else

                _Brush = value

                RaiseEvent BrushChanged(Me, Nothing)

            End If

        End Set
    End Property

    Friend Sub Item_MouseEnter(sender As Object, e As EventArgs)
        Dim pos As Point = GetIndexFromItem(CType(sender, Rectangle))
        _SelectionX = CInt(pos.X)
        _SelectionY = CInt(pos.Y)


        RefreshSelection()

    End Sub

    Private Sub SelectionRect_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles SelectionRect.MouseUp

        If (_SelectionX > -1) AndAlso (_SelectionY > -1) Then

            ' Copying the Color into a new brush keeps the palette cell's Fill separate from
            ' Brush. Because the reference is new each time, BrushChanged fires on every click,
            ' even for the same color. DirectCast throws if the cell's Fill is not a
            ' SolidColorBrush.
            Brush = New SolidColorBrush(DirectCast(RectMatrix(_SelectionX, _SelectionY).Fill, SolidColorBrush).Color)

        End If
    End Sub
    Private Sub ColorPallete_IsMouseOverChanged(sender As Object, e As EventArgs) Handles Me.IsMouseOverChanged
        ' On leaving, RefreshSelection sees IsMouseOver as False and collapses the overlay.
        If Not IsMouseOver Then

            RefreshSelection()

        End If
    End Sub

    Private Sub UserControl1_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub ColorPallete_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged

    End Sub

    Public Event IsMouseOverChanged As EventHandler
    ''' <summary>
    ''' Raises this class's own IsMouseOverChanged whenever the IsMouseOver dependency property
    ''' changes, and ColorPallete_IsMouseOverChanged handles it.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As System.Windows.DependencyPropertyChangedEventArgs)

        MyBase.OnPropertyChanged(e)

        If e.Property.Equals(UserControl.IsMouseOverProperty) Then

            RaiseEvent IsMouseOverChanged(Me, Nothing)

        End If

    End Sub

    Private Sub Q0_MouseEnter(sender As Object, e As MouseEventArgs) Handles Q0.MouseEnter
        ' The selection overlay is hidden while the pointer is over Q0, and Q0's orange stroke
        ' marks the hover.
        SelectionRect.Visibility = Windows.Visibility.Hidden
        Q0.Stroke = Brushes.DarkOrange

    End Sub

    Private Sub Q0_MouseLeave(sender As Object, e As MouseEventArgs) Handles Q0.MouseLeave
        ' Restores the overlay on leaving Q0 without checking IsMouseOver or the current indices.
        SelectionRect.Visibility = Windows.Visibility.Visible
        Q0.Stroke = Brushes.Gray

    End Sub
    Public Event TransparentSelected As EventHandler
    Private Sub Q0_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Q0.MouseUp
        ' No brush is assigned here; listeners decide what a transparent choice means.
        RaiseEvent TransparentSelected(Me, Nothing)

    End Sub

End Class
